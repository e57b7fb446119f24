<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The portal database with the installer's default rows, for the template zones (clsTemplate).</summary>
Public Class TemplateDatabase
    Inherits PortalDatabase

    Public Sub New()
        ' Runs the create script and then the data script, so the installer's default pages exist,
        ' such as page 12 for forums.aspx and page 39 used below.
        MyBase.New("db-create.sql", "db-data.sql")
    End Sub
End Class

''' <summary>The master page's zones and the skin tokens clsReplace hands to clsTemplate.</summary>
Public Class TemplateTests
    Implements IClassFixture(Of TemplateDatabase)

    Private ReadOnly db As TemplateDatabase
    ''' <summary>
    ''' Menu5Text names menu 5, ads are enabled with a _blank target for sponsors, and the stats
    ''' counter is turned off.
    ''' </summary>
    Private Const SetupXML As String = "<ROOTLEVEL><MODULE992><WebSiteName>Lakeside</WebSiteName><SiteLang>EN-US</SiteLang></MODULE992>" &
        "<MODULE993><Menu5Text>Side Menu</Menu5Text></MODULE993><MODULE2><AdsEnable>Enable</AdsEnable><SponsorsTarget>_blank</SponsorsTarget></MODULE2>" &
        "<MODULE26><StatsEnableCounter>No</StatsEnableCounter></MODULE26></ROOTLEVEL>"

    ''' <summary>
    ''' Run before each test. It clears ads, zones, stats and SEO titles, deletes the PageID 200
    ''' rows that earlier tests added, and moves page 12 into menu 5 with the title, description and
    ''' keywords that the SEO test checks.
    ''' </summary>
    Public Sub New(ByVal database As TemplateDatabase)
        db = database
        For Each table In {"Advertisements", "TargetZones", "PageStats", "SEOTitles"}
            db.Execute("DELETE FROM " & table)
        Next
        db.Execute("DELETE FROM ModulesNPages WHERE PageID=200")
        db.Execute("UPDATE ModulesNPages SET MenuID=5, PageTitle='Forums Home', Description='Talk <b>here</b>', Keywords='forum,talk' WHERE PageID=12")
    End Sub

    Private Shared Function Visit(ByVal page As String, Optional ByVal query As String = "") As HttpContext
        Dim ctx = WebContext.Open(page, query)
        ctx.Items("clsFunctions.SetupXML") = SetupXML
        Return ctx
    End Function

    ''' <summary>
    ''' Adds a module 0 page in menu 5, linked through viewpage.aspx. The menu test shows that an
    ''' empty accessKeys lets any visitor see the page.
    ''' </summary>
    Private Sub AddPage(ByVal pageID As String, ByVal linkText As String, ByVal enable As String, ByVal weight As String, ByVal accessKeys As String, Optional ByVal pageText As String = "")
        db.Execute("INSERT INTO ModulesNPages (ModuleID, PageID, LinkText, PageTitle, UserPageName, MenuID, Activated, Enable, Weight, AccessKeys, EditKeys, PageText) " &
                   "VALUES(0, " & pageID & ", '" & linkText & "', '', 'viewpage.aspx', 5, 1, " & enable & ", " & weight & ", '" & accessKeys & "', '', '" & pageText & "')")
    End Sub

    <Fact>
    Public Sub SiteMenuTokenListsItsMenusPagesAndAdminPagesShowTheModuleMenu()
        ' Three pages share PageID 200: an enabled open one at weight 0, a disabled one at weight
        ' 1, and one needing key 99 at weight 2.
        AddPage("200", "About Us", "1", "0", "")
        AddPage("200", "Hidden Page", "0", "1", "")
        AddPage("200", "Staff Only", "1", "2", "|99|")
        Dim aboutID = db.Value("SELECT ID FROM ModulesNPages WHERE LinkText='About Us'")
        Visit("forums.aspx")

        ' The token is replaced for page 12 and a visitor IP, and the list is built from menu 5's
        ' rows.
        Dim html = New clsReplace().Replace_Functions("<div>[[SiteMenu5]]</div>", 12, "127.0.0.1")

        Assert.Contains("viewpage.aspx?ID=" & aboutID, html)
        Assert.Contains("forums.aspx", html)
        ' Weight order; the current module's link is marked; disabled pages and pages the visitor
        ' holds no key for are left out.
        Assert.True(html.IndexOf("About Us") < html.IndexOf("Forums"), html)
        ' The selected item is the line holding the forums.aspx link, because the request is for
        ' page 12.
        Assert.Matches("<li class=""selected"">[^\n]*forums\.aspx", html)
        Assert.DoesNotContain("Hidden Page", html)
        Assert.DoesNotContain("Staff Only", html)
        Assert.DoesNotContain("[[SiteMenu5]]", html)

        Visit("cwadmin/admzones.aspx", "DoAction=ModifyZone&ModuleID=2")
        ' &amp; is decoded so the asserts can match plain query strings.
        Dim admin = New clsZones().Zone_Modify().Replace("&amp;", "&")
        Assert.Contains("/cwadmin/admadvertising.aspx?ModuleID=2&PortalID=0", admin)
        Assert.Contains("/cwadmin/admsetup.aspx?DoAction=Main&ModuleID=2", admin)
        Assert.Contains("/cwadmin/admsecurity.aspx?DoAction=Main&ModuleID=2", admin)
    End Sub

    <Fact>
    Public Sub AdZoneTokenShowsARunningAdAimedAtThePageAndCountsTheExposure()
        ' Both zones belong to module 2, the advertising module, and the ads below name them in
        ' AdType.
        db.Execute("INSERT INTO TargetZones (ZoneName, ZoneID, ModuleID) VALUES ('Top', 501, 2)")
        db.Execute("INSERT INTO TargetZones (ZoneName, ZoneID, ModuleID) VALUES ('Side', 502, 2)")
        ' Every ad starts yesterday, and all but ad 3 end 30 days ahead.
        Dim start = Today.AddDays(-1).ToString("yyyy-MM-dd"), ends = Today.AddDays(30).ToString("yyyy-MM-dd")
        ' Fields in order are AdID, zone, PageIDs, exposures so far, maximum exposures, end date,
        ' UseHTML, HTML and image. Ad 2 has used 100 of 100 exposures, ad 3 ends yesterday, ad 4
        ' is aimed at page 9, and ad 5 is an image ad in Side with no page list.
        For Each ad In {"1, 'Top', '|12|', 0, 100, '" & ends & "', 1, '<b>ad-forums</b>', ''",
                        "2, 'Top', '|12|', 100, 100, '" & ends & "', 1, '<b>ad-used-up</b>', ''",
                        "3, 'Top', '|12|', 0, 100, '" & Today.AddDays(-1).ToString("yyyy-MM-dd") & "', 1, '<b>ad-ended</b>', ''",
                        "4, 'Top', '|9|', 0, 100, '" & ends & "', 1, '<b>ad-faq</b>', ''",
                        "5, 'Side', '', 0, 100, '" & ends & "', 0, '', 'banner5.gif'"}
            ' The remaining values give every ad the same site URL, 0 of 100 clicks, yesterday's
            ' start, status 1, and no category or portal list.
            db.Execute("INSERT INTO Advertisements (AdID, AdType, PageIDs, TotalExposures, MaxExposures, EndDate, UseHTML, HTMLCode, ImageURL, SiteURL, TotalClicks, MaxClicks, StartDate, Status, CatIDs, PortalIDs, Description) " &
                       "VALUES (" & ad & ", 'http://ads.test/', 0, 100, '" & start & "', 1, '', '', 'Banner')")
        Next
        Visit("forums.aspx")

        Dim html = New clsReplace().Replace_Functions("[[Ads|Top]] [[Ads|Side]]", 12, "127.0.0.1")

        Assert.Contains("<b>ad-forums</b>", html)
        ' The image ad links through AdRedirect with its own ID, not straight to the site URL.
        Assert.Contains("default.aspx?DoAction=AdRedirect&AdID=5", html.Replace("&amp;", "&"))
        Assert.Contains("banner5.gif", html)
        ' Showing ad 1 once raised its exposure count from 0 to 1.
        Assert.Equal("1", db.Value("SELECT TotalExposures FROM Advertisements WHERE AdID=1"))
        Visit("faq.aspx")
        ' On page 9 only the ad aimed at that page appears. The used-up ad, the ended ad and the
        ' ad for page 12 are all left out.
        html = New clsReplace().Replace_Functions("[[Ads|Top]]", 9, "127.0.0.1")
        Assert.Contains("<b>ad-faq</b>", html)
        Assert.DoesNotContain("ad-forums", html)
        Assert.DoesNotContain("ad-used-up", html)
        Assert.DoesNotContain("ad-ended", html)
    End Sub

    <Fact>
    Public Sub AdWithoutExposureOrClickLimitIsShown()
        db.Execute("INSERT INTO TargetZones (ZoneName, ZoneID, ModuleID) VALUES ('Top', 501, 2)")
        ' A MaxExposures and MaxClicks of 0 mean no limit, not a limit already reached, so the ad
        ' still shows.
        db.Execute("INSERT INTO Advertisements (AdID, AdType, PageIDs, TotalExposures, MaxExposures, EndDate, UseHTML, HTMLCode, ImageURL, SiteURL, TotalClicks, MaxClicks, StartDate, Status, CatIDs, PortalIDs, Description) " &
                   "VALUES (6, 'Top', '|12|', 0, 0, '" & Today.AddDays(30).ToString("yyyy-MM-dd") & "', 1, '<b>ad-no-limit</b>', '', 'http://ads.test/', 0, 0, '" & Today.AddDays(-1).ToString("yyyy-MM-dd") & "', 1, '', '', 'Banner')")
        Visit("forums.aspx")
        Assert.Contains("<b>ad-no-limit</b>", New clsReplace().Replace_Functions("[[Ads|Top]]", 12, "127.0.0.1"))
    End Sub

    <Fact>
    Public Sub PageTextAndSeoTextsComeFromThePagesRowAndTheSeoTitles()
        AddPage("200", "About Us", "1", "0", "")
        ' The page text carries a token, so the asserts check that tokens inside page text are
        ' replaced as well.
        db.Execute("UPDATE ModulesNPages SET PageText='<p>Earn with us.</p>[[SiteMenu5]]' WHERE PageID=39")
        Visit("affiliates/account.aspx", "DoAction=AffiliateImages")
        Dim html = New clsAccount().USR_Affiliate_Images()
        Assert.Contains("<p>Earn with us.</p>", html)
        Assert.Contains("About Us", html)

        Visit("forums.aspx")
        ' The result has three parts joined by |$$|: the title followed by " - " and the site
        ' name, the description with its tags removed, and the keywords. A non-empty second
        ' argument replaces the page title.
        Assert.Equal("Forums Home - Lakeside|$$|Talk here|$$|forum,talk", New clsTemplate().USR_Page_SEO(12, ""))
        Assert.Equal("Topic 7 - Lakeside|$$|Talk here|$$|forum,talk", New clsTemplate().USR_Page_SEO(12, "Topic 7"))
        ' An SEOTitles row matching the path and query overrides the title and description, while
        ' the keywords still come from the page row.
        db.Execute("INSERT INTO SEOTitles (PageURL, PageTitle, Description) VALUES ('/forums.aspx?DoAction=Search', 'Search the forums', 'Find a topic')")
        Visit("forums.aspx", "DoAction=Search")
        Assert.Equal("Search the forums - Lakeside|$$|Find a topic|$$|forum,talk", New clsTemplate().USR_Page_SEO(12, ""))
    End Sub

    <Fact>
    Public Sub PageViewsAreCountedPerDayAndVisitorForTheStatsPages()
        Visit("forums.aspx")
        Dim template As New clsTemplate
        template.User_Page_Stats(12)
        ' Two views by the same request and visitor count as two page views but one unique view.
        template.User_Page_Stats(12)
        Visit("faq.aspx")
        ' A new request, and therefore a new session, for page 9 adds a third view and a second
        ' unique view.
        Call New clsTemplate().User_Page_Stats(9)

        ' Both pages share one row for the portal and day, holding 3 views and 2 unique views.
        Assert.Equal("1", db.Value("SELECT Count(*) FROM PageStats WHERE PortalID=0"))
        Assert.Equal("3", db.Value("SELECT PageViews FROM PageStats WHERE PortalID=0"))
        Assert.Equal("2", db.Value("SELECT UniqueViews FROM PageStats WHERE PortalID=0"))
        Dim stats = New clsSiteStats().ADM_Site_Stats()
        ' The stats page shows the unique count of 2 and the view count of 3 from that row.
        Assert.Contains("<td width=""100"">2</td>", stats)
        Assert.Contains("<td width=""100"">3</td>", stats)
    End Sub
End Class
