''' <summary>
''' clsFunctions.Settings.vb (settings, language, formats) through the module classes that use it.
''' The SETUP script is the one Setup reads from table Scripts once per request; these tests
''' hand it to the request as that read would leave it, so they need no database.
''' </summary>
Public Class FunctionsSettingsTests
    Implements IDisposable

    ''' <summary>
    ''' The language files are written under skins/public/xml in the test output folder, and Dispose
    ''' deletes the whole skins folder after each test.
    ''' </summary>
    Private ReadOnly langFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "skins", "public", "xml")

    Public Sub New()
        ' The test folder stands as the site root (Mono's web configuration reads these).
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
    End Sub

    ''' <summary>
    ''' Builds the setup XML from the MODULE992 contents plus any other module elements. A given
    ''' userLang goes into the session as UserLang, the language the visitor chose.
    ''' </summary>
    Private Shared Function Site(ByVal module992 As String, Optional ByVal otherModules As String = "", Optional ByVal userLang As String = "") As HttpContext
        Dim ctx = WebContext.Open("default.aspx")
        ctx.Items("clsFunctions.SetupXML") = "<ROOTLEVEL><MODULE992>" & module992 & "</MODULE992>" & otherModules & "</ROOTLEVEL>"
        If userLang <> "" Then ctx.Session("UserLang") = userLang
        Return ctx
    End Function

    ''' <summary>
    ''' The files are named after the code, for example langNL-NL.xml. The clsFunctions cache is
    ''' cleared after writing, so the new file is read rather than anything cached by an earlier
    ''' test.
    ''' </summary>
    Private Sub WriteLanguage(ByVal code As String, ByVal phrases As String)
        Directory.CreateDirectory(langFolder)
        File.WriteAllText(Path.Combine(langFolder, "lang" & code & ".xml"), "<LANGUAGE>" & phrases & "</LANGUAGE>")
        Call New clsFunctions().Cache_Remove()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "skins")) Then Directory.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "skins"), True)
    End Sub

    <Fact>
    Public Sub PcrLoaderReadsItsModuleSettings()
        ' The PCR settings come from MODULE58. The password p&amp;w is read from the XML as p&w
        ' and appears HTML-encoded again in the link.
        Site("<SiteLang>EN-US</SiteLang>", "<MODULE58><PCRDomain>pcr.test</PCRDomain><PCRDBID>D1</PCRDBID><PCRUser>ann</PCRUser><PCRPass>p&amp;w</PCRPass></MODULE58>")
        Dim html = New clsPCR().ADM_PCR_Load_PCR()
        Assert.Contains("http://pcr.test/pcrbin/default.asp?auto=autologon&databaseid=D1&username=ann&password=p&amp;w", html)
    End Sub

    <Fact>
    Public Sub HttpPostSendsItsDataAndReturnsTheWholeReply()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        ' Port 0 lets the system pick a free port. The probe is stopped at once so HttpListener
        ' can listen on that same number.
        probe.Start() : Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port : probe.Stop()
        Using listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            ' The server answers with the request method, a line feed and the whole body it
            ' received. The reply therefore proves that both the verb and the full posted data
            ' came through.
            Dim server = Threading.Tasks.Task.Run(Sub()
                                                      Dim c = listener.GetContext()
                                                      Dim reply = Text.Encoding.UTF8.GetBytes(c.Request.HttpMethod & vbLf & New StreamReader(c.Request.InputStream).ReadToEnd())
                                                      c.Response.OutputStream.Write(reply, 0, reply.Length)
                                                      c.Response.Close()
                                                  End Sub)
            Assert.Equal("POST" & vbLf & "<caInfo/>", New clsHTTPPost().Send("http://127.0.0.1:" & port & "/pcrbin/commwiz.exe", "<caInfo/>"))
            ' Wait also rethrows any exception raised inside the server task, so a failure there
            ' fails the test.
            server.Wait()
        End Using
    End Sub

    <Fact>
    Public Sub SetupFallsBackToAnotherModuleThenToTheDefaults()
        Site("<SiteLang>EN-US</SiteLang>", "<MODULE997><SignupAgreement>Be &amp; stay nice</SignupAgreement></MODULE997><MODULE991><AdminEmailAddress>a@b.test</AdminEmailAddress></MODULE991>")
        ' SignupAgreement is read from MODULE997 with &amp; decoded to &.
        Assert.Equal("Be & stay nice", New clsSignup().Signup_Load_Agreement())
        Dim component As New clsFunctions
        ' AdminEmailAddress lives under MODULE991 but callers ask module 992 for it.
        Assert.Equal("a@b.test", component.Setup(992, "AdminEmailAddress"))
        ' RecPerAPage is set in no module here, so 20 comes from the defaults.
        Assert.Equal("20", component.Setup(992, "RecPerAPage"))
    End Sub

    <Fact>
    Public Sub OrderStatusIsTranslatedIntoTheVisitorsLanguage()
        ' ~~1~~ marks where the formatted price goes, so the second phrase translates the yearly
        ' price text whatever the amount.
        WriteLanguage("NL-NL", "<PHRASE><ORIGINAL>Paid</ORIGINAL><TRANSLATION>Betaald</TRANSLATION></PHRASE>" &
                               "<PHRASE><ORIGINAL>~~1~~/year</ORIGINAL><TRANSLATION>~~1~~ per jaar</TRANSLATION></PHRASE>")
        ' The site language is EN-US, but the session's UserLang of NL-NL decides the translation.
        Site("<SiteLang>EN-US</SiteLang><CurrencyCode>USD</CurrencyCode>", "", "NL-NL")
        Assert.Equal("Betaald", New clsInvoices().PUB_Order_Status(1))
        ' The file has no phrase for Not Paid, so the English text comes back as it stands.
        Assert.Equal("Not Paid", New clsInvoices().PUB_Order_Status(0))
        ' A price of 12.5 with period 1y gives $12.50/year, and only the text around it is
        ' translated; the currency stays dollars.
        Assert.Contains("$12.50 per jaar", New clsAccount().USR_Memberships_Pricing(0, 12.5, "1y"))
    End Sub

    <Fact>
    Public Sub SiteLanguageTranslatesWhenTheVisitorChoseNone()
        WriteLanguage("FR-FR", "<PHRASE><ORIGINAL>Paid</ORIGINAL><TRANSLATION>Pay&#233;</TRANSLATION></PHRASE>")
        ' The site language is written as fr-FR in lowercase and still finds langFR-FR.xml. No
        ' UserLang is in the session, so the site language is the one used.
        Site("<SiteLang>fr-FR</SiteLang>")
        Assert.Equal("Payé", New clsInvoices().PUB_Order_Status(1))
    End Sub

    <Fact>
    Public Sub MembershipPricesFollowTheCurrencySettings()
        ' With FCURDEC set to Yes, amounts get two decimals and a thousands separator: 1234.5
        ' becomes $1,234.50 and 10 becomes $10.00/month.
        Site("<SiteLang>EN-US</SiteLang><CurrencyCode>USD</CurrencyCode><FCURDEC>Yes</FCURDEC>")
        Dim html = New clsAccount().USR_Memberships_Pricing(1234.5, 10, "")
        Assert.Contains("$1,234.50<br/>", html)
        Assert.Contains("$10.00/month", html)
        Site("<SiteLang>EN-US</SiteLang><CurrencyCode>EUR</CurrencyCode><FCURDEC>No</FCURDEC>")
        ' With EUR and FCURDEC set to No, 7.5 keeps its own single decimal and shows as €7.5.
        Assert.Contains("€7.5<br/>", New clsAccount().USR_Memberships_Pricing(7.5, 0, ""))
    End Sub

    <Fact>
    Public Sub AdvertisingStatusComparesShownDatesWithToday()
        ' A TimeOffset of 0 keeps the site's today equal to the test machine's date.
        Site("<SiteLang>EN-US</SiteLang><TimeOffset>0</TimeOffset>")
        Dim ads As New clsAdvertising
        ' The result is SD when the start date is after today and ED when the end date is before
        ' today. It is AA when today lies within the range, counting both end days.
        Assert.Equal("SD", ads.PUB_Advertising_Status(0, 10, 0, 10, Today.AddDays(1), Today.AddDays(5)))
        Assert.Equal("ED", ads.PUB_Advertising_Status(0, 10, 0, 10, Today.AddDays(-5), Today.AddDays(-1)))
        Assert.Equal("AA", ads.PUB_Advertising_Status(0, 10, 0, 10, Today, Today))
    End Sub

    <Fact>
    Public Sub DatesForTheDatabaseAreSortableAndShownDatesUseTheSiteLanguage()
        Site("<SiteLang>NL-NL</SiteLang><TimeOffset>2</TimeOffset>")
        Dim component As New clsFunctions
        Dim d As New Date(2024, 3, 5, 22, 15, 0)
        ' Format 6 with offset 0 gives a sortable date and time, as does the YMD enum overload.
        Assert.Equal("2024-03-05 22:15:00", component.Format_Date(d, 6, 0))
        Assert.Equal("2024-03-05 22:15:00", component.Format_Date(d, clsFunctions.enumFormat_Date.YMD))
        Assert.Equal("2024-03-05", component.Format_Date(d, 1, 0))
        ' With the second argument 1 the two-hour offset is added. 22:15 plus 2 hours passes
        ' midnight, so 5 March becomes 6-3-2024, in Dutch day-month-year order without leading
        ' zeros.
        Assert.Equal("6-3-2024", component.Format_Date(d, 1, 1))
        ' A value that is not a date comes back unchanged rather than raising an error.
        Assert.Equal("not a date", component.Format_Date("not a date", 1, 1))
        Assert.False(component.isUSDate)
        Assert.Equal("%d-%m-%Y", component.GetDateFormat)
    End Sub

    <Fact>
    Public Sub DataValuesAreQuotedAndNullsOpened()
        WebContext.Open("default.aspx")
        Dim component As New clsFunctions
        ' Single quotes are doubled for use inside SQL text, and DBNull becomes an empty string.
        Assert.Equal("O''Brien", component.FixWord("O'Brien"))
        Assert.Equal("", component.FixWord(DBNull.Value))
        Assert.Null(component.openNull(DBNull.Value))
        ' A date goes through openNull as a date, which the DateDiff of exactly one day to the
        ' next day proves.
        Dim posted As Object = component.openNull(New Date(2024, 1, 2))
        Assert.Equal(1L, DateDiff(DateInterval.Day, posted, New Date(2024, 1, 3)))
        ' With False, DBNull becomes an empty string instead of Nothing. With True, a string gets
        ' its quotes doubled as FixWord does.
        Assert.Equal("", component.openNull(DBNull.Value, False))
        Assert.Equal("It''s", component.openNull("It's", True))
        ' Both the text True and the number 1 count as true, and DBNull counts as false.
        Assert.True(component.openBoolean("True") And component.openBoolean(1) And Not component.openBoolean(DBNull.Value))
    End Sub

    <Fact>
    Public Sub RemoveHtmlLeavesTheText()
        WebContext.Open("default.aspx")
        ' Tags, script contents and HTML comments are dropped and &amp; is decoded, leaving only
        ' the visible text.
        Assert.Equal("Hi Tom & Ann", New clsFunctions().RemoveHTML("<p>Hi <b>Tom</b> &amp; Ann<script>alert(1)</script></p><!-- x -->"))
        ' Page names keep letters, digits and underscores. "My page-1!" becomes My_page1: the
        ' space turns into _, while the hyphen and the ! are dropped.
        Assert.Equal("My_page1", New clsUserPages().USR_UPages_Get_PageName("My page-1!"))
    End Sub

    <Fact>
    Public Sub FacesOfTheChatPickerBecomeItsImages()
        WebContext.Open("default.aspx")
        ' [:D] is replaced by admin/big.gif and [8] by admin/8ball.gif, and no face code is left
        ' in the text.
        Dim html As String = New clsFunctions().CleanFaces("Hi [:D] and [8]")
        Assert.Contains("admin/big.gif", html)
        Assert.Contains("admin/8ball.gif", html)
        Assert.DoesNotContain("[:D]", html)
    End Sub
End Class
