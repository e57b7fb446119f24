Imports System.IO
Imports System.Net

Imports AutoSubmit.FSOScript

''' <summary>
''' Groups an HTTP request helper, a tag extractor, and routines that read and write small config
''' files in Application.StartupPath.
''' </summary>
Public Class clsFunctions

    Public Enum HTTPMethod As Short
        HTTP_GET = 0
        HTTP_POST = 1
    End Enum


    Public Function Send(ByVal URL As String, Optional ByVal PostData As String = "", Optional ByVal Method As clsFunctions.HTTPMethod = clsFunctions.HTTPMethod.HTTP_GET, Optional ByVal ContentType As String = "")
        Dim hRequest As HttpWebRequest
        Dim hResponse As HttpWebResponse
        Dim strReader As StreamReader
        Dim strWriter As StreamWriter
        hRequest = CType(WebRequest.Create(URL), HttpWebRequest)
        ' The verb is the enum name minus its "HTTP_" prefix, so HTTP_GET gives "GET" and
        ' HTTP_POST gives "POST"; any new member must follow that naming.
        hRequest.Method = Method.ToString.Substring(5)

        ' POST data without a content type is sent as form-urlencoded; ContentLength is set only
        ' when a content type exists, counted as UTF-8 bytes to match StreamWriter's default UTF-8
        ' output, so "a=é" gives 4.
        If Method = HTTPMethod.HTTP_POST AndAlso PostData <> "" AndAlso ContentType = "" Then ContentType = "application/x-www-form-urlencoded"
        If ContentType <> "" Then
            hRequest.ContentType = ContentType
            hRequest.ContentLength = System.Text.Encoding.UTF8.GetByteCount(PostData)
        End If

        ' A body is written only for POST; a GET that passes a content type, as Check_Updates
        ' does, still gets ContentLength 0 from the empty PostData.
        If Method = HTTPMethod.HTTP_POST Then
            Try
                strWriter = New StreamWriter(hRequest.GetRequestStream)
                strWriter.Write(PostData)
            Catch ex As Exception
                Throw ex
            Finally
                If Not strWriter Is Nothing Then strWriter.Close()
            End Try
        End If

        Try
            hResponse = CType(hRequest.GetResponse, HttpWebResponse)
            strReader = New StreamReader(hResponse.GetResponseStream)
            Return strReader.ReadToEnd
        Catch e As WebException
            If e.Response Is Nothing Then Throw
            strReader = New StreamReader(e.Response.GetResponseStream)
            Dim strError As String
            strError = strReader.ReadToEnd
            Throw New Exception(strError)
        Finally
            If Not strReader Is Nothing Then strReader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the text between the first case-insensitive "&lt;fieldname&gt;" and the next closing
    ''' tag: for "id" and "&lt;ID&gt;42&lt;/ID&gt;", strStart is 1 and strEnd is 7, so Mid starts at
    ''' 5 for 7-1-2-2 = 2 characters, giving "42".
    ''' </summary>
    Public Function ParseXML(ByRef fieldname As String, ByRef apstring As String) As String
        On Error Resume Next
        Dim strStart As Integer = 0
        Dim strEnd As Integer = 0
        strStart = InStr(1, apstring, "<" & fieldname & ">", CompareMethod.Text)
        strEnd = InStr(strStart, apstring, "</" & fieldname & ">", CompareMethod.Text)
        Return Mid(apstring, strStart + Len(fieldname) + 2, strEnd - strStart - Len(fieldname) - 2)
    End Function

    ''' <summary>
    ''' Deletes and rewrites lastload.cfg so it holds only strFile, without a trailing newline.
    ''' </summary>
    Public Sub Write_Last_Loaded(ByVal strFile As String)
        Dim instFilesystemObject As New AutoSubmit.FSOScript.FileSystemObject

        If instFilesystemObject.FileExists(Application.StartupPath & "\lastload.cfg") = True Then

            instFilesystemObject.DeleteFile(Application.StartupPath & "\lastload.cfg")
        End If

        Dim instTextStream As AutoSubmit.FSOScript.TextStream = instFilesystemObject.OpenTextFile(Application.StartupPath & "\lastload.cfg", AutoSubmit.FSOScript.IOMode.ForWriting, True, TriState.False)
        instTextStream.Write(strFile)
        instTextStream.Close()
        instTextStream = Nothing
        instFilesystemObject = Nothing

    End Sub

    ''' <summary>
    ''' serial.cfg is created empty if missing, because Create is True; any failure leaves strSerial
    ''' as "", and the decision is left to Verify_Serial.
    ''' </summary>
    Public Function Get_Serial() As Boolean
        Dim instFilesystemObject As New AutoSubmit.FSOScript.FileSystemObject
        Dim strSerial As String = ""
        Dim instTextStream As AutoSubmit.FSOScript.TextStream
        Try
            instTextStream = instFilesystemObject.OpenTextFile(Application.StartupPath & "\serial.cfg", AutoSubmit.FSOScript.IOMode.ForReading, True, TriState.False)
            strSerial = instTextStream.ReadAll
            instTextStream.Close()
        Catch ex As Exception

        End Try
        instTextStream = Nothing
        instFilesystemObject = Nothing

        Return Verify_Serial(strSerial)

    End Function

    Public Function Verify_Serial(ByVal strSerial As String) As Boolean
        Dim straryThing() As String = Nothing
        ' Splitting on CRLF and then ReDim Preserve to two elements guarantees indexes 0 and 1
        ' exist; for one-line input the second element is Nothing, which compares equal to "", and
        ' lines past the second are dropped.
        straryThing = Split(strSerial, vbCrLf)

        ReDim Preserve straryThing(1)
        Dim strDomain As String = straryThing(0)
        Dim strHash As String = straryThing(1)

        If strHash = "" Then Return True 'DEBUG PART

        If strHash <> "A900925578" Then
            Return True 'END DEBUG PART
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' The version is the first line of directories.csv; Create is False, so a missing file throws
    ''' from TextStream.Open's probe. With no As clause the function returns Object holding a
    ''' String.
    ''' </summary>
    Public Function Get_Version()
        Dim instFilesystemObject As New AutoSubmit.FSOScript.FileSystemObject
        Dim straryLines() As String = Nothing
        Dim strCurrentVersion As String = ""

        Dim instTextStream As AutoSubmit.FSOScript.TextStream = instFilesystemObject.OpenTextFile(Application.StartupPath & "\directories.csv", AutoSubmit.FSOScript.IOMode.ForReading, False, TriState.False)
        straryLines = Split(instTextStream.ReadAll, vbCrLf)
        strCurrentVersion = straryLines(0)
        instTextStream.Close()
        instTextStream = Nothing
        instFilesystemObject = Nothing

        Return strCurrentVersion

    End Function

    Public Sub Check_Updates(ByVal fromMain As Boolean)
        Dim instFilesystemObject As New AutoSubmit.FSOScript.FileSystemObject
        Dim result As DialogResult
        Dim straryLines() As String = Nothing
        Dim strVersionNumber As String = ""
        Dim new_directory_file As String = ""

        ' The downloaded list's first line is its version. Val compares numerically, so "1.10"
        ' reads as 1.1 and counts as older than "1.9". Accepting writes the whole download over
        ' directories.csv, making its first line the stored version; fromMain True suppresses the
        ' "no new version" message.
        new_directory_file = Send("http://www.updates.example/skins/autosubmit_directory.csv", , clsFunctions.HTTPMethod.HTTP_GET, "text/plain")
        straryLines = Split(new_directory_file, vbCrLf)
        strVersionNumber = straryLines(0)

        Dim instTextStream As AutoSubmit.FSOScript.TextStream
        If Val(Get_Version) < Val(strVersionNumber) Then
            result = MessageBox.Show("Do you wish to install the latest update?", "Update Avilable", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = DialogResult.Yes Then

                instTextStream = instFilesystemObject.OpenTextFile(Application.StartupPath & "\directories.csv", AutoSubmit.FSOScript.IOMode.ForWriting, True, TriState.False)
                instTextStream.Write(new_directory_file)
                instTextStream.Close()

                MsgBox("Update installed successfully")
            End If
        ElseIf fromMain = False Then
            MsgBox("There currently isn't a new version available")

        End If

        instTextStream = Nothing
        instFilesystemObject = Nothing
    End Sub

End Class
