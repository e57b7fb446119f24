''' <summary>
''' The members and social modules (messenger, who's online, profiles, match maker, photo albums, hot or
''' not, gallery, refer-a-friend, referrals, postcards) as members use them on the installed site.
''' </summary>
Public Class MembersTests
    Implements IClassFixture(Of PortalSite)

    Private ReadOnly site As PortalSite
    ''' <summary>
    ''' The bytes written as the file content of every multipart upload this class makes.
    ''' </summary>
    Private Shared ReadOnly Picture As Byte() = Convert.FromBase64String("R0lGODlhAQABAIAAAP///wAAACH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==")

    Public Sub New(ByVal fixture As PortalSite)
        site = fixture
        ' xUnit builds a new test class instance for each test, so this constructor runs again and
        ' again; locking on the shared fixture lets only one run set up the site at a time.
        SyncLock fixture
            ' No alice means setup has not run: grant the actions, sign up alice and bob, add the
            ' Events category.
            If CInt(site.Scalar("SELECT COUNT(*) FROM Members WHERE Username='alice'")) = 0 Then
                ' The admin opens the members' modules to the Members key (4), as a new site's admin does.
                Dim admin As Browser = LoggedIn("admin", "Secret1")
                Dim keys As New Dictionary(Of String, String)
                ' Split with no delimiter splits on spaces, giving the twelve action names; each
                ' is opened to keys 2 and 4.
                For Each strKey As String In Split("MessengerAccess MessengerRead MessengerFind MessengerCompose MessengerReply MatchModify PhotosCreate PhotosPassword HotNotUpload PostcardsSend GalleryUpload ProfilesModify")
                    keys(strKey) = "|2|,|4|"
                Next
                admin.Submit(admin.Get("cwadmin/admsecurity.aspx?ModuleID=17"), "frmSecurity", keys)
                SignUp("alice")
                SignUp("bob")
                ' Category 52001 is the one the gallery tests post into: written by keys 2 and 4,
                ' read by 1, 2 and 4.
                site.Scalar("INSERT INTO Categories (CatID,ListUnder,CategoryName,Sharing,WriteKeys,AccessKeys,ManageKeys) VALUES (52001,0,'Events',0,'|2|,|4|','|1|,|2|,|4|','|2|')")
            End If
        End SyncLock
    End Sub

    Private ReadOnly Property MailDir As String
        Get
            ' The site's run/mail folder, where each sent mail is a file.
            Return Path.Combine(site.WorkDir, "run", "mail")
        End Get
    End Property

    ''' <summary>
    ''' Reads every .eml file again on each call. Mails collect across tests, so callers look for
    ''' matching texts.
    ''' </summary>
    Private Function Mails() As List(Of String)
        Dim texts As New List(Of String)
        For Each strFile As String In Directory.GetFiles(MailDir, "*.eml")
            texts.Add(File.ReadAllText(strFile))
        Next
        Return texts
    End Function

    ''' <summary>Signs a member up and follows the confirmation link of the e-mail.</summary>
    Private Sub SignUp(ByVal user As String, Optional ByVal fields As String = "")
        Dim guest As New Browser(site)
        guest.Post("signup.aspx?DoAction=SaveSignup", "Username=" & user & "&Password=Pass1&PasswordRe=Pass1&EmailAddress=" & user & "@example.com&FirstName=" & user & "&LastName=Test" & fields)
        For Each mail As String In Mails()
            ' The UserID is looked up after the signup post, so it is the new member's. Only the
            ' activation link carrying that id is followed.
            Dim link As Match = Regex.Match(mail, "login\.aspx\?Activate=Yes&UserID=" & UserID(user))
            If link.Success Then guest.Get(link.Value)
        Next
        ' Follows the redirect, if any, of the last request made, the activation or else the
        ' signup.
        If guest.Location <> "" Then guest.Get(guest.Location)
    End Sub

    Private Function LoggedIn(ByVal user As String, Optional ByVal password As String = "Pass1") As Browser
        ' The default Pass1 is the password SignUp gives every member.
        Return site.LoggedIn(user, password)
    End Function

    Private Function UserID(ByVal user As String) As String
        Return CStr(site.Scalar("SELECT UserID FROM Members WHERE Username='" & user & "'"))
    End Function

    ''' <summary>Posts a form with a picture to upload.aspx, then the form it hands on, as its script does.</summary>
    Private Function Upload(ByVal b As Browser, ByVal fields As String, ByVal fileName As String) As String
        ' Reads Browser's private myCookies field by reflection, so the hand-built request carries
        ' the member's session and its response cookies land in the same jar.
        Dim cookies As CookieContainer = CType(GetType(Browser).GetField("myCookies", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(b), CookieContainer)
        ' A GUID without dashes gives a 32-character boundary for the multipart body.
        Dim boundary As String = Guid.NewGuid().ToString("N")
        Dim body As New MemoryStream()
        ' Writes a string as UTF-8; the byte count is computed separately and equals the encoded
        ' length.
        Dim write = Sub(s As String) body.Write(Text.Encoding.UTF8.GetBytes(s), 0, Text.Encoding.UTF8.GetByteCount(s))
        ' Each name=value pair becomes a form-data part with its value URL-unescaped. The value is
        ' the text between the first and second "=", so "a=b=c" sends "b", and a pair with no "="
        ' throws.
        For Each pair As String In fields.Split("&"c)
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & pair.Split("="c)(0) & """" & vbCrLf & vbCrLf & Uri.UnescapeDataString(pair.Split("="c)(1)) & vbCrLf)
        Next
        ' The file part is named FileName, with the caller's file name and an image/gif type,
        ' followed by the raw Picture bytes.
        write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""FileName""; filename=""" & fileName & """" & vbCrLf & "Content-Type: image/gif" & vbCrLf & vbCrLf)
        body.Write(Picture, 0, Picture.Length)
        ' The closing boundary ends with "--", marking the end of the body.
        write(vbCrLf & "--" & boundary & "--" & vbCrLf)
        ' DoAction is copied from fields into the query string too; "DoAction=UploadImage&..."
        ' posts to upload.aspx?DoAction=UploadImage.
        Dim request As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & site.SitePort & "/upload.aspx?DoAction=" & Regex.Match(fields, "DoAction=(\w+)").Groups(1).Value), HttpWebRequest)
        request.Method = "POST"
        request.CookieContainer = cookies
        request.ContentType = "multipart/form-data; boundary=" & boundary
        Using s As Stream = request.GetRequestStream()
            body.WriteTo(s)
        End Using
        Dim html As String
        ' GetResponse throws WebException on an error status, so a failed upload fails the test
        ' here.
        Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            html = reader.ReadToEnd()
        End Using
        ' The upload answers with a frmUpload form that its script submits. Submitting it through
        ' the Browser finishes the action and leaves its redirect in Location, such as Posted=P.
        Return b.Submit(html, "frmUpload", New Dictionary(Of String, String))
    End Function

    <Fact>
    Public Sub MessengerSendsReadsBlocksAndDeletes()
        Dim alice As Browser = LoggedIn("alice"), bob As Browser = LoggedIn("bob")
        ' Two sends to bob, then one to an unknown name, which is refused.
        Assert.Contains("successfully sent to bob", alice.Post("messenger.aspx?DoAction=Send", "txtToUsername=bob&txtSubject=Hello&Message=First"))
        Assert.Contains("successfully sent to bob", alice.Post("messenger.aspx?DoAction=Send", "txtToUsername=bob&txtSubject=Again&Message=Second"))
        Assert.Contains("The username nobody wasn't found", alice.Post("messenger.aspx?DoAction=Send", "txtToUsername=nobody&txtSubject=X&Message=Y"))
        Assert.Contains("bob@example.com", String.Join("", Mails()))
        ' A subject with markup shows as text in the inbox and the message.
        alice.Post("messenger.aspx?DoAction=Send", "txtToUsername=bob&txtSubject=Fish+%26+%3Cb%3EChips&Message=Third")
        Assert.Contains(">Fish &amp; &lt;b&gt;Chips</a>", bob.Get("messenger.aspx"))
        Assert.Contains("<td>Fish &amp; &lt;b&gt;Chips</td>", bob.Get("messenger.aspx?DoAction=Display&Type=Inbox&ID=" & CStr(site.Scalar("SELECT ID FROM Messenger WHERE Message='Third'"))))
        Assert.Contains("Subject: Fish &amp; &lt;b&gt;Chips", LoggedIn("admin", "Secret1").Get("cwadmin/admactivities.aspx?PortalID=0"))

        Dim inbox As String = bob.Get("messenger.aspx")
        Assert.Contains(">Hello</a>", inbox)
        Assert.Contains(">Again</a>", inbox)
        Dim id As String = CStr(site.Scalar("SELECT ID FROM Messenger WHERE Subject='Hello'"))
        Assert.Contains("First", bob.Get("messenger.aspx?DoAction=Display&Type=Inbox&ID=" & id))
        ' Opening the message sets ReadNew to 1.
        Assert.Equal(1, CInt(site.Scalar("SELECT ReadNew FROM Messenger WHERE ID=" & id)))
        ' ID 99999 is expected to match no message and gives the not-found text.
        Assert.Contains("could not be found", bob.Get("messenger.aspx?DoAction=Display&Type=Inbox&ID=99999"))
        ' Find matches part of a name: "ali" lists alice with a compose link.
        Assert.Contains("ToUsername=alice", bob.Get("messenger.aspx?DoAction=Find&Keywords=ali"))

        ' Blocking takes only an existing username; "ghost" is refused.
        Assert.Contains("Username successfully added.", bob.Post("messenger.aspx?DoAction=SaveBlock", "Username=alice"))
        Assert.Contains("Username does not exist.", bob.Post("messenger.aspx?DoAction=SaveBlock", "Username=ghost"))
        ' Once bob blocks alice, her send to him fails with the same "wasn't found" text as an
        ' unknown name.
        Assert.Contains("wasn't found", alice.Post("messenger.aspx?DoAction=Send", "txtToUsername=bob&txtSubject=Blocked&Message=Z"))
        ' The single block row is removed by its id, leaving the table empty.
        bob.Get("messenger.aspx?DoAction=DeleteBlock&ID=" & CStr(site.Scalar("SELECT ID FROM MessengerBlocked")))
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM MessengerBlocked")))

        ' Delete redirects to the inbox, which no longer lists the message.
        bob.Post("messenger.aspx?DoAction=Delete", "msgID=" & id)
        Assert.EndsWith("messenger.aspx", bob.Location)
        Assert.DoesNotContain(">Hello</a>", bob.Get("messenger.aspx"))
    End Sub

    <Fact>
    Public Sub WhosOnlineListsTheMembersLoggedIn()
        ' Logging in both members is what puts them on the page a guest sees.
        LoggedIn("alice")
        LoggedIn("bob")
        Dim html As String = New Browser(site).Get("whoson.aspx")
        Assert.Contains("ToUsername=alice", html)
        Assert.Contains("ToUsername=bob", html)
    End Sub

    <Fact>
    Public Sub ProfilesAreSavedViewedSearchedAndApproved()
        Dim alice As Browser = LoggedIn("alice"), bob As Browser = LoggedIn("bob")
        ' HotOrNot=1 and EnableComment=1 are saved with the text.
        Assert.Contains("successfully saved", alice.Post("profiles.aspx?DoAction=SaveProfile", "EnableComment=1&HotOrNot=1&AboutMe=I+like+tea"))
        bob.Post("profiles.aspx?DoAction=SaveProfile", "EnableComment=1&HotOrNot=1&AboutMe=Bob+likes+coffee")
        Dim guest As New Browser(site)
        Dim view As String = guest.Get("profiles.aspx?DoAction=ViewProfile&UserID=" & UserID("alice"))
        Assert.Contains("I like tea", view)
        ' Its Add to Friends and Send Message name the member (a Profiles.Username column no code writes hid the name).
        Assert.Contains("Compose&amp;ToUsername=alice", view)
        ' A UserID that is not a stored id gives the not-found text.
        Assert.Contains("could not be found", guest.Get("profiles.aspx?DoAction=ViewProfile&UserID=nobody"))
        Assert.Contains("ViewProfile&amp;UserID=" & UserID("bob"), guest.Get("profiles.aspx?DoAction=Search&Keywords=bob&Standard=Yes"))
        Assert.Contains("no matching record", guest.Get("profiles.aspx?DoAction=Search&Keywords=zed&Standard=Yes"))

        ' Friends: the full list of a member's approved friends.
        site.Scalar("INSERT INTO FriendsList (UserID,AddedUserID,Approved) VALUES ('" & UserID("alice") & "','" & UserID("bob") & "',1)")
        Dim friends As String = guest.Get("profiles.aspx?DoAction=Friends&UserID=" & UserID("alice"))
        Assert.Contains("<b>alice Friends</b>", friends)
        ' Searches only from the heading on, so bob's link must lie in the friends list and not
        ' earlier in the page.
        Assert.Contains("userinfo.aspx?UserID=" & UserID("bob"), friends.Substring(friends.IndexOf("alice Friends")))

        ' Review: the ratings are saved and the profile is shown again.
        site.Scalar("INSERT INTO Reviews (ReviewID,Question,ModuleIDs,Weight) VALUES (7,'Friendly?','|18|,|63|',0)")
        Assert.Contains("I like tea", bob.Post("profiles.aspx?DoAction=ReviewMe", "UserID=" & UserID("alice") & "&Review7=4"))
        Assert.Equal(4, CInt(site.Scalar("SELECT TotalStars FROM ReviewsUsers WHERE UserID='" & UserID("alice") & "'")))

        Dim admin As Browser = LoggedIn("admin", "Secret1")
        ' An unapproved profile drops out of search until it is approved again.
        Assert.Contains("Manage User Profiles", admin.Post("cwadmin/admprofiles.aspx?PortalID=0", "DoAction=UnapproveProfile&UserID=" & UserID("alice")))
        Assert.Contains("no matching record", guest.Get("profiles.aspx?DoAction=Search&Keywords=alice&Standard=Yes"))
        admin.Post("cwadmin/admprofiles.aspx?PortalID=0", "DoAction=ApproveProfile&UserID=" & UserID("alice"))
        ' The admin's save replaces the text and keeps Approved true.
        admin.Post("cwadmin/admprofiles.aspx?DoAction=SaveProfile&PortalID=0", "UserID=" & UserID("alice") & "&EnableComment=1&AboutMe=Edited")
        Assert.Equal("Edited", CStr(site.Scalar("SELECT AboutMe FROM Profiles WHERE UserID='" & UserID("alice") & "'")))
        Assert.True(CBool(site.Scalar("SELECT Approved FROM Profiles WHERE UserID='" & UserID("alice") & "'")))
    End Sub

    <Fact>
    Public Sub MatchMakerProfilesAreSavedSearchedAndViewed()
        Dim alice As Browser = LoggedIn("alice"), bob As Browser = LoggedIn("bob")
        ' The edit page's form posts to SaveMatch.
        Assert.Contains("action=""matchmaker.aspx?DoAction=SaveMatch""", alice.Get("matchmaker.aspx?DoAction=EditProfile"))
        Assert.Contains("successfully saved", alice.Post("matchmaker.aspx?DoAction=SaveMatch", "AboutMe=Alice+here&AboutMyMatch=Tall+people"))
        bob.Post("matchmaker.aspx?DoAction=SaveMatch", "AboutMe=Bob+here&AboutMyMatch=Anyone")
        Dim guest As New Browser(site)
        Assert.Contains("ViewMatch&amp;UserID=" & UserID("alice"), guest.Get("matchmaker.aspx"))
        ' Sex and age filters: ToSex=1 with ages 18 to 99 finds bob, and ToSex=0 finds no one.
        Assert.Contains("ViewProfile&amp;UserID=" & UserID("bob"), guest.Get("matchmaker.aspx?DoAction=Search&ToSex=1&FromAge=18&ToAge=99&Miles=ANY"))
        Assert.Contains("no matching record", guest.Get("matchmaker.aspx?DoAction=Search&ToSex=0&Miles=ANY"))
        Assert.Contains("Tall people", bob.Get("matchmaker.aspx?DoAction=ViewMatch&UserID=" & UserID("alice")))

        Dim admin As Browser = LoggedIn("admin", "Secret1")
        ' Unapproving bob removes him from the public list; the admin's save below still edits his
        ' row.
        admin.Post("cwadmin/admmatchmaker.aspx?PortalID=0", "DoAction=UnapproveProfile&UserID=" & UserID("bob"))
        Assert.DoesNotContain("ViewMatch&amp;UserID=" & UserID("bob"), guest.Get("matchmaker.aspx"))
        Assert.Contains("Manage Profiles", admin.Post("cwadmin/admmatchmaker.aspx?DoAction=SaveMatch&PortalID=0", "UserID=" & UserID("bob") & "&AboutMe=Bob+edited&AboutMyMatch=Anyone"))
        Assert.Equal("Bob edited", CStr(site.Scalar("SELECT AboutMe FROM MatchMaker WHERE UserID='" & UserID("bob") & "'")))
    End Sub

    <Fact>
    Public Sub PhotoAlbumsTakePicturesAndPasswords()
        Dim alice As Browser = LoggedIn("alice"), bob As Browser = LoggedIn("bob")
        ' An empty AlbumID creates a new album. The second album has a password.
        alice.Post("photos.aspx?DoAction=SaveAlbum", "AlbumID=&AlbumName=Holiday&Description=Beach&SharedAlbum=1")
        alice.Post("photos.aspx?DoAction=SaveAlbum", "AlbumID=&AlbumName=Family&Description=Home&SharedAlbum=1&Password=sesame")
        Dim album As String = CStr(site.Scalar("SELECT AlbumID FROM PhotoAlbums WHERE AlbumName='Holiday'"))
        Dim locked As String = CStr(site.Scalar("SELECT AlbumID FROM PhotoAlbums WHERE AlbumName='Family'"))
        ' Module 28 uploads are tied to the album by UniqueID; the upload ends on a redirect with
        ' Posted=P.
        Upload(alice, "DoAction=UploadImage&UploadDirectory=ImageDir&PageName=photos.aspx&ModuleID=28&AlbumID=" & album, "one.gif")
        Assert.Contains("Posted=P", alice.Location)
        Upload(alice, "DoAction=UploadImage&UploadDirectory=ImageDir&PageName=photos.aspx&ModuleID=28&AlbumID=" & album, "two.gif")
        Assert.Equal(2, CInt(site.Scalar("SELECT COUNT(*) FROM Uploads WHERE ModuleID=28 AND UniqueID=" & album)))

        Dim guest As New Browser(site)
        Assert.Contains(">Holiday</a>", guest.Get("photos.aspx"))
        ' The highest stored file name, one of the two uploads, appears on the album page.
        Assert.Contains(CStr(site.Scalar("SELECT MAX(FileName) FROM Uploads WHERE ModuleID=28")), guest.Get("photos.aspx?DoAction=ViewAlbum&AlbumID=" & album))
        ' A wrong password is refused, and the right one opens the album without the password
        ' prompt.
        Assert.Contains("invalid password", guest.Post("photos.aspx?DoAction=ViewAlbum&AlbumID=" & locked, "EnterPass=Yes&Password=wrong"))
        Assert.DoesNotContain("Enter Password", guest.Post("photos.aspx?DoAction=ViewAlbum&AlbumID=" & locked, "EnterPass=Yes&Password=sesame"))

        ' The higher UploadID is the later picture; making it the default sets pType to 1.
        Dim second As String = CStr(site.Scalar("SELECT MAX(UploadID) FROM Uploads WHERE ModuleID=28"))
        alice.Get("photos.aspx?DoAction=DefaultPicture&UploadID=" & second & "&AlbumID=" & album)
        Assert.Equal(1, CInt(site.Scalar("SELECT pType FROM Uploads WHERE UploadID=" & second)))
        ' bob deletes alice's picture, then alice deletes her first. The one row left must be the
        ' second picture, so bob's delete removed nothing.
        bob.Get("photos.aspx?DoAction=DeletePicture&UploadID=" & second & "&AlbumID=" & album)
        alice.Get("photos.aspx?DoAction=DeletePicture&UploadID=" & CStr(site.Scalar("SELECT MIN(UploadID) FROM Uploads WHERE ModuleID=28")) & "&AlbumID=" & album)
        Assert.Equal(second, CStr(site.Scalar("SELECT UploadID FROM Uploads WHERE ModuleID=28")))
        ' ConfirmDelAlbum deletes the locked album, leaving one album row in the table.
        alice.Get("photos.aspx?DoAction=DeleteAlbum&AlbumID=" & locked & "&Action=ConfirmDelAlbum")
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM PhotoAlbums")))
    End Sub

    <Fact>
    Public Sub HotOrNotPicturesAreUploadedRatedOnceAndDeleted()
        Dim alice As Browser = LoggedIn("alice")
        Assert.Contains("Upload a Photo", alice.Get("hotornot.aspx?DoAction=MyPictures"))
        ' After its form is submitted, the upload answers with the member's pictures, which link
        ' DeletePic.
        Assert.Contains("DoAction=DeletePic", Upload(alice, "DoAction=UploadImage&UploadDirectory=ImageDir&PageName=hotornot.aspx&ModuleID=40", "hot.gif"))
        ' Module 40 holds this one picture; the other hot-or-not test deletes its own at the end.
        Dim id As String = CStr(site.Scalar("SELECT UploadID FROM Uploads WHERE ModuleID=40"))
        Dim voter As New Browser(site)
        ' An anonymous rating of 7 counts; a second rating of 3 from the same browser is refused.
        ' UserRates stays 7 and TotalRates 1.
        voter.Get("hotornot.aspx?DoAction=Rate&Rate=7&UploadID=" & id)
        Assert.Contains("already rated", voter.Get("hotornot.aspx?DoAction=Rate&Rate=3&UploadID=" & id))
        Assert.Equal(7, CInt(site.Scalar("SELECT UserRates FROM Uploads WHERE UploadID=" & id)))
        Assert.Equal(1, CInt(site.Scalar("SELECT TotalRates FROM Uploads WHERE UploadID=" & id)))
        ' UploadID 1 is expected to match no picture and is refused as invalid.
        Assert.Contains("Invalid request.", voter.Get("hotornot.aspx?DoAction=ViewPicture&UploadID=1"))
        ' Deleting the picture empties module 40 for the other hot-or-not test.
        alice.Get("hotornot.aspx?DoAction=DeletePic&UploadID=" & id)
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Uploads WHERE ModuleID=40")))
    End Sub

    <Fact>
    Public Sub TheAdminsResetClearsTheHotOrNotRatings()
        Dim alice As Browser = LoggedIn("alice")
        Upload(alice, "DoAction=UploadImage&UploadDirectory=ImageDir&PageName=hotornot.aspx&ModuleID=40", "warm.gif")
        Dim id As String = CStr(site.Scalar("SELECT MAX(UploadID) FROM Uploads WHERE ModuleID=40"))
        ' A single rating of 8 gives UserRates 8 before the reset.
        Call New Browser(site).Get("hotornot.aspx?DoAction=Rate&Rate=8&UploadID=" & id)
        Assert.Equal(8, CInt(site.Scalar("SELECT UserRates FROM Uploads WHERE UploadID=" & id)))
        Dim admin As Browser = LoggedIn("admin", "Secret1")
        ' The admin page's Reset link sets both UserRates and TotalRates to 0.
        admin.Follow(admin.Get("cwadmin/admhotornot.aspx"), "Reset")
        Assert.Equal(0, CInt(site.Scalar("SELECT UserRates FROM Uploads WHERE UploadID=" & id)))
        Assert.Equal(0, CInt(site.Scalar("SELECT TotalRates FROM Uploads WHERE UploadID=" & id)))
        ' Removes the picture, so module 40 holds nothing for the other test.
        alice.Get("hotornot.aspx?DoAction=DeletePic&UploadID=" & id)
    End Sub

    <Fact>
    Public Sub GalleryUploadFormSendsItsFile()
        ' A form sends the file of its file field only as multipart/form-data.
        Dim form As String = Regex.Match(LoggedIn("alice").Get("gallery.aspx?DoAction=Post&CatID=52001"), "<form[^>]*name=""frmGallery""[^>]*>").Value
        Assert.Contains("action=""upload.aspx?DoAction=SavePost""", form)
        Assert.Contains("enctype=""multipart/form-data""", form)
    End Sub

    <Fact>
    Public Sub GalleryPhotosArePostedRatedAndApproved()
        Dim alice As Browser = LoggedIn("alice"), bob As Browser = LoggedIn("bob")
        Assert.Contains("upload.aspx?DoAction=SavePost", alice.Get("gallery.aspx?DoAction=Post&CatID=52001"))
        ' Module 52 posts go into category 52001 with a caption and redirect with Posted=Y.
        Upload(alice, "DoAction=SavePost&UploadDirectory=ImageDir&PageName=gallery.aspx&ModuleID=52&CatID=52001&Caption=Sunset", "sun.gif")
        Assert.Contains("Posted=Y", alice.Location)
        Upload(bob, "DoAction=SavePost&UploadDirectory=ImageDir&PageName=gallery.aspx&ModuleID=52&CatID=52001&Caption=Mountains", "hill.gif")
        Dim photo As String = CStr(site.Scalar("SELECT PhotoID FROM GalleryPhotos WHERE Caption='Sunset'"))
        Dim guest As New Browser(site)
        Dim html As String = guest.Get("gallery.aspx?CatID=52001")
        Assert.Contains("Sunset", html)
        Assert.Contains("Mountains", html)
        ' One guest rating of 4 gives TotalRatings 4 and RatingUsers 1.
        guest.Post("gallery.aspx?DoAction=Rate&CatID=52001&PhotoID=" & photo, "Rating=4")
        Assert.Equal(4, CInt(site.Scalar("SELECT TotalRatings FROM GalleryPhotos WHERE PhotoID=" & photo)))
        Assert.Equal(1, CInt(site.Scalar("SELECT RatingUsers FROM GalleryPhotos WHERE PhotoID=" & photo)))

        Dim admin As Browser = LoggedIn("admin", "Secret1")
        ' Unapproving the photo hides it from the category page; approving shows it again.
        admin.Post("cwadmin/admgallery.aspx?PortalID=0", "DoAction=UnapproveGallery&PhotoID=" & photo)
        Assert.DoesNotContain("Sunset", guest.Get("gallery.aspx?CatID=52001"))
        admin.Post("cwadmin/admgallery.aspx?PortalID=0", "DoAction=ApproveGallery&PhotoID=" & photo)
        Assert.Contains("Sunset", guest.Get("gallery.aspx?CatID=52001"))
    End Sub

    <Fact>
    Public Sub ReferralsAreMailedOnceAndTheirVisitsCounted()
        Dim guest As New Browser(site)
        ' Two recipients get two mails, each carrying carol's referral link.
        guest.Post("referrer.aspx?DoAction=Send", "FromEmailAddress=carol%40example.com&ToEmailAddress1=dan%40example.com&ToEmailAddress2=erin%40example.com")
        Assert.Equal(2, Mails().FindAll(Function(m) m.Contains("ReferralFrom=carol%40example.com")).Count)
        ' The mail goes out from the site's address; the referrer is its reply address.
        Assert.Contains("From: admin@example.com", Mails().Find(Function(m) m.Contains("ReferralFrom=carol%40example.com") AndAlso m.Contains("Reply-To: carol@example.com")))
        ' Referring dan again is refused with DoAction=Exists, and only two addresses stay stored
        ' for carol.
        guest.Post("referrer.aspx?DoAction=Send", "FromEmailAddress=carol%40example.com&ToEmailAddress1=dan%40example.com")
        Assert.Contains("DoAction=Exists", guest.Location)
        Assert.Equal(2, CInt(site.Scalar("SELECT COUNT(*) FROM ReferralAddresses WHERE FromEmailAddress='carol@example.com'")))
        ' An empty sender address redirects with DoAction=NoEmail.
        guest.Post("referrer.aspx?DoAction=Send", "FromEmailAddress=&ToEmailAddress1=zed%40example.com")
        Assert.Contains("DoAction=NoEmail", guest.Location)

        ' Following a referral link redirects to the site's root and counts one visit, which Stats
        ' shows for carol.
        guest.Get("referrer.aspx?ReferralFrom=carol%40example.com&ReferralTo=dan%40example.com")
        Assert.Equal("http://127.0.0.1:" & site.SitePort & "/", guest.Location)
        Assert.Matches("<td>carol@example.com</td>\s*<td align=""center"">1</td>", guest.Post("referrer.aspx?DoAction=Stats", "LookupEmail=carol%40example.com"))
    End Sub

    <Fact>
    Public Sub ReferAFriendAsksForTheImageCode()
        Dim guest As New Browser(site)
        ' The form points at the verification image page; requesting that page first mirrors the
        ' image the form would load.
        Assert.Contains("signup.aspx?DoAction=Verification", guest.Get("refer.aspx?URL=/articles.aspx"))
        guest.Get("signup.aspx?DoAction=Verification")
        guest.Post("refer.aspx?DoAction=Send", "rndNumber=0&URL=/articles.aspx&FromEmailAddress=me%40example.com&ToEmailAddress1=pal%40example.com&Subject=Look&EmailBody=Hi")
        Assert.Contains("Error=InvalidCode", guest.Location)
        Assert.Contains("invalid validation code", guest.Get(guest.Location))
        Assert.DoesNotContain(Mails(), Function(m) m.Contains("pal@example.com"))
    End Sub

    <Fact>
    Public Sub PostcardsAreChosenPreviewedAndMailed()
        Dim alice As Browser = LoggedIn("alice")
        ' The installed Anniversary category and its lowest-id card are used.
        Dim cat As String = CStr(site.Scalar("SELECT CatID FROM PostcardsCat WHERE CategoryName='Anniversary'"))
        Dim card As String = CStr(site.Scalar("SELECT MIN(CardID) FROM Postcards WHERE CatID=" & cat))
        Assert.Contains("<option value=""" & cat & """", alice.Get("postcards.aspx"))
        Assert.Contains("DoAction=Preview&amp;CatID=" & cat & "&amp;CardID=" & card, alice.Get("postcards.aspx?DoAction=SelectCard&CatID=" & cat))
        Assert.Contains("FriendsEmail", alice.Get("postcards.aspx?DoAction=Selected&CatID=" & cat & "&CardID=" & card))
        Dim fields As String = "CatID=" & cat & "&CardID=" & card & "&FriendsName=Dan&FriendsEmail=dan%40example.com&HeaderText=Happy+Day&Message=Congrats"
        ' The preview page carries a form that posts to SendCard with the same fields.
        Assert.Contains("postcards.aspx?DoAction=SendCard", alice.Post("postcards.aspx?DoAction=PreviewSend", fields))
        alice.Post("postcards.aspx?DoAction=SendCard", fields)
        Assert.Contains("DoAction=CardSent", alice.Location)
        ' FindLast takes the newest postcard mail, since mails from other tests remain; it carries
        ' the header text and a slarge_postcard_ image name.
        Dim mail As String = Mails().FindLast(Function(m) m.Contains("you've been sent a postcard"))
        Assert.Contains("Happy Day", mail)
        Assert.Contains("slarge_postcard_", mail)
        Dim guest As New Browser(site)
        ' A guest's SendCard redirects to login instead of mailing.
        guest.Post("postcards.aspx?DoAction=SendCard", fields)
        Assert.Contains("login.aspx", guest.Location)
    End Sub

    <Fact>
    Public Sub AdminOpensAPostcardFromTheList()
        Dim admin As Browser = LoggedIn("admin", "Secret1")
        ' Decodes the page so the ampersands in the row links match the pattern.
        Dim html As String = WebUtility.HtmlDecode(admin.Get("cwadmin/admpostcards.aspx?PortalID=0"))
        ' Each row of the list opens its card.
        Dim row As Match = Regex.Match(html, "/cwadmin/admpostcards\.aspx\?DoAction=ViewPostcard&CardID=(\d+)[^']*")
        Assert.True(row.Success, html)
        ' The card's picture is its module 51 upload, which the view page must show.
        Dim picture As String = CStr(site.Scalar("SELECT FileName FROM Uploads WHERE ModuleID=51 AND UniqueID='" & row.Groups(1).Value & "'"))
        html = admin.Get(row.Value)
        Assert.Contains(picture, html)
        Assert.Contains("Go Back", html)
    End Sub

    <Fact>
    Public Sub MyAccountTabsOpenTheirSectionsAndTheAffiliateDownline()
        ' Members who sign up by an affiliate's name join his downline once the admin lets members join.
        Dim admin As Browser = LoggedIn("admin", "Secret1")
        ' Module 994 lets members join as affiliates. Each later signup names the one before it:
        ' gus, then hal under gus, then ida under hal.
        admin.Submit(admin.Get("cwadmin/admsecurity.aspx?ModuleID=994"), "frmSecurity", New Dictionary(Of String, String) From {{"AffiliateJoin", "|2|,|4|"}})
        SignUp("gus")
        SignUp("hal", "&AffiliateOptions=Username&ReferralID=gus")
        SignUp("ida", "&AffiliateOptions=Username&ReferralID=hal")
        Dim gus As Browser = LoggedIn("gus")
        ' The lazy, single-line match takes the account menu up to its first closing div.
        Dim menu As String = Regex.Match(gus.Get("account.aspx"), "<div class=""AccountMenu"">.*?</div>", RegexOptions.Singleline).Value
        ' Each pair is a tab's link text and text its loaded section must contain.
        For Each tab As String() In {({"Favorites", "any favorites"}), ({"Wish List", "wish list"}), ({"Friends", "any friends"}), ({"Orders", "any orders"}), ({"Messenger", "My Messenger"}), ({"Blogs", "My Blogs"}), ({"Forums", "My Forums"})}
            ' The tab's account page loads the section's fragment.
            Dim section As Match = Regex.Match(gus.Follow(menu, tab(0)), "ajaxLoadPage\('(account_ajax\.aspx\?DoAction=\w+)'")
            Assert.Contains(tab(1), gus.Get(section.Groups(1).Value))
        Next
        ' The affiliate tab opens the first level of the downline; its script asks for each level.
        Dim tree As String = gus.Follow(menu, "Affiliate")
        ' The expandATree call sits inside a JavaScript string, so its quotes are escaped; the \\'
        ' in the pattern matches a literal \'.
        Dim level As Match = Regex.Match(tree, "expandATree\(\\'1\\',\\'(\d+)\\'\)")
        Assert.Contains("ajaxLoadPage('account_ajax.aspx?DoAction=AffiliateTreeDD&Offset='+nextOffset+'&AffiliateID='+strReferral", tree)
        ' Level 1 of gus's downline lists hal but not ida. ida appears at level 2, under the id
        ' taken from hal's row.
        Dim html As String = WebUtility.HtmlDecode(gus.Get("account_ajax.aspx?DoAction=AffiliateTreeDD&Offset=1&AffiliateID=" & level.Groups(1).Value))
        Assert.Contains(">hal<", html)
        Assert.DoesNotContain(">ida<", html)
        level = Regex.Match(html, "expandATree\('2','(\d+)'\)")
        Assert.Contains(">ida<", gus.Get("account_ajax.aspx?DoAction=AffiliateTreeDD&Offset=2&AffiliateID=" & level.Groups(1).Value))
    End Sub

    <Fact>
    Public Sub UserPagesWriteTheMembersPagesUnderTheMembersFolder()
        Dim admin As Browser = LoggedIn("admin", "Secret1")
        ' Sel1=|1| is sent URL-encoded, with the HTML code, to save a template.
        admin.Post("cwadmin/admuserpages.aspx?DoAction=SaveTemplate&PortalID=0", "TemplateID=&TemplateName=Plain&HTMLCode=%3Cb%3Esite%3C%2Fb%3E&Sel1=%7C1%7C")
        Dim template As String = CStr(site.Scalar("SELECT TemplateID FROM UPagesTemplates WHERE TemplateName='Plain'"))
        Dim alice As Browser = LoggedIn("alice"), bob As Browser = LoggedIn("bob")
        ' The user pages' own link opens the site form; its save hands the site on to the first page's form.
        Dim html As String = alice.Follow(alice.Get("userpages.aspx"), "Create Your Site")
        ' The site form answers with a page that hands the site on in another frmCreateSite; that
        ' one is submitted unchanged to reach the page form.
        html = alice.Submit(alice.Submit(html, "frmCreateSite", New Dictionary(Of String, String) From {{"SiteName", "Alice Site"}, {"Description", "My site"}, {"Guestbook", "1"}}), "frmCreateSite", New Dictionary(Of String, String))
        Assert.Contains("userpages.aspx?DoAction=SavePage", html)
        alice.Post("userpages.aspx?DoAction=SavePage", "SiteName=Alice+Site&Description=My+site&Guestbook=1&TemplateID=" & template & "&PageID=&PageName=default&PageTitle=Welcome&PageText=Hello")
        Assert.Contains("DoAction=PageSaved", alice.Location)
        ' "About Me" is stored as About_Me and written as About_Me.aspx: the space becomes an
        ' underscore.
        alice.Post("userpages.aspx?DoAction=SavePage", "TemplateID=" & template & "&PageID=&PageName=About+Me&PageTitle=About&PageText=Second")
        Dim folder As String = Path.Combine(site.WorkDir, "site", "members", "alice")
        ' The page the member's site is visited through: it loads the page's text for this member and page.
        Assert.Contains("cModule.USR_Load_User_Page(""" & UserID("alice") & """, ""default"")", File.ReadAllText(Path.Combine(folder, "default.aspx")))
        Assert.Contains("USR_Load_User_Page(""" & UserID("alice") & """, ""About_Me"")", File.ReadAllText(Path.Combine(folder, "About_Me.aspx")))
        ' The list of the members' sites is a page of the site, with the skin's boxes filled.
        Dim list As String = New Browser(site).Get("userpages.aspx")
        Assert.Contains("Alice Site", list)
        ' No [[Name]] placeholder may be left in the rendered list.
        Assert.DoesNotMatch("\[\[\w+\]\]", list)

        Dim page As String = CStr(site.Scalar("SELECT PageID FROM UPagesPages WHERE PageName='About_Me'"))
        alice.Post("userpages.aspx?DoAction=SavePage", "TemplateID=" & template & "&PageID=" & page & "&PageName=About_Me&PageTitle=About+Alice&PageText=Changed")
        Assert.Equal("Changed", CStr(site.Scalar("SELECT PageText FROM UPagesPages WHERE PageID=" & page)))
        ' bob's delete of alice's page leaves the file; hers removes both the file and the row.
        bob.Get("userpages.aspx?DoAction=DeletePage&PageID=" & page & "&PageName=About_Me")
        Assert.True(File.Exists(Path.Combine(folder, "About_Me.aspx")))
        alice.Get("userpages.aspx?DoAction=DeletePage&PageID=" & page & "&PageName=About_Me")
        Assert.False(File.Exists(Path.Combine(folder, "About_Me.aspx")))
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM UPagesPages WHERE PageID=" & page)))

        ' The admin's SaveUser renames the member's site.
        admin.Post("cwadmin/admuserpages.aspx?DoAction=SaveUser&PortalID=0", "UserID=" & UserID("alice") & "&SiteName=Alice+Renamed&Description=By+admin")
        Assert.Equal("Alice Renamed", CStr(site.Scalar("SELECT SiteName FROM UPagesSites WHERE UserID='" & UserID("alice") & "'")))
    End Sub

    <Fact>
    Public Sub UserSiteKeepsItsPasswordAndItsOwnerEditsGuestbookEntries()
        Dim admin As Browser = LoggedIn("admin", "Secret1")
        admin.Post("cwadmin/admuserpages.aspx?DoAction=SaveTemplate&PortalID=0", "TemplateID=&TemplateName=Simple&HTMLCode=%3Cb%3Esite%3C%2Fb%3E&Sel1=%7C1%7C")
        ' Module 7's UPagesPassword is opened to members so the site form takes a password.
        admin.Submit(admin.Get("cwadmin/admsecurity.aspx?ModuleID=7"), "frmSecurity", New Dictionary(Of String, String) From {{"UPagesPassword", "|2|,|4|"}})
        SignUp("ursula")
        Dim ursula As Browser = LoggedIn("ursula")
        ' The site form's password goes on, with the site, through the first page's form to the save.
        Dim html As String = ursula.Follow(ursula.Get("userpages.aspx"), "Create Your Site")
        html = ursula.Submit(ursula.Submit(html, "frmCreateSite", New Dictionary(Of String, String) From {{"SiteName", "Ursula Site"}, {"Description", "Breads"}, {"Password", "oven9"}, {"Guestbook", "1"}}), "frmCreateSite", New Dictionary(Of String, String))
        ' The page title "Fish & Chips" is written into the page file as HTML-escaped text.
        ursula.Submit(html, "frmCreatePage", New Dictionary(Of String, String) From {{"PageTitle", "Fish & Chips"}, {"PageText", "Hello"}})
        Assert.Equal("oven9", CStr(site.Scalar("SELECT Password FROM UPagesSites WHERE UserID='" & UserID("ursula") & "'")))
        Assert.Contains("<title>Fish &amp; Chips</title>", File.ReadAllText(Path.Combine(site.WorkDir, "site", "members", "ursula", "default.aspx")))

        ' The owner's edit of an entry of her guestbook is saved on that entry.
        site.Scalar("INSERT INTO UPagesGuestbook (EntryID, UserID, EmailAddress, Message) VALUES (880001, '" & UserID("ursula") & "', 'pal@example.com', 'Nice breads')")
        ursula.Submit(ursula.Get("userpages.aspx?DoAction=EditEntry&EntryID=880001"), "frmGuestbook", New Dictionary(Of String, String) From {{"Message", "Nice breads and cakes"}})
        Assert.Equal("Nice breads and cakes", CStr(site.Scalar("SELECT Message FROM UPagesGuestbook WHERE EntryID=880001")))
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM UPagesGuestbook WHERE UserID='" & UserID("ursula") & "'")))
    End Sub

    <Fact>
    Public Sub AdminFindsAndEditsMembers()
        Dim admin As Browser = LoggedIn("admin", "Secret1")
        ' Letter B lists bob and not alice.
        Dim list As String = admin.Get("cwadmin/admmembers.aspx?DoAction=Main&Letter=B")
        Assert.Contains("ModifyMember&amp;UserID=" & UserID("bob"), list)
        Assert.DoesNotContain("ModifyMember&amp;UserID=" & UserID("alice"), list)
        Assert.Contains(">bob<", admin.Get("cwadmin/admmembers.aspx?DoAction=SelectUser&Keywords=bo"))
        Dim form As String = admin.Get("cwadmin/admmembers.aspx?DoAction=ModifyMember&UserID=" & UserID("bob"))
        ' The answer after saving links the same member's edit form again.
        Assert.Contains("ModifyMember&amp;UserID=" & UserID("bob"), admin.Submit(form, "frmEditMember", New Dictionary(Of String, String) From {{"FirstName", "Robert"}}))
        Assert.Equal("Robert", CStr(site.Scalar("SELECT FirstName FROM Members WHERE Username='bob'")))
        ' The form has no skin or language: the member's own stay.
        Assert.Equal("Default|EN", CStr(site.Scalar("SELECT SkinFolder + '|' + Lang FROM Members WHERE Username='bob'")))
    End Sub

    <Fact>
    Public Sub TheAdminLoginGoesBackToTheAdminPageAsked()
        Dim b As New Browser(site)
        ' An unauthenticated admin page redirects. One or two redirects are followed until the
        ' login form shows.
        b.Get("cwadmin/admsetup.aspx?ModuleID=992")
        Dim html As String = b.Get(b.Location)
        If b.Status = 302 Then html = b.Get(b.Location)
        b.Submit(html, "frmLogin", New Dictionary(Of String, String) From {{"Username", "admin"}, {"Password", "Secret1"}})
        ' After login, the redirect goes back to the exact admin page first asked for.
        Assert.Equal("/cwadmin/admsetup.aspx?ModuleID=992", b.Location)
    End Sub

    <Fact>
    Public Sub AResetLinkChangesThePasswordForADayOnly()
        ' The reset was issued 30 hours ago, over a day, so the change is refused and the old
        ' password stays.
        site.Scalar("INSERT INTO Members (UserID,Username,EmailAddress,Active,Deleted,AccessClass,AccessKeys,Password,Secret_Answer,PasswordResetID,PasswordResetDate) VALUES ('reset-1','rita','rita@example.com',1,0,4,'|1|,|4|','old','Oak','r1','" & Now.AddHours(-30).ToString("yyyy-MM-dd HH:mm:ss") & "')")
        Dim form As String = "UserID=reset-1&ResetID=r1&Secret_Answer=Oak&Password=New1&PasswordRe=New1"
        Assert.DoesNotContain("successfully changed", New Browser(site).Post("login.aspx?DoAction=SecAns", form))
        Assert.Equal("old", CStr(site.Scalar("SELECT Password FROM Members WHERE UserID='reset-1'")))
        ' Moved to one hour ago, inside the day, the same form now changes the password.
        site.Scalar("UPDATE Members SET PasswordResetDate='" & Now.AddHours(-1).ToString("yyyy-MM-dd HH:mm:ss") & "' WHERE UserID='reset-1'")
        Assert.Contains("successfully changed", New Browser(site).Post("login.aspx?DoAction=SecAns", form))
    End Sub

    <Fact>
    Public Sub AdminListsTheMembersWhoseNamesStartWithADigit()
        site.Scalar("INSERT INTO Members (UserID,Username,EmailAddress,Active,Deleted,AccessClass,AccessKeys) VALUES ('num-1','7ok','7ok@example.com',1,0,4,'|1|,|4|')")
        site.Scalar("INSERT INTO Members (UserID,Username,EmailAddress,Active,Deleted,AccessClass,AccessKeys) VALUES ('num-2','7gone','7gone@example.com',1,1,4,'|1|,|4|')")
        ' Letter=num lists names beginning with a digit, leaving out the member marked deleted.
        Dim list As String = LoggedIn("admin", "Secret1").Get("cwadmin/admmembers.aspx?DoAction=Main&Letter=num")
        Assert.Contains("ModifyMember&amp;UserID=num-1", list)
        Assert.DoesNotContain("ModifyMember&amp;UserID=num-2", list)
    End Sub

    <Fact>
    Public Sub FriendsAreAddedAndApproved()
        Dim alice As Browser = LoggedIn("alice"), bob As Browser = LoggedIn("bob")
        ' Approving a member who sent no request adds no friend.
        bob.Get("account.aspx?DoAction=ApproveFriend&UserID=" & UserID("alice"))
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM FriendsList WHERE UserID='" & UserID("bob") & "'")))
        Assert.Contains("New Friend Added", bob.Post("account.aspx?DoAction=SaveFriend", "Username=alice"))
        ' An unknown username adds nothing, so bob keeps exactly one row.
        bob.Post("account.aspx?DoAction=SaveFriend", "Username=nobody")
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM FriendsList WHERE UserID='" & UserID("bob") & "'")))
        Dim waiting As String = alice.Get("account_ajax.aspx?DoAction=Friends")
        Assert.Contains("Waiting Approval", waiting)
        Assert.Contains("DoAction=ApproveFriend&amp;UserID=" & UserID("bob"), waiting)
        ' Click to Approve (getPublicFrame of ajax.js) runs the answer in the page: the script alone, which reloads the list.
        Assert.Contains("function getPublicFrame(", alice.Get("scripts/other/ajax.js"))
        ' The approve answer begins with a script tag, since getPublicFrame runs it in the page.
        Assert.StartsWith("<script", alice.Get("account.aspx?DoAction=ApproveFriend&UserID=" & UserID("bob")).TrimStart())
        Assert.Contains("userinfo.aspx?UserID=" & UserID("alice"), bob.Get("account_ajax.aspx?DoAction=Friends"))
        Assert.Contains("userinfo.aspx?UserID=" & UserID("bob"), alice.Get("account_ajax.aspx?DoAction=Friends"))
        Assert.DoesNotContain("Waiting Approval", alice.Get("account_ajax.aspx?DoAction=Friends"))
    End Sub

    <Fact>
    Public Sub AdminRunsBulkActionsOnMembers()
        Dim admin As Browser = LoggedIn("admin", "Secret1")
        site.Scalar("INSERT INTO Members (UserID,Username,EmailAddress,Active,Deleted,AccessClass,AccessKeys) VALUES ('zed-1','zed','zed@example.com',1,0,4,'|1|,|4|')")
        site.Scalar("INSERT INTO Members (UserID,Username,EmailAddress,Active,Deleted,AccessClass,AccessKeys) VALUES ('yan-1','yan','yan@example.com',1,0,4,'|1|,|4|')")
        Assert.Contains("value=""MarkNotActive""", admin.Get("cwadmin/admmembers.aspx"))
        ' Repeated UserID fields select several members; MoveClass and the key actions take them
        ' comma-joined.
        admin.Post("cwadmin/admmembers.aspx", "DoAction=MarkNotActive&UserID=zed-1&UserID=yan-1")
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Members WHERE Active=1 AND UserID IN ('zed-1','yan-1')")))
        admin.Post("cwadmin/admmembers.aspx", "DoAction=MarkActive&UserID=zed-1")
        Assert.True(CBool(site.Scalar("SELECT Active FROM Members WHERE UserID='zed-1'")))
        Assert.Contains("value=""ClassChange""", admin.Post("cwadmin/admmembers.aspx", "DoAction=MoveClass&UserID=zed-1,yan-1"))
        ' Class 3 sets AccessClass 3 and places key 3 in order among the keys: |1|,|3|,|4|.
        admin.Post("cwadmin/admmembers.aspx", "DoAction=ClassChange&UserID=zed-1,yan-1&ClassName=3")
        Assert.Equal("|1|,|3|,|4|", CStr(site.Scalar("SELECT AccessKeys FROM Members WHERE UserID='yan-1' AND AccessClass=3")))
        ' The key forms offer keys as they are stored, "|id|", so a key added can be removed again.
        Dim keyForm As String = admin.Post("cwadmin/admmembers.aspx", "DoAction=AddKey&UserID=zed-1")
        Assert.Contains("value=""KeyChange""", keyForm)
        Assert.Contains("value=""|2|""", keyForm)
        ' A key sent as |2| is appended at the end, giving |1|,|3|,|4|,|2|; removing |4| leaves
        ' |1|,|3|,|2|.
        admin.Post("cwadmin/admmembers.aspx", "DoAction=KeyChange&UserID=zed-1&KeyName=%7C2%7C")
        Assert.Equal("|1|,|3|,|4|,|2|", CStr(site.Scalar("SELECT AccessKeys FROM Members WHERE UserID='zed-1'")))
        Assert.Contains("value=""RKeyChange""", admin.Post("cwadmin/admmembers.aspx", "DoAction=RemoveKey&UserID=zed-1"))
        admin.Post("cwadmin/admmembers.aspx", "DoAction=RKeyChange&UserID=zed-1&KeyName=%7C4%7C")
        Assert.Equal("|1|,|3|,|2|", CStr(site.Scalar("SELECT AccessKeys FROM Members WHERE UserID='zed-1'")))
        ' Deleting asks for confirmation. Submitting frmConfirm marks only zed as deleted, and yan
        ' stays.
        Dim confirm As String = admin.Post("cwadmin/admmembers.aspx", "DoAction=ConfirmDeleteUsers&UserID=zed-1")
        Assert.Contains("Are you sure you want to delete the selected records?", confirm)
        admin.Submit(confirm, "frmConfirm", New Dictionary(Of String, String))
        Assert.True(CBool(site.Scalar("SELECT Deleted FROM Members WHERE UserID='zed-1'")))
        Assert.False(CBool(site.Scalar("SELECT Deleted FROM Members WHERE UserID='yan-1'")))
    End Sub

    <Fact>
    Public Sub AdminMailsNotesAndExportsAMember()
        Dim admin As Browser = LoggedIn("admin", "Secret1")
        ' The member's edit form (the list's row) links the mail form, the notes and the vCard.
        Dim member As String = admin.Get("cwadmin/admmembers.aspx?DoAction=ModifyMember&UserID=" & UserID("bob") & "&PortalID=0")
        ' The edit form links the mail form by its text.
        Dim form As String = admin.Follow(member, "Email User")
        Assert.Contains("Email has been sent successfully", admin.Submit(form, "frmContact", New Dictionary(Of String, String) From {{"Subject", "Account check"}, {"EmailBody", "Hello Bob"}}))
        Assert.Contains(Mails(), Function(m) m.Contains("To: bob@example.com") AndAlso m.Contains("Subject: Account check"))
        ' Each note saved is added, with the newest first, so "Wrote back" comes before "Called
        ' him".
        admin.Post("cwadmin/admmembers.aspx?DoAction=SaveNote", "UserID=" & UserID("bob") & "&UserNotes=Called+him")
        Assert.Contains("Called him", admin.Post("cwadmin/admmembers.aspx?DoAction=SaveNote", "UserID=" & UserID("bob") & "&UserNotes=Wrote+back"))
        Assert.Matches("(?s)Wrote back.*Called him", CStr(site.Scalar("SELECT UserNotes FROM Members WHERE Username='bob'")))
        Assert.Contains("Called him", admin.Follow(member, "Notes"))
        ' The vCard export carries the member's e-mail line.
        Assert.Contains("EMAIL;INTERNET:bob@example.com", admin.Follow(member, "Export vCard"))
    End Sub

    <Fact>
    Public Sub UploadImagesStoresAMembersPictureOnly()
        Dim guest As New Browser(site)
        ' A guest's save redirects to login and stores no module 5 upload.
        guest.Post("uploadimages.aspx?DoAction=SaveImage", "ModuleID=5&UniqueID=&FileName=guest.gif")
        Assert.Contains("login.aspx", guest.Location)
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Uploads WHERE ModuleID=5")))
        Dim alice As Browser = LoggedIn("alice")
        Assert.Contains("upload.aspx?DoAction=SaveImage", alice.Get("uploadimages.aspx?ModuleID=5&UniqueID=0"))
        Upload(alice, "DoAction=SaveImage&UploadDirectory=ImageDir&PageName=uploadimages.aspx&ModuleID=5&UniqueID=", "item.gif")
        Dim name As String = CStr(site.Scalar("SELECT FileName FROM Uploads WHERE ModuleID=5 AND UserID='" & UserID("alice") & "'"))
        ' Each upload stores three files in site/images: the name itself, and the name with thumb_
        ' and large_ in front.
        For Each copy As String In {"", "thumb_", "large_"}
            Assert.True(File.Exists(Path.Combine(site.WorkDir, "site", "images", copy & name)), copy & name)
        Next
    End Sub

    <Fact>
    Public Sub UploadImagesKeepsAMembersPicturesUnderTheirOwnAccount()
        ' A member's picture page that names another member in UserID saves the picture as the member's own.
        Dim alice As Browser = LoggedIn("alice")
        ' The posted UserID names bob, yet the row is stored under alice's id.
        alice.Post("uploadimages.aspx?DoAction=SaveImage", "ModuleID=7&UniqueID=&UserID=" & UserID("bob") & "&FileName=lamp.gif")
        Assert.Equal(UserID("alice"), CStr(site.Scalar("SELECT UserID FROM Uploads WHERE FileName='lamp.gif'")))
        ' The admin's picture page (an admin form's box) lists the member's pictures.
        Dim uploadID As String = CStr(site.Scalar("SELECT UploadID FROM Uploads WHERE FileName='lamp.gif'"))
        ' The admin's box lists alice's upload by id, and its form carries her UserID.
        Dim admin As Browser = LoggedIn("admin", "Secret1"), box As String = admin.Get("cwadmin/uploadimages.aspx?ModuleID=7&UniqueID=&UserID=" & UserID("alice"))
        Assert.Contains("UploadID=" & uploadID & "&", box)
        ' Its upload form saves for her; its Delete removes her picture.
        Assert.Contains("name=""UserID"" value=""" & UserID("alice") & """", box)
        ' The admin's Delete removes the row.
        admin.Get("cwadmin/uploadimages.aspx?DoAction=Delete&UploadID=" & uploadID & "&UniqueID=&ModuleID=7")
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Uploads WHERE UploadID=" & uploadID)))
        ' The page's script keeps a record id with a quote as text.
        Assert.Contains("sUniqueID='7\u00278'", alice.Get("uploadimages.aspx?DoAction=MakeDefault&ModuleID=7&UniqueID=7'8"))
    End Sub

End Class
