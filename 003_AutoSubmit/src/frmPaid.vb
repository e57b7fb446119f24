''' <summary>
''' Saves a price for the site shown in frmBrowser. Save appends a "URL,price" line to pricing.csv
''' beside the executable, then has frmMain uncheck that site, using the number Val reads from
''' frmBrowser's current label.
''' </summary>
Public Class frmPaid

    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        Me.Dispose()
    End Sub

    Private Sub btSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSave.Click
        Dim fso As New FSOScript.FileSystemObject
        Dim read_temp As String = ""
        Dim file As FSOScript.TextStream = fso.OpenTextFile(Application.StartupPath & "\pricing.csv", FSOScript.IOMode.ForReading, True, TriState.False)
        Try
            read_temp = file.ReadAll
        Catch ex As Exception

        End Try

        file.Close()

        ' Opening for writing replaces the file, so the old text is written back first with the
        ' new line after it. If the old text is empty, the file starts with a blank line.
        file = fso.OpenTextFile(Application.StartupPath & "\pricing.csv", FSOScript.IOMode.ForWriting, True, TriState.False)
        file.Write(read_temp & vbNewLine & frmBrowser.txtURL.Text & "," & Me.txtPrice.Text)
        file.Close()

        frmMain.Uncheck_Website(Val(frmBrowser.lblCurrent.Text))

        Me.Dispose()
    End Sub
End Class
