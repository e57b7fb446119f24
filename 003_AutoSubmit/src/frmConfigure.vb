''' <summary>
''' Edits one profile kept as profiles\&lt;name&gt;.config under the application's startup folder.
''' On load it pre-fills the fields from the profile that frmMain shows as loaded, reading the whole
''' file and pulling each value out by tag through clsFunctions.ParseXML. Saving writes the same
''' seven tags, one per line, marks the profile as loaded on frmMain, records it with
''' Write_Last_Loaded, refreshes frmMain through Load_Form_Options and closes. Save writes the tag
''' names that load looks for, so renaming a tag in only one place loses that field when the profile
''' is reopened.
''' </summary>
Public Class frmConfigure
    Dim component As New clsFunctions

    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' A loaded profile is shown for editing: its name and the values of its .config file, read
    ''' back the way Auto_Fill_Fields reads them.
    ''' </summary>
    Private Sub frmConfigure_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim fso As New FSOScript.FileSystemObject
        Dim txtStream As FSOScript.TextStream
        Dim strContents As String = ""

        ' "No Profile Loaded" is the label's empty state, and then the form opens blank for a new
        ' profile.
        If frmMain.lblProfileName.Text <> "No Profile Loaded" Then
            txtProfile.Text = frmMain.lblProfileName.Text

            ' If the file is missing, the profile name stays filled in and the value fields stay
            ' empty.
            If fso.FileExists(Application.StartupPath & "\profiles\" & txtProfile.Text & ".config") Then
                txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & txtProfile.Text & ".config", FSOScript.IOMode.ForReading, False)
                strContents = txtStream.ReadAll
                txtStream.Close()

                txtTitle.Text = component.ParseXML("TITLE", strContents)
                txtURL.Text = component.ParseXML("URL", strContents)
                txtDescription.Text = component.ParseXML("DESCRIPTION", strContents)
                txtMetaKeywords.Text = component.ParseXML("METAKEYWORDS", strContents)
                txtMetaDescription.Text = component.ParseXML("METADESCRIPTION", strContents)
                txtName.Text = component.ParseXML("NAME", strContents)
                txtEmail.Text = component.ParseXML("EMAIL", strContents)
            End If
        End If

        txtStream = Nothing
        fso = Nothing
    End Sub

    ''' <summary>
    ''' Writes profiles\name.config with one tag per value, then makes it the loaded profile.
    ''' </summary>
    Private Sub btSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSave.Click
        Dim fso As New FSOScript.FileSystemObject
        Dim txtStream As FSOScript.TextStream

        ' This check runs before any file is opened, so a blank name writes nothing and leaves
        ' frmMain unchanged.
        If Trim(txtProfile.Text) = "" Then
            MsgBox("Please enter a profile name.", MsgBoxStyle.Critical, "No Profile Name")
            Exit Sub
        End If

        ' ForWriting with Create True makes the file or replaces all of its contents, and
        ' TriState.False writes it as ASCII. The name is trimmed here and below, so the file name
        ' and frmMain's label match: " shop " saves as shop.config and shows as "shop".
        txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & Trim(txtProfile.Text) & ".config", FSOScript.IOMode.ForWriting, True, TriState.False)
        txtStream.Write("<TITLE>" & txtTitle.Text & "</TITLE>" & vbCrLf & _
                        "<URL>" & txtURL.Text & "</URL>" & vbCrLf & _
                        "<DESCRIPTION>" & txtDescription.Text & "</DESCRIPTION>" & vbCrLf & _
                        "<METAKEYWORDS>" & txtMetaKeywords.Text & "</METAKEYWORDS>" & vbCrLf & _
                        "<METADESCRIPTION>" & txtMetaDescription.Text & "</METADESCRIPTION>" & vbCrLf & _
                        "<NAME>" & txtName.Text & "</NAME>" & vbCrLf & _
                        "<EMAIL>" & txtEmail.Text & "</EMAIL>" & vbCrLf)
        txtStream.Close()

        ' frmMain is updated only after the file is closed, so the profile it reloads already
        ' holds the new values.
        frmMain.lblProfileName.Text = Trim(txtProfile.Text)
        frmMain.btConfig.Text = "Configure"

        component.Write_Last_Loaded(Trim(txtProfile.Text))
        frmMain.Load_Form_Options()

        txtStream = Nothing
        fso = Nothing
        Me.Dispose()
    End Sub
End Class
