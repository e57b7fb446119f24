''' <summary>
''' Completes a paid order. USR_Payments_Main checks that the invoice belongs to the customer the
''' payment names, hands it to PUB_Mark_Order_Paid and, when asked, renders a receipt.
''' PUB_Mark_Order_Paid sets the invoice to paid, walks its product rows to grant what each module
''' sells (ads, course places, a member class through PUB_Update_Class, numbered vouchers) plus any
''' newsletters a product subscribes the buyer to, and then mails the buyer. Invoice_Table builds
''' the items-and-total table that both the receipt and that mail show. All methods share the
''' class's database and helper objects.
''' </summary>
Public Class clsPayments
    Private control As New clsDBOpen
    Private component As New clsFunctions

    '****************************************************************
    '* Name: USR_Payments_Main
    '* Purpose: After a card gateway charged the customer: marks the
    '*          customer's invoice paid and shows the receipt
    '****************************************************************
    Public Function USR_Payments_Main(ByVal sCustomerID As String, ByVal sInvoiceID As String, ByVal dAmount As Object, ByVal sTransactionID As String, ByVal sCustomerData As String, ByVal bShowReceipt As Boolean) As String
        Dim sbPageSource As New StringBlock
        Dim DsSQL As DataSet
        Dim sBilling As String = ""

        ' The join needs both the invoice ID and the customer ID to match, so a payment naming
        ' another customer's invoice finds no row and marks nothing paid.
        DsSQL = control.ExecuteSQL(1, "SELECT INV.InvoiceID,M.EmailAddress FROM Invoices AS INV,Members AS M WHERE INV.UserID=M.UserID AND INV.InvoiceID='" & component.FixWord(sInvoiceID) & "' AND M.CustomerID='" & component.FixWord(sCustomerID) & "'")
        If DsSQL.Tables(0).Rows.Count = 0 Then
            DsSQL.Dispose()
            ' The transaction number goes into the message so the customer can quote the charge
            ' that matched no invoice.
            Return "<p class=""errorMsg"">" & component.LangText("Sorry, your invoice could not be found. Please contact us with your transaction number ~~" & sTransactionID & "~~.", True) & "</p>"
        End If
        ' Always marked with "Credit Card", and the member's stored email address (not one the
        ' gateway sent) receives the invoice mail.
        Call PUB_Mark_Order_Paid(sInvoiceID, sTransactionID, "Credit Card", component.openNull(DsSQL.Tables(0).Rows(0).Item("EmailAddress")))
        DsSQL.Dispose()

        ' The paid invoice is no longer the cart: the next item starts a new one.
        If Not HttpContext.Current Is Nothing AndAlso Not HttpContext.Current.Session Is Nothing Then
            ' Only an InvoiceID in the session that equals the paid one is dropped; a different
            ' cart held in the same session stays.
            If CStr(HttpContext.Current.Session("InvoiceID")) = sInvoiceID Then HttpContext.Current.Session.Remove("InvoiceID")
        End If

        If bShowReceipt Then
            sbPageSource.Send("<table class=""FieldsetBox"" width=""500"" align=""center"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
            sbPageSource.Send("<tr><td><b>" & component.LangText("Invoice Number", True) & "</b></td><td>" & clsEncoding.HTMLEncode(sInvoiceID) & "</td></tr>")
            sbPageSource.Send("<tr><td><b>" & component.LangText("Transaction Number", True) & "</b></td><td>" & clsEncoding.HTMLEncode(sTransactionID) & "</td></tr>")
            ' The amount shown is the one the caller passes in, not the invoice total that
            ' Invoice_Table computes below.
            sbPageSource.Send("<tr><td><b>" & component.LangText("Amount Paid", True) & "</b></td><td>" & component.Format_Currency(dAmount) & "</td></tr>")
            For Each sField As String In New String() {"x_first_name", "x_last_name", "x_address", "x_city", "x_zip", "x_country"}
                ' Each billing field is read out of the customer data by its tag name; empty
                ' fields are skipped, and the rest are joined with spaces and HTML-encoded.
                If component.ParseXML(sField, sCustomerData) <> "" Then sBilling = sBilling & clsEncoding.HTMLEncode(component.ParseXML(sField, sCustomerData)) & " "
            Next
            If sBilling <> "" Then sbPageSource.Send("<tr><td><b>" & component.LangText("Billed To", True) & "</b></td><td>" & Trim(sBilling) & "</td></tr>")
            sbPageSource.Send("</table><br/>")
            ' Runs after the marking above, so the table lists the invoice as it stands once paid.
            sbPageSource.Send(Invoice_Table(sInvoiceID))
        End If

        USR_Payments_Main = sbPageSource.HTMLsource
    End Function

    '****************************************************************
    '* Name: PUB_Mark_Order_Paid
    '* Purpose: Marks an invoice paid, gives the buyer what each product
    '*          bought and mails the buyer the invoice
    '****************************************************************
    Public Sub PUB_Mark_Order_Paid(ByVal sInvoiceID As String, ByVal sTransactionID As String, ByVal sPaymentMethod As String, ByVal sEmailAddress As String)
        Dim DsSQL As DataSet
        Dim DsSQL2 As DataSet
        Dim DsSQL3 As DataSet
        Dim SQLRow As DataRow
        Dim sUserID As String
        Dim sProductID As String
        Dim ModelArray() As String
        Dim q As Integer
        Dim Message As String

        ' An invoice already paid (or shipped, ...) keeps what it gave: nothing is given or mailed twice. One
        ' stored as paid by the admin's invoice form before it was ever marked has no DatePaid yet.
        DsSQL = control.ExecuteSQL(1, "SELECT UserID FROM Invoices WHERE InvoiceID='" & component.FixWord(sInvoiceID) & "' AND (OrderStatus='0' OR DatePaid IS NULL OR DatePaid='')")
        ' No row means the invoice is unknown or already marked; the method then changes nothing
        ' and sends no mail.
        If DsSQL.Tables(0).Rows.Count = 0 Then
            DsSQL.Dispose()
            Exit Sub
        End If
        sUserID = component.openNull(DsSQL.Tables(0).Rows(0).Item("UserID"))
        DsSQL.Dispose()

        ' Setting OrderStatus to '1' and filling DatePaid is what makes the guard query fail on
        ' any later call for this invoice, e.g. when the gateway reports the same payment twice.
        control.ExecuteSQL(0, "UPDATE Invoices SET OrderStatus='1',inCart='0',DatePaid='" & component.Format_Date(Now, 2, 0) & "',TransactionID='" & component.FixWord(sTransactionID) & "',PaymentMethod='" & component.FixWord(sPaymentMethod) & "' WHERE InvoiceID='" & component.FixWord(sInvoiceID) & "'")

        DsSQL = control.ExecuteSQL(1, "SELECT InvoiceProductID,ProductID,ModuleID,ProductName,Quantity,LinkID FROM Invoices_Products WHERE InvoiceID='" & component.FixWord(sInvoiceID) & "'")
        For Each SQLRow In DsSQL.Tables(0).Rows
            sProductID = component.openNull(SQLRow.Item("ProductID"))

            ' ModuleID picks what the row grants; a row from any other module gets only the
            ' newsletter step below.
            Select Case Val(component.openNull(SQLRow.Item("ModuleID")))

                Case 2 ' ADVERTISEMENTS

                    ' LinkID holds the ad's ID, and the UserID test limits the change to an ad the
                    ' buyer owns.
                    control.ExecuteSQL(0, "UPDATE Advertisements SET Status='1' WHERE AdID='" & component.FixWord(component.openNull(SQLRow.Item("LinkID"))) & "' AND UserID='" & component.FixWord(sUserID) & "'")

                Case 37 ' ELEARNING

                    ' Courses are matched by name against the product name, so every inactive
                    ' enrolment of the buyer in a course with that name is switched on.
                    control.ExecuteSQL(0, "UPDATE ELearnStudents SET Active='1' WHERE Active='0' AND UserID='" & component.FixWord(sUserID) & "' AND CourseID IN (SELECT CourseID FROM ELearnCourses WHERE CourseName='" & component.FixWord(component.openNull(SQLRow.Item("ProductName"))) & "')")

                Case 38 ' CLASS: the plan's model number is <plan>-<class id>

                    DsSQL2 = control.ExecuteSQL(1, "SELECT ModelNumber FROM ShopProducts WHERE ProductID='" & component.FixWord(sProductID) & "' AND ModuleID='38'")
                    If DsSQL2.Tables(0).Rows.Count > 0 Then
                        ' The second dash-separated piece, read with Val, is the class ID:
                        ' "GOLD-4" gives class 4; a model number without a dash moves the member
                        ' nowhere.
                        ModelArray = Split(component.openNull(DsSQL2.Tables(0).Rows(0).Item("ModelNumber")), "-")
                        If UBound(ModelArray) > 0 Then PUB_Update_Class(Val(ModelArray(1)), sUserID)
                    End If
                    DsSQL2.Dispose()

                Case 65 ' VOUCHERS

                    ' Counter is how many purchases of this voucher exist before this row, the
                    ' base for the new purchase numbers.
                    DsSQL2 = control.ExecuteSQL(1, "SELECT PurchaseCode,(SELECT Count(PurchaseID) FROM VouchersPurchased WHERE VoucherID=V.VoucherID) AS Counter FROM Vouchers AS V WHERE VoucherID='" & component.FixWord(sProductID) & "'")
                    If DsSQL2.Tables(0).Rows.Count > 0 Then
                        ' TotalPurchases grows by one per invoice row, whatever its quantity.
                        control.ExecuteSQL(0, "UPDATE Vouchers SET TotalPurchases=TotalPurchases+1 WHERE VoucherID='" & component.FixWord(sProductID) & "'")
                        ' At least one voucher is issued even for a quantity of 0 or a non-numeric
                        ' one.
                        For q = 1 To Math.Max(1, Val(component.openNull(SQLRow.Item("Quantity"))))
                            ' With 5 earlier purchases and quantity 2 this inserts counters 6 and
                            ' 7 with codes PurchaseCode-6 and PurchaseCode-7; CartID keeps the
                            ' invoice row that paid for them.
                            control.ExecuteSQL(0, "INSERT INTO VouchersPurchased (PurchaseID,VoucherID,Redeemed,CartID,Counter,PurchaseCode,PortalID,UserID) VALUES('" & GetIdentity() & "','" & component.FixWord(sProductID) & "','0','" & component.FixWord(component.openNull(SQLRow.Item("InvoiceProductID"))) & "','" & (Val(component.openNull(DsSQL2.Tables(0).Rows(0).Item("Counter"))) + q) & "','" & component.FixWord(component.openNull(DsSQL2.Tables(0).Rows(0).Item("PurchaseCode")) & "-" & (Val(component.openNull(DsSQL2.Tables(0).Rows(0).Item("Counter"))) + q)) & "','" & component.intPortalID & "','" & component.FixWord(sUserID) & "')")
                        Next
                    End If
                    DsSQL2.Dispose()

            End Select

            ' NEWSLETTERS THE PRODUCT SIGNS THE BUYER UP FOR
            If Val(sProductID) > 0 Then
                ' Only numeric product IDs above 0 reach here, for any module, since the lookup is
                ' by ProductID alone.
                DsSQL2 = control.ExecuteSQL(1, "SELECT NewsletID FROM ShopProducts WHERE ProductID='" & component.FixWord(sProductID) & "'")
                If DsSQL2.Tables(0).Rows.Count > 0 Then
                    ' NewsletID is a comma-separated list; blank or non-numeric entries read as 0
                    ' and are skipped.
                    For Each sLetterID As String In Split(component.openNull(DsSQL2.Tables(0).Rows(0).Item("NewsletID")), ",")
                        If Val(sLetterID) > 0 Then
                            DsSQL3 = control.ExecuteSQL(1, "SELECT NUserID FROM NewslettersUsers WHERE LetterID='" & component.FixWord(sLetterID) & "' AND UserID='" & component.FixWord(sUserID) & "'")
                            ' The existence check keeps a buyer from being subscribed to the same
                            ' newsletter twice; the letter ID fills both LetterID and NewsLetID.
                            If DsSQL3.Tables(0).Rows.Count = 0 Then control.ExecuteSQL(0, "INSERT INTO NewslettersUsers (NUserID,LetterID,NewsLetID,UserID,EmailAddress) VALUES('" & GetIdentity() & "','" & component.FixWord(sLetterID) & "','" & component.FixWord(sLetterID) & "','" & component.FixWord(sUserID) & "','" & component.FixWord(sEmailAddress) & "')")
                            DsSQL3.Dispose()
                        End If
                    Next
                End If
                DsSQL2.Dispose()
            End If
        Next
        DsSQL.Dispose()

        'vTiger: "Automatically add invoices to new orders."
        If (component.Setup(53, "vTigerEnable") = "Enable") And (component.Setup(53, "vTigerAdmin") <> "") And (component.Setup(53, "vTigerPass") <> "") And (component.Setup(53, "vTigerInvoices") = "Yes") Then
            ' Runs only when all four CRM settings are present and switched on, after the invoice
            ' and its grants are stored.
            Call New clsVTiger().PUB_CRM_Invoice_Add(sInvoiceID)
        End If

        'SEND EMAIL
        If sEmailAddress <> "" Then
            ' The stylesheet is linked by the master domain's full address because the mail is
            ' read outside the site.
            Message = "<link rel=""stylesheet"" type=""text/css"" href=""" & component.GetMasterDomain(False) & "/skins/public/styles/admin.css""/>"
            Message = Message & component.LangText("Greetings ~~" & component.GetUserInformation("Username", sUserID) & "~~,", True) & "<br/><br/>" & component.LangText("Thank you for your payment at ~~" & component.Setup(992, "WebSiteName") & "~~. Below is a copy of your invoice.", True) & "<br/><br/>"
            Message = Message & Invoice_Table(sInvoiceID)
            Message = Message & component.LangText("Payment Method", True) & ": " & clsEncoding.HTMLEncode(sPaymentMethod) & "<br/>"
            Message = Message & component.LangText("Transaction Number", True) & ": " & clsEncoding.HTMLEncode(sTransactionID) & "<br/><br/>"
            Message = Message & component.LangText("Thank you,", True) & "<br/>"
            Message = Message & component.Setup(992, "WebsiteName") & " Sales"
            ' Without an email address nothing is sent, yet the invoice stays paid and its grants
            ' stay given.
            component.Send_Email(sEmailAddress, component.Setup(992, "AdminEmailAddress"), component.Setup(992, "AdminEmailAddress"), component.LangText("Your Invoice", True), Message, "")
        End If
    End Sub

    '****************************************************************
    '* Name: PUB_Update_Class
    '* Purpose: Moves a member to a class, with the class's keys
    '****************************************************************
    Public Sub PUB_Update_Class(ByVal lngClassID As Long, ByVal sUserID As String)
        Dim DsSQL As DataSet

        ' An unknown class ID finds no row, and the member is left unchanged.
        DsSQL = control.ExecuteSQL(1, "SELECT KeyIDs FROM AccessClasses WHERE ID='" & lngClassID & "'")
        If DsSQL.Tables(0).Rows.Count > 0 Then
            ' The member's access keys are replaced by the class's keys, not merged with them, and
            ' ClassChanged records when.
            control.ExecuteSQL(0, "UPDATE Members SET AccessClass='" & lngClassID & "',AccessKeys='" & component.FixWord(component.openNull(DsSQL.Tables(0).Rows(0).Item("KeyIDs"))) & "',ClassChanged='" & component.Format_Date(Now, 2, 0) & "' WHERE UserID='" & component.FixWord(sUserID) & "'")
        End If
        DsSQL.Dispose()
    End Sub

    '****************************************************************
    '* Name: Invoice_Table
    '* Purpose: The invoice's items and grand total, as the invoice mail shows them
    '****************************************************************
    Private Function Invoice_Table(ByVal sInvoiceID As String) As String
        Dim sContent As New StringBlock
        Dim DsSQL As DataSet
        Dim SQLRow As DataRow
        Dim dPrice As Double
        Dim dTotal As Double = 0
        Dim dTax As Double = 0

        sContent.Send("<table class=""FieldsetBox"" width=""500"" align=""center"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
        sContent.Send("<tr class=""FieldsetBoxTitle""><td width=""290"">" & component.LangText("Product Name", True) & "</td><td width=""80"">" & component.LangText("Unit Price", True) & "</td><td width=""50"">" & component.LangText("Qty", True) & "</td><td width=""80"">" & component.LangText("Total Price", True) & "</td></tr>")
        ' Handling is per row, not per unit.
        DsSQL = control.ExecuteSQL(1, "SELECT ProductName,UnitPrice,RecurringPrice,Quantity,Handling FROM Invoices_Products WHERE InvoiceID='" & component.FixWord(sInvoiceID) & "'")
        For Each SQLRow In DsSQL.Tables(0).Rows
            ' The shown unit price adds the recurring price to the one-time price.
            dPrice = component.Format_Double(SQLRow.Item("UnitPrice")) + component.Format_Double(SQLRow.Item("RecurringPrice"))
            ' E.g. unit 10, recurring 5, quantity 2, handling 3: the row shows 15 and 30, and the
            ' grand total grows by 33.
            dTotal = dTotal + dPrice * Val(component.openNull(SQLRow.Item("Quantity"))) + component.Format_Double(SQLRow.Item("Handling"))
            sContent.Send("<tr><td>" & component.openNull(SQLRow.Item("ProductName")))
            If component.Format_Double(SQLRow.Item("Handling")) > 0 Then sContent.Send("<br/>&nbsp;&nbsp;&nbsp;&nbsp;" & component.LangText("Plus ~~" & component.Format_Currency(SQLRow.Item("Handling")) & "~~ Handling Fee", True))
            sContent.Send("</td><td>" & component.Format_Currency(dPrice) & "</td><td>" & component.openNull(SQLRow.Item("Quantity")) & "</td><td>" & component.Format_Currency(dPrice * Val(component.openNull(SQLRow.Item("Quantity")))) & "</td></tr>")
        Next
        DsSQL.Dispose()
        ' The tax the cart charged, kept on the invoice.
        DsSQL = control.ExecuteSQL(1, "SELECT Tax FROM Invoices WHERE InvoiceID=@p0", sInvoiceID)
        ' Tax comes from the invoice itself, not from the item rows, so it is added once to the
        ' total.
        If DsSQL.Tables(0).Rows.Count > 0 Then dTax = Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("Tax")))
        DsSQL.Dispose()
        ' A tax of 0 or less adds no line and leaves the total as the items give it.
        If dTax > 0 Then
            dTotal = dTotal + dTax
            sContent.Send("<tr><td colspan=""3"" align=""right"">" & component.LangText("Tax", True) & "</td><td>" & component.Format_Currency(dTax) & "</td></tr>")
        End If
        sContent.Send("<tr class=""FieldsetBoxTitle""><td colspan=""3"" align=""right"">" & component.LangText("Grand Total:", True) & "</td><td align=""center"">" & component.Format_Currency(dTotal) & "</td></tr>")
        sContent.Send("</table><br/>")

        Invoice_Table = sContent.HTMLsource
    End Function

End Class
