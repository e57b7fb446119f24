''' <summary>
''' Lets the user pick a saved profile. Load lists every .config file in the profiles folder without
''' its extension. Open shows the chosen name on frmMain, records it as last loaded through
''' clsFunctions, then has frmMain reload its options.
''' </summary>
Public Class frmProfile
    Dim component As New clsFunctions
    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        Me.Dispose()
    End Sub

    Private Sub btOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOpen.Click
        Me.Visible = False
        frmMain.lblProfileName.Text = sbProfile.SelectedItem
        frmMain.btConfig.Text = "Configure"

        component.Write_Last_Loaded(sbProfile.SelectedItem)
        frmMain.Load_Form_Options()
        Me.Dispose()
    End Sub

    Private Sub frmProfile_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim fso As New FSOScript.FileSystemObject
        Dim collect As Long = 0
        Dim folder As FSOScript.Folder
        Dim file As FSOScript.File
        folder = fso.GetFolder(Application.StartupPath & "\profiles\", "", "")

        For Each file In folder.Files
            ' The length check keeps Substring from failing on names shorter than seven
            ' characters. For example, "shop.config" is listed as "shop". Replace removes every
            ' ".config" in the name, not only the one at the end.
            If Len(file.Name) >= 7 AndAlso file.Name.Substring(Len(file.Name) - 7, 7) = ".config" Then
                Me.sbProfile.Items.Add(Replace(file.Name, ".config", ""))
                collect = collect + 1
            End If
        Next
        ' An index is set only when at least one profile was found, so an empty list keeps no
        ' selection.
        If collect > 0 Then Me.sbProfile.SelectedIndex = 0

        fso = Nothing
        folder = Nothing
        file = Nothing
    End Sub
End Class
