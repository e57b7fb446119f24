''' <summary>Rules of the upgrade that need no database.</summary>
Public Class RulesTests

    ''' <summary>
    ''' xUnit makes a new RulesTests instance for each test, so each test gets its own frmMain.
    ''' </summary>
    Private ReadOnly form As New frmMain

    <Fact>
    Public Sub Tokens_BecomeNumberedLabelsAndAssignments()
        ' The last line holds an unterminated [[SiteMenu2] and an unknown [[Unknown]] token; both
        ' must pass through unchanged.
        Dim html = "<div>[[SiteMenu1]]</div>" & vbCrLf & "[[SiteMenu2]] [[TitleBar]]" & vbCrLf & "[[SiteMenu2] [[Unknown]]"
        ' True asks for the markup form of the replacements and False for the code form.
        Dim markup = form.Replace_Functions(html, True, "")
        Dim code = form.Replace_Functions(html, False, "")

        ' Labels are numbered by order of appearance across the whole text, SiteMenu1 → 1,
        ' SiteMenu2 → 2, TitleBar → 3, and the ID is "id" plus the token name plus that counter.
        Assert.Contains("<div><asp:Label ID=""idSiteMenu11"" runat=""server""></asp:Label></div>", markup)
        Assert.Contains("<asp:Label ID=""idSiteMenu22"" runat=""server""></asp:Label> <asp:Label ID=""idTitleBar3"" runat=""server""></asp:Label>", markup)
        Assert.Contains("[[SiteMenu2] [[Unknown]]", markup)
        ' The code form has one vbCrLf-ended assignment per replaced token and nothing for the
        ' text left alone; the digit in SiteMenuN becomes the first argument of REP_Site_Menu.
        Assert.Equal("CType(Page.Master, clsMasterFile).functInsert(idSiteMenu11) = CLayout.REP_Site_Menu(1, iModuleID)" & vbCrLf &
                     "CType(Page.Master, clsMasterFile).functInsert(idSiteMenu22) = CLayout.REP_Site_Menu(2, iModuleID)" & vbCrLf &
                     "CType(Page.Master, clsMasterFile).functInsert(idTitleBar3) = CLayout.REP_Title_Bar(iModuleID, OverwriteTitle)" & vbCrLf, code)
    End Sub

    <Fact>
    Public Sub MasterPage_WrapsMarkupAndCode()
        Dim aspx = form.GetMasterASPX("[[SiteLogo]]", "blue", "")
        Dim vb = form.GetMasterVB("[[SiteLogo]]", "")

        Assert.StartsWith("<%@ Master Language=""VB"" CodeFile=""template.master.vb"" Inherits=""clsMasterFile"" %>", aspx)
        Assert.Contains("href=""skins/blue/styles/layout.css""", aspx)
        ' The token's label is followed by a blank line and then the content placeholder.
        Assert.Contains("<asp:Label ID=""idSiteLogo1"" runat=""server""></asp:Label>" & vbCrLf & vbCrLf & "<asp:contentplaceholder id=""SiteContent""", aspx)
        Assert.StartsWith("Partial Class clsMasterFile", vb)
        ' Assignments in the code file are indented by two tabs.
        Assert.Contains(vbTab & vbTab & "CType(Page.Master, clsMasterFile).functInsert(idSiteLogo1) = CLayout.REP_Site_Logo" & vbCrLf, vb)
        Assert.Contains("Dim CLayout As New JalveTec.clsTemplate", vb)
    End Sub

    <Fact>
    Public Sub ConnectionParts_LoseTheirKeyNames()
        ' Only the value after '=' is kept, with the key matched in any case; a trailing ';' is
        ' dropped and spaces inside the value stay.
        Assert.Equal("portal", form.Replace_DBInfo("Database=portal"))
        Assert.Equal("127.0.0.1,1433", form.Replace_DBInfo("SERVER=127.0.0.1,1433;"))
        Assert.Equal("sa", form.Replace_DBInfo("User ID=sa"))
        Assert.Equal("p w", form.Replace_DBInfo("password=p w"))
    End Sub

    <Fact>
    Public Sub ParseXML_TakesTextBetweenTagsOrEmpty()
        ' Tag names match regardless of case, closing tag included; a missing tag or a missing
        ' closing tag gives "".
        Assert.Equal("blue", form.ParseXML("WebsiteLayout", "<module993><websitelayout>blue</WEBSITELAYOUT></module993>"))
        Assert.Equal("", form.ParseXML("WebsiteLayout", "<Other>blue</Other>"))
        Assert.Equal("", form.ParseXML("WebsiteLayout", "<WebsiteLayout>blue"))
        ' Each single quote is doubled.
        Assert.Equal("O''Neil''s", form.FixWord("O'Neil's"))
    End Sub

    <Fact>
    Public Sub OpenTextFile_CreatesOnlyWhenAsked()
        Dim missing = Path.Combine(Path.GetTempPath(), "upd9714-" & Guid.NewGuid().ToString("N") & ".txt")
        ' With create False, a missing file throws even when opened for writing; opened for
        ' reading with create True, the file is created empty.
        Assert.Throws(Of FileNotFoundException)(Function() FileSystemObject.OpenTextFile(missing, IOMode.ForWriting, False))
        Dim ts = FileSystemObject.OpenTextFile(missing, IOMode.ForReading, True)
        Assert.Equal("", ts.ReadAll())
        ts.Close()
        System.IO.File.Delete(missing)
    End Sub

    <Fact>
    Public Sub CreateTextFile_OverwritesUnlessTold()
        Dim name = Path.Combine(Path.GetTempPath(), "upd9714-" & Guid.NewGuid().ToString("N") & ".txt")
        System.IO.File.WriteAllText(name, "old")
        Dim fso As New FileSystemObject
        ' With overwrite False, an existing file gives Nothing and keeps its content; the call
        ' without that argument empties the file.
        Assert.Null(fso.CreateTextFile(name, False))
        Assert.Equal("old", System.IO.File.ReadAllText(name))
        fso.CreateTextFile(name).Close()
        Assert.Equal("", System.IO.File.ReadAllText(name))
        System.IO.File.Delete(name)
    End Sub

    <Fact>
    Public Sub CopyFile_OverwritesAndReportsAMissingSource()
        Dim name = Path.Combine(Path.GetTempPath(), "upd9714-" & Guid.NewGuid().ToString("N"))
        System.IO.File.WriteAllText(name & ".new", "new")
        System.IO.File.WriteAllText(name & ".txt", "old")
        ' An existing destination is replaced, and a missing source throws FileNotFoundException.
        FileSystemObject.CopyFile(name & ".new", name & ".txt")
        Assert.Equal("new", System.IO.File.ReadAllText(name & ".txt"))
        Assert.Throws(Of FileNotFoundException)(Sub() FileSystemObject.CopyFile(name & ".gone", name & ".txt"))
        System.IO.File.Delete(name & ".new")
        System.IO.File.Delete(name & ".txt")
    End Sub
End Class
