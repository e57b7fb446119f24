''' <summary>The portal database for clsFunctions.RecordsCategoriesUploads.vb, with an images folder of its own.</summary>
Public Class DataTestsDatabase
    Inherits PortalDatabase

    ''' <summary>
    ''' A fresh GUID per fixture keeps each run's pictures in their own folder, and the trailing
    ''' separator lets tests join a file name straight on, as in ImageDir &amp; "boat.jpg".
    ''' </summary>
    Public ReadOnly ImageDir As String = Path.Combine(Path.GetTempPath(), "portal-images-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar

    Public Sub New()
        ' The folder is created here, before Use publishes its path, so the first test already
        ' finds a real directory behind the ImageDir setting.
        MyBase.New("db-create.sql")
        Directory.CreateDirectory(ImageDir)
        ' Use runs at construction as well, so the settings are in place even before a test class
        ' calls it again.
        Use()
    End Sub

    ''' <summary>Points the site's configuration at this server and images folder.</summary>
    Public Shadows Sub Use()
        MyBase.Use()
        ' Removing the key first leaves a single ImageDir value, however many times Use runs,
        ' since every FunctionsDataTests constructor calls it again.
        Settings.Remove("ImageDir")
        Settings.Add("ImageDir", ImageDir)
    End Sub

    ''' <summary>
    ''' The base is disposed first, then the folder is deleted recursively, together with every
    ''' original, thumb_ and large_ file the tests wrote.
    ''' </summary>
    Public Overrides Sub Dispose()
        MyBase.Dispose()
        Directory.Delete(ImageDir, True)
    End Sub
End Class

