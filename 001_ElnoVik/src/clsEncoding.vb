' Gathers string helpers for a web application: Base64 through the system default code page, HTML
' and URL encoding through the current request's Server object, escaping for text placed in
' JavaScript strings or URLs, and MD5 hex hashing. The HTML and URL helpers need an active
' request, since context reads HttpContext.Current.
Imports System.Web
Imports System.Web.HttpServerUtility

Public Module clsEncoding
#Region " Base64 Encoding"

	''' <summary>
	''' Read on each use, so every Server call below goes through the current request's
	''' context.
	''' </summary>
	Private ReadOnly Property context As HttpContext
		Get
			Return System.Web.HttpContext.Current
		End Get
	End Property

	Function Base64Encode(ByVal str As String) As String
		Return Convert.ToBase64String(StringToBytes(str))

	End Function

	Function Base64Decode(ByVal str As String) As String
		Return BytesToString(Convert.FromBase64String(str))

	End Function

	Public Function BytesToString(ByVal ba() As Byte) As String       'between the two
		' Code page 0 is the system default ANSI encoding. Base64Encode and Base64Decode both pass
		' through it, so a round trip keeps only characters that code page can hold.
		Dim ae As System.Text.Encoding = System.Text.Encoding.GetEncoding(0)
		Return ae.GetString(ba)
	End Function
	Public Function StringToBytes(ByVal str As String) As Byte()

		Dim ae As System.Text.Encoding = System.Text.Encoding.GetEncoding(0)
		Return ae.GetBytes(str)

	End Function

#End Region
#Region " Html Encoding"
	Function HTMLDecode( ByVal strText As String) As String
		' Nothing returns an empty string without calling Server. UrlDecode and UrlEncode below
		' have no such check.
		If Not strText Is Nothing Then

				Return context.Server.HtmlDecode(strText)

	   	Else
			Return ""
		End If
	End Function

	Function HTMLEncode(ByRef strText As String) As String

		If Not strText Is Nothing Then

				Return context.Server.HtmlEncode(strText)

		Else
			Return ""
		End If

	End Function

#End Region

#Region " Url Encoding"
		Function UrlDecode(ByRef sEncoded As String) As String
   			    Return context.Server.UrlDecode(sEncoded)
    End Function

    Function UrlEncode(ByRef strInput As String) As String

        Return context.Server.UrlEncode(strInput)
    End Function




#End Region

#Region "Javascript Protection"
	Function EscQuotes(ByRef s As String) As String

        ' Order matters: backslashes are doubled first, and % is escaped before %3C, %3E and %22
        ' are added, so no escape gets escaped again. For example, it's <b> becomes it\'s %3Cb%3E.
        EscQuotes = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(s, "\", "\\"), "'", "\'"), Microsoft.VisualBasic.vbCr, "\r"), Microsoft.VisualBasic.vbLf, "\n"), "%", "%25"), "<", "%3C"), ">", "%3E"), Chr(34), "%22")

    End Function

    Function EscURL(ByRef s As String) As String

        EscURL = Replace(s, "&", "%26")

    End Function
#End Region

#Region " MD5 Hashing"
	''' <summary>
	''' Lower-case hex MD5 of the text's UTF-8 bytes: the form passwords are stored in (Members.Password).
	''' </summary>
	Public Function MD5Hash_Encrypt(ByVal strText As String) As String
		Dim sb As New System.Text.StringBuilder
		' If maps Nothing to an empty string, so Nothing and "" give the same hash.
		For Each b As Byte In System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(strText, "")))
			sb.Append(b.ToString("x2"))
		Next
		Return sb.ToString()
	End Function
#End Region
End Module
