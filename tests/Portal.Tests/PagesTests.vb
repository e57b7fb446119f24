''' <summary>The portal's pages as a visitor uses them, on the site installed through its install page.</summary>
Public Class PagesTests
    Implements IClassFixture(Of PortalSite)

    Private ReadOnly site As PortalSite

    Public Sub New(ByVal fixture As PortalSite)
        site = fixture
    End Sub

    <Fact>
    Public Sub HomePageRendersInTheSkinLayoutWithItsZones()
        Dim html As String = New Browser(site).Get("")
        ' The skin's header and footer around the module zones, the [[tokens]] filled.
        Assert.Contains("<div id=""leftcolumn""", html.Replace("<td id=""leftcolumn""", "<div id=""leftcolumn"""))
        Assert.Contains("<span id=""idModuleContent"">", html)
        Assert.Contains("<div id=""bottommenu"">", html)
        Assert.Contains("href=""faq.aspx""", html)
        Assert.Contains("signup.aspx", html)
        Assert.DoesNotContain("[[SiteMenu1]]", html)
        Assert.DoesNotContain("[[AccountMenu]]", html)
        Assert.Contains("/skins/default/styles/layout.css", html)
        ' A picture the skin names and the site lacks is nginx's own 404, not one more request of the session for Mono.
        Assert.Contains("/images/buttons/home.png", html)
        Assert.Contains("<center>nginx", New Browser(site).Get("images/buttons/home.png"))
    End Sub

    <Fact>
    Public Sub GuestSignsUpLogsInAndSeesMyAccount()
        ' New members may log in at once when the owner has turned the e-mail check off.
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        admin.Submit(admin.Get("cwadmin/admsetup.aspx?ModuleID=997"), "SetupForm", New Dictionary(Of String, String) From {{"SignupVerify", "No"}})
        Assert.Equal(302, admin.Status)

        Dim guest As New Browser(site)
        Dim html As String = guest.Post("signup.aspx?DoAction=SaveSignup", "Username=&Password=Pass1&PasswordRe=Pass1&EmailAddress=nobody@example.com&FirstName=No&LastName=Body")
        Assert.Contains("You must specify a username.", html)
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Members WHERE EmailAddress='nobody@example.com'")))

        guest = New Browser(site)
        guest.Post("signup.aspx?DoAction=SaveSignup", "Username=walter&Password=Pass1&PasswordRe=Pass1&EmailAddress=walter@example.com&FirstName=Walter&LastName=White")
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM Members WHERE Username='walter'")))

        Dim member As Browser = site.LoggedIn("walter", "Pass1")
        html = member.Get("account.aspx")
        Assert.Equal(200, member.Status)
        Assert.Contains("My Account", html)
        Assert.Contains("walter", html)
        ' The account page's tabs load their own fragments, not the account page again.
        Assert.Contains("name=""EmailAddress""", member.Get("account_ajax.aspx?DoAction=Account"))
        ' The skin the member chose and the language from signup outlast a save of the account form, which has neither.
        member.Get("default.aspx?DoAction=ChangeSkin&Skins=default")
        Assert.Contains("successfully saved", member.Submit(member.Get("account_ajax.aspx?DoAction=Account"), "frmAccount", New Dictionary(Of String, String) From {{"City", "Albuquerque"}}))
        Assert.Equal("Albuquerque|default|EN", CStr(site.Scalar("SELECT City + '|' + SkinFolder + '|' + Lang FROM Members WHERE Username='walter'")))
        Assert.Contains("do not have any orders", member.Get("account_ajax.aspx?DoAction=Orders"))

        ' Without the session (the visitor left) the account page asks for a login again.
        Dim stranger As New Browser(site)
        stranger.Get("account.aspx")
        Assert.Equal(302, stranger.Status)
        Assert.Contains("login.aspx", stranger.Location)
    End Sub

    <Fact>
    Public Sub SignupFormAsksTheServerBeforeItPosts()
        ' The form's script posts its fields to VerifyUser and sends the form only on "200 Success".
        Dim guest As New Browser(site)
        Dim html As String = guest.Get("signup.aspx")
        Dim check As String = "account_ajax.aspx?DoAction=VerifyUser"
        Assert.Contains("doPostBack('" & check & "'", html)
        Assert.Equal("200 Success", guest.Post(check, "Password=Pass1&PasswordRe=Pass1&rndNumber=&Username=olive&EmailAddress=olive@example.com&AffiliateOptions=&ReferralID="))
        guest.Submit(html, "frmAccount", New Dictionary(Of String, String) From {{"Username", "olive"}, {"Password", "Pass1"}, {"PasswordRe", "Pass1"}, {"EmailAddress", "olive@example.com"}, {"FirstName", "Olive"}, {"LastName", "Tree"}})
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM Members WHERE Username='olive'")))
        ' Otherwise the script shows what the check found.
        Dim answer As String = New Browser(site).Post(check, "Password=Pass1&PasswordRe=Other1&rndNumber=&Username=olive&EmailAddress=olive2@example.com&AffiliateOptions=&ReferralID=")
        Assert.Contains("already exist in our system.<br/>The confirm password does not match", answer)
        Assert.DoesNotContain("200 Success", answer)
    End Sub

    <Fact>
    Public Sub SignupGivesOnlyAMembershipTheFormOffers()
        ' The form offers no membership: a class named in the request leaves the new member in the start class (Members).
        Call New Browser(site).Post("signup.aspx?DoAction=SaveSignup", "Username=uma&Password=Pass1&PasswordRe=Pass1&EmailAddress=uma@example.com&FirstName=Uma&LastName=Test&UserClass=3")
        Assert.Equal(4, CInt(site.Scalar("SELECT AccessClass FROM Members WHERE Username='uma'")))
        ' With free memberships on the form, the one the visitor picks there is given.
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        admin.Submit(admin.Get("cwadmin/admsetup.aspx?ModuleID=997"), "SetupForm", New Dictionary(Of String, String) From {{"SignupSelMem", "Yes"}})
        Try
            Dim guest As New Browser(site)
            Dim html As String = guest.Get("signup.aspx")
            Assert.Contains("name=""UserClass"" value=""3""", html)
            guest.Submit(html, "frmAccount", New Dictionary(Of String, String) From {{"Username", "vic"}, {"Password", "Pass1"}, {"PasswordRe", "Pass1"}, {"EmailAddress", "vic@example.com"}, {"FirstName", "Vic"}, {"LastName", "Test"}, {"UserClass", "3"}})
            Assert.Equal(3, CInt(site.Scalar("SELECT AccessClass FROM Members WHERE Username='vic'")))
        Finally
            admin.Submit(admin.Get("cwadmin/admsetup.aspx?ModuleID=997"), "SetupForm", New Dictionary(Of String, String) From {{"SignupSelMem", "No"}})
        End Try
    End Sub

    <Fact>
    Public Sub LoginPageFindsTheCookieItSet()
        ' The page sets a cookie and comes back to see it: a browser that returns it gets no warning.
        Dim b As New Browser(site)
        b.Get("login.aspx")
        Assert.Contains("cookieCheck=true", b.Location)
        Dim html As String = b.Get(b.Location)
        Assert.Contains("name=""frmLogin""", html)
        Assert.DoesNotContain("cookie functionality is turned off", html)
        Assert.Contains("cookie functionality is turned off", New Browser(site).Get("login.aspx?cookieCheck=true"))
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefused()
        Dim b As New Browser(site)
        b.Post("login.aspx?DoAction=Validate", "Username=admin&Password=wrong")
        Assert.Equal(302, b.Status)
        Assert.Contains("LoginError=True", b.Location)
    End Sub

    <Fact>
    Public Sub GuestIsRefusedTheAdminPages()
        For Each page As String In {"cwadmin/default.aspx", "cwadmin/admsetup.aspx?ModuleID=992", "cwadmin/admsecurity.aspx?ModuleID=994"}
            Dim b As New Browser(site)
            Dim html As String = b.Get(page)
            Assert.Equal(302, b.Status)
            Assert.Contains("/login.aspx?fromAdmin=Yes", b.Location)
            Assert.DoesNotContain("SetupForm", html)
        Next
    End Sub

    <Fact>
    Public Sub AdminSeesTheTreeAndSavesASettingAndASecurityRole()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        Dim html As String = admin.Get("cwadmin/default.aspx")
        Assert.Contains("/cwadmin/admfaq.aspx?PortalID=0", html)
        Assert.Contains("/cwadmin/admsetup.aspx?ModuleID=33", html)
        Assert.Contains("id=""adminnav""", html)

        ' A module setting: the site name, which every page's title then carries.
        html = admin.Get("cwadmin/admsetup.aspx?ModuleID=992")
        ' Modules without settings (Setup Activities) draw no nameless input, and the save keeps no nameless value.
        Assert.DoesNotContain("name=""""", html)
        html = admin.Submit(html, "SetupForm", New Dictionary(Of String, String) From {{"WebSiteName", "Walnut Portal"}})
        Assert.True(302 = admin.Status, html)
        Assert.Contains("<WebSiteName>Walnut Portal</WebSiteName>", CStr(site.Scalar("SELECT ScriptText FROM Scripts WHERE ScriptType='SETUP'")))
        Assert.DoesNotContain("<>", CStr(site.Scalar("SELECT ScriptText FROM Scripts WHERE ScriptType='SETUP'")))
        Assert.Single(Regex.Matches(CStr(site.Scalar("SELECT ScriptText FROM Scripts WHERE ScriptType='SETUP'")), "<ROOTLEVEL>"))
        html = New Browser(site).Get("")
        Assert.Contains("Walnut Portal</title>", html)
        ' The other settings, saved as the form showed them, keep every module of the install in the menu,
        ' and Reseller Pricing, which the install leaves disabled, out of it.
        Assert.Contains("href=""cauction.aspx""", html)
        Assert.Contains("href=""click2call.aspx""", html)
        Assert.DoesNotContain("href=""var.aspx""", html)

        ' A security role: FAQ administration given to key 4 (members) as well. (The session names carry
        ' the site name, so the new name asks for a new login.)
        admin = site.LoggedIn("admin", "Secret1")
        html = admin.Get("cwadmin/admsecurity.aspx?ModuleID=994")
        admin.Submit(html, "frmSecurity", New Dictionary(Of String, String) From {{"FAQAdmin", "|2|,|4|"}})
        Assert.Equal(302, admin.Status)
        Assert.Contains("<FAQAdmin>|2|,|4|</FAQAdmin>", CStr(site.Scalar("SELECT ScriptText FROM Scripts WHERE ScriptType='SECURITY'")))
        html = admin.Get("cwadmin/admsecurity.aspx?ModuleID=994")
        Assert.Matches("<select[^>]*name=""SelItemsFAQAdmin""[^>]*>(?:(?!</select>).)*value=""\|4\|"" selected", html.Replace(vbCr, "").Replace(vbLf, ""))
    End Sub

    <Fact>
    Public Sub SecurityKeysOfAnInactiveModuleOutliveASave()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        admin.Submit(admin.Get("cwadmin/admsecurity.aspx?ModuleID=14"), "frmSecurity", New Dictionary(Of String, String) From {{"GuestbookAccess", "|2|,|3|"}})
        site.Scalar("UPDATE ModulesNPages SET Activated=0 WHERE ModuleID=14")
        Try
            admin.Submit(admin.Get("cwadmin/admsecurity.aspx?ModuleID=994"), "frmSecurity", New Dictionary(Of String, String))
            Assert.Contains("<GuestbookAccess>|2|,|3|</GuestbookAccess>", CStr(site.Scalar("SELECT ScriptText FROM Scripts WHERE ScriptType='SECURITY'")))
        Finally
            site.Scalar("UPDATE ModulesNPages SET Activated=1 WHERE ModuleID=14")
        End Try
    End Sub

    <Fact>
    Public Sub CmsPageAndErrorPageRender()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        admin.Submit(admin.Get("cwadmin/admwpages.aspx?DoAction=AddPage&PortalID=0"), "frmWebPages", New Dictionary(Of String, String) From {{"PageTitle", "About"}, {"LinkText", "About"}, {"txtContent", "<p>About the walnut growers</p>"}})
        Dim b As New Browser(site)
        Dim html As String = b.Get("viewpage.aspx?ID=" & CStr(site.Scalar("SELECT ID FROM ModulesNPages WHERE LinkText='About'")))
        Assert.Equal(200, b.Status)
        ' The page's text once: the site page writes it, the layout adds it no more.
        Assert.Single(Regex.Matches(html, "<p>About the walnut growers</p>"))
        Assert.Contains("<span id=""idModuleContent"">", html)

        html = b.Get("error.aspx?ErrorID=491912")
        Assert.Equal(200, b.Status)
        Assert.Contains("Feature is disabled", html)
    End Sub

    <Fact>
    Public Sub WindowsAndFramesAPageOpensShowNoPageLinks()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        Dim html As String = admin.Get("cwadmin/admarticles.aspx?PortalID=0")
        Assert.Contains("class=""PageLinks""", html)
        ' Customize Layout's "Add Access Key" opens the access keys in a frame: the keys alone, each one assigned by script.
        html = admin.Follow(html, "Customize Layout")
        Dim frame As Match = Regex.Match(html, "src=""(/cwadmin/admarticles\.aspx\?DoAction=SelectKeys&Offset=)'\+iOffset\+'(&TopMenu=False)""")
        Assert.True(frame.Success, html)
        html = admin.Get(frame.Groups(1).Value & "1" & frame.Groups(2).Value)
        Assert.Contains("function assignKey(", html)
        Assert.Contains(">Members</td>", html)
        Assert.DoesNotContain("PageLinks", html)
        Assert.DoesNotContain("AdminTopMenu", html)
        ' The invoice form's product picker (tools.js) likewise.
        html = admin.Get("cwadmin/admshopmall.aspx?DoAction=SelectProduct&Populate=Invoice&TopMenu=False&PortalID=0")
        Assert.Contains("name=""frmSearch""", html)
        Assert.DoesNotContain("PageLinks", html)
        ' An admin form's Select Pictures box opens uploadimages.aspx beside the admin page.
        html = admin.Follow(admin.Get("cwadmin/admauction.aspx?PortalID=0"), "Post an Ad")
        html = admin.Get("cwadmin/" & Regex.Match(html, "src=\\'(uploadimages\.aspx\?[^\\]*)\\'").Groups(1).Value)
        Assert.Contains("name=""frmUploadImage""", html)
    End Sub

    <Fact>
    Public Sub SiteScriptStopsWhenAStandInCannotStartAndLeavesTheRunningSiteAlone()
        ' A second site on the SQL port this site's stand-in holds, then on a port no stand-in can take: each
        ' time the script stops with the reason (the stand-in's log), leaves nothing running, and this
        ' site's admin stays logged in.
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        Dim run As String = Path.Combine(site.WorkDir, "run-failed")
        For Each attempt As String() In {New String() {CStr(site.SqlPort), "is taken by another process"}, New String() {"99999", "port must be 0-65535"}}
            Dim info As New ProcessStartInfo("bash", "scripts/site.sh start") With {.WorkingDirectory = site.Root, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            info.EnvironmentVariables("SQL_PORT") = attempt(0)
            info.EnvironmentVariables("SITE_DIR") = Path.Combine(site.WorkDir, "site-failed")
            info.EnvironmentVariables("RUN_DIR") = run
            Using p As Process = Process.Start(info)
                Dim output As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
                p.WaitForExit()
                Assert.NotEqual(0, p.ExitCode)
                Assert.Contains(attempt(1), output)
            End Using
            Assert.False(File.Exists(Path.Combine(run, "smtp.pid")))
        Next
        admin.Get("cwadmin/default.aspx")
        Assert.Equal(200, admin.Status)
    End Sub

    <Fact>
    Public Sub FriendlyUrlReachesItsModulePage()
        ' A FAQ category's URL Rewrite, typed in its form, shows in the form again and outlives the next save.
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        admin.Submit(admin.Submit(admin.Get("cwadmin/admcategory.aspx?ModuleID=9&Show=AddCategory&PortalID=0"), "frmModifyCategory", New Dictionary(Of String, String) From {{"CategoryName", "Garden Tips"}, {"ISAPIURL", "tips"}}), "frmUpload", New Dictionary(Of String, String))
        Dim id As String = CStr(site.Scalar("SELECT CatID FROM Categories WHERE CategoryName='Garden Tips'"))
        Dim form As String = admin.Get("cwadmin/admcategory.aspx?DoAction=CategoryModify&CatID=" & id & "&ModuleID=9&PortalID=0")
        Assert.Matches("name=""ISAPIURL""[^>]*value=""tips""", form)
        admin.Submit(admin.Submit(form, "frmModifyCategory", New Dictionary(Of String, String)), "frmUpload", New Dictionary(Of String, String))
        Dim b As New Browser(site)
        Dim html As String = b.Get("tips_9.aspx")
        Assert.Equal(200, b.Status)
        ' The FAQ category page, under the friendly address the browser keeps.
        Dim direct As String = New Browser(site).Get("faq.aspx?CatID=" & id & "&ListUnder=0")
        Assert.StartsWith("FAQ", Regex.Match(html, "<title>(.*?)</title>").Groups(1).Value)
        Assert.Equal(Regex.Match(direct, "<title>(.*?)</title>").Value, Regex.Match(html, "<title>(.*?)</title>").Value)
    End Sub

    <Fact>
    Public Sub ContactUsFromTheMenuMailsTheAdminAndAnswersTheVisitor()
        Dim b As New Browser(site)
        Assert.Contains("href=""contactus.aspx""", b.Get(""))
        ' No e-mail address to answer: refused, nothing sent.
        Assert.Contains("Please enter a valid email address.", b.Submit(b.Get("contactus.aspx"), "frmContact", New Dictionary(Of String, String) From {{"FullName", "No Mail"}, {"EmailAddress", ""}, {"Comments", "Hello"}}))
        Dim html As String = b.Submit(b.Get("contactus.aspx"), "frmContact", New Dictionary(Of String, String) From {{"FullName", "Eve Walnut"}, {"EmailAddress", "eve@example.com"}, {"PhoneNumber", "555-0101"}, {"Comments", "Do you ship pecans?"}})
        Assert.Contains("your message has been sent", html)
        Dim mail As String = ""
        For Each f As String In Directory.GetFiles(Path.Combine(site.WorkDir, "run", "mail"))
            mail &= File.ReadAllText(f)
        Next
        ' To the admin (no contact address is set), and the reply the install's settings hold to the visitor.
        Assert.Matches("To: admin@example.com\s+Subject: Contact Us: Eve Walnut", mail)
        Assert.Contains("Do you ship pecans?", mail)
        Assert.DoesNotContain("Contact Us: No Mail", mail)
        Assert.Matches("To: eve@example.com\s+Subject: Thank you for contacting us.", mail)
    End Sub

End Class
