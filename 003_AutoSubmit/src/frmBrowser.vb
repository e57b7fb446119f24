''' <summary>
''' A form that walks through a list of websites supplied by frmMain, loads each one in WebBrowser1
''' and fills its form fields from the active profile's .config file. It then records the user's
''' verdict on the site. Verdicts go into per-profile text files under the startup path's profiles
''' folder (.submitted, .failed, .deleted), one URL per line, and every change rewrites the whole
''' file after reading it in full. lblCurrent's text, read with Val, is the current site's index.
''' After a verdict, a deletion or a skip, that index plus one is passed to frmMain.Next_Website,
''' and a non-empty result is loaded and copied into txtURL. Exiting or closing refreshes frmMain's
''' options and shows frmMain again.
''' </summary>
Public Class frmBrowser
    ''' <summary>
    ''' Used only for its ParseXML calls in Auto_Fill_Fields, which take a tag name and the
    ''' profile's config text and return the value placed into a page field.
    ''' </summary>
    Dim component As New clsFunctions

    Private Sub frmBrowser_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' lblCurrent stays hidden because it holds state rather than display text: its value is
        ' the index used to uncheck the current site and to ask for the next one.
        lblCurrent.Visible = False
        lblLoading.Visible = False
    End Sub

    ''' <summary>
    ''' Records the user's verdict on the current URL. Yes appends it to .submitted and drops it
    ''' from .failed, No does the reverse, and Cancel changes nothing and stays on the page.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim result As DialogResult
        Dim strURL As String = ""
        Dim blnCancel As Boolean = False

        result = MessageBox.Show("Was the submission successful?", "Confirm Submission", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)

        If result = Windows.Forms.DialogResult.Yes Then
            Write_Submission_Successful()
            Remove_Submission_Failed()

            ' Val yields 0 if lblCurrent's text does not start with a number, so that index would
            ' be the one unchecked.
            frmMain.Uncheck_Website(Val(lblCurrent.Text))
        ElseIf result = Windows.Forms.DialogResult.No Then
            Write_Submission_Failed()
            Remove_Submission_Successful()

            frmMain.Uncheck_Website(Val(lblCurrent.Text))
        Else
            blnCancel = True
        End If

        If blnCancel = False Then
            ' The next site is requested from the index after the current one; for example,
            ' lblCurrent "4" asks for index 5. An empty result leaves the browser and txtURL on
            ' the current page.
            strURL = frmMain.Next_Website(Val(lblCurrent.Text) + 1)

            If Not strURL = "" Then
                WebBrowser1.Url = New Uri(strURL)
                txtURL.Text = strURL
            End If
        End If
    End Sub

    Private Sub btRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btRefresh.Click
        ' Only text that forms an absolute URI is loaded. Any other text is ignored.
        Dim uriTarget As Uri = Nothing
        If Not txtURL.Text = "" AndAlso Uri.TryCreate(txtURL.Text, UriKind.Absolute, uriTarget) Then
            WebBrowser1.Url = uriTarget
        End If
    End Sub

    ''' <summary>
    ''' Appends txtURL's text to the profile's .submitted file, creating the file if needed (the
    ''' True argument to OpenTextFile).
    ''' </summary>
    Sub Write_Submission_Successful()
        Dim fso As New FSOScript.FileSystemObject
        Dim txtStream As FSOScript.TextStream
        Dim strContents As String = ""

        txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & frmMain.lblProfileName.Text & ".submitted", FSOScript.IOMode.ForReading, True)

        ' If ReadAll fails, as it can on a just-created empty file, the empty Catch leaves
        ' strContents as an empty string and the URL becomes the only entry.
        Try
            strContents = txtStream.ReadAll
        Catch ex As Exception

        End Try

        txtStream.Close()

        ' Opening ForWriting truncates the file, so the write below must carry the old contents as
        ' well as the new entry.
        txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & frmMain.lblProfileName.Text & ".submitted", FSOScript.IOMode.ForWriting, True)

        ' Each entry is written with a leading CrLf, so a fresh file holds CrLf & URL.
        ' Remove_Entry depends on every entry being preceded by CrLf, including the first.
        txtStream.Write(strContents & vbCrLf & txtURL.Text)
        txtStream.Close()
    End Sub

    ''' <summary>
    ''' Rewrites .submitted with the current URL's entries removed; used when the user answers No.
    ''' </summary>
    Sub Remove_Submission_Successful()
        Dim fso As New FSOScript.FileSystemObject
        Dim txtStream As FSOScript.TextStream
        Dim strContents As String = ""

        txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & frmMain.lblProfileName.Text & ".submitted", FSOScript.IOMode.ForReading, True)

        Try
            strContents = txtStream.ReadAll
        Catch ex As Exception

        End Try

        txtStream.Close()

        txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & frmMain.lblProfileName.Text & ".submitted", FSOScript.IOMode.ForWriting, True)

        ' Every entry that is exactly this URL is removed. Longer entries that start with it are kept.
        txtStream.Write(Remove_Entry(strContents, txtURL.Text))
        txtStream.Close()
    End Sub

    ''' <summary>
    ''' Same as Remove_Submission_Successful but on the .failed file; used when the user answers
    ''' Yes.
    ''' </summary>
    Sub Remove_Submission_Failed()
        Dim fso As New FSOScript.FileSystemObject
        Dim txtStream As FSOScript.TextStream
        Dim strContents As String = ""


        txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & frmMain.lblProfileName.Text & ".failed", FSOScript.IOMode.ForReading, True)

        Try
            strContents = txtStream.ReadAll
        Catch ex As Exception

        End Try

        txtStream.Close()

        txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & frmMain.lblProfileName.Text & ".failed", FSOScript.IOMode.ForWriting, True)

        txtStream.Write(Remove_Entry(strContents, txtURL.Text))
        txtStream.Close()
    End Sub

    ''' <summary>
    ''' Removes whole lines equal to strURL from CrLf-separated text. The CrLf added first lets the
    ''' last line match the pattern CrLf &amp; URL &amp; CrLf. The loop is needed because Replace
    ''' cannot match overlapping entries. For example, CrLf A CrLf A CrLf loses only the first A on
    ''' one pass, since the CrLf between the two entries was consumed. A second pass leaves just
    ''' CrLf, and trimming two characters yields an empty string.
    ''' </summary>
    Private Function Remove_Entry(ByVal strContents As String, ByVal strURL As String) As String
        Dim strResult As String = strContents & vbCrLf
        Do While InStr(strResult, vbCrLf & strURL & vbCrLf) > 0
            strResult = Replace(strResult, vbCrLf & strURL & vbCrLf, vbCrLf)
        Loop
        ' Every replacement keeps one CrLf in the matched place, so the text still ends with CrLf,
        ' and dropping the last two characters removes exactly the one added above.
        Return Strings.Left(strResult, Len(strResult) - 2)
    End Function

    ''' <summary>
    ''' Appends the current URL to the profile's .failed file in the same read, truncate and rewrite
    ''' pattern as the .submitted writer.
    ''' </summary>
    Sub Write_Submission_Failed()
        Dim fso As New FSOScript.FileSystemObject
        Dim txtStream As FSOScript.TextStream
        Dim strContents As String = ""


        txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & frmMain.lblProfileName.Text & ".failed", FSOScript.IOMode.ForReading, True)

        Try
            strContents = txtStream.ReadAll
        Catch ex As Exception

        End Try

        txtStream.Close()

        txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & frmMain.lblProfileName.Text & ".failed", FSOScript.IOMode.ForWriting, True)

        txtStream.Write(strContents & vbCrLf & txtURL.Text)
        txtStream.Close()
    End Sub

    ''' <summary>
    ''' After confirmation, appends the current URL to the profile's .deleted file, unchecks the
    ''' site and moves to the next one. The .submitted and .failed files are left untouched.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim result As DialogResult
        Dim fso As New FSOScript.FileSystemObject
        Dim txtStream As FSOScript.TextStream
        Dim strContents As String = ""
        Dim strURL As String = ""

        result = MessageBox.Show("Are you sure you want to delete this site?", "Confirm Deletion", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = Windows.Forms.DialogResult.Yes Then
            txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & frmMain.lblProfileName.Text & ".deleted", FSOScript.IOMode.ForReading, True)

            Try
                strContents = txtStream.ReadAll
            Catch ex As Exception

            End Try

            txtStream.Close()

            txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & frmMain.lblProfileName.Text & ".deleted", FSOScript.IOMode.ForWriting, True)

            txtStream.Write(strContents & vbCrLf & txtURL.Text)
            txtStream.Close()

            frmMain.Uncheck_Website(Val(lblCurrent.Text))

            MsgBox("Website Deleted Successfully.")

            strURL = frmMain.Next_Website(Val(lblCurrent.Text) + 1)

            If Not strURL = "" Then
                WebBrowser1.Url = New Uri(strURL)
                txtURL.Text = strURL
            End If
        End If
    End Sub

    ''' <summary>
    ''' Load_Form_Options runs before frmMain is shown, so it reappears with its options reloaded.
    ''' Disposing releases this form instead of hiding it.
    ''' </summary>
    Private Sub btExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btExit.Click
        Dim result As DialogResult

        result = MessageBox.Show("Are you sure you want to exit?", "Confirm Exit", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = Windows.Forms.DialogResult.Yes Then
            frmMain.Load_Form_Options()
            frmMain.Visible = True
            Me.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Only a close started by the user asks for confirmation; any other close reason restores
    ''' frmMain and disposes this form without a prompt.
    ''' </summary>
    Private Sub frmBrowser_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            ' result is untyped, so the DialogResult from MessageBox.Show is compared with
            ' MsgBoxResult.Cancel by value; both enumerations give Cancel the value 2.
            Dim result
            result = MessageBox.Show("Are you sure you want to exit?", "Confirm Exit", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)

            If result = MsgBoxResult.Cancel Then
                e.Cancel = True
            Else
                frmMain.Load_Form_Options()
                frmMain.Visible = True
            End If
        Else
            frmMain.Load_Form_Options()
            frmMain.Visible = True
            Me.Dispose()
        End If
    End Sub

    Private Sub btAutoFill_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btAutoFill.Click
        Auto_Fill_Fields()
    End Sub

    ''' <summary>
    ''' Fills fields automatically each time a document finishes loading. For pages with frames this
    ''' event can fire more than once per navigation, so the fill may repeat.
    ''' </summary>
    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        Auto_Fill_Fields()
    End Sub

    ''' <summary>
    ''' Copies profile values into page fields by element name or id. TITLE feeds title fields, URL
    ''' the URL fields, DESCRIPTION the description textareas, METAKEYWORDS and METADESCRIPTION the
    ''' meta textareas, NAME the name fields and EMAIL the email fields. Nothing is filled unless
    ''' the profile's .config file exists.
    ''' </summary>
    Sub Auto_Fill_Fields()
        Dim fso As New FSOScript.FileSystemObject
        Dim txtStream As FSOScript.TextStream
        Dim txtElements As HtmlElementCollection = WebBrowser1.Document.GetElementsByTagName("Input")
        Dim strContents As String = ""
        Dim strFieldName As String
        Dim txtElement As HtmlElement
        Dim txtElement1 As HtmlElement
        Dim txtElement2 As HtmlElement

        If FSOScript.FileSystemObject.FileExists(Application.StartupPath & "\profiles\" & frmMain.lblProfileName.Text & ".config") Then
            ' The final False means the file is not created; its existence was checked on the line
            ' above.
            txtStream = fso.OpenTextFile(Application.StartupPath & "\profiles\" & frmMain.lblProfileName.Text & ".config", FSOScript.IOMode.ForReading, False)
            strContents = txtStream.ReadAll
            txtStream.Close()

            Try
                ' Document.All returns Nothing when no element has this name, so SetAttribute
                ' throws and the Catch skips that field. Each field has its own Try so one missing
                ' field does not stop the rest.
                WebBrowser1.Document.Window.Document.All("TITLE").SetAttribute("Value", component.ParseXML("TITLE", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("subject").SetAttribute("Value", component.ParseXML("TITLE", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("URL").SetAttribute("Value", component.ParseXML("URL", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("suggested_url").SetAttribute("Value", component.ParseXML("URL", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("url1").SetAttribute("Value", component.ParseXML("URL", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("linkname").SetAttribute("Value", component.ParseXML("TITLE", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("resourcename").SetAttribute("Value", component.ParseXML("TITLE", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("linkurl").SetAttribute("Value", component.ParseXML("URL", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("required_url").SetAttribute("Value", component.ParseXML("URL", strContents))
            Catch ex As Exception

            End Try

            ' Textareas are found by scanning every textarea and comparing its name attribute,
            ' rather than by the All lookup used for inputs. GetAttribute returns an empty string
            ' for an unnamed textarea, which matches none of the names.
            txtElements = WebBrowser1.Document.GetElementsByTagName("textarea")

            For Each txtElement In txtElements
                strFieldName = txtElement.GetAttribute("name").ToString
                If strFieldName = "DESCRIPTION" Or strFieldName = "linkdecription" Or strFieldName = "description" Or strFieldName = "descr" Then
                    txtElement.SetAttribute("Value", component.ParseXML("DESCRIPTION", strContents))
                End If
            Next

            ' The collection is fetched again for each pass; each pass fills a different textarea
            ' name from a different config tag.
            txtElements = WebBrowser1.Document.GetElementsByTagName("textarea")

            For Each txtElement1 In txtElements
                strFieldName = txtElement1.GetAttribute("name").ToString
                If strFieldName = "META_KEYWORDS" Then
                    txtElement1.SetAttribute("Value", component.ParseXML("METAKEYWORDS", strContents))
                End If
            Next

            txtElements = WebBrowser1.Document.GetElementsByTagName("textarea")

            For Each txtElement2 In txtElements
                strFieldName = txtElement2.GetAttribute("name").ToString
                If strFieldName = "META_DESCRIPTION" Then
                    txtElement2.SetAttribute("Value", component.ParseXML("METADESCRIPTION", strContents))
                End If
            Next

            Try
                WebBrowser1.Document.Window.Document.All("OWNER_NAME").SetAttribute("Value", component.ParseXML("NAME", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("email_name").SetAttribute("Value", component.ParseXML("NAME", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("name").SetAttribute("Value", component.ParseXML("NAME", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("from_name").SetAttribute("Value", component.ParseXML("NAME", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("realname").SetAttribute("Value", component.ParseXML("NAME", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("OWNER_EMAIL").SetAttribute("Value", component.ParseXML("EMAIL", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("email_from").SetAttribute("Value", component.ParseXML("EMAIL", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("email").SetAttribute("Value", component.ParseXML("EMAIL", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("from_email").SetAttribute("Value", component.ParseXML("EMAIL", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("sender").SetAttribute("Value", component.ParseXML("EMAIL", strContents))
            Catch ex As Exception

            End Try

            Try
                WebBrowser1.Document.Window.Document.All("required_email").SetAttribute("Value", component.ParseXML("EMAIL", strContents))
            Catch ex As Exception

            End Try

        End If

        ' Hidden whether or not a config file existed, so the loading label always clears once a
        ' fill attempt ends.
        lblLoading.Visible = False
        txtStream = Nothing
        fso = Nothing
    End Sub

    ''' <summary>
    ''' Shows frmPaid as a topmost window so it stays in front of this form.
    ''' </summary>
    Private Sub btPaid_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btPaid.Click
        frmPaid.Visible = True
        frmPaid.BringToFront()
        frmPaid.TopMost = True
    End Sub

    ''' <summary>
    ''' Moves to the next site without recording a verdict or unchecking the current one.
    ''' </summary>
    Private Sub btSkip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btSkip.Click
        Dim strURL As String = ""

        strURL = frmMain.Next_Website(Val(lblCurrent.Text) + 1)

        If Not strURL = "" Then
            WebBrowser1.Url = New Uri(strURL)
            txtURL.Text = strURL
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, replaces the current URL in directories.csv with the page now shown in
    ''' the browser, so later runs start from that page. The file must already exist, because
    ''' OpenTextFile is called with create set to False.
    ''' </summary>
    Private Sub btChangeURL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btChangeURL.Click
        Dim result As DialogResult
        Dim fso As New FSOScript.FileSystemObject
        Dim txtStream As FSOScript.TextStream
        Dim strDirectories As String = ""

        result = MessageBox.Show("Are you sure you want to change the URL to this website to default to the page in the browser window?", "Confirm Exit", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = Windows.Forms.DialogResult.Yes Then
            txtStream = fso.OpenTextFile(Application.StartupPath & "\directories.csv", FSOScript.IOMode.ForReading, False)
            strDirectories = txtStream.ReadAll
            txtStream.Close()

            txtStream = fso.OpenTextFile(Application.StartupPath & "\directories.csv", FSOScript.IOMode.ForWriting, False)
            txtStream.Write(Replace(strDirectories, txtURL.Text, WebBrowser1.Url.AbsoluteUri))
            txtStream.Close()

            ' txtURL is updated so that later verdicts for this site are written under the new
            ' URL.
            txtURL.Text = WebBrowser1.Url.AbsoluteUri
        End If

        txtStream = Nothing
        fso = Nothing
    End Sub
End Class
