''' <summary>
''' Renders a card payment page for an invoice and, on a second request, charges the card through
''' the Moneris eSelect library. USR_eSelect_Main is the entry point. When both InvoiceID and
''' CustomerID are in the request, it shows the form from USR_Payment_Form. Once that form posts
''' back with DoAction set to Process, it runs USR_Process_Order instead. The form carries the
''' customer, invoice and price values forward as hidden fields, so the second request has what the
''' charge needs. Every method returns HTML built in a StringBlock, and the shared component object
''' supplies request values, configuration scripts, translated text and markup helpers.
''' </summary>
Public Class clseSelectPlus
    Private component As New clsFunctions
    Private control As New clsDBOpen


    ''' <summary>
    ''' Returns the whole page body. The header and footer from the SSL section of the GATEWAYS
    ''' script wrap the content only when that section names a non-empty SSLServer.
    ''' </summary>
    Function USR_eSelect_Main() As String
        Dim strBuilder As New StringBlock()

        'read gateways configuration file
        Dim strGateways As String = component.Load_Script("GATEWAYS")
        Dim strSSL, strSSLServer As String
        strSSL = component.ParseXML("SSL", strGateways)
        ' SSLServer is read from inside the SSL section text rather than from the whole script, so
        ' in the configuration it must sit nested under SSL.
        strSSLServer = component.ParseXML("SSLServer", strSSL)

        'Get the Page Header
        Dim strHeader As String = component.ParseXML("Header", strSSL)
        Dim strFooter As String = component.ParseXML("Footer", strSSL)
        If strSSLServer <> "" Then strBuilder.Send(strHeader)

        ' Both identifiers must be present. If either is missing, the page shows only an error
        ' message, never the form and never a charge.
        If (component.Request("InvoiceID", True) <> "") And (component.Request("CustomerID", True) <> "") Then
            Dim strDoAction As String = component.Request("DoAction", True)
            ' Any DoAction value other than Process, including none on the first visit, shows the
            ' form again.
            If strDoAction = "Process" Then
                strBuilder.Send(USR_Process_Order())
            Else
                strBuilder.Send(USR_Payment_Form())
            End If
        Else
            strBuilder.Send("<p class=""errorMsg"">" + component.LangText("There has been an error loading the payment form.", True) + "</p>")
        End If

        If strSSLServer <> "" Then strBuilder.Send(strFooter)

        Return strBuilder.HTMLsource
    End Function


    ''' <summary>
    ''' Builds the payment form that posts back to eselectplus.aspx with DoAction=Process. It
    ''' pre-fills the address fields and checks every field in the browser before submitting.
    ''' </summary>
    Function USR_Payment_Form() As String
        Dim strBuilder As New StringBlock
        Dim intMonth, intYear As Integer
        Const cVerify As String = "Verify"
        Dim strFirstName As String = ""
        Dim strLastName As String = ""
        Dim strStreetAddress As String = ""
        Dim strZipCode As String = ""
        Dim strCountry As String = ""
        Dim strCity As String = ""
        Dim strState As String = ""


        strBuilder.Send(component.CountryJavaScript())
        ' Each Verify_Form call registers one field under the Verify script name that the Process
        ' Order button calls. The first call passes START and the last passes END, so any added
        ' field belongs between them.
        strBuilder.Send(component.Verify_Form("frmPayment", "x_first_name", "First Name", "String", "START", "", "", cVerify, False, "1"))
        strBuilder.Send(component.Verify_Form("frmPayment", "x_last_name", "Last Name", "String", "", "", "", cVerify, False, "1"))
        strBuilder.Send(component.Verify_Form("frmPayment", "x_address", "Street Address", "String", "", "", "", cVerify, False, "1"))
        strBuilder.Send(component.Verify_Form("frmPayment", "x_city", "City", "String", "", "", "", cVerify, False, "1"))
        strBuilder.Send(component.Verify_Form("frmPayment", "State", "State/Province", "String", "", "", "", cVerify, False, "1"))
        strBuilder.Send(component.Verify_Form("frmPayment", "x_zip", "Postal Code", "String", "", "", "", cVerify, False, "1"))
        strBuilder.Send(component.Verify_Form("frmPayment", "Country", "Country", "String", "", "", "", cVerify, False, "1"))
        strBuilder.Send(component.Verify_Form("frmPayment", "x_card_num", "Card Number", "String", "", "", "", cVerify, False, "1"))
        strBuilder.Send(component.Verify_Form("frmPayment", "exp_month", "Card Expiration Month", "String", "", "", "", cVerify, False, "1"))
        strBuilder.Send(component.Verify_Form("frmPayment", "exp_year", "Card Expiration Year", "String", "", "", "", cVerify, False, "1"))
        strBuilder.Send(component.Verify_Form("frmPayment", "x_card_code", "CVV2", "String", "END", "", "", cVerify, False, "1"))

        strBuilder.Send(component.startFieldset("eselectplus.aspx", "Payment Information", "Payment"))

        strBuilder.Send(component.insHidden("DoAction", "Process"))
        strBuilder.Send(component.insHidden("CustomerID", component.Request("CustomerID", True)))
        strBuilder.Send(component.insHidden("InvoiceID", component.Request("InvoiceID", True)))
        ' Prices and the month count pass through Val, so a non-numeric value is written as 0. For
        ' example, "abc" becomes 0 while "19.5" stays 19.5.
        strBuilder.Send(component.insHidden("SetupPrice", Val(component.Request("SetupPrice", True))))
        strBuilder.Send(component.insHidden("RecurringCycle", component.Request("RecurringCycle", True)))
        strBuilder.Send(component.insHidden("RecurringPrice", Val(component.Request("RecurringPrice", True))))
        strBuilder.Send(component.insHidden("Months", Val(component.Request("Months", True))))

        ' A value posted back with the form wins over the stored user profile, so a re-shown form
        ' keeps what was typed. The profile only fills fields left blank.
        If component.Request("x_first_name", True) <> "" Then strFirstName = component.Request("x_first_name", True) Else strFirstName = component.GetUserInformation("FirstName")
        If component.Request("x_last_name", True) <> "" Then strLastName = component.Request("x_last_name", True) Else strLastName = component.GetUserInformation("LastName")
        If component.Request("x_address", True) <> "" Then strStreetAddress = component.Request("x_address", True) Else strStreetAddress = component.GetUserInformation("StreetAddress")
        If component.Request("x_city", True) <> "" Then strCity = component.Request("x_city", True) Else strCity = component.GetUserInformation("City")
        If component.Request("State", True) <> "" Then strState = component.Request("State", True) Else strState = component.GetUserInformation("State")
        If component.Request("x_zip", True) <> "" Then strZipCode = component.Request("x_zip", True) Else strZipCode = component.GetUserInformation("ZipCode")
        If component.Request("Country", True) <> "" Then strCountry = component.Request("Country", True) Else strCountry = component.GetUserInformation("Country")

        strBuilder.Send(component.makeLabel("First Name"))
        strBuilder.Send(component.insTextbox("x_first_name", "180", "100", strFirstName) & "<br/>")
        strBuilder.Send(component.makeLabel("Last Name"))
        strBuilder.Send(component.insTextbox("x_last_name", "180", "100", strLastName) & "<br/>")
        strBuilder.Send(component.makeLabel("Street Address"))
        strBuilder.Send(component.insTextbox("x_address", "180", "100", strStreetAddress) & "<br/>")
        strBuilder.Send(component.makeLabel("City"))
        strBuilder.Send(component.insTextbox("x_city", "180", "100", strCity) & "<br/>")
        strBuilder.Send(component.makeLabel("State/Province"))
        ' The state list receives the chosen country so it can match the country list below. Both
        ' use the field names State and Country that the Verify_Form calls above check.
        strBuilder.Send(component.insStateList(strState, strCountry, "180") & "<br/>")
        strBuilder.Send(component.makeLabel("Postal Code"))
        strBuilder.Send(component.insTextbox("x_zip", "180", "100", strZipCode) & "<br/>")
        strBuilder.Send(component.makeLabel("Country"))
        strBuilder.Send(component.insCountryList(strCountry, "frmPayment", "180", "Country") & "<br/>")

        strBuilder.Send(component.makeLabel("Card Number"))
        ' Card number and CVV2 come only from the request and are never taken from the profile.
        strBuilder.Send(component.insTextbox("x_card_num", "180", "16", component.Request("x_card_num", True)) & "<br/>")

        strBuilder.Send(component.makeLabel("Card Expiration"))
        strBuilder.Send("<select name=""exp_month"">")
        strBuilder.Send("<option value="""">" & component.LangText("Month", True) & "</option>")
        For intMonth = 1 To 12
            ' Months below 10 get a leading zero, so 7 yields the value "07" and 11 yields "11".
            ' This gives the two-digit month that USR_Process_Order appends to the year.
            strBuilder.Send("<option value=""" & IIf((intMonth < 10), "0" & intMonth, intMonth) & """>" & IIf(intMonth < 10, "0" & intMonth, intMonth) & " - " & component.LangText(MonthName(intMonth), True) & "</option>")
        Next
        strBuilder.Send("</select> <select name=""exp_year"">")
        strBuilder.Send("<option value="""">" & component.LangText("Year", True) & "</option>")
        ' Offers the current year and the nine after it. The values are the last two digits, so
        ' starting from a year ending in 98 they run 98, 99, 00 and on to 07, while the labels
        ' show full years.
        For intYear = 0 To 9
            strBuilder.Send("<option value=""" & Right(Year(DateAdd(DateInterval.Year, intYear, DateTime.Now)), 2) & """>" & Year(DateAdd(DateInterval.Year, intYear, DateTime.Now)) & "</option>")
        Next
        strBuilder.Send("</select><br/>")

        strBuilder.Send(component.makeLabel("Card CVV2"))
        ' The link flips the hidden idCVV2 block between shown and hidden on each click.
        strBuilder.Send(component.insTextbox("x_card_code", "100", "3", component.Request("x_card_code", True)) & " <a href=""#"" onclick=""if(document.getElementById('idCVV2').style.display == ''){document.getElementById('idCVV2').style.display='none'}else{document.getElementById('idCVV2').style.display=''}"">" + component.LangText("What's This?", True) + "</a><br/>")
        strBuilder.Send("<div id=""idCVV2"" style=""display:none"">")
        strBuilder.Send(component.insImage("/images/admin/cvv2.png", "CVV2 Image", "left"))
        strBuilder.Send(component.LangText("The Card Security Code is located on the back of MasterCard, Visa and Discover credit or debit cards and is typically a separate group of 3 digits to the right of the signature strip.", True) & "<br/><br/><br/>")
        strBuilder.Send("</div>")

        strBuilder.Send(component.FieldsetButtons("javascript:Verify()", False, "Process Order"))

        strBuilder.Send(component.endFieldset())

        Return strBuilder.HTMLsource
    End Function


    ''' <summary>
    ''' Charges the posted card for the setup price and records the payment on success. It then
    ''' shows the outcome and logs the full receipt whatever the result.
    ''' </summary>
    Function USR_Process_Order() As String
        Dim strBuilder As New StringBlock
        Dim dtsGateways As New DataSet
        Dim arrGateways() As String = Nothing
        Dim strCardExpiration As String = ""
        Dim strGatewayScript As String = ""
        Dim strGateways As String = ""
        Dim strCardInformation As String = ""
        Dim ApiToken As String = ""
        Dim StoreID As String = ""

        'Set variables
        Dim transAmount As Double = Val(component.Request("SetupPrice", True))
        ' transAmount above charges only SetupPrice. Val turns "19.5" into 19.5, which is later
        ' sent as "19.50" through FormatNumber with two decimals.
        Dim cardNumber As String = component.Request("x_card_num", True)
        Dim host As String = "www3.moneris.com"
        Dim payment As New clsPayments
        Dim objDescription As String = ""


        ' Portal 0 reads its credentials from the eSelect section of the GATEWAYS script. Any
        ' other portal reads eSelectAPIToken and eSelectStoreID from its own PayGateways row.
        If component.intPortalID = 0 Then
            'parse xml for eselect credentials
            strGateways = component.Load_Script("GATEWAYS")
            strCardInformation = component.ParseXML("eSelect", strGateways)
            ApiToken = component.ParseXML("APIToken", strCardInformation)
            StoreID = component.ParseXML("StoreID", strCardInformation)
        Else
            'get the xml gateway configuration script for this specific portal
            dtsGateways = control.ExecuteSQL(1, "SELECT ScriptText FROM PortalScripts WHERE ScriptType='PayGateways' AND PortalID='" & component.intPortalID & "'")

            ' If the portal has no row, ApiToken and StoreID keep their initial values, and the
            ' request below still goes out with them.
            If dtsGateways.Tables(0).Rows.Count > 0 Then
                strGatewayScript = component.openNull(dtsGateways.Tables(0).Rows(0).Item("ScriptText"), False)
                'parse xml for eselect credentials
                ApiToken = component.ParseXML("eSelectAPIToken", strGatewayScript)
                StoreID = component.ParseXML("eSelectStoreID", strGatewayScript)
            End If
            dtsGateways.Dispose()
        End If

        'get card expiration
        strCardExpiration = component.Request("exp_year", True) & component.Request("exp_month", True)

        'build transaction request
        Dim mpgReq As New Moneris.HttpsPostRequest(host,
                                                   StoreID,
                                                   ApiToken,
                                                   New Moneris.Purchase(component.Request("InvoiceID", True),
                                                   FormatNumber(transAmount, 2),
                                                   cardNumber,
                                                   strCardExpiration,
                                                   "7"),
                                                   True)

        ' The expiration built above puts year before month, so exp_year "27" and exp_month "03"
        ' give "2703". The receipt is read straight after the request object is constructed, with
        ' no separate send call here. A response code of the literal text "null" goes to the last
        ' branch, which shows only the receipt message.
        If mpgReq.GetReceipt().GetResponseCode() <> "null" Then
            ' Codes below 50 count as success. Val turns "027" into 27, which passes, while "050"
            ' does not.
            If Val(mpgReq.GetReceipt().GetResponseCode()) < 50 Then
                ' The payment is recorded with the gateway transaction number before the success
                ' text is added, so its returned HTML appears first.
                strBuilder.Send(payment.USR_Payments_Main(component.Request("CustomerID", True), component.Request("InvoiceID", True), transAmount, mpgReq.GetReceipt().GetTxnNumber(), "", True))
                strBuilder.Send("<p>" + component.LangText("Your transaction has been successfully processsed.", True) + "</p>")
            Else
                strBuilder.Send("<p>" + component.LangText("There has been an error processing your credit card.", True) + "</p>")
                strBuilder.Send("Response Code: " & mpgReq.GetReceipt().GetResponseCode() & "<br/>")
                strBuilder.Send("Response Message: " & mpgReq.GetReceipt().GetMessage() & "<br/>")
                strBuilder.Send("<p><a href=""javascript:history.back(1)"">" + component.LangText("Go Back", True) + "</a></p>")
            End If
        Else
            strBuilder.Send("<p>" + component.LangText("There has been an error processing your credit card.", True) + "</p>")
            strBuilder.Send("<p>" + mpgReq.GetReceipt().GetMessage() + "</p>")
            strBuilder.Send("<p><a href=""javascript:history.back(1)"">" + component.LangText("Go Back", True) + "</a></p>")
        End If

        ' These lines run after every branch, so failed and missing responses are logged too,
        ' under the current session user.
        objDescription &= "CardType = " & mpgReq.GetReceipt().GetCardType() & vbCrLf
        objDescription &= "TransAmount = " & mpgReq.GetReceipt().GetTransAmount() & vbCrLf
        objDescription &= "TxnNumber = " & mpgReq.GetReceipt().GetTxnNumber() & vbCrLf
        objDescription &= "ReceiptId = " & mpgReq.GetReceipt().GetReceiptId() & vbCrLf
        objDescription &= "TransType = " & mpgReq.GetReceipt().GetTransType() & vbCrLf
        objDescription &= "ReferenceNum = " & mpgReq.GetReceipt().GetReferenceNum() & vbCrLf
        objDescription &= "ResponseCode = " & mpgReq.GetReceipt().GetResponseCode() & vbCrLf
        objDescription &= "ISO = " & mpgReq.GetReceipt().GetISO() & vbCrLf
        objDescription &= "BankTotals = " & mpgReq.GetReceipt().GetBankTotals() & vbCrLf
        objDescription &= "Message = " & mpgReq.GetReceipt().GetMessage() & vbCrLf
        objDescription &= "AuthCode = " & mpgReq.GetReceipt().GetAuthCode() & vbCrLf
        objDescription &= "Complete = " & mpgReq.GetReceipt().GetComplete() & vbCrLf
        objDescription &= "TransDate = " & mpgReq.GetReceipt().GetTransDate() & vbCrLf
        objDescription &= "TransTime = " & mpgReq.GetReceipt().GetTransTime() & vbCrLf
        objDescription &= "Ticket = " & mpgReq.GetReceipt().GetTicket() & vbCrLf
        objDescription &= "TimedOut = " & mpgReq.GetReceipt().GetTimedOut() & vbCrLf
        component.Activity_Write("PAYMENT", objDescription, 995, "", component.Session_User_ID(), "")
        Return strBuilder.HTMLsource

    End Function

End Class