Public Class FunctionsDataTests
    Implements IClassFixture(Of DataTestsDatabase)

    ''' <summary>
    ''' xUnit builds this fixture once for the class and hands the same instance to every test, so
    ''' rows left in tables cleared only by the constructor never outlive a test.
    ''' </summary>
    Private ReadOnly db As DataTestsDatabase
    ''' <summary>
    ''' Each request carries this text under clsFunctions.SetupXML (see Visit). Tests that need
    ''' paging splice a RecPerAPage element into the MODULE992 section before the call.
    ''' </summary>
    Private Const SetupXML As String = "<ROOTLEVEL><MODULE992><WebSiteName>Lakeside Portal</WebSiteName><SiteLang>EN-US</SiteLang></MODULE992><MODULE19><LinksEnable>Enable</LinksEnable></MODULE19><MODULE44><RStateEnable>Enable</RStateEnable></MODULE44></ROOTLEVEL>"

    Public Sub New(ByVal database As DataTestsDatabase)
        db = database
        ' Use is applied again before each test, so this fixture's connection and ImageDir
        ' settings hold no matter which test class ran last.
        db.Use()
        ' xUnit constructs the class anew for each test, so every test starts with these tables
        ' empty. Tables missing from this list, such as PostcardsCat, Profiles and EmailTemplates,
        ' are cleared inside the tests that fill them.
        For Each table In {"Members", "Scripts", "LinksWebsites", "RStateProperty", "Categories", "CategoriesModules", "CategoriesPortals", "Uploads", "AccessKeys", "News"}
            db.Execute("DELETE FROM " & table)
        Next
        ' Member 1001 holds keys |1| and |2|, and 1002 holds |1| and |4|. The parent chooser test
        ' uses the difference: only 1002 can see a category that needs key |4|.
        db.Execute("INSERT INTO Members (UserID, Username, Active, AccessKeys) VALUES(1001, 'admin', 1, '|1|,|2|')")
        db.Execute("INSERT INTO Members (UserID, Username, Active, AccessKeys) VALUES(1002, 'ann', 1, '|1|,|4|')")
    End Sub

    ''' <summary>
    ''' The context is returned so callers can replace its SetupXML afterwards. An empty userID
    ''' leaves the session without LakesUserID, so the request runs as an anonymous visitor.
    ''' </summary>
    Private Shared Function Visit(ByVal page As String, Optional ByVal query As String = "", Optional ByVal userID As String = "") As HttpContext
        Dim ctx = WebContext.Open(page, query)
        ctx.Items("clsFunctions.SetupXML") = SetupXML
        If userID <> "" Then ctx.Session("LakesUserID") = userID
        Return ctx
    End Function

    Private Sub AddCategory(ByVal catID As String, ByVal name As String, ByVal listUnder As String, ByVal accessKeys As String, ByVal moduleID As String)
        ' Ids for the module and portal rows come from appending a digit to catID. For example,
        ' catID 100 gives 1001 in CategoriesModules and 1002 in CategoriesPortals, which keeps the
        ' rows of different categories apart. WriteKeys is |1| and ManageKeys is |2|.
        db.Execute("INSERT INTO Categories (CatID, ListUnder, CategoryName, AccessKeys, AccessHide, WriteKeys, ManageKeys, Weight) VALUES(" & catID & ", " & listUnder & ", '" & name & "', '" & accessKeys & "', 1, '|1|', '|2|', 0)")
        db.Execute("INSERT INTO CategoriesModules (UniqueID, CatID, ModuleID) VALUES(" & catID & "1, " & catID & ", " & moduleID & ")")
        db.Execute("INSERT INTO CategoriesPortals (UniqueID, CatID, PortalID) VALUES(" & catID & "2, " & catID & ", 0)")
    End Sub

    <Fact>
    Public Sub NewestLinksAreOrderedByTheColumnTheBoxAsksFor()
        ' Link 1 has the most approved visits (90) and link 2 the latest approved date. Link 3
        ' would lead both orderings (500 visits, newest date) if unapproved rows were listed.
        db.Execute("INSERT INTO LinksWebsites (LinkID, LinkName, Approved, PortalID, CatID, Visits, DatePosted) VALUES(1, 'Old but busy', 1, 0, 5, 90, '2024-01-01')")
        db.Execute("INSERT INTO LinksWebsites (LinkID, LinkName, Approved, PortalID, CatID, Visits, DatePosted) VALUES(2, 'New and quiet', 1, 0, 5, 3, '2025-06-01')")
        db.Execute("INSERT INTO LinksWebsites (LinkID, LinkName, Approved, PortalID, CatID, Visits, DatePosted) VALUES(3, 'Waiting', 0, 0, 5, 500, '2025-07-01')")
        ' Mono keeps the appSettings of a page as first read: open pages no other test class opens.
        Visit("box/links.aspx")
        ' Ordering by Visits puts 90 before 3. The limit of 1 by DatePosted below leaves only the
        ' 2025-06-01 link.
        Dim popular = New clsLinks().PUB_Links_Newest(10, "Visits", False)
        Assert.True(popular.IndexOf("Old but busy") < popular.IndexOf("New and quiet"))
        Assert.DoesNotContain("Waiting", popular)
        Dim newest = New clsLinks().PUB_Links_Newest(1, "DatePosted", False)
        Assert.Contains("New and quiet", newest)
        Assert.DoesNotContain("Old but busy", newest)
    End Sub

    <Fact>
    Public Sub StatementThatFailsIsNotReportedAsDone()
        Visit("newsletters.aspx")
        ' ExecuteSQL must raise on a missing table rather than return as if the insert had run.
        Assert.ThrowsAny(Of Exception)(Function() New clsDBOpen().ExecuteSQL(0, "INSERT INTO NoSuchTable (ID) VALUES(1)"))
    End Sub

    <Fact>
    Public Sub RealEstateBoxAddsItsForSaleConditionAndThePicture()
        ' Only property 11 is for sale. Its upload row points at it through UniqueID 11, and pDir
        ' holds the same name as the setting Use writes.
        db.Execute("INSERT INTO RStateProperty (PropertyID, Title, ForSale, Price, City, PortalID) VALUES(11, 'Lake house', 1, '250000', 'Springfield', 0)")
        db.Execute("INSERT INTO RStateProperty (PropertyID, Title, ForSale, Price, City, PortalID) VALUES(12, 'Flat to let', 0, '900', 'Springfield', 0)")
        db.Execute("INSERT INTO Uploads (UploadID, UniqueID, ModuleID, FileName, pType, isTemp, pDir) VALUES(21, 11, 32, 'lake.jpg', 1, 0, 'ImageDir')")
        Visit("box/realestate.aspx")
        Dim html = New clsRealEstate().PUB_RState_Newest(5, False, 1)
        Assert.Contains("Lake house", html)
        Assert.DoesNotContain("Flat to let", html)
        Assert.Contains("lake.jpg", html)
    End Sub

    <Fact>
    Public Sub CategoryLayoutIsSavedOnceAndThenUpdated()
        ' The second save, with Layout01, must overwrite the row the first one wrote: one
        ' CATLAYOUT row remains, holding Layout01 and ModuleIDs |0| for portal 0.
        Visit("cwadmin/admcategory.aspx", "DoAction=SaveLayout&ScriptText=Layout02&PortalID=0", "1001")
        Call New clsCategory().ADM_Category_Layout()
        Visit("cwadmin/admcategory.aspx", "DoAction=SaveLayout&ScriptText=Layout01&PortalID=0", "1001")
        Dim html = New clsCategory().ADM_Category_Layout()
        Assert.Equal("1", db.Value("SELECT COUNT(*) FROM Scripts WHERE ScriptType='CATLAYOUT'"))
        Assert.Equal("Layout01", db.Value("SELECT ScriptText FROM Scripts WHERE ScriptType='CATLAYOUT'"))
        Assert.Equal("|0|", db.Value("SELECT ModuleIDs FROM Scripts WHERE ScriptType='CATLAYOUT'"))
        Assert.Matches("Category Layout 1</b> -- <b>\(selected\)", html)
    End Sub

    <Fact>
    Public Sub ParentChooserHidesCategoriesTheMemberHoldsNoKeyForAndTheCategoryItself()
        ' Harbour (102) is listed under Town News (100). Editing 102 must offer both top
        ' categories to member 1002, leave out 102 itself, and preselect its parent 100.
        AddCategory("100", "Town News", "0", "|1|", "19")
        AddCategory("101", "Members Lounge", "0", "|4|", "19")
        AddCategory("102", "Harbour", "100", "|1|", "19")
        Visit("cwadmin/admcategory.aspx", "CatID=102&ModuleID=19&PortalID=0", "1002")
        Dim html = New clsCategory().ADM_Category_Modify(19)
        Assert.Contains(">Town News</option>", html)
        Assert.Contains(">Members Lounge</option>", html)
        Assert.DoesNotContain(">-- Harbour</option>", html)
        Assert.Contains("<option value=""100"" selected=""selected"">", html)

        ' Member 1001 lacks key |4|, so Members Lounge, which needs |4|, disappears from the
        ' chooser.
        Visit("cwadmin/admcategory.aspx", "CatID=102&ModuleID=19&PortalID=0", "1001")
        html = New clsCategory().ADM_Category_Modify(19)
        Assert.Contains(">Town News</option>", html)
        Assert.DoesNotContain("Members Lounge", html)
    End Sub

    <Fact>
    Public Sub CategoryPictureIsSavedShownAndRemovedWithItsThumbnails()
        AddCategory("200", "Boats", "0", "|1|", "19")
        ' The original and its thumb_ and large_ copies are all written, so the later removal can
        ' be checked on more than one file.
        For Each prefix In {"", "thumb_", "large_"}
            File.WriteAllText(db.ImageDir & prefix & "boat.jpg", "x")
        Next
        Visit("cwadmin/admcategory.aspx", "DoAction=SaveCategory&CatID=200&ListUnder=0&CategoryName=Boats&FileName=boat.jpg&ModuleIDs=|19|&PortalIDs=|0|&PortalID=0", "1001")
        ' Saving with FileName=boat.jpg records the picture in Uploads under UniqueID 200,
        ' ModuleID 0 and pType 1.
        Call New clsCategory().ADM_Category_Save(0, "200", False, False, False, False, False, False, False)
        Assert.Equal("boat.jpg", db.Value("SELECT FileName FROM Uploads WHERE UniqueID=200 AND ModuleID=0 AND pType=1"))

        ' Listed with its sizes (ADM_Category_Modify's own listing reads Categories.FileName, which db-create.sql adds).
        Assert.Contains("<img src=""/images/large_boat.jpg""", New clsFunctions().Upload_Image_Display("200", 0))

        ' Remove=Picture must delete the upload row and the files on disk before the form is
        ' drawn.
        Visit("cwadmin/admcategory.aspx", "CatID=200&Remove=Picture&PortalID=0", "1001")
        Dim html = New clsCategory().ADM_Category_Modify(0)
        Assert.DoesNotContain("boat.jpg", html)
        Assert.Equal("0", db.Value("SELECT COUNT(*) FROM Uploads WHERE UniqueID=200"))
        Assert.False(File.Exists(db.ImageDir & "boat.jpg"))
        Assert.False(File.Exists(db.ImageDir & "thumb_boat.jpg"))
    End Sub

    <Fact>
    Public Sub PicturePickedBeforeTheNewsExistsIsAttachedWhenItIsSaved()
        ' With no news yet, the picture is stored as temporary: isTemp=1, with UniqueID equal to
        ' its own UploadID.
        Visit("uploadimages.aspx", "DoAction=SaveImage&ModuleID=23&FileName=harbour.jpg&PortalID=0", "1001")
        Call New clsUploadImages().USR_Upload_Main(False)
        Assert.Equal("1", db.Value("SELECT COUNT(*) FROM Uploads WHERE ModuleID=23 AND UploadID=UniqueID AND isTemp=1"))
        ' A picture another module's form left unattached stays so.
        db.Execute("INSERT INTO Uploads (UploadID, UniqueID, UserID, ModuleID, FileName, pType, isTemp, pDir) VALUES(31, 31, 1001, 44, 'car.jpg', 1, 1, 'ImageDir')")

        ' Saving news 700 must re-key the temporary picture of ModuleID 23 to UniqueID 700 with
        ' isTemp 0. Row 31 belongs to module 44, so it keeps UniqueID 31 and stays off the story
        ' page.
        Visit("cwadmin/admnews.aspx", "NewsID=700&Topic=Regatta&Headline=Sails&Story=Sunday&PortalID=0", "1001")
        Call New clsNews().ADM_News_Save()
        Assert.Equal("harbour.jpg", db.Value("SELECT FileName FROM Uploads WHERE UniqueID=700 AND ModuleID=23 AND isTemp=0"))
        Assert.Equal("31", db.Value("SELECT UniqueID FROM Uploads WHERE UploadID=31"))

        ' No user is given here, so the story is viewed as an anonymous visitor.
        Visit("news.aspx", "NewsID=700")
        Dim html = New clsNews().USR_News_More()
        Assert.Contains("Regatta", html)
        Assert.Contains("/images/large_harbour.jpg", html)
        Assert.DoesNotContain("car.jpg", html)
    End Sub

    <Fact>
    Public Sub PostcardCategoriesListAtOneRecordPerPage()
        ' Neither categories table row is tied to a module or key, and only the page size decides
        ' how many show.
        db.Execute("DELETE FROM PostcardsCat")
        db.Execute("INSERT INTO PostcardsCat (CatID, CategoryName, PortalID) VALUES(41, 'Beaches', 0)")
        db.Execute("INSERT INTO PostcardsCat (CatID, CategoryName, PortalID) VALUES(42, 'Harbours', 0)")
        ' RecPerAPage 1 is placed inside MODULE992, so of the two categories only one may appear
        ' on the first page.
        Visit("cwadmin/admpostcards.aspx", "PortalID=0", "1001").Items("clsFunctions.SetupXML") = Replace(SetupXML, "</MODULE992>", "<RecPerAPage>1</RecPerAPage></MODULE992>")
        Dim html = New clsPostcards().ADM_Postcards_Categories()
        Assert.Contains("Beaches", html)
        Assert.DoesNotContain("Harbours", html)
    End Sub

    <Fact>
    Public Sub ProfileSearchByGenderAloneFindsTheProfile()
        db.Execute("DELETE FROM Profiles")
        ' Male=0 matches ToSex=0 and Keywords is empty, so gender alone has to select the profile.
        db.Execute("UPDATE Members SET Male=0, FirstName='Ann', LastName='Lee', BirthDate='1990-01-01' WHERE UserID='1002'")
        db.Execute("INSERT INTO Profiles (UserID, PortalID, Approved, ProfileID) VALUES('1002', 0, 1, 51)")
        Visit("profiles.aspx", "DoAction=Search&Keywords=&ToSex=0&Standard=Yes&Miles=ANY")
        ' The result links the member by Username, which is "ann" in lower case.
        Assert.Contains(">ann</a>", New clsProfiles().PUB_Profiles_Search("profiles.aspx?DoAction=Search&"))
    End Sub

    <Fact>
    Public Sub EmailTemplatesListOneAPageWhenTheSettingIsOne()
        db.Execute("DELETE FROM EmailTemplates")
        db.Execute("INSERT INTO EmailTemplates (TemplateID, TemplateName, EmailSubject) VALUES(41, 'Welcome', 'A welcome')")
        db.Execute("INSERT INTO EmailTemplates (TemplateID, TemplateName, EmailSubject) VALUES(42, 'Reminder', 'B reminder')")
        ' The same one-per-page setting as the postcard test, this time placed before SiteLang.
        Visit("cwadmin/admemailtemp.aspx", "PortalID=0", "1001").Items("clsFunctions.SetupXML") = SetupXML.Replace("<SiteLang>", "<RecPerAPage>1</RecPerAPage><SiteLang>")
        Dim html = New clsEmailTemplates().ADM_Templates_Manage()
        Assert.Contains("Welcome", html)
        Assert.DoesNotContain("Reminder", html)
    End Sub

    <Fact>
    Public Sub CalendarOpenedOnTheLastDayOfTheMonthDrawsEveryDay()
        ' The 31st is the last day of January, and the grid must still draw a cell for it.
        Visit("events.aspx", "Date=2027-01-31")
        Assert.Contains(">31</div>", New clsEvents().USR_Draw_Calendar(210))
    End Sub

    <Fact>
    Public Sub MemberGuestbookLinksThePageItsLastEntriesAreOn()
        db.Execute("DELETE FROM UPagesGuestbook")
        db.Execute("DELETE FROM UPagesPages")
        db.Execute("INSERT INTO UPagesPages (PageID, UserID, PageName, PageText) VALUES(61, '1002', 'guestbook', '')")
        ' The entries get ids 701 to 725, all for member 1002.
        For i As Integer = 1 To 25
            db.Execute("INSERT INTO UPagesGuestbook (EntryID, UserID, Message) VALUES(" & (700 + i) & ", '1002', 'Hello " & i & "')")
        Next
        ' 20 entries a page: the last five are on page 2.
        Visit("members/ann/guestbook.aspx").Items("clsFunctions.SetupXML") = SetupXML.Replace("<SiteLang>", "<RecPerAPage>20</RecPerAPage><SiteLang>")
        Assert.Contains("guestbook.aspx?Page=2", New clsUserPages().USR_UPages_Guestbook_Load("[[PAGETEXT]]", "1002"))
    End Sub
End Class
