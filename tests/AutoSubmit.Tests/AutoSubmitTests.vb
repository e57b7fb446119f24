' The forms need an X display (run under xvfb-run) and share the program folder, so the tests
' run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class AutoSubmitTests

    Private ReadOnly dir As String = Application.StartupPath

    ''' <summary>
    ''' The program keeps its files in Application.StartupPath, the folder of the started
    ''' executable. Under the test host that is the SDK's folder, so each test runs again in a
    ''' process started from this test assembly's own folder (not the runner's shadow copy), which Program.Main hands to the same method.
    ''' </summary>
    Private Shared Function InHost(<CallerMemberName> Optional ByVal name As String = "") As Boolean
        Dim exe As String = New Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath
        If Path.GetFullPath(Environment.GetCommandLineArgs()(0)) = exe Then Return False
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & name) With {.UseShellExecute = False, .RedirectStandardError = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        ' A display the X server is slow to hand out under load is asked for once more.
        For attempt As Integer = 1 To 2
            Using p As Process = Process.Start(psi)
                Dim err As String = p.StandardError.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 AndAlso attempt = 1 AndAlso err.Contains("Could not open display") Then
                    Threading.Thread.Sleep(1000)
                    Continue For
                End If
                Assert.True(p.ExitCode = 0, err)
            End Using
            Exit For
        Next
        Return True
    End Function

    Private Sub Put(ByVal name As String, ByVal text As String)
        Directory.CreateDirectory(Path.Combine(dir, "profiles"))
        File.WriteAllText(Path.Combine(dir, name.Replace("\", "/")), text)
    End Sub

    Private Shared Function Ctl(ByVal f As Form, ByVal name As String) As Control
        Return f.Controls.Find(name, True)(0)
    End Function

    ' Answers each message box with the next result (OK once they run out) and records its text.
    Private Shared Function Answer(ByVal seen As List(Of String), ByVal ParamArray results() As DialogResult) As Timer
        Dim q As New Queue(Of DialogResult)(results)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible AndAlso f.DialogResult = DialogResult.None Then
                                       seen.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                       f.DialogResult = If(q.Count > 0, q.Dequeue(), DialogResult.OK)
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ' A list with a deleted site, a submitted one, a failed one, a paid one and two open ones.
    Private Function Loaded(ByVal profile As String) As frmMain
        Put("directories.csv", "3" & vbCrLf & "Website,http://a.example.com/,5" & vbCrLf & "Blog,http://b.example.com/,2" & vbCrLf &
            "Website,http://c.example.com/,4" & vbCrLf & "Articles,http://d.example.com/,7" & vbCrLf &
            "Website,http://e.example.com/,1" & vbCrLf & "Software,http://f.example.com/,6")
        Put("pricing.csv", vbCrLf & "http://d.example.com/,20")
        Put("profiles\" & profile & ".deleted", vbCrLf & "http://f.example.com/")
        Put("profiles\" & profile & ".submitted", vbCrLf & "http://a.example.com/")
        Put("profiles\" & profile & ".failed", vbCrLf & "http://c.example.com/")
        Dim f As New frmMain
        Ctl(f, "lblProfileName").Text = profile
        f.Load_Form_Options()
        Return f
    End Function

    Private Shared Function Rows(ByVal f As frmMain) As String
        Dim dt As DataTable = CType(CType(Ctl(f, "dgDirectories"), DataGrid).DataSource, DataTable)
        Dim s As New List(Of String)
        For Each r As DataRow In dt.Rows
            s.Add(r(0) & " " & r(1).ToString.Substring(7, 1) & " " & r(3) & " " & r(5))
        Next
        Return Join(s.ToArray, "|")
    End Function

    <Fact>
    Public Sub LoadFormOptions_ReadsListAndProfileStatus_AndKeepsStatusFiles()
        If InHost() Then Return
        Dim f As frmMain = Loaded("p1")
        Assert.Equal("N a  Successful|Y b  |N c  Failed|N d Paid |Y e  ", Rows(f))
        Assert.Equal({"7", "1", "1", "1", "1"}, {Ctl(f, "lblTotalSites").Text, Ctl(f, "lblTotalSuccess").Text,
                     Ctl(f, "lblTotalFailed").Text, Ctl(f, "lblTotalPaying").Text, Ctl(f, "lblTotalDeleted").Text})
        ' Loading again ensures the status files exist without emptying them.
        f.Load_Form_Options()
        Assert.Equal(vbCrLf & "http://a.example.com/", File.ReadAllText(Path.Combine(dir, "profiles/p1.submitted")))
        Assert.Equal("N a  Successful|Y b  |N c  Failed|N d Paid |Y e  ", Rows(f))
    End Sub

    <Fact>
    Public Sub LoadFormOptions_NewProfile_CreatesEmptyStatusFiles()
        If InHost() Then Return
        For Each ext As String In {".failed", ".deleted", ".submitted"}
            File.Delete(Path.Combine(dir, "profiles/p2" & ext))
        Next
        Dim f As New frmMain
        Ctl(f, "lblProfileName").Text = "p2"
        Put("directories.csv", "1" & vbCrLf & "Website,http://a.example.com/,5")
        f.Load_Form_Options()
        For Each ext As String In {".failed", ".deleted", ".submitted"}
            Assert.Equal("", File.ReadAllText(Path.Combine(dir, "profiles/p2" & ext)))
            ' The browser form rewrites these files next, so none may be left open.
            FSOScript.FileSystemObject.OpenTextFile(Path.Combine(dir, "profiles/p2" & ext), FSOScript.IOMode.ForWriting, True).Close()
        Next
    End Sub

    <Fact>
    Public Sub ManualSubmit_AfterLoad_OffersFirstRow()
        If InHost() Then Return
        Put("directories.csv", "3" & vbCrLf & "Website,http://a.example.com/,5" & vbCrLf & "Blog,http://b.example.com/,2")
        Dim f As New frmMain
        Ctl(f, "lblProfileName").Text = "p3"
        ' The grid has its window, as on the shown form, when the list is bound to it.
        Assert.NotEqual(IntPtr.Zero, Ctl(f, "dgDirectories").Handle)
        f.Load_Form_Options()
        ' Manual Submit opens the browser on Next_Website(0).
        Assert.Equal("http://a.example.com/", f.Next_Website(0))
    End Sub

    <Fact>
    Public Sub SelectPR_FlagsByPRAndType_NeverDoneOrPaidRows()
        If InHost() Then Return
        Dim f As frmMain = Loaded("p1")
        CType(Ctl(f, "sbPR"), ComboBox).SelectedItem = "1"
        CType(Ctl(f, "sbPRValue"), ComboBox).SelectedItem = "Greater Than"
        CType(Ctl(f, "cbSites"), ComboBox).SelectedItem = "-= All =-"
        f.Select_PR()
        Assert.Equal("N a  Successful|Y b  |N c  Failed|N d Paid |N e  ", Rows(f))
        CType(Ctl(f, "sbPR"), ComboBox).SelectedItem = "ALL"
        CType(Ctl(f, "cbSites"), ComboBox).SelectedItem = "Blog"
        f.Select_PR()
        Assert.Equal("N a  Successful|Y b  |N c  Failed|N d Paid |N e  ", Rows(f))
        CType(Ctl(f, "cbSites"), ComboBox).SelectedItem = "Website"
        f.Select_PR()
        Assert.Equal("N a  Successful|N b  |N c  Failed|N d Paid |Y e  ", Rows(f))
    End Sub

    <Fact>
    Public Sub ExportSites_WritesSuccessfulFailedAndPaidLists()
        If InHost() Then Return
        Dim f As frmMain = Loaded("p1")
        Dim seen As New List(Of String)
        Using Answer(seen)
            For Each t As String In {"Successful", "Failed", "Paid"}
                f.Export_Sites(t)
            Next
        End Using
        Assert.Equal("http://a.example.com/,5,,Website,Successful" & vbCrLf, File.ReadAllText(Path.Combine(dir, "profiles/export-Successful-p1.csv")))
        Assert.Equal("http://c.example.com/,4,,Website,Failed" & vbCrLf, File.ReadAllText(Path.Combine(dir, "profiles/export-Failed-p1.csv")))
        Assert.Equal("http://d.example.com/,7,Paid,Articles," & vbCrLf, File.ReadAllText(Path.Combine(dir, "profiles/export-Paid-p1.csv")))
        Assert.Equal(3, seen.Count)
    End Sub

    <Fact>
    Public Sub RemoveSubmission_DropsOnlyExactEntry()
        If InHost() Then Return
        ' The browser form names the status files after the main form's label, here its default text.
        Put("profiles\No Profile Loaded.submitted", vbCrLf & "http://a.example.com/" & vbCrLf & "http://a.example.com/x/")
        Dim b As New frmBrowser
        Ctl(b, "txtURL").Text = "http://a.example.com/"
        b.Remove_Submission_Successful()
        Assert.Equal(vbCrLf & "http://a.example.com/x/", File.ReadAllText(Path.Combine(dir, "profiles/No Profile Loaded.submitted")))
    End Sub

    <Fact>
    Public Sub CheckUpdates_InstallsNewerListFromStandIn_ThenReportsNone()
        If InHost() Then Return
        Dim served As String = Path.Combine(dir, "served.csv")
        File.WriteAllText(served, "4" & vbCrLf & "Blog,http://z.example.com/,3")
        Put("directories.csv", "3" & vbCrLf & "Website,http://a.example.com/,5")
        Dim port As Integer = 18765
        Dim root As String = dir
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root)
        Loop
        Dim p As Process = Process.Start(New ProcessStartInfo("python3", String.Format("""{0}"" --port {1} --file ""{2}""", Path.Combine(root, "stubs/updateserver/updateserver.py"), port, served)) With {.UseShellExecute = False})
        Dim saved As IWebProxy = WebRequest.DefaultWebProxy
        Try
            ' The request for the update host goes to the stand-in as its proxy.
            WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
            For i As Integer = 1 To 50
                Try
                    Using New Sockets.TcpClient("127.0.0.1", port)
                    End Using
                    Exit For
                Catch ex As Sockets.SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            Dim seen As New List(Of String)
            Using Answer(seen, DialogResult.Yes)
                Dim c As New clsFunctions
                c.Check_Updates(False)
                Assert.Equal("4" & vbCrLf & "Blog,http://z.example.com/,3", File.ReadAllText(Path.Combine(dir, "directories.csv")))
                c.Check_Updates(False)
            End Using
            Assert.Equal({"Do you wish to install the latest update?", "Update installed successfully", "There currently isn't a new version available"}, seen.ToArray)
        Finally
            WebRequest.DefaultWebProxy = saved
            p.Kill()
        End Try
    End Sub

End Class

Public Module Program
    Public Function Main(ByVal args() As String) As Integer
        Try
            GetType(AutoSubmitTests).GetMethod(args(0)).Invoke(New AutoSubmitTests, Nothing)
            Return 0
        Catch ex As TargetInvocationException
            Console.Error.WriteLine(ex.InnerException)
            Return 1
        End Try
    End Function
End Module
