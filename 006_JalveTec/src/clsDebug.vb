Public Class clsDebug

    Private component As New clsFunctions

    ''' <summary>
    ''' Appends one line to debug.log in the attachments folder, as clsTopCMM's log does.
    ''' </summary>
    Public Sub Debug_Log(ByVal sText As String)
        Dim DebugLog As FSOScript.TextStream
        DebugLog = FSOScript.FileSystemObject.OpenTextFile(component.GetDirValue("AttachmentDir", False) & "debug.log", FSOScript.IOMode.ForAppending, True, TriState.False)
        DebugLog.Write(Date.Now & " " & sText & vbCrLf)
        DebugLog.Close()
    End Sub

End Class
