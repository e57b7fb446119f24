''' <summary>The site administration tools under /cwadmin/ as the install's admin uses them.</summary>
Public Class SiteAdminTests
    Implements IClassFixture(Of PortalSite)

    Private ReadOnly site As PortalSite

    Public Sub New(ByVal fixture As PortalSite)
        site = fixture
    End Sub

    ''' <summary>
    ''' Posts the admin credentials on a fresh browser and requires a 302 before returning it. Any
    ''' test that starts with Admin() therefore fails here if the login is not redirected, and all
    ''' later requests go through this same browser.
    ''' </summary>
    Private Function Admin() As Browser
        Dim b As New Browser(site)
        b.Post("login.aspx?DoAction=Validate", "Username=admin&Password=Secret1")
        Assert.Equal(302, b.Status)
        Return b
    End Function

    ''' <summary>
    ''' The extra text is appended to the form body unchanged, so callers must begin it with
    ''' "&amp;", as the newsletter test does with "&amp;&lt;letterId&gt;=1". The first and last
    ''' names are filled in for every member, and the first name is always the username.
    ''' </summary>
    Private Sub SignUp(ByVal user As String, ByVal email As String, Optional ByVal extra As String = "")
        Call New Browser(site).Post("signup.aspx?DoAction=SaveSignup", "Username=" & user & "&Password=Pass1&PasswordRe=Pass1&FirstName=" & user & "&LastName=L&EmailAddress=" & email & extra)
        ' Requires exactly one Members row with the username, so the helper fails if the signup
        ' made no row, or if the name already existed or was stored twice. Because all tests in
        ' the class share one fixture, each test signs up names that no other test uses.
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM Members WHERE Username='" & user & "'")))
    End Sub

    <Fact>
    Public Sub MemberErrorsListsBadAccountsAndDeletesTheTickedOnes()
        ' "evemail" has no "@", so eve supplies the invalid-address section.
        SignUp("eve", "evemail")
        SignUp("finn", "finn@example.com")
        SignUp("gus", "gus@example.com")
        ' The duplicate is written straight into the table after signup, so the duplicate-address
        ' section does not depend on whether signup.aspx accepts a repeated address.
        site.Scalar("UPDATE Members SET EmailAddress='finn@example.com' WHERE Username='gus'")
        Dim b As Browser = Admin()
        Dim html As String = b.Get("cwadmin/admmembererrors.aspx")
        Assert.Contains("Members with an Invalid Email Address", html)
        Assert.Contains("Members with a Duplicate Email Addresses", html)
        Dim eve As String = CStr(site.Scalar("SELECT UserID FROM Members WHERE Username='eve'"))
        ' A wrong id deletes nobody; the ticked account is deleted and leaves the list.
        b.Post("cwadmin/admmembererrors.aspx?DoAction=MemberErrorsDelete&PortalID=0", "UserID=00000000-0000-0000-0000-000000000000")
        ' Counts deleted members across the whole table, not just eve, so any deletion caused by
        ' the previous post fails here before eve's real id is sent.
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Members WHERE Deleted='1'")))
        html = b.Post("cwadmin/admmembererrors.aspx?DoAction=MemberErrorsDelete&PortalID=0", "UserID=" & eve)
        Assert.True(CBool(site.Scalar("SELECT Deleted FROM Members WHERE Username='eve'")))
        ' eve was the only invalid address, so deleting her removes the whole invalid section. The
        ' finn/gus duplicate stays listed in the page returned by the same post.
        Assert.DoesNotContain("Members with an Invalid Email Address", html)
        Assert.Contains("finn@example.com", html)
    End Sub

    <Fact>
    Public Sub ModuleStatsShowTheBoxesTheAdminChose()
        Dim b As Browser = Admin()
        ' The tree's Module Stats page links the form that picks its boxes.
        Dim html As String = b.Follow(b.Get("cwadmin/admmodulestats.aspx?DoAction=ModuleStats&PortalID=0"), "Customize")
        ' The Customize form reached from the stats page offers [[advertising]] as a box value,
        ' but the save below does not choose it.
        Assert.Contains("value=""[[advertising]]""", html)
        ' The Field3 dropdown is a separate request, and it must offer [[members]] through its
        ' assign() call; &#39; is the HTML-encoded apostrophe around the argument.
        Assert.Contains("assign(&#39;[[members]]&#39;)", b.Get("cwadmin/admmodulestats.aspx?DoAction=Dropdown&TopMenu=False&Field=Field3"))
        ' An unknown box name draws nothing.
        b.Submit(html, "frmCustom", New Dictionary(Of String, String) From {{"Field1", "[[members]]"}, {"Field2", "[[polls]]"}, {"Field3", "[[nothing]]"}, {"Field4", ""}, {"Field5", ""}, {"Field6", ""}, {"Field7", ""}, {"Field8", ""}})
        ' The chosen boxes are stored in the ADMMAIN Scripts row as one element per field, so the
        ' Field2 choice appears as <FIELD2>[[polls]]</FIELD2>.
        Assert.Contains("<FIELD2>[[polls]]</FIELD2>", CStr(site.Scalar("SELECT ScriptText FROM Scripts WHERE ScriptType='ADMMAIN'")))
        html = b.Get("cwadmin/admmodulestats.aspx?DoAction=ModuleStats&PortalID=0")
        Assert.Contains("<b>Polls</b>", html)
        ' Advertising was offered on the form but left out of the save, so its box must not be
        ' drawn.
        Assert.DoesNotContain("<b>Advertising</b>", html)
        ' The Total Users cell must equal the count of members with Deleted='0' at the moment of
        ' the check. Members deleted by other tests in the class are not counted, and the pattern
        ' allows attributes on the value's td.
        Assert.Matches("Total Users</td><td[^>]*>" & CInt(site.Scalar("SELECT COUNT(*) FROM Members WHERE Deleted='0'")) & "<", html)
    End Sub

    <Fact>
    Public Sub NewsletterIsSavedJoinedAndSentThroughTheMailServer()
        Dim b As Browser = Admin()
        For Each name As String In {"Garden News", "Walnut Weekly"}
            ' An empty LetterID makes each post add a letter. Sel1 and PortalIDs are pipe-wrapped
            ' id lists, the same comma-joined form the reports test uses for AccessKeys.
            b.Post("cwadmin/admnewsletters.aspx?DoAction=NewsletterSave&PortalID=0", "LetterID=&NewsletName=" & name & "&Description=About&Sel1=|1|,|4|&PortalIDs=|0|")
        Next
        ' The letter's id doubles as the name of the signup form field that subscribes a member to
        ' it, which is what the two SignUp calls below send.
        Dim id As String = CStr(site.Scalar("SELECT LetterID FROM Newsletters WHERE NewsletName='Garden News'"))
        Assert.Contains("Walnut Weekly", b.Get("cwadmin/admnewsletters.aspx"))
        SignUp("hana", "hana@example.com", "&" & id & "=1")
        SignUp("ivo", "ivo@example.com", "&" & id & "=1")
        ' The newsletters admin links the send form, which goes through the upload page, which hands its fields on to the
        ' send, to the portal the form offers first (the site's own; the letter's members are the site's).
        Dim form As String = b.Follow(b.Get("cwadmin/admnewsletters.aspx?PortalID=0"), "Send Newsletter")
        ' The letter is chosen by its id with an "LTR:" prefix. The body carries a [[FirstName]]
        ' placeholder so that the check on the mail below can see it filled in per member.
        Dim upload As String = b.Submit(form, "frmNewsletter", New Dictionary(Of String, String) From {{"LetterID", "LTR:" & id}, {"Subject", "Spring planting"}, {"NewsletBody", "Dear [[FirstName]], plant walnuts now."}})
        ' The upload form is submitted with no changed fields, so only the values it was handed by
        ' the send form go on to the send.
        Dim html As String = b.Submit(upload, "frmUpload", New Dictionary(Of String, String))
        ' Two were sent because hana and ivo are the only members who subscribed to this letter.
        Assert.Contains("2 newsletters sent successful", html)
        Dim mails As New List(Of String)
        ' The mail folder is shared by every test using this fixture, so only files containing
        ' this letter's subject are kept.
        For Each f As String In Directory.GetFiles(Path.Combine(site.WorkDir, "run", "mail"))
            If File.ReadAllText(f).Contains("Spring planting") Then mails.Add(File.ReadAllText(f))
        Next
        Assert.Equal(2, mails.Count)
        ' SignUp sets FirstName to the username, so ivo's mail must read "Dear ivo," after the
        ' placeholder is replaced. This checks that each mail is personalised for its recipient,
        ' not merely that two were written.
        Assert.Contains(mails, Function(m) m.Contains("<ivo@example.com>") AndAlso m.Contains("Dear ivo,"))
        ' The letter's page lists its members by name and what was sent; a wrong id shows no letter.
        html = b.Get("cwadmin/admnewsletters.aspx?LetterID=" & id & "&DoAction=NewsletterModify")
        Assert.Contains(">hana</td>", html)
        ' The send above recorded one NewslettersSent row for this letter; its SentID must be
        ' linked from the letter's page and opens the sent text.
        Dim sent As String = CStr(site.Scalar("SELECT SentID FROM NewslettersSent WHERE LetterID='" & id & "'"))
        Assert.Contains("SentID=" & sent, html)
        Assert.Contains("Spring planting", b.Get("cwadmin/admnewsletters.aspx?SentID=" & sent & "&DoAction=ViewLetter"))
        Assert.Contains("Invalid Newsletter", b.Get("cwadmin/admnewsletters.aspx?SentID=1&DoAction=ViewLetter"))
        ' Deleting a member from the letter, then the other letter.
        Dim nuser As String = CStr(site.Scalar("SELECT NUserID FROM NewslettersUsers WHERE EmailAddress='hana@example.com'"))
        Assert.DoesNotContain("hana@example.com", b.Post("cwadmin/admnewsletters.aspx?LetterID=" & id, "DoAction=DeleteMembers&UserID=" & nuser))
        ' LetterID and DoAction are sent in the body while PortalID stays in the query string, and
        ' the page returned by the delete must still list the other letter.
        html = b.Post("cwadmin/admnewsletters.aspx?PortalID=0", "DoAction=DeleteNewsletters&LetterID=" & CStr(site.Scalar("SELECT LetterID FROM Newsletters WHERE NewsletName='Walnut Weekly'")))
        Assert.DoesNotContain("Walnut Weekly", html)
        Assert.Contains("Garden News", html)
    End Sub

    <Fact>
    Public Sub PointsAreSavedPerAction()
        Dim b As Browser = Admin()
        Dim html As String = b.Get("cwadmin/admpoints.aspx")
        ' The form is submitted by a javascript link rather than a submit button; Submit works
        ' from the form's fields, so this only checks that the link is drawn.
        Assert.Contains("javascript:document.frmPoints.submit()", html)
        ' Non-numeric input is reduced to a number: "12pts" is stored as 12 and "abc" as 0, as the
        ' two checks below show. "5" is used to confirm the saved value is drawn back into the
        ' form.
        b.Submit(html, "frmPoints", New Dictionary(Of String, String) From {{"PostViewArticle", "5"}, {"GetViewArticle", "12pts"}, {"GetClass2", "abc"}})
        Assert.Equal(302, b.Status)
        ' The saved points live in the POINTS Scripts row as one element per action name.
        Dim points As String = CStr(site.Scalar("SELECT ScriptText FROM Scripts WHERE ScriptType='POINTS'"))
        Assert.Contains("<GetViewArticle>12</GetViewArticle>", points)
        Assert.Contains("<GetClass2>0</GetClass2>", points)
        Assert.Contains("name=""PostViewArticle"" id=""PostViewArticle"" value=""5""", b.Get("cwadmin/admpoints.aspx"))
    End Sub

    <Fact>
    Public Sub ReportsRunTheSqlTheAdminSaved()
        Dim b As Browser = Admin()
        ' The tree's Custom Reports page links the report form and the list of saved reports.
        Dim form As String = b.Follow(b.Get("cwadmin/admreports.aspx?PortalID=0"), "Add Report")
        ' Takes the canned SQL from the "List All Members" option's value attribute and
        ' HTML-decodes it, since attribute text comes back encoded and would otherwise be saved
        ' with entities in it.
        Dim canned As String = WebUtility.HtmlDecode(Regex.Match(form, "<option value=""([^""]*)"">List All Members").Groups(1).Value)
        ' Only one header is given for two body columns; the Print check below expects the report
        ' to open with that single "User" header cell.
        b.Submit(form, "frmReports", New Dictionary(Of String, String) From {{"ReportTitle", "All members"}, {"SqlStatement", canned}, {"Head1", "User"}, {"Body1", "Username"}, {"Body2", "AccessKeys"}})
        ' The same form page is submitted a second time, so each submission adds a report rather
        ' than editing the first.
        Dim html As String = b.Submit(form, "frmReports", New Dictionary(Of String, String) From {{"ReportTitle", "Letters"}, {"SqlStatement", "SELECT Username,EmailAddress FROM Members WHERE Username='admin'"}, {"Head1", "Name"}, {"Body1", "Username"}, {"Body2", "EmailAddress"}})
        Assert.Contains("Letters", html)
        Assert.Contains("All members", b.Follow(b.Get("cwadmin/admreports.aspx?PortalID=0"), "Manage Reports"))
        ' Reports are stored in Scripts with their title as Description, which is how both report
        ' ids are found.
        Dim members As String = CStr(site.Scalar("SELECT ID FROM Scripts WHERE Description='All members'"))
        html = b.Post("cwadmin/admreports.aspx", "DoAction=Print&ScriptID=" & members)
        Assert.StartsWith("<table width=""640""><tr><td valign=""top"">User</td>", html)
        ' The AccessKeys column is rendered as group names, each followed by <br/>, rather than as
        ' the raw pipe-wrapped ids.
        Assert.Contains("Administrators<br/>", html)
        html = b.Post("cwadmin/admreports.aspx", "DoAction=Export&ScriptID=" & CStr(site.Scalar("SELECT ID FROM Scripts WHERE Description='Letters'")))
        Assert.Equal("Name,admin,admin@example.com," & vbCrLf, html.Replace(vbCrLf & "admin", "admin"))
        Assert.Contains("No valid report found", b.Post("cwadmin/admreports.aspx", "DoAction=Print&ScriptID=0"))
        ' Only SELECT statements are accepted for the field picker, so a DELETE is refused with
        ' this message.
        Assert.Contains("Invalid SQL Statement", b.Get("cwadmin/admreports.aspx?DoAction=SelectFields&FieldName=1&SqlStatement=DELETE+FROM+Members"))
        ' Choosing PortalID from Members makes PortalName appear among the field choices.
        Assert.Contains("PortalName", b.Get("cwadmin/admreports.aspx?DoAction=SelectFields&FieldName=1&SqlStatement=SELECT+Username,PortalID+FROM+Members"))
    End Sub

    <Fact>
    Public Sub ReportTotalsCountEveryValueAndExportQuotesCommas()
        SignUp("hal", "hal@example.com")
        ' The comma in the last name tests the export's quoting. The two access keys test that a
        ' member's combined keys form one totals value.
        site.Scalar("UPDATE Members SET LastName='Smith, Jr', AccessKeys='|3|,|4|' WHERE Username='hal'")
        Dim b As Browser = Admin()
        Dim form As String = b.Follow(b.Get("cwadmin/admreports.aspx?PortalID=0"), "Add Report")
        b.Submit(form, "frmReports", New Dictionary(Of String, String) From {{"ReportTitle", "Hal"}, {"SqlStatement", "SELECT Username,LastName,AccessKeys FROM Members WHERE Username='hal'"}, {"Head1", "Name"}, {"Body1", "Username"}, {"Body2", "LastName"}, {"Body3", "AccessKeys"}})
        Dim report As String = CStr(site.Scalar("SELECT ID FROM Scripts WHERE Description='Hal'"))
        ' Each value is counted once: the first one too, and a member's two keys once, not twice.
        Dim html As String = b.Post("cwadmin/admreports.aspx", "DoAction=Print&ShowTotals=1&ScriptID=" & report)
        ' Totals show values upper-cased with their count; a single matching row must give 1, not
        ' 0 or 2.
        Assert.Contains("<tr><td>HAL</td><td>1</td></tr>", html)
        ' Both keys become one value, their two names joined with <BR/>, counted once for the one
        ' member.
        Assert.Contains("<tr><td>MODERATORS<BR/>MEMBERS<BR/></td><td>1</td></tr>", html)
        ' A value with a comma stays one column of the export.
        Assert.Contains(vbCrLf & "hal,""Smith, Jr"",", b.Post("cwadmin/admreports.aspx", "DoAction=Export&ScriptID=" & report))
    End Sub

    <Fact>
    Public Sub SiteStatsCountTheVisits()
        ' Two anonymous visits to the home page give PageStats at least one row, so the sum below
        ' is not empty.
        Call New Browser(site).Get("")
        Call New Browser(site).Get("")
        ' Sums PageViews over every row of the table rather than predicting the number, so the
        ' check holds however many views earlier requests recorded.
        Dim views As Integer = CInt(site.Scalar("SELECT SUM(PageViews) FROM PageStats"))
        Dim html As String = Admin().Get("cwadmin/admsitestats.aspx")
        Assert.Contains("Page Views</b> " & views & "<br/>", html)
        ' The stats page needs this bar image, which must exist in the site's admin images folder.
        Assert.True(File.Exists(Path.Combine(site.WorkDir, "site", "images", "admin", "statdarkyellow.gif")))
    End Sub

    <Fact>
    Public Sub SiteStatsSharesStayWithinTheShownDays()
        ' Portal 7 has stats from two years ago only; portal 8 from today and six days ago.
        site.Scalar("INSERT INTO PageStats (PageViews,PortalID,StatDate,UniqueViews,TotalCount) VALUES(50,7,'" & Date.Today.AddYears(-2).ToString("yyyy-MM-dd") & "',5,50)")
        ' Portal 8's two rows give 30 + 10 = 40 views in all, so today's share is 30 / 40 = 75%.
        site.Scalar("INSERT INTO PageStats (PageViews,PortalID,StatDate,UniqueViews,TotalCount) VALUES(30,8,'" & Date.Today.ToString("yyyy-MM-dd") & "',3,30)")
        site.Scalar("INSERT INTO PageStats (PageViews,PortalID,StatDate,UniqueViews,TotalCount) VALUES(10,8,'" & Date.Today.AddDays(-6).ToString("yyyy-MM-dd") & "',1,10)")
        Dim b As Browser = Admin()
        ' Portal 7's only row is two years old, yet its page must still show it, with a 100% share
        ' of 50 of 50. Line breaks are removed because the markup spans lines.
        Assert.Contains("Page Views</b> 50<br/><b>Unique Views</b> 5<br/><b>Percentage</b> 100%", b.Get("cwadmin/admsitestats.aspx?PortalID=7").Replace(vbCr, "").Replace(vbLf, ""))
        Assert.Matches("day</b></td><td width=""200""><b>Page Views</b> 30<br/><b>Unique Views</b> 3<br/><b>Percentage</b> 75%", b.Get("cwadmin/admsitestats.aspx?PortalID=8").Replace(vbCr, "").Replace(vbLf, ""))
    End Sub

    <Fact>
    Public Sub ZonesAreAddedRenamedAndDeleted()
        Dim b As Browser = Admin()
        For Each name As String In {"Sidebar", "Footer"}
            ' Each visit to the form without a ZoneID adds a new zone under module 2 when
            ' submitted.
            b.Submit(b.Get("cwadmin/admzones.aspx?DoAction=ModifyZone&ModuleID=2&PortalID=0"), "frmZones", New Dictionary(Of String, String) From {{"ZoneName", name}})
        Next
        Dim footer As String = CStr(site.Scalar("SELECT ZoneID FROM TargetZones WHERE ZoneName='Footer'"))
        ' Passing the ZoneID in the query string turns the same form into a rename of that zone.
        b.Submit(b.Get("cwadmin/admzones.aspx?DoAction=ModifyZone&ZoneID=" & footer & "&ModuleID=2"), "frmZones", New Dictionary(Of String, String) From {{"ZoneName", "Bottom"}})
        Assert.Equal("Bottom", CStr(site.Scalar("SELECT ZoneName FROM TargetZones WHERE ZoneID='" & footer & "'")))
        ' Another module's zone list holds none of them.
        Assert.Contains("Add Zone", b.Get("cwadmin/admzones.aspx?DoAction=ModifyZone&ZoneID=" & footer & "&ModuleID=1"))
        ' The returned list must drop Sidebar but keep Bottom, the renamed Footer.
        Dim html As String = b.Post("cwadmin/admzones.aspx?ModuleID=2&PortalID=0", "DoAction=DeleteZone&ZoneID=" & CStr(site.Scalar("SELECT ZoneID FROM TargetZones WHERE ZoneName='Sidebar'")))
        Assert.DoesNotContain("Sidebar", html)
        Assert.Contains("Bottom", html)
    End Sub

    <Fact>
    Public Sub WebPagesAndMenuLinksAreAddedEditedAndDeleted()
        Dim b As Browser = Admin()
        For Each name As String In {"About Us", "Orchard"}
            Dim form As String = b.Get("cwadmin/admwpages.aspx?DoAction=AddPage&MenuID=1&PortalID=0")
            ' The form's script declares the list of problems its checks add to (an empty Page Text stopped it).
            Assert.Matches("function Verify\(\)\s*\{\s*var atext = '';", form)
            ' Orchard gets an empty friendly URL, while About Us gets "about-walnuts", which the
            ' next check opens as about-walnuts.aspx.
            b.Submit(form, "frmWebPages", New Dictionary(Of String, String) From {{"LinkText", name}, {"ISAPIURL", If(name = "Orchard", "", "about-walnuts")}, {"txtContent", "<p>" & name & " text</p>"}})
            ' A redirect after each save is the sign the page was stored; a refused form would
            ' fail here, before the friendly-URL check.
            Assert.Equal(302, b.Status)
        Next
        Assert.Contains("<p>About Us text</p>", New Browser(site).Get("about-walnuts.aspx"))
        Dim orchard As String = CStr(site.Scalar("SELECT ID FROM ModulesNPages WHERE LinkText='Orchard'"))
        ' A plain GET with Enabled=0 is enough to disable the page in ModulesNPages.
        b.Get("cwadmin/admwpages.aspx?PageID=" & orchard & "&MenuID=1&Enabled=0&PortalID=0")
        Assert.False(CBool(site.Scalar("SELECT Enable FROM ModulesNPages WHERE ID=" & orchard)))
        ' A module's own page text: the module keeps its page and its menu link.
        b.Submit(b.Get("cwadmin/admwpages.aspx?DoAction=EditPage&ModuleID=9&PortalID=0"), "frmWebPages", New Dictionary(Of String, String) From {{"txtContent", "<p>Questions about walnuts</p>"}})
        Dim home As String = New Browser(site).Get("faq.aspx")
        Assert.Contains("<p>Questions about walnuts</p>", home)
        ' The module's FAQ menu link must still be drawn on its page after its text is replaced.
        Assert.Contains(">FAQ</a>", home)
        ' A menu link, edited; then deleted with a wrong id beside it.
        b.Submit(b.Get("cwadmin/admwpages.aspx?DoAction=AddLink&MenuID=3"), "frmMenuLinks", New Dictionary(Of String, String) From {{"LinkText", "Nut Council"}, {"PageName", "http://nuts.example.org"}})
        Dim link As String = CStr(site.Scalar("SELECT ID FROM ModulesNPages WHERE LinkText='Nut Council'"))
        ' Only the link text is changed; the URL stays as the form drew it, and the new text must
        ' appear on the home page.
        b.Submit(b.Get("cwadmin/admwpages.aspx?PageID=" & link & "&DoAction=EditLink&MenuID=3"), "frmMenuLinks", New Dictionary(Of String, String) From {{"LinkText", "Walnut Council"}})
        Assert.Contains(">Walnut Council</a>", New Browser(site).Get(""))
        ' The id list mixes Orchard's id with 99999, which no page is given; Orchard must still be
        ' deleted and the Manage Web Pages list still drawn.
        Dim html As String = b.Post("cwadmin/admwpages.aspx", "DoAction=Delete&MenuID=1&PageID=" & orchard & ",99999")
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM ModulesNPages WHERE LinkText='Orchard'")))
        Assert.Contains("Manage Web Pages", html)
    End Sub

    <Fact>
    Public Sub SiteLooksCreatesUploadsAndDeletesSkinFilesAndSwitchesTheTemplate()
        Dim b As Browser = Admin()
        Dim skins As String = Path.Combine(site.WorkDir, "site", "skins")
        ' The skins folder is passed with a trailing backslash and escaped once, as every
        ' CurrentDir in this test is.
        Dim root As String = Uri.EscapeDataString(skins & "\")
        Assert.Contains("fm_openFiles(", b.Get("cwadmin/admlooks.aspx?PortalID=0"))
        For Each name As String In {"winter", "summer"}
            b.Post("cwadmin/admlooks.aspx", "DoAction=CreateDirectory&CurrentDir=" & root & "&DirectoryName=" & name)
        Next
        Assert.True(Directory.Exists(Path.Combine(skins, "winter")) AndAlso Directory.Exists(Path.Combine(skins, "summer")))
        ' No name, or a folder outside the skins, makes no folder.
        Assert.Contains("No directory name specified", b.Post("cwadmin/admlooks.aspx", "DoAction=CreateDirectory&CurrentDir=" & root & "&DirectoryName="))
        ' A CurrentDir pointing at the work folder, outside the skins, must be refused, so no
        ' "evil" folder is made there.
        Assert.Contains("Error creating directory", b.Post("cwadmin/admlooks.aspx", "DoAction=CreateDirectory&CurrentDir=" & Uri.EscapeDataString(site.WorkDir & "\") & "&DirectoryName=evil"))
        ' The upload page hands the skin folder on to the page's upload step; a file there is listed and deleted.
        Dim winter As String = skins & "\winter\"
        Dim upload As String = b.Post("cwadmin/upload.aspx?DoAction=UploadFile", "UploadDirectory=" & Uri.EscapeDataString(winter) & "&PageName=/cwadmin/admlooks.aspx&CurrentDir=" & Uri.EscapeDataString(winter))
        ' The upload page posts its form back to admlooks.aspx's UploadFile step, taking the
        ' target folder from the fields it was given.
        Assert.Contains("action=""/cwadmin/admlooks.aspx?DoAction=UploadFile""", upload)
        ' The file is written straight to disk, so listing and deleting it do not depend on an
        ' upload succeeding.
        File.WriteAllText(Path.Combine(skins, "winter", "winter.css"), "body{}")
        ' Directory is escaped twice here, unlike OpenFolder's single escaping below; the listing
        ' must show the new file.
        Assert.Contains("winter.css", b.Get("cwadmin/admlooks.aspx?DoAction=OpenFiles&Directory=" & Uri.EscapeDataString(Uri.EscapeDataString(winter))))
        ' A folder outside the skins is neither listed nor opened in the tree.
        Assert.DoesNotContain("Current Folder", b.Get("cwadmin/admlooks.aspx?DoAction=OpenFiles&Directory=" & Uri.EscapeDataString(Uri.EscapeDataString(site.WorkDir & "\"))))
        ' The run folder sits in the work folder beside the skins; the tree must not show it as a
        ' child of a folder outside the skins.
        Assert.DoesNotMatch("\srun</span>", b.Get("cwadmin/admlooks.aspx?DoAction=OpenFolder&Directory=" & Uri.EscapeDataString(site.WorkDir & "\")))
        b.Get("cwadmin/admlooks.aspx?DoAction=DeleteFile&CurrentDir=" & Uri.EscapeDataString(winter) & "&FileName=winter.css")
        Assert.False(File.Exists(Path.Combine(skins, "winter", "winter.css")))
        ' Deleting a folder is a plain GET naming the parent and the folder's name.
        b.Get("cwadmin/admlooks.aspx?DoAction=DeleteDirectory&CurrentDir=" & root & "&DirectoryName=summer")
        Assert.False(Directory.Exists(Path.Combine(skins, "summer")))
        ' The predefined template replaces the site's, which goes to backups; an unknown one changes nothing.
        b.Post("cwadmin/admlooks.aspx", "DoAction=SaveTemplate&PortalID=0&Template=Nothing.master")
        ' An unknown template leaves the site's template in place, so no backups folder is
        ' created.
        Assert.False(Directory.Exists(Path.Combine(skins, "backups")))
        b.Post("cwadmin/admlooks.aspx", "DoAction=SaveTemplate&PortalID=0&Template=Plain.master")
        ' Switching to Plain.master moves the site's current files into backups; two files are
        ' expected there.
        Assert.Equal(2, Directory.GetFiles(Path.Combine(skins, "backups")).Length)
    End Sub

    <Fact>
    Public Sub PortalIsCreatedSetUpAndGivenPagesWithinTheLicence()
        Dim b As Browser = Admin()
        Dim form As String = b.Follow(b.Get("cwadmin/admportals.aspx?PortalID=0"), "Add Portal")
        For Each title As String In {"Walnut Growers", "Pecan Club"}
            ' The friendly URL is the title's first word in lower case: "Walnut Growers" gives
            ' "walnut" and "Pecan Club" gives "pecan".
            Dim upload As String = b.Submit(form, "frmPortal", New Dictionary(Of String, String) From {{"PortalTitle", title}, {"Description", "Growers"}, {"ISAPIURL", LCase(title.Split(" "c)(0))}})
            ' Creation finishes only after the upload form that the portal form returns is
            ' submitted.
            b.Submit(upload, "frmUpload", New Dictionary(Of String, String))
        Next
        ' The licence allows one portal: the second is not made.
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM Portals")))
        ' Only the first portal was made, so its id names its folder under site/portals.
        Dim id As Integer = CInt(site.Scalar("SELECT PortalID FROM Portals WHERE PortalTitle='Walnut Growers'"))
        Dim folder As String = Path.Combine(site.WorkDir, "site", "portals", CStr(id))
        ' The portal's folder records its own id in _portalid.cfg; Trim drops any line ending.
        Assert.Equal(CStr(id), File.ReadAllText(Path.Combine(folder, "_portalid.cfg")).Trim())
        Assert.True(File.Exists(Path.Combine(folder, "skins", "template.master")))
        Assert.Contains("Walnut Growers", New Browser(site).Get("portals.aspx"))
        ' Its edit form shows the friendly URL and the logo uploaded there; the portal list links the friendly URL, which opens.
        b.Submit(b.PostFile("cwadmin/upload.aspx?DoAction=SaveLogo&PortalID=" & id, "UploadDirectory=ImageDir&PageName=/cwadmin/admportals.aspx&ModuleID=60&PortalID=" & id, "FileName", "walnut.gif", "GIF89a", "image/gif"), "frmUpload", New Dictionary(Of String, String))
        form = b.Get("cwadmin/admportals.aspx?DoAction=ModifyPortal&PortalID=" & id)
        Assert.Matches("name=""ISAPIURL""[^>]*value=""walnut""", form)
        Assert.Matches("<img src=""/images/[^""]+"" alt=""Website Logo""", form)
        ' The upload is stored under ModuleID 60 with the portal id as UniqueID, and downloading
        ' it must return the exact bytes sent.
        Assert.Equal("GIF89a", New Browser(site).Get("getupload.aspx?Download=Yes&UploadID=" & CStr(site.Scalar("SELECT UploadID FROM Uploads WHERE ModuleID=60 AND UniqueID=" & id))))
        Assert.Contains("href=""/walnut/""", New Browser(site).Get("portals.aspx"))
        Dim visitor As New Browser(site)
        ' It opens the portal's own home, with the portal's logo.
        Assert.Contains("<img src=""" & Regex.Match(form, "<img src=""(/images/[^""]+)"" alt=""Website Logo""").Groups(1).Value & """", visitor.Get("walnut/"))
        Assert.Equal(200, visitor.Status)
        ' A restart keeps the portal's folder and logo file.
        site.Site("start")
        ' Drops the leading slash from the src and requests the path relative to the site, after
        ' the restart.
        visitor.Get(Regex.Match(form, "<img src=""/(images/[^""]+)"" alt=""Website Logo""").Groups(1).Value)
        Assert.Equal(200, visitor.Status)
        Assert.True(File.Exists(Path.Combine(folder, "_portalid.cfg")))
        ' Logs in again on a new browser instead of reusing b after the restart.
        b = Admin()
        ' Two pages of its own, made from its Web Pages list, one disabled; setup and payment settings.
        For Each page As String In {"Harvest", "Pruning"}
            ' Each page is made by following the Create Web Page link from the portal's own Web
            ' Pages list, with MenuID set explicitly to 1.
            b.Submit(b.Follow(b.Get("cwadmin/admportals.aspx?DoAction=WPages&PortalID=" & id), "Create Web Page"), "frmWebPages", New Dictionary(Of String, String) From {{"LinkText", page}, {"MenuID", "1"}, {"txtContent", page & " tips"}})
        Next
        ' Saving them keeps the portal's friendly URL, and each opens at its own under it.
        Assert.Matches("name=""ISAPIURL""[^>]*value=""walnut""", b.Get("cwadmin/admportals.aspx?DoAction=ModifyPortal&PortalID=" & id))
        ' The new pages open under the portal's friendly URL, so the portal's home must link
        ' /walnut/pruning.aspx.
        Assert.Contains("href=""/walnut/pruning.aspx""", New Browser(site).Get("walnut/"))
        Assert.Contains("Harvest tips", New Browser(site).Get("walnut/harvest.aspx"))
        Assert.Contains("Pruning tips", New Browser(site).Get("walnut/pruning.aspx"))
        ' Portal pages are stored in PortalPages, not in ModulesNPages like the main site's.
        Dim pruning As String = CStr(site.Scalar("SELECT ID FROM PortalPages WHERE LinkText='Pruning'"))
        ' Disabling Pruning returns the page list, which must still show Harvest.
        Dim html As String = b.Get("cwadmin/admportals.aspx?DoAction=WPagesEnable&PageID=" & pruning & "&Enabled=0&MenuID=1&PortalID=" & id)
        Assert.Contains("Harvest", html)
        Assert.False(CBool(site.Scalar("SELECT Enable FROM PortalPages WHERE ID=" & pruning)))
        ' The list returned after the delete must no longer show Harvest.
        Assert.DoesNotContain("Harvest", b.Post("cwadmin/admportals.aspx", "DoAction=DeleteWPages&MenuID=1&PortalID=" & id & "&PageID=" & CStr(site.Scalar("SELECT ID FROM PortalPages WHERE LinkText='Harvest'"))))
        b.Submit(b.Get("cwadmin/admportals.aspx?DoAction=Setup&PortalID=" & id), "frmSetup", New Dictionary(Of String, String) From {{"CompanyName", "Nut Co"}})
        ' Setup values are saved per portal in its SETTINGS PortalScripts row, as upper-case
        ' elements.
        Assert.Contains("<COMPANYNAME>Nut Co</COMPANYNAME>", CStr(site.Scalar("SELECT ScriptText FROM PortalScripts WHERE ScriptType='SETTINGS' AND PortalID=" & id)))
        b.Post("cwadmin/admportals.aspx?DoAction=SavePayment&PortalID=" & id, "PayPal=pay@example.com")
        ' Payment details go to a separate PayGateways row for the same portal.
        Assert.Contains("<PayPal>pay@example.com</PayPal>", CStr(site.Scalar("SELECT ScriptText FROM PortalScripts WHERE ScriptType='PayGateways' AND PortalID=" & id)))
        ' The portal's own admin tree lists the members through admportals.
        html = b.Get(Regex.Match(b.Get("cwadmin/default.aspx?PortalID=" & id), "/cwadmin/admportals\.aspx\?DoAction=Members&amp;PortalID=\d+").Value.Replace("&amp;", "&"))
        Assert.Contains("name=""SearchFor""", html)
        ' Deleted with its folder and its logo.
        Assert.Contains("No portals have been added.", b.Post("cwadmin/admportals.aspx", "DoAction=DeletePortal&PortalID=" & id))
        Assert.False(Directory.Exists(folder))
        ' Deleting the portal also removes its ModuleID 60 logo upload rows.
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Uploads WHERE ModuleID=60")))
    End Sub

End Class
