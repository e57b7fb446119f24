''' <summary>The portal's database (db-create.sql on the SQL Server stand-in) and the SMTP stand-in.</summary>
Public Class PortalStubs
    Implements IDisposable
    ''' <summary>
    ''' One SqlServerStub serves the whole test class, and Dispose shuts it down.
    ''' </summary>
    Public ReadOnly Server As New SqlServerStub()
    ''' <summary>
    ''' A unique folder per fixture is passed to server.py as --dir. ReferAFriend reads the .eml
    ''' files written there.
    ''' </summary>
    Public ReadOnly MailDirectory As String = Path.Combine(Path.GetTempPath(), "smtpstub-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mailServer As Process

    Public Sub New()
        ' The test folder stands as the site root (Mono's web configuration reads these).
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        ' The app settings point at Server before the clsDBOpen below runs the schema.
        Server.UseAsAppSetting()
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        ' The walk climbs parent folders from the test's base directory until one holds
        ' stubs/smtp/server.py, and both the SQL script and the mail server are found from that
        ' folder. If no ancestor has it, GetDirectoryName finally returns Nothing and the
        ' constructor throws.
        Do Until File.Exists(Path.Combine(root, "stubs", "smtp", "server.py"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim db As New clsDBOpen()
        ' The script is cut at each [[GO]] marker with empty pieces dropped, and only pieces
        ' containing CREATE are run. Every other statement in the file is skipped, so the tables
        ' start empty.
        For Each statement In File.ReadAllText(Path.Combine(root, "001_ElnoVik", "site", "attachments", "sql", "db-create.sql")).Split({"[[GO]]"}, StringSplitOptions.RemoveEmptyEntries)
            If statement.Contains("CREATE") Then db.ExecuteSQL(0, statement)
        Next
        ' Port 0 lets the system pick a free port. Standard output is redirected so the chosen
        ' port can be read back.
        Dim info As New ProcessStartInfo("python3", """" & Path.Combine(root, "stubs", "smtp", "server.py") & """ --port 0 --dir """ & MailDirectory & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        mailServer = Process.Start(info)
        MailServerIP = "127.0.0.1:" & mailServer.StandardOutput.ReadLine().Split(" "c)(1)
    End Sub

    ''' <summary>
    ''' Set only by the constructor, once the server has reported its port.
    ''' </summary>
    Public ReadOnly MailServerIP As String

    ''' <summary>web.config's CONNECTION_STRING and MailServerIP (Mono reads another configuration once a request is current).</summary>
    Public Sub UseAsAppSettings()
        Server.UseAsAppSetting()
        ' The mail address is written after the connection string, so every request sees both.
        SqlServerStub.SetAppSetting("MailServerIP", MailServerIP)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill is only called on a process still running, since killing one that has exited raises
        ' an error.
        If Not mailServer.HasExited Then mailServer.Kill()
        If Directory.Exists(MailDirectory) Then Directory.Delete(MailDirectory, True)
        Server.Dispose()
    End Sub
End Class

''' <summary>
''' clsFunctions.FieldsCartRatings.vb (custom fields, filters, cart, ratings, activities, e-mail) through the
''' module classes that call it, on the stand-in database.
''' </summary>
Public Class FunctionsFieldsTests
    Implements IClassFixture(Of PortalStubs)
    Private ReadOnly stubs As PortalStubs
    ''' <summary>
    ''' Each test instance gets its own clsDBOpen. Tests use it both to insert rows and, through
    ''' Value, to read them back.
    ''' </summary>
    Private ReadOnly db As New clsDBOpen()

    Public Sub New(ByVal fixture As PortalStubs)
        stubs = fixture
        ' A request context and the app settings exist before any test body runs, because several
        ' tests insert rows through db before their first own Visit.
        Visit("default.aspx", "")
    End Sub

    ''' <summary>A request of a visitor (logged in as strUserID when given) on a site called "Test Site".</summary>
    Private Function Visit(ByVal page As String, ByVal query As String, Optional ByVal strUserID As String = "") As HttpContext
        Dim ctx = WebContext.Open(page, query)
        ' The settings are reapplied after WebContext.Open has made the new request current; doing
        ' it before would not carry over.
        stubs.UseAsAppSettings()
        ctx.Items("clsFunctions.SetupXML") = "<ROOTLEVEL><MODULE992><WebSiteName>Test Site</WebSiteName><CurrencyCode>USD</CurrencyCode><SiteLang>EN-US</SiteLang><RecPerAPage>20</RecPerAPage></MODULE992><MODULE8><CNRREnable>Yes</CNRREnable></MODULE8></ROOTLEVEL>"
        ' A non-empty strUserID logs the request in under the session key "Test UserID". An empty
        ' one leaves the visitor anonymous.
        If strUserID <> "" Then ctx.Session("Test UserID") = strUserID
        Return ctx
    End Function

    ''' <summary>Runs a module function that ends by redirecting (Response.Redirect ends the request).</summary>
    Private Shared Sub RunUntilRedirect(ByVal job As Action)
        ' Both ways a redirect ends the request are swallowed, and ResetAbort lets the thread go
        ' on to the test's asserts. Any other exception still fails the test.
        Try
            job()
        Catch ex As Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
        Catch ex As HttpException
        End Try
    End Sub

    Private Function Value(ByVal sql As String) As String
        Dim ds = db.ExecuteSQL(1, sql)
        ' When no row comes back, the message carries the SQL and the server's error output.
        Assert.True(ds IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0, "no row: " & sql & stubs.Server.ErrorOutput)
        ' The first column of the first row is returned. Convert.ToString turns a DBNull into an
        ' empty string.
        Return Convert.ToString(ds.Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub CartLinePricesTheChosenOptionAndKeepsItsAnswer()
        ' Mug costs 10, and field 600 applies to module 41 and product 500. Choosing Red adds 2.5,
        ' so adding with Custom600=red must price the line at 10 + 2.5 = 12.5.
        db.ExecuteSQL(0, "INSERT INTO ShopProducts (ProductID,ProductName,UnitPrice,SalePrice,RecurringPrice,ModuleID,Active) VALUES('500','Mug','10','0','0','41','1')")
        db.ExecuteSQL(0, "INSERT INTO CustomFields (FieldID,FieldName,ModuleIDs,AnswerType,PortalIDs,UniqueIDs,FieldType,Weight) VALUES('600','Colour','|41|','DropdownS','|0|','|500|','WE','1')")
        db.ExecuteSQL(0, "INSERT INTO CustomFieldOptions (OptionID,FieldID,OptionName,OptionValue,Price,Weight) VALUES('601','600','Red','red','2.5','1')")
        db.ExecuteSQL(0, "INSERT INTO CustomFieldOptions (OptionID,FieldID,OptionName,OptionValue,Price,Weight) VALUES('602','600','Blue','blue','0','2')")
        Dim ctx = Visit("addcart.aspx", "ProductID=500&ModuleID=41&Custom600=red")
        RunUntilRedirect(Sub() Call New clsAddCart().USR_Add_Cart())

        ' USR_Add_Cart leaves the new invoice's id in the session, and the queries below read it
        ' from there.
        Dim invoiceID = CStr(ctx.Session("InvoiceID"))
        Assert.Equal(12.5, CDbl(Value("SELECT UnitPrice FROM Invoices_Products WHERE InvoiceID='" & invoiceID & "' AND ProductID='500'")))
        Dim lineID = Value("SELECT InvoiceProductID FROM Invoices_Products WHERE InvoiceID='" & invoiceID & "'")
        ' The answer is stored with the cart line's id in UserID, so each line keeps its own
        ' choice.
        Assert.Equal("red", Value("SELECT FieldValue FROM CustomFieldUsers WHERE FieldID='600' AND UniqueID='500' AND UserID='" & lineID & "'"))

        ' The cart line shows the answer; the field's input shows it chosen, with its price.
        Dim component As New clsFunctions
        Visit("viewcart.aspx", "")
        Assert.Contains("Colour: red", component.Custom_Fields_ShopCart(lineID, "500"))
        Dim input = component.Custom_Fields_Input("frmShopMall", "DropdownS", "600", lineID, 41, "500", "1m")
        Assert.Contains("<option value=""red"" selected=""selected"">Red (+$2.50)</option>", input)
        Assert.Contains("<option value=""blue"">Blue</option>", input)
    End Sub

    <Fact>
    Public Sub LinkSearchKeepsToTheSearchedCustomFieldAnswer()
        ' Field 700 is marked searchable for module 19. Each entry below reads
        ' "id|description|answer".
        db.ExecuteSQL(0, "INSERT INTO Categories (CatID,Sharing) VALUES('710','0')")
        db.ExecuteSQL(0, "INSERT INTO CustomFields (FieldID,FieldName,ModuleIDs,AnswerType,PortalIDs,FieldType,Searchable,Weight) VALUES('700','Language','|19|','ShortAnswer','|0|','WE','1','1')")
        For Each link In {"711|Alpha site|Dutch", "712|Beta site|English"}
            Dim parts = link.Split("|"c)
            db.ExecuteSQL(0, "INSERT INTO LinksWebsites (LinkID,LinkName,Description,CatID,Approved,PortalID,UserID) VALUES('" & parts(0) & "','L" & parts(0) & "','" & parts(1) & "','710','1','0','u-link')")
            ' Each link's answer is saved through a request carrying Custom700, which is the way
            ' the module's form would post it.
            Visit("links.aspx", "Custom700=" & parts(2), "u-link")
            Call New clsFunctions().Custom_Fields_Answers_Save(19, parts(0), "u-link")
        Next

        ' Both descriptions contain "site". The answer filter "dutch" must then narrow the results
        ' to link 711, though it differs in case from the stored "Dutch".
        Visit("links.aspx", "DoAction=Search&Keywords=site&Custom700=dutch")
        Dim html = New clsLinks().PUB_Links_Search("links.aspx")
        Assert.Contains("Alpha site", html)
        Assert.DoesNotContain("Beta site", html)
        Visit("links.aspx", "DoAction=Search&Keywords=site")
        Assert.Contains("Beta site", New clsLinks().PUB_Links_Search("links.aspx"))
    End Sub

    <Fact>
    Public Sub GuestbookEntryIsChangedOnlyByItsAuthor()
        ' The entry belongs to u-gb1. The first save as u-gb2 must leave it unchanged, and the
        ' second, as the author, must change it.
        db.ExecuteSQL(0, "INSERT INTO Guestbook (EntryID,UserID,PortalID,Message) VALUES('801','u-gb1','0','Mine')")
        Visit("guestbook.aspx", "DoAction=SaveEntry&EntryID=801&Message=Changed", "u-gb2")
        RunUntilRedirect(Sub() Call New clsGuestbook().PUB_Guestbook_Save(False))
        Assert.Equal("Mine", Value("SELECT Message FROM Guestbook WHERE EntryID='801'"))
        Visit("guestbook.aspx", "DoAction=SaveEntry&EntryID=801&Message=Changed", "u-gb1")
        RunUntilRedirect(Sub() Call New clsGuestbook().PUB_Guestbook_Save(False))
        Assert.Equal("Changed", Value("SELECT Message FROM Guestbook WHERE EntryID='801'"))
    End Sub

    <Fact>
    Public Sub ActivityIsWrittenAndTheListKeepsToTheFilteredType()
        db.ExecuteSQL(0, "INSERT INTO Members (UserID,Username) VALUES('u-act','alice')")
        For Each act In {"LOGIN|[[Username]] logged in", "SIGNUP|[[Username]] signed up"}
            ' The description is escaped for the query string. Its [[Username]] placeholder
            ' appears filled in as "alice" in the list below.
            Visit("admactivities.aspx", "DoAction=SaveActivity&UserID=u-act&PageName=admactivities.aspx&ActType=" & act.Split("|"c)(0) & "&ActDescription=" & Uri.EscapeDataString(act.Split("|"c)(1)))
            RunUntilRedirect(Sub() Call New clsActivities().ADM_Activity_Modify("admactivities.aspx", "u-act"))
        Next
        Assert.Equal("LOGIN", Value("SELECT ActType FROM Activities WHERE UserID='u-act' AND Description LIKE '%logged in%'"))

        ' %7c is "|", so the filter value arrives as |LOGIN|.
        Visit("admactivities.aspx", "fActType=%7cLOGIN%7c")
        Dim html = New clsActivities().ADM_Activity_Main("admactivities.aspx?", False, "u-act")
        Assert.Contains("alice logged in", html)
        Assert.DoesNotContain("signed up", html)
        ' The filter stays in force for the list's own form and the filter panel's form.
        Assert.Contains("<input type=""hidden"" name=""fActType"" value=""|LOGIN|""/>", html)
        Assert.Contains("<form name=""frmApplyFilter""", html)
        ' The same request's filter is turned into SQL: |LOGIN| becomes IN ('LOGIN').
        Assert.Equal(" WHERE ActType IN ('LOGIN')", New clsFunctions().Filter_Where_Clause(998, True, ""))
    End Sub

    <Fact>
    Public Sub RatingIsSavedOncePerVisitorAndAveragedInStars()
        ' Visitor u-r1 rates twice, and the second rating must be refused. The next visit then
        ' shows that u-r1 has already rated.
        Visit("rating.aspx", "DoAction=SaveRating&ArticleID=77&Rating=4", "u-r1")
        RunUntilRedirect(Sub() Call New clsRating().USR_Rating_Main())
        Visit("rating.aspx", "DoAction=SaveRating&ArticleID=77&Rating=1", "u-r1")
        RunUntilRedirect(Sub() Call New clsRating().USR_Rating_Main())
        Visit("rating.aspx", "ArticleID=77", "u-r1")
        Assert.Contains("You have already rated this resource", New clsRating().USR_Rating_Main())
        Visit("rating.aspx", "DoAction=SaveRating&ArticleID=77&Rating=9", "u-r2")
        RunUntilRedirect(Sub() Call New clsRating().USR_Rating_Main())
        ' The AJAX save adds u-r2's rating of 2 for UniqueID 77 and returns the star strip.
        Visit("comment_ajax.aspx", "Show=RateStars&Save=Yes&ModuleID=35&UniqueID=77&Rating=2", "u-r2")
        Dim stars = New clsComments().PUB_Comments_AJAX()

        ' 4 and 2 (the 1 came second from the same visitor, the 9 is no rating): 3 stars of 2 ratings.
        Assert.Equal(3, (stars.Length - stars.Replace("star1.gif", "").Length) \ "star1.gif".Length)
        Assert.Equal(2, (stars.Length - stars.Replace("star2.gif", "").Length) \ "star2.gif".Length)
        Assert.Contains("(2 ratings)", stars)
    End Sub

    <Fact>
    Public Sub ReferAFriendMailReachesTheSiteMailServer()
        ' rndNumber must equal the session's vcode (set just below), or the form is not sent.
        Dim ctx = Visit("refer.aspx", "DoAction=Send&rndNumber=X1&URL=/articles.aspx&FromEmailAddress=me%40a.test&ToEmailAddress1=friend%40b.test&Subject=Look&EmailBody=Hello%20there")
        ctx.Session("vcode") = "X1"
        ' MODULE991 supplies the site address the mail is sent from.
        ctx.Items("clsFunctions.SetupXML") = CStr(ctx.Items("clsFunctions.SetupXML")).Replace("</ROOTLEVEL>", "<MODULE991><AdminEmailAddress>site@c.test</AdminEmailAddress></MODULE991></ROOTLEVEL>")
        Assert.Contains("successfully sent", New clsRefer().USR_Refer_Main())

        ' Assert.Single requires exactly one .eml file in the mail folder and returns its path.
        Dim mail = File.ReadAllText(Assert.Single(Directory.GetFiles(stubs.MailDirectory, "*.eml")))
        Assert.Contains("X-Rcpt-To: <friend@b.test>", mail)
        Assert.Contains("Subject: Look", mail)
        ' The mail goes out from the site's address; the sender is its reply address.
        Assert.Contains("From: site@c.test", mail)
        Assert.Contains("Reply-To: me@a.test", mail)
        Assert.Contains("Hello there", mail)
    End Sub
End Class
