Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Xml
Imports System.Net
Imports System.Collections.Specialized
Imports System.Text

''' <summary>
''' Posts form requests to a billing system's HTTP API, using the API account set in the constructor
''' and asking for XML responses.
''' </summary>
Public Class clsWHMCS

	Private component As New clsFunctions

	Private sWHMCSURL As String
	Private sWHMCSUser As String
	Private sWHMCSPass As String

	Public Sub New()
		sWHMCSURL = "http://www.billing.example/support/includes/api.php"
		sWHMCSUser = "YOUR_API_USER"
		sWHMCSPass = "YOUR_API_PASSWORD"
	End Sub

	''' <summary>
	''' Returns the billing user id when the API reports "success" for this email and password, and
	''' "" otherwise. With no declared type, the result is an Object.
	''' </summary>
	Public Function Validate_User(ByVal EmailAddress As String, ByVal Password As String)

		Dim wB As New WebClient
		Dim pvNV As New NameValueCollection
		pvNV.Add("username", sWHMCSUser)
		' The API password is sent as an MD5 hash produced by clsFunctions, not as the raw value.
		pvNV.Add("password", component.MD5Hash_Encrypt(sWHMCSPass))
		pvNV.Add("action", "validatelogin")
		pvNV.Add("email", EmailAddress)
		pvNV.Add("password2", Password)
		pvNV.Add("responsetype", "xml")
		Dim pby As Byte() = wB.UploadValues(sWHMCSURL, pvNV)
		' The reply is decoded as ASCII, so any non-ASCII bytes do not survive intact.
		Dim psResponse As String = Encoding.ASCII.GetString(pby)

		' response
		If component.ParseXML("result", psResponse) = "success" Then
			Validate_User = component.ParseXML("userid", psResponse)
		Else
			Validate_User = ""
		End If

	End Function

	''' <summary>
	''' Only non-empty arguments are sent, so passing "" leaves that field out of the update request
	''' entirely. The client id is always included.
	''' </summary>
	Public Sub Update_User(ByVal clientId As String, ByVal FirstName As String, ByVal LastName As String, ByVal EmailAddress As String, ByVal StreetAddress As String, ByVal City As String, ByVal State As String, ByVal PostalCode As String, ByVal Country As String, ByVal PhoneNumber As String, ByVal Password As String)

		Dim wB As New WebClient
		Dim pvNV As New NameValueCollection
		pvNV.Add("username", sWHMCSUser)
		pvNV.Add("password", component.MD5Hash_Encrypt(sWHMCSPass))
		pvNV.Add("action", "updateclient")
		pvNV.Add("clientid", clientId)
		If FirstName <> "" Then pvNV.Add("firstname", FirstName)
		If LastName <> "" Then pvNV.Add("lastname", LastName)
		If EmailAddress <> "" Then pvNV.Add("email", EmailAddress)
		If StreetAddress <> "" Then pvNV.Add("address1", StreetAddress)
		If City <> "" Then pvNV.Add("city", City)
		If State <> "" Then pvNV.Add("state", State)
		If PostalCode <> "" Then pvNV.Add("postcode", PostalCode)
		If Country <> "" Then pvNV.Add("country", Country)
		If PhoneNumber <> "" Then pvNV.Add("phonenumber", PhoneNumber)
		If Password <> "" Then pvNV.Add("password2", Password)
		pvNV.Add("responsetype", "xml")
		Dim pby As Byte() = wB.UploadValues(sWHMCSURL, pvNV)
		' The response is decoded but never examined, so the caller gets no indication of the
		' outcome.
		Dim psResponse As String = Encoding.ASCII.GetString(pby)

	End Sub

End Class
