Public Class frmExport
    ''' <summary>
    ''' With the control box hidden, this button closes the dialog; the export buttons leave it
    ''' open.
    ''' </summary>
    Private Sub btExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btExit.Click
        Me.Dispose()
    End Sub

    Private Sub btSuccessful_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSuccessful.Click
        frmMain.Export_Sites("Successful")


    End Sub

    Private Sub btFailed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btFailed.Click
        frmMain.Export_Sites("Failed")

    End Sub

    Private Sub btPaid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btPaid.Click
        frmMain.Export_Sites("Paid")
    End Sub
End Class
