''' <summary>
''' Builds and handles a credit-card payment page for one invoice through the Authorize.Net gateway.
''' USR_AuthorizeNet_Main is the entry point: it needs InvoiceID and CustomerID in the request, and
''' on a DoAction of "Process" it runs USR_Process_Order; otherwise it shows USR_Payment_Form.
''' USR_Process_Order gets a pipe-delimited reply from PUB_AuthorizeNet_Process, which posts a
''' one-off charge of SetupPrice. A declined or failed charge re-shows the form with a message. An
''' approved one records the payment through clsPayments and, when RecurringPrice is above zero,
''' posts the subscription XML built by USR_AuthorizeNet_ARB. Every method reads request values,
''' gateway settings from the "GATEWAYS" script and HTML helpers through the shared component field.
''' </summary>
Public Class clsAuthorizeNet
    ''' <summary>
    ''' Shared helper used by every method for request values, script XML parsing, form and HTML
    ''' builders and language text, so all methods see the same request.
    ''' </summary>
    Private component As New clsFunctions
    '********************************************************
    '*Name: Usr_AuthorizeNet_Main
    '*Purpose: Starting point of the Authorize.Net classes
    '********************************************************
    Public Function USR_AuthorizeNet_Main() As String
        ' Output is collected in this StringBlock and returned through HTMLsource at the end.
        Dim sbPageSource As New StringBlock
        Dim strScriptData, strSSL, strSSLServer, strHeader, strFooter As String

        ' Load The Script XML Data
        strScriptData = component.Load_Script("GATEWAYS")

        strSSL = component.ParseXML("SSL", strScriptData)
        ' SSLServer, Header and Footer are read from inside the SSL element, not from the top
        ' level of the script data.
        strSSLServer = component.ParseXML("SSLServer", strSSL)
        strHeader = component.ParseXML("Header", strSSL)
        strFooter = component.ParseXML("Footer", strSSL)

        '- Start SSL
        If strSSLServer <> "" Then
            ' Header and footer share the same SSLServer test, so they are always emitted as a
            ' pair or not at all.
            sbPageSource.Send(strHeader)
        End If

        ' Both IDs must be present; if either is empty only an error message is shown and neither
        ' the form nor processing runs.
        If component.Request("InvoiceID") <> "" And _
            component.Request("CustomerID") <> "" Then

            ' DoAction comes from the hidden field the form itself posts, so a first visit shows
            ' the form and its submit comes back here as "Process"; any other value, including
            ' empty, shows the form.
            Select Case component.Request("DoAction")
                Case "Process"
                    sbPageSource.Send(USR_Process_Order())
                Case Else
                    sbPageSource.Send(USR_Payment_Form())
            End Select

        Else
            sbPageSource.Send("<p class=""errorMsg"">" & component.LangText("There has been an error loading the payment form.", True) & "</p>")
        End If

        '- End SSL
        If strSSLServer <> "" Then
            sbPageSource.Send(strFooter)
        End If

        USR_AuthorizeNet_Main = sbPageSource.HTMLsource
        ' The builder is released after its text has been copied into the return value.
        sbPageSource = Nothing
    End Function

    '****************************************************************
    '* Name: Usr_Payment_Form
    '* Purpose: Shows the user the payment form
    '****************************************************************
    Public Function USR_Payment_Form() As String
        ' Renders the form; it is also called by USR_Process_Order after a failed charge, so it
        ' must work with a request that already holds posted values.
        Dim sbPageSource As New StringBlock
        Dim strFirstName As String = ""
        Dim strLastName As String = ""
        Dim strAddress As String = ""
        Dim strCity As String = ""
        Dim strState As String = ""
        Dim strZip As String = ""
        Dim strCountry As String = ""

        '- Load script
        sbPageSource.Send(component.CountryJavaScript())

        '- Verify functions
        sbPageSource.Send(component.Verify_Form("frmPayment", "x_first_name", "First Name", "String", "START", , , "Verify", False, "1", False))
        ' The calls from the START call above to the END call below are joined into one
        ' client-side validation function named Verify for frmPayment; a new required field must
        ' be added between them.
        sbPageSource.Send(component.Verify_Form("frmPayment", "x_last_name", "Last Name", "String", , , , "Verify", False, "1", False))
        sbPageSource.Send(component.Verify_Form("frmPayment", "x_address", "Street Address", "String", , , , "Verify", False, "1", False))
        sbPageSource.Send(component.Verify_Form("frmPayment", "x_city", "City", "String", , , , "Verify", False, "1", False))
        sbPageSource.Send(component.Verify_Form("frmPayment", "State", "State/Province", "String", , , , "Verify", False, "1", False))
        sbPageSource.Send(component.Verify_Form("frmPayment", "x_zip", "Postal Code", "String", , , , "Verify", False, "1", False))
        sbPageSource.Send(component.Verify_Form("frmPayment", "Country", "Country", "String", , , , "Verify", False, "1", False))
        sbPageSource.Send(component.Verify_Form("frmPayment", "x_card_num", "Card Number", "String", , , , "Verify", False, "1", False))
        sbPageSource.Send(component.Verify_Form("frmPayment", "x_exp_date", "Card Expiration", "String", , , , "Verify", False, "1", False))
        ' The END marker closes the Verify function that the Process Order button calls through
        ' javascript:Verify().
        sbPageSource.Send(component.Verify_Form("frmPayment", "x_card_code", "CVV2", "String", "END", , , "Verify", False, "1", False))

        '- Page header
        sbPageSource.Send(component.startFieldset("authorizenet.aspx", "Payment Information", "Payment", True, False, "", False))
        ' These hidden fields carry the order context into the submitted post; DoAction=Process is
        ' what makes USR_AuthorizeNet_Main route the submit to USR_Process_Order.
        sbPageSource.Send(component.insHidden("DoAction", "Process"))
        sbPageSource.Send(component.insHidden("CustomerID", component.Request("CustomerID")))
        sbPageSource.Send(component.insHidden("InvoiceID", component.Request("InvoiceID")))
        ' Val keeps only the leading number, so "12.50abc" becomes 12.5 and a missing or
        ' non-numeric price becomes 0.
        sbPageSource.Send(component.insHidden("SetupPrice", Val(component.Request("SetupPrice"))))
        sbPageSource.Send(component.insHidden("RecurringCycle", component.Request("RecurringCycle")))
        sbPageSource.Send(component.insHidden("RecurringPrice", Val(component.Request("RecurringPrice"))))
        sbPageSource.Send(component.insHidden("Months", Val(component.Request("Months"))))

        '- Get the User Infomation
        If component.Request("x_first_name") <> "" Then
            ' Each field takes a posted value first, so a redisplay after a decline keeps what the
            ' user typed, and otherwise falls back to the stored user information.
            strFirstName = component.Request("x_first_name")
        Else
            strFirstName = component.GetUserInformation("FirstName")
        End If

        If component.Request("x_last_name") <> "" Then
            strLastName = component.Request("x_last_name")
        Else
            strLastName = component.GetUserInformation("LastName")
        End If

        If component.Request("x_address") <> "" Then
            strAddress = component.Request("x_address")
        Else
            strAddress = component.GetUserInformation("StreetAddress")
        End If

        If component.Request("x_city") <> "" Then
            strCity = component.Request("x_city")
        Else
            strCity = component.GetUserInformation("City")
        End If

        ' State and Country use names without the x_ prefix; the validation calls, this lookup and
        ' USR_AuthorizeNet_ARB all read those same names.
        If component.Request("State") <> "" Then
            strState = component.Request("State")
        Else
            strState = component.GetUserInformation("State")
        End If

        If component.Request("x_zip") <> "" Then
            strZip = component.Request("x_zip")
        Else
            strZip = component.GetUserInformation("ZipCode")
        End If

        If component.Request("Country") <> "" Then
            strCountry = component.Request("Country")
        Else
            strCountry = component.GetUserInformation("Country")
        End If

        '- First Name
        sbPageSource.Send(component.makeLabel("First Name", False, True))
        sbPageSource.Send(component.insTextbox("x_first_name", 180, 100, strFirstName, , , , , , ) & "<br/>")

        '- Last Name
        sbPageSource.Send(component.makeLabel("Last Name", False, True))
        sbPageSource.Send(component.insTextbox("x_last_name", 180, 100, strLastName, , , , , , ) & "<br/>")

        '- Address
        sbPageSource.Send(component.makeLabel("Street Address", False, True))
        sbPageSource.Send(component.insTextbox("x_address", 180, 100, strAddress, , , , , , ) & "<br/>")

        '- City
        sbPageSource.Send(component.makeLabel("City", False, True))
        sbPageSource.Send(component.insTextbox("x_city", 180, 100, strCity, , , , , , ) & "<br/>")

        '- State
        sbPageSource.Send(component.makeLabel("State/Province", False, True))
        ' The state list receives both the chosen state and the chosen country.
        sbPageSource.Send(component.insStateList(strState, strCountry, "180") & "<br/>")

        '- Zip
        sbPageSource.Send(component.makeLabel("Postal Code", False, True))
        sbPageSource.Send(component.insTextbox("x_zip", 180, 100, strZip, , , , , , ) & "<br/>")

        '- Country
        sbPageSource.Send(component.makeLabel("Country", False, True))
        ' The form name given here matches the frmPayment name used by the validation calls.
        sbPageSource.Send(component.insCountryList(strCountry, "frmPayment", "180") & "<br/>")

        '- Credit Card Number
        sbPageSource.Send(component.makeLabel("Card Number", False, True))
        ' Card fields are refilled only from the request, never from stored user information; the
        ' card number box allows 16 characters.
        sbPageSource.Send(component.insTextbox("x_card_num", 180, 16, component.Request("x_card_num"), , , , , , ) & "<br/>")

        '- Credit Card Expiration Date
        sbPageSource.Send(component.makeLabel("Card Expiration", False, True))
        ' Seven characters fit the mm/yyyy hint; processing accepts the value with or without the
        ' slash.
        sbPageSource.Send(component.insTextbox("x_exp_date", 100, 7, component.Request("x_exp_date")) & " " & component.LangText("Ex. mm/yyyy", True) & "<br/>")

        '- CVV2
        sbPageSource.Send(component.makeLabel("Card CVV2", False, True))
        ' The link toggles the idCVV2 block between '' and 'none'; the block starts hidden.
        sbPageSource.Send(component.insTextbox("x_card_code", 100, 3, component.Request("x_card_code"), , , , , , ) & " <a href=""#"" onclick=""if(document.getElementById('idCVV2').style.display == ''){document.getElementById('idCVV2').style.display='none'}else{document.getElementById('idCVV2').style.display=''}"">" & component.LangText("What's This?", True) & "</a><br/>")
        sbPageSource.Send("<div id=""idCVV2"" style=""display:none"">")
        sbPageSource.Send(component.insImage("/images/admin/cvv2.png", "CVV2 Image", "left", , True))
        sbPageSource.Send(component.LangText("The Card Security Code is located on the back of MasterCard, Visa and Discover credit or debit cards and is typically a separate group of 3 digits to the right of the signature strip.", True) & "<br/><br/><br/>")
        sbPageSource.Send("</div>")

        '- Input Buttons
        sbPageSource.Send(component.FieldsetButtons("javascript:Verify()", , "Process Order"))

        '- Page footer
        sbPageSource.Send(component.endFieldset)
        ' The builder is released after its text has been copied into the return value.
        USR_Payment_Form = sbPageSource.HTMLsource
        sbPageSource = Nothing
    End Function

    '****************************************************************
    '* Name: Usr_Process_Order
    '* Purpose: Processes the payment and shows the result
    '****************************************************************
    Public Function USR_Process_Order() As String
        Dim sbPageSource As New StringBlock
        ' Used only to post the recurring subscription XML.
        Dim cAuth As New clsHTTPPost
        Dim cPayments As New clsPayments
        Dim arrResults() As String = Nothing
        Dim strResults As String
        Dim strAVSCustomerData As String = ""

        '- Get the request
        strResults = PUB_AuthorizeNet_Process()
        ' The gateway reply is split on "|", which matches the x_delim_char sent in the charge
        ' request.
        Dim arrResults2 As String() = Nothing

        '- Split results
        arrResults2 = Split(strResults, "|", , CompareMethod.Binary)
        ' Padding to indexes 0 to 66 lets fields 3, 6 and 9 be read even from a short reply. An
        ' exception message such as "Unable to connect" becomes a single element whose Val is 0,
        ' so the error branch runs, and its padded field 3 is Nothing, which compares equal to "",
        ' so the generic message is shown.
        ReDim Preserve arrResults2(66)
        arrResults = arrResults2

        '- If there is an error
        If Val(arrResults(0)) <> 1 Then
            ' Field 0 equal to 1 means approved; on any other value the gateway's reason text in
            ' field 3 is shown when present.
            If arrResults(3) <> "" Then
                sbPageSource.Send("<p>" & arrResults(3) & "</p>")
            Else
                sbPageSource.Send("<p>" & component.LangText("There has been an error processing your credit card.", True) & "</p>")
            End If

            '- Show the form again
            sbPageSource.Send(USR_Payment_Form())
        Else
            ' On approval these request values are wrapped as tagged XML and passed to
            ' clsPayments.USR_Payments_Main together with the customer and invoice IDs and reply
            ' fields 9 and 6.
            strAVSCustomerData = strAVSCustomerData & "<x_first_name>" & component.Request("x_first_name") & "</x_first_name>"
            strAVSCustomerData = strAVSCustomerData & "<x_last_name>" & component.Request("x_last_name") & "</x_last_name>"
            strAVSCustomerData = strAVSCustomerData & "<x_address>" & component.Request("x_address") & "</x_address>"
            strAVSCustomerData = strAVSCustomerData & "<x_city>" & component.Request("x_city") & "</x_city>"
            strAVSCustomerData = strAVSCustomerData & "<x_zip>" & component.Request("x_zip") & "</x_zip>"
            strAVSCustomerData = strAVSCustomerData & "<x_country>" & component.Request("x_country") & "</x_country>"
            strAVSCustomerData = strAVSCustomerData & "<x_phone>" & component.Request("x_phone") & "</x_phone>"
            strAVSCustomerData = strAVSCustomerData & "<x_email>" & component.Request("x_email") & "</x_email>"

            '- Process the customer payment
            sbPageSource.Send(cPayments.USR_Payments_Main(component.Request("CustomerID"), component.Request("InvoiceID"), arrResults(9), arrResults(6), strAVSCustomerData, True))

            '- If the Reccuring price declared, then run process.
            If Val(component.Request("RecurringPrice")) > 0 Then
                ' USR_AuthorizeNet_ARB is evaluated as the argument, building the subscription XML
                ' from the same request. The reply is assigned to strResults, and the success
                ' message below is sent whether or not this branch runs.
                strResults = cAuth.Send_XML("https://api.authorize.net/xml/v1/request.api", USR_AuthorizeNet_ARB)
            End If

            '- Send message
            sbPageSource.Send(component.LangText("Your credit card has been successfully processed", True))

        End If

        ' The builder is released after its text has been copied into the return value.
        USR_Process_Order = sbPageSource.HTMLsource
        sbPageSource = Nothing
    End Function

    '****************************************************************
    '* Name: Usr_AuthorizeNet_ARB
    '* Purpose: Used to process recurring transactions
    '****************************************************************
    Public Function USR_AuthorizeNet_ARB() As String
        ' Builds the subscription XML text; it only builds the request and does not send it.
        Dim sbPageSource As New StringBlock
        Dim arrResults() As String = Nothing
        Dim strFirstName, strLastName As String
        Dim strState, strAddress, strCity, strZip As String
        Dim strCountry, strAuthorizeNet, strScriptData As String
        Dim strCardExpirationYear, strCardExpirationMonth As String
        Dim strCardExpirationDay As String

        '- Get the data
        strFirstName = component.Request("x_first_name")
        strLastName = component.Request("x_last_name")
        strAddress = component.Request("x_address")
        strCity = component.Request("x_city")
        ' State and Country come from the non-prefixed field names the form posts.
        strState = component.Request("State")
        strZip = component.Request("x_zip")
        strCountry = component.Request("Country")

        '- Load the remaining data
        arrResults = Nothing

        '- Load Data 
        strScriptData = component.Load_Script("GATEWAYS")
        ' The login and transaction key come from the AuthorizeNet element of the GATEWAYS script.
        strAuthorizeNet = component.ParseXML("AuthorizeNet", strScriptData)

        ' Despite their names, these three variables hold the subscription start date, not the
        ' card expiry.
        strCardExpirationYear = ""
        strCardExpirationMonth = ""
        strCardExpirationDay = ""
        sbPageSource.Send("<?xml version=""1.0"" encoding=""utf-8""?>")
        sbPageSource.Send("<ARBCreateSubscriptionRequest xmlns=""AnetApi/xml/v1/schema/AnetApiSchema.xsd"">")

        '- Send data
        sbPageSource.Send("<merchantAuthentication>")
        sbPageSource.Send("<name>" & component.ParseXML("Login", strAuthorizeNet) & "</name>")
        sbPageSource.Send("<transactionKey>" & component.ParseXML("TransactionKey", strAuthorizeNet) & "</transactionKey>")
        sbPageSource.Send("</merchantAuthentication>")
        ' The customer ID is sent as the reference ID and again as the customer id below.
        sbPageSource.Send("<refId>" & component.Request("CustomerID") & "</refId>")
        sbPageSource.Send("<subscription>")
        sbPageSource.Send("<name>Order Number " & component.Request("InvoiceID") & "</name>")
        sbPageSource.Send("<paymentSchedule>")

        '- Interval length can be 7-365 if unit is days, and 1-12 if unit is months...
        sbPageSource.Send("<interval>")
        ' RecurringCycle is written as given as the interval length, and the unit is always
        ' months.
        sbPageSource.Send("<length>" & component.Request("RecurringCycle") & "</length>")
        sbPageSource.Send("<unit>months</unit>")
        sbPageSource.Send("</interval>")

        '- Start date cannot be earlier than today's date.  Also due to potential time zone and 
        '  and daylight savings time differences, it is advisable to set the start date to a 
        '  minimum of two days after the day the subscription is submitted to ARB if not using
        '  1-day billing cycles.
        '  Date format is YYYY-MM-DD
        strCardExpirationYear = Year(DateAdd(Microsoft.VisualBasic.DateInterval.Month, Val(component.Request("RecurringCycle")), Date.Now))
        ' The start date is now plus RecurringCycle months, so the first recurring charge falls
        ' one cycle after today's setup charge; DateAdd moves to the last valid day when the
        ' target month is shorter.
        strCardExpirationMonth = Month(DateAdd(Microsoft.VisualBasic.DateInterval.Month, Val(component.Request("RecurringCycle")), Date.Now))
        strCardExpirationDay = Microsoft.VisualBasic.DateAndTime.Day(DateAdd(Microsoft.VisualBasic.DateInterval.Month, Val(component.Request("RecurringCycle")), Date.Now))

        '- Make the month and day have an 0
        If Len(strCardExpirationMonth) = 1 Then strCardExpirationMonth = "0" & strCardExpirationMonth
        ' Single-digit parts are zero-padded, so month 3 becomes "03" and day 7 becomes "07",
        ' giving the YYYY-MM-DD form.
        If Len(strCardExpirationDay) = 1 Then strCardExpirationDay = "0" & strCardExpirationDay

        '- Send dates
        sbPageSource.Send("<startDate>" & strCardExpirationYear & "-" & strCardExpirationMonth & "-" & strCardExpirationDay & "</startDate>")

        '- The subscription will end once totalOccurrences is reached
        sbPageSource.Send("<totalOccurrences>9999</totalOccurrences>")
        sbPageSource.Send("</paymentSchedule>")
        ' Val turns the posted price into a number, for example "19.95" becomes 19.95 and a
        ' missing value becomes 0.
        sbPageSource.Send("<amount>" & Val(component.Request("RecurringPrice")) & "</amount>")
        sbPageSource.Send("<payment>")
        sbPageSource.Send("<creditCard>")
        sbPageSource.Send("<cardNumber>" & component.Request("x_card_num") & "</cardNumber>")

        '- Expiration date format is mm-yyyy
        If InStr(component.Request("x_exp_date"), "/", CompareMethod.Text) > 0 Then
            ' The InStr test guarantees a slash, so the split has at least two parts; the ReDim
            ' keeps only the first two, and "mm/yyyy" is written as "yyyy-mm".
            arrResults = Split(component.Request("x_exp_date"), "/", , CompareMethod.Binary)

            '- Dim the proper space
            ReDim Preserve arrResults(1)

            '- Write the expiration date
            sbPageSource.Send("<expirationDate>" & arrResults(1) & "-" & arrResults(0) & "</expirationDate>")
        Else
            ' Without a slash the expiry is written exactly as typed.
            sbPageSource.Send("<expirationDate>" & component.Request("x_exp_date") & "</expirationDate>")
        End If

        sbPageSource.Send("</creditCard>")
        sbPageSource.Send("</payment>")
        '- Customer information
        sbPageSource.Send("<order>")
        ' The invoice ID fills the invoice number and the description.
        sbPageSource.Send("<invoiceNumber>" & component.Request("InvoiceID") & "</invoiceNumber>")
        sbPageSource.Send("<description>Order Number " & component.Request("InvoiceID") & "</description>")
        sbPageSource.Send("</order>")
        sbPageSource.Send("<customer>")
        ' The customer ID is sent again as the customer id.
        sbPageSource.Send("<id>" & component.Request("CustomerID") & "</id>")
        sbPageSource.Send("</customer>")
        sbPageSource.Send("<billTo>")
        sbPageSource.Send("<firstName>" & strFirstName & "</firstName>")
        sbPageSource.Send("<lastName>" & strLastName & "</lastName>")
        sbPageSource.Send("<address>" & strAddress & "</address>")
        sbPageSource.Send("<city>" & strCity & "</city>")
        sbPageSource.Send("<state>" & strState & "</state>")
        sbPageSource.Send("<zip>" & strZip & "</zip>")
        sbPageSource.Send("<country>" & strCountry & "</country>")
        sbPageSource.Send("</billTo>")
        sbPageSource.Send("</subscription>")
        sbPageSource.Send("</ARBCreateSubscriptionRequest>")
        ' The builder is released after its text has been copied into the return value.
        USR_AuthorizeNet_ARB = sbPageSource.HTMLsource
        sbPageSource = Nothing
    End Function

    '****************************************************************
    '* Name: PUB_AuthorizeNet_Process
    '* Purpose: Processes the transation
    '****************************************************************
    Public Function PUB_AuthorizeNet_Process() As String
        Dim streamOut As System.IO.StreamWriter
        Dim cRequest As System.Net.HttpWebRequest
        Dim cResponse As System.Net.HttpWebResponse
        Dim strSource, strResults As String
        Dim readStream As System.IO.StreamReader
        Dim strScriptData As String
        Dim strAuthorizeNet, strSSL, strSSLServer, strPostData, strInvoice As String
        Dim arrExpDate() As String = Nothing
        Dim strExpDate As String = ""

        '- Load Script Data
        strScriptData = component.Load_Script("GATEWAYS")
        ' The gateway credentials come from the AuthorizeNet element of the GATEWAYS script.
        strAuthorizeNet = component.ParseXML("AuthorizeNet", strScriptData)
        strSSL = component.ParseXML("SSL", strScriptData)
        strSSLServer = component.ParseXML("SSLServer", strSSL)

        '- Process the card
        strSource = ""
        arrExpDate = Nothing
        strExpDate = ""
        ' The invoice and customer IDs are appended to the end of the post data.
        strInvoice = "&x_invoice_num=" & component.Request("InvoiceID") & _
            "&x_cust_id=" & component.Request("CustomerID")

        '- Get the card expiration date
        If InStr(component.Request("x_exp_date"), "/", CompareMethod.Text) > 0 Then
            ' An expiry of "mm/yyyy" is sent joined as "mmyyyy", unlike the "yyyy-mm" form used
            ' for the subscription.
            arrExpDate = Split(component.Request("x_exp_date"), "/", , CompareMethod.Binary)
            ReDim Preserve arrExpDate(1)
            strExpDate = arrExpDate(0) & arrExpDate(1)
        Else
            ' Without a slash the expiry is sent exactly as typed.
            strExpDate = component.Request("x_exp_date")
        End If

        '- Send the data
        strPostData = "x_login=" & component.ParseXML("Login", strAuthorizeNet) & _
            "&x_tran_key=" & component.ParseXML("TransactionKey", strAuthorizeNet) & _
            "&x_method=CC&x_type=AUTH_CAPTURE&x_amount=" & Val(component.Request("SetupPrice")) & _
            "&x_delim_data=TRUE&x_delim_char=|&x_relay_response=FALSE&x_card_num=" & component.Request("x_card_num") & _
            "&x_exp_date=" & strExpDate & "&x_test_request=FALSE" & _
            "&x_version=3.1" & strInvoice


        '- Post the data
        streamOut = Nothing
        ' The post data above sends an AUTH_CAPTURE charge of Val(SetupPrice). It asks for a
        ' delimited reply with "|" as the separator, which is the format USR_Process_Order splits.
        cRequest = System.Net.WebRequest.Create("https://secure.authorize.net/gateway/transact.dll")
        cRequest.Method = "POST"
        ' The length is counted in characters, so it matches the bytes written only while every
        ' character of the post data encodes to one byte.
        cRequest.ContentLength = strPostData.Length
        cRequest.ContentType = "application/x-www-form-urlencoded"
        Try
            ' A failure while writing returns the exception message in place of a gateway reply,
            ' and the caller treats it as a non-approved response. The Finally block closes the
            ' writer, which finishes the request body before the response is requested.
            streamOut = New System.IO.StreamWriter(cRequest.GetRequestStream())
            streamOut.Write(strPostData)
        Catch ex As Exception
            strResults = ex.Message
            Return strResults
        Finally
            If streamOut IsNot Nothing Then
                streamOut.Close()
            End If
        End Try

        '- Collect and store the results.
        cResponse = cRequest.GetResponse()
        ' GetResponse above is outside the Try, so errors there reach the caller as exceptions,
        ' not as returned text; the whole reply body is read as one string.
        readStream = New System.IO.StreamReader(cResponse.GetResponseStream)
        strSource = readStream.ReadToEnd
        readStream.Close()
        ' The raw reply is returned unparsed; splitting and interpretation happen in
        ' USR_Process_Order.
        strResults = strSource

        '- Return result
        PUB_AuthorizeNet_Process = strResults
    End Function

End Class
