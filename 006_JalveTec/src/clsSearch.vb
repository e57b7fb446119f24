Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
''' <summary>
''' Builds the HTML for the site's search pages, both admin and public, and returns each page as a
''' string taken from a StringBlock. The admin side lists, edits, saves and deletes rows of the
''' SEOTitles table, and reads or writes a sitemap.xml file in the attachment directory. On the
''' public side, USR_Search_Main draws a keyword form and a bar of links for each enabled module. It
''' then hands the request to that module's search method, or to Search_Site for plain page search.
''' Every method uses the same db and ps instances and reads its input from request values through
''' ps.Request, so a form field's name must match the name the reading method asks for.
''' </summary>
Public Class clsSearch

  ''' <summary>
  ''' In this class ExecuteSQL is called with 0 for statements that return nothing and with 1 for
  ''' queries whose DataSet is read.
  ''' </summary>
  Dim db As New clsDBOpen
  Dim ps As New clsFunctions
	''' <summary>
	''' Besides the Setup reads, this module number is also passed to ps.startTable when drawing the
	''' admin titles table.
	''' </summary>
	Const  GetModuleID As Long = 3 'Sets Setup Read ModuleID

  ''' <summary>
  ''' Deletes the titles chosen in the ADM_Search_Titles list, whose checkboxes are all named
  ''' TitleID.
  ''' </summary>
  Public Sub ADM_Search_Titles_Delete()

    Dim TitleIDs() As String = Nothing
    Dim intLoop As Integer
    ' The value is split on commas and each piece is passed through FixWord before being placed in
    ' the SQL. Split on an empty string gives one empty element, so one DELETE with ID='' still
    ' runs.
    TitleIDs = Split(ps.Request("TitleID", True), ",")
    ' Runs one DELETE per id. For example, "4,9" gives UBound 1 and so two statements, for ID '4'
    ' and ID '9'.
    For intLoop = 0 To UBound(TitleIDs)
      db.ExecuteSQL(0, "DELETE FROM SEOTitles WHERE ID='" & ps.FixWord(TitleIDs(intLoop)) & "'")
    Next

  End Sub

  ''' <summary>
  ''' Lists every SEOTitles row sorted by PageTitle, or shows a message when the table is empty.
  ''' Rows sit inside a form that posts back to admsearch.aspx, so checked TitleID boxes reach
  ''' ADM_Search_Titles_Delete.
  ''' </summary>
  Public Function ADM_Search_Titles() As String

    Dim oStream As New StringBlock

    Dim intPosition As Integer = 0
    Dim strLink As String = ""
    Dim arNames As New ArrayList
    Dim arValues As New ArrayList
    Dim dbRead As DataSet = New DataSet
    dbRead = db.ExecuteSQL(1, "SELECT * FROM SEOTitles ORDER BY PageTitle")

    If dbRead.Tables(0).Rows.Count = 0 Then
      oStream.Send("<p class=""errorMsg"">" & ps.LangText("No search titles/descriptions have been added.") & "</p>")
    Else
      oStream.Send(ps.startForm("/cwadmin/admsearch.aspx?PortalID=" & ps.intPortalID, "frmTitles", "post", False))

      ' arNames and arValues are parallel lists, with the label at each index paired with the
      ' action value at the same index. drawFilterTable is given "DoAction" as the field that
      ' carries the chosen value.
      arNames.Add("Delete SEO Titles")
      arValues.Add("DeleteTitles")
      oStream.Send(ps.drawFilterTable(arNames, arValues, "frmTitles", False, "DoAction"))

      oStream.Send(ps.startTable(GetModuleID))
      oStream.Send(ps.drawTitleBar("SEO Titles / Descriptions", "3"))
      oStream.Send(ps.startRow(0))
      ' The header checkbox passes its checked state to a client-side boxcheck function for the
      ' whole form, so all row boxes can be set at once.
      oStream.Send(ps.drawColumn(1, 0, ps.insCheckbox("checkall", "1", , , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
      oStream.Send(ps.drawColumn(2, 0, "Page URL"))
      oStream.Send(ps.drawColumn(3, 0, "Page Title"))
      oStream.Send(ps.endRow)

      Dim dRows As DataRow
      For Each dRows In dbRead.Tables(0).Rows
        ' The header row uses position 0, and data rows are numbered 1, 2, 3 and so on in the
        ' order the query returned them.
        intPosition = intPosition + 1
        ' Both the URL and title cells link to the ModifyTitle action with the row's ID as
        ' TitleID, which ADM_Search_Titles_Modify reads back.
        strLink = "/cwadmin/admsearch.aspx?DoAction=ModifyTitle&TitleID=" & ps.openNull(dRows("ID")) & "&PortalID=" & ps.intPortalID

        oStream.Send(ps.startRow(intPosition))
        oStream.Send(ps.drawColumn(1, intPosition, ps.insCheckbox("TitleID", ps.openNull(dRows("ID"))), False))
        oStream.Send(ps.drawColumn(2, intPosition, ps.openNull(dRows("PageURL")), False, , , strLink))
        oStream.Send(ps.drawColumn(3, intPosition, ps.openNull(dRows("PageTitle")), False, , , strLink))
        oStream.Send(ps.endRow)
      Next

      oStream.Send(ps.endTable)
      oStream.Send(ps.endForm())
    End If

    dbRead.Dispose()

    Return oStream.HTMLsource

  End Function

  Public Sub ADM_Search_Titles_Save()
    ' The field list matches the input names drawn by ADM_Search_Titles_Modify, and the key value
    ' comes from that form's hidden TitleID field.
    ps.UpdateRecord("PageURL,PageTitle,Description", "SEOTitles", "ID", ps.Request("TitleID", True), "")
  End Sub

  ''' <summary>
  ''' One form serves both edit and add. If TitleID matches a row, the heading says Edit and the
  ''' fields are filled in; otherwise it says Add and every field is blank.
  ''' </summary>
  Public Function ADM_Search_Titles_Modify() As String

    Dim oStream As New StringBlock
    Dim strResults As String = ""
    Dim strTitleID As String = ""
    Dim strPageURL As String = ""
    Dim strPageTitle As String = ""
    Dim strDescription As String = ""
    Dim dbRead As DataSet = New DataSet
    dbRead = db.ExecuteSQL(1, "SELECT * FROM SEOTitles WHERE ID='" & ps.FixWord(ps.Request("TitleID", True)) & "'")
    If dbRead.Tables(0).Rows.Count > 0 Then
      strResults = "Edit Title / Description"
      ' The id is kept only when a row was found, so a missing or unknown TitleID renders an empty
      ' hidden field.
      strTitleID = ps.Request("TitleID", True)
      strPageURL = ps.openNull(dbRead.Tables(0).Rows(0)("PageURL"))
      strPageTitle = ps.openNull(dbRead.Tables(0).Rows(0)("PageTitle"))
      strDescription = ps.openNull(dbRead.Tables(0).Rows(0)("Description"))
    Else
      strResults = "Add Title / Description"
    End If
    dbRead.Dispose()

    ' The START and END calls bracket the checks for the two required fields into one client-side
    ' function named Verify, which the Save button at the bottom calls.
    oStream.Send(ps.Verify_Form("frmTitles", "PageURL", "Page URL", "String", "START", "", "", "Verify"))
    oStream.Send(ps.Verify_Form("frmTitles", "PageTitle", "Page Title", "String", "END", "", "", "Verify"))
    oStream.Send(ps.startFieldset("/cwadmin/admsearch.aspx?DoAction=TitleSave", strResults, "Titles"))
    oStream.Send(ps.insHidden("TitleID", strTitleID))

    oStream.Send(ps.makeLabel("Page URL"))
    oStream.Send(ps.insTextbox("PageURL", "230", "255", strPageURL) & "<br/>")
    oStream.Send(ps.makeLabel("Page Title"))
    oStream.Send(ps.insTextbox("PageTitle", "230", "255", strPageTitle) & "<br/>")

    oStream.Send(ps.makeLabel("Description"))
    ' Description is a textarea while URL and title are single-line boxes, and all three names
    ' must stay in step with the field list in ADM_Search_Titles_Save.
    oStream.Send(ps.insTextarea("Description", "230", "60", strDescription) & "<br/>")

    oStream.Send(ps.FieldsetButtons("javascript:Verify()", True, "Save"))
    oStream.Send(ps.endFieldset)

    Return oStream.HTMLsource

  End Function

  ''' <summary>
  ''' Saves the sitemap text posted from ADM_Search_Positioning, and returns silently without
  ''' touching the file unless the admin access check passes. Non-empty text replaces sitemap.xml,
  ''' while empty text deletes it.
  ''' </summary>
  Public Sub ADM_Search_Positioning_Save()

    Dim oFS As New FSOScript.FileSystemObject
    If Not ps.CompareKeys(ps.Security("AdminAccess"), True) Then Exit Sub

    If ps.Request("SiteMap", True) <> "" Then
      Dim oWrite As FSOScript.TextStream
      oWrite = FSOScript.FileSystemObject.OpenTextFile(ps.GetDirValue("AttachmentDir", False) & "sitemap.xml", FSOScript.IOMode.ForWriting, True, TriState.False)
      ' WriteLine adds a line break after the posted text, so the saved file ends with one more
      ' newline than was typed.
      oWrite.WriteLine(ps.Request("SiteMap", True))
      oWrite.Close()
      oWrite = Nothing
    Else
      Call FSOScript.FileSystemObject.DeleteFile(ps.GetDirValue("AttachmentDir", False) & "sitemap.xml")
    End If

    oFS = Nothing

  End Sub

  ''' <summary>
  ''' Shows the current sitemap.xml content, if the file exists, in an editable textarea. Saving
  ''' posts it with DoAction=SaveSearch, which is the text ADM_Search_Positioning_Save reads.
  ''' </summary>
  Public Function ADM_Search_Positioning() As String

    Dim oStream As New StringBlock
    Dim strSiteMap As String = ""
    Dim oFS As New FSOScript.FileSystemObject
    Dim strIntroText As String = ""
    ' When the file is absent, strSiteMap stays empty and the textarea starts blank.
    If FSOScript.FileSystemObject.FileExists(ps.GetDirValue("AttachmentDir", False) & "sitemap.xml") Then
      Dim oRead As FSOScript.TextStream
      oRead = FSOScript.FileSystemObject.OpenTextFile(ps.GetDirValue("AttachmentDir", False) & "sitemap.xml", FSOScript.IOMode.ForReading, True, TriState.False)
      strSiteMap = oRead.ReadAll
      oRead.Close()
      oRead = Nothing
      oFS = Nothing
    End If

    ' The intro line joins the heading, download and help links with " | " separators, and
    ' LangText wraps the fixed phrases.
    strIntroText = "<p align=""center"">" & ps.LangText("XML Sitemap") & " | " & ps.insHref("/cwadmin/sitemap.zip", "Download Sitemap Generator") & " | " & ps.insHref("http://www.google.com/support/webmasters/", "Help", "_blank") & " | " & ps.insHref("http://www.google.com/webmasters/", "Submit to Google", "_blank") & "<br/>" & ps.LangText("Copy and paste your google sitemap file into the field below.") & "</p>"

    oStream.Send(ps.startFieldset("/cwadmin/admsearch.aspx?DoAction=SaveSearch&PortalID=" & ps.intPortalID, "Search Optimization", "Search"))

    oStream.Send(strIntroText)
    oStream.Send(ps.insTextarea("SiteMap", "500", "200", strSiteMap) & "<br/>")

    oStream.Send(ps.FieldsetButtons("javascript:document.frmSearch.submit()", False, "Save"))
    oStream.Send(ps.endFieldset)

    oStream.Send("<p align=""center"">" & ps.LangText("Help improve your backlinks to your website by using AutoSubmit to submit your website to hundreds of link directories.") & "<br/>" & ps.insHref("/cwadmin/autosubmit.zip", "Download AutoSubmit") & "</p>")

    Return oStream.HTMLsource

  End Function

  ''' <summary>
  ''' Public search entry point. It reads the Search value to pick a module, redraws the keyword
  ''' form and an optional module link bar, then appends the results from the chosen module or from
  ''' Search_Site.
  ''' </summary>
  Public Function USR_Search_Main() As String

    Dim oArticles As New clsArticles
    Dim oAuction As New clsAuction
    Dim oBlogs As New clsBlogs
    Dim oBusiness As New clsBusiness
    Dim oClassifieds As New clsClassifieds
    Dim oDiscounts As New clsDiscounts
    Dim oEvents As New clsEvents
    Dim oForums As New clsForums
    Dim oLinks As New clsLinks
    Dim oJobs As New clsJobs
    Dim oLibrary As New clsLibrary
    Dim oProfiles As New clsProfiles
    Dim oMatchMaker As New clsMatchMaker
    Dim oStream As New StringBlock

    Dim strSearchType As String = ""
    ' Counts the links drawn so far, starting at 1 for Web Pages. The bar breaks its line once,
    ' when the count reaches exactly 6. With five modules enabled, the break comes right after the
    ' fifth.
    Dim lngLinks As Long = 1
    
    strSearchType = ps.Request("Search", True)

    oStream.Send(ps.startForm("search.aspx", "frmSearchSite2", "get"))
    ' The form uses GET and carries the current Search value as a hidden field, so a new keyword
    ' stays in the same module.
    oStream.Send(ps.insHidden("Search", ps.Request("Search", True)))
    oStream.Send("<table align=""center""><tr><td><b>" & ps.LangText("Search") & "</b> " & ps.insTextbox("Keywords", "100", "200", ps.Request("Keywords", True)) & "</td>")
    oStream.Send("<td>" & ps.InsButton("Go", "javascript:document.frmSearchSite2.submit()") & "</td>")
    oStream.Send("</tr></table>")
    oStream.Send(ps.endForm)

    If ps.Setup(GetModuleID, "SearchModules") <> "No" Then
      oStream.Send("<p align=""center"">")
      ' The active search type is shown as plain text and the others as links. An empty Search
      ' value makes Web Pages the active one.
      oStream.Send(" | " & IIf(strSearchType = "", ps.LangText("Web Pages"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)), "Web Pages")))
      ' In a single-line If, every statement after Then, including the nested If, belongs to the
      ' condition. So a disabled module is neither counted nor drawn.
      If ps.Setup(35, "ArticlesEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "articles", ps.LangText("Articles"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=articles", "Articles"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      If ps.Setup(31, "AuctionEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "auctions", ps.LangText("Auctions"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=auctions", "Auctions"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      If ps.Setup(61, "BlogsEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "blogs", ps.LangText("Blogs"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=blogs", "Blogs"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      If ps.Setup(20, "BusinessEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "businesses", ps.LangText("Businesses"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=businesses", "Businesses"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      If ps.Setup(44, "ClassifiedEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "classifieds", ps.LangText("Classifieds"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=classifieds", "Classifieds"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      If ps.Setup(5, "DiscountsEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "discounts", ps.LangText("Discounts"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=discounts", "Discounts"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      If ps.Setup(46, "EventsEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "events", ps.LangText("Event Calendar"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=events", "Event Calendar"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      If ps.Setup(10, "LibraryEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "files", ps.LangText("File Libraries"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=files", "File Libraries"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      If ps.Setup(12, "ForumsEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "forums", ps.LangText("Forums"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=forums", "Forums"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      If ps.Setup(48, "JobListEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "jobs", ps.LangText("Job Listings"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=jobs", "Job Listings"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      If ps.Setup(19, "LinksEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "links", ps.LangText("Links"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=links", "Links"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      If ps.Setup(18, "MatchEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "matchmaker", ps.LangText("Match Maker"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=matchmaker", "Match Maker"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      If ps.Setup(63, "ProfilesEnable") = "Enable" Then lngLinks = lngLinks + 1 : oStream.Send(" | " & IIf(strSearchType = "profiles", ps.LangText("User Profiles"), " " & ps.insHref("search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&Search=profiles", "User Profiles"))) : If lngLinks = 6 Then oStream.Send(" |<br/>")
      oStream.Send(" |</p>")
    End If

    ' Each module search gets "search.aspx?Search=<value>&" as its base URL, ending in "&" so the
    ' callee can add its own parameters. Empty or unrecognised values fall through to Search_Site.
    Select Case strSearchType
      Case "articles"
        oStream.Send(oArticles.PUB_Articles_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case "auctions"
        oStream.Send(oAuction.PUB_Auctions_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case "blogs"
        oStream.Send(oBlogs.PUB_Blogs_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case "businesses"
        oStream.Send(oBusiness.PUB_Business_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case "classifieds"
        oStream.Send(oClassifieds.PUB_Classifieds_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case "discounts"
        oStream.Send(oDiscounts.PUB_Discounts_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case "files"
        oStream.Send(oLibrary.PUB_Library_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case "forums"
        oStream.Send(oForums.PUB_Forums_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case "jobs"
        oStream.Send(oJobs.PUB_Jobs_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case "links"
        oStream.Send(oLinks.PUB_Links_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case "matchmaker"
        oStream.Send(oMatchMaker.PUB_Match_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case "profiles"
        oStream.Send(oProfiles.PUB_Profiles_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case "events"
        oStream.Send(oEvents.PUB_Events_Search("search.aspx?Search=" & clsEncoding.UrlEncode(ps.Request("Search", True)) & "&"))
        Exit Select
      Case Else
        oStream.Send(Me.Search_Site)
    End Select

    Return oStream.HTMLsource

  End Function


  ''' <summary>
  ''' Keyword search over site pages. It returns an empty string when Keywords is blank, and
  ''' otherwise shows a paged list of matches with a page list below.
  ''' </summary>
  Public Function Search_Site() As String

    Dim oStream As New StringBlock
    Dim SQL As String = ""
    Dim intPage As Integer = 0
    Dim intLoop As Integer = 0
    Dim intStart As Integer = 0
    Dim intCount As Integer = 0
    Dim intEnd As Integer = 0
    Dim intStT As Integer = 0
    Dim intTotal As Integer = 0
    Dim intPages As Integer = 0

    If ps.Request("Keywords", True) <> "" Then

      ' A positive portal id searches PortalPages for that portal only; otherwise ModulesNPages is
      ' searched.
      If ps.intPortalID > 0 Then
        ' SQL gives AND a higher precedence than OR, so the enable, activated, portal and
        ' non-empty UserPageName conditions are repeated in each of the three OR branches. Without
        ' this, those filters would apply only to the last keyword test.
        SQL = "SELECT ID,UserPageName,LinkText,Description,Visits FROM PortalPages WHERE PageText LIKE '%" & ps.FixWord(ps.Request("Keywords", True)) & "%' AND Enable='1' AND Activated='1' AND PortalID='" & ps.intPortalID & "' AND UserPageName <> '' OR Description LIKE '%" & ps.FixWord(ps.Request("Keywords", True)) & "%' AND Enable='1' AND Activated='1' AND PortalID='" & ps.intPortalID & "' AND UserPageName <> '' OR Keywords LIKE '%" & ps.FixWord(ps.Request("Keywords", True)) & "%' AND Enable='1' AND Activated='1' AND PortalID='" & ps.intPortalID & "' AND UserPageName <> '' ORDER BY LinkText"
      Else
        SQL = "SELECT ID,UserPageName,LinkText,Description,Visits FROM ModulesNPages WHERE PageText LIKE '%" & ps.FixWord(ps.Request("Keywords", True)) & "%' AND Activated=1 AND Enable=1 AND UserPageName <> '' OR Description LIKE '%" & ps.FixWord(ps.Request("Keywords", True)) & "%' AND Activated=1 AND Enable=1 AND UserPageName <> '' OR Keywords LIKE '%" & ps.FixWord(ps.Request("Keywords", True)) & "%' AND Activated=1 AND Enable=1 AND UserPageName <> '' ORDER BY LinkText"
      End If

      Dim dbRead As DataSet = New DataSet
      dbRead = db.ExecuteSQL(1, SQL)

      ' Val turns a missing or non-numeric Page value into 0, which is handled below as page 1.
      intPage = CInt(Val(ps.Request("Page", True)))
      ' intEnd is the offset of the last row on a page, one less than the per-page setting. For
      ' example, RecPerAPage 10 gives 9.
      intEnd = CInt(Val(ps.Setup(992, "RecPerAPage"))) - 1
      intTotal = dbRead.Tables(0).Rows.Count
      intPages = If(intEnd > 0, CInt(intTotal / intEnd), 0)
      If (intTotal Mod 20) <> 0 Then
        intPages = intPages
      End If

      If intPage <= 1 Then
        intStart = 0
        intPage = 1
      Else
        ' This works out to (page - 1) * RecPerAPage. For example, page 3 with intEnd 9 gives 3*9
        ' - 9 + 3 - 1 = 20, the first zero-based row of that page.
        intStart = intPage * intEnd - intEnd + intPage - 1
      End If

      'Add count...
      intStT = intStart + intEnd
      ' intStT is the last row index shown, inclusive, capped at the final row. With 25 rows on
      ' page 3 it would be 29, so it is capped to 24 and the header reads "21 - 25 of about 25".
      If intTotal <= intStT Then
        intStT = intTotal - 1
      End If

      If dbRead.Tables(0).Rows.Count > 0 Then
        oStream.Send("<div style=""width:100%"" class=""TableTitle"">" & ps.LangText("Search Results") & " " & intStart + 1 & " - " & intStT + 1 & " " & ps.LangText("of about") & " " & intTotal & "" & "</div><br/>")

        For intLoop = intStart To intStT
          ' Stops the loop once the index reaches the row count, so no read goes past the table's
          ' end.
          If dbRead.Tables(0).Rows.Count = intLoop Then Exit For

          ' Each result links to its UserPageName with the row ID as the query string. It shows
          ' the description or a fallback text, then the full address built from the site domain,
          ' then the visit count.
          oStream.Send("<b>" & ps.insHref(ps.openNull(dbRead.Tables(0).Rows(intLoop)("UserPageName")) & "?ID=" & ps.openNull(dbRead.Tables(0).Rows(intLoop)("ID")), ps.openNull(dbRead.Tables(0).Rows(intLoop)("LinkText")), , False, "SearchTitle") & "</b><br/>")
          If ps.openNull(dbRead.Tables(0).Rows(intLoop)("Description")) <> "" Then
            oStream.Send(ps.openNull(dbRead.Tables(0).Rows(intLoop)("Description")) & "<br/>")
          Else
            oStream.Send(ps.LangText("(No Description Available)") & "<br/>")
          End If
          oStream.Send(ps.insHref(ps.openNull(dbRead.Tables(0).Rows(intLoop)("UserPageName")) & "?ID=" & ps.openNull(dbRead.Tables(0).Rows(intLoop)("ID")), ps.FormatHref(ps.GetSiteDomain & ps.openNull(dbRead.Tables(0).Rows(intLoop)("UserPageName")) & "?ID=" & ps.openNull(dbRead.Tables(0).Rows(intLoop)("ID"))), , False, "SearchURL") & "<br/>")
          ' Val turns a blank or non-numeric Visits value into 0.
          oStream.Send("<span class=""SearchVisits"">" & ps.LangText("Visits:") & " " & Val(ps.openNull(dbRead.Tables(0).Rows(intLoop)("Visits"))) & "</span>")
          oStream.Send("<br/><br/>")
          intCount = intCount + 1
        Next
        ' PageList receives intEnd, the per-page count minus one, and the current page. The base
        ' URL keeps the encoded keywords and ends in "&" for the page parameter.
        oStream.Send(ps.PageList(intTotal, intEnd, intPage, "search.aspx?Keywords=" & clsEncoding.UrlEncode(ps.Request("Keywords", True)) & "&"))
      Else
        oStream.Send("<p class=""errorMsg"">" & ps.LangText("Sorry, no matching record was found.") & "</p>")
      End If
      dbRead.Dispose()

    End If

    Return oStream.HTMLsource

  End Function

End Class
