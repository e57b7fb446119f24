''' <summary>Record ids, and what paying an invoice (clsPayments) does to the invoice, the member's class and the products.</summary>
Public Class PaymentsTests
    Implements IClassFixture(Of SecurityTestsDatabase)

    ''' <summary>
    ''' This class gets its own instance of the schema-only fixture also used by the security tests.
    ''' </summary>
    Private ReadOnly db As SecurityTestsDatabase

    Public Sub New(ByVal database As SecurityTestsDatabase)
        db = database
        ' Run before each test, because xUnit creates this class once per test. Every table that a
        ' payment reads or writes starts empty.
        For Each table In {"Members", "AccessClasses", "ShopProducts", "Invoices", "Invoices_Products", "Advertisements", "Vouchers", "VouchersPurchased"}
            db.Execute("DELETE FROM " & table)
        Next
    End Sub

    <Fact>
    Public Sub GetIdentityNeverRepeatsAndFitsTheBigintIdColumns()
        Dim ids As New HashSet(Of String)
        ' 20000 ids taken in a row must all differ. Each must have 1 to 18 digits without a
        ' leading zero, so every id fits a bigint column.
        For i = 1 To 20000
            Dim id = ElnoVik.modIdentity.GetIdentity()
            Assert.Matches("^[1-9][0-9]{0,17}$", id)
            Assert.True(ids.Add(id), "repeated id " & id)
        Next
    End Sub

    <Fact>
    Public Sub MarkPaidGivesWhatWasBoughtAndMarkNotPaidTakesItBack()
        db.Execute("INSERT INTO AccessClasses (ClassName, KeyIDs) VALUES('Members', '|1|,|4|')")
        ' Gold holds the two keys of Members plus key 7, so after payment key 7 shows whether the
        ' class's keys were given to the member.
        db.Execute("INSERT INTO AccessClasses (ClassName, KeyIDs) VALUES('Gold', '|1|,|4|,|7|')")
        Dim members = db.Value("SELECT ID FROM AccessClasses WHERE ClassName='Members'")
        Dim gold = db.Value("SELECT ID FROM AccessClasses WHERE ClassName='Gold'")
        db.Execute("INSERT INTO Members (UserID, Username, EmailAddress, Active, Deleted, AccessClass, AccessKeys) VALUES(2001, 'ann', '', 1, 0, " & members & ", '|1|,|4|')")
        ' A class plan (model number <plan>-<class>), an ad and two vouchers, in the member's cart.
        db.Execute("INSERT INTO ShopProducts (ProductID, ModuleID, ModelNumber, ProductName, UnitPrice) VALUES(501, 38, '1-" & gold & "', 'Class Name - Gold', 10)")
        db.Execute("INSERT INTO Advertisements (AdID, UserID, Status) VALUES(7001, '2001', 0)")
        db.Execute("INSERT INTO Invoices (InvoiceID, UserID, OrderStatus, inCart, PortalID) VALUES(9001, '2001', 0, 1, 0)")
        db.Execute("INSERT INTO Invoices_Products (InvoiceProductID, InvoiceID, ProductID, ModuleID, ProductName, UnitPrice, Quantity, LinkID) VALUES(9101, 9001, 501, 38, 'Class Name - Gold', 10, 1, 0)")
        db.Execute("INSERT INTO Invoices_Products (InvoiceProductID, InvoiceID, ProductID, ModuleID, ProductName, UnitPrice, Quantity, LinkID) VALUES(9102, 9001, 0, 2, 'Banner', 5, 1, 7001)")
        db.Execute("INSERT INTO Vouchers (VoucherID, BuyTitle, PurchaseCode, TotalPurchases) VALUES(6001, 'Spa day', 'SPA', 0)")
        ' Quantity 2 of the voucher, so two purchase codes, SPA-1 and SPA-2, are expected.
        db.Execute("INSERT INTO Invoices_Products (InvoiceProductID, InvoiceID, ProductID, ModuleID, ProductName, UnitPrice, Quantity, LinkID) VALUES(9103, 9001, 6001, 65, 'Spa day', 20, 2, 6001)")

        ' The startup class is set to the Members class ID, which is the class the member returns
        ' to when the payment is undone.
        Open("cwadmin/adminvoices.aspx", "InvoiceID=9001&PortalID=0", members)
        Call New clsInvoices().ADM_Mark_Paid()
        ' Marked paid again, as saving a paid invoice does: nothing is given twice.
        Call New clsInvoices().ADM_Mark_Paid()
        ' A manual payment records the invoice ID as its transaction ID, takes the invoice out of
        ' the cart and sets a paid date.
        Assert.Equal("1", db.Value("SELECT COUNT(*) FROM Invoices WHERE InvoiceID=9001 AND OrderStatus=1 AND inCart=0 AND PaymentMethod='Manual' AND TransactionID='9001' AND DatePaid IS NOT NULL"))
        Assert.Equal(gold & " |1|,|4|,|7|", db.Value("SELECT AccessClass FROM Members WHERE UserID='2001'") & " " & db.Value("SELECT AccessKeys FROM Members WHERE UserID='2001'"))
        Assert.Equal("1", db.Value("SELECT COUNT(*) FROM Advertisements WHERE AdID=7001 AND Status=1"))
        ' Codes are numbered from the voucher's PurchaseCode, one per unit. TotalPurchases is 1,
        ' so the repeated ADM_Mark_Paid did not raise it.
        Assert.Equal("SPA-1 SPA-2 1", db.Value("SELECT MIN(PurchaseCode) FROM VouchersPurchased WHERE CartID=9103 AND VoucherID=6001") & " " & db.Value("SELECT MAX(PurchaseCode) FROM VouchersPurchased WHERE CartID=9103") & " " & db.Value("SELECT TotalPurchases FROM Vouchers WHERE VoucherID=6001"))
        ' Two rows in all show that the second ADM_Mark_Paid created no further codes.
        Assert.Equal("2", db.Value("SELECT COUNT(*) FROM VouchersPurchased"))

        ' Not paid: back in the cart, the member back in the startup class with its keys, the ad off.
        Open("cwadmin/adminvoices.aspx", "InvoiceID=9001&PortalID=0", members)
        Call New clsInvoices().ADM_Mark_Not_Paid()
        Assert.Equal("1", db.Value("SELECT COUNT(*) FROM Invoices WHERE InvoiceID=9001 AND OrderStatus=0 AND inCart=1"))
        ' The member goes back to the startup class and gets that class's keys |1| and |4|, so key
        ' 7 is removed.
        Assert.Equal(members & " |1|,|4|", db.Value("SELECT AccessClass FROM Members WHERE UserID='2001'") & " " & db.Value("SELECT AccessKeys FROM Members WHERE UserID='2001'"))
        Assert.Equal("1", db.Value("SELECT COUNT(*) FROM Advertisements WHERE AdID=7001 AND Status=0"))
        ' Undoing the payment deletes the voucher codes entirely.
        Assert.Equal("0", db.Value("SELECT COUNT(*) FROM VouchersPurchased"))
    End Sub

    Private Shared Sub Open(ByVal page As String, ByVal query As String, ByVal startupClass As String)
        ' The only setting given is MODULE997's StartupClass, which is the value ADM_Mark_Not_Paid
        ' falls back to.
        WebContext.Open(page, query).Items("clsFunctions.SetupXML") = "<ROOTLEVEL><MODULE997><StartupClass>" & startupClass & "</StartupClass></MODULE997></ROOTLEVEL>"
    End Sub
End Class
