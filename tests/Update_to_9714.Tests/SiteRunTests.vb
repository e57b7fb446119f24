''' <summary>Load_Site_Info on a site folder made here, against the SQL Server stand-in. The code joins
''' paths with "\": run with MONO_IOMAP=all, or it never finds web.config and loops forever.</summary>
Public Class SiteRunTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance, including the one made inside the ALLASP test, starts its own server; two
    ''' instances alive at once get different ports and so separate data.
    ''' </summary>
    Private ReadOnly server As New SqlServerStub
    Private ReadOnly site As String = Path.Combine(Path.GetTempPath(), "upd9714-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' The cache folder has a subfolder, so the upgrade has to delete it recursively for the
        ' check to pass.
        Directory.CreateDirectory(Path.Combine(site, "attachments/cache/old"))
        Directory.CreateDirectory(Path.Combine(site, "portals/2"))
        Directory.CreateDirectory(Path.Combine(site, "portals/temp"))
        ' Both skins get a header with a logo token, an ad for the Top Banner zone and an ad for a
        ' zone not in TargetZones, plus a footer and a menu page whose text names the skin, so
        ' each copy can be traced back to its skin.
        For Each skin In {"default", "blue"}
            Directory.CreateDirectory(Path.Combine(site, "skins", skin, "layout"))
            System.IO.File.WriteAllText(Path.Combine(site, "skins", skin, "layout/header.html"), "<p>" & skin & "</p>[[SiteLogo]]" & vbCrLf & "[[Ads|Top Banner]] [[Ads|Gone]]")
            System.IO.File.WriteAllText(Path.Combine(site, "skins", skin, "layout/footer.html"), "[[SiteStats]]")
            System.IO.File.WriteAllText(Path.Combine(site, "skins", skin, "layout/menu1.html"), skin & " menu")
        Next
        ' The value must end in " /> and the parts come in the order database, server, user, password.
        System.IO.File.WriteAllText(Path.Combine(site, "web.config"),
            "<appSettings>" & vbCrLf &
            "  <add key=""CONNECTION_STRING"" value=""Database=portal;Server=" & server.Address & ";User ID=sa;Password=x"" />" & vbCrLf &
            "  <add key=""SkinsDir"" value=""" & site & "/skins/""/>" & vbCrLf &
            "  <add key=""PortalsDir"" value=""" & site & "/portals/"" />" & vbCrLf & "</appSettings>")
        ' Category 1's keys ('1,5', '|1|,5', NULL) still need wrapping, while category 2 is
        ' already wrapped. The SETUP script and portal 3's settings both name blue, and
        ' TargetZones maps module 2 to Top Banner.
        Sql("CREATE TABLE Categories (CatID int, CategoryName nvarchar(50), AccessKeys nvarchar(50), WriteKeys nvarchar(50), ManageKeys nvarchar(50))",
            "CREATE TABLE Scripts (ScriptType nvarchar(20), ModuleIDs nvarchar(50), PortalIDs nvarchar(50), UserID int, CatIDs nvarchar(50), ScriptText ntext)",
            "CREATE TABLE PortalScripts (PortalID int, ScriptType nvarchar(20), ScriptText ntext)",
            "CREATE TABLE TargetZones (ModuleID int, ZoneName nvarchar(50))",
            "INSERT INTO Categories VALUES (1, 'News', '1,5', '|1|,5', NULL)",
            "INSERT INTO Categories VALUES (2, 'Chat', '|1|', '|1|', '|1|')",
            "INSERT INTO Scripts VALUES ('SETUP', '|0|', '|0|', 0, '|0|', '<MODULE993><WebsiteLayout>blue</WebsiteLayout></MODULE993>')",
            "INSERT INTO PortalScripts VALUES (3, 'SETTINGS', '<WEBSITELAYOUT>blue</WEBSITELAYOUT>')",
            "INSERT INTO TargetZones VALUES (2, 'Top Banner')")
    End Sub

    ''' <summary>
    ''' Runs the statements on one connection and returns every row as its fields joined by ';' and
    ''' ended by a line feed; statements that return no rows add nothing, and NULL prints as empty.
    ''' </summary>
    Private Function Sql(ParamArray statements() As String) As String
        Dim rows = ""
        Using conn As New SqlConnection(server.ConnectionString())
            conn.Open()
            For Each s In statements
                Using reader = New SqlCommand(s, conn).ExecuteReader()
                    While reader.Read()
                        For i = 0 To reader.FieldCount - 1
                            rows &= reader(i).ToString() & If(i < reader.FieldCount - 1, ";", vbLf)
                        Next
                    End While
                End Using
            Next
        End Using
        Return rows
    End Function

    <Fact>
    Public Sub Upgrade_WrapsKeysOnceAndWritesEverySkinsMasterPage()
        Dim form As New frmMain
        Run(form)

        Assert.False(Directory.Exists(Path.Combine(site, "attachments/cache")))
        ' '1,5' became |1|,|5|, '|1|,5' became |1|,|5| without wrapping |1| twice, and NULL became
        ' ||; category 2 is unchanged.
        Assert.Equal("1;|1|,|5|;|1|,|5|;||" & vbLf & "2;|1|;|1|;|1|" & vbLf, Sql("SELECT CatID, AccessKeys, WriteKeys, ManageKeys FROM Categories ORDER BY CatID"))
        Dim root = System.IO.File.ReadAllText(Path.Combine(site, "skins/template.master"))
        ' The root master page uses blue, the skin named in the database, and its header tokens
        ' are replaced.
        Assert.Contains("<p>blue</p><asp:Label ID=""idSiteLogo1"" runat=""server""></asp:Label>", root)
        ' The zone that exists became label 2, with its name in Text; the Gone ad has no zone and
        ' stays as text.
        Assert.Contains("<asp:Label ID=""idTopBanner2"" runat=""server"" Text=""Top Banner""></asp:Label> [[Ads|Gone]]", root)
        Assert.Contains("functInsert(idTopBanner2) = CLayout.REP_Ad_Server(idTopBanner2.Text, iModuleID)", System.IO.File.ReadAllText(Path.Combine(site, "skins/template.master.vb")))
        ' The chosen skin's menu page is copied up into the skins folder.
        Assert.Equal("blue menu", System.IO.File.ReadAllText(Path.Combine(site, "skins/menu1.html")))
        ' Portal 2 has no settings row, so it takes the default skin; temp gets a template only.
        Assert.Contains("<p>default</p>", System.IO.File.ReadAllText(Path.Combine(site, "portals/2/skins/template.master")))
        ' Portal 2's menu and layout files come from the default skin and are copied under the
        ' portal's own skins folder.
        Assert.Equal("default menu", System.IO.File.ReadAllText(Path.Combine(site, "portals/2/skins/menu1.html")))
        Assert.True(System.IO.File.Exists(Path.Combine(site, "portals/2/skins/default/layout/header.html")))
        Assert.True(System.IO.File.Exists(Path.Combine(site, "portals/temp/skins/template.master.vb")))

        ' This change touches no key column, so the check below shows that a second run wraps
        ' nothing again.
        Sql("UPDATE Categories SET CategoryName='Twice' WHERE CatID=1")
        ' A second run copies the skins' menus over those the first run left.
        System.IO.File.WriteAllText(Path.Combine(site, "skins/blue/layout/menu1.html"), "new blue menu")
        System.IO.File.WriteAllText(Path.Combine(site, "skins/default/layout/menu1.html"), "new default menu")
        Run(form)
        Assert.Equal("1;|1|,|5|;|1|,|5|;||" & vbLf & "2;|1|;|1|;|1|" & vbLf, Sql("SELECT CatID, AccessKeys, WriteKeys, ManageKeys FROM Categories ORDER BY CatID"))
        Assert.Equal("new blue menu", System.IO.File.ReadAllText(Path.Combine(site, "skins/menu1.html")))
        Assert.Equal("new default menu", System.IO.File.ReadAllText(Path.Combine(site, "portals/2/skins/menu1.html")))
    End Sub

    <Fact>
    Public Sub AllAsp_UpgradesEachSiteWithWebConfigUnderInetPub_InReadmesLayout()
        ' Two sites on their own databases and a folder without web.config, linked as README lays
        ' them out in the working folder.
        Using other As New SiteRunTests
            ' The ALLASP run is started with the current directory set to this folder, and it
            ' holds a C:/InetPub tree.
            Dim work = site & "-work"
            ' bare has no web.config, so the run must pass over it.
            Directory.CreateDirectory(Path.Combine(work, "C:/InetPub/bare"))
            ' The link names contain literal backslashes, so on Unix a path the program builds
            ' with "\" finds a name that is exactly that string.
            Link("C:/InetPub", work & "/C:\InetPub\")
            For Each s In {site, other.site}
                ' Each site, this one and the other instance's, is linked under InetPub by its
                ' folder name, and its web.config and cache are also reachable by backslash paths.
                Dim n = work & "/C:/InetPub/" & Path.GetFileName(s)
                Link(s, n)
                Link(s & "/web.config", n & "\web.config")
                Link(s & "/attachments/cache", n & "\attachments\cache\")
            Next
            Dim said As String = Nothing
            Dim saved = Environment.CurrentDirectory
            Environment.CurrentDirectory = work
            Try
                ' PressStart runs on a pool thread and must finish within 60 seconds; said
                ' receives the message box text.
                Assert.True(Threading.Tasks.Task.Run(Sub() said = PressStart("ALLASP")).Wait(60000), "ALLASP did not finish")
            Finally
                Environment.CurrentDirectory = saved
                ' rm -rf removes the links without following them, so the sites themselves survive
                ' for the checks below.
                Process.Start("rm", "-rf " & work).WaitForExit()
            End Try
            ' Each site must end up in the same state that a single Load_Site_Info run leaves.
            Assert.Equal("Done", said)
            For Each t In {Me, other}
                Assert.False(Directory.Exists(Path.Combine(t.site, "attachments/cache")))
                Assert.Equal("1;|1|,|5|;|1|,|5|;||" & vbLf & "2;|1|;|1|;|1|" & vbLf, t.Sql("SELECT CatID, AccessKeys, WriteKeys, ManageKeys FROM Categories ORDER BY CatID"))
                Assert.Contains("<p>blue</p>", System.IO.File.ReadAllText(Path.Combine(t.site, "skins/template.master")))
                Assert.Equal("blue menu", System.IO.File.ReadAllText(Path.Combine(t.site, "skins/menu1.html")))
                Assert.Equal("default menu", System.IO.File.ReadAllText(Path.Combine(t.site, "portals/2/skins/menu1.html")))
            Next
        End Using
    End Sub

    Private Shared Sub Link(target As String, name As String)
        ' Mono splits the arguments as a shell does: quoted so that "\" stays in the name.
        Process.Start(New ProcessStartInfo("ln", "-s '" & target & "' '" & name & "'") With {.UseShellExecute = False}).WaitForExit()
    End Sub

    ' Types into the window and presses Start as a user does; returns what the message box said.
    Private Shared Function PressStart(text As String) As String
        ' A new form is shown so that its controls and message boxes work; txtDirectory and
        ' btStart are looked up by name.
        Dim form As New frmMain
        form.Show()
        form.Controls("txtDirectory").Text = text
        Dim said As String = Nothing
        ' The message box runs its own modal loop, so this timer still ticks while PerformClick
        ' waits. Every 50 ms it looks for a visible MessageBoxForm, reads its non-public
        ' msgbox_text field and closes it with OK.
        Dim answer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler answer.Tick, Sub()
                                    For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms
                                        If f.GetType().Name = "MessageBoxForm" AndAlso f.Visible Then
                                            said = CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                                            f.DialogResult = Windows.Forms.DialogResult.OK
                                            Exit For
                                        End If
                                    Next
                                End Sub
        answer.Start()
        ' Returns only after the click handler, including the run and its message box, has
        ' finished.
        CType(form.Controls("btStart"), Windows.Forms.Button).PerformClick()
        answer.Dispose()
        form.Close()
        ' This is Nothing if no message box appeared.
        Return said
    End Function

    Private Sub Run(form As frmMain)
        ' The 60-second limit makes a run that never ends fail the test instead of hanging it.
        Assert.True(Threading.Tasks.Task.Run(Sub() form.Load_Site_Info(site)).Wait(60000), "Load_Site_Info did not finish")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops this instance's server; the site folder is removed after it.
        server.Dispose()
        Directory.Delete(site, True)
    End Sub
End Class
