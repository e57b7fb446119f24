''' <summary>The portal database shared by the tests of clsFunctions.vb (login, keys, licence, points).</summary>
Public Class SecurityTestsDatabase
    Inherits PortalDatabase

    ''' <summary>
    ''' Runs only the create script, so the tables start empty of the installer's default rows, and
    ''' every test adds the rows it needs.
    ''' </summary>
    Public Sub New()
        MyBase.New("db-create.sql")
    End Sub
End Class

Public Class FunctionsSecurityTests
    Implements IClassFixture(Of SecurityTestsDatabase)

    ''' <summary>
    ''' xUnit makes one fixture for this class and hands the same instance to every test, so rows
    ''' written by one test remain until the constructor clears them.
    ''' </summary>
    Private ReadOnly db As SecurityTestsDatabase
    ''' <summary>
    ''' Handed to every request by Visit in place of the SETUP script that is read from table
    ''' Scripts. MODULE33 supplies an empty LoginURL and PersonalLogin set to No.
    ''' </summary>
    Private Const SetupXML As String = "<ROOTLEVEL><MODULE992><WebSiteName>Lakeside Portal</WebSiteName><SiteLang>EN-US</SiteLang></MODULE992><MODULE33><LoginURL></LoginURL><PersonalLogin>No</PersonalLogin></MODULE33></ROOTLEVEL>"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. The tables are
    ''' emptied and the two members are added again, which means each test sees the same starting
    ''' state.
    ''' </summary>
    Public Sub New(ByVal database As SecurityTestsDatabase)
        db = database
        For Each table In {"Members", "Scripts", "ModulesNPages", "AccessKeys"}
            db.Execute("DELETE FROM " & table)
        Next
        ' A request context is opened before AddMember, because AddMember constructs clsFunctions
        ' to hash the passwords and so runs with HttpContext.Current already set.
        Visit("default.aspx")
        ' The installer's administrator, and a member of the Members class.
        AddMember("1001", "admin", "letmein", "2", "|1|,|2|,|3|,|4|", "0")
        ' The member holds keys |1| and |4|, class 4 and 3 points. Later tests change these keys
        ' and points and rely on the constructor to restore them.
        AddMember("1002", "ann", "secret", "4", "|1|,|4|", "3")
    End Sub

    Private Sub AddMember(ByVal userID As String, ByVal name As String, ByVal password As String, ByVal accessClass As String, ByVal keys As String, ByVal points As String)
        ' Every member is inserted as active and not deleted, with an email address built from the
        ' username. The password is stored in the form returned by clsFunctions' MD5 hash, which
        ' the login test expects the login to match.
        db.Execute("INSERT INTO Members (UserID, Username, Password, EmailAddress, Active, Deleted, AccessClass, AccessKeys, UserPoints) VALUES(" & userID & ", '" & name & "', '" & New clsFunctions().MD5Hash_Encrypt(password) & "', '" & name & "@example.test', 1, 0, " & accessClass & ", '" & keys & "', " & points & ")")
    End Sub

    ''' <summary>A request to a page, as the member (or a guest when userID is "").</summary>
    Private Shared Function Visit(ByVal page As String, Optional ByVal query As String = "", Optional ByVal userID As String = "") As HttpContext
        Dim ctx = WebContext.Open(page, query)
        ctx.Items("clsFunctions.SetupXML") = SetupXML
        ' A member is signed in only by this session key, without going through login. A guest
        ' request sets no LakesUserID at all.
        If userID <> "" Then ctx.Session("LakesUserID") = userID
        Return ctx
    End Function

    <Fact>
    Public Sub MemberLogsInWithTheirPasswordAndNotWithAnother()
        ' The correct password: after validation the session holds the member's ID and name, and
        ' clsFunctions reads both back.
        Dim ctx = Visit("login.aspx", "DoAction=Validate&UserName=ann&Password=secret")
        Call New clsLogin().USR_Validate_User()
        Dim component As New clsFunctions
        Assert.Equal("1002", component.Session_User_ID())
        Assert.Equal("ann", component.Session_User_Name())
        ' No edition is licensed, so the login is not handed on to the support desk.
        Assert.Equal("default.aspx", ctx.Response.RedirectLocation.Substring(ctx.Response.RedirectLocation.LastIndexOf("/"c) + 1))

        ' This request has a fresh session. The empty ID therefore shows that a wrong password
        ' signs nobody in, and the ComeBackTo page is carried into the redirect back to the login
        ' page.
        ctx = Visit("login.aspx", "DoAction=Validate&UserName=ann&Password=wrong&ComeBackTo=account.aspx")
        Call New clsLogin().USR_Validate_User()
        Assert.Equal("", component.Session_User_ID())
        Assert.Contains("login.aspx?LoginError=True&ComeBackTo=account.aspx", ctx.Response.RedirectLocation)
    End Sub

    <Fact>
    Public Sub GuestIsSentToLoginAndComesBackToThePage()
        ' A guest asks for an admin page. The redirect to login carries the URL-encoded path and
        ' query so login can return here, and the page body still contains the error.
        Dim ctx = Visit("cwadmin/admpoints.aspx", "PortalID=0")
        Dim html = New clsPoints().ADM_Pointing_System_Main()
        Assert.Contains("login.aspx?comebackto=" & HttpUtility.UrlEncode("/cwadmin/admpoints.aspx?PortalID=0"), ctx.Response.RedirectLocation)
        Assert.Contains("errorMsg", html)
    End Sub

    <Fact>
    Public Sub AdministratorKeyOpensWhatAMemberCannotOpenUntilTheRolesGrantIt()
        ' A signed-in member without the required key is refused. They get the error in the page
        ' but no redirect to login.
        Dim ctx = Visit("cwadmin/admpoints.aspx", "PortalID=0", "1002")
        Dim html = New clsPoints().ADM_Pointing_System_Main()
        Assert.Null(ctx.Response.RedirectLocation)
        Assert.Contains("errorMsg", html)

        ' The administrator holds keys |1| to |4| and gets the pointing system page, which shows
        ' its point settings such as PostViewArticle.
        Visit("cwadmin/admpoints.aspx", "PortalID=0", "1001")
        html = New clsPoints().ADM_Pointing_System_Main()
        Assert.DoesNotContain("errorMsg", html)
        Assert.Contains("PostViewArticle", html)

        ' Roles saved on the security page replace the defaults.
        db.Execute("INSERT INTO Scripts (ModuleIDs, CatIDs, UserID, PortalIDs, ScriptType, ScriptText, Description) VALUES('|0|', '|0|', '0', '|0|', 'SECURITY', '<MODULE996><AdminPointSys>|4|</AdminPointSys></MODULE996>', 'Website Security Options')")
        ' With AdminPointSys set to |4|, the member's key 4 now opens the page.
        Visit("cwadmin/admpoints.aspx", "PortalID=0", "1002")
        Assert.DoesNotContain("errorMsg", New clsPoints().ADM_Pointing_System_Main())
        ' The member's class stays 4 while key 4 is removed from their row, and access is refused
        ' again. Access therefore follows the AccessKeys column of the member row.
        db.Execute("UPDATE Members SET AccessKeys='|1|,|3|' WHERE UserID=1002")
        Visit("cwadmin/admpoints.aspx", "PortalID=0", "1002")
        Assert.Contains("errorMsg", New clsPoints().ADM_Pointing_System_Main())
    End Sub

    <Fact>
    Public Sub AnActionCostingMorePointsThanTheMemberHasIsRefused()
        ' Under this POINTS script, rating a list costs 5 points and leaving a comment costs 0.
        ' The member has 3 points, so the rating page redirects to the error page.
        db.Execute("INSERT INTO Scripts (ModuleIDs, CatIDs, UserID, PortalIDs, ScriptType, ScriptText, Description) VALUES('|0|', '|0|', '0', '|0|', 'POINTS', '<Module8><PostLeaveComment>0</PostLeaveComment><PostRateList>5</PostRateList></Module8>', 'Pointing Options')")
        Dim ctx = Visit("rating.aspx", "", "1002")
        Call New clsRating().USR_Rating_Main()
        Assert.Contains("error.aspx?ErrorID=16159142019", ctx.Response.RedirectLocation)

        ' With exactly 5 points the cost is met, because an equal balance is enough, and no
        ' redirect is set.
        db.Execute("UPDATE Members SET UserPoints=5 WHERE UserID=1002")
        ctx = Visit("rating.aspx", "", "1002")
        Call New clsRating().USR_Rating_Main()
        Assert.Null(ctx.Response.RedirectLocation)
    End Sub

    <Fact>
    Public Sub KeyEditorReadsTheKeyAndChecksItsNameBeforeSaving()
        db.Execute("INSERT INTO AccessKeys (KeyName) VALUES('Guests')")
        ' The key's ID is generated by the database, so it is read back and passed to the editor
        ' as KeyID.
        Dim id = db.Value("SELECT ID FROM AccessKeys WHERE KeyName='Guests'")
        Visit("cwadmin/admclasses.aspx", "DoAction=ModifyKey&KeyID=" & id, "1001")
        Dim html = New clsClasses().ADM_Keys_Modify()
        Assert.Contains("Guests", html)
        ' Only the Verify function is cut out, from its opening line to the closing script tag.
        ' The asserts below therefore cannot match text elsewhere in the page.
        Dim script = html.Substring(html.IndexOf("function Verify(){"))
        script = script.Substring(0, script.IndexOf("</script>"))
        ' Leading and trailing spaces are trimmed before the empty check, so a name made only of
        ' spaces counts as missing.
        Assert.Contains("if (fieldValue(document.frmKey.KeyName).replace(/^\s+|\s+$/g, '') == ''){", script)
        Assert.Contains("atext = atext + unescape('Key Name: Required field.<br/>');", script)
        Assert.Contains("document.frmKey.submit();", script)
    End Sub

    <Fact>
    Public Sub SignupCheckShowsTheMissingFieldsInTheMessageBox()
        Visit("signup.aspx")
        Dim script = New clsMembers().PUB_Signup_Verify_Form("")
        Assert.StartsWith("<script type=""text/javascript"" language=""JavaScript"">", script)
        Assert.Contains("!/^[^@\s]+@[^@\s]+\.[^@\s]+$/.test(document.frmAccount.EmailAddress.value)", script)
        ' atext is the list the checks build, not a text to show as it stands.
        Assert.Contains("Modalbox.show(unescape('%3Cdiv class=%22MB_alert%22%3E') + atext + unescape('%3Cp align=%22center%22%3E", script)
    End Sub

    <Fact>
    Public Sub WithoutAValidSerialTheSiteIsADemoAndNoModuleIsLicensed()
        ' Module 2 starts activated and enabled, so a change to Activated can come only from
        ' saving the settings.
        db.Execute("INSERT INTO ModulesNPages (ModuleID, LinkText, Activated, Enable) VALUES(2, 'Advertising', 1, 1)")
        Visit("cwadmin/admsetup.aspx", "DoAction=SaveSettings&SerialNum=ABCD-1234-EFGH", "1001")
        Call New clsSetup().Settings_Save()
        ' Activated is a bit column, which Value turns into the text False through
        ' Convert.ToString.
        Assert.Equal("False", db.Value("SELECT Activated FROM ModulesNPages WHERE ModuleID=2"))
    End Sub
End Class
