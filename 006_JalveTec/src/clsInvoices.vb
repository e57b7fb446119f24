
''' <summary>
''' Manages shop invoices for an admin area. It renders the invoice list, the add/edit form and the
''' monthly sales stats as HTML strings, saves edits posted from that form, and applies bulk actions
''' (delete, mark paid, mark not paid) to a comma-separated InvoiceID request value. PUB_Invoices
''' links each invoice to the form built by PUB_Invoices_Modify. That form posts InvoiceID, UserID,
''' OrderStatus, OrderDate, per-line Qty fields, the InvoiceProductID list and AddedProducts back to
''' PUB_Invoices_Save, which writes Invoices and Invoices_Products and can email a rebuilt invoice.
''' Un-paying and deleting both send each invoice line through PUB_Orders_Delete_Related to undo
''' module-specific effects, while paying goes through clsPayments.PUB_Mark_Order_Paid. New rows are
''' stamped with component.intPortalID, and the list, edit, delete and un-pay queries filter on it.
''' </summary>
Public Class clsInvoices
    ''' <summary>
    ''' Shared database helper. ExecuteSQL with mode 1 is used wherever a DataSet is read back, and
    ''' mode 0 is used for INSERT, UPDATE and DELETE statements whose result is ignored.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Shared helper that supplies request values, localised text, formatting, setup values, HTML
    ''' widgets, email and redirects to every method here.
    ''' </summary>
    Private component As New clsFunctions
    ''' <summary>
    ''' Module key passed to Filter_Inputs, Filter_Where_Clause, Filter_Effect, Filter_QueryString
    ''' and startTable, so the list, its paging links and the edit form all use the same filter key.
    ''' </summary>
    Const GetModuleID As Long = 64

    ''' <summary>
    ''' Saves the invoice posted from the PUB_Invoices_Modify form, then builds an HTML invoice
    ''' message and redirects. The order is: look up the member, optionally mark the invoice paid,
    ''' insert or update the Invoices row, update or delete each existing line by its Qty field,
    ''' insert each added product with quantity 1, then mail and redirect. When UserID matches no
    ''' Members row, nothing is written, but the message is still built and the email and redirect
    ''' still run.
    ''' </summary>
    Public Sub PUB_Invoices_Save(ByVal sPageName As String)

        Dim iterator As Integer
        Dim main As Integer
        Dim iCount As Integer
        Dim DsSQL As New DataSet
        Dim DsSQL2 As New DataSet
        Dim DsPrice As New DataSet
        Dim MARows As DataRow
        Dim Message As String
        Dim DeletedProduct As String
        Dim FormArray() As String
        Dim FormArray2() As String
        Dim ReferralID As String
        Dim Recurring As Integer
        Dim LimitOneActive As Integer
        Dim PaymentType As String
        Dim ordertotal As Double
        Dim Qty As Integer
        Dim CurrentTotal As Double
        Dim TotalHandling As Double
        Dim CurrentHandling As Double
        Dim Payments As New clsPayments
        Dim dTax As Double = 0

        FormArray = Nothing
        FormArray2 = Nothing
        ordertotal = 0
        TotalHandling = 0

        ' The message opens with a stylesheet link built from the master domain, so the mailed
        ' HTML can use the FieldsetBox table classes emitted below.
        Message = "<link rel=""stylesheet"" type=""text/css"" href=""" & component.GetMasterDomain(False) & "/skins/public/styles/admin.css""/>"

        ' The username and site name are placed between ~~ markers inside the LangText strings,
        ' the same pattern used later for the handling-fee lines.
        Message = Message & component.LangText("Greetings ~~" & component.GetUserInformation("Username", component.Request("UserID", True)) & "~~,", True) & "<br/><br/>" & component.LangText("Thank you for your purchase at ~~" & component.Setup(992, "WebSiteName") & "~~. Below is a copy of your invoice.", True) & "<br/><br/>"

        Message = Message & "<table class=""FieldsetBox"" width=""500"" align=""center"" border=""0"" cellpadding=""0"" cellspacing=""0"">"
        Message = Message & "<tr class=""FieldsetBoxTitle""><td width=""290"">" & component.LangText("Product Name", True) & "</td><td width=""80"">" & component.LangText("Unit Price", True) & "</td><td width=""50"">" & component.LangText("Qty", True) & "</td><td width=""80"">" & component.LangText("Total Price", True) & "</td></tr>"

        'GET USER'S INFO
        DsSQL2 = control.ExecuteSQL(1, "SELECT ReferralID,EmailAddress FROM Members WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'")
        ' The whole save depends on the member existing. The ReferralID and EmailAddress read here
        ' are reused for a new invoice's AffiliateID and for both mark-paid calls.
        If DsSQL2.Tables(0).Rows.Count > 0 Then

            If Val(component.Request("OrderStatus", True)) = 1 Then PaymentType = "Manual"

            ' The member's ReferralID becomes the AffiliateID only when a new invoice is inserted.
            ' The UPDATE branch below leaves an existing AffiliateID as stored.
            ReferralID = component.openNull(DsSQL2.Tables(0).Rows(0).Item("ReferralID"))

            ' Any status above zero triggers PUB_Mark_Order_Paid here, including the shipping and
            ' later states, not only 1. It runs before the Invoices row below is inserted or
            ' updated, and the InvoiceID is passed as both of its first two arguments with Manual
            ' as the method.
            If Val(component.Request("OrderStatus", True)) > 0 Then
                Call Payments.PUB_Mark_Order_Paid(component.Request("InvoiceID", True), component.Request("InvoiceID", True), "Manual", component.openNull(DsSQL2.Tables(0).Rows(0).Item("EmailAddress")))
            End If

            ' Looks up the existing invoice. Its stored Tax is kept in dTax for the email totals,
            ' and the row count decides between INSERT and UPDATE.
            DsSQL = control.ExecuteSQL(1, "SELECT InvoiceID,Tax FROM Invoices WHERE InvoiceID='" & component.FixWord(component.Request("InvoiceID", True)) & "'")
            If DsSQL.Tables(0).Rows.Count > 0 Then dTax = Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("Tax")))
            ' A new invoice gets a fresh RecurringID from GetIdentity, an empty DatePaid,
            ' TransactionID, PaymentMethod and DiscountCode, and inCart 1 only when OrderStatus is
            ' 0. The UPDATE branch applies the same inCart rule and rewrites status, date and
            ' user, but leaves Tax, AffiliateID and DiscountCode untouched.
            If DsSQL.Tables(0).Rows.Count = 0 Then
                ' Insert Invoice ID
                control.ExecuteSQL(0, "INSERT INTO Invoices (InvoiceID,UserID,OrderDate,DatePaid,OrderStatus,TransactionID,PaymentMethod,AffiliateID,DiscountCode,isRecurring,RecurringID,inCart,PortalID) VALUES ('" & component.FixWord(component.Request("InvoiceID", True)) & "','" & component.FixWord(component.Request("UserID", True)) & "','" & component.FixWord(component.Request("OrderDate", True)) & "','','" & Val(component.Request("OrderStatus", True)) & "','','','" & component.FixWord(ReferralID) & "','','0','" & GetIdentity() & "','" & IIf(Val(component.Request("OrderStatus", True)) = 0, "1", "0") & "','" & component.intPortalID & "')")
            Else
                ' Update Invoice ID
                control.ExecuteSQL(0, "UPDATE Invoices SET OrderStatus='" & Val(component.Request("OrderStatus", True)) & "',OrderDate='" & component.FixWord(component.Request("OrderDate", True)) & "',UserID='" & component.FixWord(component.Request("UserID", True)) & "',inCart='" & IIf(Val(component.Request("OrderStatus", True)) = 0, "1", "0") & "' WHERE InvoiceID='" & component.FixWord(component.Request("InvoiceID", True)) & "'")
            End If
            DsSQL.Dispose()

            ' INSERT INVOICE PRODUCTS

            FormArray = Split(component.Request("InvoiceProductID", True), ",")

            ' Each ID in the posted list is handled through its own Qty<ID> field. The list built
            ' by PUB_Invoices_Modify begins with a comma, so element 0 is an empty string and
            ' takes the Qty = 0 path.
            For iterator = 0 To UBound(FormArray)
                ' Val returns 0 for an empty or non-numeric box, so clearing a quantity in the
                ' form removes that line instead of saving zero.
                Qty = Val(component.Request("Qty" & FormArray(iterator), True))
                ' DELETE IF QUANTITY IS EMPTY
                If Qty = 0 Then

                    control.ExecuteSQL(0, "DELETE FROM Invoices_Products WHERE InvoiceProductID='" & component.FixWord(FormArray(iterator)) & "'")

                Else
                    ' Reads the line joined to its invoice and member, taking Handling from the
                    ' current ShopProducts row rather than the Handling stored on the line.
                    ' Because these are inner joins, a line whose invoice or member row is gone
                    ' yields no row and is left alone.
                    DsSQL = control.ExecuteSQL(1, "SELECT IP.InvoiceProductID,IP.ProductID,IP.ProductName,IP.UnitPrice,IP.RecurringPrice,IP.Quantity,INV.OrderStatus,M.EmailAddress,(SELECT Handling FROM ShopProducts WHERE ProductID=IP.ProductID) AS Handling FROM Invoices AS INV,Invoices_Products AS IP,Members AS M WHERE INV.InvoiceID=IP.InvoiceID AND INV.UserID=M.UserID AND IP.InvoiceProductID='" & component.FixWord(FormArray(iterator)) & "'")
                    If DsSQL.Tables(0).Rows.Count > 0 Then
                        ' The unit price throughout this class is UnitPrice plus RecurringPrice.
                        ' Example: UnitPrice 10, RecurringPrice 5 and Quantity 2 add (10 + 5) * 2
                        ' = 30 to ordertotal.
                        ordertotal = ordertotal + Val((Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("UnitPrice"))) + Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("RecurringPrice")))) * Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("Quantity"))))
                        Message = Message & "<tr><td>" & component.openNull(DsSQL.Tables(0).Rows(0).Item("ProductName"))
                        ' Handling is added once per line and is not multiplied by quantity.
                        ' TotalHandling only holds the current line's fee for the message text,
                        ' while ordertotal accumulates it. Example: the 30 line above with
                        ' Handling 4 brings ordertotal to 34.
                        If component.Format_Double(component.openNull(DsSQL.Tables(0).Rows(0).Item("Handling"))) > 0 Then
                            TotalHandling = component.Format_Double(component.openNull(DsSQL.Tables(0).Rows(0).Item("Handling")))
                            Message = Message & "<br/>&nbsp;&nbsp;&nbsp;&nbsp;" & component.LangText("Plus ~~" & component.Format_Currency(TotalHandling) & "~~ Handling Fee", True)
                            ordertotal = ordertotal + TotalHandling
                        End If
                        ' The Unit Price cell shows the same UnitPrice plus RecurringPrice sum
                        ' that is used for the line total.
                        Message = Message & "</td><td>" & component.Format_Currency(Val(Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("UnitPrice"))) + Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("RecurringPrice"))))) & "</td>"
                        Message = Message & "<td>" & component.openNull(DsSQL.Tables(0).Rows(0).Item("Quantity")) & "</td>"
                        Message = Message & "<td>" & component.Format_Currency(Val((Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("UnitPrice"))) + Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("RecurringPrice")))) * Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("Quantity"))))) & "</td></tr>"


                        'UPDATE ORDER QTY
                        control.ExecuteSQL(0, "UPDATE Invoices_Products SET Quantity='" & Val(Qty) & "' WHERE InvoiceProductID='" & component.FixWord(FormArray(iterator)) & "'")
                    End If
                    DsSQL.Dispose()
                End If
            Next

            ' INSERT NEW PRODUCTS
            FormArray2 = Split(component.Request("AddedProducts", True), ",")
            ' The loop starts at 1, so the first comma-separated entry is never read, and blank
            ' entries are skipped by the check below. Example: a value of ",12,,15" adds products
            ' 12 and 15 and nothing else.
            For iterator = 1 To UBound(FormArray2)
                If FormArray2(iterator) <> "" Then
                    ' Prices, cycle, affiliate prices, the affiliate flag and handling are copied
                    ' from the current ShopProducts row into the new invoice line. Later product
                    ' edits therefore do not change this line.
                    DsSQL = control.ExecuteSQL(1, "SELECT ProductID,ProductName,UnitPrice,RecurringPrice,RecurringCycle,AffiliateUnitPrice,AffiliateRecurringPrice,ExcludeAffiliate,Handling FROM ShopProducts WHERE ProductID='" & component.FixWord(FormArray2(iterator)) & "'")
                    If DsSQL.Tables(0).Rows.Count > 0 Then
                        ' An added product counts once, as UnitPrice plus RecurringPrice with no
                        ' quantity factor, which matches the Quantity of 1 written by the INSERT
                        ' below.
                        ordertotal = ordertotal + Val(Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("UnitPrice"))) + Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("RecurringPrice"))))
                        Message = Message & "<tr><td>" & component.openNull(DsSQL.Tables(0).Rows(0).Item("ProductName"))
                        If component.Format_Double(component.openNull(DsSQL.Tables(0).Rows(0).Item("Handling"))) > 0 Then
                            TotalHandling = component.Format_Double(component.openNull(DsSQL.Tables(0).Rows(0).Item("Handling")))
                            Message = Message & "<br/>&nbsp;&nbsp;&nbsp;&nbsp;" & component.LangText("Plus ~~" & component.Format_Currency(TotalHandling) & "~~ Handling Fee", True)
                            ordertotal = ordertotal + TotalHandling
                        End If

                        Message = Message & "</td><td>" & component.Format_Currency(Val(Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("UnitPrice"))) + Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("RecurringPrice"))))) & "</td><td>1</td>"
                        Message = Message & "<td>" & component.Format_Currency(Val(Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("UnitPrice"))) + Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("RecurringPrice"))))) & "</td></tr>"

                        ' RECURRING (isRecurring) AND KEPT OUT OF AFFILIATE PAY (ExcludeAffiliate)
                        LimitOneActive = IIf(Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("RecurringPrice"))) > 0, 1, 0)
                        Recurring = IIf(component.openBoolean(DsSQL.Tables(0).Rows(0).Item("ExcludeAffiliate")), 1, 0)

                        ' Each added line gets a new InvoiceProductID from GetIdentity, ModuleID
                        ' 41 (the value ADM_Monthly_Stats checks before looking up handling),
                        ' Quantity 1 and the current portal ID.
                        control.ExecuteSQL(0, "INSERT INTO Invoices_Products (InvoiceProductID,InvoiceID,ProductID,ModuleID,ProductName,UnitPrice,RecurringPrice,RecurringCycle,isRecurring,Quantity,Handling,AffiliateUnitPrice,AffiliateRecurringPrice,ExcludeAffiliate,PortalID) VALUES ('" & GetIdentity() & "','" & component.FixWord(component.Request("InvoiceID", True)) & "','" & component.FixWord(FormArray2(iterator)) & "','41','" & component.FixWord(component.openNull(DsSQL.Tables(0).Rows(0).Item("ProductName"))) & "','" & component.FixWord(component.openNull(DsSQL.Tables(0).Rows(0).Item("UnitPrice"))) & "','" & component.FixWord(component.openNull(DsSQL.Tables(0).Rows(0).Item("RecurringPrice"))) & "','" & component.FixWord(component.openNull(DsSQL.Tables(0).Rows(0).Item("RecurringCycle"))) & "','" & LimitOneActive & "','1','" & component.Format_Double(component.openNull(DsSQL.Tables(0).Rows(0).Item("Handling"))) & "','" & component.FixWord(component.openNull(DsSQL.Tables(0).Rows(0).Item("AffiliateUnitPrice"))) & "','" & component.FixWord(component.openNull(DsSQL.Tables(0).Rows(0).Item("AffiliateRecurringPrice"))) & "','" & component.FixWord(Recurring) & "','" & component.FixWord(component.intPortalID) & "')")
                    End If
                    DsSQL.Dispose()
                End If
            Next

            ' A new invoice has no row when it is marked above: saved as paid, it is marked once it and its products are stored.
            If Val(component.Request("OrderStatus", True)) = 1 Then Call Payments.PUB_Mark_Order_Paid(component.Request("InvoiceID", True), component.Request("InvoiceID", True), "Manual", component.openNull(DsSQL2.Tables(0).Rows(0).Item("EmailAddress")))
        End If
        DsSQL2.Dispose()

        ' Tax comes only from an invoice that already existed. A new invoice keeps dTax 0 and gets
        ' no tax row. Example: ordertotal 34 and Tax 2.5 pass 36.5 to Format_Currency for the
        ' Grand Total.
        If dTax > 0 Then Message = Message & "<tr><td colspan=""3"" align=""right"">" & component.LangText("Tax", True) & "</td><td align=""center"">" & component.Format_Currency(dTax) & "</td></tr>"
        Message = Message & "<tr class=""FieldsetBoxTitle""><td colspan=""3"" align=""right"">" & component.LangText("Grand Total:", True) & "</td><td align=""center"">" & component.Format_Currency(ordertotal + dTax) & "</td></tr>"
        Message = Message & "</table><br/>"
        Message = Message & component.LangText("Thank you,", True) & "<br/>"
        Message = Message & component.Setup(992, "WebsiteName") & " Sales"


        'SEND EMAIL
        If Val(component.Request("SendEmail", True)) = 1 Then
            ' The first argument is the member's address, looked up again by UserID through
            ' GetUserInformation. The admin address from setup fills both the second and the third
            ' arguments.
            component.Send_Email(component.GetUserInformation("EmailAddress", component.Request("UserID", True)), component.Setup(992, "AdminEmailAddress"), component.Setup(992, "AdminEmailAddress"), component.LangText("Your Invoice", True), Message, "")
        End If


        ' Callers that show invoices inside a member or portal screen return to their Invoices
        ' action for the same user. Any other page gets only the portal ID appended.
        If InStr(sPageName, "admmembers.aspx", CompareMethod.Text) > 0 Or InStr(sPageName, "admportals.aspx", CompareMethod.Text) > 0 Then

            component.Redirect(sPageName & "?DoAction=Invoices&UserID=" & component.FixWord(component.Request("UserID", True)) & "&PortalID=" & component.intPortalID)

        Else

            component.Redirect(sPageName & "?PortalID=" & component.intPortalID)

        End If

    End Sub

    ''' <summary>
    ''' Builds the add/edit invoice form as an HTML string. When the requested InvoiceID is not
    ''' found in this portal, it prepares a new invoice numbered by GetIdentity for the requested
    ''' UserID. Otherwise it loads the stored invoice and its member. The hidden fields it writes
    ''' (InvoiceID, UserID, AddedProducts, InvoiceProductID) are the ones PUB_Invoices_Save reads
    ''' back.
    ''' </summary>
    Public Function PUB_Invoices_Modify(ByVal sUserID As String, ByVal sPageName As String) As String
        Dim sInvoiceID As String
        Dim sUsername As String
        Dim sReferralID As String
        Dim sDiscountCode As String
        Dim sOrderDate As String
        Dim DsSQL As DataSet
        Dim sStatus As String
        Dim sContent As New StringBlock
        Dim iStatus As Integer
        Dim iterator As Integer
        Dim DsSQL2 As DataSet
        Dim iTotal As Double
        Dim Qty As Integer
        Dim CurrentTotal As Double
        Dim TotalHandling As Double
        Dim CurrentHandling As Double
        Dim DsSQL3 As DataSet
        Dim TempField As String
        Dim CustomerArray As String
        Dim SQLRow As DataRow
        Dim SQLRow2 As DataRow
        Dim dTax As Double = 0


        sUsername = ""
        sInvoiceID = ""
        sUserID = ""
        sDiscountCode = ""
        sReferralID = ""
        sOrderDate = ""
        iStatus = 0
        iTotal = 0
        CurrentTotal = 0
        CurrentHandling = 0
        CustomerArray = ""

        DsSQL = New DataSet
        ' The query is limited to the current portal, so an InvoiceID belonging to another portal
        ' falls into the Add Invoice branch with a new number.
        DsSQL = control.ExecuteSQL(1, "SELECT INV.*,M.Username,M.ReferralID AS MemberReferral FROM Invoices AS INV,Members AS M WHERE INV.UserID=M.UserID AND INV.InvoiceID='" & component.FixWord(component.Request("InvoiceID", True)) & "' AND INV.PortalID='" & component.intPortalID & "'")
        If DsSQL.Tables(0).Rows.Count = 0 Then
            sStatus = "Add Invoice"
            sInvoiceID = GetIdentity()
            sUserID = component.Request("UserID", True)
            sDiscountCode = component.LangText("N/A", True)
            ' Now is assigned to a String, so the date passes through its string form before
            ' Format_Date reformats it for the textbox.
            sOrderDate = Now
        Else
            sStatus = "Edit Invoice"
            sInvoiceID = component.Request("InvoiceID", True)
            sUserID = component.openNull(DsSQL.Tables(0).Rows(0).Item("UserID"))
            If sUserID = "" Then sUserID = component.GetUserID(component.openNull(DsSQL.Tables(0).Rows(0).Item("Username")))
            sDiscountCode = component.openNull(DsSQL.Tables(0).Rows(0).Item("DiscountCode"))
            If sDiscountCode = "" Then sDiscountCode = component.LangText("N/A", True)
            sOrderDate = component.openNull(DsSQL.Tables(0).Rows(0).Item("OrderDate"))
            ' The referral comes from the member's current ReferralID, not from the invoice's
            ' AffiliateID. A blank value or "0" means there is none.
            sReferralID = component.openNull(DsSQL.Tables(0).Rows(0).Item("MemberReferral"))
            If sReferralID = "" Or sReferralID = "0" Then sReferralID = ""
            iStatus = Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("OrderStatus")))
            dTax = Val(component.openNull(DsSQL.Tables(0).Rows(0).Item("Tax")))
        End If
        DsSQL.Dispose()


        ' GET USERNAME IF IT IS AN AFFILIATE
        If sReferralID <> "" Then
            ' The ReferralID holds an AffiliateID. It is replaced by that affiliate's UserID only
            ' when the affiliate is active and not deleted; otherwise the raw value is kept and
            ' still shown as the Referral ID link.
            DsSQL = control.ExecuteSQL(1, "SELECT UserID FROM Members WHERE AffiliateID='" & component.FixWord(sReferralID) & "' AND Active='1' AND Deleted='0'")
            If DsSQL.Tables(0).Rows.Count > 0 Then sReferralID = component.openNull(DsSQL.Tables(0).Rows(0).Item("UserID"))
            DsSQL.Dispose()
        End If

        ' The three Verify_Form calls register InvoiceID, UserID and OrderDate for the Verify
        ' check that the form buttons call. The START and END markers bracket the group.
        sContent.Send(component.Verify_Form("frmProduct", "InvoiceID", "Invoice Number", "String", "START", "", "", "Verify", False, "1", False, True))

        sContent.Send(component.Verify_Form("frmProduct", "UserID", "No User Added", "String", "", "", "", "Verify", False, "1", False, True))

        sContent.Send(component.Verify_Form("frmProduct", "OrderDate", "Order Date", "String", "END", "", "", "Verify", False, "1", False, True))

        sContent.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sContent.Send("function setupCalendars()")
        sContent.Send("{")

        ' CALENDAR
        sContent.Send("Calendar.setup({dateField: 'OrderDate',triggerElement: 'OrderDate',dateFormat: '" & component.GetDateFormat & "'})")
        ' Binds the calendar to both the OrderDate textbox and the imgOrderDate icon emitted
        ' further down, using the site's date format.
        sContent.Send("Calendar.setup({dateField: 'OrderDate',triggerElement: 'imgOrderDate',dateFormat: '" & component.GetDateFormat & "'})")
        sContent.Send("}")
        ' setupCalendars runs on the window load event, after the textbox and icon it binds to
        ' exist in the page.
        sContent.Send("Event.observe(window, 'load', function() { setupCalendars() })")
        sContent.Send("</script>")


        ' The form posts back to the calling page with DoAction=SaveModifyOrder.
        sContent.Send(component.startFieldset(sPageName & "?DoAction=SaveModifyOrder", sStatus, "Product"))

        sContent.Send(component.insHidden("PortalID", component.intPortalID))
        ' For a new invoice, the number generated above travels in this field, so the save inserts
        ' a row under that same number.
        sContent.Send(component.insHidden("InvoiceID", sInvoiceID))
        ' TempField starts empty and is written by the script on each quantity box below.
        sContent.Send(component.insHidden("TempField", ""))
        sContent.Send(component.insHidden("UserID", sUserID))
        ' AddedProducts starts empty. PUB_Invoices_Save splits it and reads from index 1.
        sContent.Send(component.insHidden("AddedProducts", ""))


        ' FILTER
        sContent.Send(component.Filter_Inputs(GetModuleID))

        ' From here on, sUserID may hold the localised N/A text for the user link. The hidden
        ' UserID field above was already written with the real, possibly empty, value.
        If sUserID = "" Then sUserID = component.LangText("N/A", True)

        sContent.Send(component.makeLabel("Invoice #"))
        sContent.Send(sInvoiceID & "<br/>")

        sContent.Send(component.makeLabel("Username"))
        ' UrlEncode keeps user IDs that contain special characters intact in the member link query
        ' string.
        sContent.Send("<span id=""invuser"">" & component.insHref("/cwadmin/admmembers.aspx?DoAction=ModifyMember&UserID=" & clsEncoding.UrlEncode(sUserID) & "&PortalID=" & component.intPortalID, component.UserIDRead(sUserID), "_blank", False) & "</span> : ")
        ' Only the link text differs between a new and an existing invoice; both call invAddUser
        ' with the portal ID.
        If sStatus = "Add Invoice" Then
            sContent.Send(component.insHref("javascript:invAddUser('" & component.intPortalID & "')", "Add User"))
        Else
            sContent.Send(component.insHref("javascript:invAddUser('" & component.intPortalID & "')", "Change User"))
        End If
        sContent.Send("<br/>")

        sContent.Send(component.makeLabel("Discount Code"))
        sContent.Send(sDiscountCode & "<br/>")

        sContent.Send(component.makeLabel("Order Status"))
        ' Option values 0 to 8 match the cases of PUB_Order_Status. Option 0 has no selected test
        ' because a select shows its first option when no other is marked.
        sContent.Send("<select name=""OrderStatus"">")
        sContent.Send("<option value=""0"">" & component.LangText("Not Paid", True) & "</option>")
        sContent.Send("<option value=""1""" & IIf(iStatus = 1, " selected=""selected""", "") & ">" & component.LangText("Paid", True) & "</option>")
        sContent.Send("<option value=""2""" & IIf(iStatus = 2, " selected=""selected""", "") & ">" & component.LangText("Shipped (All)", True) & "</option>")
        sContent.Send("<option value=""3""" & IIf(iStatus = 3, " selected=""selected""", "") & ">" & component.LangText("Shipped (Partial)", True) & "</option>")
        sContent.Send("<option value=""4""" & IIf(iStatus = 4, " selected=""selected""", "") & ">" & component.LangText("Shipped (Multiple Packages)", True) & "</option>")
        sContent.Send("<option value=""5""" & IIf(iStatus = 5, " selected=""selected""", "") & ">" & component.LangText("Temporarity Out of Stock", True) & "</option>")
        sContent.Send("<option value=""6""" & IIf(iStatus = 6, " selected=""selected""", "") & ">" & component.LangText("Shipment Returned", True) & "</option>")
        sContent.Send("<option value=""7""" & IIf(iStatus = 7, " selected=""selected""", "") & ">" & component.LangText("Back Order", True) & "</option>")
        sContent.Send("<option value=""8""" & IIf(iStatus = 8, " selected=""selected""", "") & ">" & component.LangText("Voided", True) & "</option>")
        sContent.Send("</select><br/>")


        If sReferralID <> "" Then
            sContent.Send(component.makeLabel("Referral ID"))
            sContent.Send(component.insHref("/cwadmin/admmembers.aspx?DoAction=ModifyMember&UserID=" & clsEncoding.UrlEncode(sReferralID) & "&PortalID=" & component.intPortalID, component.UserIDRead(sReferralID), "", False) & "<br/>")
        End If

        sContent.Send(component.makeLabel("Order Date"))
        sContent.Send(component.insTextbox("OrderDate", "100", "15", component.Format_Date(sOrderDate, 1, 0)))
        sContent.Send(component.insImage("/images/admin/calendar.gif", "Select Date", "", "", True, "imgOrderDate"))

        'EMAIL USER
        sContent.Send("<center>" & component.insCheckbox("SendEmail", "1") & " " & component.LangText("Send a copy of the invoice to the user", True) & "</center>")

        sContent.Send("<br/>")
        sContent.Send("<table class=""FieldsetBox"" width=""500"" align=""center"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
        sContent.Send("<tr class=""FieldsetBoxTitle"">")
        sContent.Send("<td width=""290"">" & component.LangText("Product Name", True) & "</td>")
        sContent.Send("<td width=""80"" align=""center"">" & component.LangText("Unit Price", True) & "</td>")
        sContent.Send("<td width=""50"" align=""center"">" & component.LangText("Qty", True) & "</td>")
        sContent.Send("<td width=""80"" align=""center"">" & component.LangText("Total", True) & "</td>")
        sContent.Send("</tr>")


        ' LIST ITEMS
        DsSQL = control.ExecuteSQL(1, "SELECT IP.ProductID,IP.InvoiceProductID,IP.ProductID,IP.ProductName,IP.UnitPrice,IP.RecurringPrice,IP.RecurringCycle,IP.Quantity,(SELECT ProductName FROM ShopProducts WHERE ProductID=IP.ProductID) AS Mall_ProductName,IP.Handling FROM Invoices_Products AS IP WHERE IP.InvoiceID='" & component.FixWord(component.Request("InvoiceID", True)) & "'")
        ' Each stored line appends ",<InvoiceProductID>" to CustomerArray, giving a list such as
        ' ",a,b" for PUB_Invoices_Save to split.
        For Each SQLRow In DsSQL.Tables(0).Rows
            CurrentHandling = 0
            CustomerArray = CustomerArray & "," & component.openNull(SQLRow.Item("InvoiceProductID"))
            ' The line total excludes handling, which is added to iTotal at the end of the
            ' iteration. Example: 10 + 5 with Quantity 3 gives CurrentTotal 45, and Handling 4
            ' makes this row add 49 to iTotal.
            CurrentTotal = (Val(component.openNull(SQLRow.Item("UnitPrice"))) + Val(component.openNull(SQLRow.Item("RecurringPrice")))) * Val(component.openNull(SQLRow.Item("Quantity")))
            ' HIDDEN PRICE
            sContent.Send(component.insHidden("subprice" & component.openNull(SQLRow.Item("InvoiceProductID")), Val(component.openNull(SQLRow.Item("UnitPrice"))) + Val(component.openNull(SQLRow.Item("RecurringPrice")))))

            ' The row id is built from ProductID, while the Qty box and price cell below are keyed
            ' by InvoiceProductID.
            sContent.Send("<tr id=""Product" & component.openNull(SQLRow.Item("ProductID")) & """>")
            sContent.Send("<td valign=""top"">")
            ' The current ShopProducts name is preferred. The name stored on the line is used when
            ' the subquery finds no product or the product's name is empty.
            If component.openNull(SQLRow.Item("Mall_ProductName")) <> "" Then
                sContent.Send(component.openNull(SQLRow.Item("Mall_ProductName")))
            Else
                sContent.Send(component.openNull(SQLRow.Item("ProductName")))
            End If

            'CUSTOM FIELDS
            If component.openNull(SQLRow.Item("ProductID"), False) <> "" Then
                sContent.Send("<br/>")
                sContent.Send(component.Custom_Fields_ShopCart(component.openNull(SQLRow.Item("InvoiceProductID")), component.openNull(SQLRow.Item("ProductID"))))
            End If


            ' Unlike PUB_Invoices_Save, this uses the Handling stored on the line. The fee is also
            ' summed into TotalHandling for the InvoiceExtras field.
            If component.Format_Double(component.openNull(SQLRow.Item("Handling"))) > 0 Then
                CurrentHandling = component.Format_Double(component.openNull(SQLRow.Item("Handling")))
                TotalHandling = TotalHandling + CurrentHandling
                sContent.Send("<div style=""margin-left:40px""><i>" & component.LangText("Plus ~~" & component.Format_Currency(CurrentHandling) & "~~ Handling Fee", True) & "</i></div>")
            End If
            sContent.Send("</td>")

            sContent.Send("<td align=""center"" valign=""top"">" & component.Format_Currency(Val(component.openNull(SQLRow.Item("UnitPrice"))) + Val(component.openNull(SQLRow.Item("RecurringPrice")))) & "</td>")
            ' Two scripts are attached to the quantity box: a call to invCalculateTotal with the
            ' line ID, and an assignment of unit price times the parsed quantity to TempField. The
            ' unit price is written into the script as a literal number, for example 15 *
            ' parseInt(...).
            sContent.Send("<td align=""center"" valign=""top"">" & component.insTextbox("Qty" & component.openNull(SQLRow.Item("InvoiceProductID")), "50", "5", component.openNull(SQLRow.Item("Quantity")), "Textbox", "invCalculateTotal('" & component.openNull(SQLRow.Item("InvoiceProductID")) & "')", "", "document.getElementById('TempField').value=" & Val(component.openNull(SQLRow.Item("UnitPrice"))) + Val(component.openNull(SQLRow.Item("RecurringPrice"))) & " * parseInt(document.getElementById('Qty" & component.openNull(SQLRow.Item("InvoiceProductID")) & "').value);") & "</td>")
            sContent.Send("<td align=""center"" valign=""top"" id=""itemprice" & component.openNull(SQLRow.Item("InvoiceProductID")) & """>" & component.Format_Currency(CurrentTotal) & "</td>")
            sContent.Send("</tr>")

            'GET CUSTOM FIELDS ANSWERS
            DsSQL3 = New DataSet
            ' Custom field answers are stored under the line's InvoiceProductID with ModuleID 41.
            ' Each answer is listed as an extra full-width row beneath its line.
            DsSQL3 = control.ExecuteSQL(1, "SELECT FieldValue FROM CustomFieldUsers WHERE UniqueID='" & component.FixWord(component.openNull(SQLRow.Item("InvoiceProductID"))) & "' AND ModuleID='41' AND PortalID='" & component.intPortalID & "'")
            For Each SQLRow2 In DsSQL3.Tables(0).Rows
                sContent.Send("<tr id=""Product" & component.openNull(SQLRow.Item("ProductID")) & "2"">")
                sContent.Send("<td valign=""top"" colspan=""4""><span style=""padding-left:20px"">" & component.openNull(SQLRow2.Item("FieldValue")) & "</span></td>")
                sContent.Send("</tr>")
            Next
            DsSQL3.Dispose()
            iTotal = iTotal + CurrentTotal + CurrentHandling
        Next
        DsSQL.Dispose()

        ' NEW PRODUCT ROW
        sContent.Send("<tr>")
        ' NewProductList is an empty container placed above the totals.
        sContent.Send("<td colspan=""4""><div id=""NewProductList"" style=""width:500px""></div></td>")
        ' The tax row closes the row opened above and opens its own. The following Send closes
        ' whichever row is open, so rows stay balanced with or without tax.
        If dTax > 0 Then sContent.Send("</tr><tr><td colspan=""3"" align=""right"">" & component.LangText("Tax", True) & "</td><td align=""center"">" & component.Format_Currency(dTax) & "</td>")
        sContent.Send("</tr><tr class=""FieldsetBoxTitle"">")
        sContent.Send("<td colspan=""3"" align=""right"">" & component.LangText("Grand Total:", True) & "</td>")
        ' The Grand Total is the sum of line totals and handling plus stored tax. The idGrandTotal
        ' id marks the cell for page script.
        sContent.Send("<td align=""center"" id=""idGrandTotal"">" & component.Format_Currency(iTotal + dTax) & "</td>")
        sContent.Send("</tr>")
        sContent.Send("</table>")

        sContent.Send("<p align=""right"" style=""width:500px"">" & component.insHref("javascript:invAddProduct('" & component.intPortalID & "')", "Add Product") & "</p>")

        ' Comma list of line IDs, including its leading comma, read back by PUB_Invoices_Save as
        ' InvoiceProductID.
        sContent.Send(component.insHidden("InvoiceProductID", CustomerArray))
        ' InvoiceExtras carries handling plus tax as one number. Example: handling 4 and tax 2.5
        ' give 6.5.
        sContent.Send(component.insHidden("InvoiceExtras", TotalHandling + dTax))

        sContent.Send(component.FieldsetButtons("javascript:Verify()"))

        sContent.Send(component.endFieldset)
        PUB_Invoices_Modify = sContent.HTMLsource

    End Function

    ''' <summary>
    ''' Renders the paged invoice list for one member or, when sUserID is empty, for the whole
    ''' portal. It also renders the bulk-action form, which posts the checked InvoiceIDs to
    ''' adminvoices.aspx. Each invoice shown on the page costs one extra query to total its lines,
    ''' and the filter helpers add their WHERE clause and query-string parts under GetModuleID.
    ''' </summary>
    Public Function PUB_Invoices(ByVal sUserID As String, ByVal sPageName As String) As String

        Dim sContent As New StringBlock
        Dim DsSQL As DataSet
        Dim i As Integer
        Dim q As Integer
        Dim ordertotal As Double
        Dim listid As String
        Dim cycles As Integer
        Dim total As Integer
        Dim display As String
        Dim sql As String
        Dim currentpage As Integer
        Dim pages As Integer
        Dim rpp As Integer
        Dim start As Integer
        Dim ending As Integer
        Dim r As DataRow
        Dim actionArray As New ArrayList
        Dim actionValueArray As New ArrayList
        Dim strWhereClause As String
        Dim DsSQL2 As DataSet
        Dim DsSQL3 As DataSet
        Dim vrow As DataRow

        strWhereClause = ""
        ordertotal = 0
        listid = ""
        display = ""
        sql = ""
        cycles = 0
        pages = 0
        rpp = 0
        start = 0
        ending = 0
        currentpage = 0
        total = 0
        i = 0
        q = 0

        'CHEKCBOX FUNCTIONS IN THE TOP OF THE PAGE
        strWhereClause = component.Filter_Where_Clause(GetModuleID, False, "INV.")

        ' Filter_Effect output is sent ahead of the query results.
        sContent.Send(component.Filter_Effect(GetModuleID))

        If sUserID <> "" Then
            ' The clause from Filter_Where_Clause is appended just before ORDER BY. Sorting by
            ' OrderDate DESC puts the newest invoices on page 1.
            sql = "SELECT INV.InvoiceID,INV.OrderStatus,INV.OrderDate,INV.Tax,M.UserID,M.UserName,M.FirstName,M.LastName FROM Invoices AS INV,Members AS M WHERE INV.UserID=M.UserID AND INV.UserID='" & component.FixWord(sUserID) & "' AND INV.PortalID='" & component.intPortalID & "'" & strWhereClause & " ORDER BY INV.OrderDate DESC"
            display = "Invoices for ~~" & component.UserIDRead(sUserID) & "~~"
        Else
            sql = "SELECT INV.InvoiceID,INV.OrderStatus,INV.OrderDate,INV.Tax,M.UserID,M.UserName,M.FirstName,M.LastName FROM Invoices AS INV,Members AS M WHERE INV.UserID=M.UserID AND INV.PortalID='" & component.intPortalID & "'" & strWhereClause & " ORDER BY INV.OrderDate DESC"
            display = "Invoices"
        End If

        DsSQL = New DataSet
        DsSQL = control.ExecuteSQL(1, sql)

        If DsSQL.Tables(0).Rows.Count = 0 Then
            sContent.Send("<p class=""errorMsg"">" & component.LangText("Sorry, there are no orders to list.", True) & "</p>")
        Else

            ' FORM
            sContent.Send(component.startForm("/cwadmin/adminvoices.aspx?PortalID=" & component.intPortalID, "frmOrders", "post", False))
            ' PageName and the requested UserID are carried along with the bulk-action post.
            sContent.Send(component.insHidden("PageName", sPageName))
            sContent.Send(component.insHidden("UserID", component.Request("UserID", True)))

            ' FILTER
            sContent.Send(component.Filter_Inputs(GetModuleID))

            ' FUNCTIONS
            actionArray.Add("Delete orders")
            ' Display texts and action values are paired by index, so each Add to actionArray
            ' needs its matching Add to actionValueArray in the same order.
            actionValueArray.Add("DeleteOrders")
            actionArray.Add("Mark as paid")
            actionValueArray.Add("MarkPaid")
            actionArray.Add("Mark as not paid")
            actionValueArray.Add("MarkNotPaid")
            sContent.Send(component.drawFilterTable(actionArray, actionValueArray, "frmOrders", True))

            ' LIST
            sContent.Send(component.startTable(GetModuleID))
            ' The title bar spans the seven columns drawn below.
            sContent.Send(component.drawTitleBar(display, "7"))

            sContent.Send(component.startRow())
            sContent.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            sContent.Send(component.drawColumn(2, 0, "Invoice #", True))
            sContent.Send(component.drawColumn(3, 0, "Full Name", True))
            sContent.Send(component.drawColumn(4, 0, "Username", True))
            sContent.Send(component.drawColumn(5, 0, "Price", True))
            sContent.Send(component.drawColumn(6, 0, "Order Status", True))
            sContent.Send(component.drawColumn(7, 0, "Date Ordered", True))
            sContent.Send(component.endRow())

            ' PAGING
            currentpage = Val(component.Request("Page", True))
            ' rpp is one less than the RecPerAPage setup value because start and ending are
            ' inclusive row indexes. With RecPerAPage 20, rpp is 19: page 1 covers rows 0 to 19,
            ' and page 2 starts at ((2 * 19) - 19) + 1 = 20 and ends at 39.
            rpp = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            total = DsSQL.Tables(0).Rows.Count
            pages = If(rpp > 0, CInt(total / rpp), 0)
            If total Mod 20 <> 0 Then pages = pages + 0
            ' A page value of 0, a missing page or a negative page is normalised to page 1, and
            ' that value is what reaches PageList.
            If (currentpage <= 1) Then
                start = 0
                currentpage = 1
            Else
                start = ((currentpage * rpp) - rpp) + (currentpage - 1)
            End If

            ending = start + rpp

            ' On the last page, ending is clamped to the last row index. Example: total 25 on page
            ' 2 gives start 20 and ending 39, which becomes 24.
            If total < ending Then
                ending = total - 1
            End If

            q = 1

            DsSQL2 = New DataSet
            DsSQL3 = New DataSet

            For iterator = start To ending
                ' Stops at Rows.Count, which covers the case where total equals ending and the
                ' clamp above did not apply. Example: total 39 on page 2.
                If DsSQL.Tables(0).Rows.Count = iterator Then Exit For

                ' The Price column starts from the invoice's Tax and then adds each line group's
                ' TotalPrice.
                ordertotal = Val(component.openNull(DsSQL.Tables(0).Rows(iterator).Item("Tax")))

                ' Lines are grouped by quantity, prices, product and module. Each group's
                ' TotalPrice is the summed RecurringPrice plus UnitPrice, times Quantity, plus the
                ' summed Handling. Example: one line at 10 + 5 with Quantity 2 and Handling 4
                ' gives 15 * 2 + 4 = 34. The cast as money syntax is SQL Server specific.
                DsSQL2 = control.ExecuteSQL(1, "SELECT (SUM(cast(RecurringPrice as money) + cast(UnitPrice as money)) * Quantity + SUM(cast(Handling as money))) AS TotalPrice,IP.Quantity,IP.ProductID,IP.ModuleID FROM Invoices AS INV,Invoices_Products AS IP,Members AS M WHERE INV.InvoiceID=IP.InvoiceID AND INV.UserID=M.UserID AND IP.InvoiceID='" & component.FixWord(component.openNull(DsSQL.Tables(0).Rows(iterator).Item("InvoiceID"))) & "' GROUP BY IP.Quantity,IP.UnitPrice,IP.RecurringPrice,IP.ProductID,IP.ModuleID")
                For Each vrow In DsSQL2.Tables(0).Rows
                    ordertotal = ordertotal + Val(component.openNull(vrow.Item("TotalPrice")))
                Next
                DsSQL2.Dispose()

                ' The edit link carries UserID, InvoiceID and the filter query string, so
                ' PUB_Invoices_Modify opens under the same filters.
                listid = sPageName & "?DoAction=ModifyInvoice&UserID=" & component.openNull(DsSQL.Tables(0).Rows(iterator).Item("UserID")) & "&InvoiceID=" & component.openNull(DsSQL.Tables(0).Rows(iterator).Item("InvoiceID")) & component.Filter_QueryString(GetModuleID, True) & "&PortalID=" & component.intPortalID


                ' q starts at 1 and is incremented before each row is drawn, so data rows use 2, 3
                ' and so on, while the header row used 0.
                q = q + 1


                sContent.Send(component.startRow(q))
                ' Every row's checkbox is named InvoiceID. Checked boxes post together as one
                ' comma-joined value, which ADM_Delete_Orders, ADM_Mark_Paid and ADM_Mark_Not_Paid
                ' split.
                sContent.Send(component.drawColumn(1, q, component.insCheckbox("InvoiceID", component.openNull(DsSQL.Tables(0).Rows(iterator).Item("InvoiceID")))))
                sContent.Send(component.drawColumn(2, q, component.openNull(DsSQL.Tables(0).Rows(iterator).Item("InvoiceID")), False, "", 0, listid))
                sContent.Send(component.drawColumn(3, q, component.openNull(DsSQL.Tables(0).Rows(iterator).Item("FirstName")) & " " & component.openNull(DsSQL.Tables(0).Rows(iterator).Item("LastName")), False, "", 0, listid))
                sContent.Send(component.drawColumn(4, q, component.openNull(DsSQL.Tables(0).Rows(iterator).Item("Username")), False, "", 0, listid))
                sContent.Send(component.drawColumn(5, q, component.Format_Currency(ordertotal), False, "", 0, listid))
                ' The OrderStatus code is shown through PUB_Order_Status, so unknown codes display
                ' as Not Paid.
                sContent.Send(component.drawColumn(6, q, PUB_Order_Status(Val(component.openNull(DsSQL.Tables(0).Rows(iterator).Item("OrderStatus")))), False, "", 0, listid))
                sContent.Send(component.drawColumn(7, q, component.Format_Date(component.openNull(DsSQL.Tables(0).Rows(iterator).Item("OrderDate")), 1, 1), False, "", 0, listid))
                sContent.Send(component.endRow())

            Next

            sContent.Send(component.endTable)

            sContent.Send(component.endForm)

            ' The base URL for PageList repeats DoAction and UserID only when they are present,
            ' then adds the portal and filter query string, and ends with an ampersand.
            sContent.Send(component.PageList(total, rpp, currentpage, sPageName & "?" & IIf(component.Request("DoAction", True) <> "", "DoAction=" & component.Request("DoAction", True) & "&", "") & IIf(component.Request("UserID", True) <> "", "UserID=" & component.Request("UserID", True) & "&", "") & "PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&"))

        End If
        DsSQL.Dispose()

        PUB_Invoices = sContent.HTMLsource
    End Function

    ''' <summary>
    ''' Maps OrderStatus codes 1 to 8 to the same localised labels as the edit form's select. Code 0
    ''' and any unknown code read as Not Paid.
    ''' </summary>
    Public Function PUB_Order_Status(ByVal iStatus As Long) As String
        Select Case iStatus
            Case 1
                PUB_Order_Status = component.LangText("Paid", True)
            Case 2
                PUB_Order_Status = component.LangText("Shipped (All)", True)
            Case 3
                PUB_Order_Status = component.LangText("Shipped (Partial)", True)
            Case 4
                PUB_Order_Status = component.LangText("Shipped (Multiple Packages)", True)
            Case 5
                PUB_Order_Status = component.LangText("Temporarity Out of Stock", True)
            Case 6
                PUB_Order_Status = component.LangText("Shipment Returned", True)
            Case 7
                PUB_Order_Status = component.LangText("Back Order", True)
            Case 8
                PUB_Order_Status = component.LangText("Voided", True)
            Case Else
                PUB_Order_Status = component.LangText("Not Paid", True)
        End Select
    End Function

    ''' <summary>
    ''' Lists every invoice line of the portal whose invoice has a member, an OrderStatus other than
    ''' 0 and inCart 0, newest first, under month headers. A subtotal row is written when the month
    ''' changes, and once more after the last row.
    ''' </summary>
    Public Function ADM_Monthly_Stats() As String

        Dim DsSQL As DataSet
        Dim DsSQL2 As DataSet
        Dim name As String
        Dim item As String
        Dim price As Double
        Dim ordername As String
        Dim orderdate As DateTime
        Dim TotalCurrency As String
        Dim numcycle As String
        Dim cycles As Integer
        Dim r As DataRow
        Dim sContent As New StringBlock
        Dim tempmonth As Integer
        ' Index 0 is left unused, so the 1 to 12 result of Month indexes the array directly.
        Dim months(12) As String
        Dim total2 As Double
        Dim total3 As Double
        Dim total As Double
        Dim temptotal As Double
        Dim rows As Integer

        tempmonth = 0
        price = 0
        cycles = 0
        rows = 0

        months(1) = "January"
        months(2) = "February"
        months(3) = "March"
        months(4) = "April"
        months(5) = "May"
        months(6) = "June"
        months(7) = "July"
        months(8) = "August"
        months(9) = "September"
        months(10) = "October"
        months(11) = "November"
        months(12) = "December"
        DsSQL = New DataSet
        DsSQL = control.ExecuteSQL(1, "SELECT IP.*,M.Username,INV.OrderDate FROM Invoices_Products AS IP,Invoices AS INV,Members AS M WHERE INV.InvoiceID=IP.InvoiceID AND INV.UserID=M.UserID AND INV.OrderStatus <> '0' AND INV.inCart='0' AND INV.PortalID='" & component.intPortalID & "' ORDER BY INV.OrderDate DESC")
        If DsSQL.Tables(0).Rows.Count = 0 Then
            sContent.Send("<p class=""errorMsg"">" & component.LangText("Sorry, there is no orders to list.", True) & "</p>")
        Else
            DsSQL2 = New DataSet
            sContent.Send("<table width=""100%"" align=""center"" class=""Table"">")
            sContent.Send("<tr class=""TableTitle"">")
            sContent.Send("<td colspan=""3"" align=""center""><b>" & component.LangText("Monthly Stats", True) & "</b></td>")
            sContent.Send("</tr>")

            For Each r In DsSQL.Tables(0).Rows
                rows = rows + 1
                ' A month change closes the previous group: when total is non-zero, its subtotal
                ' row is written first, followed by the new month header. total is still 0 on the
                ' first row, so no subtotal precedes the first header.
                If Month(component.openNull(r.Item("OrderDate"))) <> tempmonth Then
                    tempmonth = Month(component.openNull(r.Item("OrderDate")))
                    If total = 0 Then
                        sContent.Send("<tr class=""TableHeader"">")
                        sContent.Send("<td colspan=""3""><b>" & months(tempmonth) & " " & Year(component.openNull(r.Item("OrderDate"))) & "</b></td>")
                        sContent.Send("</tr>")
                    Else
                        sContent.Send("<tr class=""TableBody1"">")
                        sContent.Send("<td colspan=""2"">&nbsp;</td>")
                        sContent.Send("<td><b>" & component.Format_Currency(total) & "</b></td>")
                        sContent.Send("</tr><tr class=""TableHeader"">")
                        sContent.Send("<td colspan=""3""><b>" & months(tempmonth) & " " & Year(component.openNull(r.Item("OrderDate"))) & "</b></td>")
                        sContent.Send("</tr>")
                    End If

                    total = 0
                End If
                temptotal = 0
                total2 = 0
                total3 = 0
                ' With a recurring price, temptotal is UnitPrice + RecurringPrice * Quantity, with
                ' the multiplication applied first. Example: UnitPrice 10, RecurringPrice 5 and
                ' Quantity 2 give temptotal 20, total2 10 and total3 20.
                If Val(component.openNull(r.Item("RecurringPrice"))) <> 0 Then
                    temptotal = Val(component.openNull(r.Item("UnitPrice"))) + Val(component.openNull(r.Item("RecurringPrice"))) * Val(component.openNull(r.Item("Quantity")))
                    total2 = Val(component.openNull(r.Item("RecurringPrice"))) * Val(component.openNull(r.Item("Quantity")))
                Else
                    temptotal = Val(component.openNull(r.Item("UnitPrice"))) * Val(component.openNull(r.Item("Quantity")))
                End If
                ' total3 is the one-time amount shown in the price cell, and handling is added to
                ' it below.
                total3 = Val(component.openNull(r.Item("UnitPrice"))) * Val(component.openNull(r.Item("Quantity")))

                ' HANDLING FEE
                If component.openNull(r.Item("ProductID"), False) <> "" And component.Format_Double(component.openNull(r.Item("ModuleID"))) = 41 Then
                    ' Only lines with a ProductID and ModuleID 41 get handling. The fee is read
                    ' from the current ShopProducts row and added to both the displayed one-time
                    ' amount and the month total.
                    DsSQL2 = control.ExecuteSQL(1, "SELECT UnitPrice,RecurringPrice,TaxExempt,Handling FROM ShopProducts WHERE ProductID='" & component.FixWord(component.openNull(r.Item("ProductID"))) & "'")
                    If DsSQL2.Tables(0).Rows.Count > 0 Then
                        If component.Format_Double(component.openNull(DsSQL2.Tables(0).Rows(0).Item("Handling"))) > 0 Then
                            total3 = total3 + component.Format_Double(component.openNull(DsSQL2.Tables(0).Rows(0).Item("Handling")))
                            temptotal = temptotal + component.Format_Double(component.openNull(DsSQL2.Tables(0).Rows(0).Item("Handling")))
                        End If
                    End If
                    DsSQL2.Dispose()
                End If

                total = total + temptotal

                ' Row shading alternates through OffSetRows on the running row count, independent
                ' of the month groups.
                If component.OffSetRows(rows) Then
                    sContent.Send("<tr class=""TableBody1"">")
                Else
                    sContent.Send("<tr class=""TableBody2"">")
                End If

                sContent.Send("<td valign=""top"">" & component.openNull(r.Item("ProductName")) & "</td>")
                sContent.Send("<td valign=""top"">" & component.openNull(r.Item("Username")) & "</td>")
                sContent.Send("<td valign=""top"">")
                ' The one-time amount is shown when UnitPrice is non-zero, and the recurring
                ' amount with its cycle when RecurringPrice is non-zero. The two are joined by
                ' "and" when both apply.
                If Val(component.openNull(r.Item("UnitPrice"))) <> 0 Then sContent.Send(component.Format_Currency(total3))
                If Val(component.openNull(r.Item("RecurringPrice"))) <> 0 And Val(component.openNull(r.Item("UnitPrice"))) <> 0 Then
                    sContent.Send(" and ")

                End If
                If Val(component.openNull(r.Item("RecurringPrice"))) <> 0 Then
                    sContent.Send(component.Format_Currency(total2))
                    ' Cycle codes 1m, 3m and 6m get their own suffix. Any other value, including
                    ' an empty one, is shown as /year.
                    If component.openNull(r.Item("RecurringCycle")) = "1m" Then
                        sContent.Send("/month")
                    ElseIf component.openNull(r.Item("RecurringCycle")) = "3m" Then
                        sContent.Send("/3 months")
                    ElseIf component.openNull(r.Item("RecurringCycle")) = "6m" Then
                        sContent.Send("/6 months")
                    Else
                        sContent.Send("/year")

                    End If
                End If
                sContent.Send("</td>")
                sContent.Send("</tr>")

            Next
            ' Subtotal for the last month in the list, which no later month change would otherwise
            ' write.
            sContent.Send("<tr class=""TableBody1"">")
            sContent.Send("<td colspan=""2"">&nbsp;</td>")
            sContent.Send("<td><b>" & component.Format_Currency(total) & "</b></td>")
            sContent.Send("</tr>")

            sContent.Send("</table>")
        End If
        DsSQL.Dispose()

        ADM_Monthly_Stats = sContent.HTMLsource
    End Function

    ''' <summary>
    ''' Marks each invoice in the posted comma list as paid through clsPayments, with method Manual
    ''' and the owner's email address. An ID that matches no invoice with a member triggers no call.
    ''' </summary>
    Public Sub ADM_Mark_Paid()

        Dim ordervar() As String
        Dim payments As New clsPayments
        Dim SQlRow As DataRow
        Dim DsSQL As DataSet

        ordervar = Nothing
        ordervar = Split(component.Request("InvoiceID", True), ",")

        DsSQL = New DataSet
        For iterator = 0 To UBound(ordervar)
            ' The owner's email address is read by a subquery on the invoice's UserID.
            DsSQL = control.ExecuteSQL(1, "SELECT INV.InvoiceID,(SELECT EmailAddress FROM Members WHERE UserID=INV.UserID) AS EmailAddress FROM Invoices AS INV,Members AS M WHERE M.UserID=INV.UserID AND INV.InvoiceID='" & component.FixWord(ordervar(iterator)) & "'")
            For Each SQLRow In DsSQL.Tables(0).Rows
                Call payments.PUB_Mark_Order_Paid(component.openNull(SQLRow.Item("InvoiceID")), component.openNull(SQLRow.Item("InvoiceID")), "Manual", component.openNull(SQLRow.Item("EmailAddress")))
            Next
            DsSQL.Dispose()
        Next

    End Sub

    ''' <summary>
    ''' Resets each posted invoice in this portal to status 0 and cart state. Then, for each of its
    ''' lines, it removes the owner from the newsletters listed on the product and calls
    ''' PUB_Orders_Delete_Related to undo module effects.
    ''' </summary>
    Public Sub ADM_Mark_Not_Paid()

        Dim ordervar() As String
        Dim email As String
        Dim DsSQL As DataSet
        Dim DsSQL2 As DataSet
        Dim SQlRow As DataRow
        Dim iterator As Integer
        Dim TitleArray() As String
        Dim q As Integer

        q = 0
        ordervar = Nothing
        email = ""
        TitleArray = Nothing
        DsSQL = New DataSet
        DsSQL2 = New DataSet
        ordervar = Split(component.Request("InvoiceID", True), ",")

        For iterator = 0 To UBound(ordervar)
            ' This UPDATE runs before the lines are read, so the OrderStatus passed to
            ' PUB_Orders_Delete_Related below is 0, and the voucher case does not lower
            ' TotalPurchases.
            control.ExecuteSQL(0, "UPDATE Invoices SET OrderStatus='0',inCart='1' WHERE InvoiceID='" & component.FixWord(ordervar(iterator)) & "' AND PortalID='" & component.intPortalID & "'")
            'GET USERNAME
            DsSQL = control.ExecuteSQL(1, "SELECT IP.*,(SELECT Username FROM Members WHERE UserID=INV.UserID) AS Username,INV.UserID,INV.OrderStatus FROM Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND INV.InvoiceID='" & component.FixWord(ordervar(iterator)) & "' AND INV.PortalID='" & component.intPortalID & "'")
            For Each SQLRow In DsSQL.Tables(0).Rows
                ' Newsletter removal runs only when the owning member has a Username. The
                ' related-data cleanup below runs for every line either way.
                If component.openNull(SQLRow.Item("Username")) <> "" Then

                    ' GET USER EMAIL
                    DsSQL2 = control.ExecuteSQL(1, "SELECT EmailAddress FROM Members WHERE UserID='" & component.FixWord(component.openNull(SQLRow.Item("UserID"))) & "'")
                    If DsSQL2.Tables(0).Rows.Count > 0 Then email = component.openNull(DsSQL2.Tables(0).Rows(0).Item("EmailAddress"))
                    DsSQL2.Dispose()
                    'REMOVE NEWSLETTERS
                    DsSQL2 = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ProductID='" & component.FixWord(component.openNull(SQLRow.Item("ProductID"))) & "'")
                    If DsSQL2.Tables(0).Rows.Count > 0 Then

                        ' The product's NewsletID is a comma list. Each entry removes this user's
                        ' subscription row for that newsletter.
                        TitleArray = Split(component.openNull(DsSQL2.Tables(0).Rows(0).Item("NewsletID")), ",")
                        For q = 0 To UBound(TitleArray)

                            control.ExecuteSQL(0, "DELETE FROM NewslettersUsers WHERE NewsLetID='" & component.FixWord(TitleArray(q)) & "' AND UserID='" & component.FixWord(component.openNull(SQLRow.Item("UserID"))) & "'")
                        Next
                    End If
                    DsSQL2.Dispose()
                End If

                ' Module ID, LinkID and ProductID come from the invoice line, and UserID and
                ' OrderStatus from the invoice.
                Call PUB_Orders_Delete_Related(Val(component.openNull(SQLRow.Item("ModuleID"))), component.openNull(SQLRow.Item("InvoiceProductID")), component.openNull(SQLRow.Item("ProductID")), component.openNull(SQLRow.Item("UserID")), component.openNull(SQLRow.Item("LinkID")), Val(component.openNull(SQLRow.Item("OrderStatus"))))
            Next
            DsSQL.Dispose()
        Next

    End Sub

    ''' <summary>
    ''' Undoes what one invoice line granted, chosen by the line's ModuleID; any other module ID
    ''' does nothing. ADM_Mark_Not_Paid and ADM_Delete_Orders call it once per line.
    ''' </summary>
    Public Sub PUB_Orders_Delete_Related(ByVal iModuleID As Long, ByVal sInvoiceProductID As String, ByVal sProductID As String, ByVal sUserID As String, ByVal sLinkID As String, ByVal iOrderStatus As Long)
        Dim Payments As clsPayments
        Dim iClassID As Long

        Select Case Val(iModuleID)

            Case 2 ' ADVERTISEMENTS

                ' Only an active ad (Status 1) that matches LinkID and belongs to this user is
                ' switched to 0.
                control.ExecuteSQL(0, "UPDATE Advertisements SET Status='0' WHERE Status='1' AND AdID='" & component.FixWord(sLinkID) & "' AND UserID='" & component.FixWord(sUserID) & "'")

            Case 37 ' ELEARNING

                ' StudentID is matched against the user ID, so every active student row for that
                ' user is switched off, whatever course it belongs to.
                control.ExecuteSQL(0, "UPDATE ELearnStudents SET Active='0' WHERE Active='1' AND StudentID='" & component.FixWord(sUserID) & "'")

            Case 38 ' CLASS
                Payments = New clsPayments

                ' The target class is the global StartupClass setup. Inside a portal, the portal's
                ' StartClass overrides it when that value is above zero.
                iClassID = component.Setup(997, "StartupClass")
                If component.intPortalID > 0 Then
                    If Val(component.PortalSetup("StartClass")) > 0 Then iClassID = Val(component.PortalSetup("StartClass"))
                End If

                Payments.PUB_Update_Class(iClassID, sUserID)


            Case 65 ' VOUCHERS

                ' The voucher's purchase count drops only when the invoice status is 1. The
                ' purchase record, keyed by line ID and voucher, is deleted in every case.
                If iOrderStatus = 1 Then
                    control.ExecuteSQL(0, "UPDATE Vouchers SET TotalPurchases=TotalPurchases-1 WHERE VoucherID='" & component.FixWord(sProductID) & "'")
                End If
                control.ExecuteSQL(0, "DELETE FROM VouchersPurchased WHERE CartID='" & component.FixWord(sInvoiceProductID) & "' AND VoucherID='" & component.FixWord(sProductID) & "'")

        End Select

    End Sub

    ''' <summary>
    ''' Deletes each posted invoice of this portal, together with its lines and custom field
    ''' answers, and undoes module effects line by line. It then redirects to the member's invoice
    ''' list when a UserID was posted, or to adminvoices.aspx otherwise.
    ''' </summary>
    Public Sub ADM_Delete_Orders()

        Dim ordervar() As String
        Dim DsSQL As DataSet
        Dim SQLRow As DataRow
        Dim iterator As Integer

        ordervar = Nothing
        ordervar = Split(component.Request("InvoiceID", True), ",")

        DsSQL = New DataSet

        ' DELETE RELATED DATA
        For iterator = 0 To UBound(ordervar)
            ' The LEFT JOIN returns one row even for an invoice without lines, so that invoice is
            ' still deleted; its line columns are then null.
            DsSQL = control.ExecuteSQL(1, "SELECT INV.InvoiceID,INV.OrderStatus,INV.UserID,IP.InvoiceProductID,IP.ModuleID,IP.ProductID,IP.LinkID FROM Invoices AS INV LEFT JOIN Invoices_Products AS IP ON INV.InvoiceID=IP.InvoiceID WHERE INV.InvoiceID='" & component.FixWord(ordervar(iterator)) & "' AND INV.PortalID='" & component.intPortalID & "'")
            For Each SQLRow In DsSQL.Tables(0).Rows

                ' The invoice and its lines are deleted on the first row of the loop, and these
                ' statements match nothing on later rows. The row data already read into DsSQL
                ' still drives the per-line cleanup.
                control.ExecuteSQL(0, "DELETE FROM Invoices WHERE InvoiceID='" & component.FixWord(ordervar(iterator)) & "' AND PortalID='" & component.intPortalID & "'")
                control.ExecuteSQL(0, "DELETE FROM Invoices_Products WHERE InvoiceID='" & component.FixWord(ordervar(iterator)) & "' AND PortalID='" & component.intPortalID & "'")
                'CUSTOM FIELD USERS
                control.ExecuteSQL(0, "DELETE FROM CustomFieldUsers WHERE UserID='" & component.openNull(SQLRow.Item("InvoiceProductID"), True) & "' AND UniqueID='" & component.openNull(SQLRow.Item("InvoiceProductID"), True) & "'")

                ' Called once per returned row, so an invoice with three lines undoes three module
                ' effects.
                Call PUB_Orders_Delete_Related(Val(component.openNull(SQLRow.Item("ModuleID"))), component.openNull(SQLRow.Item("InvoiceProductID")), component.openNull(SQLRow.Item("ProductID")), component.openNull(SQLRow.Item("UserID")), component.openNull(SQLRow.Item("LinkID")), Val(component.openNull(SQLRow.Item("OrderStatus"))))
            Next
            DsSQL.Dispose()
        Next

        If component.Request("UserID", True) <> "" Then

            ' The UserID is URL-encoded for the return link to the member's invoice list.
            component.Redirect("/cwadmin/admmembers.aspx?DoAction=Invoices&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&PortalID=" & component.intPortalID)

        Else

            component.Redirect("/cwadmin/adminvoices.aspx")

        End If

    End Sub

End Class
