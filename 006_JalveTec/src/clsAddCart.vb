Imports System.Web

''' <summary>
''' Adds one item to the visitor's open cart invoice, keeping the cart invoice ID in session between
''' requests.
''' </summary>
Public Class clsAddCart
    Private control As New clsDBOpen
    Private component As New clsFunctions
    Const GetModuleID As Long = 995
    ''' <summary>
    ''' Finds or creates the cart invoice, then takes product data from ShopProducts or the request.
    ''' It inserts a new invoice line or adds to the quantity of a matching one, then redirects to
    ''' the cart view.
    ''' </summary>
    Public Sub USR_Add_Cart()
        Dim InvoiceID As String = ""
        Dim sAffiliateID As String = ""
        Dim dsData As DataSet
        Dim sInvoiceProductID As String
        Dim sProductID As String = ""
        Dim dRecurringPrice As Double = 0
        Dim dPrice As Double = 0
        Dim dQuantity As Double = 0
        Dim dAffiliateUnitPrice As Double
        Dim dAffiliateRecurringPrice As Double
        Dim sExcludeAffiliate As String
        Dim bRecurringPrice As String = "0"
        Dim sProductName As String = ""
        Dim sCycle As String = ""
        Dim sHandling As String = ""

        dAffiliateUnitPrice = 0
        dAffiliateRecurringPrice = 0
        sExcludeAffiliate = ""

        ' For a logged-in user, the newest open cart invoice (inCart='1', OrderStatus='0') is
        ' reused and its ID is stored in session so later requests find the same cart.
        If component.Session_User_ID() <> "" Then
            dsData = control.ExecuteSQL(1, "SELECT InvoiceID FROM Invoices WHERE UserID='" & component.Session_User_ID() & "' AND inCart='1' AND OrderStatus='0' ORDER BY OrderDate DESC")
            If dsData.Tables(0).Rows.Count > 0 Then
                HttpContext.Current.Session("InvoiceID") = component.openNull(dsData.Tables(0).Rows(0).Item("InvoiceID"), False)
                InvoiceID = component.openNull(dsData.Tables(0).Rows(0).Item("InvoiceID"), False)
            End If
            dsData.Dispose()
        End If


        ' A fresh ID is made only when no open invoice was found and either the session has none
        ' or the user is logged in. For example, a session holding an ID from anonymous browsing
        ' gets a new ID once the user logs in without an open cart row.
        If (CStr(HttpContext.Current.Session("InvoiceID")) = "" Or component.Session_User_ID() <> "") And InvoiceID = "" Then
            HttpContext.Current.Session("InvoiceID") = GetIdentity()
        End If
        ' Read back from session so both branches above end with the same value.
        InvoiceID = CStr(HttpContext.Current.Session("InvoiceID"))

        dsData = New DataSet
        ' A logged-in user's affiliate comes from the member record; otherwise the session
        ' ReferralID is used, and with neither the affiliate stays empty.
        If component.Session_User_ID() <> "" Then
            dsData = control.ExecuteSQL(1, "SELECT AffiliateID FROM Members WHERE UserID='" & component.Session_User_ID() & "'")
            If dsData.Tables(0).Rows.Count > 0 Then
                sAffiliateID = component.openNull(dsData.Tables(0).Rows(0).Item("AffiliateID"), False)
            End If
            dsData.Dispose()
        ElseIf CStr(HttpContext.Current.Session("ReferralID")) <> "" Then
            sAffiliateID = CStr(HttpContext.Current.Session("ReferralID"))
        End If

        ' With a ProductID, prices and settings come from the catalogue row plus custom-field
        ' surcharges. Without one, every value comes from posted request fields, which allows
        ' items not in ShopProducts.
        If component.Request("ProductID", True) <> "" Then
            dsData = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ProductID='" & component.FixWord(component.Request("ProductID", True)) & "'")
            If dsData.Tables(0).Rows.Count > 0 Then
                ' Custom_Fields_Add_Price is called with True for the recurring part and with
                ' False for the one-time part.
                dRecurringPrice = component.Format_Double(component.openNull(dsData.Tables(0).Rows(0).Item("RecurringPrice"), False)) + component.Custom_Fields_Add_Price(component.Request("ProductID", True), True)
                ' Any positive recurring price marks both the line and the invoice as recurring.
                If dRecurringPrice > 0 Then
                    bRecurringPrice = "1"
                End If
                ' A nonzero SalePrice replaces UnitPrice. For example, with SalePrice 8, UnitPrice
                ' 10 and a custom-field surcharge of 2, dPrice is 10.
                If component.Format_Double(component.openNull(dsData.Tables(0).Rows(0).Item("SalePrice"), False)) <> 0 Then
                    dPrice = component.Format_Double(component.openNull(dsData.Tables(0).Rows(0).Item("SalePrice"), False)) + component.Custom_Fields_Add_Price(component.Request("ProductID", True), False)
                Else
                    dPrice = component.Format_Double(component.openNull(dsData.Tables(0).Rows(0).Item("UnitPrice"), False)) + component.Custom_Fields_Add_Price(component.Request("ProductID", True), False)
                End If
                sCycle = component.openNull(dsData.Tables(0).Rows(0).Item("RecurringCycle"), False)
                sProductName = component.openNull(dsData.Tables(0).Rows(0).Item("ProductName"), False)
                dAffiliateUnitPrice = component.Format_Double(component.openNull(dsData.Tables(0).Rows(0).Item("AffiliateUnitPrice"), False))
                dAffiliateRecurringPrice = component.Format_Double(component.openNull(dsData.Tables(0).Rows(0).Item("AffiliateRecurringPrice"), False))

                ' Kept as the string "1" or "0" because it is written straight into the INSERT
                ' text.
                If component.openBoolean(dsData.Tables(0).Rows(0).Item("ExcludeAffiliate")) = True Then
                    sExcludeAffiliate = "1"
                Else
                    sExcludeAffiliate = "0"
                End If
                sProductID = component.Request("ProductId", True)
                sHandling = component.openNull(dsData.Tables(0).Rows(0).Item("Handling"), False)
            End If
            dsData.Dispose()
        Else
            ' For request-built items the affiliate prices equal the posted prices, the item is
            ' never excluded from affiliates, and handling is "0".
            dRecurringPrice = component.Format_Double(component.Request("RecurringPrice", True))
            If dRecurringPrice > 0 Then
                bRecurringPrice = "1"
            End If
            dPrice = component.Format_Double(component.Request("Price", True))
            sCycle = component.Request("RecurringCycle", True)
            sProductName = component.RemoveHTML(clsEncoding.HTMLDecode(component.Request("Item", True)))
            dAffiliateUnitPrice = component.Format_Double(component.Request("Price", True))
            dAffiliateRecurringPrice = component.Format_Double(component.Request("RecurringPrice", True))
            sExcludeAffiliate = "0"
            sProductID = component.RemoveHTML(clsEncoding.HTMLDecode(component.Request("AddProductId", True)))
            sHandling = "0"
        End If

        ' A missing, non-numeric or non-positive quantity becomes 1: Val("abc") is 0, which gives
        ' 1, while "3" gives 3.
        If Val(component.Request("Quantity", True)) <= 0 Then
            dQuantity = 1
        Else
            dQuantity = Val(component.Request("Quantity", True))
        End If
        ' Makes sure an open invoice row exists for this ID. A new row is flagged inCart='1' with
        ' OrderStatus '0' and gets its own generated RecurringID.
        dsData = control.ExecuteSQL(1, "SELECT InvoiceID,isRecurring FROM Invoices WHERE OrderStatus='0' AND InvoiceID='" & InvoiceID & "'")
        If dsData.Tables(0).Rows.Count = 0 Then
            control.ExecuteSQL(0, "INSERT INTO Invoices (InvoiceID,UserID,OrderDate,DatePaid,OrderStatus,TransactionID,PaymentMethod,AffiliateID,DiscountCode,isRecurring,RecurringID,inCart,PortalID) VALUES ('" & InvoiceID & "','" & _
            component.FixWord(component.Session_User_ID()) & "','" & component.Format_Date(Date.Now(), 2, 0) & "','','0','','','" & _
            component.FixWord(sAffiliateID) & "','','" & bRecurringPrice & "','" & GetIdentity() & "','1','" & component.intPortalID & "')")
        ElseIf bRecurringPrice = "1" Then  'make sure that this invoice is flagged as recurring.
            control.ExecuteSQL(0, "UPDATE Invoices SET isRecurring='1' WHERE InvoiceID='" & (component.FixWord(component.openNull(dsData.Tables(0).Rows(0).Item("InvoiceID"), False))) & "'")
        End If
        dsData.Dispose()

        ' An existing line is matched by product name and ModuleID within the open invoice, not by
        ' ProductID. Adding the same name twice therefore merges into one line.
        dsData = control.ExecuteSQL(1, "SELECT IP.InvoiceProductID,IP.Quantity FROM Invoices_Products AS IP,Invoices AS INV WHERE IP.InvoiceID=INV.InvoiceID AND INV.InvoiceId='" & InvoiceID & "' AND INV.OrderStatus='0' AND IP.ProductName='" & component.FixWord(sProductName) & "' AND IP.ModuleID='" & component.Format_Double(component.Request("ModuleID", True)) & "'")
        If dsData.Tables(0).Rows.Count = 0 Then
            ' The new line gets its own generated ID, and the custom-field answers are saved
            ' against that line ID after the insert.
            sInvoiceProductID = GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Invoices_Products (InvoiceProductID,InvoiceID,ProductID,ModuleID,ProductName,UnitPrice,RecurringPrice,RecurringCycle,isRecurring,Handling,Quantity,AffiliateUnitPrice,AffiliateRecurringPrice,ExcludeAffiliate,LinkID,PortalID) VALUES ('" & sInvoiceProductID & "','" & component.FixWord(InvoiceID) & "','" & component.FixWord(sProductID) & "','" & component.Format_Double(component.Request("ModuleID", True)) & "','" & component.FixWord(sProductName) & "','" & component.FixWord(dPrice) & "','" & component.FixWord(dRecurringPrice) & "','" & component.FixWord(sCycle) & "','" & bRecurringPrice & "','" & sHandling & "','" & component.FixWord(dQuantity) & "','" & component.FixWord(dAffiliateUnitPrice) & "','" & component.FixWord(dAffiliateRecurringPrice) & "','" & component.FixWord(sExcludeAffiliate) & "','" & component.Format_Double(component.Request("LinkID", True)) & "','" & component.FixWord(component.intPortalID) & "')")

            component.Custom_Fields_Answers_Save(41, sProductID, sInvoiceProductID, sProductID)
        Else
            sInvoiceProductID = component.openNull(dsData.Tables(0).Rows(0).Item("InvoiceProductID"), False)
            ' The requested quantity is added to the stored one and the sum goes through CLng, so
            ' a fractional total is rounded. For example, 2 plus 1.5 gives 3.5, which is stored as
            ' 4.
            dQuantity = CLng(Val(component.openNull(dsData.Tables(0).Rows(0).Item("Quantity"), False)) + dQuantity)
            control.ExecuteSQL(0, "UPDATE Invoices_Products SET Quantity='" & dQuantity & "' WHERE InvoiceProductID='" & component.FixWord(sInvoiceProductID) & "'")
        End If
        dsData.Dispose()

        ' ContinueURL is URL-encoded so that its own query string travels as a single parameter of
        ' viewcart.aspx.
        component.Redirect("viewcart.aspx?ContinueURL=" & clsEncoding.UrlEncode(component.Request("ContinueURL", True)))

    End Sub
End Class
