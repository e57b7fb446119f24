''' <summary>The site administration tools under /cwadmin/ as the install's admin uses them.</summary>
Public Class AdminToolsTests
    Implements IClassFixture(Of PortalSite)

    ''' <summary>
    ''' The PortalSite fixture, built once for the whole class through IClassFixture; the tests
    ''' write to its database directly with Scalar and read files under its WorkDir, so rows one
    ''' test creates stay visible to the tests that run after it.
    ''' </summary>
    Private ReadOnly site As PortalSite

    Public Sub New(ByVal fixture As PortalSite)
        site = fixture
    End Sub

    ''' <summary>
    ''' Builds a fresh Browser and logs it in as the install's admin. A good login answers with a
    ''' 302 redirect, so a refused login fails the calling test here rather than at some later, less
    ''' clear assertion.
    ''' </summary>
    Private Function Admin() As Browser
        Dim b As New Browser(site)
        b.Post("login.aspx?DoAction=Validate", "Username=admin&Password=Secret1")
        Assert.Equal(302, b.Status)
        Return b
    End Function

    ''' <summary>The text of a page's table cells, tags dropped, spaces squeezed.</summary>
    Private Shared Function Cells(ByVal html As String) As String
        Dim text As New List(Of String)
        ' Only cells whose class begins with TableBody are collected, so header and layout cells
        ' drop out. Singleline lets a cell's content span lines, and the lazy (.*?) stops at the
        ' first closing td. Each cell's inner tags become spaces and the text is trimmed.
        For Each m As Match In Regex.Matches(html, "<td class=""TableBody[^>]*>(.*?)</td>", RegexOptions.Singleline)
            text.Add(Regex.Replace(m.Groups(1).Value, "<[^>]*>", " ").Trim())
        Next
        ' The cells are joined with " | " and every whitespace run becomes one space, so a table
        ' row can be matched as one string. An empty cell gives "|  |", which squeezes to "| |",
        ' as in "Paid by cheque | | anna".
        Return Regex.Replace(String.Join(" | ", text), "\s+", " ")
    End Function

    ''' <summary>
    ''' Signs a new member up through the public signup form and returns that member's UserID from
    ''' Members as text. The name goes unescaped into both the form body and the query, so callers
    ''' pass plain letters. The signup browser is thrown away, and the member is not logged in
    ''' anywhere.
    ''' </summary>
    Private Function Member(ByVal name As String) As String
        Dim b As New Browser(site)
        b.Post("signup.aspx?DoAction=SaveSignup", "Username=" & name & "&Password=Pass1&PasswordRe=Pass1&EmailAddress=" & name & "@example.com&FirstName=" & name & "&LastName=Test")
        Return CStr(site.Scalar("SELECT UserID FROM Members WHERE Username='" & name & "'"))
    End Function

    <Fact>
    Public Sub ActivitiesAreAddedForAMemberAndListed()
        Dim b As Browser = Admin()
        Member("anna")
        ' A known username saves the activity and redirects back to the list, which the EndsWith
        ' on Location checks.
        b.Post("cwadmin/admactivities.aspx?DoAction=SaveActivity", "PageName=admactivities.aspx&Username=anna&ActType=PAYMENT&ActDescription=Paid+by+cheque")
        Assert.EndsWith("/cwadmin/admactivities.aspx", b.Location)
        ' An unknown username gets the page back with an error text instead of a redirect. The
        ' list check below, which must not find "| x |", confirms that nothing was stored.
        Dim html As String = b.Post("cwadmin/admactivities.aspx?DoAction=SaveActivity", "PageName=admactivities.aspx&Username=nobody&ActType=SIGNUP&ActDescription=x")
        Assert.Contains("Username does not exist in your database.", html)
        html = Cells(b.Get("cwadmin/admactivities.aspx?PortalID=0"))
        ' In the list row the type comes first, then the description, then an empty cell, then the
        ' member's username.
        Assert.Contains("PAYMENT | Paid by cheque | | anna", html)
        Assert.Contains("LOGIN", html)
        Assert.DoesNotContain("| x |", html)
        ' Without a UserID in the query, the page's form still posts back to admactivities.aspx,
        ' with an empty UserID parameter.
        Assert.Contains("action=""/cwadmin/admactivities.aspx?UserID=""", b.Get("cwadmin/admactivities.aspx"))
    End Sub

    <Fact>
    Public Sub ChangeDomainRewritesStoredPageTexts()
        ' Seeds the stored text of ModuleID 9, which the public faq.aspx shows, with a URL on the
        ' old domain.
        site.Scalar("UPDATE ModulesNPages SET PageText='<p>See http://old.example/help</p>' WHERE ModuleID=9")
        Dim b As Browser = Admin()
        ' The domain change rewrites the old host name inside stored page texts, and a guest's
        ' view of faq.aspx then shows the new one.
        Assert.Contains("Domain Successfully Changed", b.Post("cwadmin/admchangedomain.aspx?DoAction=SaveDomain&PortalID=0", "OldDomain=old.example&NewDomain=new.example"))
        Assert.Contains("See http://new.example/help", New Browser(site).Get("faq.aspx"))
        ' An empty old domain changes nothing.
        b.Post("cwadmin/admchangedomain.aspx?DoAction=SaveDomain&PortalID=0", "OldDomain=&NewDomain=x.example")
        ' After a second post with an empty OldDomain, the stored text must still be exactly what
        ' the first change left. An empty text to search for must therefore not insert the new
        ' domain anywhere.
        Assert.Equal("<p>See http://new.example/help</p>", CStr(site.Scalar("SELECT PageText FROM ModulesNPages WHERE ModuleID=9")))
    End Sub

    <Fact>
    Public Sub LogErrorsListsErrorActivitiesAsText()
        ' An ERROR activity is inserted straight into Activities with markup in its description
        ' and an empty UserID.
        site.Scalar("INSERT INTO Activities (ActivityID,UserID,ActType,DatePosted,ModuleID,Description,IPAddress,UniqueID) VALUES(71,'','ERROR','2024-05-01 10:00:00',0,'Page <b>broke</b>','127.0.0.1',0)")
        Dim html As String = Admin().Get("cwadmin/admlogerrors.aspx?PortalID=0")
        ' The error log must HTML-encode the description, so the tags show as text and not as bold
        ' markup.
        Assert.Contains("Page &lt;b&gt;broke&lt;/b&gt;", html)
    End Sub

    <Fact>
    Public Sub ImageSizesAreSavedInOneRowAndShownAgain()
        Dim b As Browser = Admin()
        b.Post("cwadmin/admimgsizes.aspx?DoAction=Save&PortalID=0", "Enable63=Yes&Height63=120&Width63=150")
        ' The second save overwrites the first. Its response already shows the posted values,
        ' including Height45Player, which the first save did not send.
        Dim html As String = b.Post("cwadmin/admimgsizes.aspx?DoAction=Save&PortalID=0", "Enable63=Yes&Height63=121&Width63=151&Height45Player=70")
        Assert.Contains("name=""Height45Player"" id=""Height45Player"" value=""70""", html)
        html = b.Get("cwadmin/admimgsizes.aspx?PortalID=0")
        ' Reloaded, the Enable63 checkbox is checked and the width is the second save's 151, not
        ' 150.
        Assert.Contains("name=""Enable63"" value=""Yes"" checked=""checked""", html)
        Assert.Contains("name=""Width63"" id=""Width63"" value=""151""", html)
        ' Both saves must land in a single IMGSIZES row of Scripts, updated in place rather than
        ' added twice.
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM Scripts WHERE ScriptType='IMGSIZES'")))
    End Sub

    <Fact>
    Public Sub EmailTemplatesAreAddedEditedAndDeleted()
        Dim b As Browser = Admin()
        For Each t As String In {"Welcome|Hello there", "Reminder|Do not forget"}
            ' Each entry is split on '|' into a name and a subject, and the subject is URL-escaped
            ' because it holds spaces. An empty TemplateID adds a new template, answered with a
            ' 302.
            b.Post("cwadmin/admemailtemp.aspx?DoAction=Save&PortalID=0", "TemplateID=&TemplateName=" & t.Split("|"c)(0) & "&EmailSubject=" & Uri.EscapeDataString(t.Split("|"c)(1)) & "&EmailBody=Hi")
            Assert.Equal(302, b.Status)
        Next
        ' The new template's id is read back from EmailTemplates to drive the Modify form and the
        ' later edit and delete.
        Dim id As String = CStr(site.Scalar("SELECT TemplateID FROM EmailTemplates WHERE TemplateName='Welcome'"))
        Assert.Contains("value=""Hello there""", b.Get("cwadmin/admemailtemp.aspx?DoAction=Modify&TemplateID=" & id & "&PortalID=0"))
        ' Posting an existing TemplateID edits that template in place. Only its subject changes,
        ' and the other template must stay as it was.
        b.Post("cwadmin/admemailtemp.aspx?DoAction=Save&PortalID=0", "TemplateID=" & id & "&TemplateName=Welcome&EmailSubject=Welcome+aboard&EmailBody=Hi")
        Dim html As String = Cells(b.Get("cwadmin/admemailtemp.aspx?PortalID=0"))
        Assert.Contains("Welcome | Welcome aboard", html)
        Assert.Contains("Reminder | Do not forget", html)
        ' The delete is sent with DoAction in the post body, not the query string.
        b.Post("cwadmin/admemailtemp.aspx?PortalID=0", "DoAction=Delete&TemplateID=" & id)
        ' "Welcome" is both the deleted template's name and the start of its edited subject, so
        ' the check covers both cells.
        Assert.DoesNotContain("Welcome", Cells(b.Get("cwadmin/admemailtemp.aspx?PortalID=0")))
    End Sub

    <Fact>
    Public Sub ClassesAreAddedPricedDeletedAndMembersSwitched()
        Dim b As Browser = Admin()
        Member("carl")
        ' Sel1 lists access keys as pipe-wrapped ids joined by commas, and PortalIDs lists portals
        ' the same way. An empty ClassID adds a class, and UnitPrice1 gives it a setup price.
        b.Post("cwadmin/admclasses.aspx?DoAction=SaveClass&PortalID=0", "ClassID=&ClassName=Gold&Sel1=|1|,|4|&PortalIDs=|0|&UnitPrice1=10&ClassDescription=Gold+members")
        b.Post("cwadmin/admclasses.aspx?DoAction=SaveClass&PortalID=0", "ClassID=&ClassName=Silver&Sel1=|1|&PortalIDs=|0|")
        Dim gold As String = CStr(site.Scalar("SELECT ID FROM AccessClasses WHERE ClassName='Gold'"))
        Dim silver As String = CStr(site.Scalar("SELECT ID FROM AccessClasses WHERE ClassName='Silver'"))
        ' The priced class gets a ShopProducts row under module 38. Its model number is "1-"
        ' followed by the class ID, and its name is "Class Name - " plus the class name; a class
        ' with ID 7 would give model number "1-7".
        Assert.Equal("Class Name - Gold", CStr(site.Scalar("SELECT ProductName FROM ShopProducts WHERE ModelNumber='1-" & gold & "' AND ModuleID=38")))
        Assert.Contains("value=""Gold""", b.Get("cwadmin/admclasses.aspx?PortalID=0&ClassID=" & gold & "&DoAction=ModifyClass"))
        ' The list row shows the name, a No column, then the price from UnitPrice1=10 written as
        ' "Setup: $10.00".
        Assert.Contains("Gold | No | Setup: $10.00", Cells(b.Get("cwadmin/admclasses.aspx?PortalID=0")))
        ' Deleting: the two built-in classes stay.
        b.Post("cwadmin/admclasses.aspx?PortalID=0", "DoAction=DeleteClasses&ClassID=" & silver & ",2")
        ' The comma-separated ClassID list names both Silver and the built-in id 2. The post
        ' redirects, removes Silver and leaves row 2 in place.
        Assert.Equal(302, b.Status)
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM AccessClasses WHERE ClassName='Silver'")))
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM AccessClasses WHERE ID=2")))
        ' The Switch view offers a ToClass select. Saving from class 4 to Gold must leave the
        ' member signed up at the start in Gold.
        Assert.Contains("name=""ToClass""", b.Get("cwadmin/admclasses.aspx?DoAction=Switch&PortalID=0"))
        Assert.Contains("successfully switch", b.Post("cwadmin/admclasses.aspx?DoAction=SaveSwitch&PortalID=0", "FromClass=4&ToClass=" & gold))
        Assert.Equal(gold, CStr(site.Scalar("SELECT AccessClass FROM Members WHERE Username='carl'")))
    End Sub

    <Fact>
    Public Sub AccessKeysAreAddedRenamedAndDeleted()
        Dim b As Browser = Admin()
        ' With no KeyID, the ModifyKey form is titled Add Key.
        Assert.Contains("Add Key", b.Get("cwadmin/admclasses.aspx?DoAction=ModifyKey&PortalID=0"))
        ' An empty KeyID adds a key. Posting an existing KeyID, as done for VIP below, renames it
        ' instead.
        b.Post("cwadmin/admclasses.aspx?DoAction=SaveKey&PortalID=0", "KeyID=&KeyName=VIP")
        b.Post("cwadmin/admclasses.aspx?DoAction=SaveKey&PortalID=0", "KeyID=&KeyName=Press")
        Dim vip As String = CStr(site.Scalar("SELECT ID FROM AccessKeys WHERE KeyName='VIP'"))
        Dim press As String = CStr(site.Scalar("SELECT ID FROM AccessKeys WHERE KeyName='Press'"))
        b.Post("cwadmin/admclasses.aspx?DoAction=SaveKey&PortalID=0", "KeyID=" & vip & "&KeyName=VIPs")
        ' As with classes, the delete list carries the built-in id 2 beside the new key. The check
        ' below shows that Press goes while Administrators is still listed.
        b.Post("cwadmin/admclasses.aspx?PortalID=0", "DoAction=DeleteKeys&KeyID=" & press & ",2")
        Dim html As String = Cells(b.Get("cwadmin/admclasses.aspx?DoAction=ManageKeys&PortalID=0"))
        Assert.Contains("VIPs", html)
        Assert.DoesNotContain("Press", html)
        Assert.Contains("Administrators", html)
    End Sub

    <Fact>
    Public Sub RotatorContentNeedsAZoneAndIsListed()
        Dim b As Browser = Admin()
        ' While no TargetZones row exists, the content form shows a message instead of its fields.
        Assert.Contains("You must add a zone before adding content.", b.Get("cwadmin/admcrotator.aspx?DoAction=ModifyCR&PortalID=0"))
        ' Zones are inserted straight into the database with fixed ids, so the form's zone select
        ' and the posted ZoneID can name them.
        site.Scalar("INSERT INTO TargetZones (ZoneID,ZoneName,ModuleID) VALUES(701,'Sidebar',1)")
        site.Scalar("INSERT INTO TargetZones (ZoneID,ZoneName,ModuleID) VALUES(702,'Footer',1)")
        Dim form As String = b.Get("cwadmin/admcrotator.aspx?DoAction=ModifyCR&PortalID=0")
        Assert.Contains("<option value=""702"">Footer</option>", form)
        ' The HTML content is escaped for the form body. SelPageIDs and PortalIDs are pipe-wrapped
        ' id lists. The save redirects to the list for portal 0.
        b.Post("cwadmin/admcrotator.aspx?DoAction=SaveCR&PortalID=0", "ContentID=&ZoneID=701&SelPageIDs=|9|&PortalIDs=|0|&HTMLContent=" & Uri.EscapeDataString("<b>Summer sale</b>"))
        Assert.EndsWith("/cwadmin/admcrotator.aspx?PortalID=0", b.Location)
        ' The second item is saved without SelPageIDs.
        b.Post("cwadmin/admcrotator.aspx?DoAction=SaveCR&PortalID=0", "ContentID=&ZoneID=702&PortalIDs=|0|&HTMLContent=Winter+news")
        Dim html As String = Cells(b.Get("cwadmin/admcrotator.aspx?PortalID=0"))
        ' Each row shows the zone name and then the content, with its tags removed by Cells, so
        ' "<b>Summer sale</b>" reads "Summer sale".
        Assert.Contains("Sidebar | Summer sale", html)
        Assert.Contains("Footer | Winter news", html)
        Dim id As String = CStr(site.Scalar("SELECT ContentID FROM ContentRotator WHERE ZoneID=702"))
        ' Opening an existing ContentID titles the form Edit Content rather than an add form.
        Assert.Contains("Edit Content", b.Get("cwadmin/admcrotator.aspx?DoAction=ModifyCR&ContentID=" & id & "&PortalID=0"))
    End Sub

    <Fact>
    Public Sub GroupListsTakeMembersFromTheMembersPage()
        Dim b As Browser = Admin()
        ' Two new members' UserIDs joined by a comma, the way the members page posts a multiple
        ' selection.
        Dim users As String = Member("gina") & "," & Member("hugo")
        ' NewRec=Y with an empty ListID creates the list, answered with a 302.
        b.Post("cwadmin/admgrouplist.aspx?DoAction=SaveList", "ListID=&NewRec=Y&ListName=Friends&Description=First")
        Assert.Equal(302, b.Status)
        Dim friendsID As String = CStr(site.Scalar("SELECT ListID FROM GroupLists WHERE ListName='Friends'"))
        ' The members page's "Add to Group List": an existing list, or a new one.
        Dim html As String = b.Post("cwadmin/admmembers.aspx?DoAction=AddGroupList&PortalID=0", "UserID=" & users)
        Assert.Contains("Add Users to New List", html)
        ' Adding both members reports the first one as added. Adding that member alone again
        ' reports that it already exists, so a list keeps each member only once.
        Assert.Contains("gina has been added to the group list.", b.Post("cwadmin/admgrouplist.aspx?DoAction=SaveNewUser&PortalID=0", "UserID=" & users & "&ListID=" & friendsID))
        Assert.Contains("gina already exists on this group list.", b.Post("cwadmin/admgrouplist.aspx?DoAction=SaveNewUser&PortalID=0", "UserID=" & users.Split(","c)(0) & "&ListID=" & friendsID))
        ' html is the members page's AddGroupList answer, and its frmLists form carries the chosen
        ' UserIDs. Each submission with a new name makes a new list holding both members; the
        ' Cooks count of 2 checks this.
        For Each name As String In {"Cooks", "Partners"}
            b.Submit(html, "frmLists", New Dictionary(Of String, String) From {{"ListName", name}, {"Description", name}})
        Next
        Dim lists As String = Cells(b.Get("cwadmin/admgrouplist.aspx?PortalID=0"))
        Assert.Contains("Cooks", lists)
        Assert.Contains("Partners", lists)
        Assert.Equal(2, CInt(site.Scalar("SELECT COUNT(*) FROM GroupListsUsers WHERE ListID=(SELECT ListID FROM GroupLists WHERE ListName='Cooks')")))
        Assert.Contains("gina | gina | Test", Cells(b.Get("cwadmin/admgrouplist.aspx?DoAction=ViewList&ListID=" & friendsID & "&PortalID=0")))
        ' A ListID with no member rows shows the empty-list message rather than an error.
        Assert.Contains("No users have been added to this group list.", b.Get("cwadmin/admgrouplist.aspx?DoAction=ViewList&ListID=999&PortalID=0"))
    End Sub

    <Fact>
    Public Sub AdminListsAnswerEachFieldTheirFilterOffers()
        Dim b As Browser = Admin()
        ' The lists with a Filter button; the panel (filter.aspx) names the fields and the list it posts them to.
        For Each id As Integer In {1, 2, 5, 9, 10, 12, 13, 14, 19, 20, 23, 24, 31, 35, 37, 39, 41, 44, 46, 49, 52, 61, 62, 63, 64, 65, 990, 998}
            Dim panel As String = b.Get("cwadmin/filter.aspx?ModuleID=" & id & "&PortalID=0")
            ' The panel's script sets frmApplyFilter.action to the list's URL, which is captured
            ' from between the single quotes.
            Dim list As String = Regex.Match(panel, "frmApplyFilter\.action='([^']*)'").Groups(1).Value
            ' Each field that the panel's script writes into frmApplyFilter is posted alone to
            ' that list.
            For Each field As Match In Regex.Matches(panel, "parent\.document\.frmApplyFilter\.(\w+)\.value")
                Dim name As String = field.Groups(1).Value
                ' Portal and activity-type fields get the pipe-wrapped id "|0|", date fields get a
                ' "from||to" range, and every other field gets "1". For example, fDateRange posts
                ' "1/1/2020||1/1/2030".
                Dim value As String = If(name = "fPortalIDs" OrElse name = "fActType", "|0|", If(name = "fDateRange" OrElse name = "fOrderDate", "1/1/2020||1/1/2030", "1"))
                Dim html As String = b.Post(list, name & "=" & Uri.EscapeDataString(value))
                ' Each post must answer 200 with the filter notice. The failure message names the
                ' module, the field and the status, so a failing case can be found.
                Assert.True(b.Status = 200 AndAlso html.Contains("A filter is applied to this list."), "module " & id & " filtered by " & name & ": " & b.Status)
            Next
        Next
    End Sub

    <Fact>
    Public Sub FormsWithAFileFieldPostItAsMultipart()
        Dim b As Browser = Admin()
        For Each page As String In {"admaffiliate.aspx?DoAction=ModifyImage", "admdiscounts.aspx?DoAction=ModifyDiscount", "admvouchers.aspx?DoAction=ModifyVoucher", "admnewsletters.aspx?DoAction=ChangeTemplate"}
            ' Matches each form start tag followed by content up to a file input. The tempered
            ' (?:(?!</form>).)* keeps a match from running past the end of its own form.
            Dim forms = Regex.Matches(b.Get("cwadmin/" & page & "&PortalID=0"), "<form[^>]*>(?:(?!</form>).)*type=""file""", RegexOptions.Singleline)
            ' Each page must have at least one form with a file field; otherwise the loop below
            ' would check nothing.
            Assert.True(forms.Count > 0, page)
            For Each form As Match In forms
                ' Only the matched form's start tag is searched for the multipart enctype.
                Assert.Contains("enctype=""multipart/form-data""", Regex.Match(form.Value, "<form[^>]*>").Value)
            Next
        Next
    End Sub

    <Fact>
    Public Sub CategoriesAreAddedMassUpdatedAndDeleted()
        Dim b As Browser = Admin()
        ' Show=AddCategory opens the add form for module 9.
        Dim form As String = b.Get("cwadmin/admcategory.aspx?ModuleID=9&Show=AddCategory&PortalID=0")
        Assert.Contains("Add Category", form)
        For Each c As String In {"771|Shipping", "772|Returns"}
            ' What the upload page hands on when no picture is chosen.
            Dim html As String = b.Post("cwadmin/admcategory.aspx?DoAction=SaveCategory", "UploadDirectory=ImageDir&ModuleID=9&CatID=" & c.Split("|"c)(0) & "&ListUnder=0&PortalID=0&CatType=&CategoryName=" & c.Split("|"c)(1) & "&Moderator=Moderator&Description=&ModuleIDs=|9|&PortalIDs=|0|&Sharing=1&Sel1=|1|,|4|&Sel2=|4|&Sel3=|2|&FileName=")
            ' Fixed CatIDs 771 and 772 are posted so later steps can address them. Sel1 to Sel3
            ' are pipe-wrapped key lists. The save answers with a page that points to the modify
            ' form for that CatID.
            Assert.Contains("DoAction=CategoryModify&Show=Save&CatID=" & c.Split("|"c)(0), html)
        Next
        Assert.Contains("value=""Shipping""", b.Get("cwadmin/admcategory.aspx?DoAction=CategoryModify&Show=Save&CatID=771&ModuleID=9&PortalID=0"))
        ' Both new categories must appear on the public FAQ page for a guest.
        Dim faq As String = New Browser(site).Get("faq.aspx")
        Assert.Contains("Shipping", faq)
        Assert.Contains("Returns", faq)
        ' The MassUpdate form carries the comma-separated CatIDs in one hidden field.
        Assert.Contains("name=""CatID"" value=""771,772""", b.Get("cwadmin/admcategory.aspx?DoAction=MassUpdate&CatID=771,772&PortalID=0"))
        b.Post("cwadmin/admcategory.aspx?DoAction=SaveMassUpdate&PortalID=0", "CatID=771,772&Sel1=|1|,|5|&Sel2=|4|&Sel3=|2|&CheckModules=1&PortalIDs=|0|")
        ' The mass update writes Sel1 into the AccessKeys column of each listed category, so
        ' category 772 now holds "|1|,|5|".
        Assert.Equal("|1|,|5|", CStr(site.Scalar("SELECT AccessKeys FROM Categories WHERE CatID=772")))
        ' Deleting 771 redirects. The category then leaves the public FAQ page, while 772 stays in
        ' the admin list.
        b.Post("cwadmin/admcategory.aspx", "DoAction=DeleteCategory&CatID=771&ModuleID=9&PortalID=0")
        Assert.Equal(302, b.Status)
        Assert.DoesNotContain("Shipping", New Browser(site).Get("faq.aspx"))
        Assert.Contains("Returns", b.Get("cwadmin/admcategory.aspx?ModuleID=9&PortalID=0"))
    End Sub

    <Fact>
    Public Sub CategorySavedFromItsFormKeepsItsModule()
        Dim b As Browser = Admin()
        ' The Add Category link is followed from the category list, and its form is submitted with
        ' only a name. Every other field keeps the value the form itself carries, including its
        ' ModuleID.
        Dim html As String = b.Submit(b.Follow(b.Get("cwadmin/admcategory.aspx?ModuleID=9&PortalID=0"), "Add Category"), "frmModifyCategory", New Dictionary(Of String, String) From {{"CategoryName", "Pruning"}})
        ' The upload page hands the form on (its script submits it).
        b.Submit(html, "frmUpload", New Dictionary(Of String, String))
        ' The category saved this way must be tied to module 9 in CategoriesModules.
        Assert.Equal(9, CInt(site.Scalar("SELECT ModuleID FROM CategoriesModules WHERE CatID=(SELECT CatID FROM Categories WHERE CategoryName='Pruning')")))
        Assert.Contains("Pruning", New Browser(site).Get("faq.aspx"))
        Dim guest As New Browser(site)
        ' A guest opens the category's page, pruning_9.aspx, and must get a 200 with a title that
        ' starts with FAQ.
        Assert.StartsWith("FAQ", Regex.Match(guest.Get("pruning_9.aspx"), "<title>(.*?)</title>").Groups(1).Value)
        Assert.Equal(200, guest.Status)
    End Sub

    <Fact>
    Public Sub CustomFieldsWithOptionsAndSections()
        Dim b As Browser = Admin()
        ' EditField without a FieldID shows the add form.
        Assert.Contains("Add Custom Field", b.Get("cwadmin/admcustomfields.aspx?DoAction=EditField&ModuleID=63&PortalID=0"))
        ' A short-answer field saves and redirects to the field list for module 63.
        b.Post("cwadmin/admcustomfields.aspx?DoAction=SaveField", "FieldID=&ModuleID=63&FieldName=Colour&AnswerType=ShortAnswer&FieldType=WE&Required=0&ModuleIDs=|63|&PortalIDs=|0|&Weight=1")
        Assert.Contains("DoAction=CustomFields&ModuleID=63", b.Location)
        ' A list answer goes on to its options.
        Dim html As String = b.Post("cwadmin/admcustomfields.aspx?DoAction=SaveField", "FieldID=&ModuleID=63&FieldName=Size&AnswerType=DropdownS&FieldType=WE&Required=1&ModuleIDs=|63|&PortalIDs=|0|&Weight=2")
        ' The Size field's id is read back for its options, the reweighting and the delete.
        Dim field As String = CStr(site.Scalar("SELECT FieldID FROM CustomFields WHERE FieldName='Size'"))
        ' The options form takes numbered name and value pairs, and two options are filled in.
        b.Submit(html, "frmNewOptions", New Dictionary(Of String, String) From {{"OptionName1", "Small"}, {"OptionValue1", "S"}, {"OptionName2", "Large"}, {"OptionValue2", "L"}})
        Assert.Contains("Small | S", Cells(b.Get("cwadmin/admcustomfields.aspx?DoAction=ListOptions&FieldID=" & field & "&ModuleID=63")))
        ' UpdateWeight gives Size weight 1, below Colour's 1... so Size must now list before
        ' Colour, which the Matches below checks on the order of the cells.
        b.Get("cwadmin/admcustomfields.aspx?FieldID=" & field & "&ModuleID=63&DoAction=UpdateWeight&NewWeight=1")
        Assert.Matches("Size .*\| Colour ", Cells(b.Get("cwadmin/admcustomfields.aspx?DoAction=CustomFields&ModuleID=63")))
        ' A section is saved the same way, with an empty SectionID adding it.
        b.Post("cwadmin/admcustomfields.aspx?DoAction=SectionSave", "SectionID=&ModuleID=63&Weight=1&SectionName=About+you&SectionText=x")
        Assert.Contains("About you", Cells(b.Get("cwadmin/admcustomfields.aspx?DoAction=SectionManage&ModuleID=63")))
        b.Post("cwadmin/admcustomfields.aspx", "DoAction=DeleteField&ModuleID=63&FieldID=" & field)
        ' Deleting the field must also remove its rows in CustomFieldOptions.
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM CustomFieldOptions WHERE FieldID=" & field)))
    End Sub

    <Fact>
    Public Sub AssetManagerUploadsListsAndDeletesImages()
        Dim b As Browser = Admin()
        ' The upload folder is read from the asset manager's hidden UploadDirectory field. It is
        ' HTML-decoded before posting because the page encodes it.
        Dim folder As String = Regex.Match(b.Get("cwadmin/assetmanager.aspx?PortalID=0"), "name=""UploadDirectory"" value=""([^""]*)""").Groups(1).Value
        For Each name As String In {"red.gif", "blue.gif"}
            ' Each file is posted with NoRename=True and NoResize=True. The list and the direct
            ' request below expect the files under their own names.
            Upload("cwadmin/upload.aspx?DoAction=UploadImage", New Dictionary(Of String, String) From {{"UploadDirectory", WebUtility.HtmlDecode(folder)}, {"PageName", "/cwadmin/assetmanager.aspx"}, {"NoRename", "True"}, {"FileType", "All"}, {"NoResize", "True"}}, name)
        Next
        Dim list As String = b.Get("cwadmin/assetmanager.aspx?DoAction=ImageDir&UserAction=&ffilter=&PortalID=0")
        Assert.Contains(">red.gif</a>", list)
        Assert.Contains(">blue.gif</a>", list)
        ' The uploaded file is requested directly under /skins/public/. GetResponse throws a
        ' WebException on an error status, so a missing file fails the test there.
        Assert.Equal(200, DirectCast(WebRequest.Create("http://127.0.0.1:" & site.SitePort & "/skins/public/red.gif").GetResponse(), HttpWebResponse).StatusCode)
        ' Deletes red.gif, then asks to delete a name that climbs two folders up with ..%2F. The
        ' final assertion requires the site's web.config to be still in place.
        b.Get("cwadmin/assetmanager.aspx?DoAction=DeleteImage&UserAction=&FileName=red.gif&ffilter=&PortalID=0")
        b.Get("cwadmin/assetmanager.aspx?DoAction=DeleteImage&UserAction=&FileName=..%2F..%2Fweb.config&ffilter=&PortalID=0")
        list = b.Get("cwadmin/assetmanager.aspx?DoAction=ImageDir&UserAction=&ffilter=&PortalID=0")
        Assert.DoesNotContain("red.gif", list)
        Assert.Contains(">blue.gif</a>", list)
        Assert.True(File.Exists(Path.Combine(site.WorkDir, "site", "web.config")))
    End Sub

    <Fact>
    Public Sub PictureOfAListingIsServedInItsResizedSizes()
        ' What a listing form's Select Pictures box posts: the picture and its resized copies, for nginx to serve.
        Upload("upload.aspx?DoAction=SaveImage", New Dictionary(Of String, String) From {{"UploadDirectory", "ImageDir"}, {"PageName", "uploadimages.aspx"}, {"ModuleID", "20"}, {"UniqueID", "20901"}}, "pixel.gif")
        ' The upload leaves the picture and its resized copies in site/images. Single requires
        ' exactly one thumb_*l.gif. Cutting off the six characters of "thumb_" gives the base
        ' name, so "thumb_abl.gif" would give "abl.gif".
        Dim name As String = Path.GetFileName(Directory.GetFiles(Path.Combine(site.WorkDir, "site", "images"), "thumb_*l.gif").Single()).Substring(6)
        ' Each prefix, including none, must be served to a guest with status 200.
        For Each size As String In {"", "thumb_", "large_", "slarge_"}
            Dim guest As New Browser(site)
            guest.Get("images/" & size & name)
            Assert.True(200 = guest.Status, size & name & ": " & guest.Status)
        Next
    End Sub

    ''' <summary>Posts a form with a small GIF as FileName (multipart), logged in as the admin.</summary>
    Private Sub Upload(ByVal page As String, ByVal fields As Dictionary(Of String, String), ByVal fileName As String)
        ' HttpWebRequest is used here instead of Browser so the body can be written as raw
        ' multipart bytes. A separate CookieContainer carries the login over to the upload.
        Dim cookies As New CookieContainer()
        Dim login As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & site.SitePort & "/login.aspx?DoAction=Validate"), HttpWebRequest)
        ' AllowAutoRedirect is off, so the login's 302 is not followed.
        login.Method = "POST" : login.AllowAutoRedirect = False : login.CookieContainer = cookies : login.ContentType = "application/x-www-form-urlencoded"
        Using s As Stream = login.GetRequestStream()
            Dim body As Byte() = Text.Encoding.UTF8.GetBytes("Username=admin&Password=Secret1")
            s.Write(body, 0, body.Length)
        End Using
        ' The response is closed to free the connection. The container already holds what the
        ' login set.
        login.GetResponse().Close()
        ' A new GUID goes into the boundary, making it unlikely to appear in the field values or
        ' the image bytes.
        Dim boundary As String = "----b22" & Guid.NewGuid().ToString("N")
        Dim request As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & site.SitePort & "/" & page), HttpWebRequest)
        request.Method = "POST" : request.CookieContainer = cookies : request.ContentType = "multipart/form-data; boundary=" & boundary
        ' The text parts go through the StreamWriter, and the image bytes go straight to the
        ' underlying stream.
        Using s As Stream = request.GetRequestStream(), w As New StreamWriter(s)
            For Each f In fields
                w.Write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & f.Key & """" & vbCrLf & vbCrLf & f.Value & vbCrLf)
            Next
            w.Write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""FileName""; filename=""" & fileName & """" & vbCrLf & "Content-Type: image/gif" & vbCrLf & vbCrLf)
            ' The Flush pushes the buffered part headers into the stream first. Without it the
            ' headers would land after the raw image bytes.
            w.Flush()
            Dim gif As Byte() = Convert.FromBase64String("R0lGODlhAQABAIAAAP8AAAAAACwAAAAAAQABAAACAkQBADs=")
            s.Write(gif, 0, gif.Length)
            ' A CRLF ends the image part, and the boundary followed by "--" closes the body.
            w.Write(vbCrLf & "--" & boundary & "--" & vbCrLf)
        End Using
        ' GetResponse sends the request. An error status throws, so a refused upload fails the
        ' calling test.
        request.GetResponse().Close()
    End Sub

    <Fact>
    Public Sub ApprovalChainsAreAddedListedAndDeleted()
        Dim b As Browser = Admin()
        ' With nothing waiting, the Waiting view shows the no-chains message. The same text is
        ' checked again at the end of the next test once its waiting item is deleted.
        Assert.Contains("No approval chains have been added.", b.Get("cwadmin/admapproval.aspx?DoAction=Waiting&PortalID=0"))
        Assert.Contains("Add Approval Chain", b.Get("cwadmin/admapproval.aspx?DoAction=ApprovalModify&PortalID=0"))
        ' ApproveID is given explicitly. Approvers are numbered fields, and each WeightN gives
        ' that approver's place in the chain.
        b.Post("cwadmin/admapproval.aspx?PortalID=0&DoAction=ApprovalSave", "ApproveID=5001&ChainName=Article+review&ModuleIDs=|35|&PortalIDs=|0|&ApprovalName1=Ann&ApprovalEmail1=ann@example.com&Weight1=1&ApprovalName2=Bob&ApprovalEmail2=bob@example.com&Weight2=2")
        b.Post("cwadmin/admapproval.aspx?PortalID=0&DoAction=ApprovalSave", "ApproveID=5002&ChainName=Links+review&ModuleIDs=|19|&PortalIDs=|0|&ApprovalName1=Cy&ApprovalEmail1=cy@example.com&Weight1=1")
        Dim html As String = Cells(b.Get("cwadmin/admapproval.aspx?DoAction=Approval&PortalID=0"))
        Assert.Contains("Article review", html)
        Assert.Contains("Links review", html)
        Assert.Contains("value=""bob@example.com""", b.Get("cwadmin/admapproval.aspx?DoAction=ApprovalModify&ApproveID=5001&PortalID=0"))
        b.Post("cwadmin/admapproval.aspx?PortalID=0", "DoAction=DeleteApproval&ApproveID=5002")
        ' The delete, sent in the body, redirects to the DoAction=Approval list.
        Assert.Contains("DoAction=Approval", b.Location)
        Assert.DoesNotContain("Links review", Cells(b.Get("cwadmin/admapproval.aspx?PortalID=0")))
        ' Deleting the chain also removes its ApprovalEmails rows.
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM ApprovalEmails WHERE ApproveID=5002")))
    End Sub

    <Fact>
    Public Sub SubmittedLinkWaitsForTheMailedApproverAndGoesLive()
        ' A one-approver chain on module 19, the links module.
        Admin().Post("cwadmin/admapproval.aspx?PortalID=0&DoAction=ApprovalSave", "ApproveID=5003&ChainName=Links+check&ModuleIDs=|19|&PortalIDs=|0|&ApprovalName1=Dora&ApprovalEmail1=dora@example.com&Weight1=1")
        Member("dora") : Member("ella")
        ' The members are activated directly in the database so they can log in.
        site.Scalar("UPDATE Members SET Active=1 WHERE Username IN ('dora','ella')")
        Dim ella As New Browser(site), dora As New Browser(site)
        ella.Post("login.aspx?DoAction=Validate", "Username=ella&Password=Pass1")
        For Each name As String In {"Site+One", "Site+Two"}
            ella.Post("links.aspx?DoAction=SaveLink", "CatID=&LinkID=&NewRec=Y&LinkName=" & name & "&LinkURL=http://x.example/&Description=d")
            ' Each link a member submits is held for approval, and the save redirects to
            ' WaitingApproval.
            Assert.EndsWith("links.aspx?DoAction=WaitingApproval", ella.Location)
        Next
        ' At one row a page, page 2 of the waiting list, on its page and on the dashboard, is still waiting items.
        Dim b As Browser = Admin()
        ' Setup module 992 is set to one row a page, so the two waiting links span two pages.
        b.Submit(b.Get("cwadmin/admsetup.aspx?ModuleID=992"), "SetupForm", New Dictionary(Of String, String) From {{"RecPerAPage", "1"}})
        ' The Finally restores 20 rows a page even when an assertion fails, because the following
        ' tests run on the same site.
        Try
            For Each list As String In {"admapproval.aspx?DoAction=Waiting", "dashboard.aspx?DoAction=WaitingApproval"}
                ' The "2" pager link is followed in both listings, and page 2 must still show
                ' waiting rows with Resend Email.
                Assert.Contains("Resend Email", Cells(b.Follow(b.Get("cwadmin/" & list & "&PortalID=0"), "2")))
            Next
        Finally
            b.Submit(b.Get("cwadmin/admsetup.aspx?ModuleID=992"), "SetupForm", New Dictionary(Of String, String) From {{"RecPerAPage", "20"}})
        End Try
        ' The approver's mail links to the waiting item; a member named in the chain approves it.
        Dim mails As New SortedList(Of Integer, String)
        ' Mail files in run/mail have numeric names. The SortedList orders them, so Values(0) is
        ' the oldest approval mail to the approver. There must be one mail per submitted link.
        For Each f As String In Directory.GetFiles(Path.Combine(site.WorkDir, "run", "mail"))
            If Regex.IsMatch(File.ReadAllText(f), "To: dora@example.com\s+Subject: Website Waiting for Approval") Then mails.Add(CInt(Path.GetFileNameWithoutExtension(f)), File.ReadAllText(f))
        Next
        Assert.Equal(2, mails.Count)
        ' The first href in the oldest mail, HTML-decoded, is the approver's link to the waiting
        ' Site One.
        Dim link As String = WebUtility.HtmlDecode(Regex.Match(mails.Values(0), "href=""([^""]*)""").Groups(1).Value)
        dora.Post("login.aspx?DoAction=Validate", "Username=dora&Password=Pass1")
        ' A link whose EmailID is altered by a leading 9 must be refused.
        Assert.Contains("Invalid request.", dora.Get(link.Replace("EmailID=", "EmailID=9")))
        Dim form As String = dora.Get(link)
        Assert.Contains("value=""Site One""", form)
        ' Submitting frmApprove with Approve=Yes publishes Site One and leaves Site Two
        ' unapproved.
        Assert.Contains("You have successfully approved this content.", dora.Submit(form, "frmApprove", New Dictionary(Of String, String) From {{"Approve", "Yes"}}))
        Assert.True(CBool(site.Scalar("SELECT Approved FROM LinksWebsites WHERE LinkName='Site One'")))
        Assert.False(CBool(site.Scalar("SELECT Approved FROM LinksWebsites WHERE LinkName='Site Two'")))
        ' The other one waits in the admin's list until deleted there.
        Dim waiting As String = b.Get("cwadmin/admapproval.aspx?DoAction=Waiting&PortalID=0")
        Assert.Contains("Links check", Cells(waiting))
        ' In the Waiting page, the modify URL sits in single quotes inside a script. Opening it
        ' must show Site Two's form.
        Assert.Contains("value=""Site Two""", b.Get(Regex.Match(WebUtility.HtmlDecode(waiting), "'(/cwadmin/admapproval.aspx\?DoAction=WaitingModify[^']*)'").Groups(1).Value))
        ' Resend Email mails the approver a link to the same waiting item.
        b.Get(Regex.Match(WebUtility.HtmlDecode(waiting), "href=""(/cwadmin/admapproval.aspx\?DoAction=Waiting&Resend=Yes[^""]*)""").Groups(1).Value)
        ' The third approval link mailed to the approver is the resent one. It must open the same
        ' waiting item, Site Two.
        Assert.Contains("value=""Site Two""", dora.Get(MailedLinks("dora@example.com")(2)))
        ' The one row left in ApprovalXML is Site Two's, and deleting it empties the waiting list.
        b.Post("cwadmin/admapproval.aspx?PortalID=0", "DoAction=DeleteWaiting&XMLID=" & CStr(site.Scalar("SELECT XMLID FROM ApprovalXML")))
        Assert.Contains("No approval chains have been added.", b.Get("cwadmin/admapproval.aspx?DoAction=Waiting&PortalID=0"))
    End Sub

    ''' <summary>The approval links mailed to an address, oldest first.</summary>
    Private Function MailedLinks(ByVal address As String) As List(Of String)
        ' Keeps each mail file sent to the address that holds a USRApproval link, keyed by its
        ' numeric file name so that Values come out oldest first. Each entry is the mail's first
        ' href, HTML-decoded. A file name that is not a number makes CInt throw.
        Dim mails As New SortedList(Of Integer, String)
        For Each f As String In Directory.GetFiles(Path.Combine(site.WorkDir, "run", "mail"))
            If File.ReadAllText(f).Contains("To: " & address) AndAlso File.ReadAllText(f).Contains("DoAction=USRApproval") Then mails.Add(CInt(Path.GetFileNameWithoutExtension(f)), WebUtility.HtmlDecode(Regex.Match(File.ReadAllText(f), "href=""([^""]*)""").Groups(1).Value))
        Next
        Return New List(Of String)(mails.Values)
    End Function

    <Fact>
    Public Sub ApprovalFollowsTheChainAndRecordOfTheWaitingItem()
        Dim b As Browser = Admin()
        ' A two-approver chain on links, with the first approver at weight 1 and the second at
        ' weight 2.
        b.Post("cwadmin/admapproval.aspx?PortalID=0&DoAction=ApprovalSave", "ApproveID=5004&ChainName=Links+pair&ModuleIDs=|19|&PortalIDs=|0|&ApprovalName1=Abe&ApprovalEmail1=abe@example.com&Weight1=1&ApprovalName2=Bea&ApprovalEmail2=bea@example.com&Weight2=2")
        ' The Finally deletes the chain and its ApprovalXML rows even on failure, so that no items
        ' are left waiting on the site for later tests.
        Try
            Member("finn") : Member("abe") : Member("bea")
            site.Scalar("UPDATE Members SET Active=1 WHERE Username IN ('finn','abe','bea')")
            Dim finn As Browser = site.LoggedIn("finn", "Pass1"), abe As Browser = site.LoggedIn("abe", "Pass1"), bea As Browser = site.LoggedIn("bea", "Pass1")
            For Each name As String In {"Site+Three", "Site+Four"}
                finn.Post("links.aspx?DoAction=SaveLink", "CatID=&LinkID=&NewRec=Y&LinkName=" & name & "&LinkURL=http://x.example/&Description=d")
            Next
            ' The first approver's form posted with another chain id still goes on to the second approver.
            abe.Submit(abe.Get(MailedLinks("abe@example.com")(0)), "frmApprove", New Dictionary(Of String, String) From {{"Approve", "Yes"}, {"ApproveID", "5001"}})
            Assert.False(CBool(site.Scalar("SELECT Approved FROM LinksWebsites WHERE LinkName='Site Three'")))
            ' The second one's form posted with another record id publishes the waiting item's own record.
            bea.Submit(bea.Get(MailedLinks("bea@example.com")(0)), "frmApprove", New Dictionary(Of String, String) From {{"Approve", "Yes"}, {"UniqueID", CStr(site.Scalar("SELECT LinkID FROM LinksWebsites WHERE LinkName='Site Four'"))}})
            Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM LinksWebsites WHERE LinkName='Site Three' AND Approved=1")))
            Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM LinksWebsites WHERE LinkName='Site Four' AND Approved=0")))
        Finally
            b.Post("cwadmin/admapproval.aspx?PortalID=0", "DoAction=DeleteApproval&ApproveID=5004")
            site.Scalar("DELETE FROM ApprovalXML WHERE ApproveID=5004")
        End Try
    End Sub

    <Fact>
    Public Sub SearchOptimizationDownloadsTheDesktopTools()
        Dim b As Browser = Admin()
        Dim page As String = b.Get("cwadmin/admsearch.aspx?PortalID=0")
        For Each tool In New Dictionary(Of String, String) From {{"Download Sitemap Generator", "SiteMapGen.exe"}, {"Download AutoSubmit", "AutoSubmit.exe"}}
            ' Follows each tool's download link from the search page, which must end on a 200.
            b.Follow(page, tool.Key)
            Assert.Equal(200, b.Status)
            ' The final URL, b.Url, is downloaded again with a plain WebClient and opened as a
            ' zip, which must hold the named program.
            Using zip As New Compression.ZipArchive(New MemoryStream(New WebClient().DownloadData(b.Url)))
                Assert.Contains(zip.Entries, Function(e) e.FullName = tool.Value)
            End Using
        Next
    End Sub

End Class
