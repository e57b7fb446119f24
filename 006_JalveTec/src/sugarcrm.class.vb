' Connects member records to a SugarCRM server through its SOAP endpoint, using an admin name,
' password and base URL read from the settings of module 59. The login method posts a
' create_session request and returns HTML that sends the browser to the CRM after three seconds;
' if any of the three settings is blank, it redirects to the settings page instead. Export asks
' the lookup method whether a contact already exists. If not, the add method builds a
' create_contact request from the member's profile and saves the returned id in Members.SugarID.
' Every request is a hand-built SOAP envelope, with values passed through XmlText, posted
' synchronously with Microsoft.XMLHTTP.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Text

Public Class clsSugarCRM
	'DECLARATIONS
	Private control As New clsDBOpen
	Private component As New clsFunctions
	''' <summary>
	''' Module number used both as the key for every component.Setup read and in the settings-page
	''' redirect, so changing it moves both together.
	''' </summary>
	Private Const GetModuleID As Long = 59
	
	Public Function ADM_CRM_Login() As String
		Dim output As StringBlock = New StringBlock
		Dim Message As String = ""
		Dim X As Object = Nothing
		' The base URL has "soap.php" appended directly, so it must end with a slash: a base of
		' "crm/" posts to "crm/soap.php" with the action "crm/soap.php/create_session".
		Dim SugarCRMAdmin As String = component.Setup(GetModuleID, "SugarCRMAdmin")
		Dim SugarCRMPass As String = component.Setup(GetModuleID, "SugarCRMPass")
		Dim SugarCRMURL As String = component.Setup(GetModuleID, "SugarCRMURL")
		
		X = CreateObject("Microsoft.XMLHTTP")
		
		'CONSTRUCT XML FOR LOGIN
		Message = Message & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbNewLine
		Message = Message & "<soap:Envelope xmlns:SOAP-ENC=""http://schemas.xmlsoap.org/soap/encoding/"" xmlns:mrns0=""http://www.sugarcrm.com/sugarcrm"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">" & vbNewLine
		Message = Message & "<soap:Body soap:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" & vbNewLine
		Message = Message & "<mrns0:create_session>" & vbNewLine
		Message = Message & "<user_name xsi:type=""xsd:string"">" & XmlText(SugarCRMAdmin) & "</user_name>" & vbNewLine
		Message = Message & "<password xsi:type=""xsd:string"">" & XmlText(SugarCRMPass) & "</password>" & vbNewLine
		Message = Message & "</mrns0:create_session>" & vbNewLine
		Message = Message & "</soap:Body>" & vbNewLine
		Message = Message & "</soap:Envelope>" & vbNewLine
		
		' VB's And evaluates all three comparisons, not stopping at the first false one; the
		' request goes out only when none of the settings is empty.
		If SugarCRMURL <> "" And SugarCRMAdmin <> "" And SugarCRMPass <> "" Then
			X.open("POST", SugarCRMURL & "soap.php", False)
			X.setRequestHeader("Content-Type", "text/xml; charset=utf-8")
			X.setRequestHeader("SOAPAction", SugarCRMURL & "soap.php/create_session")
			' Passing False to open makes send block until the server answers; the session
			' response is not read by this method.
			X.send(Message.ToString)
			output.Send("<p align=""center""><b>" & component.LangText("Loading SugarCRM, please wait...", True) & "</b></p>")
			' The base URL is written unescaped into the script, and the browser navigates there
			' after 3000 ms.
			output.Send("<script type=""text/javascript"" language=""JavaScript"">setTimeout('document.location.href=\'" & SugarCRMURL & "\'', 3000)</script>")
		Else
			' On the settings path nothing is written to output; the redirect carries the module
			' number and PortalID=0.
			Call component.Redirect("/cwadmin/admsugarcrm.aspx?DoAction=Settings&ModuleID=" & GetModuleID & "&PortalID=0")
		End If
		
		Return output.HTMLsource
	End Function
	
	Sub PUB_CRM_Export(ByVal sUserID As String)
		' The user ID is passed as the lookup's email argument; the add method then runs its own
		' lookup by the member's stored email address.
		If USR_CRM_Contact_Lookup(sUserID) = False Then
			PUB_CRM_Contact_Add(sUserID)
		End If
	End Sub
	
	Function USR_CRM_Contact_Lookup(ByVal sEmail As String) As Boolean
		' With On Error Resume Next, any statement that fails is skipped. A failed assignment
		' leaves strReturn empty, so the result falls through to False.
		On Error Resume Next
		
		Dim Message As String = ""
		Dim SugarCRMAdmin As String
		Dim SugarCRMURL As String
		Dim SugarCRMPass As String
		Dim X As Object = Nothing
		Dim strReturn As String = ""
		strReturn = ""
		
		SugarCRMAdmin = component.Setup(GetModuleID, "SugarCRMAdmin")
		SugarCRMPass = component.Setup(GetModuleID, "SugarCRMPass")
		SugarCRMURL = component.Setup(GetModuleID, "SugarCRMURL")
		
		X = CreateObject("Microsoft.XMLHTTP")
		
		' When sEmail is empty no request is sent, but the response is still read below.
		If sEmail <> "" Then
			'CONSTRUCT XML
			Message = Message & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbNewLine
			Message = Message & "<soap:Envelope xmlns:SOAP-ENC=""http://schemas.xmlsoap.org/soap/encoding/"" xmlns:mrns0=""http://www.sugarcrm.com/sugarcrm"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">" & vbNewLine
			Message = Message & "<soap:Body soap:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" & vbNewLine
			Message = Message & "<mrns0:contact_by_email>" & vbNewLine
			Message = Message & "<user_name xsi:type=""xsd:string"">" & XmlText(SugarCRMAdmin) & "</user_name>" & vbNewLine
			Message = Message & "<password xsi:type=""xsd:string"">" & XmlText(SugarCRMPass) & "</password>" & vbNewLine
			Message = Message & "<email_address xsi:type=""xsd:string"">" & XmlText(sEmail) & "</email_address>" & vbNewLine
			Message = Message & "</mrns0:contact_by_email>" & vbNewLine
			Message = Message & "</soap:Body>" & vbNewLine
			Message = Message & "</soap:Envelope>" & vbNewLine
			
			X.open("POST", SugarCRMURL & "soap.php", False)
			X.setRequestHeader("Content-Type", "text/xml; charset=utf-8")
			X.setRequestHeader("SOAPAction", SugarCRMURL & "soap.php/contact_by_email")
			X.send(Message.ToString)
		End If
		
		' Removing the xsi:type attribute lets ParseXML match a bare tag: an email_address element
		' carrying that attribute with the value "a@b" becomes <email_address>a@b</email_address>.
		' Any non-blank value counts as an existing contact.
		strReturn = component.ParseXML("email_address", Replace(X.responseText, " xsi:type=""xsd:string""", ""))
		
		If Trim(strReturn) <> "" Then
			Return True
		Else
			Return False
		End If
	End Function
	
	Sub PUB_CRM_Contact_Add(ByVal sUserID As String)
		' Errors are resumed here as well, so a failed request does not stop the method before the
		' UPDATE.
		On Error Resume Next
		
		Dim Message As String = ""
		Dim SugarCRMAdmin As String
		Dim xmlObj As Object = Nothing
		Dim strReturn As String = ""
		strReturn = ""
		
		SugarCRMAdmin = component.Setup(GetModuleID, "SugarCRMAdmin")
		Dim SugarCRMPass As String = component.Setup(GetModuleID, "SugarCRMPass")
		Dim SugarCRMURL As String = component.Setup(GetModuleID, "SugarCRMURL")
		
		xmlObj = CreateObject("Microsoft.XMLHTTP")
		
		' These exits run only after the settings are read and the HTTP object is created. They
		' stop on an empty user ID, or when a contact with the member's email is already in the
		' CRM.
		If sUserID = "" Then Exit Sub
		If USR_CRM_Contact_Lookup(component.GetUserInformation("EmailAddress", sUserID)) = True Then Exit Sub
		
		'CONSTRUCT XML
		Message = Message & "<?xml version=""1.0"" encoding=""utf-8""?>" & vbNewLine
		Message = Message & "<soap:Envelope xmlns:SOAP-ENC=""http://schemas.xmlsoap.org/soap/encoding/"" xmlns:mrns0=""http://www.sugarcrm.com/sugarcrm"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">" & vbNewLine
		Message = Message & "<soap:Body soap:encodingStyle=""http://schemas.xmlsoap.org/soap/encoding/"">" & vbNewLine
		Message = Message & "<mrns0:create_contact>" & vbNewLine
		Message = Message & "<user_name xsi:type=""xsd:string"">" & XmlText(SugarCRMAdmin) & "</user_name>" & vbNewLine
		Message = Message & "<password xsi:type=""xsd:string"">" & XmlText(SugarCRMPass) & "</password>" & vbNewLine
		' Each profile field is fetched with its own GetUserInformation call and escaped before
		' being placed in its element.
		Message = Message & "<first_name xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("FirstName", sUserID)) & "</first_name>" & vbNewLine
		Message = Message & "<last_name xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("LastName", sUserID)) & "</last_name>" & vbNewLine
		Message = Message & "<email_address xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("EmailAddress", sUserID)) & "</email_address>" & vbNewLine
		Message = Message & "<phone_home xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("PhoneNumber", sUserID)) & "</phone_home>" & vbNewLine
		Message = Message & "<primary_address_street xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("StreetAddress", sUserID)) & "</primary_address_street>" & vbNewLine
		Message = Message & "<primary_address_city xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("City", sUserID)) & "</primary_address_city>" & vbNewLine
		Message = Message & "<primary_address_state xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("State", sUserID)) & "</primary_address_state>" & vbNewLine
		Message = Message & "<primary_address_postalcode xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("ZipCode", sUserID)) & "</primary_address_postalcode>" & vbNewLine
		Message = Message & "<primary_address_country xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("Country", sUserID)) & "</primary_address_country>" & vbNewLine
		Message = Message & "<birthdate xsi:type=""xsd:string"">" & XmlText(component.GetUserInformation("BirthDate", sUserID)) & "</birthdate>" & vbNewLine
		Message = Message & "</mrns0:create_contact>" & vbNewLine
		Message = Message & "</soap:Body>" & vbNewLine
		Message = Message & "</soap:Envelope>" & vbNewLine
		
		xmlObj.open("POST", SugarCRMURL & "soap.php", False)
		xmlObj.setRequestHeader("Content-Type", "text/xml; charset=utf-8")
		xmlObj.setRequestHeader("SOAPAction", SugarCRMURL & "soap.php/create_contact")
		xmlObj.send(Message.ToString)
		
		' The create_contact reply carries the new contact id in its return element. If the call
		' failed, strReturn can be empty, and that empty value is written to SugarID.
		strReturn = component.ParseXML("return", Replace(xmlObj.responseText, " xsi:type=""xsd:string""", ""))
		
		' Both values spliced into the SQL go through component.FixWord first.
		Call control.ExecuteSQL(0, "UPDATE Members SET SugarID='" & component.FixWord(strReturn) & "' WHERE UserID='" & component.FixWord(sUserID) & "'")
	End Sub
	
	''' <summary>
	''' A Nothing value yields an empty element. Otherwise SecurityElement.Escape replaces &lt; &gt;
	''' &amp; " and ' with entities, so "A&amp;B" is sent as "A&amp;amp;B".
	''' </summary>
	Private Function XmlText(ByVal value As String) As String
		If value Is Nothing Then Return ""
		Return System.Security.SecurityElement.Escape(value)
	End Function
	
End Class
