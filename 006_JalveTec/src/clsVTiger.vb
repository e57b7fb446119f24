' Pushes website members, invoices and products into an external CRM over SOAP, and sends
' administrators on to the CRM's web interface. Each Add method reads the CRM URL and admin
' credentials from module setup, loads a row from the local database through control, builds a
' SOAP envelope by string concatenation, and posts it synchronously with a COM XMLHTTP object. The
' contact and lead methods send only when the member's stored vTigerID is blank, then write the id
' parsed from the reply back into Members, so once a non-empty id is stored later calls skip that
' member. The invoice and product methods send on every call and store nothing from the reply.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web

Public Class clsVTiger

    ''' <summary>
    ''' Database access: ExecuteSQL(1, ...) is used for SELECTs that are read as a DataSet, and
    ''' ExecuteSQL(0, ...) for UPDATEs whose return value is ignored.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Shared helper for setup values, member lookups, null handling, XML parsing and redirects;
    ''' every value placed inside SQL quotes in this class goes through its FixWord.
    ''' </summary>
    Private component As New clsFunctions
    ''' <summary>
    ''' Module id under which the vTigerURL, vTigerAdmin and vTigerPass setup keys are read; the
    ''' same number is put into the settings redirect.
    ''' </summary>
    Const GetModuleID As Long = 53

    ''' <summary>
    ''' Convert.ToString turns Nothing or DBNull into an empty string, then Escape replaces the XML
    ''' special characters so field text cannot break the envelope, e.g. "Smith &amp; Sons" is sent
    ''' as "Smith &amp;amp; Sons".
    ''' </summary>
    Private Function XmlText(ByVal value As Object) As String
        Return System.Security.SecurityElement.Escape(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Returns a small HTML fragment that forwards the browser to the CRM; it uses the stored URL
    ''' as is, without the Get_URL step the Add methods apply.
    ''' </summary>
    Public Function ADM_CRM_Login() As String
        Dim s As New StringBlock
        Dim vTigerURL As String
        Dim vTigerAdmin As String = component.Setup(GetModuleID, "vTigerAdmin")
        Dim vTigerPass As String = component.Setup(GetModuleID, "vTigerPass")
        vTigerURL = component.Setup(GetModuleID, "vTigerURL")
        ' All three settings must be non-empty; a single blank value sends the administrator to
        ' the settings page instead, and no HTML is added to s on that branch.
        If Not vTigerURL = "" And Not vTigerAdmin = "" And Not vTigerPass = "" Then
            s.Send("<p align=""center""><b>" & component.LangText("Loading vTiger CRM, please wait...", True) & "</b></p>")
            ' The inner quotes are backslash-escaped because the navigation code is itself a
            ' single-quoted string handed to setTimeout; the browser shows the message and moves
            ' to the CRM URL after 3000 ms.
            s.Send("<script type=""text/javascript"" language=""JavaScript"">setTimeout('document.location.href=\'" & vTigerURL & "\'', 3000)</script>")
        Else
            ' Opens this module's settings screen so the missing values can be entered; PortalID
            ' is fixed at 0.
            component.Redirect("/cwadmin/admvtiger.aspx?DoAction=Settings&ModuleID=" & GetModuleID & "&PortalID=0")
        End If
        Return s.HTMLsource
    End Function

    ''' <summary>
    ''' On Error Resume Next makes every failing statement (COM creation, database access, network
    ''' send) continue with the next one, so this method does not raise errors to its caller and a
    ''' failure simply leaves the member without a CRM id.
    ''' </summary>
    Public Sub PUB_CRM_Contact_Add(ByVal sUserID As String)
        On Error Resume Next
        Dim sSQL, vTigerAdmin, vTigerPass, vTigerURL As String
        Dim Query As New DataSet
        Dim XmlString As String = ""
        Dim ParseString As String
        Dim xmlhttpPost As Object = Nothing
        ParseString = ""
        vTigerAdmin = component.Setup(GetModuleID, "vTigerAdmin")
        vTigerPass = component.Setup(GetModuleID, "vTigerPass")
        ' The service path is appended directly to Get_URL's result with no separator added in
        ' this class.
        vTigerURL = component.Get_URL(component.Setup(GetModuleID, "vTigerURL"))
        ' The COM request object is created before the empty-user check, so it exists even when
        ' nothing will be sent.
        xmlhttpPost = CreateObject("Microsoft.XMLHTTP")
        If Not sUserID = "" Then
            Query = New DataSet
            ' Only members flagged as contacts (vTigerLead='0') match; a member flagged as a lead
            ' returns no rows and nothing is sent.
            sSQL = "SELECT vTigerID FROM Members WHERE vTigerLead='0' AND UserID='" & component.FixWord(sUserID) & "'"
            Query = control.ExecuteSQL(1, sSQL)
            If Query.Tables(0).Rows.Count > 0 Then
                ' This check keeps one CRM record per member: the envelope is built only when the
                ' stored id, after openNull and Trim, is blank.
                If Trim(component.openNull(Query.Tables(0).Rows(0).Item("vTigerID"), False)) = "" Then
                    XmlString = XmlString & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf
                    ' The envelope declares the mrns0 prefix used for the operation element and
                    ' SOAP encoding on the body; every field element carries xsi:type xsd:string.
                    XmlString = XmlString & "<soap:Envelope xmlns:SOAP-ENC=""http://schemas.xmlsoap.org/soap/encoding/"" xmlns:mrns0=""http://www.sugarcrm.com/sugarcrm"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">" & vbCrLf
                    XmlString = XmlString & "<soap:Body soap:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" & vbCrLf
                    XmlString = XmlString & "<mrns0:AddContact>" & vbCrLf
                    XmlString = XmlString & "<user_name xsi:type=""xsd:string"">" & vTigerAdmin & "</user_name>" & vbCrLf
                    ' Each member field is fetched separately through GetUserInformation and
                    ' escaped with XmlText before it is placed in the element.
                    XmlString = XmlString & "<first_name xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("FirstName", sUserID)) & "</first_name>" & vbCrLf
                    XmlString = XmlString & "<last_name xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("LastName", sUserID)) & "</last_name>" & vbCrLf
                    XmlString = XmlString & "<email_address xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("EmailAddress", sUserID)) & "</email_address>" & vbCrLf
                    ' account_name joins first and last name with a single space, each escaped on
                    ' its own, e.g. "Ann" and "Lee" give "Ann Lee".
                    XmlString = XmlString & "<account_name xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("FirstName", sUserID)) & " " & XmlText(component.GetUserInformation("LastName", sUserID)) & "</account_name>" & vbCrLf
                    ' The same PhoneNumber value fills phone_mobile, office_phone and home_phone.
                    XmlString = XmlString & "<phone_mobile xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("PhoneNumber", sUserID)) & "</phone_mobile>" & vbCrLf
                    XmlString = XmlString & "<reports_to xsi:type=""xsd:string"">" & vTigerAdmin & "</reports_to>" & vbCrLf
                    XmlString = XmlString & "<primary_address_street xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("StreetAddress", sUserID)) & "</primary_address_street>" & vbCrLf
                    XmlString = XmlString & "<primary_address_city xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("City", sUserID)) & "</primary_address_city>" & vbCrLf
                    XmlString = XmlString & "<primary_address_state xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("State", sUserID)) & "</primary_address_state>" & vbCrLf
                    XmlString = XmlString & "<primary_address_postalcode xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("ZipCode", sUserID)) & "</primary_address_postalcode>" & vbCrLf
                    XmlString = XmlString & "<primary_address_country xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("Country", sUserID)) & "</primary_address_country>" & vbCrLf
                    XmlString = XmlString & "<office_phone xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("PhoneNumber", sUserID)) & "</office_phone>" & vbCrLf
                    XmlString = XmlString & "<home_phone xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("PhoneNumber", sUserID)) & "</home_phone>" & vbCrLf
                    XmlString = XmlString & "<password xsi:type=""xsd:string"">" & vTigerPass & "</password>" & vbCrLf
                    XmlString = XmlString & "<description xsi:type=""xsd:string"">" & component.LangText("Website Import", True) & "</description>" & vbCrLf
                    XmlString = XmlString & "</mrns0:AddContact>" & vbCrLf
                    XmlString = XmlString & "</soap:Body>" & vbCrLf
                    XmlString = XmlString & "</soap:Envelope>" & vbCrLf
                    ' The third argument False makes the request synchronous, so send blocks until
                    ' the reply arrives and responseText can be read on the very next line.
                    xmlhttpPost.open("POST", vTigerURL & "vtigerservice.php?service=commwiz", False)
                    xmlhttpPost.setRequestHeader("Content-Type", "text/xml; charset=utf-8")
                    ' The SOAPAction header names the operation (AddContact), while the POST
                    ' target stays the same service URL that every Add method uses.
                    xmlhttpPost.setRequestHeader("SOAPAction", vTigerURL & "vtigerservice.php/AddContact")
                    xmlhttpPost.send(XmlString.ToString)
                    ' The exact text ' xsi:type="xsd:string"' is stripped before ParseXML asks for
                    ' the "return" element, e.g. <return xsi:type="xsd:string">42</return> becomes
                    ' <return>42</return>.
                    ParseString = component.ParseXML("return", Replace(xmlhttpPost.responseText, " xsi:type=""xsd:string""", ""))
                    ' The returned id is stored and the contact flag rewritten; if the reply held
                    ' no id, vTigerID stays blank and the next call for this member sends the
                    ' contact again.
                    control.ExecuteSQL(0, "UPDATE Members SET vTigerID='" & component.FixWord(ParseString) & "',vTigerLead='0' WHERE UserID='" & component.FixWord(sUserID) & "'")
                End If
            End If
            ' Disposal sits inside the user check, so it runs only when a lookup was attempted.
            Query.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors PUB_CRM_Contact_Add but selects and stores vTigerLead='1' and calls AddLead, so each
    ''' method only ever handles members in its own state and a member is never sent by both.
    ''' </summary>
    Public Sub PUB_CRM_Lead_Add(ByVal sUserID As String)
        On Error Resume Next
        Dim sSQL, vTigerAdmin, vTigerPass, vTigerURL As String
        Dim Query As New DataSet
        Dim XmlString As String = ""
        Dim ParseString As String
        Dim xmlhttpPost As Object = Nothing
        ParseString = ""
        vTigerAdmin = component.Setup(GetModuleID, "vTigerAdmin")
        vTigerPass = component.Setup(GetModuleID, "vTigerPass")
        vTigerURL = component.Get_URL(component.Setup(GetModuleID, "vTigerURL"))
        xmlhttpPost = CreateObject("Microsoft.XMLHTTP")
        If Not sUserID = "" Then
            Query = New DataSet
            ' Only members flagged as leads (vTigerLead='1') match; contacts return no rows here.
            sSQL = "SELECT vTigerID FROM Members WHERE vTigerLead='1' AND UserID='" & component.FixWord(sUserID) & "'"
            Query = control.ExecuteSQL(1, sSQL)
            If Query.Tables(0).Rows.Count > 0 Then
                ' As in the contact method, the lead is sent only while its stored id is blank.
                If Trim(component.openNull(Query.Tables(0).Rows(0).Item("vTigerID"), False)) = "" Then
                    XmlString = XmlString & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf
                    XmlString = XmlString & "<soap:Envelope xmlns:SOAP-ENC=""http://schemas.xmlsoap.org/soap/encoding/"" xmlns:mrns0=""http://www.sugarcrm.com/sugarcrm"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">" & vbCrLf
                    XmlString = XmlString & "<soap:Body soap:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" & vbCrLf
                    XmlString = XmlString & "<mrns0:AddLead>" & vbCrLf
                    XmlString = XmlString & "<user_name xsi:type=""xsd:string"">" & vTigerAdmin & "</user_name>" & vbCrLf
                    XmlString = XmlString & "<first_name xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("FirstName", sUserID)) & "</first_name>" & vbCrLf
                    XmlString = XmlString & "<last_name xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("LastName", sUserID)) & "</last_name>" & vbCrLf
                    XmlString = XmlString & "<email_address xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("EmailAddress", sUserID)) & "</email_address>" & vbCrLf
                    XmlString = XmlString & "<account_name xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("FirstName", sUserID)) & " " & XmlText(component.GetUserInformation("LastName", sUserID)) & "</account_name>" & vbCrLf
                    XmlString = XmlString & "<phone_mobile xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("PhoneNumber", sUserID)) & "</phone_mobile>" & vbCrLf
                    XmlString = XmlString & "<reports_to xsi:type=""xsd:string"">" & vTigerAdmin & "</reports_to>" & vbCrLf
                    XmlString = XmlString & "<primary_address_street xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("StreetAddress", sUserID)) & "</primary_address_street>" & vbCrLf
                    XmlString = XmlString & "<primary_address_city xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("City", sUserID)) & "</primary_address_city>" & vbCrLf
                    XmlString = XmlString & "<primary_address_state xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("State", sUserID)) & "</primary_address_state>" & vbCrLf
                    XmlString = XmlString & "<primary_address_postalcode xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("ZipCode", sUserID)) & "</primary_address_postalcode>" & vbCrLf
                    XmlString = XmlString & "<primary_address_country xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("Country", sUserID)) & "</primary_address_country>" & vbCrLf
                    XmlString = XmlString & "<office_phone xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("PhoneNumber", sUserID)) & "</office_phone>" & vbCrLf
                    XmlString = XmlString & "<home_phone xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("PhoneNumber", sUserID)) & "</home_phone>" & vbCrLf
                    ' In this envelope the description element comes before password, the reverse
                    ' of the contact envelope.
                    XmlString = XmlString & "<description xsi:type=""xsd:string"">" & component.LangText("Website Import", True) & "</description>" & vbCrLf
                    XmlString = XmlString & "<password xsi:type=""xsd:string"">" & vTigerPass & "</password>" & vbCrLf
                    XmlString = XmlString & "</mrns0:AddLead>" & vbCrLf
                    XmlString = XmlString & "</soap:Body>" & vbCrLf
                    XmlString = XmlString & "</soap:Envelope>" & vbCrLf
                    xmlhttpPost.open("POST", vTigerURL & "vtigerservice.php?service=commwiz", False)
                    xmlhttpPost.setRequestHeader("Content-Type", "text/xml; charset=utf-8")
                    ' AddLead in the SOAPAction header selects the lead operation on the same
                    ' service URL.
                    xmlhttpPost.setRequestHeader("SOAPAction", vTigerURL & "vtigerservice.php/AddLead")
                    xmlhttpPost.send(XmlString.ToString)
                    ParseString = component.ParseXML("return", Replace(xmlhttpPost.responseText, " xsi:type=""xsd:string""", ""))
                    ' Stores the CRM id with the lead flag kept at '1'; a blank reply leaves the
                    ' id empty so a later call retries.
                    control.ExecuteSQL(0, "UPDATE Members SET vTigerID='" & component.FixWord(ParseString) & "',vTigerLead='1' WHERE UserID='" & component.FixWord(sUserID) & "'")
                End If
            End If
            Query.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Sends one invoice for the member who owns it; there is no On Error Resume Next here, so
    ''' database, COM and network errors reach the caller, and nothing records that the invoice was
    ''' sent, so each call posts it again.
    ''' </summary>
    Public Sub PUB_CRM_Invoice_Add(ByVal sInvoiceID As String)
        Dim vTigerAdmin, vTigerPass, vTigerURL As String
        Dim sContactID As String
        Dim Query As New DataSet
        Dim XmlString As String = ""
        Dim ParseString As String
        Dim xmlhttpPost As Object = Nothing
        ParseString = ""
        vTigerAdmin = component.Setup(GetModuleID, "vTigerAdmin")
        vTigerPass = component.Setup(GetModuleID, "vTigerPass")
        vTigerURL = component.Get_URL(component.Setup(GetModuleID, "vTigerURL"))
        sContactID = ""
        xmlhttpPost = CreateObject("Microsoft.XMLHTTP")
        Query = New DataSet
        ' Although every column is selected, only UserID is read from the invoice row.
        Query = control.ExecuteSQL(1, "SELECT * FROM Invoices WHERE InvoiceID='" & component.FixWord(sInvoiceID) & "'")
        If Query.Tables(0).Rows.Count > 0 Then
            ' The invoice's UserID becomes the local member key for all lookups below and is also
            ' sent as customerno.
            sContactID = component.openNull(Query.Tables(0).Rows(0).Item("UserID"), False)
            XmlString = XmlString & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf
            XmlString = XmlString & "<soap:Envelope xmlns:SOAP-ENC=""http://schemas.xmlsoap.org/soap/encoding/"" xmlns:mrns0=""http://www.sugarcrm.com/sugarcrm"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">" & vbCrLf
            XmlString = XmlString & "<soap:Body soap:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" & vbCrLf
            XmlString = XmlString & "<mrns0:AddInvoice>" & vbCrLf
            XmlString = XmlString & "<username xsi:type=""xsd:string"">" & vTigerAdmin & "</username>" & vbCrLf
            ' Subject and status are fixed text; nothing from the invoice row other than its owner
            ' reaches the envelope.
            XmlString = XmlString & "<subject xsi:type=""xsd:string"">Invoice Created from Website</subject>" & vbCrLf
            XmlString = XmlString & "<customerno xsi:type=""xsd:string"">" & XmlText(sContactID) & "</customerno>" & vbCrLf
            ' contactname and accountname both carry the member's stored vTigerID, so the member
            ' is expected to have been sent earlier by PUB_CRM_Contact_Add or PUB_CRM_Lead_Add.
            XmlString = XmlString & "<contactname xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("vTigerID", sContactID)) & "</contactname>" & vbCrLf
            XmlString = XmlString & "<accountname xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("vTigerID", sContactID)) & "</accountname>" & vbCrLf
            XmlString = XmlString & "<status xsi:type=""xsd:string"">Paid</status>" & vbCrLf
            ' The member's stored address fills the billing address fields.
            XmlString = XmlString & "<billing_address_street xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("StreetAddress", sContactID)) & "</billing_address_street>" & vbCrLf
            XmlString = XmlString & "<billing_address_city xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("City", sContactID)) & "</billing_address_city>" & vbCrLf
            XmlString = XmlString & "<billing_address_state xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("State", sContactID)) & "</billing_address_state>" & vbCrLf
            XmlString = XmlString & "<billing_address_postalcode xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("ZipCode", sContactID)) & "</billing_address_postalcode>" & vbCrLf
            XmlString = XmlString & "<billing_address_country xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("Country", sContactID)) & "</billing_address_country>" & vbCrLf
            XmlString = XmlString & "</mrns0:AddInvoice>" & vbCrLf
            XmlString = XmlString & "</soap:Body>" & vbCrLf
            XmlString = XmlString & "</soap:Envelope>" & vbCrLf
            ' Synchronous post to the shared service URL, with AddInvoice chosen by the SOAPAction
            ' header.
            xmlhttpPost.open("POST", vTigerURL & "vtigerservice.php?service=commwiz", False)
            xmlhttpPost.setRequestHeader("Content-Type", "text/xml; charset=utf-8")
            xmlhttpPost.setRequestHeader("SOAPAction", vTigerURL & "vtigerservice.php/AddInvoice")
            xmlhttpPost.send(XmlString.ToString)
            ParseString = component.ParseXML("return", Replace(xmlhttpPost.responseText, " xsi:type=""xsd:string""", ""))
        End If
        ' Runs whether or not the invoice was found.
        Query.Dispose()
    End Sub

    ''' <summary>
    ''' Sends one shop product with its category; like the invoice method it has no error trap and
    ''' sends on every call.
    ''' </summary>
    Public Sub PUB_CRM_Product_Add(ByVal sProductID As String)
        Dim vTigerAdmin, vTigerPass, vTigerURL As String
        Dim Query As New DataSet
        Dim XmlString As String = ""
        Dim ParseString As String
        Dim xmlhttpPost As Object = Nothing
        ParseString = ""
        vTigerAdmin = component.Setup(GetModuleID, "vTigerAdmin")
        vTigerPass = component.Setup(GetModuleID, "vTigerPass")
        vTigerURL = component.Get_URL(component.Setup(GetModuleID, "vTigerURL"))
        xmlhttpPost = CreateObject("Microsoft.XMLHTTP")
        Query = New DataSet
        ' The inner join on CatID means a product whose category row is missing returns no rows,
        ' so nothing is sent for it.
        Query = control.ExecuteSQL(1, "SELECT SP.*,CAT.ListUnder,CAT.CategoryName FROM ShopProducts AS SP,Categories AS CAT WHERE SP.CatID=CAT.CatID AND SP.ProductID='" & component.FixWord(sProductID) & "'")
        If Query.Tables(0).Rows.Count > 0 Then
            XmlString = XmlString & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf
            XmlString = XmlString & "<soap:Envelope xmlns:SOAP-ENC=""http://schemas.xmlsoap.org/soap/encoding/"" xmlns:mrns0=""http://www.sugarcrm.com/sugarcrm"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">" & vbCrLf
            XmlString = XmlString & "<soap:Body soap:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" & vbCrLf
            XmlString = XmlString & "<mrns0:AddProduct>" & vbCrLf
            XmlString = XmlString & "<username xsi:type=""xsd:string"">" & vTigerAdmin & "</username>" & vbCrLf
            ' Name, SKU and unit price are XML-escaped through XmlText and reach the CRM as plain
            ' text.
            XmlString = XmlString & "<productname xsi:type=""xsd:string"">" & XmlText(component.openNull(Query.Tables(0).Rows(0).Item("ProductName"), False)) & "</productname>" & vbCrLf
            XmlString = XmlString & "<productcode xsi:type=""xsd:string"">" & XmlText(component.openNull(Query.Tables(0).Rows(0).Item("SKU"), False)) & "</productcode>" & vbCrLf
            XmlString = XmlString & "<unitprice xsi:type=""xsd:string"">" & XmlText(component.openNull(Query.Tables(0).Rows(0).Item("UnitPrice"), False)) & "</unitprice>" & vbCrLf
            ' The whole link is HTML-encoded so its & separators become &amp; and the XML stays
            ' well-formed, e.g. "?a=1&b=2" is sent as "?a=1&amp;b=2". The host is taken from the
            ' current request.
            XmlString = XmlString & "<website xsi:type=""xsd:string"">" & clsEncoding.HTMLEncode("http://" & HttpContext.Current.Request.Url.Host & "/shopmall.aspx?DoAction=Display&ProductID=" & clsEncoding.UrlEncode(sProductID) & "&CatID=" & component.openNull(Query.Tables(0).Rows(0).Item("CatID"), False) & "&ListUnder=" & component.openNull(Query.Tables(0).Rows(0).Item("ListUnder"), False)) & "</website>" & vbCrLf
            ' Category, manufacturer, model number, description and weight go through
            ' clsEncoding.UrlEncode instead of XmlText, so the CRM receives them in that encoded
            ' form.
            XmlString = XmlString & "<category xsi:type=""xsd:string"">" & clsEncoding.UrlEncode(component.openNull(Query.Tables(0).Rows(0).Item("CategoryName"), False)) & "</category>" & vbCrLf
            XmlString = XmlString & "<manufacturer xsi:type=""xsd:string"">" & clsEncoding.UrlEncode(component.openNull(Query.Tables(0).Rows(0).Item("Manufacture"), False)) & "</manufacturer>" & vbCrLf
            XmlString = XmlString & "<mfrpartno xsi:type=""xsd:string"">" & clsEncoding.UrlEncode(component.openNull(Query.Tables(0).Rows(0).Item("ModelNumber"), False)) & "</mfrpartno>" & vbCrLf
            ' HTML markup is removed from the description before it is encoded.
            XmlString = XmlString & "<description xsi:type=""xsd:string"">" & clsEncoding.UrlEncode(component.RemoveHTML(component.openNull(Query.Tables(0).Rows(0).Item("Description"), False))) & "</description>" & vbCrLf
            XmlString = XmlString & "<weight xsi:type=""xsd:string"">" & clsEncoding.UrlEncode(component.openNull(Query.Tables(0).Rows(0).Item("ItemWeight"), False)) & "</weight>" & vbCrLf
            ' Val keeps the leading number of the inventory text, e.g. "12 units" gives 12, and
            ' blank or non-numeric text gives 0.
            XmlString = XmlString & "<qtyinstock xsi:type=""xsd:string"">" & Val(component.openNull(Query.Tables(0).Rows(0).Item("Inventory"), False)) & "</qtyinstock>" & vbCrLf
            ' discontinued is the inverse of Active: an active product sends 0 and an inactive one
            ' sends 1.
            XmlString = XmlString & "<discontinued xsi:type=""xsd:string"">" & Val(CStr(IIf(component.openBoolean(Query.Tables(0).Rows(0).Item("Active")), "0", "1"))) & "</discontinued>" & vbCrLf
            XmlString = XmlString & "</mrns0:AddProduct>" & vbCrLf
            XmlString = XmlString & "</soap:Body>" & vbCrLf
            XmlString = XmlString & "</soap:Envelope>" & vbCrLf
            ' Synchronous post to the shared service URL; AddProduct in the SOAPAction header
            ' picks the operation.
            xmlhttpPost.open("POST", vTigerURL & "vtigerservice.php?service=commwiz", False)
            xmlhttpPost.setRequestHeader("Content-Type", "text/xml; charset=utf-8")
            xmlhttpPost.setRequestHeader("SOAPAction", vTigerURL & "vtigerservice.php/AddProduct")
            xmlhttpPost.send(XmlString.ToString)
            ParseString = component.ParseXML("return", Replace(xmlhttpPost.responseText, " xsi:type=""xsd:string""", ""))
        End If
        ' Runs whether or not the product was found.
        Query.Dispose()
    End Sub

End Class
