Imports System.IO
''' <summary>
''' Builds the HTML for a portal's articles feature: public category lists, single-article pages,
''' keyword search, newest-article blocks, and the admin management grid and related-article picker.
''' The HTML-producing methods read request values through the shared clsFunctions instance, run SQL
''' through the shared clsDBOpen instance, append markup to a StringBlock and return its HTMLsource.
''' The save and approval methods write rows instead, and PUB_Articles_Save ends with a redirect.
''' The paged lists share one scheme in which page n starts at row (n-1) times the RecPerAPage
''' setting. Editing goes through clsLayout: PUB_Articles_Modify draws the form and
''' PUB_Articles_Save stores it under the same module id and fromAdmin flag, while Articles.Status
''' carries publication state that the public lists filter on '1' and PUB_Articles_Status_Read turns
''' into a label.
''' </summary>
Public Class clsArticles
''' <summary>
''' Shared database helper used for every query in the class. ExecuteSQL calls that pass 1 read a
''' DataSet back, while calls that pass 0 carry UPDATE statements and their return value is ignored.
''' </summary>
Private control As New clsDBOpen
''' <summary>
''' Shared helper used by every method here, one instance per clsArticles object. It supplies the
''' request reader, setup lookup, translated text, HTML builders and current portal id.
''' </summary>
Private component As New clsFunctions
''' <summary>
''' Module id under which this class reads its own settings, draws and saves layout forms, writes
''' activity log entries, and attaches ratings, comments and uploads.
''' </summary>
Private Const GetModuleID As Long = 35
''' <summary>
''' Returns the article edit form that clsLayout builds for the ArticleID in the request. fromAdmin
''' chooses where the form posts and is also passed through to drawForm.
''' </summary>
Public Function PUB_Articles_Modify(ByVal fromAdmin As Boolean) As String
    Dim layoutComponent As New clsLayout
    Dim strFormCode As String
    If fromAdmin = True Then
        ' The admin form posts back to the admin page with the current PortalID in its query, so
        ' the save and its redirect stay on the same portal.
        strFormCode = layoutComponent.modLayout_drawForm("admarticles.aspx?DoAction=SaveArticle&PortalID=" & component.intPortalID, GetModuleID, component.Request("ArticleID", True), fromAdmin)
    Else
        ' The public form posts to articles.aspx without a PortalID. PUB_Articles_Save then takes
        ' its non-admin path, which checks record ownership before saving.
        strFormCode = layoutComponent.modLayout_drawForm("articles.aspx?DoAction=SaveArticle", GetModuleID, component.Request("ArticleID", True), fromAdmin)
    End If
    Return strFormCode
End Function
''' <summary>
''' Renders one page of published articles in the category named by the CatID request value. The
''' list sits under the category layout and ends with a page list. If the query returns no rows,
''' only the layout is returned.
''' </summary>
Public Function USR_Article_Category() As String
    'Declare variables
    Dim StringBlock As New StringBlock
    Dim strTitle As String = ""
    Dim strDescription As String = ""
    Dim strURL As String = ""
    Dim strImage As String = ""
    Dim lngPageID As Long = 0
    Dim strShowDate As String
    Dim lngCnt As Long = 0
    Dim i As Integer
    Dim iPage As Integer = 0
    Dim iRowsPerPage As Integer = 0
    Dim iMaxPages As Integer = 0
    Dim iStartRow As Integer = 0
    Dim iEndRow As Integer = 0
    Dim iTotalRecords As Integer = 0
    Dim iCountPerPage As Integer = 0
    Dim strAuthor As String = ""
    Dim strArticleLink As String = ""
    Dim ds_Articles As DataSet
    'Check if articles posted date will be showed
    strShowDate = component.Setup(GetModuleID, "ArticleShowDate")
    'Get Category Layout
    StringBlock.Send(component.Category_Layout_Load(GetModuleID, "articles.aspx"))
    'Create DataSet object
    ds_Articles = New DataSet
    ' Keeps status '1' articles in the requested category, where that category is either shared
    ' (seen from any portal) or unshared and the article belongs to the current portal. Rows are
    ' ordered by Headline when ArticleSortTitle is "Yes", otherwise newest Headline_Date first.
    ' The loop below reads an ISAPIURL column that is not among the named ART columns, so it comes
    ' from the ISAPI_SQL_Select fragment.
    ds_Articles = control.ExecuteSQL(1, "SELECT ART.Author,ART.UserID,ART.ArticleID,ART.Headline_Date,ART.Headline,ART.Summary,ART.CatID," & component.ISAPI_SQL_Select("ART.ArticleID", GetModuleID, False) & " FROM Articles AS ART, Categories AS CAT WHERE ART.CatID=CAT.CatID AND ART.Status='1' AND (CAT.CatID='" & _
                                    component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1' OR CAT.CatID='" & _
                                    component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='0' AND ART.PortalID='" & component.intPortalID & "') ORDER BY " & IIf(component.Setup(GetModuleID, "ArticleSortTitle") = "Yes", "Headline", "ART.Headline_Date DESC"))
    'Get Page ID
    iPage = CInt(Val(component.Request("Page", True)))
    'Get Rows Per Page
    iRowsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
    'Take the row count
    iTotalRecords = ds_Articles.Tables(0).Rows.Count
    'Divide the rows by the rows per page
    If iRowsPerPage <> 0 Then iMaxPages = CInt(iTotalRecords / iRowsPerPage)
    If iTotalRecords Mod 20 Then iMaxPages = iMaxPages
    ' A Page value of 1 or less starts at row 0 and is normalised to page 1 for the page list.
    ' This includes a missing or non-numeric Page, which Val turns into 0.
    If iPage <= 1 Then
        iStartRow = 0
        iPage = 1
    Else
        ' iRowsPerPage is RecPerAPage minus one, so this equals (iPage-1)*RecPerAPage. With
        ' RecPerAPage 10 (iRowsPerPage 9), page 2 starts at 2*9-9+2-1 = 10 and page 3 at 20.
        iStartRow = iPage * iRowsPerPage - iRowsPerPage + iPage - 1
    End If
    ' Inclusive end index: with iRowsPerPage 9 a page covers rows start to start+9, which is
    ' RecPerAPage rows. A missing or zero RecPerAPage gives iRowsPerPage -1, so page 1 runs from 0
    ' to -1 and draws no rows.
    iEndRow = iStartRow + iRowsPerPage
    ' Clamps the end to the last row when the page overruns the data, e.g. 15 rows on page 2 gives
    ' end 19, clamped to 14. With exactly 19 rows the end stays 19 and the guard inside the loop
    ' stops it. For a page past the end, such as page 3 of 5 rows, the end falls below the start
    ' and the loop draws nothing.
    If iTotalRecords < iEndRow Then iEndRow = iTotalRecords - 1
    'Create a list of articles
    If ds_Articles.Tables(0).Rows.Count > 0 Then
        For i = iStartRow To iEndRow
            ' The loop reaches index Rows.Count only when the total equals iEndRow and the clamp
            ' above did not fire. Stopping here keeps Rows(i) from being read past the last row.
            If ds_Articles.Tables(0).Rows.Count = i Then
                Exit For
            End If
            iCountPerPage = iCountPerPage + 1
            'Create URL
            If component.openNull(ds_Articles.Tables(0).Rows(i)("ISAPIURL"), False) <> "" Then
                strURL = component.sPortalISAPI & component.openNull(ds_Articles.Tables(0).Rows(i)("ISAPIURL"), False) & ".aspx"
            Else
                strURL = "articles.aspx?DoAction=Display&ArticleID=" & component.openNull(ds_Articles.Tables(0).Rows(i)("ArticleID"), False) & "&CatID=" & component.openNull(ds_Articles.Tables(0).Rows(i)("CatID"), False)
            End If
            'Create article author
            If component.openNull(ds_Articles.Tables(0).Rows(i)("UserID"), False) <> "" Then
                strAuthor = component.insHref("userinfo.aspx?UserID=" & component.openNull(ds_Articles.Tables(0).Rows(i)("UserID"), False), component.UserIDRead(component.openNull(ds_Articles.Tables(0).Rows(i)("UserID"), False)), "", False, "", "", "", "", "", True, "")
            Else
                strAuthor = component.openNull(ds_Articles.Tables(0).Rows(i)("Author"), False)
            End If
            'Draw table row with articles information
            StringBlock.Send("<div class=""ArticleList"">")
            StringBlock.Send("<div class=""ArticleHeadline"">" & component.insHref(strURL, component.openNull(ds_Articles.Tables(0).Rows(i)("Headline"), False), "", False, "", "", "", "", "", True, "") & "</div>")
            StringBlock.Send("<div class=""ArticlePostedBy"">" & component.LangText("Posted By: ~~" & strAuthor & "~~", True) & "</div>")
            StringBlock.Send("<div class=""ArticleSummary"">" & component.openNull(ds_Articles.Tables(0).Rows(i)("Summary"), False) & "</div>")
            'Date Visibility
            StringBlock.Send("<div class=""ArticleSummaryFooter"">")
            ' Any ArticleShowDate value other than exactly "No", including an unset one, shows the
            ' clock icon and the formatted date.
            If strShowDate <> "No" Then
                StringBlock.Send(component.insImage("/images/admin/icn_clock.gif", "Date/Time", "", "", True, "", "") & " " & component.Format_Date(component.openNull(ds_Articles.Tables(0).Rows(i)("Headline_Date"), False), 2, 1) & " ")
            End If
            StringBlock.Send("<span class=""ReadMore"">" & component.insHref(strURL, component.insImage("/images/admin/icn_paper.gif", "Date/Time", "", "", True, "", "") & " " & component.LangText("Read More", True), "", False, "", "", "", "", "", True, "") & "</span></div>")
            StringBlock.Send("</div>")
        Next
        'Draw the page list
        StringBlock.Send(component.PageList(iTotalRecords, iRowsPerPage, iPage, "articles.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&", ""))
    End If
    'Dispose objects
    ds_Articles.Dispose()
    ' The returned markup holds the category layout, the article rows and the page list, whose
    ' links carry the URL-encoded CatID.
    Return StringBlock.HTMLsource
End Function
''' <summary>
''' Draws the keyword search form unless the request's TopMenu value is exactly "False", then always
''' appends PUB_Articles_Search. That method writes nothing when neither Keywords nor UserID is
''' present.
''' </summary>
Public Function USR_Article_Search() As String
    'Declare variables
    Dim StringBlock As New StringBlock
    'Check if form is last instance and Draw form on the page
    If component.Request("TopMenu", True) <> "False" Then
        ' The form uses GET, so the keywords land in the query string, where PUB_Articles_Search
        ' reads them back through Request.
        StringBlock.Send(component.startForm("articles.aspx", "frmSearchArticles", "get", False, "", ""))
        StringBlock.Send(component.insHidden("DoAction", "Search", ""))
        ' The textbox is prefilled with the current Keywords, so the term stays visible above its
        ' results.
        StringBlock.Send("<p align=""center"">" & component.LangText("Search", True) & " " & component.insTextbox("Keywords", "100", "200", component.Request("Keywords", True), "Textbox", "", "", "", "", "") & " ")
        StringBlock.Send(component.InsButton("Go", "javascript:document.frmSearchArticles.submit()", "", "", "", "", "") & "</p>")
        ' Adds this module's custom-field search inputs inside the same form so they submit with
        ' the keywords. PUB_Articles_Search applies the matching custom-field clauses to its
        ' query.
        StringBlock.Send(component.Custom_Fields_Search_Form(GetModuleID))
        StringBlock.Send(component.endForm())
    End If
    ' The trailing "&" is needed because PUB_Articles_Search appends "Keywords=..." directly to
    ' this prefix when it builds the page links.
    StringBlock.Send(PUB_Articles_Search("articles.aspx?DoAction=Search&"))
    Return StringBlock.HTMLsource
