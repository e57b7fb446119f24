Imports System.Web

''' <summary>
''' Renders the shopping cart page and its checkout steps as HTML strings, and changes the open cart
''' invoice and related rows in the database. USR_Cart_Load_SQL resolves the current cart invoice
''' into a shared field that the cart queries, updates and deletes all filter on, so it has to run
''' before them in the same instance; USR_View_Cart, USR_Update_User_Info and USR_Update_Info_Main
''' call it themselves. USR_View_Cart first hands pending page actions to USR_Empty_Cart,
''' USR_Cart_Update and USR_Discount_Update. It then draws the lines with tax, handling and totals,
''' stores the tax on the invoice, and appends the hidden gateway forms from USR_Payment_Forms that
''' its client scripts submit. USR_Update_User_Info builds the address and payment-method step,
''' USR_Pay_Check_Text the check instructions and notification e-mails, and USR_Update_Info_Main
''' adds discount entry and recommendations only after USR_View_Cart has found lines on the same
''' instance.
''' </summary>
Public Class clsViewCart

    Private control As New clsDBOpen
    Private component As New clsFunctions
    ''' <summary>
    ''' Holds the cart invoice that the cart queries, updates and deletes filter on. It stays empty
    ''' until USR_Cart_Load_SQL fills it, so a method that reads it before that call works against
    ''' an empty ID.
    ''' </summary>
    Dim GetInvoiceID As String = ""
    ''' <summary>
    ''' Set only by USR_View_Cart when the cart has lines. USR_Update_Info_Main reads it, so on an
    ''' instance where USR_View_Cart has not run first it stays False and that method returns
    ''' nothing.
    ''' </summary>
    Dim ShowCheckoutButtons As Boolean = False
    ''' <summary>
    ''' Passed as the module ID to the table builders and to component.Setup when reading this
    ''' page's settings (OrderFinalText, EmailTempAdmin, EmailTempCust).
    ''' </summary>
    Const GetModuleID As Long = 995

    ''' <summary>
    ''' Resolves the cart invoice into GetInvoiceID. A member with a user name gets their newest (by
    ''' OrderDate) invoice that is still in the cart with OrderStatus 0, which is also copied into
    ''' Session("InvoiceID"). A visitor without a user name gets whatever the session already holds.
    ''' Running it again in the same request yields the same invoice, so the repeated calls from the
    ''' other methods are harmless.
    ''' </summary>
    Public Sub USR_Cart_Load_SQL()

        If Not component.Session_User_Name() = "" Then
            Dim rsCheck As New System.Data.DataSet
            rsCheck = control.ExecuteSQL(1, "SELECT InvoiceID FROM Invoices WHERE UserID='" & component.Session_User_ID() & "' AND inCart='1' AND OrderStatus='0' ORDER BY OrderDate DESC")
            ' When the member has no such invoice, GetInvoiceID and the session keep their earlier
            ' values, so on a fresh instance the field stays empty.
            If rsCheck.Tables(0).Rows.Count > 0 Then
                HttpContext.Current.Session("InvoiceID") = component.openNull(rsCheck.Tables(0).Rows(0)("InvoiceID"), False)
                GetInvoiceID = component.openNull(rsCheck.Tables(0).Rows(0)("InvoiceID"), False)
            End If
            rsCheck.Dispose()
            ' Stamps the session user's ID on the resolved invoice, limited to an open in-cart
            ' invoice; with no invoice found it only matches an invoice whose ID is empty.
            control.ExecuteSQL(0, "UPDATE Invoices SET UserID='" & component.Session_User_ID() & "' WHERE OrderStatus='0' AND InvoiceID='" & component.FixWord(GetInvoiceID) & "' AND inCart='1'")
        Else
            ' Visitors rely on the session alone; an unset Session("InvoiceID") leaves
            ' GetInvoiceID as Nothing, which VB string comparisons treat like an empty string.
            GetInvoiceID = HttpContext.Current.Session("InvoiceID")
        End If

    End Sub

    ''' <summary>
    ''' Builds the "Your Information" step: a read-only copy of the cart with tax, handling and
    ''' total, an address form, and one link per configured payment gateway. It repeats the totals
    ''' logic of USR_View_Cart, drawing tax before handling and without the percent in the tax
    ''' label, and writes the tax to the invoice again. The gateway links run scripts that expect
    ''' the page from USR_View_Cart around them: its frmUpdate form with PaymentMethod, the tblCart
    ''' and cartButtons elements, the Step ids and the doSaveSignup and PayByCheck functions.
    ''' </summary>
    Public Function USR_Update_User_Info() As String

        Dim sTemp As New StringBlock
        Dim clsMembers As New clsMembers
        Dim DoGateways As String = ""
        Dim NumberCount As Integer = 0
        Dim ProdTotal As Double = 0
        Dim dblTotal As Double = 0
        Dim dblTaxAmount As Double = 0
        Dim dblTax As Double = 0
        Dim dblTaxTotal As Double = 0
        Dim dblTotalHandling As Double
        Dim rst As System.Data.DataSet
        Dim rstTax As System.Data.DataSet
        Dim CustomProduct As String = ""
        Dim isMembership As Boolean = False
        Dim DoAuthorize As String = ""
        Dim DoPaypal As String = ""
        Dim DoeSelect As String = ""
        Dim DoGoogle As String = ""
        Dim DoCheck As String = ""
        Dim DoMSP As String = ""

        ' The global GATEWAYS script is split into one XML fragment per gateway. These fragments
        ' decide the links only when there is no portal (intPortalID not above 0); otherwise the
        ' portal's PayGateways row is used instead.
        Dim loadScript As String = component.Load_Script("GATEWAYS")
        Dim AuthorizeSource As String = component.ParseXML("AuthorizeNet", loadScript)
        Dim PaypalSource As String = component.ParseXML("PayPal", loadScript)
        Dim eSelectSource As String = component.ParseXML("eSelect", loadScript)
        Dim GoogleSource As String = component.ParseXML("Google", loadScript)
        Dim CheckSource As String = component.ParseXML("CheckPayment", loadScript)
        Dim MSPSource As String = component.ParseXML("MultiSafePay", loadScript)
        dblTotalHandling = 0
        ' Must run before any query below, since they all filter on GetInvoiceID.
        USR_Cart_Load_SQL()

        ' The address fieldset built further down targets a URL with DoAction=SaveAddress. That
        ' request lands here, saves the six address fields on the session user's member row and
        ' returns an empty string instead of the cart.
        If component.Request("DoAction", True) = "SaveAddress" Then

            control.ExecuteSQL(0, "UPDATE Members SET EmailAddress='" & component.FixWord(component.Request("EmailAddress", True)) & "', StreetAddress='" & component.FixWord(component.Request("StreetAddress", True)) & "', City='" & component.FixWord(component.Request("City", True)) & "', State='" & component.FixWord(component.Request("State", True)) & "', ZipCode='" & component.FixWord(component.Request("ZipCode", True)) & "', Country='" & component.FixWord(component.Request("Country", True)) & "' WHERE UserID='" & component.Session_User_ID() & "'")
            Return sTemp.HTMLsource

        End If

        ' Lines of the open in-cart invoice sorted by product name; prices, quantity and ModuleID
        ' come from the invoice lines, not from the catalogue.
        rst = control.ExecuteSQL(1, "SELECT IP.* FROM Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND INV.inCart='1' AND INV.InvoiceID='" & component.FixWord(GetInvoiceID) & "' AND INV.OrderStatus='0' ORDER BY IP.ProductName")
        If rst.Tables(0).Rows.Count = 0 Then

            sTemp.Send("<p class=""errorMsg"">" & component.LangText("Your Cart is Empty", True) & "</p>")
            ' ContinueURL comes straight from the request, so the Continue Shopping button is
            ' offered only when IsLocalURL accepts it.
            If component.Request("ContinueURL", True) <> "" AndAlso IsLocalURL(component.Request("ContinueURL", True)) Then
                sTemp.Send("<p align=""center"">" & component.InsButton("Continue Shopping", component.Request("ContinueURL", True), "", "", "", "", "") & "</p>")
            End If

        Else

            ' Only the first row by product name is checked. When its ModuleID is 38 the cart
            ' counts as a membership cart, which changes the scripts a visitor without a user name
            ' gets on the payment links.
            If component.Format_Double(component.openNull(rst.Tables(0).Rows(0)("ModuleID"), False)) = 38 Then
                isMembership = True
            End If

            NumberCount = 0

            'Table Title Bar
            sTemp.Send(component.startTable2(GetModuleID, "Table", "100%", "center", "", "", "tblCart", "Cart"))
            sTemp.Send(component.drawTitleBar("Your Shopping Cart - Order Number ~~" & GetInvoiceID & "~~", "4", "", True, "", True))
            sTemp.Send(component.startRow(0, "", ""))
            sTemp.Send(component.drawColumn(1, 0, "Item Name", True, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.drawColumn(2, 0, "Price", True, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.drawColumn(3, 0, "Qty", True, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.drawColumn(4, 0, "Total", True, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.endRow())

            'Main Item List
            For Each DataRow As System.Data.DataRow In rst.Tables(0).Rows()

                ' Taxable base: a line with a ProductID and ModuleID 41 adds to dblTax only when
                ' its ShopProducts row is not TaxExempt, and adds that row's Handling once per
                ' line whatever the quantity. Every other line, including discount lines with a
                ' negative unit price, is always taxed, so a discount lowers the base. Example:
                ' UnitPrice 20, RecurringPrice 5, Quantity 2 adds 50. A ModuleID 41 line whose
                ' product is missing from ShopProducts adds neither tax base nor handling.
                If component.openNull(DataRow("ProductID"), False) <> "" And component.Format_Double(component.openNull(DataRow("ModuleID"), False)) = 41 Then

                    ' Only TaxExempt and Handling are read from this lookup; the prices added to
                    ' the base are the invoice line's own.
                    rstTax = control.ExecuteSQL(1, "SELECT UnitPrice,RecurringPrice,TaxExempt,Handling FROM ShopProducts WHERE ProductID='" & component.openNull(DataRow("ProductID"), False) & "'")
                    If rstTax.Tables(0).Rows.Count > 0 Then

                        If component.openBoolean(rstTax.Tables(0).Rows(0)("TaxExempt")) = False Then dblTax += (component.Format_Double(component.openNull(DataRow("UnitPrice"), False)) + component.Format_Double(component.openNull(DataRow("RecurringPrice"), False))) * Val(component.openNull(DataRow("Quantity"), False))

                        If component.Format_Double(component.openNull(rstTax.Tables(0).Rows(0)("Handling"), False)) > 0 Then
                            dblTotalHandling += component.Format_Double(component.openNull(rstTax.Tables(0).Rows(0)("Handling"), False))
                        End If

                    End If
                    rstTax.Dispose()

                Else

                    dblTax += (component.Format_Double(component.openNull(DataRow("UnitPrice"), False)) + component.Format_Double(component.openNull(DataRow("RecurringPrice"), False))) * Val(component.openNull(DataRow("Quantity"), False))

                End If

                ' dblTotal accumulates (UnitPrice + RecurringPrice) × Quantity over all lines, so
                ' the first recurring charge is billed up front; ProdTotal is the same figure for
                ' this line alone. Val reads the leading number of the quantity text and gives 0
                ' for text with none.
                NumberCount = NumberCount + 1
                dblTotal = dblTotal + ((component.Format_Double(component.openNull(DataRow("UnitPrice"), False)) + component.Format_Double(component.openNull(DataRow("RecurringPrice"), False))) * Val(component.openNull(DataRow("Quantity"), False)))
                ProdTotal = (component.Format_Double(component.openNull(DataRow("UnitPrice"), False)) + component.Format_Double(component.openNull(DataRow("RecurringPrice"), False))) * Val(component.openNull(DataRow("Quantity"), False))
                ' Lines with a ProductID get their custom field answers appended under the name,
                ' keyed by InvoiceProductID and ProductID.
                If component.openNull(DataRow("ProductID"), False) <> "" Then
                    CustomProduct = "<br/>"
                    CustomProduct = CustomProduct & component.Custom_Fields_ShopCart(component.openNull(DataRow("InvoiceProductID"), False), component.openNull(DataRow("ProductID"), False))
                End If
                sTemp.Send(component.startRow(0, "", ""))
                sTemp.Send(component.drawColumn(1, NumberCount, component.openNull(DataRow("ProductName"), False) & CustomProduct, False, "", 0, "", "", "", "", True, "", "", ""))
                sTemp.Send(component.drawColumn(2, NumberCount, component.Pricing_Long_Price(component.Format_Double(component.openNull(DataRow("UnitPrice"), False)), component.Format_Double(component.openNull(DataRow("RecurringPrice"), False)), component.openNull(DataRow("RecurringCycle"), False)), False, "", 0, "", "", "", "", True, "", "", ""))
                sTemp.Send(component.drawColumn(3, NumberCount, component.openNull(DataRow("Quantity"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                sTemp.Send(component.drawColumn(4, NumberCount, component.Format_Currency(ProdTotal), False, "", 0, "", "", "", "", True, "", "", ""))
                sTemp.Send(component.endRow())

            Next

            'Tax
            rstTax = control.ExecuteSQL(1, "SELECT * FROM TaxCalculator WHERE State='" & component.FixWord(component.GetUserInformation("State", "")) & "' OR State='" & component.FixWord(component.GetUserInformation("Country", "")) & "'")
            If rstTax.Tables(0).Rows.Count > 0 Then

                For Each DataRowTax As System.Data.DataRow In rstTax.Tables(0).Rows()

                    ' Each rate applies to the whole taxable base: TaxPercent 8 on a dblTax of 150
                    ' gives 8 × 1.5 = 12. A zero amount still advances NumberCount but draws no
                    ' row.
                    dblTaxAmount = component.Format_Double(component.openNull(DataRowTax("TaxPercent"), False)) * (dblTax / 100)
                    dblTaxTotal += dblTaxAmount
                    NumberCount = NumberCount + 1
                    If component.Format_Double(dblTaxAmount) <> 0 Then
                        sTemp.Send(component.startRow(0, "", ""))
                        sTemp.Send(component.drawColumn(1, NumberCount, component.openNull(DataRowTax("TaxName"), False), False, "", 3, "", "", "", "", True, "", "", ""))
                        sTemp.Send(component.drawColumn(2, NumberCount, component.Format_Currency(dblTaxAmount), False, "", 0, "", "", "", "", True, "", "", ""))
                        sTemp.Send(component.endRow())
                    End If

                Next

            End If
            rstTax.Dispose()
            ' The invoice keeps the tax the cart charges, for the invoice list and form.
            control.ExecuteSQL(0, "UPDATE Invoices SET Tax=@p0 WHERE InvoiceID=@p1", dblTaxTotal, GetInvoiceID)

            ' Tax and handling join the total only when the line total is non-zero, so a cart
            ' whose lines net to 0, such as goods cancelled by an equal discount, shows 0 even
            ' when handling exists.
            If dblTotal <> 0 Then dblTotal = dblTotal + dblTaxTotal + dblTotalHandling

            'Handling
            If dblTotalHandling > 0 Then

                NumberCount = NumberCount + 1
                sTemp.Send(component.startRow(0, "", ""))
                sTemp.Send(component.drawColumn(1, NumberCount, component.LangText("Handling Charges:", True), False, "", 3, "", "", "", "", True, "", "", ""))
                sTemp.Send(component.drawColumn(2, NumberCount, component.Format_Currency(dblTotalHandling), False, "", 0, "", "", "", "", True, "", "", ""))
                sTemp.Send(component.endRow())

            End If

            'Total Sale
            NumberCount = NumberCount + 1
            sTemp.Send(component.startRow(0, "", ""))
            sTemp.Send(component.drawColumn(1, NumberCount, component.LangText("Total Sales", True), False, "", 3, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.drawColumn(2, NumberCount, component.Format_Currency(dblTotal), False, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.endRow())
            sTemp.Send(component.endTable())
            sTemp.Send("<br/><br/>")
            ' The update button reloads viewcart.aspx with ContinueURL URL-encoded, so a URL with
            ' its own query string stays one parameter.
            sTemp.Send("<p align=""right"">" & component.InsButton("Update Shopping Cart", "viewcart.aspx?ContinueURL=" & clsEncoding.UrlEncode(component.Request("ContinueURL", True)), "", "", "", "", "") & "</p>")

        End If

        rst.Dispose()
        ' The fieldset targets this step's handler with DoAction=SaveAddress, answered by the
        ' branch near the top of this method; its fields are prefilled from the member's stored
        ' information.
        sTemp.Send(component.startFieldset("viewcart_ajax.aspx?DoAction=SaveAddress&ContinueURL=" & clsEncoding.UrlEncode(component.Request("ContinueURL", True)), "Your Information", "Address", True, False, "ajaxpublicframe", True, ""))
        sTemp.Send(component.makeLabel("Email Address", False, True, False, False, "", "", ""))
        sTemp.Send(component.insTextbox("EmailAddress", "200", "100", component.GetUserInformation("EmailAddress", ""), "Textbox", "", "", "", "", "") & "<br/>")
        sTemp.Send(component.makeLabel("Street Address", False, True, False, False, "", "", ""))
        sTemp.Send(component.insTextbox("StreetAddress", "200", "100", component.GetUserInformation("StreetAddress", ""), "Textbox", "", "", "", "", "") & "<br/>")
        sTemp.Send(component.makeLabel("City", False, True, False, False, "", "", ""))
        sTemp.Send(component.insTextbox("City", "200", "40", component.GetUserInformation("City", ""), "Textbox", "", "", "", "", "") & "<br/>")
        sTemp.Send(component.makeLabel("State/Province", False, True, False, False, "", "", ""))
        sTemp.Send(component.insStateList(component.GetUserInformation("State", ""), component.GetUserInformation("Country", ""), "") & "<br/>")
        sTemp.Send(component.makeLabel("Postal Code", False, True, False, False, "", "", ""))
        sTemp.Send(component.insTextbox("ZipCode", "100", "10", component.GetUserInformation("ZipCode", ""), "Textbox", "", "", "", "", "") & "<br/>")
        sTemp.Send(component.makeLabel("Country", False, True, False, False, "", "", ""))
        sTemp.Send(component.insCountryList(component.GetUserInformation("Country", ""), "frmAddress", "", "Country") & "<br/>")

        ' Each Do* string is the client script for one gateway link. For a member it stores the
        ' hidden form's name in frmUpdate.PaymentMethod and calls doSaveSignup, which saves the
        ' address and then submits document[PaymentMethod]; check payment calls PayByCheck
        ' instead.
        If component.Session_User_Name() <> "" Then
            DoAuthorize = "document.frmUpdate.PaymentMethod.value='frmAuthorizeNet';doSaveSignup();"
            DoPaypal = "document.frmUpdate.PaymentMethod.value='frmPayPal';doSaveSignup();"
            DoeSelect = "document.frmUpdate.PaymentMethod.value='frmeSelect';doSaveSignup();"
            DoGoogle = "document.frmUpdate.PaymentMethod.value='frmGoogle';doSaveSignup();"
            DoCheck = "PayByCheck();"
            DoMSP = "document.frmUpdate.PaymentMethod.value='frmMSafePay';doSaveSignup();"
        Else
            ' A visitor on a membership cart gets the membership signup loaded into updateinfo
            ' with PaymentMethod already set, while Step2 is highlighted and the cart table and
            ' buttons are hidden.
            If isMembership = True Then
                DoAuthorize = "document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('viewcart_ajax.aspx?DoAction=Membership','updateinfo');document.frmUpdate.PaymentMethod.value='frmAuthorizeNet';document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
                DoPaypal = "document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('viewcart_ajax.aspx?DoAction=Membership','updateinfo');document.frmUpdate.PaymentMethod.value='frmPayPal';document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
                DoeSelect = "document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('viewcart_ajax.aspx?DoAction=Membership','updateinfo');document.frmUpdate.PaymentMethod.value='frmeSelect';document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
                DoGoogle = "document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('viewcart_ajax.aspx?DoAction=Membership','updateinfo');document.frmUpdate.PaymentMethod.value='frmGoogle';document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
                DoCheck = "document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('viewcart_ajax.aspx?DoAction=Membership','updateinfo');document.frmUpdate.PaymentMethod.value='frmCheck';document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
                DoMSP = "document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('viewcart_ajax.aspx?DoAction=Membership','updateinfo');document.frmUpdate.PaymentMethod.value='frmMSafePay';document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
            Else
                ' Any other visitor is sent to the login view with ComeBackTo pointing at
                ' viewcart.aspx with Step=Info and the chosen FormName, so USR_View_Cart reopens
                ' the information step after login. The inner URL is encoded as a whole so its
                ' ampersands stay inside ComeBackTo.
                DoAuthorize = "document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('login_ajax.aspx?ComeBackTo=" & clsEncoding.UrlEncode("viewcart.aspx?ContinueURL=" & component.Request("ContinueURL", True) & "&Step=Info&FormName=frmAuthorizeNet&Print=Escape") & "','updateinfo');document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
                DoPaypal = "document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('login_ajax.aspx?ComeBackTo=" & clsEncoding.UrlEncode("viewcart.aspx?ContinueURL=" & component.Request("ContinueURL", True) & "&Step=Info&FormName=frmPayPal&Print=Escape") & "','updateinfo');document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
                DoeSelect = "document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('login_ajax.aspx?ComeBackTo=" & clsEncoding.UrlEncode("viewcart.aspx?ContinueURL=" & component.Request("ContinueURL", True) & "&Step=Info&FormName=frmeSelect&Print=Escape") & "','updateinfo');document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
                DoGoogle = "document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('login_ajax.aspx?ComeBackTo=" & clsEncoding.UrlEncode("viewcart.aspx?ContinueURL=" & component.Request("ContinueURL", True) & "&Step=Info&FormName=frmGoogle&Print=Escape") & "','updateinfo');document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
                DoCheck = "document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('login_ajax.aspx?ComeBackTo=" & clsEncoding.UrlEncode("viewcart.aspx?ContinueURL=" & component.Request("ContinueURL", True) & "&Step=Info&FormName=frmCheck&Print=Escape") & "','updateinfo');document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
                DoMSP = "document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('login_ajax.aspx?ComeBackTo=" & clsEncoding.UrlEncode("viewcart.aspx?ContinueURL=" & component.Request("ContinueURL", True) & "&Step=Info&FormName=frmMSafePay&Print=Escape") & "','updateinfo');document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
            End If
        End If

        ' Authorize.Net and eSelect both appear as "Pay by Credit Card", so a site with both
        ' configured lists two links with the same text.
        sTemp.Send("<br/>" & component.LangText("Please select one method of payment below to proceed:", True) & "<br/>")
        sTemp.Send("<ul id=""CartCheckout"">")

        ' With a portal, gateways come only from its PayGateways script with prefixed keys
        ' (eSelectAPIToken, MSPAccountID and so on); without that row no links are listed. These
        ' tests choose the links, while USR_Payment_Forms separately chooses which forms exist, so
        ' a gateway key change has to be made in both places.
        If component.intPortalID > 0 Then

            ' The portal's row is one XML text holding the keys of every gateway.
            rst = control.ExecuteSQL(1, "SELECT ScriptText FROM PortalScripts WHERE ScriptType='PayGateways' AND PortalID='" & component.intPortalID & "'")
            If rst.Tables(0).Rows.Count > 0 Then

                DoGateways = component.openNull(rst.Tables(0).Rows(0)("ScriptText"), False)
                ' A portal's AuthorizeNet value is a comma list, so a bare comma counts as not
                ' configured.
                If component.ParseXML("AuthorizeNet", DoGateways) <> "" And component.ParseXML("AuthorizeNet", DoGateways) <> "," Then sTemp.Send("<li>" & component.insHref("#", "Pay by Credit Card", "", True, "", DoAuthorize, "", "", "", True, "") & "</li>")
                If component.ParseXML("eSelectAPIToken", DoGateways) <> "" And component.ParseXML("eSelectStoreID", DoGateways) <> "" Then sTemp.Send("<li>" & component.insHref("#", "Pay by Credit Card", "", True, "", DoeSelect, "", "", "", True, "") & "</li>")
                If component.ParseXML("GoogleMerchantId", DoGateways) <> "" Then sTemp.Send("<li>" & component.insHref("#", "Pay with Google Checkout", "", True, "", DoGoogle, "", "", "", True, "") & "</li>")
                If component.ParseXML("CheckEmailTo", DoGateways) <> "" And component.ParseXML("CheckAddress", DoGateways) <> "" Then sTemp.Send("<li>" & component.insHref("#", "Pay by Check / Money Order", "", True, "", DoCheck, "", "", "", True, "") & "</li>")
                If component.ParseXML("PayPal", DoGateways) <> "" Then sTemp.Send("<li>" & component.insHref("#", "Pay with PayPal", "", True, "", DoPaypal, "", "", "", True, "") & "</li>")
                If component.ParseXML("MSPAccountID", DoGateways) <> "" And component.ParseXML("MSPSiteID", DoGateways) <> "" And component.ParseXML("MSPSiteCode", DoGateways) <> "" Then sTemp.Send("<li>" & component.insHref("#", "Continue to MultiSafepay", "", True, "", DoMSP, "", "", "", True, "") & "</li>")

            End If

            rst.Dispose()

        Else

            ' The global fragments use unprefixed keys; PayPal needs its EmailAddress, and
            ' MultiSafepay all of AccountID, SiteID and SiteCode.
            If component.ParseXML("Login", AuthorizeSource) <> "" And component.ParseXML("TransactionKey", AuthorizeSource) <> "" Then sTemp.Send("<li>" & component.insHref("#", "Pay by Credit Card", "", True, "", DoAuthorize, "", "", "", True, "") & "</li>")
            If component.ParseXML("APIToken", eSelectSource) <> "" And component.ParseXML("StoreID", eSelectSource) <> "" Then sTemp.Send("<li>" & component.insHref("#", "Pay by Credit Card", "", True, "", DoeSelect, "", "", "", True, "") & "</li>")
            If component.ParseXML("MerchantId", GoogleSource) <> "" Then sTemp.Send("<li>" & component.insHref("#", "Pay with Google Checkout", "", True, "", DoGoogle, "", "", "", True, "") & "</li>")
            If component.ParseXML("EmailTo", CheckSource) <> "" And component.ParseXML("Address", CheckSource) <> "" Then sTemp.Send("<li>" & component.insHref("#", "Pay by Check / Money Order", "", True, "", DoCheck, "", "", "", True, "") & "</li>")
            If component.ParseXML("EmailAddress", PaypalSource) <> "" Then sTemp.Send("<li>" & component.insHref("#", "Pay with PayPal", "", True, "", DoPaypal, "", "", "", True, "") & "</li>")
            If component.ParseXML("AccountID", MSPSource) <> "" And component.ParseXML("SiteID", MSPSource) <> "" And component.ParseXML("SiteCode", MSPSource) <> "" Then sTemp.Send("<li>" & component.insHref("#", "Continue to MultiSafepay", "", True, "", DoMSP, "", "", "", True, "") & "</li>")

        End If

        sTemp.Send("</ul>")
        sTemp.Send(component.endFieldset())

        Return sTemp.HTMLsource()

    End Function

    ''' <summary>
    ''' Renders the full cart page. The invoice is resolved, validation and client functions are
    ''' emitted, a missing CustomerID is filled, and pending actions (empty cart, quantity update,
    ''' new discount) are handled before the lines are read, so the table reflects them. The
    ''' per-cycle recurring sums and the one-time total gathered from the lines feed
    ''' USR_Payment_Forms, followed by the checkout buttons and the updateinfo area.
    ''' </summary>
    Public Function USR_View_Cart() As String

        Dim sTemp As New StringBlock
        Dim clsMembers As New clsMembers
        Dim DoGateways As String = ""
        Dim NumberCount As Integer = 0
        Dim ProdTotal As Double = 0
        Dim dblTotal As Double = 0
        Dim dblTaxAmount As Double = 0
        Dim dblTax As Double = 0
        Dim dblTaxTotal As Double = 0
        Dim dblOneYear As Double
        Dim dblSixMonths As Double
        Dim dblThreeMonths As Double
        Dim dblOneMonth As Double
        Dim OneTime As Double
        Dim strRecurringCycle As String
        Dim dblTotalHandling As Double
        Dim isMembership As Boolean
        Dim CustomProduct As String
        Dim loadScript As String = component.Load_Script("GATEWAYS")
        Dim AuthorizeSource As String = component.ParseXML("AuthorizeNet", loadScript)
        Dim PaypalSource As String = component.ParseXML("PayPal", loadScript)

        dblOneMonth = 0
        dblThreeMonths = 0
        dblSixMonths = 0
        dblOneYear = 0
        OneTime = 0
        CustomProduct = ""
        isMembership = False
        dblTotalHandling = 0

        USR_Cart_Load_SQL()

        ' saveAddress below calls VerifyAddress, the function name given in the first of these
        ' checks, before it posts the address.
        sTemp.Send(component.Verify_Form("frmAddress", "EmailAddress", "Email Address", "String", "START", "", "", "VerifyAddress", False, "1", False, True))
        sTemp.Send(component.Verify_Form("frmAddress", "StreetAddress", "Street Address", "String", "", "", "", "Verify", False, "1", False, True))
        sTemp.Send(component.Verify_Form("frmAddress", "City", "City", "String", "", "", "", "Verify", False, "1", False, True))
        sTemp.Send(component.Verify_Form("frmAddress", "State", "State/Province", "String", "", "", "", "Verify", False, "1", False, True))
        sTemp.Send(component.Verify_Form("frmAddress", "ZipCode", "Postal Code", "String", "", "", "", "Verify", False, "1", False, True))
        sTemp.Send(component.Verify_Form("frmAddress", "Country", "Country", "String", "END", "", "", "Verify", False, "1", True, True))
        sTemp.Send(clsMembers.PUB_Signup_Verify_Form("Membership"))
        sTemp.Send(component.CountryJavaScript())

        sTemp.Send("<script type=""text/javascript"" language=""JavaScript"">")
        ' A member's Your Information (frmAddress) is checked by VerifyAddress and saved before the payment goes.
        sTemp.Send("function saveAddress()")
        sTemp.Send("{")
        ' When frmAddress is absent, as on the membership or login views loaded into updateinfo,
        ' payment goes on without saving an address.
        sTemp.Send("if (!document.frmAddress) return true;")
        sTemp.Send("if (!VerifyAddress()) return false;")
        ' Posts only the six listed fields to frmAddress's action.
        sTemp.Send("doPostBack(document.frmAddress.action,document.frmAddress,'EmailAddress,StreetAddress,City,State,ZipCode,Country');")
        sTemp.Send("return true;")
        sTemp.Send("}")
        ' The member's last step: save the address if present, highlight Step3, show the waiting
        ' text in updateinfo and submit the chosen payment form.
        sTemp.Send("function doSaveSignup()")
        sTemp.Send("{")
        sTemp.Send("if (!saveAddress()) return;")
        sTemp.Send("document.getElementById('Step3').className='CartStepsOn';")
        ' The waiting text is the OrderFinalText setting when it is not blank, else a translated
        ' default; it is quote-escaped on the server and passed through unescape in the browser.
        sTemp.Send("document.getElementById('updateinfo').innerHTML=unescape('" & clsEncoding.EscQuotes(IIf(Trim(component.Setup(GetModuleID, "OrderFinalText")) <> "", component.Setup(GetModuleID, "OrderFinalText"), component.LangText("Loading payment form, please wait...", True))) & "');")
        ' Submits the hidden form whose name a gateway link stored in PaymentMethod, e.g.
        ' frmPayPal; USR_Payment_Forms must have emitted a form of that name.
        sTemp.Send("document[document.frmUpdate.PaymentMethod.value].submit();")
        sTemp.Send("}")

        ' Check payment saves the address first as well, and stops when VerifyAddress fails.
        sTemp.Send("function PayByCheck()")
        sTemp.Send("{")
        sTemp.Send("if (!saveAddress()) return;")
        sTemp.Send("document.getElementById('Step3').className='CartStepsOn';")
        ' No form is submitted for a check: the ajax handler is asked with DoAction=PayCheck and
        ' this invoice, and its reply fills updateinfo. USR_Pay_Check_Text reads the InvoiceID
        ' request value for its message.
        sTemp.Send("ajaxLoadPage('viewcart_ajax.aspx?DoAction=PayCheck&InvoiceID=" & clsEncoding.UrlEncode(GetInvoiceID) & "','updateinfo');")
        sTemp.Send("}")

        sTemp.Send("</script>")

        Dim rsCheck As New System.Data.DataSet
        ' A member without a CustomerID gets one from GetIdentity here, before USR_Payment_Forms
        ' reads it for the gateway forms.
        If component.Session_User_ID() <> "" Then

            rsCheck = control.ExecuteSQL(1, "SELECT CustomerID FROM Members WHERE UserID='" & component.Session_User_ID() & "'")
            If rsCheck.Tables(0).Rows.Count > 0 Then
                If component.openNull(rsCheck.Tables(0).Rows(0)("CustomerID"), False) = "" Then
                    control.ExecuteSQL(0, "UPDATE Members SET CustomerID='" & GetIdentity() & "' WHERE UserID='" & component.Session_User_ID() & "'")
                End If
            End If
            rsCheck.Dispose()

        End If

        ' Actions run after the invoice is resolved because they work on GetInvoiceID; each then
        ' redirects to viewcart.aspx carrying only ContinueURL, so a reload does not repeat the
        ' action.
        If component.Request("DoAction", True) = "EmptyCart" Then
            USR_Empty_Cart()
            component.Redirect("viewcart.aspx?ContinueURL=" & clsEncoding.UrlEncode(component.Request("ContinueURL", True)))
        End If
        If component.Request("DoAction", True) = "UpdateQty" Then
            USR_Cart_Update()
            component.Redirect("viewcart.aspx?ContinueURL=" & clsEncoding.UrlEncode(component.Request("ContinueURL", True)))
        End If

        Dim rsTax As New System.Data.DataSet
        Dim rsCalc As New System.Data.DataSet
        ' Discount=Yes is posted by the form from USR_Discount_Input; with doRedirect True,
        ' USR_Discount_Update redirects with Discount=Entered, Discount=Error or a plain cart URL.
        If component.Request("Discount", True) = "Yes" Then
            USR_Discount_Update(component.Request("DiscountCode", True), True)
        End If

        ' Read after the actions above, so a line removed or a discount line added in this request
        ' is reflected.
        rsCheck = control.ExecuteSQL(1, "SELECT IP.* FROM Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND INV.inCart='1' AND INV.InvoiceID='" & component.FixWord(GetInvoiceID) & "' AND INV.OrderStatus='0' ORDER BY IP.ProductName")
        If rsCheck.Tables(0).Rows.Count = 0 Then

            sTemp.Send("<p class=""errorMsg"">" & component.LangText("Your Cart is Empty", True) & "</p>")
            If component.Request("ContinueURL", True) <> "" AndAlso IsLocalURL(component.Request("ContinueURL", True)) Then
                sTemp.Send("<p align=""center"">" & component.InsButton("Continue Shopping", component.Request("ContinueURL", True), "", "", "", "", "") & "</p>")
            End If

        Else

            ' As in USR_Update_User_Info only the first line decides the membership state; here it
            ' also picks the progress bar title and adds the membership step.
            If component.Format_Double(component.openNull(rsCheck.Tables(0).Rows(0)("ModuleID"), False)) = 38 Then
                sTemp.Send(PUB_Progress_Bar("Confirm Membership", True, False))
                isMembership = True
            Else
                sTemp.Send(PUB_Progress_Bar("View Cart", False, False))
            End If

            ' Error and Entered are the values USR_Discount_Update redirects with.
            If component.Request("Discount", True) = "Error" Then
                sTemp.Send("<p class=""errorMsg"">" & component.LangText("Sorry, the discount code you have entered is invalid.", True) & "</p>")
            End If

            If component.Request("Discount", True) = "Entered" Then
                sTemp.Send("<p class=""errorMsg"">" & component.LangText("Sorry, you have already entered a discount code.", True) & "</p>")
            End If

            ShowCheckoutButtons = True
            NumberCount = 0

            'Form Start
            sTemp.Send(component.startForm("viewcart.aspx?DoAction=UpdateQty", "frmUpdate", "post", False, "", ""))
            sTemp.Send(component.insHidden("ContinueURL", component.Request("ContinueURL", True), ""))
            sTemp.Send(component.insHidden("PaymentMethod", "", ""))

            'Table Title Bar
            sTemp.Send(component.startTable2(GetModuleID, "Table", "100%", "center", "", "", "tblCart", "Cart"))
            sTemp.Send(component.drawTitleBar("Your Shopping Cart - Order Number ~~" & GetInvoiceID & "~~", "4", "", True, "", True))
            sTemp.Send(component.startRow(0, "", ""))
            sTemp.Send(component.drawColumn(1, 0, "Item Name", True, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.drawColumn(2, 0, "Price", True, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.drawColumn(3, 0, "Qty", True, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.drawColumn(4, 0, "Total", True, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.endRow())

            'Main Item List
            For Each DataRow As System.Data.DataRow In rsCheck.Tables(0).Rows()

                ' Same taxable base and handling rules as in USR_Update_User_Info: ModuleID 41
                ' products follow TaxExempt and add Handling once per line, every other line is
                ' taxed.
                If component.openNull(DataRow("ProductID"), False) <> "" And component.Format_Double(component.openNull(DataRow("ModuleID"), False)) = 41 Then

                    rsTax = control.ExecuteSQL(1, "SELECT UnitPrice,RecurringPrice,TaxExempt,Handling FROM ShopProducts WHERE ProductID='" & component.openNull(DataRow("ProductID"), False) & "'")
                    If rsTax.Tables(0).Rows.Count > 0 Then

                        If component.openBoolean(rsTax.Tables(0).Rows(0)("TaxExempt")) = False Then dblTax += (component.Format_Double(component.openNull(DataRow("UnitPrice"), False)) + component.Format_Double(component.openNull(DataRow("RecurringPrice"), False))) * Val(component.openNull(DataRow("Quantity"), False))
                        If component.Format_Double(component.openNull(rsTax.Tables(0).Rows(0)("Handling"), False)) > 0 Then dblTotalHandling += component.Format_Double(component.openNull(rsTax.Tables(0).Rows(0)("Handling"), False))

                    End If
                    rsTax.Dispose()

                Else

                    dblTax += (component.Format_Double(component.openNull(DataRow("UnitPrice"), False)) + component.Format_Double(component.openNull(DataRow("RecurringPrice"), False))) * Val(component.openNull(DataRow("Quantity"), False))

                End If

                ' Recurring prices are summed per billing cycle for USR_Payment_Forms:
                ' RecurringPrice 5, Quantity 2 and cycle "3m" add 10 to dblThreeMonths. A cycle
                ' other than 1m, 3m, 6m or 1y is left out of all four sums but still counts in
                ' dblTotal.
                If component.Format_Double(component.openNull(DataRow("RecurringPrice"), False)) > 0 Then
                    strRecurringCycle = component.openNull(DataRow("RecurringCycle"), False)
                    If strRecurringCycle = "1m" Then
                        dblOneMonth = dblOneMonth + (component.Format_Double(component.openNull(DataRow("RecurringPrice"), False)) * Val(component.openNull(DataRow("Quantity"), False)))
                    ElseIf strRecurringCycle = "3m" Then
                        dblThreeMonths = dblThreeMonths + (component.Format_Double(component.openNull(DataRow("RecurringPrice"), False)) * Val(component.openNull(DataRow("Quantity"), False)))
                    ElseIf strRecurringCycle = "6m" Then
                        dblSixMonths = dblSixMonths + (component.Format_Double(component.openNull(DataRow("RecurringPrice"), False)) * Val(component.openNull(DataRow("Quantity"), False)))
                    ElseIf strRecurringCycle = "1y" Then
                        dblOneYear = dblOneYear + (component.Format_Double(component.openNull(DataRow("RecurringPrice"), False)) * Val(component.openNull(DataRow("Quantity"), False)))
                    End If
                End If
                ' OneTime keeps only UnitPrice × Quantity; a discount line's negative unit price
                ' lowers it.
                OneTime = OneTime + (component.Format_Double(component.openNull(DataRow("UnitPrice"), False)) * Val(component.openNull(DataRow("Quantity"), False)))

                NumberCount = NumberCount + 1
                dblTotal = dblTotal + ((component.Format_Double(component.openNull(DataRow("UnitPrice"), False)) + component.Format_Double(component.openNull(DataRow("RecurringPrice"), False))) * Val(component.openNull(DataRow("Quantity"), False)))
                ProdTotal = (component.Format_Double(component.openNull(DataRow("UnitPrice"), False)) + component.Format_Double(component.openNull(DataRow("RecurringPrice"), False))) * Val(component.openNull(DataRow("Quantity"), False))
                If component.openNull(DataRow("ProductID"), False) <> "" Then
                    CustomProduct = "<br/>"
                    CustomProduct = CustomProduct & component.Custom_Fields_ShopCart(component.openNull(DataRow("InvoiceProductID"), False), component.openNull(DataRow("ProductID"), False))
                End If
                sTemp.Send(component.startRow(0, "", ""))
                sTemp.Send(component.drawColumn(1, NumberCount, component.openNull(DataRow("ProductName"), False) & CustomProduct, False, "", 0, "", "", "", "", True, "", "", ""))
                sTemp.Send(component.drawColumn(2, NumberCount, component.Pricing_Long_Price(component.Format_Double(component.openNull(DataRow("UnitPrice"), False)), component.Format_Double(component.openNull(DataRow("RecurringPrice"), False)), component.openNull(DataRow("RecurringCycle"), False)), False, "", 0, "", "", "", "", True, "", "", ""))
                ' Lines with ModuleID 38, 5, 31 or 44 cannot change quantity; 5 is the ModuleID
                ' given to discount lines. A hidden input named by the InvoiceProductID posts 1,
                ' so USR_Cart_Update sets the line to 1 instead of deleting it as zero. Other
                ' lines get a textbox with that same name.
                If component.Format_Double(component.openNull(DataRow("ModuleID"), False)) = 38 Or component.Format_Double(component.openNull(DataRow("ModuleID"), False)) = 5 Or component.Format_Double(component.openNull(DataRow("ModuleID"), False)) = 31 Or component.Format_Double(component.openNull(DataRow("ModuleID"), False)) = 44 Then
                    sTemp.Send(component.insHidden(component.openNull(DataRow("InvoiceProductID"), False), "1", ""))
                    sTemp.Send(component.drawColumn(3, NumberCount, component.openNull(DataRow("Quantity"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                Else
                    sTemp.Send(component.drawColumn(3, NumberCount, component.insTextbox(component.openNull(DataRow("InvoiceProductID"), False), "60", "4", component.openNull(DataRow("Quantity"), False), "Textbox", "", "", "", "", "Product" & component.openNull(DataRow("InvoiceProductID"), False)), False, "", 0, "", "", "", "", True, "", "", ""))
                End If
                sTemp.Send(component.drawColumn(4, NumberCount, component.Format_Currency(ProdTotal), False, "", 0, "", "", "", "", True, "", "", ""))
                sTemp.Send(component.endRow())

            Next

            'Handling
            If dblTotalHandling > 0 Then

                ' Handling is drawn before tax on this page, the reverse of the order in
                ' USR_Update_User_Info.
                NumberCount = NumberCount + 1
                sTemp.Send(component.startRow(0, "", ""))
                sTemp.Send(component.drawColumn(1, NumberCount, component.LangText("Handling Charges:", True), False, "", 3, "", "", "", "", True, "", "", ""))
                sTemp.Send(component.drawColumn(2, NumberCount, component.Format_Currency(dblTotalHandling), False, "", 0, "", "", "", "", True, "", "", ""))
                sTemp.Send(component.endRow())

            End If

            'Tax
            rsCalc = control.ExecuteSQL(1, "SELECT * FROM TaxCalculator WHERE State='" & component.FixWord(component.GetUserInformation("State", "")) & "' OR State='" & component.FixWord(component.GetUserInformation("Country", "")) & "'")
            ' Tax rows show the rate in the label, e.g. "Sales Tax (8%)", and each rate applies to
            ' the whole taxable base.
            If rsCalc.Tables(0).Rows.Count > 0 Then

                For Each DataRowTax As System.Data.DataRow In rsCalc.Tables(0).Rows()

                    dblTaxAmount = component.Format_Double(component.openNull(DataRowTax("TaxPercent"), False)) * (dblTax / 100)
                    dblTaxTotal += dblTaxAmount
                    NumberCount = NumberCount + 1
                    If component.Format_Double(dblTaxAmount) <> 0 Then
                        sTemp.Send(component.startRow(0, "", ""))
                        sTemp.Send(component.drawColumn(1, NumberCount, component.openNull(DataRowTax("TaxName"), False) & " (" & component.openNull(DataRowTax("TaxPercent"), False) & "%)", False, "", 3, "", "", "", "", True, "", "", ""))
                        sTemp.Send(component.drawColumn(2, NumberCount, component.Format_Currency(dblTaxAmount), False, "", 0, "", "", "", "", True, "", "", ""))
                        sTemp.Send(component.endRow())
                    End If

                Next

            End If
            rsCalc.Dispose()
            ' Written every time the cart is drawn, so Invoices.Tax follows the current lines and
            ' the member's current state or country.
            control.ExecuteSQL(0, "UPDATE Invoices SET Tax=@p0 WHERE InvoiceID=@p1", dblTaxTotal, GetInvoiceID)

            ' Same rule as in USR_Update_User_Info: tax and handling only join a non-zero line
            ' total.
            If dblTotal <> 0 Then
                dblTotal = dblTotal + dblTaxTotal + dblTotalHandling
            End If

            'Total Sale
            NumberCount = NumberCount + 1
            sTemp.Send(component.startRow(0, "", ""))
            sTemp.Send(component.drawColumn(1, NumberCount, component.LangText("Total Sales", True), False, "", 3, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.drawColumn(2, NumberCount, component.Format_Currency(dblTotal), False, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.endRow())
            sTemp.Send(component.endTable())
            sTemp.Send(component.endForm())

        End If

        rsCheck.Dispose()
        ' The payment forms are emitted even for an empty cart, with every amount 0. intSetup is
        ' the one-time part: unit prices of 30, tax of 2.40 and handling of 5 give 37.40.
        sTemp.Send(USR_Payment_Forms(dblOneMonth, dblThreeMonths, dblSixMonths, dblOneYear, OneTime + dblTaxTotal + dblTotalHandling))

        'Continue/Submit Buttons
        If ShowCheckoutButtons = True Then

            'Buttons
            sTemp.Send("<p align=""center"" id=""cartButtons"">")
            ' ContinueURL passes the same IsLocalURL check as in the empty-cart message before it
            ' becomes a button target.
            If component.Request("ContinueURL", True) <> "" AndAlso IsLocalURL(component.Request("ContinueURL", True)) Then
                sTemp.Send(component.InsButton("Continue Shopping", component.Request("ContinueURL", True), "", "", "", "", ""))
            End If
            ' The View Cart button is emitted hidden with the id shopcart_view and calls
            ' jsViewCart.
            sTemp.Send(component.InsButton("View Cart", "javascript:jsViewCart()", "", "", "", "display:none", "shopcart_view"))
            sTemp.Send(component.InsButton("Empty Cart", "viewcart.aspx?DoAction=EmptyCart&ContinueURL=" & clsEncoding.UrlEncode(component.Request("ContinueURL", True)), "", "", "", "", ""))
            sTemp.Send(component.InsButton("Update Cart", "javascript:document.frmUpdate.submit()", "", "", "", "", ""))
            Dim LoginRedirect As String = ""

            ' The Checkout script depends on the viewer: a member loads the UpdateAddress step
            ' into updateinfo; a visitor on a membership cart gets the membership signup with
            ' frmPayPal preset as the payment form; any other visitor goes through login and
            ' returns with Step=Info, which the check at the end of this method picks up.
            If component.Session_User_Name() <> "" Then
                LoginRedirect = "javascript:document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('viewcart_ajax.aspx?DoAction=UpdateAddress&ContinueURL=" & clsEncoding.UrlEncode(component.Request("ContinueURL", True)) & "','updateinfo');document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
            Else
                If isMembership = True Then
                    LoginRedirect = "javascript:document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('viewcart_ajax.aspx?DoAction=Membership','updateinfo');document.frmUpdate.PaymentMethod.value='frmPayPal';document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
                Else
                    LoginRedirect = "javascript:document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('login_ajax.aspx?ComeBackTo=" & clsEncoding.UrlEncode("viewcart.aspx?ContinueURL=" & component.Request("ContinueURL", True) & "&Step=Info&Print=Escape") & "','updateinfo');document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';"
                End If

            End If
            sTemp.Send(component.InsButton("Checkout", LoginRedirect, "", "", "", "", ""))
            sTemp.Send("</p><br/>")

        End If

        sTemp.Send("<div id=""updateinfo"">")
        ' Runs after ShowCheckoutButtons was set above, which USR_Update_Info_Main needs to add
        ' the discount and recommendation blocks.
        sTemp.Send(USR_Update_Info_Main())
        sTemp.Send("</div>")
        ' After a login round trip the returning URL carries Step=Info, and this script opens the
        ' information step at once with the cart hidden.
        If component.Request("Step", True) = "Info" Then
            sTemp.Send("<script type=""text/javascript"" language=""JavaScript"">document.getElementById('Step2').className='CartStepsOn';ajaxLoadPage('viewcart_ajax.aspx?DoAction=UpdateAddress&ContinueURL=" & clsEncoding.UrlEncode(component.Request("ContinueURL", True)) & "','updateinfo');document.getElementById('tblCart').style.display='none';document.getElementById('cartButtons').style.display='none';</script>")
        End If

        Return sTemp.HTMLsource()

    End Function

    ''' <summary>
    ''' Draws the step indicator, numbering the steps as they are emitted. With showMembership an
    ''' extra Step0 "Select Membership" takes number 1 and the rest shift, giving 1 to 4 instead of
    ''' 1 to 3. fromSignup leaves Step1 unhighlighted. The ids Step2 and Step3 are the cells the
    ''' cart scripts switch to CartStepsOn as checkout advances.
    ''' </summary>
    Public Function PUB_Progress_Bar(ByVal sFirstTitle As String, Optional ByVal showMembership As Boolean = False, Optional ByVal fromSignup As Boolean = False) As String

        Dim sTemp As New StringBlock
        Dim CurNumber As Integer = 0

        sTemp.Send("<table align=""center"" class=""TableSteps""><tr>")

        If showMembership = True Then
            CurNumber = CurNumber + 1
            sTemp.Send("<td class=""CartStepsOn"" id=""Step0"" nowrap=""nowrap"">" & CurNumber & ". " & component.LangText("Select Membership", True) & "</td>")
        End If

        CurNumber = CurNumber + 1
        sTemp.Send("<td class=""" & IIf(fromSignup = True, "CartSteps", "CartStepsOn") & """ id=""Step1"" nowrap=""nowrap"">" & CurNumber & ". " & component.LangText(sFirstTitle, True) & "</td>")
        CurNumber = CurNumber + 1
        sTemp.Send("<td class=""CartSteps"" id=""Step2"" nowrap=""nowrap"">" & CurNumber & ". " & component.LangText("Your Information", True) & "</td>")
        CurNumber = CurNumber + 1
        sTemp.Send("<td class=""CartSteps"" id=""Step3"" nowrap=""nowrap"">" & CurNumber & ". " & component.LangText("Process Payment", True) & "</td>")
        sTemp.Send("</tr></table>")

        Return sTemp.HTMLsource

    End Function

    ''' <summary>
    ''' Builds the block placed inside updateinfo under the cart: the discount code form when
    ''' discounts with codes are enabled, then recommended products. It resolves the invoice again,
    ''' and returns an empty string unless USR_View_Cart has already set ShowCheckoutButtons on this
    ''' instance.
    ''' </summary>
    Public Function USR_Update_Info_Main() As String

        Dim sTemp As New StringBlock

        USR_Cart_Load_SQL()
        If ShowCheckoutButtons = True Then

            ' Both settings are read under module ID 5; the code form appears only when
            ' DiscountsEnable is "Enable" and DiscountsEnableCode is anything but "No", empty
            ' included.
            If component.Setup(5, "DiscountsEnable") = "Enable" And component.Setup(5, "DiscountsEnableCode") <> "No" Then
                sTemp.Send(USR_Discount_Input())
            End If

            sTemp.Send(USR_Recommended_Products())

        End If

        Return sTemp.HTMLsource()

    End Function

    ''' <summary>
    ''' Lists catalogue products linked from the cart's products. Cart lines are joined to
    ''' ShopProducts, so lines without a catalogue product, such as discount lines, add nothing.
    ''' Each product's AssocID is a comma list of product IDs; every ID found in ShopProducts with a
    ''' category gives one row, so a product linked from two cart items appears twice, and products
    ''' already in the cart are not filtered out.
    ''' </summary>
    Public Function USR_Recommended_Products() As String

        Dim sTemp As New StringBlock
        Dim AllItems() As String = Nothing
        Dim NumberCount As Integer = 0
        Dim checkAvail As Boolean = False
        Dim rst As System.Data.DataSet

        rst = New System.Data.DataSet
        rst = control.ExecuteSQL(1, "SELECT SP.ProductID,SP.ProductName,SP.AssocID FROM Invoices AS INV,Invoices_Products AS IP,ShopProducts AS SP WHERE INV.InvoiceID=IP.InvoiceID AND INV.inCart='1' AND INV.InvoiceID='" & component.FixWord(GetInvoiceID) & "' AND INV.OrderStatus='0' AND IP.ProductID=SP.ProductID ORDER BY SP.ProductName")
        If rst.Tables(0).Rows.Count > 0 Then

            Dim rst2 As New System.Data.DataSet

            sTemp.Send(component.startTable(GetModuleID))
            sTemp.Send(component.drawTitleBar("Recommended Products", "4", "", True, "", True))
            sTemp.Send(component.startRow(0, "", ""))

            'Column Headers
            sTemp.Send(component.drawColumn(1, 0, "Relationship", True, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.drawColumn(2, 0, "Product Name", True, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.drawColumn(3, 0, "Price", True, "", 0, "", "", "", "", True, "", "", ""))
            sTemp.Send(component.drawColumn(4, 0, "", True, "", 0, "", "", "", "", True, "", "", ""))

            sTemp.Send(component.endRow())

            For Each DataRow As System.Data.DataRow In rst.Tables(0).Rows()

                If component.openNull(DataRow("AssocID"), False) <> "" Then

                    ' Split keeps empty entries: "12,,15" gives "12", "" and "15", and the length
                    ' test skips the empty one.
                    AllItems = Split(component.openNull(DataRow("AssocID"), False), ",")

                    For i As Integer = 0 To UBound(AllItems)

                        If Len(AllItems(i)) > 0 Then

                            ' The join with Categories leaves out an associated product whose
                            ' CatID has no category row, so no row is drawn for it.
                            rst2 = control.ExecuteSQL(1, "SELECT SP.ProductID,SP.ProductName,SP.UnitPrice,SP.RecurringPrice,SP.SalePrice,SP.RecurringCycle,CAT.CatID,CAT.ListUnder FROM ShopProducts AS SP,Categories AS CAT WHERE CAT.CatID=SP.CatID AND SP.ProductID='" & component.FixWord(AllItems(i)) & "'")
                            If rst2.Tables(0).Rows.Count > 0 Then

                                checkAvail = True
                                NumberCount = NumberCount + 1
                                sTemp.Send(component.startRow(0, "", ""))

                                'Relationship
                                sTemp.Send(component.drawColumn(1, NumberCount, component.openNull(DataRow("ProductName"), False), False, "", 0, "", "", "", "", True, "", "", ""))

                                ' The link passes the product's ProductID, CatID and ListUnder to
                                ' shopmall.aspx with DoAction=Display.
                                sTemp.Send(component.drawColumn(2, NumberCount, component.insHref("shopmall.aspx?DoAction=Display&ProductID=" & component.openNull(rst2.Tables(0).Rows(0)("ProductID"), False) & "&CatID=" & component.openNull(rst2.Tables(0).Rows(0)("CatID"), False) & "&ListUnder=" & component.openNull(rst2.Tables(0).Rows(0)("ListUnder"), False), component.openNull(rst2.Tables(0).Rows(0)("ProductName"), False), "", False, "", "", "", "", "", True, ""), False, "", 0, "", "", "", "", True, "", "", ""))

                                'Price
                                If component.Format_Double(component.openNull(rst2.Tables(0).Rows(0)("SalePrice"), False)) <> 0 And component.Format_Double(component.openNull(rst2.Tables(0).Rows(0)("SalePrice"), False)) < component.Format_Double(component.openNull(rst2.Tables(0).Rows(0)("UnitPrice"), False)) Then
                                    ' The sale price replaces the unit price only when it is
                                    ' non-zero and lower: SalePrice 15 against UnitPrice 20 shows
                                    ' 15, while SalePrice 25 shows 20.
                                    sTemp.Send(component.drawColumn(3, NumberCount, component.Pricing_Long_Price(component.Format_Double(component.openNull(rst2.Tables(0).Rows(0)("SalePrice"), False)), component.Format_Double(component.openNull(rst2.Tables(0).Rows(0)("RecurringPrice"), False)), component.openNull(rst2.Tables(0).Rows(0)("RecurringCycle"), False)), False, "", 0, "", "", "", "", True, "", "", ""))
                                Else
                                    sTemp.Send(component.drawColumn(3, NumberCount, component.Pricing_Long_Price(component.Format_Double(component.openNull(rst2.Tables(0).Rows(0)("UnitPrice"), False)), component.Format_Double(component.openNull(rst2.Tables(0).Rows(0)("RecurringPrice"), False)), component.openNull(rst2.Tables(0).Rows(0)("RecurringCycle"), False)), False, "", 0, "", "", "", "", True, "", "", ""))
                                End If

                                'Add to Cart Icon
                                sTemp.Send(component.drawColumn(1, NumberCount, component.InsButton("Add to Cart", component.Add_Cart(component.openNull(rst2.Tables(0).Rows(0)("ProductID"), False), 41, ""), "", "", "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))

                                sTemp.Send(component.endRow())

                            End If

                            rst2.Dispose()

                        End If

                    Next

                End If

            Next

            sTemp.Send(component.endTable())
            sTemp.Send("<br/>")

        End If

        rst.Dispose()

        ' The table is built either way, but without at least one matching product the whole block
        ' is dropped and an empty string returned.
        If checkAvail = True Then
            Return sTemp.HTMLsource()
        Else
            Return ""
        End If

    End Function


    ''' <summary>
    ''' Shows the discount code form only when at least one discount has a remaining Quantity above
    ''' 0. It posts to viewcart.aspx?Discount=Yes, which USR_View_Cart passes to
    ''' USR_Discount_Update, and carries ContinueURL in a hidden field.
    ''' </summary>
    Public Function USR_Discount_Input() As String

        Dim sTemp As New StringBlock
        Dim rst As New System.Data.DataSet
        rst = control.ExecuteSQL(1, "SELECT DiscountID FROM DiscountSystem WHERE Quantity > 0")
        If rst.Tables(0).Rows.Count > 0 Then
            sTemp.Send(component.startForm("viewcart.aspx?Discount=Yes", "frmDiscountCode", "post", False, "", ""))
            sTemp.Send(component.insHidden("ContinueURL", component.Request("ContinueURL", True), ""))
            sTemp.Send("<p align=""center""><b>" & component.LangText("Discount Code", True) & "</b> " & component.insTextbox("DiscountCode", "150", "12", "", "Textbox", "", "", "", "", "") & " " & component.InsButton("Go", "javascript:document.frmDiscountCode.submit()", "", "", "", "", "") & "</p>")
            sTemp.Send(component.endForm())
        End If
        rst.Dispose()

        Return sTemp.HTMLsource()

    End Function

    ''' <summary>
    ''' Emits one hidden form per configured gateway, which the cart scripts submit by name
    ''' (frmAuthorizeNet, frmGoogle, frmeSelect, frmPayPal, frmMSafePay). The first four arguments
    ''' are the recurring totals for 1, 3, 6 and 12 month cycles; intSetup is the one-time amount,
    ''' already holding tax and handling. Credentials come from the global GATEWAYS script and, when
    ''' there is a portal with a PayGateways row, from that row instead.
    ''' </summary>
    Public Function USR_Payment_Forms(ByVal int1Month As Double, ByVal int3Months As Double, ByVal int6Months As Double, ByVal int1Year As Double, ByVal intSetup As Double) As String

        Dim sTemp As New StringBlock
        Dim doGateways As String()
        Dim doURL As String
        Dim recurCycle As String
        Dim recurPrice As Double
        Dim CustomerID As String
        'PayGateways
        Dim doLogin As String
        Dim doTrans As String
        'eSelect
        Dim doToken As String
        Dim doStore As String
        'MSP
        Dim doMSPAccount As String
        Dim doMSPSite As String
        Dim doMSPCode As String
        'PayPal
        Dim doPayPal As String
        Dim doSSLServer As String
        'Google
        Dim doGoogle As String

        Dim loadScript As String = component.Load_Script("GATEWAYS")
        Dim authorizeScript As String = component.ParseXML("AuthorizeNet", loadScript)
        Dim payPalScript As String = component.ParseXML("PayPal", loadScript)
        Dim sslScript As String = component.ParseXML("SSL", loadScript)
        Dim googleScript As String = component.ParseXML("Google", loadScript)
        Dim eSelectScript As String = component.ParseXML("eSelect", loadScript)
        Dim mspScript As String = component.ParseXML("MultiSafePay", loadScript)
        doPayPal = component.ParseXML("EmailAddress", payPalScript)

        doLogin = component.ParseXML("Login", authorizeScript)
        doTrans = component.ParseXML("TransactionKey", authorizeScript)
        doSSLServer = component.ParseXML("SSLServer", sslScript)

        doGoogle = component.ParseXML("MerchantId", googleScript)

        doToken = component.ParseXML("APIToken", eSelectScript)
        doStore = component.ParseXML("StoreID", eSelectScript)

        doMSPAccount = component.ParseXML("AccountID", mspScript)
        doMSPSite = component.ParseXML("SiteID", mspScript)
        doMSPCode = component.ParseXML("SiteCode", mspScript)

        doGateways = Nothing
        recurCycle = ""
        recurPrice = 0
        CustomerID = ""
        doURL = ""

        ' doURL, the notification address given to PayPal, is fixed here from the global
        ' SSLServer, before any portal value replaces doSSLServer; without SSLServer it is plain
        ' http on the request's own host.
        If doSSLServer <> "" Then
            doURL = doSSLServer & "/payments.aspx"
        Else
            doURL = "http://" & HttpContext.Current.Request.Url.Host & "/payments.aspx"
        End If

        Dim rst As New System.Data.DataSet
        ' CustomerID stays empty when the session user has no member row; USR_View_Cart fills it
        ' for members whose field was empty.
        rst = control.ExecuteSQL(1, "SELECT CustomerID FROM Members WHERE UserID='" & component.Session_User_ID() & "'")
        If rst.Tables(0).Rows.Count > 0 Then
            CustomerID = component.openNull(rst.Tables(0).Rows(0)("CustomerID"), False)
        End If
        rst.Dispose()

        If component.intPortalID > 0 Then

            rst = control.ExecuteSQL(1, "SELECT ScriptText FROM PortalScripts WHERE ScriptType='PayGateways' AND PortalID='" & component.intPortalID & "'")
            If rst.Tables(0).Rows.Count > 0 Then

                loadScript = component.openNull(rst.Tables(0).Rows(0)("ScriptText"), False)
                ' A portal's AuthorizeNet value reads as login, key and server separated by
                ' commas. ReDim Preserve forces exactly three slots, so "abc,def" leaves the
                ' server as Nothing and a fourth entry is dropped. A value of five characters or
                ' fewer keeps the global Authorize.Net settings.
                If Len(component.ParseXML("AuthorizeNet", loadScript)) > 5 Then
                    doGateways = Split(component.ParseXML("AuthorizeNet", loadScript), ",")
                    ReDim Preserve doGateways(2)
                    doLogin = doGateways(0)
                    doTrans = doGateways(1)
                    doSSLServer = doGateways(2)

                End If

                ' Apart from AuthorizeNet, every portal key replaces its global value even when
                ' the portal leaves it empty, which then leaves that gateway without a form.
                doPayPal = component.ParseXML("PayPal", loadScript)
                doGoogle = component.ParseXML("GoogleMerchantID", loadScript)
                doToken = component.ParseXML("eSelectAPIToken", loadScript)
                doStore = component.ParseXML("eSelectStoreID", loadScript)
                doMSPAccount = component.ParseXML("MSPAccountID", loadScript)
                doMSPSite = component.ParseXML("MSPSiteID", loadScript)
                doMSPCode = component.ParseXML("MSPSiteCode", loadScript)

            End If

            rst.Dispose()

        End If

        ' Form targets are built as doSSLServer followed by a page name, so a slash is appended
        ' when missing; an empty server leaves the targets relative.
        If Right(doSSLServer, 1) <> "/" And doSSLServer <> "" Then doSSLServer = doSSLServer & "/"

        ' Each later block overwrites both values, so recurCycle ends as the shortest cycle
        ' present, in months, and recurPrice as all recurring charges scaled to that cycle.
        ' Example: 10 monthly, 30 quarterly and 120 yearly end as cycle "1" with 10 + 30/3 +
        ' 120/12 = 30. Without recurring charges recurCycle stays empty.
        If int1Year > 0 Then
            recurPrice = int1Year
            recurCycle = "12"
        End If

        If int6Months > 0 Then
            recurCycle = "6"
            recurPrice = int6Months
            If int1Year > 0 Then recurPrice = recurPrice + (int1Year / 2)
        End If

        If int3Months > 0 Then
            recurCycle = "3"
            recurPrice = int3Months
            If int6Months > 0 Then recurPrice = recurPrice + (int6Months / 2)
            If int1Year > 0 Then recurPrice = recurPrice + (int1Year / 4)
        End If

        If int1Month > 0 Then
            recurCycle = "1"
            recurPrice = int1Month
            If int3Months > 0 Then recurPrice = recurPrice + (int3Months / 3)
            If int6Months > 0 Then recurPrice = recurPrice + (int6Months / 6)
            If int1Year > 0 Then recurPrice = recurPrice + (int1Year / 12)
        End If

        ' Authorize.Net and eSelect forms post to pages under doSSLServer in a new window.
        ' SetupPrice is the first charge, the one-time part plus one recurring period: 37.40 + 30
        ' gives 67.40.
        If doLogin <> "" And doTrans <> "" Then

            sTemp.Send(component.startForm(doSSLServer & "authorizenet.aspx", "frmAuthorizeNet", "post", False, "_blank", ""))
            sTemp.Send(component.insHidden("View", "Print", ""))
            sTemp.Send(component.insHidden("RecurringCycle", recurCycle, ""))
            sTemp.Send(component.insHidden("RecurringPrice", CStr(recurPrice), ""))
            sTemp.Send(component.insHidden("SetupPrice", component.Format_Double(intSetup + recurPrice), ""))
            sTemp.Send(component.insHidden("CustomerID", CustomerID, ""))
            sTemp.Send(component.insHidden("InvoiceID", GetInvoiceID, ""))
            sTemp.Send(component.insHidden("AutoLogin", "Yes", ""))
            sTemp.Send(component.insHidden("Username", component.Session_User_Name(), ""))
            sTemp.Send(component.insHidden("Password", "", ""))
            sTemp.Send(component.endForm())

        End If

        If doGoogle <> "" Then

            ' Google Checkout receives the whole first charge as one item of quantity 1, priced at
            ' intSetup + recurPrice in the CurrencyCode setting.
            sTemp.Send(component.startForm("https://checkout.google.com/api/checkout/v2/checkoutForm/Merchant/" & doGoogle, "frmGoogle", "post", False, "_blank", ""))
            sTemp.Send(component.insHidden("item_name_1", component.LangText("Order Number ~~" & GetInvoiceID & "~~", True), ""))
            sTemp.Send(component.insHidden("item_description_1", GetInvoiceID, ""))
            sTemp.Send(component.insHidden("item_quantity_1", "1", ""))
            sTemp.Send(component.insHidden("item_price_1", component.Format_Double(intSetup + recurPrice), ""))
            sTemp.Send(component.insHidden("item_currency_1", component.Setup(992, "CurrencyCode"), ""))
            sTemp.Send(component.insHidden("_charset_", "utf-8", ""))
            sTemp.Send(component.endForm())

        End If

        If doToken <> "" And doStore <> "" Then

            sTemp.Send(component.startForm(doSSLServer & "eselectplus.aspx", "frmeSelect", "post", False, "_blank", ""))
            sTemp.Send(component.insHidden("View", "Print", ""))
            sTemp.Send(component.insHidden("RecurringCycle", recurCycle, ""))
            sTemp.Send(component.insHidden("RecurringPrice", CStr(recurPrice), ""))
            sTemp.Send(component.insHidden("SetupPrice", component.Format_Double(intSetup + recurPrice), ""))
            sTemp.Send(component.insHidden("CustomerID", CustomerID, ""))
            sTemp.Send(component.insHidden("InvoiceID", GetInvoiceID, ""))
            sTemp.Send(component.insHidden("AutoLogin", "Yes", ""))
            sTemp.Send(component.insHidden("Username", component.Session_User_Name(), ""))
            sTemp.Send(component.insHidden("Password", "", ""))
            sTemp.Send(component.endForm())

        End If

        ' PayPal gets a subscription when any recurring charge exists, otherwise a single payment.
        If doPayPal <> "" Then

            If recurCycle <> "" Then

                sTemp.Send(component.startForm("https://www.paypal.com/cgi-bin/webscr", "frmPayPal", "post", False, "_blank", ""))
                ' In the subscription, a1, p1 and t1 make the first period cost the one-time part
                ' plus the recurring price, and a3, p3 and t3 bill recurPrice every recurCycle
                ' months after that; src and sra are PayPal's recurring and reattempt flags.
                sTemp.Send(component.insHidden("cmd", "_xclick-subscriptions", ""))
                sTemp.Send(component.insHidden("business", doPayPal, ""))
                sTemp.Send(component.insHidden("item_name", component.LangText("Order Number ~~" & GetInvoiceID & "~~", True), ""))
                sTemp.Send(component.insHidden("item_number", CustomerID, ""))
                sTemp.Send(component.insHidden("invoice", GetInvoiceID, ""))
                sTemp.Send(component.insHidden("no_note", "1", ""))
                sTemp.Send(component.insHidden("currency_code", component.Setup(992, "CurrencyCode"), ""))
                sTemp.Send(component.insHidden("bn", "PP-SubscriptionsBF", ""))
                sTemp.Send(component.insHidden("a1", component.Format_Double(intSetup + recurPrice), ""))
                sTemp.Send(component.insHidden("p1", recurCycle, ""))
                sTemp.Send(component.insHidden("t1", "M", ""))
                sTemp.Send(component.insHidden("a3", component.Format_Double(recurPrice), ""))
                sTemp.Send(component.insHidden("p3", recurCycle, ""))
                sTemp.Send(component.insHidden("t3", "M", ""))
                sTemp.Send(component.insHidden("src", "1", ""))
                sTemp.Send(component.insHidden("sra", "1", ""))
                sTemp.Send(component.insHidden("notify_url", doURL, ""))
                sTemp.Send(component.endForm())

            Else

                sTemp.Send(component.startForm("https://www.paypal.com/cgi-bin/webscr", "frmPayPal", "post", False, "_blank", ""))
                sTemp.Send(component.insHidden("cmd", "_xclick", ""))
                sTemp.Send(component.insHidden("business", doPayPal, ""))
                sTemp.Send(component.insHidden("item_name", component.LangText("Order Number ~~" & GetInvoiceID & "~~", True), ""))
                sTemp.Send(component.insHidden("item_number", CustomerID, ""))
                sTemp.Send(component.insHidden("invoice", GetInvoiceID, ""))
                ' The single payment charges intSetup alone, which already holds tax and handling.
                sTemp.Send(component.insHidden("amount", component.Format_Double(intSetup), ""))
                sTemp.Send(component.insHidden("no_note", "1", ""))
                sTemp.Send(component.insHidden("currency_code", component.Setup(992, "CurrencyCode"), ""))
                sTemp.Send(component.insHidden("notify_url", doURL, ""))
                sTemp.Send(component.endForm())

            End If

        End If

        ' MultiSafepay needs the transaction started on the server first; StartTransaction returns
        ' the URL the form posts to. Customer details come from the member's stored information,
        ' and the amount is intSetup + recurPrice with commas removed from its string form.
        If doMSPAccount <> "" And doMSPCode <> "" And doMSPSite <> "" Then

            Dim msp As New MultiSafepay()
            ' Locale and currency are fixed for this gateway and do not follow the CurrencyCode
            ' setting used by Google and PayPal.
            msp.Customer.Locale = "NL_nl"
            msp.Customer.Firstname = component.GetUserInformation("FirstName", "")
            msp.Customer.Lastname = component.GetUserInformation("LastName", "")
            msp.Customer.Address1 = component.GetUserInformation("StreetAddress", "")
            msp.Customer.Address2 = ""
            msp.Customer.Housenumber = ""
            msp.Customer.Zipcode = component.GetUserInformation("ZipCode", "")
            msp.Customer.City = component.GetUserInformation("City", "")
            msp.Customer.State = component.GetUserInformation("State", "")
            msp.Customer.Country = component.GetUserInformation("Country", "")
            msp.Customer.Phone = component.GetUserInformation("PhoneNumber", "")
            msp.Customer.Email = component.GetUserInformation("EmailAddress", "")
            msp.Transaction.Currency = "EUR"
            msp.Transaction.ID = GetInvoiceID
            msp.Transaction.Amount = Replace(intSetup + recurPrice, ",", "")
            msp.Transaction.Description = "Order #" & GetInvoiceID
            msp.Transaction.Items = "Order #" & GetInvoiceID
            Dim transactionUrl As String = msp.StartTransaction()

            ' An empty URL means the transaction was not started: no form is emitted, and the
            ' error code and description are written straight to the response as a browser alert.
            If transactionUrl <> "" Then
                msp.Merchant.TestAccount = False
                sTemp.Send(component.startForm(transactionUrl, "frmMSafePay", "post", False, "_blank", ""))
                sTemp.Send(component.insHidden("testAccount", msp.Merchant.TestAccount, ""))
                sTemp.Send(component.insHidden("accountId", msp.Merchant.AccountId, ""))
                sTemp.Send(component.insHidden("siteId", msp.Merchant.SiteId, ""))
                sTemp.Send(component.insHidden("siteCode", msp.Merchant.SiteCode, ""))
                sTemp.Send(component.insHidden("notificationUrl", msp.Merchant.NotificationUrl, ""))
                sTemp.Send(component.insHidden("returnUrl", msp.Merchant.ReturnUrl, ""))
                sTemp.Send(component.insHidden("cancelUrl", msp.Merchant.CancelUrl, ""))
                sTemp.Send(component.insHidden("transactionid", GetInvoiceID, ""))
                sTemp.Send(component.insHidden("description", "Order #" & GetInvoiceID, ""))
                sTemp.Send(component.endForm())
            Else
                HttpContext.Current.Response.Write("<script>alert('Error " & msp.ErrorCode & ": " & msp.ErrorDescription & "')</script>")
            End If

        End If

        Return sTemp.HTMLsource()

    End Function


    ''' <summary>
    ''' Deletes the whole open cart. For each line it removes custom field answers and, for lines
    ''' with a ProductID, the items handled by PUB_Delete_Assciated_Items; then the line itself, and
    ''' finally the invoice.
    ''' </summary>
    Public Sub USR_Empty_Cart()

        Dim rst As New System.Data.DataSet

        rst = control.ExecuteSQL(1, "SELECT IP.ProductID,IP.InvoiceProductID,IP.LinkID,IP.ModuleID FROM Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND INV.inCart='1' AND INV.InvoiceID='" & component.FixWord(GetInvoiceID) & "' AND INV.OrderStatus='0'")
        For Each DataRow As System.Data.DataRow In rst.Tables(0).Rows()

            'CFields
            If component.openNull(DataRow("ProductID"), False) <> "" Then
                ' Custom field answers are stored with UniqueID = ProductID and UserID =
                ' InvoiceProductID, so this removes only the answers given for this cart line.
                control.ExecuteSQL(0, "DELETE FROM CustomFieldUsers WHERE UniqueID='" & component.openNull(DataRow("ProductID"), True) & "' AND UserID='" & component.openNull(DataRow("InvoiceProductID"), True) & "'")
                PUB_Delete_Assciated_Items(component.Format_Double(component.openNull(DataRow("ModuleID"), False)), component.openNull(DataRow("LinkID"), False))
            End If

            control.ExecuteSQL(0, "DELETE FROM Invoices_Products WHERE InvoiceProductID='" & component.openNull(DataRow("InvoiceProductID"), True) & "'")

        Next
        rst.Dispose()

        ' The invoice goes last, after its lines; the delete repeats the OrderStatus 0 and inCart
        ' 1 filter, so an invoice whose status changed is left in place.
        control.ExecuteSQL(0, "DELETE FROM Invoices WHERE OrderStatus='0' AND inCart='1' AND InvoiceID='" & component.FixWord(GetInvoiceID) & "'")

    End Sub

    ''' <summary>
    ''' Removes records created together with a cart line, chosen by its ModuleID: for 2, the
    ''' advertisement with Status 0 and AdID = LinkID and its uploads; for 65, the purchased voucher
    ''' rows with VoucherID = LinkID. Each delete is limited to the session user's ID, and other
    ''' ModuleIDs remove nothing.
    ''' </summary>
    Public Sub PUB_Delete_Assciated_Items(ByVal iModuleID As Long, ByVal sLinkID As String)

        Select Case iModuleID
            Case Is = 2
                control.ExecuteSQL(0, "DELETE FROM Advertisements WHERE Status='0' AND AdID='" & component.FixWord(sLinkID) & "' AND UserID='" & component.Session_User_ID() & "'")
                control.ExecuteSQL(0, "DELETE FROM Uploads WHERE ModuleID='2' AND UniqueID='" & component.FixWord(sLinkID) & "' AND UserID='" & component.Session_User_ID() & "'")
            Case Is = 65
                control.ExecuteSQL(0, "DELETE FROM VouchersPurchased WHERE VoucherID='" & component.FixWord(sLinkID) & "' AND UserID='" & component.Session_User_ID() & "'")
        End Select

    End Sub

    ''' <summary>
    ''' Builds the pay-by-check message and sends the two notification e-mails. Both branches read
    ''' the GATEWAYS script: with a portal, the CheckInstructions, CheckEmailTo and CheckAddress
    ''' entries inside PaymentGateway; otherwise Instructions, EmailTo and Address inside
    ''' CheckPayment. The instructions are HTML-decoded so stored markup renders.
    ''' </summary>
    Public Function USR_Pay_Check_Text()

        Dim sTemp As New StringBlock
        Dim clsReplace As New clsReplace
        Dim doScript As String = ""
        Dim doInstr As String = ""
        Dim doEmail As String = ""
        Dim doAddress As String = ""
        Dim doSub As String = ""
        Dim doBody As String = ""
        Dim rst As New System.Data.DataSet

        If component.intPortalID > 0 Then

            doScript = component.Load_Script("GATEWAYS")
            doInstr = clsEncoding.HTMLDecode(component.ParseXML("CheckInstructions", component.ParseXML("PaymentGateway", doScript)))
            doEmail = component.ParseXML("CheckEmailTo", component.ParseXML("PaymentGateway", doScript))
            doAddress = component.ParseXML("CheckAddress", component.ParseXML("PaymentGateway", doScript))

        Else

            doScript = component.Load_Script("GATEWAYS")
            doInstr = clsEncoding.HTMLDecode(component.ParseXML("Instructions", component.ParseXML("CheckPayment", doScript)))
            doEmail = component.ParseXML("EmailTo", component.ParseXML("CheckPayment", doScript))
            doAddress = component.ParseXML("Address", component.ParseXML("CheckPayment", doScript))

        End If

        'Email Admin
        If component.Setup(GetModuleID, "EmailTempAdmin") <> "" Then
            ' Each e-mail goes out only when its template setting is non-empty and the template
            ' row exists, with its body's fields replaced for the session user. The admin mail
            ' uses the check e-mail address and the AdminEmailAddress setting; the customer mail
            ' uses the member's e-mail address and the check e-mail address.
            rst = control.ExecuteSQL(1, "SELECT EmailSubject,EmailBody FROM EmailTemplates WHERE TemplateID='" & component.FixWord(component.Setup(GetModuleID, "EmailTempAdmin")) & "'")
            If rst.Tables(0).Rows.Count > 0 Then

                doSub = component.openNull(rst.Tables(0).Rows(0)("EmailSubject"), False)
                doBody = clsReplace.Replace_Fields(component.openNull(rst.Tables(0).Rows(0)("EmailBody"), False), component.Session_User_ID(), "", False)
                component.Send_Email(doEmail, component.Setup(991, "AdminEmailAddress"), component.Setup(991, "AdminEmailAddress"), doSub, doBody, "")

            End If
            rst.Dispose()
        End If

        'Email Cust
        If component.Setup(GetModuleID, "EmailTempCust") <> "" Then
            rst = control.ExecuteSQL(1, "SELECT EmailSubject,EmailBody FROM EmailTemplates WHERE TemplateID='" & component.FixWord(component.Setup(GetModuleID, "EmailTempCust")) & "'")
            If rst.Tables(0).Rows.Count > 0 Then

                doSub = component.openNull(rst.Tables(0).Rows(0)("EmailSubject"), False)
                doBody = clsReplace.Replace_Fields(component.openNull(rst.Tables(0).Rows(0)("EmailBody"), False), component.Session_User_ID(), "", False)
                component.Send_Email(component.GetUserInformation("EmailAddress", ""), doEmail, doEmail, doSub, doBody, "")

            End If
            rst.Dispose()
        End If

        ' Line breaks in the stored address become <br/>. The order number shown is the
        ' HTML-encoded InvoiceID request value that PayByCheck sends, not GetInvoiceID.
        sTemp.Send(doInstr & "<p><b>" & component.LangText("Please Send a Check To:", True) & "</b><br/>" & Replace(doAddress, vbCrLf, "<br/>") & "</p>")
        sTemp.Send("<p>" & component.LangText("You MUST include the order number ~~" & clsEncoding.HTMLEncode(component.Request("InvoiceID", True)) & "~~ on your check / money order.", True) & "</p>")

        Return sTemp.HTMLsource()

    End Function


    ''' <summary>
    ''' Applies the quantities posted from frmUpdate, where each input is named by its line's
    ''' InvoiceProductID. A value of 0 or less removes the line with its custom field answers and
    ''' associated items; any other value is stored as posted, except on voucher lines, which are
    ''' capped. When the invoice carries a discount code the discount line is rebuilt afterwards so
    ''' it matches the new quantities.
    ''' </summary>
    Public Sub USR_Cart_Update()

        Dim rst As New System.Data.DataSet
        Dim rsProds As New System.Data.DataSet
        Dim totSold As Long
        Dim Quantity As Long
        Dim AvailQty As Long = 0
        Dim newQty As String = ""

        newQty = ""
        totSold = 0
        Quantity = 0

        ' The invoice's DiscountCode is read with every line; the first row's value is used after
        ' the loop.
        rst = control.ExecuteSQL(1, "SELECT IP.ProductID,IP.InvoiceProductID,IP.LinkID,IP.ModuleID,INV.DiscountCode FROM Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND INV.inCart='1' AND INV.InvoiceID='" & component.FixWord(GetInvoiceID) & "' AND INV.OrderStatus='0'")
        If rst.Tables(0).Rows.Count > 0 Then

            For Each DataRow As System.Data.DataRow In rst.Tables(0).Rows()

                ' The posted value is looked up by the line's InvoiceProductID, and Format_Double
                ' decides whether it is at most 0; "0" removes the line.
                If component.Format_Double(HttpContext.Current.Request(component.openNull(DataRow("InvoiceProductID"), False))) <= 0 Then

                    If component.openNull(DataRow("ProductID"), False) <> "" Then
                        control.ExecuteSQL(0, "DELETE FROM CustomFieldUsers WHERE UniqueID='" & component.openNull(DataRow("ProductID"), True) & "' AND UserID='" & component.openNull(DataRow("InvoiceProductID"), True) & "'")
                    End If
                    PUB_Delete_Assciated_Items(component.Format_Double(component.openNull(DataRow("ModuleID"), False)), component.openNull(DataRow("LinkID"), False))
                    control.ExecuteSQL(0, "DELETE FROM Invoices_Products WHERE InvoiceProductID='" & component.openNull(DataRow("InvoiceProductID"), True) & "'")

                Else

                    ' newQty starts as the posted text and is written back unchanged for every
                    ' ModuleID except 65.
                    newQty = HttpContext.Current.Request(component.openNull(DataRow("InvoiceProductID"), False))
                    Select Case Val(component.openNull(DataRow("ModuleID"), False))
                        ' Voucher lines (ModuleID 65) are capped twice: first to MaxNumPerUser
                        ' when that is above 0 and below the request, then to the stock left.
                        ' Example: Quantity 10, 7 already in VouchersPurchased and 5 requested
                        ' give AvailQty 10 - 5 - 7 = -2, so newQty becomes 10 - 7 = 3.
                        Case Is = 65
                            'Vouchers
                            rsProds = control.ExecuteSQL(1, "SELECT MaxNumPerUser,Quantity FROM Vouchers WHERE VoucherID='" & component.FixWord(component.openNull(DataRow("LinkID"), False)) & "'")
                            If rsProds.Tables(0).Rows.Count > 0 Then
                                Quantity = component.openNull(rsProds.Tables(0).Rows(0)("Quantity"), False)
                                If Val(component.openNull(rsProds.Tables(0).Rows(0)("MaxNumPerUser"), False)) > 0 Then
                                    If Val(component.openNull(rsProds.Tables(0).Rows(0)("MaxNumPerUser"), False)) < Val(HttpContext.Current.Request(component.openNull(DataRow("InvoiceProductID"), False))) Then
                                        newQty = component.openNull(rsProds.Tables(0).Rows(0)("MaxNumPerUser"), False)
                                    End If
                                End If
                            End If
                            rsProds.Dispose()
                            rsProds = control.ExecuteSQL(1, "SELECT Count(PurchaseID) AS Counter FROM VouchersPurchased WHERE VoucherID='" & component.FixWord(component.openNull(DataRow("LinkID"), False)) & "'")
                            ' Purchases are counted for the voucher across all users, since the
                            ' count has no user filter.
                            totSold = Val(component.openNull(rsProds.Tables(0).Rows(0)("Counter"), False))
                            rsProds.Dispose()
                            ' AvailQty is figured from the posted request, not from newQty after
                            ' the MaxNumPerUser cap.
                            AvailQty = Val(Quantity) - Val(HttpContext.Current.Request(component.openNull(DataRow("InvoiceProductID"), False))) - totSold
                            If AvailQty <= 0 Then
                                newQty = Val(Quantity) - totSold
                            End If
                    End Select

                    control.ExecuteSQL(0, "UPDATE Invoices_Products SET Quantity='" & component.FixWord(newQty) & "' WHERE InvoiceProductID='" & component.openNull(DataRow("InvoiceProductID"), True) & "'")

                End If

            Next

            'If a Discount is Present, Update TotalDue
            If component.openNull(rst.Tables(0).Rows(0)("DiscountCode"), False) <> "" Then
                ' The old discount line is deleted before USR_Discount_Update recomputes, so a
                ' percentage discount is taken from the new quantities without counting itself.
                ' The match relies on the ProductName starting with "Discount Code" and ModuleID
                ' 5, as written by USR_Discount_Update. With doRedirect False the code is
                ' reapplied without the remaining-quantity filter, without using one up and
                ' without redirecting.
                control.ExecuteSQL(0, "DELETE FROM Invoices_Products WHERE ProductName LIKE 'Discount Code%' AND ModuleID='5' AND InvoiceID='" & component.FixWord(GetInvoiceID) & "'")
                USR_Discount_Update(component.openNull(rst.Tables(0).Rows(0)("DiscountCode"), False), False)
            End If

        End If

        rst.Dispose()

    End Sub

    ''' <summary>
    ''' Adds a discount line for sDiscountCode to the open invoice. doRedirect True is a customer
    ''' entering a code: it rejects an invoice that already has one, requires a remaining Quantity
    ''' above 0, uses one up and redirects with the outcome. doRedirect False is USR_Cart_Update
    ''' reapplying the code already stored on the invoice, with none of those checks or redirects.
    ''' </summary>
    Public Sub USR_Discount_Update(ByVal sDiscountCode As String, ByVal doRedirect As Boolean)

        Dim rst As New System.Data.DataSet
        Dim rsProds As New System.Data.DataSet
        Dim rsCheck As New System.Data.DataSet
        Dim NewPrice As Double = 0

        If doRedirect Then

            'Check Discount
            rsCheck = control.ExecuteSQL(1, "SELECT InvoiceID FROM Invoices WHERE (DiscountCode IS NOT NULL AND DiscountCode <> '') AND inCart='1' AND OrderStatus='0' AND InvoiceID='" & component.FixWord(GetInvoiceID) & "'")
            If rsCheck.Tables(0).Rows.Count > 0 Then
                ' An invoice with a non-empty DiscountCode is sent back with Discount=Entered,
                ' which USR_View_Cart turns into its message.
                component.Redirect("viewcart.aspx?Discount=Entered&ContinueURL=" & clsEncoding.UrlEncode(component.Request("ContinueURL", True)))
            End If
            rsCheck.Dispose()

        End If

        ' The code is bound as a parameter; the Quantity > 0 filter is appended only when a new
        ' code is entered.
        rst = control.ExecuteSQL(1, "SELECT PriceType,PriceOff FROM DiscountSystem WHERE DiscountCode=@p0" & IIf(doRedirect, " AND Quantity > 0", ""), sDiscountCode)
        If rst.Tables(0).Rows.Count = 0 Then

            ' An unknown or used-up code redirects with Discount=Error when entered; when
            ' reapplied nothing is added, so the line deleted by USR_Cart_Update stays gone.
            If doRedirect Then component.Redirect("viewcart.aspx?Discount=Error&ContinueURL=" & clsEncoding.UrlEncode(component.Request("ContinueURL", True)))

        Else

            ' PriceType 0 or 2 takes PriceOff as a flat amount. Any other type treats it as a
            ' percentage of the invoice lines, each counting (UnitPrice + RecurringPrice +
            ' Handling) × Quantity. Example: lines of 50 × 2 and 20 × 1 without handling give 120,
            ' and PriceOff 10 gives 12.
            If component.Format_Double(component.openNull(rst.Tables(0).Rows(0)("PriceType"), False)) = 0 Or component.Format_Double(component.openNull(rst.Tables(0).Rows(0)("PriceType"), False)) = 2 Then

                NewPrice = component.Format_Double(component.openNull(rst.Tables(0).Rows(0)("PriceOff"), False))

            Else

                rsProds = control.ExecuteSQL(1, "SELECT IP.UnitPrice,IP.RecurringPrice,IP.Quantity,IP.Handling FROM Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND INV.inCart='1' AND INV.InvoiceID='" & component.FixWord(GetInvoiceID) & "' AND INV.OrderStatus='0'")
                For Each DataRow As System.Data.DataRow In rsProds.Tables(0).Rows()
                    NewPrice = NewPrice + ((component.Format_Double(component.openNull(DataRow("UnitPrice"), False)) + component.Format_Double(component.openNull(DataRow("RecurringPrice"), False)) + component.Format_Double(component.openNull(DataRow("Handling"), False))) * CDbl(component.openNull(DataRow("Quantity"), False)))
                Next
                rsProds.Dispose()
                NewPrice = (NewPrice / 100) * component.Format_Double(component.openNull(rst.Tables(0).Rows(0)("PriceOff"), False))

            End If

            ' Each accepted entry uses up one of the code's remaining Quantity.
            If doRedirect Then control.ExecuteSQL(0, "UPDATE DiscountSystem SET Quantity=Quantity-1 WHERE DiscountCode='" & component.FixWord(sDiscountCode) & "'")
            ' The discount is stored as a line with ModuleID 5, quantity 1, no ProductID and a
            ' negative UnitPrice, so the cart total, the taxable base and OneTime all subtract it;
            ' the positive amount goes to AffiliateUnitPrice.
            control.ExecuteSQL(0, "INSERT INTO Invoices_Products (InvoiceProductID,InvoiceID,ProductID,ModuleID,ProductName,UnitPrice,RecurringPrice,RecurringCycle,isRecurring,Quantity,AffiliateUnitPrice,AffiliateRecurringPrice,ExcludeAffiliate,PortalID,Handling) VALUES ('" & GetIdentity() & "','" & component.FixWord(GetInvoiceID) & "','','5','" & component.FixWord(component.LangText("Discount Code (Code: ~~" & sDiscountCode & "~~)", True)) & "','-" & component.FixWord(NewPrice) & "','0','1m','0','1','" & component.FixWord(NewPrice) & "','0','0','" & component.FixWord(component.intPortalID) & "','0')")
            ' Storing the code on the invoice is what later blocks a second code and makes
            ' USR_Cart_Update rebuild this line.
            control.ExecuteSQL(0, "UPDATE Invoices SET DiscountCode='" & component.FixWord(sDiscountCode) & "' WHERE InvoiceID='" & component.FixWord(GetInvoiceID) & "' AND OrderStatus='0' AND inCart='1'")
            If doRedirect Then component.Redirect("viewcart.aspx?ContinueURL=" & clsEncoding.UrlEncode(component.Request("ContinueURL", True)))

        End If

        rst.Dispose()

    End Sub

    ''' <summary>
    ''' Decides whether ContinueURL may be used as a button target. Control characters and a leading
    ''' "//" are rejected. A string with no ":" or "&amp;", or with a "/", "?" or "#" before the
    ''' first of them, counts as relative: "/shop" and "shop.aspx?x=a:b" pass. Anything else must
    ''' parse as an absolute http or https URI on the request's own host; "javascript:x" fails on
    ''' its scheme and "page&amp;x" fails to parse.
    ''' </summary>
    Private Function IsLocalURL(ByVal sURL As String) As Boolean

        ' Backslashes become slashes first, so a string starting with two backslashes is caught by
        ' the "//" test.
        Dim sCheck As String = Trim(sURL).Replace("\", "/")
        For Each c As Char In sCheck
            If Char.IsControl(c) Then Return False
        Next
        If sCheck.StartsWith("//") Then Return False
        Dim iColon As Integer = sCheck.IndexOfAny(New Char() {":"c, "&"c})
        Dim iEnd As Integer = sCheck.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        If iColon < 0 Or (iEnd >= 0 And iEnd < iColon) Then Return True
        Dim oURL As Uri = Nothing
        If Not Uri.TryCreate(sCheck, UriKind.Absolute, oURL) Then Return False
        ' Hosts are compared without regard to case, and ports are not compared.
        Return (oURL.Scheme = Uri.UriSchemeHttp Or oURL.Scheme = Uri.UriSchemeHttps) And String.Compare(oURL.Host, HttpContext.Current.Request.Url.Host, True) = 0

    End Function

End Class
