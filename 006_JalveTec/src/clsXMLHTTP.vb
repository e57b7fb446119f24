''' <summary>
''' The HTTP request object the CRM exports make with CreateObject("Microsoft.XMLHTTP"): open a
''' request, set its headers, send a body and read the reply, over System.Net (synchronous only,
''' as the code opens it).
''' </summary>
<ProgId("Microsoft.XMLHTTP")>
Public Class clsXMLHTTP
    Private myRequest As HttpWebRequest
    Private myBody As String = ""

    Public Sub open(ByVal strMethod As String, ByVal strURL As String, Optional ByVal bAsync As Boolean = False)
        myRequest = CType(WebRequest.Create(strURL), HttpWebRequest)
        myRequest.Method = strMethod
        myBody = ""
    End Sub

    Public Sub setRequestHeader(ByVal strName As String, ByVal strValue As String)
        If LCase(strName) = "content-type" Then myRequest.ContentType = strValue Else myRequest.Headers(strName) = strValue
    End Sub

    Public Sub send(Optional ByVal strBody As String = "")
        Dim objResponse As HttpWebResponse
        If strBody <> "" Then
            Dim bytBody() As Byte = Text.Encoding.UTF8.GetBytes(strBody)
            myRequest.ContentLength = bytBody.Length
            Using objStream As Stream = myRequest.GetRequestStream()
                objStream.Write(bytBody, 0, bytBody.Length)
            End Using
        End If
        Try
            objResponse = CType(myRequest.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            objResponse = CType(ex.Response, HttpWebResponse)
        End Try
        Using objResponse
            Using objReader As New StreamReader(objResponse.GetResponseStream())
                myBody = objReader.ReadToEnd()
            End Using
        End Using
    End Sub

    Public ReadOnly Property responseText As String
        Get
            Return myBody
        End Get
    End Property
End Class
