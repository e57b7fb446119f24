''' <summary>The community and content modules (forums, articles, blogs, news, FAQ, links, comments, ratings, polls, guestbook, RSS, search, site map) through the running site.</summary>
Public Class CommunityTests
    Implements IClassFixture(Of PortalSite)

    Private ReadOnly site As PortalSite
    ''' <summary>
    ''' Names already signed up, keyed by the site's port plus the name. Because the set is Shared,
    ''' it outlives the new class instance xUnit builds for each test, so each member is created
    ''' once per running site.
    ''' </summary>
    Private Shared ReadOnly Members As New HashSet(Of String)

    Public Sub New(ByVal fixture As PortalSite)
        site = fixture
    End Sub

    ''' <summary>
    ''' Returns a browser logged in as the given user, signing the name up on its first use.
    ''' </summary>
    Private Function LoggedIn(ByVal user As String) As Browser
        Dim b As New Browser(site)
        ' The lock keeps concurrent tests from signing up the same name twice. HashSet.Add returns
        ' False for a key already present, so the signup runs only on a name's first call.
        SyncLock Members
            If user <> "admin" AndAlso Members.Add(site.SitePort & user) Then
                ' The nested call for admin skips the signup branch. It turns SignupVerify off in
                ' setup module 997 so that the new member can log in at once.
                Dim admin As Browser = LoggedIn("admin")
                admin.Submit(admin.Get("cwadmin/admsetup.aspx?ModuleID=997"), "SetupForm", New Dictionary(Of String, String) From {{"SignupVerify", "No"}})
                b.Post("signup.aspx?DoAction=SaveSignup", "Username=" & user & "&Password=Pass1&PasswordRe=Pass1&EmailAddress=" & user & "@example.com&FirstName=" & user & "&LastName=Grower")
            End If
        End SyncLock
        b.Post("login.aspx?DoAction=Validate", "Username=" & user & "&Password=" & If(user = "admin", "Secret1", "Pass1"))
        ' A good login redirects to account.aspx; any other answer fails the test here.
        Assert.Contains("account.aspx", b.Location)
        Return b
    End Function

    Private Sub Category(ByVal catID As Long, ByVal moduleID As Integer, ByVal name As String)
        ' Inserts the category straight into the database. The CatID also serves as the UniqueID
        ' of its module and portal rows, so each CatID can be used once per site. The tests form
        ' it from the module id plus a suffix, such as 12101 for module 12.
        site.Scalar("INSERT INTO Categories (CatID,ListUnder,CategoryName,AccessKeys,WriteKeys,ManageKeys,Sharing) VALUES(" & catID & ",0,'" & name & "','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|',0)")
        site.Scalar("INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES(" & catID & "," & catID & "," & moduleID & ")")
        site.Scalar("INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES(" & catID & "," & catID & ",0)")
    End Sub

    Private Function Str(ByVal sql As String) As String
        ' Convert.ToString turns Nothing into an empty string, so a query that finds no row yields
        ' "".
        Return Convert.ToString(site.Scalar(sql))
    End Function

    <Fact>
    Public Sub ForumTopicsRepliesSearchAndAdminEdit()
        Category(12101, 12, "Grove Talk")
        Dim alice As Browser = LoggedIn("fiona"), bob As Browser = LoggedIn("frank")
        alice.Submit(alice.Get("forums.aspx?DoAction=Post&CatID=12101&ListUnder=0"), "frmForums", New Dictionary(Of String, String) From {{"Subject", "Walnut blight"}, {"Message", "Leaves turn black"}})
        ' A member's new topic redirects with Posted=Y.
        Assert.Contains("Posted=Y", alice.Location)
        ' The second member posts a topic straight to SavePost.
        bob.Post("forums.aspx?DoAction=SavePost", "CatID=12101&Subject=Pecan+scab&Message=Spots+on+nuts")
        Dim topic As String = Str("SELECT TopicID FROM ForumsMessages WHERE Subject='Walnut blight'")
        ' A reply, and the mail to the topic's author (EmailReply) through the SMTP stand-in.
        bob.Submit(bob.Get("forums.aspx?DoAction=Post&TopicID=" & topic & "&Subject=Walnut+blight&CatID=12101"), "frmForums", New Dictionary(Of String, String) From {{"Message", "Spray copper"}})
        Assert.Equal(302, bob.Status)
        ' Any mail file naming the topic author as recipient counts. Once one matches, OrElse
        ' stops reading the remaining files.
        Dim mailed As Boolean = False
        For Each mail As String In Directory.GetFiles(Path.Combine(site.WorkDir, "run", "mail"))
            mailed = mailed OrElse File.ReadAllText(mail).Contains("X-Rcpt-To: <fiona@example.com>")
        Next
        Assert.True(mailed)
        Dim html As String = New Browser(site).Get("forums.aspx?DoAction=Display&TopicID=" & topic & "&CatID=12101")
        Assert.Contains("Leaves turn black", html)
        Assert.Contains("Spray copper", html)
        Assert.Contains("Pecan scab", New Browser(site).Get("forums.aspx?DoAction=Category&CatID=12101&ListUnder=0"))
        ' An unknown TopicID shows the not-found message.
        Assert.Contains("The record you requested could not be found.", New Browser(site).Get("forums.aspx?DoAction=Display&TopicID=404&CatID=12101"))
        ' The keyword search must return only messages containing the word.
        html = New Browser(site).Get("forums.aspx?DoAction=Search&Keywords=copper")
        Assert.Contains("Spray copper", html)
        Assert.DoesNotContain("Spots on nuts", html)

        Dim admin As Browser = LoggedIn("admin")
        ' The admin edits the topic through the admin form, changing only its Subject.
        admin.Submit(admin.Get("cwadmin/admforums.aspx?DoAction=ModifyForum&TopicID=" & topic & "&CatID=12101"), "frmForums", New Dictionary(Of String, String) From {{"Subject", "Walnut blight (solved)"}})
        Assert.Equal("Walnut blight (solved)", Str("SELECT Subject FROM ForumsMessages WHERE TopicID='" & topic & "'"))
    End Sub

    <Fact>
    Public Sub ArticlesSubmittedRatedAndCommented()
        Category(35101, 35, "Orchards")
        Dim alice As Browser = LoggedIn("amy"), bob As Browser = LoggedIn("abe")
        ' The member form comes from the form file skins/public/xml/modify_article.xml.
        alice.Submit(alice.Get("articles.aspx?DoAction=ModifyArticle&CatID=35101"), "frmArticleModify", New Dictionary(Of String, String) From {{"CatID", "35101"}, {"Headline", "Pruning walnuts"}, {"Summary", "When to prune"}, {"Full_Article", "<p>Prune in winter</p>"}})
        bob.Submit(bob.Get("articles.aspx?DoAction=ModifyArticle&CatID=35101"), "frmArticleModify", New Dictionary(Of String, String) From {{"CatID", "35101"}, {"Headline", "Pecan soils"}, {"Summary", "Deep loam"}, {"Full_Article", "<p>Drain well</p>"}})
        ' The article must belong to the member who submitted it.
        Dim article As String = Str("SELECT ArticleID FROM Articles WHERE Headline='Pruning walnuts'")
        Assert.Equal(Str("SELECT UserID FROM Members WHERE Username='amy'"), Str("SELECT UserID FROM Articles WHERE ArticleID=" & article))
        Dim html As String = New Browser(site).Get("articles.aspx?CatID=35101")
        Assert.Contains("Pruning walnuts", html)
        Assert.Contains("Pecan soils", html)
        ' Searching for a word from the summary finds the second member's article.
        Assert.Contains("Pecan soils", New Browser(site).Get("articles.aspx?DoAction=Search&Keywords=loam"))
        Assert.Contains("The record you requested could not be found.", New Browser(site).Get("articles.aspx?DoAction=Display&CatID=35101&ArticleID=404"))

        ' Ratings: one per member, shown on the article.
        alice.Post("rating.aspx?DoAction=SaveRating", "ArticleID=" & article & "&CatID=35101&Rating=4")
        ' A rating redirects back to the article's display page.
        Assert.Contains("articles.aspx?DoAction=Display", alice.Location)
        bob.Post("rating.aspx?DoAction=SaveRating", "ArticleID=" & article & "&CatID=35101&Rating=2")
        ' A second visit to the rating page is refused, and the article counts two ratings from
        ' two members.
        Assert.Contains("You have already rated this resource", alice.Get("rating.aspx?ArticleID=" & article))
        Assert.Contains("(2 ratings)", New Browser(site).Get("articles.aspx?DoAction=Display&CatID=35101&ArticleID=" & article))

        ' Comments: posted from the article's form, listed, the writer deletes his own.
        html = bob.Get("articles.aspx?DoAction=Display&CatID=35101&ArticleID=" & article)
        ' One comment is sent through the article's own frmComments form, and the other is posted
        ' to comment.aspx directly.
        bob.Submit(html, "frmComments", New Dictionary(Of String, String) From {{"Message", "Prune after frost"}, {"Rating", "5"}})
        alice.Post("comment.aspx?CatID=35101&ArticleID=" & article & "&DoAction=SaveComment", "Rating=3&Message=Thanks")
        ' The AJAX comment list is addressed by module 35 and the article id as UniqueID.
        Dim url As String = "comment_ajax.aspx?DoAction=ViewComments&ModuleID=35&UniqueID=" & article & "&UserID=&URL=x"
        html = New Browser(site).Get(url)
        Assert.Contains("Prune after frost", html)
        Assert.Contains("Thanks", html)
        Dim comment As String = Str("SELECT ID FROM Comments WHERE Message='Prune after frost'")
        ' The writer deletes the comment, passing their own UserID, and it must leave the list.
        bob.Get("comment_ajax.aspx?DoAction=DeleteSComment&CommentID=" & comment & "&UserID=" & Str("SELECT UserID FROM Members WHERE Username='abe'") & "&URL=articles.aspx")
        Assert.DoesNotContain("Prune after frost", New Browser(site).Get(url))
        ' The captcha comment form refuses a wrong code.
        Assert.Contains("Invalid Validation Code", bob.Get("comment.aspx?DoAction=AJAX&Show=Comments&ModuleID=35&UniqueID=" & article & "&Save=Yes&Message=hi&FullName=Abe&rndNumber=WRONG"))
        ' The verification image is a JPEG, recognised by its JFIF marker.
        Assert.Contains("JFIF", bob.Get("comment.aspx?DoAction=Verification"))
    End Sub

    <Fact>
    Public Sub ArticlesPostedFromTheCategoryPageAndApprovedFromTheAdminList()
        Category(35102, 35, "Groves")
        Dim carla As Browser = LoggedIn("carla")
        ' The member reaches the article form by the category page's own link.
        Dim html As String = carla.Follow(carla.Get("articles.aspx?CatID=35102"), "Post an Article")
        carla.Submit(html, "frmArticleModify", New Dictionary(Of String, String) From {{"CatID", "35102"}, {"Headline", "Grafting pecans"}, {"Summary", "In spring"}, {"Full_Article", "<p>Whip and tongue</p>"}})
        ' The article saved from the category page's link is found by its headline.
        Dim article As String = Str("SELECT ArticleID FROM Articles WHERE Headline='Grafting pecans'")
        ' The admin list's dropdown (un)approves the ticked articles.
        Dim admin As Browser = LoggedIn("admin")
        ' The admin list form is submitted with DoAction and the ticked ArticleID. Unapproving
        ' sets Status 0, and approving sets it back to 1.
        admin.Submit(admin.Get("cwadmin/admarticles.aspx?PortalID=0"), "frmArticles", New Dictionary(Of String, String) From {{"DoAction", "UnapproveArticles"}, {"ArticleID", article}})
        Assert.Equal("0", Str("SELECT Status FROM Articles WHERE ArticleID=" & article))
        html = admin.Submit(admin.Get("cwadmin/admarticles.aspx?PortalID=0"), "frmArticles", New Dictionary(Of String, String) From {{"DoAction", "ApproveArticles"}, {"ArticleID", article}})
        Assert.Equal("1", Str("SELECT Status FROM Articles WHERE ArticleID=" & article))
        Assert.Contains("Grafting pecans", html)
        ' Expired picked in the admin's form is kept: the form shows it again and the article leaves the category page.
        Dim form As String = "cwadmin/admarticles.aspx?DoAction=ModifyArticle&CatID=35102&ArticleID=" & article & "&PortalID=0"
        html = admin.Get(form)
        ' The value for Expired is taken from the form's own option rather than assumed.
        admin.Submit(html, "frmArticleModify", New Dictionary(Of String, String) From {{"Status", Regex.Match(html, "<option value=""([^""]*)""[^>]*>Expired<").Groups(1).Value}})
        ' After the save, the form must select Expired and no longer select Published.
        Assert.Matches("<option [^>]*selected=""selected"">Expired<", admin.Get(form))
        Assert.DoesNotMatch("<option [^>]*selected=""selected"">Published<", admin.Get(form))
        Assert.DoesNotContain("Grafting pecans", New Browser(site).Get("articles.aspx?CatID=35102"))
        Assert.Contains("style=""cursor:pointer"">Expired</td>", admin.Get("cwadmin/admarticles.aspx?PortalID=0"))
        ' The form's Related Articles picker (scripts/other/articles.js) opens for a member who may post.
        admin.Submit(admin.Get("cwadmin/admsecurity.aspx?ModuleID=994"), "frmSecurity", New Dictionary(Of String, String) From {{"ArticlesPost", "|2|,|4|"}})
        Assert.Contains("applyArticle(\u0027" & article & "\u0027", carla.Get("cwadmin/admarticles.aspx?DoAction=SelectArticle&TopMenu=False"))
    End Sub

    <Fact>
    Public Sub BlogsWrittenOnceTheAdminGrantsTheKey()
        Dim alice As Browser = LoggedIn("bella"), bob As Browser = LoggedIn("bruno")
        ' Until the admin grants the BlogsCreate keys, a member's blog form is refused.
        Assert.Contains("Access denied", alice.Get("blogs.aspx?DoAction=ModifyBlog"))
        Dim admin As Browser = LoggedIn("admin")
        admin.Submit(admin.Get("cwadmin/admsecurity.aspx?ModuleID=994"), "frmSecurity", New Dictionary(Of String, String) From {{"BlogsCreate", "|2|,|4|"}})
        alice.Submit(alice.Get("blogs.aspx?DoAction=ModifyBlog"), "frmBlogs", New Dictionary(Of String, String) From {{"BlogName", "Grove diary"}, {"Message", "<p>First frost</p>"}})
        bob.Submit(bob.Get("blogs.aspx?DoAction=ModifyBlog"), "frmBlogs", New Dictionary(Of String, String) From {{"BlogName", "Nut notes"}, {"Message", "<p>Shelling day</p>"}})
        Dim blog As String = Str("SELECT BlogID FROM Blog WHERE BlogName='Nut notes'")
        ' The blog belongs to the member who wrote it.
        Assert.Equal(Str("SELECT UserID FROM Members WHERE Username='bruno'"), Str("SELECT UserID FROM Blog WHERE BlogID=" & blog))
        Dim html As String = New Browser(site).Get("blogs.aspx")
        Assert.Contains("Grove diary", html)
        Assert.Contains("Nut notes", html)
        ' The save redirected the writer to the blog's page, and a guest sees its text there.
        Assert.Contains("Shelling day", New Browser(site).Get(bob.Location))
        html = New Browser(site).Get("blogs.aspx?DoAction=Search&Keywords=frost")
        Assert.Contains("Grove diary", html)
        Assert.DoesNotContain("Nut notes", html)
        ' Another member's blog is not hers to delete; the admin's is.
        alice.Get("blogs.aspx?DoAction=DeleteBlog&BlogID=" & blog)
        ' The other member's delete leaves the blog in place.
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM Blog WHERE BlogID=" & blog)))
        ' The admin's delete, with DoAction in the body, removes it.
        admin.Post("cwadmin/admblogs.aspx?PortalID=0", "DoAction=DeleteBlogs&BlogID=" & blog)
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Blog WHERE BlogID=" & blog)))
    End Sub

    <Fact>
    Public Sub NewsAndFaqPostedByTheAdminReadAndRated()
        Dim admin As Browser = LoggedIn("admin")
        For Each topic As String In {"Harvest opens", "Market closes"}
            ' Each news item goes through the admin form, with headline and story derived from the
            ' topic.
            admin.Submit(admin.Get("cwadmin/admnews.aspx?DoAction=ModifyNews"), "frmNews", New Dictionary(Of String, String) From {{"Topic", topic}, {"Headline", topic & " headline"}, {"Story", topic & " story"}})
        Next
        Dim html As String = New Browser(site).Get("news.aspx")
        Assert.Contains("Harvest opens", html)
        Assert.Contains("Market closes", html)
        Assert.Contains("Harvest opens story", New Browser(site).Get("news.aspx?DoAction=ReadMore&NewsID=" & Str("SELECT NewsID FROM News WHERE Topic='Harvest opens'")))

        Category(9101, 9, "Growing")
        For Each question As String In {"When to plant?", "How deep?"}
            ' An empty FAQID adds a question. The question and answer are URL-escaped for their
            ' spaces and question marks.
            admin.Post("cwadmin/admfaq.aspx?DoAction=SaveFAQ", "CatID=9101&FAQID=&Weight=1&PortalID=0&Question=" & Uri.EscapeDataString(question) & "&Answer=" & Uri.EscapeDataString(question & " answer"))
        Next
        Assert.Contains("How deep?", New Browser(site).Get("faq.aspx?CatID=9101"))
        Dim faq As String = Str("SELECT FAQID FROM FAQ WHERE Question='When to plant?'")
        Dim guest As New Browser(site)
        Assert.Contains("When to plant? answer", guest.Get("faq.aspx?DoAction=Display&FAQID=" & faq & "&CatID=9101"))
        ' A guest may rate, and is redirected back to the question's display page.
        guest.Post("rating.aspx?DoAction=SaveRating", "FAQID=" & faq & "&CatID=9101&Rating=5")
        Assert.Contains("faq.aspx?DoAction=Display", guest.Location)
        ' The rating is stored with ModuleID 9 and the question's FAQID as UniqueID.
        Assert.Equal(5, CInt(site.Scalar("SELECT Rating FROM Ratings WHERE ModuleID=9 AND UniqueID=" & faq)))
        Assert.Contains("The record you requested could not be found.", guest.Get("faq.aspx?DoAction=Display&FAQID=404&CatID=9101"))
        ' The admin moves the second question to the top.
        Dim second As String = Str("SELECT FAQID FROM FAQ WHERE Question='How deep?'")
        ' Both questions were saved at weight 1. After UpdateWeight on the second, ordering by
        ' Weight then FAQID must put it first.
        admin.Get("cwadmin/admfaq.aspx?FAQID=" & second & "&PortalID=0&DoAction=UpdateWeight&NewWeight=1")
        Assert.Equal(second, Str("SELECT FAQID FROM FAQ WHERE CatID=9101 ORDER BY Weight, FAQID"))
    End Sub

    <Fact>
    Public Sub LinksSubmittedFollowedAndUnapproved()
        Category(19101, 19, "Growers")
        Dim alice As Browser = LoggedIn("lena"), bob As Browser = LoggedIn("leo")
        ' Each member submits a link through the frmLinks form.
        alice.Submit(alice.Get("links.aspx?DoAction=ModifyLink&CatID=19101"), "frmLinks", New Dictionary(Of String, String) From {{"LinkName", "Walnut Board"}, {"LinkURL", "http://walnut.example/"}, {"Description", "Walnut growers"}})
        bob.Submit(bob.Get("links.aspx?DoAction=ModifyLink&CatID=19101"), "frmLinks", New Dictionary(Of String, String) From {{"LinkName", "Pecan Guild"}, {"LinkURL", "http://pecan.example/"}, {"Description", "Pecan growers"}})
        ' Saved for the member's portal (the form posts no PortalID, which SQL Server stores as 0).
        Dim html As String = New Browser(site).Get("links.aspx?CatID=19101")
        Assert.Contains("Walnut Board", html)
        Assert.Contains("Pecan Guild", html)
        Dim link As String = Str("SELECT LinkID FROM LinksWebsites WHERE LinkName='Walnut Board'")
        Dim guest As New Browser(site)
        ' Redirect answers with the link's own URL as Location and counts one visit.
        guest.Get("links.aspx?DoAction=Redirect&LinkID=" & link)
        Assert.Equal("http://walnut.example/", guest.Location)
        Assert.Equal(1, CInt(site.Scalar("SELECT Visits FROM LinksWebsites WHERE LinkID=" & link)))
        Assert.Contains("Pecan Guild", New Browser(site).Get("links.aspx?DoAction=Search&Keywords=pecan"))
        ' Unapproving the link removes it from the public category page.
        LoggedIn("admin").Post("cwadmin/admlinks.aspx?PortalID=0", "DoAction=UnapproveLinks&LinkID=" & link)
        Assert.DoesNotContain("Walnut Board", New Browser(site).Get("links.aspx?CatID=19101"))
    End Sub

    <Fact>
    Public Sub GuestbookSignedByMembersAndCleanedByTheAdmin()
        Dim alice As Browser = LoggedIn("gina"), bob As Browser = LoggedIn("gus")
        alice.Submit(alice.Get("guestbook.aspx?DoAction=ModifyEntry"), "frmGuestbook", New Dictionary(Of String, String) From {{"Message", "Lovely orchard"}})
        ' A signed entry redirects with Posted=Y, which makes the page show the success notice.
        Assert.Contains("guestbook.aspx?Posted=Y", alice.Location)
        bob.Submit(bob.Get("guestbook.aspx?DoAction=ModifyEntry"), "frmGuestbook", New Dictionary(Of String, String) From {{"Message", "Sweet pecans"}})
        Dim html As String = New Browser(site).Get("guestbook.aspx?Posted=Y")
        Assert.Contains("successfully posted", html)
        Assert.Contains("Lovely orchard", html)
        Assert.Contains("Sweet pecans", html)
        ' The admin deletes one entry by its EntryID, and it must leave the public guestbook.
        LoggedIn("admin").Post("cwadmin/admguestbook.aspx?PortalID=0", "DoAction=DeleteEntry&GuestbookID=" & Str("SELECT EntryID FROM Guestbook WHERE Message='Sweet pecans'"))
        Assert.DoesNotContain("Sweet pecans", New Browser(site).Get("guestbook.aspx"))
    End Sub

    <Fact>
    Public Sub PollsTakeOneVoteEach()
        Dim admin As Browser = LoggedIn("admin")
        ' The Add Poll link is followed from the admin poll list.
        Dim form As String = admin.Follow(admin.Get("cwadmin/admpolls.aspx?PortalID=0"), "Add Poll")
        ' The form's portal list offers the master portal, chosen for a poll added there.
        Assert.Contains("<option value=""|0|"" selected=""selected"">Master Portal</option>", form)
        admin.Submit(form, "frmPolls", New Dictionary(Of String, String) From {{"Question", "Best nut?"}, {"StartDate", "01/01/2020"}, {"EndDate", "01/01/2099"}, {"Option1", "Walnut"}, {"Option2", "Pecan"}})
        Dim poll As String = Str("SELECT PollID FROM PNQQuestions WHERE Question='Best nut?'")
        Dim walnut As String = Str("SELECT OptionID FROM PNQOptions WHERE PollOption='Walnut' AND PollID=" & poll)
        Assert.Contains("Best nut?", New Browser(site).Get("polls.aspx"))
        ' The second vote from the same member must not count. Together with the invalid option
        ' below, this leaves the count at 2.
        For Each user As String In {"pia", "pat", "pat"}
            LoggedIn(user).Get("polls.aspx?DoAction=Vote&PollID=" & poll & "&OptionID=" & walnut)
        Next
        ' A wrong option counts for nothing.
        LoggedIn("pam").Get("polls.aspx?DoAction=Vote&PollID=" & poll & "&OptionID=404")
        Assert.Equal(2, CInt(site.Scalar("SELECT SelectedCount FROM PNQOptions WHERE OptionID=" & walnut)))
        ' Each tag or whitespace run becomes a space, and one pass halves doubled spaces, so the
        ' page reads "Total Votes 2".
        Assert.Contains("Total Votes 2", Regex.Replace(New Browser(site).Get("polls.aspx?DoAction=ViewPoll&PollID=" & poll), "<[^>]+>|\s+", " ").Replace("  ", " "))
    End Sub

    <Fact>
    Public Sub RssFeedsAreWholeXmlDocuments()
        ' A news item whose topic starts with "Feed" is posted straight to SaveNews.
        LoggedIn("admin").Post("cwadmin/admnews.aspx?DoAction=SaveNews", "NewsID=&Topic=Feed+news&DatePosted=01/02/2024&Options=Parent&ForwardURL=&PortalID=0&Headline=Fed&Story=Fed+story")
        Category(19201, 19, "Feeds")
        ' A link and a property are inserted so that each feed has an item titled "Feed ...".
        site.Scalar("INSERT INTO LinksWebsites (LinkID,LinkName,LinkURL,Approved,PortalID,CatID,DatePosted,Description,Visits) VALUES(77001,'Feed link','http://feed.example/',1,0,19201,'2024-01-02','d',0)")
        site.Scalar("INSERT INTO RStateProperty (PropertyID,Title,Description,CatID,PortalID,DatePosted) VALUES(77003,'Feed house','d',0,0,'2024-01-02')")
        For Each feed As String In {"News", "Links", "RealEstate"}
            Dim xml As New Xml.XmlDocument()
            ' LoadXml throws on a malformed document, so each feed must be a whole XML document
            ' with an rss root.
            xml.LoadXml(New Browser(site).Get("rss.aspx?DoAction=" & feed))
            Assert.Equal("rss", xml.DocumentElement.Name)
            Assert.Contains("<title>Feed ", xml.SelectSingleNode("/rss/channel").InnerXml)
        Next
    End Sub

    <Fact>
    Public Sub SiteSearchSeoTitlesAndSitemapXml()
        Dim admin As Browser = LoggedIn("admin")
        ' The SiteMap field is written to attachments/sitemap.xml and shown again, HTML-encoded,
        ' in the admin form.
        admin.Submit(admin.Get("cwadmin/admsearch.aspx?PortalID=0"), "frmSearch", New Dictionary(Of String, String) From {{"SiteMap", "<urlset><url><loc>http://127.0.0.1/</loc></url></urlset>"}})
        Assert.Contains("<loc>http://127.0.0.1/</loc>", File.ReadAllText(Path.Combine(site.WorkDir, "site", "attachments", "sitemap.xml")))
        Assert.Contains("&lt;loc&gt;http://127.0.0.1/", admin.Get("cwadmin/admsearch.aspx?PortalID=0"))
        ' An empty TitleID adds a page title for /news.aspx.
        admin.Post("cwadmin/admsearch.aspx?DoAction=TitleSave", "TitleID=&PageURL=/news.aspx&PageTitle=Nut+News&Description=News+of+nuts")
        Assert.Contains("Nut News", admin.Get("cwadmin/admsearch.aspx?DoAction=Titles"))

        Category(19301, 19, "Hazel")
        site.Scalar("INSERT INTO LinksWebsites (LinkID,LinkName,LinkURL,Approved,PortalID,CatID,DatePosted,Description,Visits) VALUES(77002,'Hazel Hall','http://hazel.example/',1,0,19301,'2024-01-02','hazelnut growers',0)")
        ' A links search for a word in the description finds the link, and a word that matches
        ' nothing shows the no-match message.
        Dim html As String = New Browser(site).Get("search.aspx?Keywords=hazelnut&Search=links")
        Assert.Contains("Hazel Hall", html)
        Assert.Contains("Sorry, no matching record was found.", New Browser(site).Get("search.aspx?Keywords=zzqq&Search=links"))

        ' The site map lists the menus the setup marks for it.
        html = New Browser(site).Get("sitemap.aspx")
        ' The site map lists the Top Menu heading and a link to forums.aspx.
        Assert.Contains(">Top Menu</b>", html)
        Assert.Contains("href=""forums.aspx""", html)
    End Sub

End Class