End Function
''' <summary>
''' Renders one article chosen by ArticleID. It runs the points check, counts the view and logs it,
''' then draws the header details, an optional rating form, the author's profile box and the full
''' text. Outside print mode it adds comments and dropdowns of other articles by the same author and
''' in the same category, and it ends with an optional rating graph.
''' </summary>
Public Function USR_Article_Display() As String
    'Declare variables
    Dim StringBlock As New StringBlock
    Dim lngPageID As Long = 0
    Dim iLayoutID As Short = 0
    Dim ilayoutAuth As Double = 0
    Dim objComments As New JalveTec.clsComments
    Dim ds_UserProfile As New DataSet
    Dim ds_Profile As New DataSet
    Dim strLog As String = ""
    Dim iVisits As Integer = 0
    Dim iStar As Integer = 0
    Dim iStars As Integer = 0
    Dim iStarResult As Integer = 0
    Dim iVote As Integer = 0
    Dim iRatings As Integer = 0
    Dim iRatingResult As Integer = 0
    Dim strProfileLink As String = ""
    Dim ds_Articles As DataSet
    Dim dr_ArticleRow As DataRow
    Dim dr_ArticleRow2 As DataRow
    Dim strPath As String
    'Retrieve Article information
    ds_Articles = New DataSet
    ' Loads the article with its upload file column and category name, but only when the category
    ' is linked to this module in CategoriesModules. The query has no Status condition, so the id
    ' and the module link alone pick the row.
    ds_Articles = control.ExecuteSQL(1, "SELECT AR.*," & component.Upload_SQL_Select("AR.ArticleID", GetModuleID, "1", "FileName", "") & ",CAT.CategoryName FROM Articles AS AR,Categories AS CAT WHERE AR.CatID=CAT.CatID AND CAT.CatID IN (SELECT CatID FROM CategoriesModules WHERE ModuleID='" & GetModuleID & "' AND CatID=CAT.CatID) AND AR.ArticleID='" & component.FixWord(component.Request("ArticleID", True)) & "'")
    'Check if there is record
    If ds_Articles.Tables(0).Rows.Count = 0 Then
        ' An unknown id, or an article whose category is not linked to this module, yields only
        ' error message 102. The view count, activity log and points check are all skipped.
        StringBlock.Send(component.Error_Show(102))
    Else
        'Check Points
        If component.Request("Posted", True) <> "Y" Then
            ' Skipped when Posted=Y, the flag PUB_Articles_Save adds after a public post. Without
            ' that flag, the author's redirect to their own new article would pass through the
            ' points check.
            component.Points_Check_Redirect(GetModuleID, "PostViewArticle")
        End If
        'Update Article Views
        control.ExecuteSQL(0, "UPDATE Articles SET Visits=Visits+1 WHERE ArticleID='" & component.FixWord(component.Request("ArticleID", True)) & "'")
        'Write Activity Log
        strLog = component.LangText("[[Username]] has viewed an article", True) & vbCrLf
        strLog = strLog & component.LangText("Headline: ~~" & component.openNull(ds_Articles.Tables(0).Rows(0)("Headline"), False) & "~~", True) & vbCrLf
        ' Logged under VIEWARTICLE, using the raw ArticleID from the request as the item id and
        ' the article's headline in the text.
        component.Activity_Write("VIEWARTICLE", strLog, GetModuleID, component.Request("ArticleID", True), "", "")
        'Check if the article has successfully posted
        If component.Request("Posted", True) = "Y" Then
            StringBlock.Send("<p class=""successMsg"">" & component.LangText("You have successfully posted an article.", True) & "</p>")
        End If
        'Draw Article Information
        StringBlock.Send("<h1 class=""ListingTitle"">" & component.openNull(ds_Articles.Tables(0).Rows(0)("Headline"), False) & "</h1>")
        StringBlock.Send("<table width=""100%"">")
        StringBlock.Send("<tr>")
        StringBlock.Send("<td width=""50%"" valign=""top"">")
        ' Free-text Author takes precedence over the member name. UserIDRead supplies the poster's
        ' name only when Author is empty, and nothing is written when both are empty.
        If component.openNull(ds_Articles.Tables(0).Rows(0)("Author"), False) <> "" Then
            StringBlock.Send(component.LangText("Author:", True) & " " & component.openNull(ds_Articles.Tables(0).Rows(0)("Author"), False) & "<br/>")
        ElseIf component.openNull(ds_Articles.Tables(0).Rows(0)("UserID"), False) <> "" Then
            StringBlock.Send(component.LangText("Posted By:", True) & " " & component.UserIDRead(component.openNull(ds_Articles.Tables(0).Rows(0)("UserID"), False)) & "<br/>")
        End If
        StringBlock.Send(component.LangText("Category:", True) & " " & component.openNull(ds_Articles.Tables(0).Rows(0)("CategoryName"), False) & "<br/>")
        ' Three cases. With both Source and Article_URL, the Source text links to the URL in a new
        ' window. Source alone is plain text, and a URL alone is linked using the URL itself as
        ' the text.
        If component.openNull(ds_Articles.Tables(0).Rows(0)("Source"), False) <> "" Then
            StringBlock.Send(component.LangText("Source:", True) & " ")
            If component.openNull(ds_Articles.Tables(0).Rows(0)("Article_URL"), False) <> "" Then
                StringBlock.Send(component.insHref(component.Get_URL(component.openNull(ds_Articles.Tables(0).Rows(0)("Article_URL"), False)), component.openNull(ds_Articles.Tables(0).Rows(0)("Source"), False), "_blank", False, "", "", "", "", "", True, "") & "<br/>")
            Else
                StringBlock.Send(component.openNull(ds_Articles.Tables(0).Rows(0)("Source"), False) & "<br/>")
            End If
        ElseIf component.openNull(ds_Articles.Tables(0).Rows(0)("Article_URL"), False) <> "" Then
            StringBlock.Send(component.insHref(component.Get_URL(component.openNull(ds_Articles.Tables(0).Rows(0)("Article_URL"), False)), component.Get_URL(component.openNull(ds_Articles.Tables(0).Rows(0)("Article_URL"), False)), "_blank", False, "", "", "", "", "", True, "") & "<br/>")
        End If
        ' Custom-field values are shown for this article, keyed by its owner UserID and the
        ' ArticleID under this module.
        StringBlock.Send(component.Custom_Fields_Display(component.openNull(ds_Articles.Tables(0).Rows(0)("UserID"), False), component.Request("ArticleID", True), GetModuleID))
        StringBlock.Send("</td>")
        StringBlock.Send("<td width=""50%"" align=""right"" valign=""top"">")
        ' Visits was read before the UPDATE above ran, so the number shown leaves out the current
        ' view. Values 0 and 1 use the singular "time"; 2 and above use the plural.
        If Val(component.openNull(ds_Articles.Tables(0).Rows(0)("Visits"), False)) > 1 Then
            StringBlock.Send(component.LangText("Viewed ~~" & component.openNull(ds_Articles.Tables(0).Rows(0)("Visits"), False) & "~~ times.", True) & "<br/>")
        Else
            StringBlock.Send(component.LangText("Viewed ~~" & component.openNull(ds_Articles.Tables(0).Rows(0)("Visits"), False) & "~~ time.", True) & "<br/>")
        End If
        'Check if  rating and comments feature is enabled
        If component.Setup(8, "CNRREnable") = "Yes" Then
            ' The star rating is shown whenever the CNRREnable setting is "Yes", whether or not
            ' this visitor may still vote.
            StringBlock.Send(component.LangText("Rated:", True) & " " & component.Rating_Stars(GetModuleID, component.Request("ArticleID", True)) & "<br/>")
            ' The rating form appears only when Rating_Check returns False for this article. It
            ' posts the ArticleID and CatID to rating.aspx.
            If component.Rating_Check(GetModuleID, component.Request("ArticleID", True)) = False Then
                StringBlock.Send(component.startForm("rating.aspx?DoAction=SaveRating", "frmRating", "post", False, "", ""))
                StringBlock.Send(component.insHidden("ArticleID", component.Request("ArticleID", True), ""))
                StringBlock.Send(component.insHidden("CatID", component.Request("CatID", True), ""))
                StringBlock.Send(component.LangText("Rate Article", True) & " ")
                'Draw Stars Drop Down
                StringBlock.Send(component.Rating_Dropdown(""))
                StringBlock.Send(" " & component.InsButton("Rate It", "javascript:document.frmRating.submit()", "", "", "", "", "") & "<br/>")
                StringBlock.Send(component.endForm())
            End If
        End If
        StringBlock.Send("</td>")
        StringBlock.Send("</tr>")
        StringBlock.Send("</table>")
        'Check if an article has an author held with a profile
        If component.openNull(ds_Articles.Tables(0).Rows(0)("UserID"), False) <> "" Then
            ' Finds the member's username and one approved, non-temporary upload with the given
            ' module and type values. The PortalID condition on the profile is added only when the
            ' PortalProfiles setting is not "Yes". If no matching upload row exists, no profile
            ' box is drawn, even for an existing member.
            ds_Profile = control.ExecuteSQL(1, "SELECT U.FileName,M.Username FROM Members AS M,Uploads AS U,Profiles AS P WHERE U.UserID=M.UserID AND M.UserID=P.UserID AND U.ModuleID='63' AND U.Approved='1' AND U.isTemp='0' AND U.pType='1' AND M.UserID='" & component.FixWord(component.openNull(ds_Articles.Tables(0).Rows(0)("UserID"), False)) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND P.PortalID='" & component.intPortalID & "'"))
            If ds_Profile.Tables(0).Rows.Count > 0 Then
                ' Both the picture and the username link to this member's ViewProfile page.
                strProfileLink = "profiles.aspx?DoAction=ViewProfile&UserID=" & component.openNull(ds_Articles.Tables(0).Rows(0)("UserID"), False)
                StringBlock.Send("<br/>")
                StringBlock.Send("<table width=""100%"" cellspacing=""10""><tr>")
                'Draw profile image
                If component.Setup(GetModuleID, "ArticleShowPic") = "Yes" Then
                    StringBlock.Send("<td valign=""top"">")
                    ' The profile picture is drawn only when ArticleShowPic is "Yes", taking the
                    ' file name from the first matching upload row.
                    StringBlock.Send(component.insHref(strProfileLink, component.LoadImage(component.openNull(ds_Profile.Tables(0).Rows(0)("FileName"), False), 63, 1, False, "", ""), "", False, "", "", "", "", "", True, ""))
                    StringBlock.Send("</td>")
                End If
                StringBlock.Send("<td width=""100%"" valign=""top"">")
                StringBlock.Send(component.insHref(strProfileLink, component.openNull(ds_Profile.Tables(0).Rows(0)("Username"), False), "", False, "", "", "", "", "", True, "") & "<br/>")
                ' When the article also has free-text Author, it is shown under the linked
                ' username.
                If component.openNull(ds_Articles.Tables(0).Rows(0)("Author"), False) <> "" Then
                    StringBlock.Send(component.openNull(ds_Articles.Tables(0).Rows(0)("Author"), False) & "<br/>")
                End If
                StringBlock.Send("</td></tr></table>")
            End If
            'Dispose object
            ds_Profile.Dispose()
        End If
        StringBlock.Send("<hr class=""HrLine""/>")
        StringBlock.Send("<br/>")
        'Draw Article's Full Article on the page
        StringBlock.Send(component.Upload_Image_Display(component.Request("ArticleID", True), GetModuleID, "", False, True))
        ' Full_Article is written out as stored, so markup saved with the article renders as HTML.
        StringBlock.Send(component.openNull(ds_Articles.Tables(0).Rows(0)("Full_Article"), False))
        StringBlock.Send("<br/><br/>")
        ' Same rule as the category list: any ArticleShowDate other than "No" shows the publish
        ' date.
        If component.Setup(GetModuleID, "ArticleShowDate") <> "No" Then
            StringBlock.Send(component.LangText("This article was published on:", True) & "<br/>")
            StringBlock.Send(component.Format_Date(component.openNull(ds_Articles.Tables(0).Rows(0)("Headline_Date"), False), 2, 1))
            StringBlock.Send("<br/><br/>")
        End If
        StringBlock.Send("<table width=""100%"">")
        'Comments Section
        'Check if page is for print mode or not
        strPath = LCase(Path.GetFileName(System.Web.HttpContext.Current.Request.PhysicalPath))
        If strPath <> "articles_print.aspx" Then
            StringBlock.Send("<tr>")
            StringBlock.Send("<td valign=""top"" width=""50%"">")
            'Check if the setup of comments and ratings are enabled
            If component.Setup(8, "CNRCEnable") = "Yes" Then
                StringBlock.Send("<br/>")
                ' Existing comments are shown when CNRCEnable is "Yes", keyed by this ArticleID
                ' and module.
                StringBlock.Send(objComments.PUB_Comments_View(component.Request("ArticleID", True), GetModuleID, False, ""))
                'Draw Comment button if the user is allowed to post comments
                If objComments.PUB_Comments_Check(GetModuleID, component.Request("ArticleID", True)) = False Then
                    StringBlock.Send(objComments.PUB_Comments_Post("comment.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ArticleID=" & clsEncoding.UrlEncode(component.Request("ArticleID", True)) & "&"))
                End If
            End If
            StringBlock.Send("</td>")
            StringBlock.Send("<td valign=""top"" align=""right"" width=""50%"">")
            'Another Articles from the same author
            ds_UserProfile = control.ExecuteSQL(1, "SELECT TOP " & Val(component.Setup(992, "RecPerAPage")) & " A.ArticleID,A.Headline,C.CatID FROM Articles as A,Categories as C WHERE A.CatID=C.CatID AND A.Author<>'' AND A.Author='" & component.FixWord(component.openNull(ds_Articles.Tables(0).Rows(0)("Author"), False)) & "' AND A.ArticleID <> '" & component.FixWord(component.Request("ArticleID", True)) & "' AND (C.Sharing='0' AND A.PortalID='" & component.intPortalID & "' OR C.Sharing='1' AND C.CatID IN (SELECT CatID FROM CategoriesPortals WHERE PortalID='" & component.intPortalID & "' AND CatID=C.CatID)) ORDER BY A.Headline_Date DESC")
            If ds_UserProfile.Tables(0).Rows.Count > 0 Then
                StringBlock.Send("<br/><br/>")
                StringBlock.Send("<b>" & component.LangText("Articles from This Author", True) & "</b><br/>")
                ' Choosing an option navigates to its value. The leading empty option lets the
                ' first real entry fire onchange when picked.
                StringBlock.Send("<select name=""Articles"" onchange=""window.location = this.options[this.selectedIndex].value"" class=""Dropdown"">")
                If ds_UserProfile.Tables(0).Rows.Count > 1 Then
                    ' Wording follows the count: more than one row gives "articles", exactly one
                    ' gives "article".
                    StringBlock.Send("<option value="""">----- " & component.LangText("Select from ~~" & ds_UserProfile.Tables(0).Rows.Count & "~~ other articles", True) & " -----</option>")
                Else
                    StringBlock.Send("<option value="""">----- " & component.LangText("Select from ~~" & ds_UserProfile.Tables(0).Rows.Count & "~~ other article", True) & " -----</option>")
                End If
                For Each dr_ArticleRow In ds_UserProfile.Tables(0).Rows
                    ' Headlines over 30 characters are cut to 30 and followed by " ..." (a
                    ' 45-character headline shows its first 30). Option values are HTML-encoded
                    ' because the URL contains "&".
                    StringBlock.Send("<option value=""" & clsEncoding.HTMLEncode("articles.aspx?DoAction=Display&ArticleID=" & component.openNull(dr_ArticleRow.Item("ArticleID"), False) & "&CatID=" & component.openNull(dr_ArticleRow.Item("CatID"), False) & "") & """>" & Left(component.openNull(dr_ArticleRow.Item("Headline"), False), 30) & IIf(Len(component.openNull(dr_ArticleRow.Item("Headline"), False)) > 30, " ...", "") & "</option>")
                Next
                StringBlock.Send("</select>")
            End If
            'Dispose object
            ds_UserProfile.Dispose()
            'Another Articles under this category
            ds_UserProfile = control.ExecuteSQL(1, "SELECT TOP " & Val(component.Setup(992, "RecPerAPage")) & " A.ArticleID,A.Headline,C.CatID FROM Articles as A,Categories as C WHERE A.CatID=C.CatID AND A.ArticleID <> '" & component.FixWord(component.Request("ArticleID", True)) & "' AND A.CatID='" & component.FixWord(component.Request("CatID", True)) & "' ORDER BY A.Headline_Date DESC")
            If ds_UserProfile.Tables(0).Rows.Count > 0 Then
                StringBlock.Send("<br/><br/>")
                StringBlock.Send("<b>" & component.LangText("Articles Under This Category", True) & "</b><br/>")
                StringBlock.Send("<select name=""Articles"" onchange=""window.location = this.options[this.selectedIndex].value"" class=""Dropdown"">")
                If ds_UserProfile.Tables(0).Rows.Count > 1 Then
                    StringBlock.Send("<option value="""">----- " & component.LangText("Select from ~~" & ds_UserProfile.Tables(0).Rows.Count & "~~ other articles", True) & " -----</option>")
                Else
                    StringBlock.Send("<option value="""">----- " & component.LangText("Select from ~~" & ds_UserProfile.Tables(0).Rows.Count & "~~ other article", True) & " -----</option>")
                End If
                For Each dr_ArticleRow2 In ds_UserProfile.Tables(0).Rows
                    StringBlock.Send("<option value=""" & clsEncoding.HTMLEncode("articles.aspx?DoAction=Display&ArticleID=" & component.openNull(dr_ArticleRow2.Item("ArticleID"), False) & "&CatID=" & component.openNull(dr_ArticleRow2.Item("CatID"), False) & "") & """>" & Left(component.openNull(dr_ArticleRow2.Item("Headline"), False), 30) & IIf(Len(component.openNull(dr_ArticleRow2.Item("Headline"), False)) > 30, " ...", "") & "</option>")
                Next
                StringBlock.Send("</select>")
            End If
            'Dispose object
            ds_UserProfile.Dispose()
            StringBlock.Send("</td>")
            StringBlock.Send("</tr>")
        End If
        'Rating Graph
        If component.Setup(8, "CNRREnable") = "Yes" And component.Setup(8, "RGraphEnable") = "Yes" Then
            StringBlock.Send("<tr><td colspan=""2"">")
            ' The rating graph needs both CNRREnable and RGraphEnable set to "Yes". It sits
            ' outside the print-mode check, so print pages show it too.
            StringBlock.Send("<br/>" & component.Rating_Graph(GetModuleID, component.Request("ArticleID", True)))
            StringBlock.Send("</td></tr>")
        End If
        StringBlock.Send("</table>")
    End If
    'Dispose object
    ds_Articles.Dispose()
    ' When the article was not found, only the error message is returned, since everything else
    ' was inside the Else branch.
    Return StringBlock.HTMLsource
End Function
''' <summary>
''' Saves the submitted article form through clsLayout, logs an add or edit, writes the ISAPI record
''' for admin saves, and redirects. Nothing after the redirect call is expected to run in the
''' request.
''' </summary>
Public Sub PUB_Articles_Save(ByVal fromAdmin As Boolean)
    'Declare variables
    Dim objLayoutComponent As New clsLayout
    Dim sArticleID As String = ""
    Dim sActivityLog As String = ""
    ' For public saves, returns without logging, saving or redirecting when Record_Owned_By_Other
    ' reports the ArticleID as someone else's. Admin saves skip this check.
    If fromAdmin = False AndAlso component.Record_Owned_By_Other("Articles", "ArticleID", component.Request("ArticleID", True)) Then Exit Sub
    'Check if the page is on update mode or add mode and write activity log accordingly
    If component.Request("NewRec", True) <> "Y" Then
        sArticleID = component.Request("ArticleID", True)
        sActivityLog = component.LangText("Article successfully edited", True) & vbCrLf
        component.Activity_Write("EDITARTICLE", sActivityLog, GetModuleID, sArticleID, "", "")
    Else
        If component.Request("ArticleID", True) <> "" Then
            sArticleID = component.Request("ArticleID", True)
        Else
            ' A new record without a supplied ArticleID takes a fresh id from
            ' modIdentity.GetIdentity. That same id is then used for the log, the save, the ISAPI
            ' record and the redirect.
            sArticleID = modIdentity.GetIdentity()
        End If
        sActivityLog = component.LangText("Article successfully posted", True) & vbCrLf
        component.Activity_Write("ADDARTICLE", sActivityLog, GetModuleID, sArticleID, "", "")
    End If
    'Save Record
    objLayoutComponent.modLayout_saveForm(GetModuleID, sArticleID, fromAdmin)
    'Write ISAPI Path Record
    If fromAdmin = True Then
        ' Only admin saves write the ISAPI path record for the article.
        component.ISAPI_Save_Record(GetModuleID, sArticleID, 0, 0)
    End If
    'Redirect
    If fromAdmin = True Then
        ' Admin saves return to the edit form of the saved article on the same portal.
        component.Redirect("/cwadmin/admarticles.aspx?DoAction=ModifyArticle&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ArticleID=" & clsEncoding.UrlEncode(sArticleID) & "&PortalID=" & component.intPortalID)
    Else
        ' Public saves land on the article page with Posted=Y. USR_Article_Display uses that flag
        ' to show the success message and skip the points check.
        component.Redirect("articles.aspx?DoAction=Display&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ArticleID=" & clsEncoding.UrlEncode(sArticleID) & "&Posted=Y")
    End If
End Sub
Public Function USR_Articles_Waiting_Approval() As String
    ' Fixed notice with no data access, returned as a paragraph styled SuccessMsg.
    Return "<p class=""SuccessMsg"">" & component.LangText("The article that you have just posted is waiting for approval.", True) & "</p>"
End Function
''' <summary>
''' * ADMIN FUNCTION *
''' </summary>
''' <returns></returns>
''' <remarks></remarks>
Public Function ADM_Articles_Manage() As String
    'Declare variables
    Dim StringBlock As New StringBlock
    Dim strArticleLink As String = ""
    Dim iPage As Integer = 0
    Dim iStartRow As Integer = 0
    Dim iRowsPerPage As Integer = 0
    Dim iEndRow As Integer = 0
    Dim i As Integer = 0
    Dim iMaxPages As Integer = 0
    Dim iCountPerPage As Integer = 0
    Dim iTotalRecords As Integer = 0
    Dim lngPublished As Long = 0
    Dim lngArchive As Long = 0
    Dim ds_Articles As DataSet
    Dim moduleFilter As String = ""
    Dim strSQL As String = ""
    Dim alDropdown As New ArrayList
    Dim alTarget As New ArrayList
    'Drop Down Setup
    moduleFilter = component.Filter_Where_Clause(GetModuleID, False, "Mod.")
    StringBlock.Send(component.Filter_Effect(GetModuleID))
    'Retrieve Published Articles Count
    ds_Articles = New DataSet
    ' Published means Status '1'; the second count below takes every other value.
    ' Category_SQL_Manage_Select builds the remaining clause around the given condition.
    strSQL = "SELECT Mod.ArticleID FROM Articles AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(moduleFilter & " AND Mod.Status='1'")
    ds_Articles = control.ExecuteSQL(1, strSQL)
    lngPublished = ds_Articles.Tables(0).Rows.Count
    ds_Articles.Dispose()
    'Retrieve Unpublished Articles Count
    strSQL = "SELECT Mod.ArticleID FROM Articles AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(moduleFilter & " AND Mod.Status <> '1'")
    ds_Articles = control.ExecuteSQL(1, strSQL)
    lngArchive = ds_Articles.Tables(0).Rows.Count
    ds_Articles.Dispose()
    'Retrieve Articles Information
    strSQL = "SELECT Mod.* FROM Articles AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(moduleFilter) & " ORDER BY Mod.Headline_Date DESC"
    ds_Articles = control.ExecuteSQL(1, strSQL)
    'Check if there is record
    If ds_Articles.Tables(0).Rows.Count = 0 Then
        ' Shown when the filtered set is empty, in which case the filter inputs, bulk actions and
        ' page list are not drawn.
        StringBlock.Send("<p class=""errorMsg"">" & component.LangText("No articles have been added.", True) & "</p>")
    Else
        StringBlock.Send(component.startForm("/cwadmin/admarticles.aspx?PortalID=" & component.intPortalID, "frmArticles", "post", False, "", ""))
        StringBlock.Send(component.Filter_Inputs(GetModuleID))
        'Drop Down List
        alDropdown.Add("Delete articles")
        ' Labels in alDropdown and DoAction values in alTarget are paired by position, so entries
        ' must be added to both lists in the same order. ADM_Articles_Approve tests for
        ' ApproveArticles and treats any other value it receives as unapprove.
        alTarget.Add("DeleteArticles")
        alDropdown.Add("Approve articles")
        alTarget.Add("ApproveArticles")
        alDropdown.Add("Unapprove articles")
        alTarget.Add("UnapproveArticles")
        alDropdown.Add("Copy to category")
        alTarget.Add("CopyCategory")
        alDropdown.Add("Move to category")
        alTarget.Add("MoveCategory")
        StringBlock.Send(component.drawFilterTable(alDropdown, alTarget, "frmArticles", True, "DoAction"))
        'Draw the table
        StringBlock.Send(component.startTable(GetModuleID))
        StringBlock.Send(component.drawTitleBar("Manage Articles", "5", "", True, "", True))
        StringBlock.Send(component.startRow(0, "", ""))
        ' The header checkbox calls checkAll on the form. Each data row's checkbox is named
        ' ArticleID, so the checked ids arrive together for ADM_Articles_Approve to split on
        ' commas.
        StringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);"""), True, "", 0, "", "", "", "", True, "", "", ""))
        StringBlock.Send(component.drawColumn(2, 0, "Date Posted", True, "", 0, "", "", "", "", True, "", "", ""))
        StringBlock.Send(component.drawColumn(3, 0, "Headline", True, "", 0, "", "", "", "", True, "", "", ""))
        StringBlock.Send(component.drawColumn(4, 0, "Author", True, "", 0, "", "", "", "", True, "", "", ""))
        StringBlock.Send(component.drawColumn(5, 0, "Status", True, "", 0, "", "", "", "", True, "", "", ""))
        StringBlock.Send(component.endRow())
        iPage = CInt(Val(component.Request("Page", True)))
        iRowsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        iTotalRecords = ds_Articles.Tables(0).Rows.Count
        If iRowsPerPage <> 0 Then iMaxPages = CInt(iTotalRecords / iRowsPerPage)
        If iTotalRecords Mod 20 Then iMaxPages = iMaxPages
        If iPage <= 1 Then
            iStartRow = 0
            iPage = 1
        Else
            ' Same paging as the category list: page n starts at (n-1)*RecPerAPage, e.g. row 10
            ' for page 2 with RecPerAPage 10.
            iStartRow = iPage * iRowsPerPage - iRowsPerPage + iPage - 1
        End If
        iEndRow = iStartRow + iRowsPerPage
        ' Clamps the end to the last row. A total exactly equal to iEndRow is left to the Exit For
        ' guard inside the loop.
        If iTotalRecords < iEndRow Then iEndRow = iTotalRecords - 1
        ' The row index starts at 1 and is raised before each row, so the first data row passes 2
        ' to startRow and drawColumn while the header row passes 0.
        iCountPerPage = 1
        For i = iStartRow To iEndRow
            If ds_Articles.Tables(0).Rows.Count = i Then
                Exit For
            End If
            iCountPerPage = iCountPerPage + 1
            'Create URL
            strArticleLink = "/cwadmin/admarticles.aspx?DoAction=ModifyArticle&ArticleID=" & component.openNull(ds_Articles.Tables(0).Rows(i)("ArticleID"), False) & "&CatID=" & component.openNull(ds_Articles.Tables(0).Rows(i)("CatID"), False) & component.Filter_QueryString(GetModuleID, True) & "&PortalID=" & component.intPortalID
            'Draw table row with Article information
            StringBlock.Send(component.startRow(iCountPerPage, "", ""))
            StringBlock.Send(component.drawColumn(1, iCountPerPage, component.insCheckbox("ArticleID", component.openNull(ds_Articles.Tables(0).Rows(i)("ArticleID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
            StringBlock.Send(component.drawColumn(2, iCountPerPage, component.Format_Date(component.openNull(ds_Articles.Tables(0).Rows(i)("Headline_Date"), False), 1, 1), False, "", 0, strArticleLink, "", "", "", True, "", "", ""))
            StringBlock.Send(component.drawColumn(3, iCountPerPage, component.openNull(ds_Articles.Tables(0).Rows(i)("Headline"), False), False, "", 0, strArticleLink, "", "", "", True, "", "", ""))
            StringBlock.Send(component.drawColumn(4, iCountPerPage, component.openNull(ds_Articles.Tables(0).Rows(i)("Author"), False), False, "", 0, strArticleLink, "", "", "", True, "", "", ""))
            ' Status is read through Val, so a blank or non-numeric value becomes 0 and shows as
            ' Pending.
            StringBlock.Send(component.drawColumn(5, iCountPerPage, PUB_Articles_Status_Read(CInt(Val(component.openNull(ds_Articles.Tables(0).Rows(i)("Status"), False)))), False, "", 0, strArticleLink, "", "", "", True, "", "", ""))
            StringBlock.Send(component.endRow())
        Next
        'Close Table
        StringBlock.Send(component.endTable())
        StringBlock.Send(component.endForm())
        'Draw the page list
        StringBlock.Send(component.PageList(iTotalRecords, iRowsPerPage, iPage, "/cwadmin/admarticles.aspx?PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&", ""))
    End If
    'Dispose object
    ds_Articles.Dispose()
    Return StringBlock.HTMLsource
End Function
''' <summary>
''' Maps Status codes to translated labels: 1 Published, 0 Pending, 2 Archived, 3 Expired. Any other
''' code, negatives included, also reads as Pending.
''' </summary>
Public Function PUB_Articles_Status_Read(ByVal iStatus As Integer) As String
    Select Case iStatus
        Case 1
            Return component.LangText("Published", True)
        Case 0
            Return component.LangText("Pending", True)
        Case 2
            Return component.LangText("Archived", True)
        Case 3
            Return component.LangText("Expired", True)
        Case Else
            Return component.LangText("Pending", True)
    End Select
End Function
''' <summary>
''' For each comma-separated ArticleID, sets Status to '1' when DoAction is ApproveArticles and to
''' '0' for any other DoAction. A '0' reads back as Pending in PUB_Articles_Status_Read.
''' </summary>
Public Sub ADM_Articles_Approve()
    'Declare variables
    Dim sArticleID() As String = Nothing
    Dim ds_Articles As New DataSet
    Dim arrayCounter As Integer = 0
    ' Split on an empty ArticleID still returns one empty element, so one UPDATE runs with an
    ' empty id.
    sArticleID = Split(component.Request("ArticleID", True), ",")
    For arrayCounter = 0 To UBound(sArticleID)
        'Check if articles will be approve or archive
        If component.Request("DoAction", True) = "ApproveArticles" Then
            control.ExecuteSQL(0, "UPDATE Articles Set Status='1' WHERE ArticleID='" & component.FixWord(sArticleID(arrayCounter)) & "'")
        Else
            control.ExecuteSQL(0, "UPDATE Articles Set Status='0' WHERE ArticleID='" & component.FixWord(sArticleID(arrayCounter)) & "'")
        End If
    Next
End Sub
''' <summary>
''' Draws a table of the newest articles, or returns an empty string unless ArticlesEnable is
''' exactly "Enable". intTop both limits the rows through Data_Table_Reader and appears in the title
''' text. The title bar links to the articles RSS action.
''' </summary>
Public Function PUB_Articles_Newest(ByRef intTop As Long, ByVal fromHome As Boolean) As String
     'Declare variables
     Dim StringBlock As New StringBlock
     Dim iPage As Integer = 0
     ' Column count handed to drawTitleBar. It is 2 for Headline and Summary and is raised to 3
     ' when the Date column is drawn, matching the header columns below.
     Dim lngTop As String = "2"
     Dim strShowDate As String = component.Setup(GetModuleID, "ArticleShowDate")
     Dim strArticleLink As String = ""
     Dim ds_Articles As DataSet
     Dim dr_ArticleRow As DataRow
     'Check if the articles is enable
     If component.Setup(GetModuleID, "ArticlesEnable") = "Enable" Then
         'Create Table
         ds_Articles = New DataSet
         ' Data_Table_Reader supplies the SELECT for the newest intTop articles. The loop needs
         ' ISAPIURL, ArticleID, CatID, Headline, Summary and Headline_Date from its rows.
         ds_Articles = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Articles, intTop, "", ""))
         If ds_Articles.Tables(0).Rows.Count > 0 Then
             'Check if article's date is shown
             If component.Setup(GetModuleID, "ArticleShowDate") <> "No" Then
                 lngTop = "3"
             End If
             StringBlock.Send(component.startTable(GetModuleID))
             StringBlock.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Articles", lngTop, "rss.aspx?DoAction=Articles", True, "", True))
             StringBlock.Send(component.startRow(0, "", ""))
             StringBlock.Send(component.drawColumn(1, 0, "Headline", True, "", 0, "", "", "", "", True, "", "", ""))
             StringBlock.Send(component.drawColumn(2, 0, "Summary", True, "", 0, "", "", "", "", True, "", "", ""))
             If strShowDate <> "No" Then
                 StringBlock.Send(component.drawColumn(3, 0, "Date", True, "", 0, "", "", "", "", True, "", "", ""))
             End If
             StringBlock.Send(component.endRow())
             For Each dr_ArticleRow In ds_Articles.Tables(0).Rows
                 ' iPage here is a 1-based row counter handed to drawColumn, not a page number.
                 ' startRow still receives 0 for every row.
                 iPage = iPage + 1
                 If component.openNull(dr_ArticleRow.Item("ISAPIURL"), False) <> "" Then
                     strArticleLink = component.sPortalISAPI & component.openNull(dr_ArticleRow.Item("ISAPIURL"), False) & ".aspx"
                 Else
                     strArticleLink = "articles.aspx?DoAction=Display&ArticleID=" & component.openNull(dr_ArticleRow.Item("ArticleID"), False) & "&CatID=" & _
                     component.openNull(dr_ArticleRow.Item("CatID"), False)
                 End If
                 'Draw table row with articles information
                 StringBlock.Send(component.startRow(0, "", ""))
                 StringBlock.Send(component.drawColumn(1, iPage, component.insHref(strArticleLink, component.openNull(dr_ArticleRow.Item("Headline"), False), "", False, "", "", "", "", "", True, ""), False, "", 0, "", "", "", "", True, "", "", ""))
                 StringBlock.Send(component.drawColumn(2, iPage, component.openNull(dr_ArticleRow.Item("Summary"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                 If strShowDate <> "No" Then
                     StringBlock.Send(component.drawColumn(3, iPage, component.Format_Date(component.openNull(dr_ArticleRow.Item("Headline_Date"), False), 1, 1), False, "", 0, "", "", "", "", True, "", "", ""))
                 End If
                 StringBlock.Send(component.endRow())
             Next
             StringBlock.Send(component.endTable())
             'Draw the Read More link
             If fromHome Then
                 ' The "Read More" link to articles.aspx is added only when fromHome is True.
                 StringBlock.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("articles.aspx", "Read More", "", True, "", "", "", "", "", True, "") & "</div>")
             End If
         End If
         'Dispose object
         ds_Articles.Dispose()
     End If
     Return StringBlock.HTMLsource
End Function
''' <summary>
''' Compact variant of the newest list: each article is a headline link followed by its date in
''' brackets and a line break. The date is always shown, whatever ArticleShowDate says, and the
''' block is empty unless ArticlesEnable is "Enable".
''' </summary>
Public Function PUB_Articles_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean) As String
    'Declare variables
    Dim StringBlock As New StringBlock
    Dim strArticleLink As String = ""
    Dim ds_Articles As DataSet
    Dim dr_ArticleRow As DataRow
    'Check if the articles is enable
    If component.Setup(GetModuleID, "ArticlesEnable") = "Enable" Then
        ds_Articles = New DataSet
        ' Uses the same Data_Table_Reader call as PUB_Articles_Newest, so both blocks list the
        ' same intTop articles.
        ds_Articles = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Articles, intTop, "", ""))
        If ds_Articles.Tables(0).Rows.Count > 0 Then
            For Each dr_ArticleRow In ds_Articles.Tables(0).Rows
                'Create URL
                If component.openNull(dr_ArticleRow.Item("ISAPIURL"), False) <> "" Then
                    strArticleLink = component.sPortalISAPI & component.openNull(dr_ArticleRow.Item("ISAPIURL"), False) & ".aspx"
                Else
                    strArticleLink = "articles.aspx?DoAction=Display&ArticleID=" & component.openNull(dr_ArticleRow.Item("ArticleID"), False) & "&CatID=" & component.openNull(dr_ArticleRow.Item("CatID"), False)
                End If
                'Draw articles headline
                StringBlock.Send(component.insHref(strArticleLink, component.openNull(dr_ArticleRow.Item("Headline"), False), "", False, "NewestSimple", "", "", "", "", True, "") & " (" & component.Format_Date(component.openNull(dr_ArticleRow.Item("Headline_Date"), False), 1, 1) & ")" & "<br/>")
            Next
            If fromHome Then
                ' The "Read More" link uses the topmore class and appears only when fromHome is
                ' True.
                StringBlock.Send(component.insHref("articles.aspx", "Read More", "", True, "topmore", "", "", "", "", True, ""))
            End If
        End If
        'Dispose object
        ds_Articles.Dispose()
    End If
    Return StringBlock.HTMLsource
End Function
''' <summary>
''' Lists one page of published articles that match Keywords or a UserID, each with a headline link,
''' summary, full URL and visit count, followed by a page list. strPageName must end with "?" or
''' "&amp;", because "Keywords=" is appended straight onto it.
''' </summary>
Public Function PUB_Articles_Search(ByVal strPageName As String) As String
    'Declare variables
    Dim StringBlock As New StringBlock
    Dim i As Integer = 0
    Dim intCounter As Integer = 0
    Dim intFound As Integer = 0
    Dim iPage As Integer = 0
    Dim iRowsPerPage As Integer = 0
    Dim iMaxPages As Integer = 0
    Dim iStartRow As Integer = 0
    Dim iEndRow As Integer = 0
    Dim iTotalRecords As Integer = 0
    Dim strArticleLink As String = ""
    Dim ds_Results As DataSet
    Dim strOwner As String = ""
    Dim strSQLQuery As String = ""
    ' Nothing is rendered unless Keywords or UserID is present. When both are given only Keywords
    ' filters the query, though the page links carry both.
    If component.Request("Keywords", True) <> "" Or component.Request("UserID", True) <> "" Then
        If component.Request("Keywords", True) <> "" Then
            ' Keywords match as a substring anywhere in Headline, Author, Summary or the poster's
            ' Username. Each copy passes through FixWord before going into its LIKE pattern.
            strSQLQuery = " AND (ART.Headline LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR ART.Author LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR ART.Summary LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR M.Username LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%')"
        Else
            ' With no keywords, the list holds the published articles whose UserID equals the
            ' given member id.
            strSQLQuery = " AND ART.UserID='" & component.FixWord(component.Request("UserID", True)) & "'"
        End If
        ds_Results = New DataSet
        ' The join to Members on UserID leaves out articles without a matching member row. For
        ' unshared categories the article must be on this portal and the category listed for it;
        ' for shared categories the listing must be for this portal or PortalID -1. Only status
        ' '1' rows appear, newest first, further narrowed by the custom-field clauses.
        ds_Results = control.ExecuteSQL(1, "SELECT ART.ArticleID,ART.CatID,ART.Summary,ART.Headline,ART.Visits FROM Articles AS ART,Categories AS CAT,Members AS M" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE ART.CatID=CAT.CatID AND ART.UserID=M.UserID AND ART.Status='1' AND (CAT.Sharing='0' AND ART.PortalID='" & component.intPortalID & "' AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE PortalID='" & component.intPortalID & "' AND CatID=CAT.CatID) OR (CAT.Sharing='1' AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID)))" & strSQLQuery & component.Custom_Fields_Where_Clause(GetModuleID, "ART.ArticleID", "") & " ORDER BY ART.Headline_Date DESC")
        'Get Page ID
        iPage = CInt(Val(component.Request("Page", True)))
        'Get Rows Per Page
        iRowsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        'Take the row count
        iTotalRecords = ds_Results.Tables(0).Rows.Count
        'Divide the rows by the rows per page
        If iRowsPerPage <> 0 Then iMaxPages = CInt(iTotalRecords / iRowsPerPage)
        If iTotalRecords Mod 20 Then iMaxPages = iMaxPages
        If iPage <= 1 Then
            iStartRow = 0
            iPage = 1
        Else
            ' Same paging scheme as the category list: the start row is (page-1)*RecPerAPage.
            iStartRow = iPage * iRowsPerPage - iRowsPerPage + iPage - 1
        End If
        iEndRow = iStartRow + iRowsPerPage
        ' Uses <= here, so a total equal to iEndRow is clamped as well. With RecPerAPage 10 on
        ' page 2, 19 rows give an end of 18, while 20 rows leave the end at 19.
        If iTotalRecords <= iEndRow Then iEndRow = iTotalRecords - 1
        'Create a list of Articles
        If ds_Results.Tables(0).Rows.Count > 0 Then
            ' The header shows 1-based bounds, so 15 results with RecPerAPage 10 read "11 - 15 of
            ' about 15" on page 2.
            StringBlock.Send("<div style=""width:100%"" class=""TableTitle"">" & component.LangText("Search Results", True) & " " & iStartRow + 1 & " - " & iEndRow + 1 & " " & component.LangText("of about", True) & " " & iTotalRecords & "</div>" & "<br/>")
            For i = iStartRow To iEndRow
                If ds_Results.Tables(0).Rows.Count = i Then
                    Exit For
                End If
                strArticleLink = "articles.aspx?DoAction=Display&ArticleID=" & component.openNull(ds_Results.Tables(0).Rows(i)("ArticleID"), False) & "&CatID=" & component.openNull(ds_Results.Tables(0).Rows(i)("CatID"), False)
                'Draw search information
                StringBlock.Send("<b>" & component.insHref(strArticleLink, component.openNull(ds_Results.Tables(0).Rows(i)("Headline"), False), "", False, "SearchTitle", "", "", "", "", True, "") & "</b><br/>")
                ' An empty Summary is replaced by the translated "(No Description Available)"
                ' text.
                If component.openNull(ds_Results.Tables(0).Rows(i)("Summary"), False) <> "" Then
                    StringBlock.Send(component.openNull(ds_Results.Tables(0).Rows(i)("Summary"), False) & "<br/>")
                Else
                    StringBlock.Send(component.LangText("(No Description Available)", True) & "<br/>")
                End If
                ' The shown address is the site domain joined to the relative link and passed
                ' through FormatHref, while the href itself stays relative.
                StringBlock.Send(component.insHref(strArticleLink, component.FormatHref(component.GetSiteDomain() & strArticleLink), "", False, "SearchURL", "", "", "", "", True, "") & "<br/>")
                ' Visits goes through Val, so a blank value shows as 0.
                StringBlock.Send("<span class=""SearchVisits"">" & component.LangText("Visits:", True) & " " & Val(component.openNull(ds_Results.Tables(0).Rows(i)("Visits"), False)) & "</span>")
                StringBlock.Send("<br/><br/>")
                intFound = intFound + 1
            Next
            'Draw the Page List
            StringBlock.Send(component.PageList(iTotalRecords, iRowsPerPage, iPage, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&", ""))
        Else
            ' Shown only when criteria were given but no row matched; with no criteria the method
            ' returns an empty string.
            StringBlock.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.", True) & "</p>")
        End If
        'Dispose object
        ds_Results.Dispose()
    End If
    Return StringBlock.HTMLsource
End Function
''' <summary>
''' Overwrites every editable article field with the submitted form values (CatID, PortalID, date,
''' author, headline, summary, full text, URL, source and meta fields) and forces Status to '1'. It
''' then marks the uploads keyed by the same id as approved. A field absent from the request is
''' written with whatever Request returns for it.
''' </summary>
Public Sub PUB_Articles_Approve(ByVal sArticleID As String)
    ' Headline_Date passes through Format_Date with format 6 instead of FixWord; every other
    ' value, the id included, passes through FixWord.
    control.ExecuteSQL(0, "UPDATE Articles SET CatID='" & component.FixWord(component.Request("CatID", True)) & "', PortalID='" & component.FixWord(component.Request("PORTALID", True)) & "', Headline_Date='" & component.Format_Date(component.Request("HEADLINE_DATE", True), 6, 0) & "', Author='" & component.FixWord(component.Request("AUTHOR", True)) & "', Headline='" & component.FixWord(component.Request("HEADLINE", True)) & "', Summary='" & component.FixWord(component.Request("SUMMARY", True)) & "', Full_Article='" & component.FixWord(component.Request("FULL_ARTICLE", True)) & "', Article_URL='" & component.FixWord(component.Request("ARTICLE_URL", True)) & "', Source='" & component.FixWord(component.Request("SOURCE", True)) & "', Meta_Description='" & component.FixWord(component.Request("META_DESCRIPTION", True)) & "', Meta_Keywords='" & component.FixWord(component.Request("META_KEYWORDS", True)) & "', Status='1' WHERE ArticleID='" & component.FixWord(sArticleID) & "'")
    ' Uploads are matched on their Unique column against the article id, so files attached to the
    ' article are approved along with it.
    control.ExecuteSQL(0, "UPDATE Uploads SET Approved='1' WHERE Unique='" & component.FixWord(sArticleID) & "'")
End Sub
''' <summary>
''' Lists the headlines of the articles named in the requested article's Related_Articles column,
''' one per line. The "Add Article" javascript link is added whether or not any were found.
''' </summary>
Public Function PUB_Articles_Related() As String
    'Declare variables
    Dim StringBlock As New StringBlock
    Dim sRelatedArticles() As String = Nothing
    Dim i As Integer
    Dim ds_RelatedArticles As New DataSet
    Dim ds_Articles As New DataSet
    'Retrieve related articles
    ds_RelatedArticles = control.ExecuteSQL(1, "SELECT Related_Articles FROM Articles WHERE ArticleID='" & component.FixWord(component.Request("ArticleID", True)) & "'")
    'Check if there is record
    If ds_RelatedArticles.Tables(0).Rows.Count = 0 Then
        ' Reached only when the requested ArticleID itself has no row; an article with an empty
        ' list still goes through the loop.
        StringBlock.Send(component.LangText("No related articles selected", True))
    Else
        ' Related_Articles is a comma-separated id list. An empty value splits into one empty id,
        ' which is looked up like any other.
        sRelatedArticles = Split(component.openNull(ds_RelatedArticles.Tables(0).Rows(0)("Related_Articles"), False), ",")
        'Loop through the records
        For i = 0 To UBound(sRelatedArticles)
            ' Runs one query per related id. Ids with no matching article add nothing to the
            ' output and produce no message.
            ds_Articles = control.ExecuteSQL(1, "SELECT Headline FROM Articles WHERE ArticleID='" & component.FixWord(sRelatedArticles(i)) & "'")
            If ds_Articles.Tables(0).Rows.Count > 0 Then
                'Draw related articles
                StringBlock.Send(component.openNull(ds_Articles.Tables(0).Rows(0)("Headline"), False) & "<br/>")
            End If
            'Dispose object
            ds_Articles.Dispose()
        Next
    End If
    ds_RelatedArticles.Dispose()
    'Draw button
    StringBlock.Send(component.insHref("javascript:addRelatedArticle()", "Add Article", "", True, "", "", "", "", "", True, ""))
    Return StringBlock.HTMLsource
End Function
''' <summary>
''' Draws the admin picker for choosing a related article. It shows a keyword search form and a
''' paged table of matching articles whose rows call applyArticle in the browser with the chosen id,
''' headline and author.
''' </summary>
Public Function PUB_Articles_Related_Select() As String
    'Declare variables
    Dim StringBlock As New StringBlock
    Dim i As Integer = 0
    Dim intCounter As Integer = 0
    Dim intFound As Integer = 0
    Dim iPage As Integer = 0
    Dim iRowsPerPage As Integer = 0
    Dim iMaxPages As Integer = 0
    Dim iStartRow As Integer = 0
    Dim iEndRow As Integer = 0
    Dim iTotalRecords As Integer = 0
    Dim strArticleVal As String = ""
    Dim ds_Results As DataSet
    Dim strKeywordSQL As String = ""
    'Draw table
    StringBlock.Send("<script src=""/scripts/other/articles.js"" type=""text/javascript"" language=""JavaScript""></script>")
    StringBlock.Send("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
    StringBlock.Send("<tr class=""TableTitle"">")
    StringBlock.Send("<td>" & component.LangText("Select Article", True) & "</td>")
    ' The close icon empties the element with id filterDropdown in the parent document.
    StringBlock.Send("<td align=""right""><img align=""absmiddle"" style=""cursor:Pointer"" src=""" & component.GetDirValue("ImageDir", True) & "admin/close.gif"" onclick=""parent.document.getElementById('filterDropdown').innerHTML=''""></td>")
    StringBlock.Send("</tr>")
    StringBlock.Send("</table>")
    StringBlock.Send("<br/>")
    ' The search form posts back to the SelectArticle action with the current PortalID, and that
    ' request redraws this picker.
    StringBlock.Send(component.startForm("/cwadmin/admarticles.aspx?DoAction=SelectArticle&PortalID=" & component.intPortalID, "frmSearch", "post", False, "", ""))
    'Hidden input to control the position of the page
    StringBlock.Send(component.insHidden("TopMenu", "False", ""))
    StringBlock.Send(component.LangText("Enter Keywords", True) & " ")
    StringBlock.Send(component.insTextbox("Keywords", "150", "100", "", "Textbox", "", "", "", "", "") & " " & component.InsButton("Search", "javascript:document.frmSearch.submit()", "", "", "", "", "") & "<br/>")
    StringBlock.Send(component.endForm())
    If component.Request("Keywords", True) <> "" Then
        ' Keywords match Summary, Headline or Author substrings. With no keywords every article is
        ' listed, ordered by headline, with no status or portal condition.
        strKeywordSQL = " AND (Summary LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR Headline LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR Author LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%')"
    End If
    ds_Results = New DataSet
    ds_Results = control.ExecuteSQL(1, "SELECT ART.ArticleID,ART.Headline,ART.Author FROM Articles AS ART,Categories AS CAT WHERE ART.CatID=CAT.CatID" & strKeywordSQL & " ORDER BY Headline")
    'Check if there is record
    If ds_Results.Tables(0).Rows.Count = 0 Then
        StringBlock.Send("<p class=""errorMsg"">" & component.LangText("No articles have been added.", True) & "</p>")
    Else
        StringBlock.Send(component.startTable(GetModuleID))
        StringBlock.Send(component.startRow(0, "", ""))
        StringBlock.Send(component.drawColumn(1, 0, "Headline", True, "", 0, "", "", "", "", True, "", "", ""))
        StringBlock.Send(component.drawColumn(2, 0, "Author", True, "", 0, "", "", "", "", True, "", "", ""))
        StringBlock.Send(component.endRow())
        'Get Page ID
        iPage = CInt(Val(component.Request("Page", True)))
        'Get Rows Per Page
        iRowsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        'Take the row count
        iTotalRecords = ds_Results.Tables(0).Rows.Count
        'Divide the rows by the rows per page
        If iRowsPerPage <> 0 Then iMaxPages = CInt(iTotalRecords / iRowsPerPage)
        If iTotalRecords Mod 20 Then iMaxPages = iMaxPages
        If iPage <= 1 Then
            iStartRow = 0
            iPage = 1
        Else
            iStartRow = iPage * iRowsPerPage - iRowsPerPage + iPage - 1
        End If
        iEndRow = iStartRow + iRowsPerPage
        If iTotalRecords < iEndRow Then iEndRow = iTotalRecords - 1
        'Create a list of Articles
        intCounter = 1
        For i = iStartRow To iEndRow
            If ds_Results.Tables(0).Rows.Count = i Then
                Exit For
            End If
            intCounter = intCounter + 1
            'Create JavaScript
            strArticleVal = "javascript:applyArticle('" & component.openNull(ds_Results.Tables(0).Rows(i)("ArticleID"), False) & "',unescape('" & clsEncoding.EscQuotes(component.openNull(ds_Results.Tables(0).Rows(i)("Headline"), False)) & "'),unescape('" & clsEncoding.EscQuotes(component.openNull(ds_Results.Tables(0).Rows(i)("Author"), False)) & "'))"
            'Draw search information
            StringBlock.Send(component.startRow(intCounter, "", ""))
            StringBlock.Send(component.drawColumn(1, intCounter, component.openNull(ds_Results.Tables(0).Rows(i)("Headline"), False), False, "", 0, strArticleVal, "", "", "", True, "", "", ""))
            StringBlock.Send(component.drawColumn(2, intCounter, component.openNull(ds_Results.Tables(0).Rows(i)("Author"), False), False, "", 0, strArticleVal, "", "", "", True, "", "", ""))
            StringBlock.Send(component.endRow())
        Next
        StringBlock.Send(component.endTable())
        ' Page links keep DoAction=SelectArticle and the PortalID, so paging stays inside the
        ' picker.
        StringBlock.Send(component.PageList(iTotalRecords, iRowsPerPage, iPage, "/cwadmin/admarticles.aspx?DoAction=SelectArticle&PortalID=" & component.intPortalID & "&", ""))
    End If
    'Dispose object
    ds_Results.Dispose()
    Return StringBlock.HTMLsource
End Function
End Class
