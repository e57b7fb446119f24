Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Configuration.ConfigurationManager


Public Class clsHTTPPost

    ''' <summary>
    ''' Posts PostData as text/xml through a StreamWriter, which writes UTF-8 by default, and
    ''' returns the whole response body; the writer is closed before GetResponse so the body is
    ''' complete when the request goes out.
    ''' </summary>
    Function Send(ByVal URL As String, Optional ByVal PostData As String = "") As String

        Dim Request As WebRequest
        Dim response As WebResponse
        Dim sendStream As StreamWriter
        Dim receiveStream As StreamReader

        Request = WebRequest.Create(URL)
        Request.Method = "POST"
        Request.ContentType = "text/xml"
        sendStream = New StreamWriter(Request.GetRequestStream)
        sendStream.Write(PostData)
        sendStream.Close()
        ' A non-success HTTP status makes GetResponse throw WebException, so no body is returned
        ' for it.
        response = Request.GetResponse()
        receiveStream = New StreamReader(response.GetResponseStream())
        Send = receiveStream.ReadToEnd()
        receiveStream.Close()
        response.Close()


    End Function


    ''' <summary>
    ''' Uses WebRequest's default method, GET, and returns the response body as text.
    ''' </summary>
    Function Send_Get(ByVal URL As String) As String


        Dim Request As WebRequest
        Dim response As WebResponse
        Dim receiveStream As StreamReader

        Request = WebRequest.Create(URL)
        response = Request.GetResponse()
        receiveStream = New StreamReader(response.GetResponseStream())
        Send_Get = receiveStream.ReadToEnd()
        receiveStream.Close()
        response.Close()

    End Function


    ''' <summary>
    ''' Post/send  XML 
    ''' </summary>
    ''' <returns>response xml string</returns>
    '''<example>Response_String = Send_XML(URL,Postdata)</example>
    Public Function Send_XML(ByVal url As String, ByVal PostData As String, Optional ByVal contentType As String = "text/xml") As String

        Dim req As WebRequest = WebRequest.Create(url)
        req.Method = "POST"

        ' Encodes to UTF-8 first so ContentLength counts bytes, not characters: "é" is one
        ' character but two bytes.
        Dim reqBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(PostData)

        Dim ex As New WebException

        req.ContentType = contentType
        req.ContentLength = reqBytes.Length

        Dim reqStream As Stream = req.GetRequestStream()
        reqStream.Write(reqBytes, 0, reqBytes.Length)
        reqStream.Close()

        Dim respStatus As WebExceptionStatus = ex.Status
        Dim resp As WebResponse = req.GetResponse()

        ' The cast expects an HTTP or HTTPS URL; other schemes return a response of another type
        ' and the cast throws.
        Console.WriteLine(CType(resp, HttpWebResponse).StatusDescription)

        ' reqStream now holds the response stream.
        reqStream = resp.GetResponseStream()

        Dim readStream As New StreamReader(reqStream)

        Dim respStr As String = readStream.ReadToEnd()
        readStream.Close()
        reqStream.Close()
        resp.Close()


        Return respStr
    End Function

End Class
