''' <summary>
''' Edits the registration name and code kept in serial.cfg beside the executable. Load puts the
''' file's first two lines into the text boxes. Save deletes the file and writes it again with the
''' name and code on separate lines, then has frmMain reload its options.
''' </summary>
Public Class frmRegister

    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        Me.Dispose()
    End Sub

    Private Sub btSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSave.Click
        Dim fso As New FSOScript.FileSystemObject
        '//delete file
        If fso.FileExists(Application.StartupPath & "\serial.cfg") Then fso.DeleteFile(Application.StartupPath & "\serial.cfg")

        '//create new
        Dim file As FSOScript.TextStream = fso.OpenTextFile(Application.StartupPath & "\serial.cfg", FSOScript.IOMode.ForWriting, True, TriState.False)
        file.Write(txtName.Text & vbNewLine & txtRegister.Text)
        file.Close()
        file = Nothing
        fso = Nothing

        frmMain.Load_Form_Options()
        Me.Dispose()
    End Sub

    Private Sub frmRegister_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim fso As New FSOScript.FileSystemObject
        '//load file contents
        Dim file As FSOScript.TextStream
        Dim temp_array() As String = Nothing
        Try
            ' Opening with create set to True makes an empty file when none exists. If the file
            ' splits into fewer than two lines, temp_array(1) throws. The empty Catch swallows
            ' that error, so the register box stays unfilled.
            file = fso.OpenTextFile(Application.StartupPath & "\serial.cfg", FSOScript.IOMode.ForReading, True, TriState.False)
            temp_array = Split(file.ReadAll, vbNewLine)
            file.Close()
            txtName.Text = temp_array(0)
            txtRegister.Text = temp_array(1)
        Catch ex As Exception

        End Try
        file = Nothing
        fso = Nothing
    End Sub
End Class
