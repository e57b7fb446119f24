''' <summary>
''' Uploads and the pages that use outside services (feeds, CRMs, PC Recruiter, the phone server,
''' chat and sync clients), which answer from the stand-ins in stubs/ through the site's proxy.
''' </summary>
Public Class ServicesTests
    Implements IClassFixture(Of PortalSite)

    ''' <summary>
    ''' xUnit's class fixture gives every test in this class the same PortalSite instance, so all
    ''' tests share one site and database. Each test therefore signs up members under its own
    ''' usernames and inserts rows under its own ids so that its rows don't collide with those of
    ''' other tests.
    ''' </summary>
    Private ReadOnly site As PortalSite
    ' A 200x100 green PNG.
    Private Shared ReadOnly Picture As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAMgAAABkAQMAAAD5SO1IAAAAA1BMVEUAgACc+aWRAAAAGUlEQVRIx+3BgQAAAADDoPlTH+AKVQEAwBsKKAABSvrqYAAAAABJRU5ErkJggg==")

    ''' <summary>
    ''' The constructor only keeps the fixture; any per-test setup is done inside the tests
    ''' themselves.
    ''' </summary>
    Public Sub New(ByVal fixture As PortalSite)
        site = fixture
    End Sub

    ''' <summary>A new member, signed up through the site (switched on here) and logged in.</summary>
    Private Function Member(ByVal user As String) As Browser
        ' The signup goes through the public form on a fresh browser with no session, and its
        ' response is not checked. A failed signup shows up later as a missing row or a failed
        ' login. The fixed phone number is what the click-to-call test expects the dialer to use
        ' for this member (15557654321).
        Call New Browser(site).Post("signup.aspx?DoAction=SaveSignup", "Username=" & user & "&Password=Pass1&PasswordRe=Pass1&EmailAddress=" & user & "@example.com&FirstName=" & user & "&LastName=Tester&PhoneNumber=15557654321")
        ' The account is switched on directly in the database, so the e-mailed confirmation link
        ' is never needed.
        site.Scalar("UPDATE Members SET Active=1 WHERE Username='" & user & "'")
        ' Every member made here has the password Pass1, and the returned browser carries that
        ' member's logged-in session.
        Return site.LoggedIn(user, "Pass1")
    End Function

    Private Function UserID(ByVal user As String) As String
        ' The numeric id is returned as text because the tests paste it both into SQL and into
        ' query strings.
        Return CStr(site.Scalar("SELECT UserID FROM Members WHERE Username='" & user & "'"))
    End Function

    ''' <summary>The admin saves module settings through the setup form.</summary>
    Private Sub Settings(ByVal admin As Browser, ByVal changes As Dictionary(Of String, String))
        ' The setup page is fetched first, and the browser then submits its SetupForm with the
        ' given field values.
        admin.Submit(admin.Get("cwadmin/admsetup.aspx?ModuleID=59"), "SetupForm", changes)
    End Sub

    ''' <summary>Posts a form with one file as a browser does (multipart).</summary>
    Private Function Upload(ByVal page As String, ByVal fields As String, ByVal fileField As String, ByVal fileName As String, ByVal contentType As String, ByVal data As Byte()) As String
        ' The request is built by hand rather than through Browser, so it carries no cookies and
        ' the upload page sees a guest. Where a test needs the member, it posts the returned name
        ' back through that member's own browser.
        Dim request As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & site.SitePort & "/" & page), HttpWebRequest)
        ' A GUID in the boundary keeps the boundary text from turning up inside a field value or
        ' the file's bytes.
        Dim boundary As String = "----b" & Guid.NewGuid().ToString("N")
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        Dim body As New MemoryStream()
        Dim writer As New StringWriter()
        ' fields uses query-string form, such as "UploadDirectory=ImageDir&UniqueID=", and each
        ' pair becomes one part with its value sent as written, not URL-decoded. An empty value
        ' like "UniqueID=" gives an empty part. A value containing "=" is cut at the first "=",
        ' and a pair with no "=" throws.
        For Each pair As String In fields.Split("&"c)
            writer.Write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & pair.Split("="c)(0) & """" & vbCrLf & vbCrLf & pair.Split("="c)(1) & vbCrLf)
        Next
        ' The file part's headers are written last, so that the raw bytes can follow them
        ' directly.
        writer.Write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & fileField & """; filename=""" & fileName & """" & vbCrLf & "Content-Type: " & contentType & vbCrLf & vbCrLf)
        ' Only the header text goes through UTF-8; the file bytes are copied unchanged, so binary
        ' content is never re-encoded.
        Dim head As Byte() = Text.Encoding.UTF8.GetBytes(writer.ToString())
        Dim tail As Byte() = Text.Encoding.UTF8.GetBytes(vbCrLf & "--" & boundary & "--" & vbCrLf)
        ' The order is fixed: text headers, then file bytes, then the closing boundary with its
        ' trailing "--", which ends the body.
        body.Write(head, 0, head.Length) : body.Write(data, 0, data.Length) : body.Write(tail, 0, tail.Length)
        Using s As Stream = request.GetRequestStream()
            body.WriteTo(s)
        End Using
        ' GetResponse throws a WebException on an error status, so a server error fails the test
        ' here rather than returning a page.
        Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    Private Function SiteFile(ByVal folder As String, ByVal name As String) As String
        ' This builds WorkDir/site/<folder>/<name>. Path.Combine skips an empty name, so
        ' SiteFile("images", "") gives the folder itself, which Directory.GetFiles then lists.
        Return Path.Combine(site.WorkDir, "site", folder, name)
    End Function

    ''' <summary>What the site's proxy (stubs/gateways, with stubs/services) was asked.</summary>
    Private Function ProxyLog() As String
        ' The gateways process writes READY and its port into run/gateways.log. Removing the word
        ' and the whitespace leaves only the port.
        Dim port As String = File.ReadAllText(Path.Combine(site.WorkDir, "run", "gateways.log")).Replace("READY", "").Trim()
        Using client As New WebClient()
            ' The proxy is cleared so that this request goes straight to the local port rather
            ' than through any configured proxy.
            client.Proxy = Nothing
            Return client.DownloadString("http://127.0.0.1:" & port & "/log")
        End Using
    End Function

    <Fact>
    Public Sub WeatherHoroscopesAndStockSymbolsShowTheFeeds()
        Dim guest As New Browser(site)
        ' Two different zip codes and then a repeat: each view must free its feed connection for
        ' the third one to succeed.
        Assert.Contains("Forecast for 10001", guest.Get("weather.aspx?ZipCode=10001"))
        Dim html As String = guest.Get("weather.aspx?ZipCode=90210")
        Assert.Contains("Current Conditions", html)
        Assert.Contains("Forecast for 90210", html)
        ' A third view: each view hands its connection to the feed back.
        Assert.Contains("Forecast for 10001", guest.Get("weather.aspx?ZipCode=10001"))
        ' Without a ZipCode the page shows no current conditions.
        Assert.DoesNotContain("Current Conditions", guest.Get("weather.aspx"))
        html = guest.Get("horoscopes.aspx")
        Assert.Contains("Aries Daily Horoscope", html)
        Assert.Contains("Pisces Daily Horoscope", html)

        ' The stocks page needs a login; for a guest, Browser does not follow the redirect, and
        ' Location keeps its target.
        guest.Get("stocks.aspx")
        Assert.Contains("login.aspx", guest.Location)
        Dim ann As Browser = Member("stockann"), bob As Browser = Member("stockbob")
        ' A member who has saved nothing sees the default instrument list in the badge address.
        Assert.Contains("/instrument/1.0/aol,msn/badge", ann.Get("stocks.aspx"))
        ann.Post("stocks.aspx?DoAction=Save", "StockSymbols=IBM,MSFT")
        ' A save redirects to the success page under the site's own spelling of the action.
        Assert.Equal("/stocks.aspx?DoAction=Successfull", ann.Location)
        bob.Post("stocks.aspx?DoAction=Save", "StockSymbols=AAPL")
        ' Symbols are kept per member: ann's row still holds her own list after bob saves his.
        Assert.Equal("IBM,MSFT", CStr(site.Scalar("SELECT Symbols FROM Stocks WHERE UserID='" & UserID("stockann") & "'")))
        ' bob's badge shows only his symbol, not ann's.
        Assert.Contains("/instrument/1.0/AAPL/badge", bob.Get("stocks.aspx"))
    End Sub

    <Fact>
    Public Sub MemberUploadsPicturesChoosesTheDefaultAndDeletesOne()
        Dim ann As Browser = Member("picann")
        ' The pictures page's form posts to the separate upload page, which the test then calls
        ' directly.
        Assert.Contains("upload.aspx?DoAction=SaveImage", ann.Get("uploadimages.aspx?ModuleID=28&UniqueID="))
        Dim names As New List(Of String)
        For i As Integer = 1 To 2
            ' PageName tells the upload page where to send the saved name next, and the empty
            ' UniqueID marks a new item. The call goes out without ann's session.
            Dim html As String = Upload("upload.aspx?DoAction=SaveImage", "UploadDirectory=ImageDir&PageName=uploadimages.aspx&ModuleID=28&UniqueID=", "FileName", "pic" & i & ".png", "image/png", Picture)
            ' The upload page hands the saved name on to the page named in PageName.
            Assert.Contains("<form action=""uploadimages.aspx?DoAction=SaveImage""", html)
            ' The site picks the saved name, and the test reads it from the hidden FileName field
            ' instead of assuming pic1.png.
            Dim name As String = Regex.Match(html, "name=""FileName"" value=""([^""]+)""").Groups(1).Value
            ' Both a thumb_ copy and a large_ copy must exist under images/ before the name is
            ' handed on.
            Assert.True(File.Exists(SiteFile("images", "thumb_" & name)) AndAlso File.Exists(SiteFile("images", "large_" & name)))
            ' Posting the name through ann's browser is what creates her Uploads row.
            ann.Post("uploadimages.aspx?DoAction=SaveImage", "UploadDirectory=ImageDir&PageName=uploadimages.aspx&ModuleID=28&UniqueID=&FileName=" & name)
            names.Add(name)
        Next
        Dim list As String = ann.Get("uploadimages.aspx?ModuleID=28&UniqueID=")
        Assert.Contains("/images/thumb_" & names(0), list)
        Assert.Contains("/images/thumb_" & names(1), list)
        ' These lookups expect the first picture saved to be the default (pType 1) and the second
        ' not (pType 0). With any other outcome, the lookup returns an empty id and the later SQL
        ' fails.
        Dim first As String = CStr(site.Scalar("SELECT UploadID FROM Uploads WHERE FileName='" & names(0) & "' AND pType=1"))
        Dim second As String = CStr(site.Scalar("SELECT UploadID FROM Uploads WHERE FileName='" & names(1) & "' AND pType=0"))
        ' Another member's Make Default and Delete with ann's ids leave her pictures as they were.
        Dim bob As Browser = Member("picbob")
        ' bob's requests name ann's ids; nothing on bob's responses is checked, only that her rows
        ' and files are unchanged.
        bob.Get("uploadimages.aspx?DoAction=MakeDefault&UploadID=" & second & "&UniqueID=" & second & "&ModuleID=28")
        bob.Get("uploadimages.aspx?DoAction=Delete&UploadID=" & first & "&UniqueID=&ModuleID=28")
        Assert.Equal(0, CInt(site.Scalar("SELECT pType FROM Uploads WHERE UploadID=" & second)))
        Assert.True(File.Exists(SiteFile("images", "thumb_" & names(0))))

        ' Only ann, as the owner, can move the default to her second picture.
        ann.Get("uploadimages.aspx?DoAction=MakeDefault&UploadID=" & second & "&UniqueID=&ModuleID=28")
        Assert.Equal(1, CInt(site.Scalar("SELECT pType FROM Uploads WHERE UploadID=" & second)))
        ann.Get("uploadimages.aspx?DoAction=Delete&UploadID=" & first & "&UniqueID=&ModuleID=28")
        ' Deleting removes the thumbnail file from disk as well as the row.
        Assert.False(File.Exists(SiteFile("images", "thumb_" & names(0))))
        Assert.DoesNotContain(names(0), ann.Get("uploadimages.aspx?ModuleID=28&UniqueID="))
        ' The reloaded box (UniqueID 0) saves and makes default as the first; a saved name is one in images/.
        File.WriteAllText(SiteFile("attachments", "keep.txt"), "keep")
        ' The name points out of images/ by a relative path, and UniqueID 0 is how the reloaded
        ' box posts. A row is still created, but with no file contents taken from the attachment.
        ann.Post("uploadimages.aspx?DoAction=SaveImage", "ModuleID=28&UniqueID=0&FileName=../attachments/keep.txt")
        Dim kept As String = CStr(site.Scalar("SELECT UploadID FROM Uploads WHERE FileName LIKE '%keep.txt'"))
        Assert.Equal(0, CInt(site.Scalar("SELECT pType FROM Uploads WHERE UploadID=" & kept)))
        Assert.Equal("", CStr(site.Scalar("SELECT FileContents FROM Uploads WHERE UploadID=" & kept)))
        ann.Get("uploadimages.aspx?DoAction=MakeDefault&UploadID=" & kept & "&UniqueID=0&ModuleID=28")
        Assert.Equal(1, CInt(site.Scalar("SELECT pType FROM Uploads WHERE UploadID=" & kept)))
        ' Deleting that row must leave the attachment file in place, as the check after it shows.
        ann.Get("uploadimages.aspx?DoAction=Delete&UploadID=" & kept & "&UniqueID=0&ModuleID=28")
        Assert.True(File.Exists(SiteFile("attachments", "keep.txt")))

        ' A file that is not a picture is refused and not handed on.
        Dim refused As String = Upload("upload.aspx?DoAction=SaveImage", "UploadDirectory=ImageDir&PageName=uploadimages.aspx&ModuleID=28", "FileName", "notes.txt", "text/plain", Text.Encoding.ASCII.GetBytes("hello"))
        Assert.Contains("File is not a valid image file", refused)
        ' The auto-submit script is what hands a saved name on; without it nothing reaches the
        ' pictures page.
        Assert.DoesNotContain("document.frmUpload.submit()", refused)
    End Sub

    <Fact>
    Public Sub UploadReportsAPictureItCannotReadAndKeepsNoneTooBig()
        ' A picture file whose content is no picture: reported, not handed on.
        Dim broken As String = Upload("upload.aspx?DoAction=SaveImage", "UploadDirectory=ImageDir&PageName=uploadimages.aspx&ModuleID=28", "FileName", "scan.png", "image/png", Text.Encoding.ASCII.GetBytes("not a picture"))
        Assert.Contains("File could not be saved", broken)
        Assert.DoesNotContain("document.frmUpload.submit()", broken)
        ' A picture over the size limit (256 KB by default): refused, and nothing saved or handed on.
        Dim before As Integer = Directory.GetFiles(SiteFile("images", "")).Length
        ' 300 × 1024 = 307,200 bytes, which is over the 262,144 bytes of 256 KB. The real
        ' picture's bytes come first and zero padding follows.
        Dim big As Byte() = New Byte(300 * 1024 - 1) {}
        Picture.CopyTo(big, 0)
        Dim refused As String = Upload("upload.aspx?DoAction=SaveImage", "UploadDirectory=ImageDir&PageName=uploadimages.aspx&ModuleID=28", "FileName", "huge.png", "image/png", big)
        Assert.Contains("File is bigger than", refused)
        ' The pattern allows an empty value, so this passes both when the hidden FileName is empty
        ' and when no such field is on the page.
        Assert.Equal("", Regex.Match(refused, "name=""FileName"" value=""([^""]*)""").Groups(1).Value)
        ' An unchanged count means no thumbnail or partial file was left behind either.
        Assert.Equal(before, Directory.GetFiles(SiteFile("images", "")).Length)
    End Sub

    <Fact>
    Public Sub UploadKeepsToTheSiteFoldersAndRefusesFilesTheServerRuns()
        ' A folder outside the site's folders is not taken: the picture goes to the images folder.
        Dim outside As String = Path.Combine(site.WorkDir, "outside") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(outside)
        ' The outside path goes into the form as it is, since Upload does not encode values.
        Dim html As String = Upload("upload.aspx?DoAction=SaveImage", "UploadDirectory=" & outside & "&PageName=uploadimages.aspx&ModuleID=28", "FileName", "dot.png", "image/png", Picture)
        Assert.Empty(Directory.GetFiles(outside))
        ' The saved name from the hand-on form is looked up under images/ instead.
        Assert.True(File.Exists(SiteFile("images", Regex.Match(html, "name=""FileName"" value=""([^""]+)""").Groups(1).Value)))
        ' An attachment of any type is kept, but not one the server runs as a handler.
        Assert.Contains("document.frmUpload.submit()", Upload("upload.aspx?DoAction=SavePost", "UploadDirectory=AttachmentDir&PageName=forums.aspx&ModuleID=18&FileType=All", "FileName", "notes.txt", "text/plain", Text.Encoding.ASCII.GetBytes("hello")))
        ' The same request, differing only in the .ashx extension.
        Dim refused As String = Upload("upload.aspx?DoAction=SavePost", "UploadDirectory=AttachmentDir&PageName=forums.aspx&ModuleID=18&FileType=All", "FileName", "notes.ashx", "text/plain", Text.Encoding.ASCII.GetBytes("hello"))
        Assert.DoesNotContain("document.frmUpload.submit()", refused)
        ' The check uses a pattern, so a file saved under a name the site picked would still be
        ' caught by its extension.
        Assert.Empty(Directory.GetFiles(SiteFile("attachments", ""), "*.ashx"))
    End Sub

    <Fact>
    Public Sub StoredUploadsAreServedAndLibraryUploadsResized()
        ' A picture saved through the pictures form downloads as it was sent.
        Dim ann As Browser = Member("getann")
        Dim html As String = Upload("upload.aspx?DoAction=SaveImage", "UploadDirectory=ImageDir&PageName=uploadimages.aspx&ModuleID=28&UniqueID=", "FileName", "green.png", "image/png", Picture)
        ' The name the site chose, which is also expected back in the download's
        ' content-disposition header.
        Dim name As String = Regex.Match(html, "name=""FileName"" value=""([^""]+)""").Groups(1).Value
        ann.Post("uploadimages.aspx?DoAction=SaveImage", "UploadDirectory=ImageDir&PageName=uploadimages.aspx&ModuleID=28&UniqueID=&FileName=" & name)
        ' ann is a new member with this single picture, so the first UploadID on her list page is
        ' the one just saved.
        Dim uploadID As String = Regex.Match(ann.Get("uploadimages.aspx?ModuleID=28&UniqueID="), "UploadID=(\d+)").Groups(1).Value
        Using client As New WebClient()
            ' With Download=Yes, the bytes come back identical to those sent, so this path neither
            ' resizes nor re-encodes.
            Assert.Equal(Picture, client.DownloadData("http://127.0.0.1:" & site.SitePort & "/getupload.aspx?UploadID=" & uploadID & "&Download=Yes"))
            ' ResponseHeaders belong to the most recent request, so these two checks refer to the
            ' download just above.
            Assert.Equal("attachment; filename=""" & name & """", client.ResponseHeaders("content-disposition"))
            Assert.Equal("image/png", client.ResponseHeaders("Content-Type"))
            ' An id with no row gives an empty body rather than an error status; an error status
            ' would make DownloadData throw.
            Assert.Empty(client.DownloadData("http://127.0.0.1:" & site.SitePort & "/getupload.aspx?UploadID=24999"))
        End Using

        ' The library's uploader posts the file with the name it chose.
        Upload("library_upload.aspx?FileName=lib24&FileType=Image", "x=1", "Filedata", "leaf.png", "image/png", Picture)
        Assert.True(File.Exists(SiteFile("library", "lib24f.png")))
        Assert.True(File.Exists(SiteFile("library", "thumb_lib24f.png")))
        ' A file the server would run is not saved.
        Upload("library_upload.aspx?FileName=lib25&FileType=Document", "x=1", "Filedata", "notes.ashx", "text/plain", Text.Encoding.ASCII.GetBytes("hello"))
        ' The pattern matches any file starting lib25, whatever extension the site might give it.
        Assert.Empty(Directory.GetFiles(SiteFile("library", ""), "lib25*"))
    End Sub

    <Fact>
    Public Sub AdminExportsMembersToTheCRMsAndPCRecruiter()
        ' The admin account and its password come with the fixture's database.
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        ' Two members, so the export has to hand out two distinct remote ids.
        Call Member("crmann") : Call Member("crmbob")
        ' On a new install each CRM page sends the admin to its settings, until all three are saved there.
        For Each crm As String() In {New String() {"admsugarcrm", "SugarCRM", "Loading SugarCRM"}, New String() {"admvtiger", "vTiger", "Loading vTiger CRM"}}
            ' The first round saves a URL with an empty password and the page still redirects.
            ' After the second round, with a password, the page loads.
            For Each password As String In {"", "pw"}
                admin.Get("cwadmin/" & crm(0) & ".aspx")
                Assert.Contains(crm(0) & ".aspx?DoAction=Settings&ModuleID=", admin.Location)
                ' The settings address, including the ModuleID the redirect picked, is loaded from
                ' Location.
                Dim form As String = admin.Get(admin.Location)
                ' One top menu: the settings page writes its module's own.
                Assert.Equal(1, Regex.Matches(form, ">Custom Fields<").Count)
                ' Only the URL and the password fields are changed on the settings form.
                admin.Submit(form, "SetupForm", New Dictionary(Of String, String) From {{crm(1) & "URL", "http://crm.example/" & crm(1) & "/"}, {crm(1) & "Pass", password}})
            Next
            Assert.Contains(crm(2), admin.Get("cwadmin/" & crm(0) & ".aspx"))
        Next
        ' One save of the setup form switches on and configures all three services at once.
        Settings(admin, New Dictionary(Of String, String) From {
            {"SugarCRMEnable", "Enable"}, {"SugarCRMURL", "http://crm.example/sugar/"}, {"SugarCRMPass", "crmpass"},
            {"vTigerEnable", "Enable"}, {"vTigerURL", "vtiger.example/crm/"}, {"vTigerPass", "vtpass"},
            {"PCREnable", "Enable"}, {"PCRDomain", "pcr.example"}, {"PCRDBID", "DB7"}, {"PCRPass", "pcrpass"}})
        Assert.Contains("Loading SugarCRM", admin.Get("cwadmin/admsugarcrm.aspx"))
        Assert.Contains("Loading vTiger CRM", admin.Get("cwadmin/admvtiger.aspx"))
        ' The sign-on link is built from the saved database id and password, with a fixed
        ' upper-case admin username.
        Assert.Contains("auto=autologon&databaseid=DB7&username=ADMIN&password=pcrpass", admin.Get("cwadmin/admpcr.aspx"))
        Dim html As String = admin.Get("cwadmin/admmembers.aspx")
        Assert.Contains("ExportSugarCRM", html)
        Assert.Contains("ExportPCR", html)

        Dim ids As String = UserID("crmann") & "," & UserID("crmbob")
        For Each action As String In {"ExportSugarCRM", "ExportVTiger", "ExportPCR"}
            ' UserID takes a comma-separated list, so each post exports both members.
            admin.Post("cwadmin/admmembers.aspx", "DoAction=" & action & "&UserID=" & ids)
        Next
        For Each column As String In {"SugarID", "vTigerID", "PCRID"}
            ' Each export writes a numeric remote id to the member row, and the two members' ids
            ' must differ.
            Dim annID As String = CStr(site.Scalar("SELECT " & column & " FROM Members WHERE Username='crmann'"))
            Assert.Matches("^\d+$", annID)
            Assert.NotEqual(annID, CStr(site.Scalar("SELECT " & column & " FROM Members WHERE Username='crmbob'")))
        Next
        ' A member the CRM already holds is not added again; an unknown id sends nothing.
        Dim sugar As String = CStr(site.Scalar("SELECT SugarID FROM Members WHERE Username='crmann'"))
        ' Exporting ann again must keep her stored id rather than create a second remote record.
        admin.Post("cwadmin/admmembers.aspx", "DoAction=ExportSugarCRM&UserID=" & UserID("crmann"))
        Assert.Equal(sugar, CStr(site.Scalar("SELECT SugarID FROM Members WHERE Username='crmann'")))
        ' The CRM export is seen in the proxy's log as a request to its service script.
        Assert.Contains("vtigerservice.php", ProxyLog())
        ' A non-numeric id selects no member.
        admin.Post("cwadmin/admmembers.aspx", "DoAction=ExportPCR&UserID=nobody")
        ' No member other than the two exported ones may have picked up a recruiter id.
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Members WHERE PCRID<>'' AND Username NOT IN ('crmann','crmbob')")))

        ' PC Recruiter opens signed in for an exported member, at its sign-up page for a guest.
        Assert.Contains("pcr.example/pcrbin/empl3.exe?email=crmann%40example.com", site.LoggedIn("crmann", "Pass1").Get("pcr.aspx"))
        ' A guest is sent to the registration menu for the saved database id.
        Assert.Contains("pcr.example/pcrbin/regmenu.exe?uid=DB7", New Browser(site).Get("pcr.aspx"))
    End Sub

    <Fact>
    Public Sub ClickToCallAndTheAdminDialerCommandThePhoneServer()
        ' The phone server appends each command it receives to this file.
        Dim callLog As String = Path.Combine(site.WorkDir, "calls.log")
        ' The script runs from the repository root. With port 0 it picks a free port and prints it
        ' on its first output line after READY.
        Dim info As New ProcessStartInfo("python3", "stubs/asterisk/server.py --port 0 --log " & callLog) With {.WorkingDirectory = site.Root, .UseShellExecute = False, .RedirectStandardOutput = True}
        Using phone As Process = Process.Start(info)
            Try
                ' ReadLine blocks until that first line, so the test only goes on once the server
                ' is listening.
                Dim port As String = phone.StandardOutput.ReadLine().Replace("READY", "").Trim()
                Dim admin As Browser = site.LoggedIn("admin", "Secret1")
                Call Member("callann")
                ' The admin's extension 201 is the channel expected for calls the dialer places.
                site.Scalar("UPDATE Members SET AsteriskExt='201' WHERE Username='admin'")
                ' Extension 300 is the channel expected for calls placed from the public
                ' click-to-call form.
                Settings(admin, New Dictionary(Of String, String) From {{"AsteriskEnable", "Enable"}, {"AsteriskAddress", "127.0.0.1"}, {"AsteriskPort", port}, {"AsteriskUser", "admin"}, {"AsteriskPass", "amp111"}, {"AsteriskC2C", "300"}})

                Dim guest As New Browser(site)
                Assert.Contains("frmClick2Call", guest.Get("click2call.aspx"))
                ' A 10-digit number is dialled with a leading 1: 5551234567 becomes 15551234567.
                Assert.Contains("Calling your number", guest.Post("click2call.aspx", "DoAction=CallNow&Phone=5551234567"))
                ' A 3-digit number must never be dialled, as the final check confirms.
                guest.Post("click2call.aspx", "DoAction=CallNow&Phone=123")
                Assert.Contains("dialNumber()", admin.Get("cwadmin/admasterisk.aspx?DoAction=LoadPhone&TopMenu=False"))
                ' Calling by UserID dials the member's stored phone, with the first and last name
                ' joined as caller id ("callann" + "Tester").
                admin.Get("cwadmin/admasterisk.aspx?DoAction=SendCall&UserID=" & UserID("callann"))
                ' Calling by a bare number uses that number as the caller id too.
                admin.Get("cwadmin/admasterisk.aspx?DoAction=SendCall&PhoneNumber=15550001111")
                admin.Get("cwadmin/admasterisk.aspx?DoAction=Hangup")
                ' Commands reach the log after the page answers, so there is a short pause before
                ' it is read.
                Threading.Thread.Sleep(500)
                Dim calls As String = File.ReadAllText(callLog)
                Assert.Contains("Originate Channel=SIP/300 Callerid=Click2Call Exten=15551234567", calls)
                Assert.Contains("Originate Channel=SIP/201 Callerid=callannTester Exten=15557654321", calls)
                Assert.Contains("Originate Channel=SIP/201 Callerid=15550001111 Exten=15550001111", calls)
                Assert.Contains("Hangup Channel=SIP/201 -> Success", calls)
                Assert.DoesNotContain("Exten=123", calls)
            Finally
                ' The process is killed in Finally, so a failed assertion doesn't leave the server
                ' running.
                phone.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ChatServerRefusesDeletedAndInactiveMembers()
        Call Member("chatcid") : Call Member("chatdee") : Call Member("chateve")
        ' One member is marked deleted and another inactive, so that each gets its own refusal
        ' code.
        site.Scalar("UPDATE Members SET Deleted=1 WHERE Username='chatdee'")
        site.Scalar("UPDATE Members SET Active=0 WHERE Username='chateve'")
        Dim guest As New Browser(site)
        ' The chat login takes the stored Password column value as it is, not Pass1. A deleted
        ' member gets "4" and an inactive one gets "3".
        Assert.Equal("4", guest.Get("topcmm_login.aspx?username=chatdee&password=" & CStr(site.Scalar("SELECT Password FROM Members WHERE Username='chatdee'"))))
        Assert.Equal("3", guest.Get("topcmm_login.aspx?username=chateve&password=" & CStr(site.Scalar("SELECT Password FROM Members WHERE Username='chateve'"))))
        Dim friends As String = guest.Get("topcmm_friends.aspx?username=chatcid")
        ' Everything from the stranger group onward is kept. If that group tag is missing,
        ' Substring throws and the test fails.
        Dim strangers As String = friends.Substring(friends.IndexOf("<g n=""stranger"">"))
        Assert.DoesNotContain("chatdee", strangers)
        Assert.DoesNotContain("chateve", strangers)
    End Sub

    <Fact>
    Public Sub ChatServerAndSyncClientGetTheirXml()
        Call Member("chatann") : Call Member("chatbob")
        ' The chat and sync endpoints are given the stored password value, not the plain password.
        Dim hash As String = CStr(site.Scalar("SELECT Password FROM Members WHERE Username='chatann'"))
        Dim guest As New Browser(site)
        ' A good login answers with "0|a=" and a wrong password answers with "1".
        Assert.StartsWith("0|a=", guest.Get("topcmm_login.aspx?username=chatann&password=" & hash))
        Assert.Equal("1", guest.Get("topcmm_login.aspx?username=chatann&password=wrong"))
        ' The reply text is matched exactly, including the space before the code.
        Assert.Contains("<FL r="" 0""/>", guest.Get("topcmm_friend_add.aspx?action=addfriend&username=chatann&destusername=chatbob"))
        ' chatbob approves his friends (the sign-up's default), so the entry waits for him.
        Assert.False(CBool(site.Scalar("SELECT Approved FROM FriendsList WHERE UserID='" & UserID("chatann") & "'")))
        ' A destination name that matches no member gives code 1.
        Assert.Contains("<FL r="" 1""/>", guest.Get("topcmm_friend_add.aspx?action=addfriend&username=chatann&destusername=nobody"))
        Dim friends As String = guest.Get("topcmm_friends.aspx?username=chatann")
        ' An unapproved entry still shows in the friends part, before the strangers group.
        Assert.Contains("<u n=""chatbob""/>", friends.Substring(0, friends.IndexOf("<g n=""stranger"">")))
        guest.Get("topcmm_friend_delete.aspx?action=delfriend&username=chatann&destusername=chatbob")
        ' Deleting removes the entry even though it was never approved.
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM FriendsList WHERE UserID='" & UserID("chatann") & "'")))

        ' Fixed ids in the 24xxx range keep these rows apart from those of other tests.
        site.Scalar("INSERT INTO GroupLists (ListID,ListName) VALUES (24501,'Gardeners'),(24502,'Bakers')")
        site.Scalar("INSERT INTO GroupListsUsers (ListUserID,ListID,UserID,Status) VALUES (24601,24501,'" & UserID("chatann") & "',0),(24602,24501,'" & UserID("chatbob") & "',0)")
        ' The sync login also takes the stored password value of the admin.
        Dim login As String = "datasync.aspx?Username=admin&Password=" & CStr(site.Scalar("SELECT Password FROM Members WHERE Username='admin'"))
        Assert.Contains("<listname>Gardeners</listname>", guest.Get(login & "&DoAction=GroupLists"))
        Dim users As String = guest.Get(login & "&DoAction=GroupListUsers&ListID=24501")
        ' Both members were put in list 24501, so the count is 2.
        Assert.Contains("<totalrecords>2</totalrecords>", users)
        Assert.Contains("<email>chatbob@example.com</email>", users)
        ' A member who is not an administrator is refused by the sync page.
        Assert.Contains("valid administrator", guest.Get("datasync.aspx?Username=chatann&Password=" & hash & "&DoAction=GroupLists"))
    End Sub

    <Fact>
    Public Sub FacebookLikePagesDescribeTheItem()
        ' Only the name columns are filled, which is enough for the share page's title.
        site.Scalar("INSERT INTO BusinessListings (BusinessID,BusinessName) VALUES (24901,'Acme Bakery')")
        site.Scalar("INSERT INTO Blog (BlogID,BlogName,PortalID) VALUES (24902,'Garden Notes',0)")
        Dim guest As New Browser(site)
        Dim html As String = guest.Get("facebook.aspx?ModuleID=20&BusinessID=24901&CatID=5&ListUnder=0")
        Assert.Contains("<meta property=""og:title"" content=""Acme Bakery""/>", html)
        ' The "&" signs come out as &amp; because the link sits inside an HTML attribute.
        Assert.Contains("businesses.aspx?DoAction=Display&amp;CatID=5&amp;ListUnder=0&amp;BusinessID=24901", html)
        Assert.Contains("<title>Garden Notes</title>", guest.Get("facebook.aspx?ModuleID=61&BlogID=24902"))
        ' A business id with no row gives a page without an og:title tag.
        Assert.DoesNotContain("og:title", guest.Get("facebook.aspx?ModuleID=20&BusinessID=404"))
    End Sub

    <Fact>
    Public Sub VendorActivationAndBillingStayShutOnThePortalsOwnHost()
        ' The site writes outgoing mail as files here. The folder is created in case nothing has
        ' been sent yet, and the count before the call is the baseline.
        Dim mailDir As String = Path.Combine(site.WorkDir, "run", "mail")
        Directory.CreateDirectory(mailDir)
        Dim mails As Integer = Directory.GetFiles(mailDir).Length
        ' A guest posts the activation form with a domain.
        Dim html As String = New Browser(site).Post("default.aspx?DoAction=Activate", "EmailAddress=zed@example.com&FirstName=Zed&LastName=Q&DomainName=zed.example")
        ' The module area comes back empty.
        Assert.Contains("<span id=""idModuleContent""></span>", html)
        ' No serial number row is created.
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM SerialNumbers")))
        Assert.Equal(mails, Directory.GetFiles(mailDir).Length)
        ' The billing service is asked only under a licence that names it.
        Call Member("billann")
        ' Signing up a member must not reach the billing host through the proxy.
        Assert.DoesNotContain("billing.example", ProxyLog())
    End Sub

    <Fact>
    Public Sub PostcodeLookupFillsTheSignupAddress()
        ' More lookups than the connections a host gets: each lookup hands its connection back.
        For i As Integer = 1 To 3
            ' The postal code's space is sent as %20, and the found city comes back inside an
            ' unescape call.
            Assert.Contains("unescape('Amsterdam')", New Browser(site).Get("account_ajax.aspx?DoAction=Pro6pp&PostalCode=1012%20JS"))
        Next
        ' An unknown postal code gives the error text instead.
        Assert.Contains("Postal Code does not exist.", New Browser(site).Get("account_ajax.aspx?DoAction=Pro6pp&PostalCode=9999ZZ"))
    End Sub

End Class
