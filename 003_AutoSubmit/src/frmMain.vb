''' <summary>
''' Main window that loads a list of directory sites from directories.csv into a grid, keeps a Y/N
''' selection flag on each row, and hands the next selected URL to the browser form.
''' Load_Form_Options fills the shared table dt by checking each CSV line against the profile's
''' .deleted, .submitted and .failed files and against pricing.csv. Select_PR then resets the
''' selection column from the category and PR filters, and Next_Website and Uncheck_Website read and
''' clear that column as sites are worked through. The Load event must run first, because it creates
''' the profiles folder and sets the profile-name label that every per-profile file path, exports
''' included, is built from.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Shared by every method here; its columns are, in order, the Y/N selection flag, URL, PR,
    ''' "Paid" marker, website type and status, and code reads them by those index numbers.
    ''' </summary>
    Dim dt As New Data.DataTable("MyFirstTable")
    Dim component As New clsFunctions

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim fso As New FSOScript.FileSystemObject
        ' Runs before the file and profile checks below, so it always shows the browser form's
        ' loading label and sets its current-row label, even when those checks then fail.
        Dim strSite As String = Next_Website(0)

        If FSOScript.FileSystemObject.FileExists(Application.StartupPath & "\directories.csv") Then

            If lblProfileName.Text <> "No Profile Loaded" Then
                frmBrowser.Visible = True
                frmBrowser.BringToFront()

                ' An empty string means no row at or after index 0 is flagged "Y", so the browser
                ' is shown but not navigated.
                If strSite <> "" Then
                    frmBrowser.WebBrowser1.Url = New System.Uri(strSite)
                    frmBrowser.txtURL.Text = strSite
                End If
            Else
                MsgBox("Please create a new profile first by clicking on the ""New Profile"" button, or click ""Load Profile"" if you have a profile aved already", MsgBoxStyle.Critical, "No Profile Loaded")
            End If

        Else
            MsgBox("Directory file does not exist")
        End If

        fso = Nothing

    End Sub

    ''' <summary>
    ''' Index is a position in dt.Rows; the row is only unflagged, so Next_Website skips it on later
    ''' calls.
    ''' </summary>
    Public Sub Uncheck_Website(ByVal intRow As Long)

        dt.Rows(intRow).Item(0) = "N"

    End Sub

    ''' <summary>
    ''' Returns the URL of the first row at position intRow or later whose flag is "Y", or "" if
    ''' there is none. For example, with flags N, Y, Y and intRow 2, the third row's URL is returned
    ''' and the browser's current label shows "2".
    ''' </summary>
    Public Function Next_Website(ByVal intRow As Long)

        Dim strWebsite As String = ""
        Dim i As Long = 0
        ' Walks the table's default view, so positions follow the view's row order rather than the
        ' raw row order.
        Dim dv As DataView = dt.DefaultView

        frmBrowser.lblLoading.Visible = True

        Try
            For Each row As DataRowView In dv
                ' Rows before intRow are only counted, so callers can resume a scan just past the
                ' last site handled.
                If i >= intRow Then
                    If row.Item(0) = "Y" Then
                        frmBrowser.lblCurrent.Text = CStr(i)
                        strWebsite = row.Item(1)
                        Exit For
                    End If
                End If
                i += 1

            Next row
            Return strWebsite

        Catch ex As Exception
            ' On any error during the walk the browser form is hidden and disposed, and the caller
            ' receives "", the same result as having no checked site.
            MsgBox("No website to submit to.")
            frmBrowser.Visible = False
            frmBrowser.Dispose()
            Return ""
        End Try

    End Function

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        Dim strReply As Windows.Forms.DialogResult = MessageBox.Show("Are you sure you want to exit?", "Confirm Exit", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If strReply = Windows.Forms.DialogResult.Yes Then
            Application.Exit()
        End If

    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' A user close asks for OK/Cancel and cancels on Cancel. Other close reasons end the whole
        ' application, except ApplicationExitCall, which is skipped so the Exit call is not made
        ' again while the application is already exiting.
        If e.CloseReason = CloseReason.UserClosing Then
            Dim strReply As Object = MessageBox.Show("Are you sure you want to exit?", "Confirm Exit", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)
            If strReply = MsgBoxResult.Cancel Then
                e.Cancel = True
            End If
        ElseIf e.CloseReason <> CloseReason.ApplicationExitCall Then
            Application.Exit()
        End If

    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim fso As New FSOScript.FileSystemObject
        Dim f As FSOScript.TextStream
        If Environment.Version.CompareTo(New Version(2, 0, 50727, 1434)) < 0 Then

            MsgBox("You must have .NET Framework 3.5 or later installed to use AutoSubmit. Please visit microsoft.com to install the correct version.")

        Else
            ' Per-profile status files and exports are written into this folder, so it must exist
            ' before Load_Form_Options runs.
            If Not FSOScript.FileSystemObject.FolderExists(Application.StartupPath & "\profiles\") Then
                FSOScript.FileSystemObject.CreateFolder(Application.StartupPath & "\profiles\")
            End If

            If FSOScript.FileSystemObject.FileExists(Application.StartupPath & "\lastload.cfg") Then
                f = FSOScript.FileSystemObject.OpenTextFile(Application.StartupPath & "\lastload.cfg", FSOScript.IOMode.ForReading, False, TriState.False)
                ' The whole file content becomes the profile name, and that name is later used to
                ' build file paths under the profiles folder.
                lblProfileName.Text = f.ReadAll
                f.Close()
                btConfig.Text = "Configure"
            End If

            ' Must be set before Load_Form_Options, which resets the PR filters but not this
            ' category filter.
            cbSites.SelectedItem = "-= All =-"
            Load_Form_Options()
            component.Check_Updates(True)
        End If
        f = Nothing
        fso = Nothing

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        Select_PR()

    End Sub

    ''' <summary>
    ''' Rebuilds every row's Y/N flag. Rows marked "Paid", "Successful" or "Failed" are always set
    ''' to "N". Other rows must match the category box, or it must be "-= All =-", and then pass the
    ''' PR test.
    ''' </summary>
    Public Sub Select_PR()

        Dim i As Long = 0
        Dim SelectedCat As Boolean = False

        For i = 0 To dt.Rows.Count - 1
            SelectedCat = False

            If dt.Rows.Item(i).Item(3) <> "Paid" And dt.Rows.Item(i).Item(5) <> "Successful" And dt.Rows.Item(i).Item(5) <> "Failed" Then
                If cbSites.SelectedItem = "-= All =-" Then
                    SelectedCat = True
                Else
                    ' Category matching ignores case and surrounding spaces, and compares against
                    ' the website type column.
                    If Trim(LCase(cbSites.SelectedItem)) = Trim(LCase(dt.Rows.Item(i).Item(4))) Then
                        SelectedCat = True
                    End If
                End If
            End If

            If SelectedCat Then
                If sbPR.SelectedItem = "ALL" Then
                    dt.Rows.Item(i).Item(0) = "Y"
                Else
                    ' Val turns text into a number and gives 0 for empty or non-numeric text. For
                    ' example, with "Greater Than" and a selected PR of "4", a row with PR "5" is
                    ' set to "Y" and a row with empty PR (0) is set to "N".
                    Select Case sbPRValue.Text
                        Case "Equal To"
                            If Val(dt.Rows.Item(i).Item(2)) = Val(sbPR.SelectedItem) Then
                                dt.Rows.Item(i).Item(0) = "Y"
                            Else
                                dt.Rows.Item(i).Item(0) = "N"
                            End If
                        Case "Not Equal To"
                            If Val(dt.Rows.Item(i).Item(2)) <> Val(sbPR.SelectedItem) Then
                                dt.Rows.Item(i).Item(0) = "Y"
                            Else
                                dt.Rows.Item(i).Item(0) = "N"
                            End If
                        Case "Greater Than"
                            If Val(dt.Rows.Item(i).Item(2)) > Val(sbPR.SelectedItem) Then
                                dt.Rows.Item(i).Item(0) = "Y"
                            Else
                                dt.Rows.Item(i).Item(0) = "N"
                            End If
                        Case "Less Than"
                            If Val(dt.Rows.Item(i).Item(2)) < Val(sbPR.SelectedItem) Then
                                dt.Rows.Item(i).Item(0) = "Y"
                            Else
                                dt.Rows.Item(i).Item(0) = "N"
                            End If
                    End Select
                End If
            Else
                dt.Rows.Item(i).Item(0) = "N"
            End If

        Next i

    End Sub

    ''' <summary>
    ''' Rebuilds dt and the grid from scratch. It can be called again after a profile change,
    ''' because dt.Clear keeps the existing columns.
    ''' </summary>
    Public Sub Load_Form_Options()

        Dim fso As New FSOScript.FileSystemObject
        Dim f As FSOScript.TextStream
        Dim lines() As String
        Dim lines2() As String
        Dim x As Long = 0
        Dim strAll As String = ""
        Dim strDeleted As String = ""
        Dim strSubmitted As String = ""
        Dim strFailed As String = ""
        Dim strStatus As String = ""
        Dim strPaying As String = ""
        Dim strPaid As String = ""
        Dim z As Long = 0
        Dim s As Long = 0
        Dim d As Long = 0
        Dim p As Long = 0
        Dim f2 As Long = 0

        lines2 = Nothing
        lines = Nothing
        frmLoading.Visible = True

        ' In demo mode, fewer lines of directories.csv are read; see the loop limit below.
        If Not component.Get_Serial() Then
            Me.Text = "EvbeZo AutoSubmit - DEMO MODE"
            MsgBox("You are currently running in demo mode. You are limited to a 100 submissions." & vbCrLf & "Please visit evbezo.com to upgrade AutoSubmit.")
        End If

        dt.Clear()
        sbPR.SelectedIndex = 0
        sbPRValue.SelectedIndex = 0

        ' The create flag is False here, so directories.csv must already exist.
        f = FSOScript.FileSystemObject.OpenTextFile(Application.StartupPath & "\directories.csv", FSOScript.IOMode.ForReading, False, TriState.False)
        strAll = f.ReadAll()
        f.Close()

        ' Opening with create set to True makes a missing pricing.csv as an empty file. If the
        ' read below fails, strPaying stays empty and no site is marked "Paid".
        f = FSOScript.FileSystemObject.OpenTextFile(Application.StartupPath & "\pricing.csv", FSOScript.IOMode.ForReading, True, TriState.False)

        Try
            strPaying = f.ReadAll()
        Catch ex As Exception

        End Try

        f.Close()

        If lblProfileName.Text <> "No Profile Loaded" Then
            Application.DoEvents()

            Try
                ' Overwrite is False, so an existing status file makes the call throw. The empty
                ' catch keeps that file's contents, and only a new profile gets an empty file.
                fso.CreateTextFile(Application.StartupPath & "\profiles\" & lblProfileName.Text & ".failed", False, False).Close()
            Catch ex As Exception
            End Try

            Try
                fso.CreateTextFile(Application.StartupPath & "\profiles\" & lblProfileName.Text & ".deleted", False, False).Close()
            Catch ex As Exception
            End Try

            Try
                fso.CreateTextFile(Application.StartupPath & "\profiles\" & lblProfileName.Text & ".submitted", False, False).Close()
            Catch ex As Exception
            End Try

            Application.DoEvents()

            Try
                ' Each of the three status files is read as one string and searched later with
                ' InStr. A failed read leaves its string empty, so no row gets that status.
                f = FSOScript.FileSystemObject.OpenTextFile(Application.StartupPath & "\profiles\" & lblProfileName.Text & ".deleted", FSOScript.IOMode.ForReading, True, TriState.False)
                Try
                    strDeleted = f.ReadAll
                Catch ex As Exception
                End Try
                f.Close()
            Catch ex As Exception
            End Try

            Try
                f = FSOScript.FileSystemObject.OpenTextFile(Application.StartupPath & "\profiles\" & lblProfileName.Text & ".submitted", FSOScript.IOMode.ForReading, True, TriState.False)
                Try
                    strSubmitted = f.ReadAll
                Catch ex As Exception
                End Try
                f.Close()
            Catch ex As Exception
            End Try

            Try
                f = FSOScript.FileSystemObject.OpenTextFile(Application.StartupPath & "\profiles\" & lblProfileName.Text & ".failed", FSOScript.IOMode.ForReading, True, TriState.False)
                Try
                    strFailed = f.ReadAll
                Catch ex As Exception
                End Try
                f.Close()
            Catch ex As Exception
            End Try

        End If

        ' Set the datasource for the datagrid control...

        Dim dgts As DataGridTableStyle
        ZENVITECGrid.CGrid.ClearTableStyles(dgDirectories)
        dgts = ZENVITECGrid.CGrid.GetTableStyle(dt)
        ZENVITECGrid.CGrid.ClearTableStyles(dgDirectories)

        ' Define the columns...
        Dim checkedStyle As ZENVITECGrid.CGridCheckBoxStyle
        ' The check column is bound to cCheckbox and takes "N" and "Y" as its two values, matching
        ' the flags Select_PR and Next_Website use.
        checkedStyle = New ZENVITECGrid.CGridCheckBoxStyle("cCheckbox", 60, HorizontalAlignment.Center, False, "Select", String.Empty, "N", "Y", False, String.Empty)
        ZENVITECGrid.CGrid.AddColumn(dgts, checkedStyle)

        Dim cURL As ZENVITECGrid.CGridTextBoxStyle
        cURL = New ZENVITECGrid.CGridTextBoxStyle("cURL", 227, HorizontalAlignment.Left, True, "Website URL", "", "")
        ZENVITECGrid.CGrid.AddColumn(dgts, cURL)

        Dim cPR As ZENVITECGrid.CGridTextBoxStyle
        cPR = New ZENVITECGrid.CGridTextBoxStyle("cPR", 45, HorizontalAlignment.Left, True, "PR", "", "")
        ZENVITECGrid.CGrid.AddColumn(dgts, cPR)

        Dim cPrice As ZENVITECGrid.CGridTextBoxStyle
        cPrice = New ZENVITECGrid.CGridTextBoxStyle("cPrice", 50, HorizontalAlignment.Left, True, "Price", "", "")
        ZENVITECGrid.CGrid.AddColumn(dgts, cPrice)

        Dim cWebsiteType As ZENVITECGrid.CGridTextBoxStyle
        cWebsiteType = New ZENVITECGrid.CGridTextBoxStyle("cType", 90, HorizontalAlignment.Left, True, "Website Type", "", "")
        ZENVITECGrid.CGrid.AddColumn(dgts, cWebsiteType)

        Dim cStatus As ZENVITECGrid.CGridTextBoxStyle
        cStatus = New ZENVITECGrid.CGridTextBoxStyle("cStatus", 100, HorizontalAlignment.Left, True, "Status", "", "")
        ZENVITECGrid.CGrid.AddColumn(dgts, cStatus)

        'Define the table columns
        Try
            ' On the first load these calls create the columns. On later loads the first Add
            ' throws because the columns already exist, and the catch skips the rest.
            dt.Columns.Add("cCheckbox")
            dt.Columns.Add("cURL")
            dt.Columns.Add("cPR")
            dt.Columns.Add("cPrice")
            dt.Columns.Add("cType")
            dt.Columns.Add("cStatus")
        Catch ex As Exception

        End Try

        lines = Split(strAll, vbCrLf)

        For x = 0 To UBound(lines)

            If Not component.Get_Serial() And x = 100 Then Exit For

            lines2 = Split(lines(x), ",")
            ' Pads the split line to seven slots so short lines can still be indexed. An empty
            ' line leaves lines2(1) as Nothing, which compares equal to "", so it is counted as
            ' deleted.
            ReDim Preserve lines2(6)

            ' Field 1 is the URL. A line is skipped if its URL text appears anywhere in the
            ' deleted list, with a case-insensitive substring match.
            If lines2(1) <> "" And InStr(strDeleted, lines2(1), CompareMethod.Text) = 0 Then

                strStatus = ""
                strPaid = ""

                If InStr(strSubmitted, lines2(1), CompareMethod.Text) > 0 Then
                    strStatus = "Successful"
                    s += 1
                End If
                ' Checked after "Successful", so a URL found in both the submitted and failed
                ' files ends up "Failed" and is counted in both totals.
                If InStr(strFailed, lines2(1), CompareMethod.Text) > 0 Then
                    strStatus = "Failed"
                    f2 += 1
                End If
                If InStr(strPaying, lines2(1), CompareMethod.Text) > 0 Then
                    strPaid = "Paid"
                    p += 1
                End If

                ' Array order must match dt's column order. The row starts selected only if its
                ' URL is in none of the submitted, pricing or failed texts. CSV field 0 goes into
                ' the type column and field 2 into the PR column.
                Dim o() As Object = {IIf(InStr(strSubmitted, lines2(1), CompareMethod.Text) = 0 And InStr(strPaying, lines2(1), CompareMethod.Text) = 0 And InStr(strFailed, lines2(1), CompareMethod.Text) = 0, "Y", "N"), lines2(1), lines2(2), strPaid, lines2(0), strStatus}
                ZENVITECGrid.CGrid.AddRowToTable(dt, o)

            Else
                d += 1
            End If

            ' Counts every line read, including blank and deleted ones, so the total-sites label
            ' is not just the number of grid rows.
            z += 1

        Next x

        lblTotalSites.Text = CStr(z)
        lblTotalSuccess.Text = CStr(s)
        lblTotalPaying.Text = CStr(p)
        lblTotalFailed.Text = CStr(f2)
        ' Drops one from the count for the version number on the first line, which has no URL and
        ' is read in demo mode too. For example, 3 deleted sites plus that line give d = 4, and 3 is shown.
        lblTotalDeleted.Text = CStr(d - 1)

        dgts.AlternatingBackColor = Color.LightGoldenrodYellow

        ZENVITECGrid.CGrid.SetGridStyle(dgDirectories, dt, dgts)
        ZENVITECGrid.CGrid.DisableAddNew(dgDirectories, Me)
        frmLoading.Visible = False

    End Sub

    Private Sub btLoadProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btLoadProfile.Click
        frmProfile.Visible = True
        frmProfile.BringToFront()
        frmProfile.TopMost = True
    End Sub

    Private Sub btConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btConfig.Click
        frmConfigure.Visible = True
        frmConfigure.BringToFront()
        frmConfigure.TopMost = True
    End Sub

    Private Sub mnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnExit.Click
        Dim strReply As Windows.Forms.DialogResult = MessageBox.Show("Are you sure you want to exit?", "Confirm Exit", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If strReply = Windows.Forms.DialogResult.Yes Then
            Application.Exit()
        End If
    End Sub

    Private Sub mnLoadProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnLoadProfile.Click
        frmProfile.Visible = True
        frmProfile.BringToFront()
        frmProfile.TopMost = True
    End Sub

    Private Sub mnWebsite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnWebsite.Click
        Dim sAddress As String = "http://www.evbezo.com"
        Process.Start(sAddress)
    End Sub

    Private Sub mnAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnAbout.Click
        frmAbout.Visible = True
        frmAbout.BringToFront()
        frmAbout.TopMost = True
    End Sub

    Private Sub mnRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnRegister.Click
        frmRegister.Visible = True
        frmRegister.BringToFront()
        frmRegister.TopMost = True
    End Sub

    Private Sub CheckForUpdatesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckForUpdatesToolStripMenuItem.Click
        component.Check_Updates(False)
    End Sub

    Private Sub mnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnExport.Click
        frmExport.Visible = True
        frmExport.BringToFront()
        frmExport.TopMost = True
    End Sub

    ''' <summary>
    ''' Passing "Paid" exports rows marked Paid. Any other value exports rows whose status column
    ''' equals it, for example "Successful" or "Failed".
    ''' </summary>
    Public Sub Export_Sites(ByVal strType As String)

        Dim strOutput As String = ""
        Dim fso As New FSOScript.FileSystemObject
        Dim i As Long = 0
        Dim f As FSOScript.TextStream
        Dim strFile As String

        ' The file name includes the type and the profile label, so each profile/type pair has its
        ' own export file.
        strFile = Application.StartupPath & "\profiles\export-" & strType & "-" & lblProfileName.Text & ".csv"

        For i = 0 To dt.Rows.Count - 1
            If dt.Rows.Item(i).Item(3) = "Paid" And strType = "Paid" Then
                ' Output column order is URL, PR, paid marker, type, status, which differs from
                ' the type-URL-PR order of directories.csv.
                strOutput += dt.Rows.Item(i).Item(1) & "," & dt.Rows.Item(i).Item(2) & "," & dt.Rows.Item(i).Item(3) & "," & dt.Rows.Item(i).Item(4) & "," & dt.Rows.Item(i).Item(5) & vbCrLf

            ElseIf dt.Rows.Item(i).Item(5) = strType Then
                strOutput += dt.Rows.Item(i).Item(1) & "," & dt.Rows.Item(i).Item(2) & "," & dt.Rows.Item(i).Item(3) & "," & dt.Rows.Item(i).Item(4) & "," & dt.Rows.Item(i).Item(5) & vbCrLf
            End If
        Next

        ' ForWriting with create set to True makes the file if needed and replaces any earlier
        ' export of the same name.
        f = FSOScript.FileSystemObject.OpenTextFile(strFile, FSOScript.IOMode.ForWriting, True, TriState.False)
        f.Write(strOutput)
        f.Close()

        MsgBox("File saved as " & strFile)

        f = Nothing
        fso = Nothing

    End Sub

End Class
