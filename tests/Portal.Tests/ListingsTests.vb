''' <summary>
''' Classifieds, auctions and directories as members and the admin use them on the
''' installed site: post, list, view, buy, bid, rate, approve.
''' </summary>
Public Class ListingsTests
    Implements IClassFixture(Of PortalSite)

    Private ReadOnly site As PortalSite

    Public Sub New(ByVal fixture As PortalSite)
        site = fixture
    End Sub

    ''' <summary>A member signed up through signup.aspx, active, logged in.</summary>
    Private Function Member(ByVal user As String) As Browser
        ' Signs up only when no Members row has this username, so repeated calls across tests
        ' (Member("admin") is called many times) reuse the account and only log in again.
        If CInt(site.Scalar("SELECT COUNT(*) FROM Members WHERE Username='" & user & "'")) = 0 Then
            Call New Browser(site).Post("signup.aspx?DoAction=SaveSignup", "Username=" & user & "&Password=Pass1&PasswordRe=Pass1&EmailAddress=" & user & "@example.com&FirstName=" & user & "&LastName=Test&PayPal=" & user & "-pay@example.com")
            ' Activates the new account by a direct update, so the login below does not wait on a
            ' confirmation mail.
            site.Scalar("UPDATE Members SET Active=1 WHERE Username='" & user & "'")
        End If
        Dim b As New Browser(site)
        ' The admin logs in with Secret1 and every other member with Pass1, the password the
        ' signup above sets.
        b.Post("login.aspx?DoAction=Validate", "Username=" & user & "&Password=" & If(user = "admin", "Secret1", "Pass1"))
        ' A good login redirects to account.aspx. Checking it here makes a failed signup or
        ' activation fail at this point rather than in a later step.
        Assert.Contains("account.aspx", b.Location)
        Return b
    End Function

    ''' <summary>A top category of a module, stored as the install scripts store them.</summary>
    Private Sub Category(ByVal catID As Long, ByVal moduleID As Long, ByVal name As String)
        ' Exits when the CatID already exists. Tests that reuse an id, such as 31101 and 20101,
        ' insert the category only once in the shared database.
        If CInt(site.Scalar("SELECT COUNT(*) FROM Categories WHERE CatID='" & catID & "'")) > 0 Then Exit Sub
        ' ListUnder '0' makes it a top category. The key columns hold pipe-wrapped ids joined by
        ' commas: access for keys 1 to 4, write for keys 2 to 4, manage for key 2.
        site.Scalar("INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing,HasSubs) VALUES('" & catID & "','0','" & name & "','','|1|,|2|,|3|,|4|','|2|,|3|,|4|','|2|','0','0','0','1','1','0','0')")
        ' The category's own id is reused as UniqueID, so each category takes exactly one row in
        ' this link table and one in the portal table below.
        site.Scalar("INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('" & catID & "','" & catID & "','" & moduleID & "')")
        site.Scalar("INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('" & catID & "','" & catID & "','0')")
    End Sub

    ''' <summary>The admin gives members (key 4) a module action on the security page.</summary>
    Private Sub Allow(ByVal ParamArray keys() As String)
        ' Allow: every named action is set to keys 2 and 4. The security page is always the one
        ' for ModuleID 44, whatever module the calling test uses.
        Dim admin As Browser = Member("admin")
        Dim changes As New Dictionary(Of String, String)
        For Each key As String In keys
            changes(key) = "|2|,|4|"
        Next
        ' Fetches the security page first so the submit goes to the frmSecurity form it renders,
        ' with only the named actions given new values.
        admin.Submit(admin.Get("cwadmin/admsecurity.aspx?ModuleID=44"), "frmSecurity", changes)
        ' A save answers with a redirect; a 200 here means the page showed an error and the
        ' actions were not granted.
        Assert.Equal(302, admin.Status)
    End Sub

    ''' <summary>
    ''' Post takes fields as alternating name and value pairs. ("Title","Red bicycle","Price","120")
    ''' becomes Title=Red bicycle and Price=120. An odd count throws IndexOutOfRangeException when
    ''' reading fields(i + 1).
    ''' </summary>
    Private Function Post(ByVal b As Browser, ByVal formPage As String, ByVal form As String, ByVal ParamArray fields() As String) As String
        Dim changes As New Dictionary(Of String, String)
        For i As Integer = 0 To fields.Length - 1 Step 2
            changes(fields(i)) = fields(i + 1)
        Next
        Dim html As String = b.Submit(b.Get(formPage), form, changes)
        ' Every save through this helper must redirect; the redirect target is returned, and
        ' callers use it as the page the save led to.
        Assert.Equal(302, b.Status)
        Return b.Location
    End Function

    ''' <summary>
    ''' Returns the first column of the first row as a string, so ids from different tables can be
    ''' compared with Assert.Equal.
    ''' </summary>
    Private Function Id(ByVal sql As String) As String
        Return CStr(site.Scalar(sql))
    End Function

    <Fact>
    Public Sub MembersPostAdsThatListUnderTheirNames()
        Category(44101, 44, "Bikes")
        ' Posting an ad needs ClassifiedPost granted to members before they submit the form.
        Allow("ClassifiedPost")
        Dim ann As Browser = Member("ann"), ben As Browser = Member("ben")
        Post(ann, "classifieds.aspx?DoAction=Modify&CatID=44101", "frmClassified", "Title", "Red bicycle", "ClassifiedDescription", "Barely used", "Price", "120")
        ' A Quantity of 2 saves two ad rows with the same title, which the count below checks;
        ' ann's ad has no Quantity field and saves one row.
        Post(ben, "classifieds.aspx?DoAction=Modify&CatID=44101", "frmClassified", "Title", "Blue tandem", "ClassifiedDescription", "For two", "Price", "300", "Quantity", "2")
        ' The ad row's UserID must be the poster's own, not another member's.
        Assert.Equal(Id("SELECT UserID FROM Members WHERE Username='ann'"), Id("SELECT UserID FROM ClassifiedsAds WHERE Title='Red bicycle'"))
        Assert.Equal(2, CInt(site.Scalar("SELECT COUNT(*) FROM ClassifiedsAds WHERE Title='Blue tandem'")))

        ' The newest list (with the plans' highlight column) names each poster; the ad shows its seller.
        Dim html As String = New Browser(site).Get("classifieds.aspx")
        ' The pattern (.|\n)* spans line breaks, so it checks the order title, price formatted as
        ' $120.00, then the poster's name anywhere later in the page.
        Assert.Matches("Red bicycle(.|\n)*\$120\.00(.|\n)*ann", html)
        ' Both views sort as their links offer; a column they do not offer (an email) leaves the order.
        For Each list As String In {"classifieds.aspx?CatID=44101&View=Grid&OrderBy=", "classifieds.aspx?CatID=44101&View=Gallery&OrderBy="}
            ' Price descending puts the 300 tandem before the 120 bicycle in both the grid and the
            ' gallery view.
            Assert.Matches("Blue tandem(.|\n)*Red bicycle", New Browser(site).Get(list & "CA.Price+DESC"))
            ' Ascending and descending by email must show the same ad first. ann's and ben's
            ' addresses differ, so a sort that took effect would swap the two ads; equal first
            ' matches show the column is ignored.
            Assert.Equal(Regex.Match(New Browser(site).Get(list & "M.EmailAddress+ASC"), "Blue tandem|Red bicycle").Value, Regex.Match(New Browser(site).Get(list & "M.EmailAddress+DESC"), "Blue tandem|Red bicycle").Value)
        Next
        Dim adID As String = Id("SELECT AdID FROM ClassifiedsAds WHERE Title='Red bicycle'")
        ' The ad page's contact link names the seller, ann.
        Assert.Contains("ToUsername=ann", New Browser(site).Get("classifieds.aspx?DoAction=Display&AdID=" & adID & "&CatID=44101"))
        Assert.Contains("Red bicycle", ann.Get("classifieds.aspx?DoAction=MyAds"))
        Assert.DoesNotContain("Blue tandem", ann.Get("classifieds.aspx?DoAction=MyAds"))
        ' AdID 1 is expected to match no ad, and the page answers with its not-found text rather
        ' than an error.
        Assert.Contains("could not be found", New Browser(site).Get("classifieds.aspx?DoAction=Display&AdID=1&CatID=44101"))

        ' The admin takes an ad off the site and back through the list's approve actions.
        Dim admin As Browser = Member("admin")
        ' The unapprove action answers with the admin list page; the public list must then drop
        ' the ad until the approve below restores it.
        Assert.Contains("Manage Classified Ads", admin.Post("cwadmin/admclassifieds.aspx?PortalID=0", "DoAction=UnapproveClassified&AdID=" & adID))
        Assert.DoesNotContain("Red bicycle", New Browser(site).Get("classifieds.aspx"))
        admin.Post("cwadmin/admclassifieds.aspx?PortalID=0", "DoAction=ApproveClassified&AdID=" & adID)
        Assert.Contains("Red bicycle", New Browser(site).Get("classifieds.aspx"))

        ' A search by seller lists that seller's ads alone.
        html = New Browser(site).Get("classifieds.aspx?DoAction=Search&UserID=" & Id("SELECT UserID FROM Members WHERE Username='ann'"))
        Assert.Contains("Red bicycle", html)
        Assert.DoesNotContain("Blue tandem", html)
    End Sub

    <Fact>
    Public Sub BuyerBuysAnAdPaysThroughPayPalAndRatesTheSeller()
        Category(44102, 44, "Lamps")
        Allow("ClassifiedPost")
        Dim cat As Browser = Member("cat"), dan As Browser = Member("dan")
        Post(cat, "classifieds.aspx?DoAction=Modify&CatID=44102", "frmClassified", "Title", "Desk lamp", "ClassifiedDescription", "Brass", "Price", "15")
        Dim adID As String = Id("SELECT AdID FROM ClassifiedsAds WHERE Title='Desk lamp'")

        ' More than there is: back to the ad, nothing sold.
        dan.Post("classifieds.aspx?DoAction=Proceed", "AdID=" & adID & "&CatID=44102&Quantity=3&Price=15")
        Assert.Contains("Error=Qty", dan.Location)
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM ClassifiedsAds WHERE AdID='" & adID & "' AND SoldOut='1'")))

        ' The total is the ad's price, whatever price the order posts.
        Assert.Matches("Total Price</b> \$15\.00", dan.Post("classifieds.aspx?DoAction=BuyNow", "AdID=" & adID & "&CatID=44102&Quantity=1&Price=1"))
        ' Submitting the ad page's frmBuy unchanged must reach the confirmation page.
        Dim html As String = dan.Submit(dan.Get("classifieds.aspx?DoAction=Display&AdID=" & adID & "&CatID=44102"), "frmBuy", New Dictionary(Of String, String))
        Assert.Contains("Proceed with the order", html)
        ' Only the proceed buys, and logs the ad's price, whatever total its link carries.
        Dim bought As String = "SELECT COUNT(*) FROM Activities WHERE ActType='BUYCLASSAD' AND Description LIKE '%15.00%' AND UserID=(SELECT UserID FROM Members WHERE Username='dan')"
        Assert.Equal(0, CInt(site.Scalar(bought)))
        ' The link carries GrandTotal=1, but the logged purchase still says 15.00 and the sale is
        ' recorded against dan.
        dan.Get("classifieds.aspx?DoAction=Proceed&AdID=" & adID & "&Quantity=1&GrandTotal=1&CatID=44102")
        Assert.Contains("DoAction=Ordered", dan.Location)
        Assert.Equal(1, CInt(site.Scalar(bought)))
        Assert.Equal(Id("SELECT UserID FROM Members WHERE Username='dan'"), Id("SELECT SoldUserID FROM ClassifiedsAds WHERE AdID='" & adID & "'"))
        html = dan.Get(dan.Location)
        Assert.Matches("https://www\.paypal\.com/cgi-bin/webscr\?cmd=_xclick&(amp;)?business=cat-pay@example\.com", html)

        Dim catID As String = Id("SELECT UserID FROM Members WHERE Username='cat'")
        ' BORS=S rates cat as seller with 4 stars. Her public feedback page must then show the
        ' comment and the rater's name.
        dan.Post("classifieds.aspx?DoAction=SaveRate", "ToUserID=" & catID & "&BORS=S&AdID=" & adID & "&Rating=4&Comments=Quick+and+friendly")
        html = New Browser(site).Get("classifieds.aspx?DoAction=Feedback&UserID=" & catID)
        Assert.Contains("Quick and friendly", html)
        Assert.Contains("dan", html)
    End Sub

    <Fact>
    Public Sub BuyingPartOfAnAdKeepsItsSeller()
        Category(44103, 44, "Clocks")
        Allow("ClassifiedPost")
        Dim sam As Browser = Member("sam"), tom As Browser = Member("tom")
        ' A Quantity of 3 saves three rows at 25 each.
        Post(sam, "classifieds.aspx?DoAction=Modify&CatID=44103", "frmClassified", "Title", "Cuckoo clock", "ClassifiedDescription", "Three alike", "Price", "25", "Quantity", "3")
        ' LinkID=AdID picks the one row whose LinkID is its own id; the other rows of the ad point
        ' their LinkID at it.
        Dim adID As String = Id("SELECT AdID FROM ClassifiedsAds WHERE Title='Cuckoo clock' AND LinkID=AdID")

        ' Two of the three: the thanks page names the seller and pays the seller through PayPal.
        tom.Get("classifieds.aspx?DoAction=Proceed&AdID=" & adID & "&Quantity=2&GrandTotal=50&CatID=44103")
        Dim html As String = tom.Get(tom.Location)
        Assert.Contains("ToUsername=sam", html)
        Assert.Matches("business=sam-pay@example\.com", html)
        ' 3 rows minus 2 bought leaves exactly 1 row in the group with SoldOut 0.
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM ClassifiedsAds WHERE LinkID='" & adID & "' AND SoldOut='0'")))
    End Sub

    <Fact>
    Public Sub PicturesChosenForANewAdShowOnItsPage()
        Category(44104, 44, "Kites")
        Allow("ClassifiedPost")
        Dim una As Browser = Member("una")
        Dim form As String = una.Get("classifieds.aspx?DoAction=Modify&CatID=44104")
        ' The blank Modify form already carries the new ad's AdID in a hidden field, before
        ' anything is saved.
        Dim adID As String = Regex.Match(form, "name=""AdID"" value=""(\d+)""").Groups(1).Value
        ' The form's Select Pictures box uploads under the new ad's id before the ad is saved.
        Dim names As New List(Of String)
        For Each name As String In {"front.gif", "back.gif"}
            ' Uploads a small GIF body under UniqueID = the new AdID, with the form's own upload
            ' page named as PageName.
            Dim html As String = una.PostFile("upload.aspx?DoAction=SaveImage", "UploadDirectory=ImageDir&PageName=uploadimages.aspx&ModuleID=44&UniqueID=" & adID, "FileName", name, "GIF89a", "image/gif")
            ' The stored name is read from the returned page's FileName field, since it need not
            ' equal front.gif or back.gif.
            names.Add(Regex.Match(html, "name=""FileName"" value=""([^""]+)""").Groups(1).Value)
            ' Submitting frmUpload completes the upload, as the page's script would.
            una.Submit(html, "frmUpload", New Dictionary(Of String, String))
        Next
        ' The classifieds form is submitted only after both uploads; its AdID matches their
        ' UniqueID, so the saved ad's page shows both stored names.
        una.Submit(form, "frmClassified", New Dictionary(Of String, String) From {{"Title", "Box kite"}, {"ClassifiedDescription", "Flies well"}, {"Price", "30"}})
        Dim page As String = New Browser(site).Get("classifieds.aspx?DoAction=Display&AdID=" & adID & "&CatID=44104")
        Assert.Contains(names(0), page)
        Assert.Contains(names(1), page)
    End Sub

    <Fact>
    Public Sub CategoryMadeFromTheModuleAdminOpensAtItsUrlRewrite()
        Dim admin As Browser = Member("admin")
        ' The module's admin page links its categories; the category form saves through the upload page.
        Dim form As String = admin.Follow(admin.Follow(admin.Get("cwadmin/admclassifieds.aspx?PortalID=0"), "Categories"), "Add Category")
        ' The category form answers with an upload page whose frmUpload must be submitted too
        ' before the category is saved.
        admin.Submit(admin.Submit(form, "frmModifyCategory", New Dictionary(Of String, String) From {{"CategoryName", "Gliders"}, {"ISAPIURL", "gliders"}}), "frmUpload", New Dictionary(Of String, String))
        ' The new category's id is read from the database so an ad can be posted into it.
        Post(admin, "classifieds.aspx?DoAction=Modify&CatID=" & Id("SELECT CatID FROM Categories WHERE CategoryName='Gliders'"), "frmClassified", "Title", "Hang glider", "ClassifiedDescription", "Flown twice", "Price", "900")
        ' The rewrite page name is the ISAPIURL value joined to the module id 44 by an underscore.
        Assert.Contains("Hang glider", New Browser(site).Get("gliders_44.aspx"))
    End Sub

    <Fact>
    Public Sub OodlePageListsTheCategoryFeedFromItsStandIn()
        ' More views than the connections a host gets: each view hands its connection back.
        For i As Integer = 1 To 4
            Dim html As String = New Browser(site).Get("oodle.aspx")
            ' The patterns allow any spacing around the comma between id and name.
            Assert.Matches("id: sale\s*,\s*name: For Sale", html)
            Assert.Matches("id: vehicle\s*,\s*name: Vehicles", html)
        Next
    End Sub

    <Fact>
    Public Sub SellerPostsAnAuctionAndBiddersOutbidEachOther()
        Category(31101, 31, "Radios")
        Dim eve As Browser = Member("eve"), fay As Browser = Member("fay"), gus As Browser = Member("gus")
        ' Starting bid 20 and a step of 5 make 25 the first bid that can be taken.
        Post(eve, "auction.aspx?DoAction=ModifyAd&CatID=31101", "frmAuction", "Title", "Valve radio", "AuctionDescription", "Works", "StartingBid", "20", "BidIncrease", "5")
        Dim adID As String = Id("SELECT AdID FROM AuctionAds WHERE Title='Valve radio'")
        Assert.Equal(Id("SELECT UserID FROM Members WHERE Username='eve'"), Id("SELECT UserID FROM AuctionAds WHERE AdID='" & adID & "'"))
        Assert.Contains("Valve radio", eve.Get("auction.aspx?DoAction=Ads"))

        ' Submitting BidForm with a maximum of 40 must reach a confirmation page, not a bid.
        Dim html As String = fay.Submit(fay.Get("auction.aspx?DoAction=Display&AdID=" & adID & "&CatID=31101"), "BidForm", New Dictionary(Of String, String) From {{"MaxBid", "40"}})
        Assert.Contains("Confirm Bid", html)
        ' The proceed posts the confirmed maximum 40 and a current bid of 25 (20 plus the 5 step).
        fay.Post("auction.aspx?DoAction=Proceed", "AdID=" & adID & "&CatID=31101&MaxBid=40&CurrentBid=25")
        Assert.Contains("DoAction=Ordered", fay.Location)
        ' The confirmed bid is the one bid: the current bid is the next step up, fay the high bidder.
        Assert.Equal(25, CInt(site.Scalar("SELECT CurrentBid FROM AuctionAds WHERE AdID='" & adID & "'")))
        Assert.Equal(1, CInt(site.Scalar("SELECT TotalBids FROM AuctionAds WHERE AdID='" & adID & "'")))

        ' A lower maximum loses and raises the current bid to it.
        Assert.Contains("out bidded", gus.Post("auction.aspx?DoAction=PlaceBid", "AdID=" & adID & "&CatID=31101&MaxBid=30"))
        Assert.Equal(30, CInt(site.Scalar("SELECT CurrentBid FROM AuctionAds WHERE AdID='" & adID & "'")))
        Assert.Contains("fay", New Browser(site).Get("auction.aspx?DoAction=Display&AdID=" & adID & "&CatID=31101"))

        ' The seller's edit keeps the bids, the high bidder and the end date.
        Dim ends As Object = site.Scalar("SELECT EndDate FROM AuctionAds WHERE AdID='" & adID & "'")
        ' Only the title is changed in the edit form; the query below requires the current bid 30,
        ' two bids and maximum 40 to survive alongside the new title.
        Post(eve, "auction.aspx?DoAction=ModifyAd&AdID=" & adID & "&CatID=31101", "frmAuction", "Title", "Valve radio, boxed")
        Assert.Equal(30, CInt(site.Scalar("SELECT CurrentBid FROM AuctionAds WHERE AdID='" & adID & "' AND Title='Valve radio, boxed' AND TotalBids=2 AND MaxBid=40")))
        Assert.Equal(Id("SELECT UserID FROM Members WHERE Username='fay'"), Id("SELECT BidUserID FROM AuctionAds WHERE AdID='" & adID & "'"))
        Assert.Equal(ends, site.Scalar("SELECT EndDate FROM AuctionAds WHERE AdID='" & adID & "'"))

        ' The search page's Go button posts the form it names.
        Dim guest As New Browser(site)
        html = guest.Get("auction.aspx?DoAction=Search")
        ' Reads the form name from the Go link's document.X.submit() call; the next line checks
        ' that a form of that name exists on the page.
        Dim go As String = Regex.Match(html, "document\.(\w+)\.submit\(\)""[^>]*><span>Go<").Groups(1).Value
        Assert.Matches("<form[^>]*name=""" & go & """", html)
        html = guest.Submit(html, go, New Dictionary(Of String, String) From {{"Keywords", "boxed"}})
        Assert.Contains("Valve radio, boxed", html)
    End Sub

    <Fact>
    Public Sub AnAuctionPostsNoMoreItemsThanTheMaximumQuantity()
        ' The same category as the auction test; Category returns early if it is already stored.
        Category(31101, 31, "Radios")
        Dim admin As Browser = Member("admin"), ivy As Browser = Member("ivy")
        ' Module 31's setup sets the auction quantity limit to 3; the post form then shows "(Max:
        ' 3)".
        admin.Submit(admin.Get("cwadmin/admsetup.aspx?ModuleID=31"), "SetupForm", New Dictionary(Of String, String) From {{"AuctionQuantity", "3"}})
        Assert.Contains("(Max: 3)", ivy.Get("auction.aspx?DoAction=ModifyAd&CatID=31101"))
        ' A posted Quantity of 9 is capped: exactly 3 rows share the first row's LinkID.
        Post(ivy, "auction.aspx?DoAction=ModifyAd&CatID=31101", "frmAuction", "Title", "Crystal set", "AuctionDescription", "Kit", "StartingBid", "5", "BidIncrease", "1", "Quantity", "9")
        Dim adID As String = Id("SELECT AdID FROM AuctionAds WHERE Title='Crystal set' AND AdID=LinkID")
        Assert.Equal(3, CInt(site.Scalar("SELECT COUNT(*) FROM AuctionAds WHERE LinkID='" & adID & "'")))
        ' A quantity of 0 still saves the one ad.
        Post(ivy, "auction.aspx?DoAction=ModifyAd&CatID=31101", "frmAuction", "Title", "Headphones", "AuctionDescription", "Pair", "StartingBid", "5", "BidIncrease", "1", "Quantity", "0")
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM AuctionAds WHERE Title='Headphones'")))
    End Sub

    <Fact>
    Public Sub SecondAuctionModuleKeepsTheSellerAndTheAdminApproves()
        Category(62101, 62, "Antiques")
        Dim admin As Browser = Member("admin")
        Dim hal As Browser = Member("hal"), kim As Browser = Member("kim")
        ' Starting bid 100, reserve 150, step 10.
        Post(hal, "cauction.aspx?DoAction=ModifyAd&CatID=62101", "frmAuction", "Title", "Oak chair", "AuctionDescription", "Victorian", "StartingBid", "100", "ReserveBid", "150", "BidIncrease", "10")
        Dim auctionID As String = Id("SELECT AuctionID FROM CAuction WHERE Title='Oak chair'")
        ' The install's auction post hours keep it open.
        Assert.True(CDate(site.Scalar("SELECT EndDate FROM CAuction WHERE AuctionID='" & auctionID & "'")) > Now.AddHours(1))
        Assert.Equal(Id("SELECT UserID FROM Members WHERE Username='hal'"), Id("SELECT UserID FROM CAuction WHERE AuctionID='" & auctionID & "'"))
        ' An approved row is what the category list below shows.
        admin.Post("cwadmin/admcauction.aspx?PortalID=0", "DoAction=ApproveAuction&AuctionID=" & auctionID)
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM CAuction WHERE AuctionID='" & auctionID & "' AND Approved='1'")))

        ' The category lists it; its page takes a bid of at least one step, which the confirm records.
        Assert.Contains("Oak chair", New Browser(site).Get("cauction.aspx?CatID=62101"))
        ' A maximum of 130 gives a confirmation at $110.00, the starting bid 100 plus one step of
        ' 10.
        Dim html As String = kim.Submit(kim.Get("cauction.aspx?DoAction=Display&AuctionID=" & auctionID & "&CatID=62101"), "BidForm", New Dictionary(Of String, String) From {{"MaxBid", "130"}})
        Assert.Contains("$110.00", html)
        ' Submitting the confirmation's BidForm unchanged records the bid and redirects to
        ' Ordered.
        kim.Submit(html, "BidForm", New Dictionary(Of String, String))
        Assert.Contains("DoAction=Ordered", kim.Location)
        ' One bid leaves CurrentBid at 110 and TotalBids at 1, with kim as the high bidder.
        Assert.Equal(110, CInt(site.Scalar("SELECT CurrentBid FROM CAuction WHERE AuctionID='" & auctionID & "' AND TotalBids=1")))
        Assert.Equal(Id("SELECT UserID FROM Members WHERE Username='kim'"), Id("SELECT BidUserID FROM CAuction WHERE AuctionID='" & auctionID & "'"))
        ' A further proceed from kim with CurrentBid 115, below the 130 maximum she bid with,
        ' answers with the outbid message.
        Assert.Contains("out bidded", kim.Post("cauction.aspx?DoAction=Proceed", "AuctionID=" & auctionID & "&CatID=62101&CurrentBid=115"))
    End Sub

    <Fact>
    Public Sub EmployerPostsAJobThatAMemberAppliesForWithAResume()
        ' Posting jobs and both resume actions are granted to members here.
        Allow("JobListPost", "JobListAResume", "JobListBResume")
        Dim lee As Browser = Member("lee"), max As Browser = Member("max")
        ' Body and redirect target are joined, so NoCompany=Yes passes whether the page links to
        ' it or redirects to it.
        Assert.Contains("NoCompany=Yes", lee.Get("jobs.aspx?DoAction=ModifyJobs") & lee.Location)
        ' A member needs a company before posting a job, so the company form comes first.
        lee.Submit(lee.Get("jobs.aspx?DoAction=ModifyCompany&NoCompany=Yes"), "frmCompany", New Dictionary(Of String, String) From {{"CompanyName", "Acme Tools"}, {"EmailAddress", "hr@acme.example"}})
        ' A saved job redirects to ManageJobs with Posted=Y, which Post returns.
        Assert.Contains("ManageJobs&Posted=Y", Post(lee, "jobs.aspx?DoAction=ModifyJobs", "frmJobs", "JobTitle", "Tool maker", "Salary", "40000", "JobDescription", "Lathes"))
        Dim jobID As String = Id("SELECT JobID FROM JobListings WHERE JobTitle='Tool maker'")
        Assert.Equal(Id("SELECT UserID FROM Members WHERE Username='lee'"), Id("SELECT UserID FROM JobListings WHERE JobID='" & jobID & "'"))
        Assert.Contains("Tool maker", lee.Get("jobs.aspx?DoAction=ManageJobs"))
        Assert.Contains("Tool maker", New Browser(site).Get("jobs.aspx?DoAction=Search&Keywords=Tool&JobType=All&Miles=ANY"))
        ' JobID 1 is expected to match no job; the display answers that it no longer exists.
        Assert.Contains("no longer exists", New Browser(site).Get("jobs.aspx?DoAction=Display&JobID=1"))

        ' Applying without a resume asks for one first, then the application goes through.
        max.Get("jobs.aspx?DoAction=Apply&JobID=" & jobID)
        Post(max, max.Location, "frmResume", "ResumeText", "Ten years at the lathe", "Viewable", "1")
        ' Saving the resume redirects on, and following it finishes the application with the
        ' thanks text.
        Assert.Contains("Thank you for applying", max.Get(max.Location))
        Assert.Contains("max", lee.Get("jobs.aspx?DoAction=BrowseResumes"))
        ' The resume saved with Viewable 1 opens for the employer and shows its text.
        Assert.Contains("Ten years at the lathe", lee.Get("jobs.aspx?DoAction=ShowResume&ResumeID=" & Id("SELECT ResumeID FROM JobListResumes WHERE Viewable='1'")))
    End Sub

    <Fact>
    Public Sub MembersDeleteOnlyTheirOwnCompaniesAndPositions()
        Allow("JobListPost")
        Dim uma As Browser = Member("uma"), vic As Browser = Member("vic")
        uma.Submit(uma.Get("jobs.aspx?DoAction=ModifyCompany"), "frmCompany", New Dictionary(Of String, String) From {{"CompanyName", "Uma Bakery"}, {"EmailAddress", "hr@uma.example"}})
        Post(uma, "jobs.aspx?DoAction=ModifyJobs", "frmJobs", "JobTitle", "Baker", "Salary", "30000", "JobDescription", "Bread")
        Dim companyID As String = Id("SELECT CompanyID FROM JobListCompanies WHERE CompanyName='Uma Bakery'")
        Dim jobID As String = Id("SELECT JobID FROM JobListings WHERE JobTitle='Baker'")
        ' Another member's delete actions with uma's ids leave them; uma's own and the admin's go through.
        vic.Post("jobs.aspx", "DoAction=DeleteJobs&JobID=" & jobID)
        vic.Post("jobs.aspx", "DoAction=DeleteCompanies&CompanyID=" & companyID)
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM JobListings WHERE JobID='" & jobID & "'")))
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM JobListCompanies WHERE CompanyID='" & companyID & "'")))
        ' The owner's own delete removes the job.
        uma.Post("jobs.aspx", "DoAction=DeleteJobs&JobID=" & jobID)
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM JobListings WHERE JobID='" & jobID & "'")))
        ' The admin's company delete removes the company regardless of owner.
        Member("admin").Post("cwadmin/admjobs.aspx?PortalID=0", "DoAction=DeleteCompanies&CompanyID=" & companyID)
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM JobListCompanies WHERE CompanyID='" & companyID & "'")))
    End Sub

    <Fact>
    Public Sub AdminKeepsJobTitlesAndResumes()
        Dim admin As Browser = Member("admin")
        ' With no TitleID the form adds a title; the post below with its TitleID renames the same
        ' row.
        Post(admin, "cwadmin/admjobs.aspx?DoAction=ModifyTitle&PortalID=0", "frmTitle", "TitleName", "Welding")
        Dim titleID As String = Id("SELECT TitleID FROM JobListTitles WHERE TitleName='Welding'")
        Post(admin, "cwadmin/admjobs.aspx?DoAction=ModifyTitle&TitleID=" & titleID & "&PortalID=0", "frmTitle", "TitleName", "Welding and cutting")
        Assert.Contains("Welding and cutting", admin.Get("cwadmin/admjobs.aspx?DoAction=Titles&PortalID=0"))
        ' Deleting by TitleID leaves no row behind.
        admin.Post("cwadmin/admjobs.aspx?PortalID=0", "DoAction=DeleteTitles&TitleID=" & titleID)
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM JobListTitles WHERE TitleID='" & titleID & "'")))

        Allow("JobListAResume")
        ' A member's resume must be listed on the admin jobs page by the member's name.
        Post(Member("ned"), "jobs.aspx?DoAction=Resume", "frmResume", "ResumeText", "Forklift driver")
        Dim resumeID As String = Id("SELECT R.ResumeID FROM JobListResumes AS R,Members AS M WHERE R.UserID=M.UserID AND M.Username='ned'")
        Assert.Contains("ned", admin.Get("cwadmin/admjobs.aspx?PortalID=0"))
        ' The admin's edit form saves over the member's resume text.
        admin.Submit(admin.Get("cwadmin/admjobs.aspx?DoAction=ModifyResume&ResumeID=" & resumeID & "&PortalID=0"), "frmResume", New Dictionary(Of String, String) From {{"ResumeText", "Crane driver"}})
        Assert.Equal("Crane driver", Id("SELECT ResumeText FROM JobListResumes WHERE ResumeID='" & resumeID & "'"))
        admin.Post("cwadmin/admjobs.aspx?PortalID=0", "DoAction=DeleteResumes&ResumeID=" & resumeID)
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM JobListResumes WHERE ResumeID='" & resumeID & "'")))
    End Sub

    <Fact>
    Public Sub MemberListsABusinessThatShowsWithItsRatingGraph()
        Category(20101, 20, "Restaurants")
        Allow("BusinessPost", "BusinessMyListings")
        Dim ivy As Browser = Member("ivy")
        ' The redirect after saving is the listing's own page, opened below by a guest.
        Dim location As String = Post(ivy, "businesses.aspx?DoAction=ModifyBusiness&CatID=20101", "frmBusiness", "BusinessName", "Luigi Pizza", "Description", "Wood oven", "City", "Springfield", "SiteURL", "http://luigi.example")
        Dim html As String = New Browser(site).Get(location)
        Assert.Contains("Luigi Pizza", html)
        Assert.Contains("Springfield", html)
        ' The display includes the rating graph's heading even with no ratings yet.
        Assert.Contains("Average Visit Rating", html)
        ' The directory's main page lists the newest listings.
        Assert.Contains("Luigi Pizza", New Browser(site).Get("businesses.aspx"))
        ' BusinessID 1 is expected to match no listing and gives the not-found text.
        Assert.Contains("could not be found", New Browser(site).Get("businesses.aspx?DoAction=Display&CatID=20101&BusinessID=1"))
        Assert.Contains("Luigi Pizza", ivy.Get("businesses.aspx?DoAction=Manage"))
    End Sub

    <Fact>
    Public Sub AVisitorReportsAListingToTheAdmin()
        Category(20101, 20, "Restaurants")
        Allow("BusinessPost", "BusinessMyListings")
        Dim visitor As New Browser(site)
        ' kim posts the listing; the visitor opens the page the save redirected to.
        Dim listing As String = visitor.Get(Post(Member("kim"), "businesses.aspx?DoAction=ModifyBusiness&CatID=20101", "frmBusiness", "BusinessName", "Closed Cafe", "Description", "Gone", "City", "Springfield"))
        ' The report link's href is HTML-encoded, so it is decoded before being requested.
        Dim html As String = visitor.Get(WebUtility.HtmlDecode(Regex.Match(listing, "href=""(reportlist\.aspx[^""]*)""").Groups(1).Value))
        ' A report without a Reason is refused as a required field; the same form is then sent
        ' with a reason.
        Assert.Contains("Reason: Required field.", visitor.Submit(html, "frmReport", New Dictionary(Of String, String) From {{"EmailAddress", "eve@example.com"}}))
        Assert.Contains("your report has been sent", visitor.Submit(html, "frmReport", New Dictionary(Of String, String) From {{"EmailAddress", "eve@example.com"}, {"Reason", "It closed in March."}}))
        Dim mail As String = ""
        ' Every mail file is read, including mails from earlier tests in the shared run folder, so
        ' the checks match patterns rather than count all files.
        For Each f As String In Directory.GetFiles(Path.Combine(site.WorkDir, "run", "mail"))
            mail &= File.ReadAllText(f)
        Next
        ' To the admin: the listing's address, module and id with the reason; the refused one sent nothing.
        Dim businessID As String = Id("SELECT BusinessID FROM BusinessListings WHERE BusinessName='Closed Cafe'")
        ' The subject carries the listing's full address with the site port, and the body names
        ' the module with id 20 and the listing id, followed by the reason.
        Assert.Matches("To: admin@example.com\s+Subject: Report Listing: http://127\.0\.0\.1:\d+/businesses\.aspx\?DoAction=Display&CatID=20101&ListUnder=&BusinessID=" & businessID & "&Posted=Y\s(.|\n)*Business Directory \(20\)<br/>ID " & businessID & "(.|\n)*It closed in March\.", mail)
        ' Exactly one mail has eve's reply address: the refused report sent nothing.
        Assert.Equal(1, Regex.Matches(mail, "Reply-To: eve@example.com").Count)
    End Sub

    <Fact>
    Public Sub MemberPostsAPropertyThatSearchFinds()
        Allow("RStatePost")
        Dim jon As Browser = Member("jon")
        ' A property with no category; RStatePost was granted just above.
        Post(jon, "realestate.aspx?DoAction=ModifyProperty", "frmProperty", "Title", "Cosy cottage", "City", "Springfield", "State", "Ohio", "PostalCode", "45501", "Price", "150000", "NumBedrooms", "2", "RStateDescription", "Garden", "SQFeet", "900")
        Assert.Equal(Id("SELECT UserID FROM Members WHERE Username='jon'"), Id("SELECT UserID FROM RStateProperty WHERE Title='Cosy cottage'"))
        Assert.Contains("Cosy cottage", jon.Get("realestate.aspx?DoAction=ManageProperties"))
        ' Miles=ANY searches by location text alone. The price shows as $150,000.00, and a search
        ' for another city leaves the property out.
        Dim html As String = New Browser(site).Get("realestate.aspx?DoAction=Search&Location=Springfield&Miles=ANY")
        Assert.Contains("Cosy cottage", html)
        Assert.Contains("$150,000.00", html)
        Assert.DoesNotContain("Cosy cottage", New Browser(site).Get("realestate.aspx?DoAction=Search&Location=Dayton&Miles=ANY"))
    End Sub

    <Fact>
    Public Sub BoughtVoucherPrintsUntilTheMerchantRedeemsIt()
        Category(65101, 65, "Dining")
        Allow("VoucherModify", "VoucherPurchase")
        Dim oli As Browser = Member("oli"), pam As Browser = Member("pam")
        ' The voucher form answers with an upload page whose frmUpload must also be submitted
        ' before the voucher is stored.
        Dim html As String = oli.Submit(oli.Get("vouchers.aspx?DoAction=ModifyVoucher&CatID=65101"), "frmVouchers", New Dictionary(Of String, String) From {{"BuyTitle", "Pizza for two"}, {"SalePrice", "10"}, {"RegularPrice", "20"}, {"Quantity", "50"}, {"RedemptionStart", "2026-01-01"}, {"RedemptionEnd", "2099-12-31"}})
        oli.Submit(html, "frmUpload", New Dictionary(Of String, String))
        Dim voucherID As String = Id("SELECT VoucherID FROM Vouchers WHERE BuyTitle='Pizza for two'")

        ' The cart takes it; the admin marks the invoice paid, which records the purchase.
        pam.Get("vouchers.aspx?DoAction=BuyNow&VoucherID=" & voucherID)
        pam.Get(pam.Location)
        ' The invoice still flagged inCart for pam is the one the admin marks paid.
        Dim invoice As String = Id("SELECT InvoiceID FROM Invoices WHERE inCart='1' AND UserID=(SELECT UserID FROM Members WHERE Username='pam')")
        ' Marking the invoice paid is what creates the VouchersPurchased row read next.
        Member("admin").Post("cwadmin/adminvoices.aspx?PortalID=0", "DoAction=MarkPaid&InvoiceID=" & invoice & "&PageName=adminvoices.aspx")
        Dim cartID As String = Id("SELECT CartID FROM VouchersPurchased WHERE VoucherID='" & voucherID & "'")
        ' Until redeemed, the print page shows the title followed by " :".
        Assert.Contains("Pizza for two :", pam.Get("vouchers.aspx?DoAction=Print&CartID=" & cartID))
        ' The merchant's list shows the buyer and No for redeemed.
        Assert.Matches("Pizza for two(.|\n)*pam(.|\n)*No", oli.Get("vouchers.aspx?DoAction=MyVouchers"))

        ' Redeem with Value=1 marks the purchase redeemed; the print page then drops the voucher,
        ' and the admin list shows Yes, the buyer and the merchant.
        oli.Get("vouchers.aspx?DoAction=Redeem&Value=1&PurchaseID=" & Id("SELECT PurchaseID FROM VouchersPurchased WHERE CartID='" & cartID & "'"))
        Assert.DoesNotContain("Pizza for two :", pam.Get("vouchers.aspx?DoAction=Print&CartID=" & cartID))
        Assert.Matches("Yes(.|\n)*pam(.|\n)*oli", Member("admin").Get("cwadmin/admvouchers.aspx?DoAction=Purchased&PortalID=0"))
    End Sub

End Class
