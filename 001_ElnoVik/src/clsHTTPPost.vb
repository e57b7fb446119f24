Imports System.Text
Imports System.Net
Imports System.IO

Public Class clsHTTPPost

    Public Function Send(ByVal URL As String, Optional ByVal PostData As String = "") As String
        Dim hwr As WebRequest = WebRequest.Create(URL)
        hwr.Method = "POST"
        hwr.ContentType = "text/xml"
        Dim sw As New StreamWriter(hwr.GetRequestStream)
        sw.Write(PostData)
        sw.Close()
        Dim hwrp As WebResponse = hwr.GetResponse

        Dim sr As New StreamReader(hwrp.GetResponseStream)
        Send = sr.ReadLine
        sr.Close()
        hwrp.Close()

    End Function
    Public Function Send_Get(ByVal URL As String) As String
        Dim hwr As WebRequest = WebRequest.Create(URL)
        Dim hwrp As WebResponse = hwr.GetResponse
        Dim sr As New StreamReader(hwrp.GetResponseStream)

        Send_Get = sr.ReadToEnd
        sr.Close()
        hwrp.Close()
    End Function

    Public Function Send_XML(ByVal url As String, ByVal PostData As String, Optional ByVal contentType As String = "text/xml") As String
        ' Create a request for the URL.
        Dim request As WebRequest = WebRequest.Create(url)

        ' Set the Method to POST
        request.Method = "POST"

        ' Turn our string into a byte array.
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(PostData)

        Dim myWebException As New System.Net.WebException()

        ' Set the ContentType property of the WebRequest.
        request.ContentType = contentType

        ' Set the ContentLength property of the WebRequest.
        request.ContentLength = byteArray.Length

        ' Get the request stream.
        Dim dataStream As IO.Stream = request.GetRequestStream()

        ' Write the data to the request stream.
        dataStream.Write(byteArray, 0, byteArray.Length)

        ' Close the Stream object.
        dataStream.Close()

        ' Get the response.
        Dim status As WebExceptionStatus = myWebException.Status
        Dim response As WebResponse = request.GetResponse()
        Console.WriteLine((CType(response, System.Net.HttpWebResponse)).StatusDescription)

        ' Get the stream containing content returned by the server.
        dataStream = response.GetResponseStream()

        ' Open the stream using a StreamReader for easy access.
        Dim reader As New StreamReader(dataStream)

        ' Read the content.
        Dim responseFromServer As String = reader.ReadToEnd()

        ' Clean up the streams.
        reader.Close()
        dataStream.Close()
        response.Close()
        Return responseFromServer
    End Function


End Class
