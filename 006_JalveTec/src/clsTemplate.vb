''' <summary>
''' Renders the zones of the site template: the skin's [[tokens]] (clsReplace) and the labels of
''' the generated master page (page text, menus, title, SEO texts, page counter), from the
''' database and the module classes' own functions.
''' </summary>
Public Class clsTemplate
    ''' <summary>
    ''' ExecuteSQL is called with 1 for queries whose DataSet is read and with 0 for UPDATE and
    ''' INSERT statements. Each DataSet is disposed once its values have been copied out.
    ''' </summary>
    Dim control As New clsDBOpen
    Dim component As New clsFunctions

    ''' <summary>True: menus are read again from the database rather than from this request's copy.</summary>
    Public Property excludeCache As Boolean

#Region "Page text, title and SEO"

    ''' <summary>The module's page text (PortalPages for a portal, else ModulesNPages), its tokens replaced.</summary>
    Public Function REP_Page_Text(ByVal lModuleID As Long) As String
        Dim S As New StringBlock
        Dim objReplace As clsReplace
        ' Page_Row returns Nothing for module 0 without an ID greater than 0 in the request, or
        ' when no page row matches. In that case the result is an empty string.
        Dim dr As DataRow = Page_Row(lModuleID)

        If Not dr Is Nothing Then
            ' The edit link appears only on the main site (portal 0) and only for a visitor whose
            ' keys pass CompareKeys against the page's EditKeys.
            If component.intPortalID = 0 Then
                If component.CompareKeys(component.openNull(dr("EditKeys"), False), False, "") = True Then
                    S.Send("<p align=""center"">" & component.insHref("javascript:OpenWindow('/cwadmin/admwpages.aspx?DoAction=EditPage&ModuleID=" & lModuleID & "','_blank','yes','no','650','900','yes','no','no','yes')", "Edit Page Text", "", True) & "</p>")
                End If
            End If
            objReplace = New clsReplace
            ' The stored page text goes through clsReplace with the module, the server name and
            ' excludeCache, so tokens inside the page text are expanded for this page.
            S.Send(objReplace.Replace_Functions(component.openNull(dr("PageText"), False), lModuleID, HttpContext.Current.Request.ServerVariables("SERVER_NAME"), "", excludeCache))
        End If

        Return S.HTMLsource
    End Function

    ''' <summary>The page's heading: the given title, else the page's PageTitle or LinkText.</summary>
    Public Function REP_Title_Bar(Optional ByVal lModuleID As Long = 0, Optional ByVal sOverwriteTitle As String = "") As String
        ' The title comes from the override text first, then the page's PageTitle, then its
        ' LinkText. The site name is used only when all three are empty.
        Dim sTitle As String = Page_Title(lModuleID, sOverwriteTitle)
        If sTitle = "" Then sTitle = component.GetSiteName()
        ' The heading text is HTML-encoded before drawHeading gets it.
        Return component.drawHeading(HttpUtility.HtmlEncode(sTitle), False)
    End Function

    ''' <summary>
    ''' "title|$$|description|$$|keywords" for the master page's head: an SEO title saved for the
    ''' requested URL (table SEOTitles) first, then the given title, then the page's own texts;
    ''' the site name follows the title.
    ''' </summary>
    Public Function USR_Page_SEO(Optional ByVal lModuleID As Long = 0, Optional ByVal sOverwriteTitle As String = "") As String
        Dim sTitle As String = ""
        Dim sDescription As String = ""
        Dim sKeywords As String = ""
        ' sURL is the path plus the query, for example "/viewpage.aspx?ID=5".
        Dim sURL As String = Page_URL()
        Dim ds As DataSet
        Dim dr As DataRow

        ' Three forms of the address are tried: as requested ("/viewpage.aspx?ID=5"), without its
        ' leading character ("viewpage.aspx?ID=5"), and that form prefixed with the site domain.
        ' Only the first returned row is used.
        ds = control.ExecuteSQL(1, "SELECT PageTitle,Description FROM SEOTitles WHERE PageURL='" & component.FixWord(sURL) & "' OR PageURL='" & component.FixWord(Mid(sURL, 2)) & "' OR PageURL='" & component.FixWord(component.GetSiteDomain() & Mid(sURL, 2)) & "'")
        If ds.Tables(0).Rows.Count > 0 Then
            sTitle = component.openNull(ds.Tables(0).Rows(0)("PageTitle"), False)
            sDescription = component.openNull(ds.Tables(0).Rows(0)("Description"), False)
        End If
        ds.Dispose()

        ' An SEO title wins over every other source. A saved description also wins over the page's
        ' description. Keywords come only from the page row.
        If sTitle = "" Then sTitle = Page_Title(lModuleID, sOverwriteTitle)
        dr = Page_Row(lModuleID)
        If Not dr Is Nothing Then
            If sDescription = "" Then sDescription = component.openNull(dr("Description"), False)
            sKeywords = component.openNull(dr("Keywords"), False)
        End If

        ' The site name follows a found title. "Contact" with the site name "MySite" gives
        ' "Contact - MySite". An empty title becomes the bare site name, and an empty site name
        ' leaves the title unchanged.
        If sTitle = "" Then
            sTitle = component.GetSiteName()
        ElseIf component.GetSiteName() <> "" Then
            sTitle = sTitle & " - " & component.GetSiteName()
        End If

        ' The three parts are joined with "|$$|" for the caller to split. RemoveHTML is applied to
        ' each part, so tags in stored titles or texts do not reach the head.
        Return component.RemoveHTML(sTitle) & "|$$|" & component.RemoveHTML(sDescription) & "|$$|" & component.RemoveHTML(sKeywords)
    End Function

    ''' <summary>
    ''' The row of the page shown: a site page (viewpage.aspx?ID=) for module 0, else the module's
    ''' page; PortalPages for a portal, ModulesNPages for the main site.
    ''' </summary>
    Private Function Page_Row(ByVal lModuleID As Long) As DataRow
        Dim ds As DataSet
        Dim sWhere As String

        ' Module 0 with an ID in the request selects a site page by its row ID. Val reads "12abc"
        ' as 12. A module above 0 selects by PageID. Anything else, including negative modules,
        ' yields Nothing.
        If lModuleID = 0 And Val(component.Request("ID", True)) > 0 Then
            sWhere = "ID='" & Val(component.Request("ID", True)) & "'"
        ElseIf lModuleID > 0 Then
            sWhere = "PageID='" & lModuleID & "'"
        Else
            Return Nothing
        End If
        ' Portal pages must also belong to this portal and be Activated. Main-site rows are
        ' ordered by ID, so the lowest ID wins when several share a PageID.
        If component.intPortalID > 0 Then
            ds = control.ExecuteSQL(1, "SELECT * FROM PortalPages WHERE " & sWhere & " AND PortalID='" & component.intPortalID & "' AND Activated='1'")
        Else
            ds = control.ExecuteSQL(1, "SELECT * FROM ModulesNPages WHERE " & sWhere & " ORDER BY ID")
        End If
        ' The default of Nothing covers an empty result, so callers test for Nothing rather than
        ' catch an error.
        Page_Row = Nothing
        If ds.Tables(0).Rows.Count > 0 Then Page_Row = ds.Tables(0).Rows(0)
        ds.Dispose()
    End Function

    ''' <summary>The requested address: its path and query.</summary>
    Private Function Page_URL() As String
        Dim objRequest As HttpRequest = HttpContext.Current.Request
        ' The "?" is added only when the query has entries, so "/default.aspx" stays as it is and
        ' "/viewpage.aspx" with ID=5 becomes "/viewpage.aspx?ID=5".
        Return objRequest.Path & IIf(objRequest.QueryString.Count > 0, "?" & objRequest.QueryString.ToString(), "")
    End Function

    ''' <summary>
    ''' The override text is returned without a database read. Otherwise the page's PageTitle is
    ''' used, or its LinkText when PageTitle is empty, or "" when there is no page row.
    ''' </summary>
    Private Function Page_Title(ByVal lModuleID As Long, ByVal sOverwriteTitle As String) As String
        Dim dr As DataRow
        If sOverwriteTitle <> "" Then Return sOverwriteTitle
        dr = Page_Row(lModuleID)
        If dr Is Nothing Then Return ""
        If component.openNull(dr("PageTitle"), False) <> "" Then Return component.openNull(dr("PageTitle"), False)
        Return component.openNull(dr("LinkText"), False)
    End Function

    ''' <summary>
    ''' Counts the page view in PageStats (one row per portal and day; a visitor's first view of
    ''' the day also counts as a unique view), notes the member's location for who's online and
    ''' returns the page counter where the site shows it.
    ''' </summary>
    Public Function User_Page_Stats(Optional ByVal lModuleID As Long = 0) As String
        Dim ds As DataSet
        ' The same date text marks the session and selects the PageStats row, so both use day
        ' granularity.
        Dim sToday As String = component.Format_Date(Today.Date, 1, 0)
        Dim iUnique As Integer = 0
        Dim dr As DataRow
        Dim objDefault As clsDefault

        ' The session keeps the last day it was counted. The first request of a day in a session
        ' sets iUnique to 1, and later requests that day add 0 unique views.
        If CStr(HttpContext.Current.Session("PageStatsDate")) <> sToday Then
            HttpContext.Current.Session("PageStatsDate") = sToday
            iUnique = 1
        End If
        ds = control.ExecuteSQL(1, "SELECT PageViews FROM PageStats WHERE PortalID='" & component.intPortalID & "' AND StatDate='" & sToday & "'")
        ' An existing row for this portal and day is incremented. Otherwise the first view of the
        ' day on the portal creates the row with PageViews 1 and UniqueViews 1.
        If ds.Tables(0).Rows.Count > 0 Then
            control.ExecuteSQL(0, "UPDATE PageStats SET PageViews=PageViews+1,UniqueViews=UniqueViews+" & iUnique & " WHERE PortalID='" & component.intPortalID & "' AND StatDate='" & sToday & "'")
        Else
            control.ExecuteSQL(0, "INSERT INTO PageStats (StatDate, PageViews, UniqueViews, PortalID) VALUES ('" & sToday & "', '1', '1', '" & component.intPortalID & "')")
        End If
        ds.Dispose()

        ' Only signed-in members are tracked. LastActive is always refreshed, and Location is set
        ' to the page's LinkText only when a page row is found.
        If component.Session_User_ID() <> "" Then
            dr = Page_Row(lModuleID)
            control.ExecuteSQL(0, "UPDATE OnlineUsers SET LastActive='" & component.Format_Date(Now, 2, 0) & "'" & If(dr Is Nothing, "", ",Location='" & component.FixWord(component.openNull(dr("LinkText"), False)) & "'") & " WHERE UserID='" & component.FixWord(component.Session_User_ID()) & "'")
        End If

        ' The home page (16) draws the counter itself (clsDefault.USR_Load).
        If lModuleID <> 16 Then
            objDefault = New clsDefault
            ' The main site needs Setup 26 StatsEnableCounter = "Yes", and a portal needs its
            ' SiteCounter = "Yes". Each one draws its own counter.
            If component.intPortalID = 0 Then
                If component.Setup(26, "StatsEnableCounter") = "Yes" Then Return objDefault.GetPageCounter(0)
            ElseIf component.PortalSetup("SiteCounter") = "Yes" Then
                Return objDefault.GetPageCounter(component.intPortalID)
            End If
        End If
        Return ""
    End Function

#End Region

#Region "Menus"

    ''' <summary>
    ''' Site menu 1 to 7: the enabled pages of that menu (table ModulesNPages, PortalPages for a
    ''' portal) in weight order; the current module's link is marked, pages the visitor has no
    ''' keys for are left out. With bShowTitle the menu's name (Menu1Text...) heads it.
    ''' </summary>
    Public Function REP_Site_Menu(ByVal iMenuID As Integer, Optional ByVal lModuleID As Long = 0, Optional ByVal bShowTitle As Boolean = False) As String
        Dim S As New StringBlock
        Dim ds As DataSet
        Dim dr As DataRow
        ' The key holds the menu, the current module, the title flag and the portal. The same menu
        ' for another current page or title setting is therefore built separately, and
        ' HttpContext.Items keeps it for this request only.
        Dim sKey As String = "clsTemplate.SiteMenu" & iMenuID & "." & lModuleID & "." & bShowTitle & "." & component.intPortalID
        Dim sTitle As String

        ' excludeCache skips only the read. The freshly built menu is still stored at the end, so
        ' later calls in the request can reuse it.
        If Not excludeCache AndAlso Not HttpContext.Current.Items(sKey) Is Nothing Then Return CStr(HttpContext.Current.Items(sKey))

        If component.intPortalID > 0 Then
            sTitle = component.PortalSetup("SiteMenu" & iMenuID)
            ' Portal menus take pages of this portal or pages shared through PortalIDs ("|id|" or
            ' "|-1|" for all). They return empty AccessKeys and ModuleID 0, so only PageID can
            ' mark the current page. Menu_Link reads an ISAPIURL column, which the
            ' ISAPI_SQL_Select fragment adds to the listed columns.
            ds = control.ExecuteSQL(1, "SELECT PP.ID,PP.PageID,PP.LinkText,PP.UserPageName,PP.TargetWindow,'' AS AccessKeys,0 AS ModuleID," & component.ISAPI_SQL_Select("PP.ID", 60, True, 1) & " FROM PortalPages AS PP WHERE PP.MenuID='" & iMenuID & "' AND PP.Enable='1' AND PP.Activated='1' AND PP.UserPageName <> '' AND (PP.PortalID='" & component.intPortalID & "' OR PP.PortalIDs LIKE '%|" & component.intPortalID & "|%' OR PP.PortalIDs LIKE '%|-1|%') ORDER BY PP.Weight, PP.LinkText")
        Else
            sTitle = component.Setup(993, "Menu" & iMenuID & "Text")
            ds = control.ExecuteSQL(1, "SELECT MP.ID,MP.PageID,MP.LinkText,MP.UserPageName,MP.TargetWindow,MP.AccessKeys,MP.ModuleID," & component.ISAPI_SQL_Select("MP.ID", 0) & " FROM ModulesNPages AS MP WHERE MP.MenuID='" & iMenuID & "' AND MP.Enable=1 AND MP.Activated=1 AND MP.UserPageName <> '' ORDER BY MP.Weight, MP.LinkText")
        End If

        S.Send("<div class=""SiteMenu" & iMenuID & """>")
        ' The menu name from the portal's SiteMenu setting or the main site's MenuNText heads the
        ' list only when bShowTitle is set.
        If bShowTitle Then S.Send("<b>" & sTitle & "</b>")
        S.Send("<ul>")
        For Each dr In ds.Tables(0).Rows
            ' A page is listed only when the visitor's keys pass CompareKeys against its
            ' AccessKeys.
            If component.CompareKeys(component.openNull(dr("AccessKeys"), False), True, "") = True Then
                ' A row with an empty TargetWindow opens in "_self".
                S.Send("<li" & IIf(Menu_Is_Current(dr, lModuleID), " class=""selected""", "") & ">" & component.insHref(Menu_Link(dr), component.openNull(dr("LinkText"), False), CStr(IIf(component.openNull(dr("TargetWindow"), False) <> "", component.openNull(dr("TargetWindow"), False), "_self")), False, "", "", "", "", "", True, "") & "</li>")
            End If
        Next
        ds.Dispose()
        S.Send("</ul>")
        S.Send("</div>")

        HttpContext.Current.Items(sKey) = S.HTMLsource
        Return S.HTMLsource
    End Function

    ''' <summary>
    ''' The member box: for a member a greeting and the links of the account menu (menu 8, "Account
    ''' Info Top Menu"), for a guest the login and signup links.
    ''' </summary>
    Public Function REP_Account_Menu(ByVal lModuleID As Long) As String
        Dim S As New StringBlock
        Dim ds As DataSet
        Dim dr As DataRow

        S.Send("<div class=""AccountMenu"">")
        If component.Session_User_ID() = "" Then
            ' The current path and query go URL-encoded in ComeBackTo, for example
            ' ComeBackTo=%2fnews.aspx%3fID%3d3.
            S.Send(component.insHref("login.aspx?ComeBackTo=" & clsEncoding.UrlEncode(Page_URL()), "Login", "", True) & " | " & component.insHref("signup.aspx", "Register Now", "", True))
        Else
            S.Send(component.LangText("Welcome ~~" & HttpUtility.HtmlEncode(component.Session_User_Name()) & "~~", True) & "<br/>")
            ' The account menu is always read from ModulesNPages menu 8, on portals as well, and
            ' it is not cached.
            ds = control.ExecuteSQL(1, "SELECT MP.ID,MP.PageID,MP.LinkText,MP.UserPageName,MP.TargetWindow,MP.AccessKeys,MP.ModuleID," & component.ISAPI_SQL_Select("MP.ID", 0) & " FROM ModulesNPages AS MP WHERE MP.MenuID='8' AND MP.Enable=1 AND MP.Activated=1 AND MP.UserPageName <> '' ORDER BY MP.Weight, MP.LinkText")
            S.Send("<ul>")
            ' My Account is a fixed first entry and is marked when the current module is 33.
            S.Send("<li" & IIf(lModuleID = 33, " class=""selected""", "") & ">" & component.insHref("account.aspx", "My Account", "", True) & "</li>")
            For Each dr In ds.Tables(0).Rows
                If component.CompareKeys(component.openNull(dr("AccessKeys"), False), True, "") = True Then
                    S.Send("<li" & IIf(Menu_Is_Current(dr, lModuleID), " class=""selected""", "") & ">" & component.insHref(Menu_Link(dr), component.openNull(dr("LinkText"), False), CStr(IIf(component.openNull(dr("TargetWindow"), False) <> "", component.openNull(dr("TargetWindow"), False), "_self")), False, "", "", "", "", "", True, "") & "</li>")
                End If
            Next
            ds.Dispose()
            S.Send("</ul>")
        End If
        S.Send("</div>")

        Return S.HTMLsource
    End Function

    ''' <summary>A menu row's address: site pages (PageID 200) through viewpage.aspx or their friendly name.</summary>
    Private Function Menu_Link(ByVal dr As DataRow) As String
        ' Site pages (PageID 200) with an ISAPIURL get the portal prefix plus the lowercased name
        ' and ".aspx", so "About" gives sPortalISAPI & "about.aspx". Without one they link to
        ' UserPageName plus "?ID=" and the row ID. Every other page links to its UserPageName as
        ' stored.
        If Val(component.openNull(dr("PageID"), False)) = 200 Then
            If component.openNull(dr("ISAPIURL"), False) <> "" Then Return component.sPortalISAPI & LCase(component.openNull(dr("ISAPIURL"), False)) & ".aspx"
            Return component.openNull(dr("UserPageName"), False) & "?ID=" & component.openNull(dr("ID"), False)
        End If
        Return component.openNull(dr("UserPageName"), False)
    End Function

    Private Function Menu_Is_Current(ByVal dr As DataRow, ByVal lModuleID As Long) As Boolean
        ' A site page is current only when the module is 0 and the ID in the request equals the
        ' row's ID. A module page is current when a nonzero module equals the row's PageID or
        ' ModuleID, so module 23 marks a row with PageID 23.
        If Val(component.openNull(dr("PageID"), False)) = 200 Then Return lModuleID = 0 And Val(component.Request("ID", True)) = Val(component.openNull(dr("ID"), False))
        Return lModuleID <> 0 And (Val(component.openNull(dr("PageID"), False)) = lModuleID Or Val(component.openNull(dr("ModuleID"), False)) = lModuleID)
    End Function

    ''' <summary>
    ''' The admin module's top menu on its admin pages: the module's own admin page
    ''' (ModulesNPages.AdminPageName), its web page, settings, security and custom fields; zones for the ad
    ''' server and the content rotator.
    ''' </summary>
    Public Function Menu_Admin_Top_Menu(ByVal lModuleID As Long, Optional ByVal sTitle As String = "") As String
        Dim S As New StringBlock
        Dim ds As DataSet
        Dim sAdminPage As String = ""
        ' The lowercased request path is what each link is compared against to mark the current
        ' entry.
        Dim sPage As String = LCase(HttpContext.Current.Request.Path)
        ' Every link carries the module and the portal, for example "ModuleID=44&PortalID=0".
        Dim sQuery As String = "ModuleID=" & lModuleID & "&PortalID=" & component.intPortalID
        Dim arrLinks As New ArrayList
        Dim arrNames As New ArrayList
        Dim i As Integer

        ' The first row by ID that has an AdminPageName supplies the Manage page and, when no
        ' title was passed, the heading.
        ds = control.ExecuteSQL(1, "SELECT LinkText,AdminPageName,UserPageName FROM ModulesNPages WHERE ModuleID='" & lModuleID & "' AND AdminPageName <> '' ORDER BY ID")
        If ds.Tables(0).Rows.Count > 0 Then
            sAdminPage = component.openNull(ds.Tables(0).Rows(0)("AdminPageName"), False)
            If sTitle = "" Then sTitle = component.openNull(ds.Tables(0).Rows(0)("LinkText"), False)
        End If
        ds.Dispose()

        ' arrNames and arrLinks are always added in pairs, so index i names link i. An Add to one
        ' without the other would shift every later label.
        If sAdminPage <> "" Then arrNames.Add("Manage") : arrLinks.Add(sAdminPage & "?" & sQuery)
        ' Only modules 1 and 2, the rotator and advertising modules of the zone functions below,
        ' get the Zones link.
        If lModuleID = 1 Or lModuleID = 2 Then arrNames.Add("Zones") : arrLinks.Add("/cwadmin/admzones.aspx?DoAction=ManageZones&" & sQuery)
        arrNames.Add("Web Page") : arrLinks.Add("/cwadmin/admwpages.aspx?DoAction=EditPage&" & sQuery)
        arrNames.Add("Settings") : arrLinks.Add("/cwadmin/admsetup.aspx?DoAction=Main&" & sQuery)
        arrNames.Add("Security") : arrLinks.Add("/cwadmin/admsecurity.aspx?DoAction=Main&" & sQuery)
        arrNames.Add("Custom Fields") : arrLinks.Add("/cwadmin/admcustomfields.aspx?DoAction=CustomFields&" & sQuery)
        ' Commas are wrapped around both sides so that only whole ids match. ",12,31," contains
        ' ",12," but not ",1,".
        If InStr("," & component.Module_Group_IDs("Categories") & ",", "," & lModuleID & ",") > 0 Then arrNames.Add("Categories") : arrLinks.Add("/cwadmin/admcategory.aspx?" & sQuery)

        S.Send("<div class=""AdminTopMenu"">")
        If sTitle <> "" Then S.Send(component.drawHeading(HttpUtility.HtmlEncode(sTitle), False))
        S.Send("<ul>")
        For i = 0 To arrLinks.Count - 1
            ' An entry is marked when its link starts with the current path plus "?", ignoring
            ' case. "/cwadmin/admsetup.aspx" marks "/cwadmin/admsetup.aspx?DoAction=Main&...". A
            ' Manage link is marked only if its stored AdminPageName is written in the same path
            ' form.
            S.Send("<li" & IIf(sPage <> "" And InStr(LCase(CStr(arrLinks(i))), sPage & "?") = 1, " class=""selected""", "") & ">" & component.insHref(CStr(arrLinks(i)), CStr(arrNames(i)), "", True) & "</li>")
        Next
        S.Send("</ul>")
        S.Send("</div>")

        Return S.HTMLsource
    End Function

    ''' <summary>
    ''' The buttons above a module's content, each as the General Setup (993) enables it: the
    ''' module's main page, its RSS feed, add to favorites and refer a friend.
    ''' </summary>
    Public Function Menu_User_Top_Menu(Optional ByVal lModuleID As Long = 0) As String
        Dim S As New StringBlock
        Dim ds As DataSet
        Dim sUserPage As String = ""
        Dim sURL As String = Page_URL()
        Dim sFeed As String = ""

        ' Module 0 or below returns an empty string without even the empty div.
        If lModuleID <= 0 Then Return ""
        ds = control.ExecuteSQL(1, "SELECT UserPageName FROM ModulesNPages WHERE PageID='" & lModuleID & "' AND UserPageName <> '' ORDER BY ID")
        If ds.Tables(0).Rows.Count > 0 Then sUserPage = component.openNull(ds.Tables(0).Rows(0)("UserPageName"), False)
        ds.Dispose()

        ' Only these twelve modules have a feed name, which rss.aspx receives as DoAction. Any
        ' other module gets no RSS button.
        Select Case lModuleID
            Case 9 : sFeed = "FAQ"
            Case 12 : sFeed = "Forums"
            Case 19 : sFeed = "Links"
            Case 20 : sFeed = "Business"
            Case 23 : sFeed = "News"
            Case 31 : sFeed = "Auction"
            Case 35 : sFeed = "Articles"
            Case 41 : sFeed = "Products"
            Case 44 : sFeed = "Classified"
            Case 46 : sFeed = "Events"
            Case 48 : sFeed = "Jobs"
            Case 61 : sFeed = "Blog"
        End Select

        S.Send("<div class=""UserTopMenu"">")
        ' Each button needs its own General Setup value of "Yes". Main Page also needs a
        ' UserPageName, and RSS also needs a feed name.
        If sUserPage <> "" And component.Setup(993, "MainPageTop") = "Yes" Then S.Send(component.InsButton("Main Page", sUserPage, "home.png"))
        If sFeed <> "" And component.Setup(993, "RSSTop") = "Yes" Then S.Send(component.InsButton("RSS Feeds", "rss.aspx?DoAction=" & sFeed, "rss.png"))
        ' Favorites and Refer carry the current path and query URL-encoded, so those pages know
        ' what to save or send.
        If component.Setup(993, "FavoritesTop") = "Yes" Then S.Send(component.InsButton("Favorites", "favorites.aspx?ModuleID=" & lModuleID & "&PageURL=" & clsEncoding.UrlEncode(sURL), "favorites.png"))
        If component.Setup(993, "ReferTop") = "Yes" Then S.Send(component.InsButton("Refer", "refer.aspx?URL=" & clsEncoding.UrlEncode(sURL), "refer.png"))
        S.Send("</div>")

        Return S.HTMLsource
    End Function

#End Region

#Region "Zones"

    ''' <summary>
    ''' One running ad of the advertising zone (TargetZones, module 2), picked at random among the
    ''' approved ads aimed at this page, category and portal; the exposure is counted and the
    ''' click goes through default.aspx?DoAction=AdRedirect.
    ''' </summary>
    Public Function REP_Ad_Server(ByVal sZoneName As String, Optional ByVal lModuleID As Long = 0) As String
        Dim objAds As New clsAdvertising
        Dim ds As DataSet
        Dim dr As DataRow
        Dim arrAds As New ArrayList
        Dim sZoneID As String = ""
        Dim sImage As String

        ' An AdsEnable value other than "Enable" shows nothing.
        If component.Setup(2, "AdsEnable") <> "Enable" Then Return ""

        ' When the zone name has no TargetZones row, sZoneID stays empty and only the name form of
        ' AdType is matched.
        ds = control.ExecuteSQL(1, "SELECT ZoneID FROM TargetZones WHERE ModuleID='2' AND ZoneName='" & component.FixWord(sZoneName) & "'")
        If ds.Tables(0).Rows.Count > 0 Then sZoneID = component.openNull(ds.Tables(0).Rows(0)("ZoneID"), False)
        ds.Dispose()

        ' The admin form stores the zone's name in AdType, the order form its id.
        ds = control.ExecuteSQL(1, "SELECT A.*,(SELECT TOP 1 UploadID FROM Uploads WHERE UniqueID=A.AdID AND ModuleID='2') AS UploadID FROM Advertisements AS A WHERE A.Status='1' AND (A.AdType='" & component.FixWord(sZoneName) & "'" & IIf(sZoneID <> "", " OR A.AdType='" & component.FixWord(sZoneID) & "'", "") & ")")
        For Each dr In ds.Tables(0).Rows
            ' An ad is a candidate only when it is targeted at this page, both dates parse, and
            ' PUB_Advertising_Status returns "AA" for its exposure and click counts and its dates.
            If Targeted(dr, lModuleID) And IsDate(component.openNull(dr("StartDate"), False)) And IsDate(component.openNull(dr("EndDate"), False)) Then
                If objAds.PUB_Advertising_Status(Val(component.openNull(dr("TotalExposures"), False)), Val(component.openNull(dr("MaxExposures"), False)), Val(component.openNull(dr("TotalClicks"), False)), Val(component.openNull(dr("MaxClicks"), False)), CDate(component.openNull(dr("StartDate"), False)), CDate(component.openNull(dr("EndDate"), False))) = "AA" Then arrAds.Add(dr)
            End If
        Next
        ds.Dispose()
        If arrAds.Count = 0 Then Return ""

        ' Rnd lies in [0,1), so Int(Rnd * Count) is an index from 0 to Count-1. With 3 ads and Rnd
        ' 0.7, 2.1 becomes index 2.
        Randomize()
        dr = CType(arrAds(CInt(Int(Rnd() * arrAds.Count))), DataRow)
        ' The exposure is counted each time the ad is drawn. Clicks are left to the AdRedirect
        ' action.
        control.ExecuteSQL(0, "UPDATE Advertisements SET TotalExposures=TotalExposures+1 WHERE AdID='" & component.FixWord(component.openNull(dr("AdID"), False)) & "'")

        ' The ad is shown as HTML when UseHTML is set, or when it has HTMLCode but neither an
        ' upload nor an ImageURL. The stored code is written without encoding.
        If component.openBoolean(dr("UseHTML")) Or (component.openNull(dr("HTMLCode"), False) <> "" And component.openNull(dr("UploadID"), False) = "" And component.openNull(dr("ImageURL"), False) = "") Then
            Return "<div class=""AdZone"">" & component.openNull(dr("HTMLCode"), False) & "</div>"
        End If
        ' An uploaded image takes precedence over ImageURL.
        If component.openNull(dr("UploadID"), False) <> "" Then
            sImage = "getupload.aspx?UploadID=" & clsEncoding.UrlEncode(component.openNull(dr("UploadID"), False))
        Else
            sImage = component.openNull(dr("ImageURL"), False)
        End If
        ' The image links through default.aspx?DoAction=AdRedirect with the ad's id, in the window
        ' named by the SponsorsTarget setting.
        Return "<div class=""AdZone"">" & component.insHref("default.aspx?DoAction=AdRedirect&AdID=" & clsEncoding.UrlEncode(component.openNull(dr("AdID"), False)), component.insImage(sImage, component.openNull(dr("Description"), False), "", "", False, "", ""), component.Setup(2, "SponsorsTarget"), False, "", "", "", "", "", True, "") & "</div>"
    End Function

    ''' <summary>One content block of the rotator zone (TargetZones, module 1) aimed at this page, at random.</summary>
    Public Function REP_Content_Rotator(ByVal sZoneName As String, Optional ByVal lModuleID As Long = 0) As String
        Dim ds As DataSet
        Dim dr As DataRow
        Dim arrContent As New ArrayList
        Dim objReplace As clsReplace

        ' The rotator runs when CREnable is either "Enable" or "Yes".
        If component.Setup(1, "CREnable") <> "Enable" And component.Setup(1, "CREnable") <> "Yes" Then Return ""

        ds = control.ExecuteSQL(1, "SELECT CR.ContentID,CR.HTMLContent,CR.CatIDs,CR.PageIDs,CR.PortalIDs FROM ContentRotator AS CR,TargetZones AS TZ WHERE CR.ZoneID=TZ.ZoneID AND TZ.ModuleID='1' AND TZ.ZoneName='" & component.FixWord(sZoneName) & "'")
        For Each dr In ds.Tables(0).Rows
            ' The same Targeted test as for ads decides which blocks of the zone may be shown on
            ' this page.
            If Targeted(dr, lModuleID) Then arrContent.Add(dr)
        Next
        ds.Dispose()
        If arrContent.Count = 0 Then Return ""

        Randomize()
        ' The pick works as in the ad server: an index from 0 to Count-1. The chosen block then
        ' has its tokens expanded like page text.
        dr = CType(arrContent(CInt(Int(Rnd() * arrContent.Count))), DataRow)
        objReplace = New clsReplace
        Return "<div class=""ContentRotator"">" & objReplace.Replace_Functions(component.openNull(dr("HTMLContent"), False), lModuleID, HttpContext.Current.Request.ServerVariables("SERVER_NAME"), "", excludeCache) & "</div>"
    End Function

    ''' <summary>
    ''' Whether an ad or content block ("|id|" lists, comma separated) is aimed at this page
    ''' (PageIDs), category (CatIDs; |0| all) and portal (PortalIDs; |-1| all); an empty list
    ''' aims at all.
    ''' </summary>
    Private Function Targeted(ByVal dr As DataRow, ByVal lModuleID As Long) As Boolean
        Dim sPages As String = component.openNull(dr("PageIDs"), False)
        Dim sCats As String = component.openNull(dr("CatIDs"), False)
        Dim sPortals As String = component.openNull(dr("PortalIDs"), False)

        ' Page lists have no wildcard. "|23|44|" admits only modules 23 and 44, while an empty or
        ' blank list admits every page.
        If Trim(sPages) <> "" And InStr(sPages, "|" & lModuleID & "|") = 0 Then Return False
        ' "|0|" admits every category. Without a CatID in the request Val gives 0, so a list such
        ' as "|5|" rejects pages with no category.
        If Trim(sCats) <> "" And InStr(sCats, "|0|") = 0 And InStr(sCats, "|" & Val(component.Request("CatID", True)) & "|") = 0 Then Return False
        ' "|-1|" admits every portal. Otherwise the current portal id must be in the list, so
        ' portal 0 needs "|0|".
        If Trim(sPortals) <> "" And InStr(sPortals, "|-1|") = 0 And InStr(sPortals, "|" & component.intPortalID & "|") = 0 Then Return False
        Return True
    End Function

    ''' <summary>A current poll of this portal at random, with the votes so far and the vote links.</summary>
    Public Function REP_Polls() As String
        Dim S As New StringBlock
        Dim objPolls As New clsPolls
        Dim ds As DataSet
        Dim dr As DataRow
        Dim sPollID As String
        Dim dVotes As Double = 0
        Dim iPercent As Integer

        If component.Setup(25, "PollsEnable") <> "Enable" Then Return ""
        ' Current polls have StartDate at or before now and EndDate at or after now, and are
        ' associated with this portal or with -1. One of them is picked at random in the same way
        ' as the ad server.
        ds = control.ExecuteSQL(1, "SELECT * FROM PNQQuestions WHERE StartDate <= '" & component.Format_Date(Now, 6) & "' AND EndDate >= '" & component.Format_Date(Now, 6) & "' AND PollID IN (SELECT UniqueID FROM Associations WHERE ModuleID='25' AND (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND UniqueID=PollID) ORDER BY StartDate DESC")
        If ds.Tables(0).Rows.Count = 0 Then
            ds.Dispose()
            Return ""
        End If
        Randomize()
        dr = ds.Tables(0).Rows(CInt(Int(Rnd() * ds.Tables(0).Rows.Count)))
        sPollID = component.openNull(dr("PollID"), False)
        S.Send("<div id=""randompoll"">")
        ' The question is written as stored, without encoding.
        S.Send(component.openNull(dr("Question"), False) & "<br/><br/>")
        ' The row's values are already copied, so the DataSet is released before the options are
        ' read.
        ds.Dispose()

        ds = control.ExecuteSQL(1, "SELECT * FROM PNQOptions WHERE PollID='" & component.FixWord(sPollID) & "'")
        ' The first pass totals the votes, so the second pass can give each option its share.
        For Each dr In ds.Tables(0).Rows
            dVotes += Val(component.openNull(dr("SelectedCount"), False))
        Next
        For Each dr In ds.Tables(0).Rows
            iPercent = 0
            ' The share is rounded to a whole percent with Math.Round, which rounds halves to
            ' even. 3 of 8 votes is 37.5, which gives 38, while 1 of 8 is 12.5, which gives 12.
            ' With no votes every share stays 0.
            If dVotes > 0 Then iPercent = Math.Round(Val(component.openNull(dr("SelectedCount"), False)) / dVotes * 100)
            S.Send(component.openNull(dr("PollOption"), False))
            ' The Vote link appears only when Check_Rating reports no earlier vote on this poll
            ' and the visitor holds the PollsVote keys.
            If component.Check_Rating(25, sPollID) = False And component.CompareKeys(component.Security("PollsVote"), True) = True Then
                S.Send(" : " & component.insHref("polls.aspx?DoAction=Vote&PollID=" & clsEncoding.UrlEncode(sPollID) & "&OptionID=" & component.openNull(dr("OptionID"), False), "Vote", "", True))
            End If
            S.Send("<br/>" & objPolls.USR_Poll_Result_Graph(iPercent))
        Next
        ds.Dispose()
        S.Send("<br/>" & component.LangText("Total Votes", True) & " " & dVotes)
        S.Send("</div>")

        Return S.HTMLsource
    End Function

    ''' <summary>The events calendar of this month (clsEvents), sWidth pixels wide.</summary>
    Public Function REP_Calendar(Optional ByVal sWidth As String = "84") As String
        Dim objEvents As New clsEvents
        ' Val reads the width, so "84px" gives 84 and a non-numeric value gives 0.
        Return objEvents.USR_Draw_Calendar(Val(sWidth))
    End Function

    ''' <summary>The live support button: chat when an operator is online, else e-mail.</summary>
    Public Function REP_Live_Support() As String
        Dim ds As DataSet
        Dim bOnline As Boolean

        If component.Setup(27, "LSupportEnable") <> "Enable" Then Return ""
        ' An operator counts when isOnline is '1' and their PortalIDs is empty, lists this portal,
        ' or lists -1.
        ds = control.ExecuteSQL(1, "SELECT UserID FROM LiveChatUsers WHERE isOnline='1' AND (PortalIDs='' OR PortalIDs LIKE '%|" & component.intPortalID & "|%' OR PortalIDs LIKE '%|-1|%')")
        bOnline = ds.Tables(0).Rows.Count > 0
        ds.Dispose()

        ' The picture is livesupport_online.gif or livesupport_offline.gif in the image directory,
        ' and the link opens livesupport.aspx in a popup.
        Return "<div class=""LiveSupport"">" & component.insHref("javascript:OpenWindow('livesupport.aspx','livesupport','no','no','300','400','no','no','no','no')", component.insImage(component.GetDirValue("ImageDir", True) & "livesupport_" & IIf(bOnline, "online", "offline") & ".gif", IIf(bOnline, "Live Support Online", "Live Support Offline"), "", "", True, "", ""), "", False) & "</div>"
    End Function

#End Region

#Region "Members"

    ''' <summary>Members of this portal: total, joined today and online now.</summary>
    Public Function REP_Members_Stats() As String
        Dim S As New StringBlock
        Dim ds As DataSet
        Dim lTotal, lToday, lOnline As Long

        ds = control.ExecuteSQL(1, "SELECT Count(UserID) AS Counter FROM Members WHERE Active='1' AND Deleted='0' AND PortalID='" & component.intPortalID & "'")
        ' A Count query returns one row even when nothing matches, so Rows(0) is read without a
        ' test.
        lTotal = Val(component.openNull(ds.Tables(0).Rows(0)("Counter"), False))
        ds.Dispose()
        ' Members joined today have a CreateDate at or after today's date in format 1, the same
        ' format PageStats uses.
        ds = control.ExecuteSQL(1, "SELECT Count(UserID) AS Counter FROM Members WHERE Active='1' AND Deleted='0' AND PortalID='" & component.intPortalID & "' AND CreateDate >= '" & component.Format_Date(Today.Date, 1, 0) & "'")
        lToday = Val(component.openNull(ds.Tables(0).Rows(0)("Counter"), False))
        ds.Dispose()
        ' Online members are counted once each and only when their Location is not "Logout" and
        ' their CurrentStatus is not "DELETED".
        ds = control.ExecuteSQL(1, "SELECT Count(DISTINCT O.UserID) AS Counter FROM OnlineUsers AS O,Members AS M WHERE M.UserID=O.UserID AND O.Location <> 'Logout' AND O.CurrentStatus <> 'DELETED' AND M.PortalID='" & component.intPortalID & "'")
        lOnline = Val(component.openNull(ds.Tables(0).Rows(0)("Counter"), False))
        ds.Dispose()

        S.Send("<div class=""MemberStats"">")
        S.Send(component.LangText("Total Members: ~~" & lTotal & "~~", True) & "<br/>")
        S.Send(component.LangText("New Today: ~~" & lToday & "~~", True) & "<br/>")
        S.Send(component.LangText("Online Now: ~~" & lOnline & "~~", True))
        S.Send("</div>")
        Return S.HTMLsource
    End Function

    ''' <summary>The newest members of this portal with their photos.</summary>
    Public Function REP_Members_Newest() As String
        Dim S As New StringBlock
        Dim ds As DataSet
        Dim dr As DataRow

        ' The five newest active members come in CreateDate order. Upload_SQL_Select adds each
        ' one's module 63 upload as the FileName column for the photo.
        ds = control.ExecuteSQL(1, "SELECT TOP 5 M.UserID,M.Username," & component.Upload_SQL_Select("", 63, "1", "FileName", "M.UserID") & " FROM Members AS M WHERE M.Active='1' AND M.Deleted='0' AND M.PortalID='" & component.intPortalID & "' ORDER BY M.CreateDate DESC")
        S.Send("<div class=""NewestMembers"">")
        For Each dr In ds.Tables(0).Rows
            S.Send("<div>" & component.LoadImage(component.openNull(dr("FileName"), False), 63, 1, False, "", "") & " " & component.insHref("userinfo.aspx?UserID=" & component.openNull(dr("UserID"), False), HttpUtility.HtmlEncode(component.openNull(dr("Username"), False)), "", False) & "</div>")
        Next
        ds.Dispose()
        S.Send("</div>")
        Return S.HTMLsource
    End Function

    ''' <summary>The member's approved friends, online ones marked.</summary>
    Public Function REP_Friends() As String
        Dim S As New StringBlock
        Dim ds As DataSet
        Dim dr As DataRow

        ' Friends are shown only to signed-in members and only when FriendsEnable is "Yes".
        If component.Session_User_ID() = "" Or component.Setup(33, "FriendsEnable") <> "Yes" Then Return ""
        ' Friends are approved rows that this member added. The Online subquery counts the
        ' friend's OnlineUsers rows that are not at "Logout", and a count above 0 marks the friend
        ' online.
        ds = control.ExecuteSQL(1, "SELECT M.UserID,M.Username,(SELECT Count(UserID) FROM OnlineUsers WHERE UserID=M.UserID AND Location <> 'Logout') AS Online FROM FriendsList AS F,Members AS M WHERE M.UserID=F.AddedUserID AND F.UserID='" & component.FixWord(component.Session_User_ID()) & "' AND F.Approved='1' AND M.Deleted='0' ORDER BY M.Username")
        S.Send("<div class=""Friends"">")
        If ds.Tables(0).Rows.Count = 0 Then
            S.Send(component.LangText("You have not added any friends.", True))
        End If
        For Each dr In ds.Tables(0).Rows
            S.Send("<div>" & component.insHref("userinfo.aspx?UserID=" & component.openNull(dr("UserID"), False), HttpUtility.HtmlEncode(component.openNull(dr("Username"), False)), "", False) & IIf(Val(component.openNull(dr("Online"), False)) > 0, " <b>" & component.LangText("Online", True) & "</b>", "") & "</div>")
        Next
        ds.Dispose()
        S.Send("</div>")
        Return S.HTMLsource
    End Function

    ''' <summary>Who is online on this portal (the names for visitors who may see the list).</summary>
    Public Function REP_Whos_Online() As String
        Dim S As New StringBlock
        Dim ds As DataSet
        Dim dr As DataRow
        Dim arrNames As New ArrayList

        ds = control.ExecuteSQL(1, "SELECT DISTINCT M.Username,O.UserID FROM OnlineUsers AS O,Members AS M WHERE M.UserID=O.UserID AND O.Location <> 'Logout' AND O.CurrentStatus <> 'DELETED' AND M.PortalID='" & component.intPortalID & "' ORDER BY M.Username")
        S.Send("<div class=""WhosOnline"">")
        ' The member count is always shown. The names are listed only for visitors whose keys pass
        ' the WhosOnline security setting.
        S.Send(component.insHref("whoson.aspx", component.LangText("~~" & ds.Tables(0).Rows.Count & "~~ members online", True), "", False) & "<br/>")
        If component.CompareKeys(component.Security("WhosOnline"), True, "") = True Then
            For Each dr In ds.Tables(0).Rows
                arrNames.Add(component.insHref("userinfo.aspx?UserID=" & component.openNull(dr("UserID"), False), HttpUtility.HtmlEncode(component.openNull(dr("Username"), False)), "", False))
            Next
            ' The links are joined with ", " and no separator follows the last name.
            S.Send(String.Join(", ", CType(arrNames.ToArray(GetType(String)), String())))
        End If
        ds.Dispose()
        S.Send("</div>")
        Return S.HTMLsource
    End Function

    ''' <summary>The member's unread messages.</summary>
    Public Function REP_Messenger_Unread() As String
        Dim ds As DataSet
        Dim lUnread As Long

        If component.Session_User_ID() = "" Then Return ""
        ' Only messages to this member with ReadNew '0' are counted.
        ds = control.ExecuteSQL(1, "SELECT Count(ID) AS Counter FROM Messenger WHERE ReadNew='0' AND ToUserID='" & component.FixWord(component.Session_User_ID()) & "'")
        lUnread = Val(component.openNull(ds.Tables(0).Rows(0)("Counter"), False))
        ds.Dispose()
        Return "<div class=""UnreadMessages"">" & component.insHref("messenger.aspx", component.LangText("You have ~~" & lUnread & "~~ unread messages.", True), "", False) & "</div>"
    End Function

    ''' <summary>The member's postal code.</summary>
    Public Function REP_User_Postal_Code() As String
        If component.Session_User_ID() = "" Then Return ""
        Return HttpUtility.HtmlEncode(component.GetUserZip(component.Session_User_ID()))
    End Function

    ''' <summary>Who referred this visitor (Session ReferralID: a username, e-mail address or affiliate id).</summary>
    Public Function REP_Affiliate_Name() As String
        Dim ds As DataSet
        ' ReferralID is matched against the username, the e-mail address, or the numeric
        ' AffiliateID. Only the first active, undeleted match is shown.
        Dim sReferral As String = CStr(HttpContext.Current.Session("ReferralID"))
        Dim sReturn As String = ""

        If sReferral = "" Then Return ""
        ds = control.ExecuteSQL(1, "SELECT Username,WebsiteURL FROM Members WHERE (Username='" & component.FixWord(sReferral) & "' OR EmailAddress='" & component.FixWord(sReferral) & "' OR AffiliateID='" & Val(sReferral) & "') AND Active='1' AND Deleted='0'")
        If ds.Tables(0).Rows.Count > 0 Then
            sReturn = "<div class=""AffiliateInfo"">" & component.LangText("Referred by ~~" & HttpUtility.HtmlEncode(component.openNull(ds.Tables(0).Rows(0)("Username"), False)) & "~~", True) & "</div>"
        End If
        ds.Dispose()
        Return sReturn
    End Function

    ''' <summary>The member's affiliate figures: referrals, sales and payout (clsAffiliate).</summary>
    Public Function REP_Affiliate_Stats() As String
        Dim S As New StringBlock
        Dim objAffiliate As New clsAffiliate
        Dim ds As DataSet
        Dim sAffiliateID As String = ""
        Dim lReferrals As Long
        Dim dPayout As Double = 0
        Dim dSales As Double

        If component.Session_User_ID() = "" Then Return ""
        ds = control.ExecuteSQL(1, "SELECT AffiliateID FROM Members WHERE UserID='" & component.FixWord(component.Session_User_ID()) & "'")
        If ds.Tables(0).Rows.Count > 0 Then sAffiliateID = component.openNull(ds.Tables(0).Rows(0)("AffiliateID"), False)
        ds.Dispose()
        ' A member without an AffiliateID, or with one whose value is 0, gets an empty string.
        If Val(sAffiliateID) = 0 Then Return ""

        ds = control.ExecuteSQL(1, "SELECT Count(UserID) AS Counter FROM Members WHERE ReferralID='" & component.FixWord(sAffiliateID) & "' AND Deleted='0'")
        lReferrals = Val(component.openNull(ds.Tables(0).Rows(0)("Counter"), False))
        ds.Dispose()
        ' The sales figure is the call's return value. dPayout is printed afterwards as the
        ' commission.
        dSales = objAffiliate.PUB_Affiliate_Five_Level_Sales(sAffiliateID, dPayout, 0)

        S.Send("<div class=""AffiliateStats"">")
        S.Send(component.LangText("Affiliate ID: ~~" & sAffiliateID & "~~", True) & "<br/>")
        S.Send(component.LangText("Referrals: ~~" & lReferrals & "~~", True) & "<br/>")
        S.Send(component.LangText("Sales: ~~" & component.Format_Currency(dSales) & "~~", True) & "<br/>")
        S.Send(component.LangText("Commission: ~~" & component.Format_Currency(dPayout) & "~~", True))
        S.Send("</div>")
        Return S.HTMLsource
    End Function

#End Region

#Region "Site"

    ''' <summary>Page and unique views of this portal (table PageStats): today and in all.</summary>
    Public Function REP_Site_Stats() As String
        Dim S As New StringBlock
        Dim ds As DataSet
        Dim dr As DataRow
        Dim lViews, lUnique, lTodayViews, lTodayUnique As Long
        Dim sToday As String = component.Format_Date(Today.Date, 1, 0)

        ds = control.ExecuteSQL(1, "SELECT StatDate,PageViews,UniqueViews FROM PageStats WHERE PortalID='" & component.intPortalID & "'")
        ' The totals cover every PageStats row of the portal. Today's figures take only rows whose
        ' StatDate parses to today's date, so a row that does not parse adds to the totals only.
        For Each dr In ds.Tables(0).Rows
            lViews += Val(component.openNull(dr("PageViews"), False))
            lUnique += Val(component.openNull(dr("UniqueViews"), False))
            If IsDate(component.openNull(dr("StatDate"), False)) AndAlso CDate(component.openNull(dr("StatDate"), False)).Date = Today.Date Then
                lTodayViews += Val(component.openNull(dr("PageViews"), False))
                lTodayUnique += Val(component.openNull(dr("UniqueViews"), False))
            End If
        Next
        ds.Dispose()

        S.Send("<div class=""SiteStats"">")
        S.Send(component.LangText("Page Views Today: ~~" & lTodayViews & "~~", True) & "<br/>")
        S.Send(component.LangText("Visitors Today: ~~" & lTodayUnique & "~~", True) & "<br/>")
        S.Send(component.LangText("Total Page Views: ~~" & lViews & "~~", True) & "<br/>")
        S.Send(component.LangText("Total Visitors: ~~" & lUnique & "~~", True))
        S.Send("</div>")
        Return S.HTMLsource
    End Function

    ''' <summary>The stock symbols the member follows (the site's default list for guests), linked to stocks.aspx.</summary>
    Public Function REP_Stocks() As String
        Dim S As New StringBlock
        Dim ds As DataSet
        Dim sSymbols As String = ""
        Dim sSymbol As String

        If component.Session_User_ID() <> "" Then
            ds = control.ExecuteSQL(1, "SELECT Symbols FROM Stocks WHERE UserID='" & component.FixWord(component.Session_User_ID()) & "'")
            If ds.Tables(0).Rows.Count > 0 Then sSymbols = component.openNull(ds.Tables(0).Rows(0)("Symbols"), False)
            ds.Dispose()
        End If
        ' Guests use the site list from Setup 15, and so does a member with no saved list or an
        ' empty one.
        If sSymbols = "" Then sSymbols = component.Setup(15, "StocksSymbols")

        S.Send("<div class=""Stocks"">")
        ' Symbols are split on commas, trimmed and uppercased, and blanks are skipped. " msft,
        ' ,ibm" gives MSFT and IBM.
        For Each sSymbol In Split(sSymbols, ",")
            If Trim(sSymbol) <> "" Then S.Send(component.insHref("stocks.aspx", HttpUtility.HtmlEncode(UCase(Trim(sSymbol))), "", False) & "<br/>")
        Next
        S.Send(component.insHref("stocks.aspx", "Customize Stocks", "", True))
        S.Send("</div>")
        Return S.HTMLsource
    End Function

    ''' <summary>The visitor's cart (the open invoice, inCart): items and total, linked to viewcart.aspx.</summary>
    Public Function REP_View_Cart() As String
        Dim ds As DataSet
        Dim dr As DataRow
        ' A guest's cart is the invoice held in the session. For a member, the newest open cart
        ' invoice (inCart '1', OrderStatus '0') replaces it.
        Dim sInvoiceID As String = CStr(HttpContext.Current.Session("InvoiceID"))
        Dim lItems As Long
        Dim dTotal As Double

        If component.Session_User_ID() <> "" Then
            ds = control.ExecuteSQL(1, "SELECT InvoiceID FROM Invoices WHERE UserID='" & component.FixWord(component.Session_User_ID()) & "' AND inCart='1' AND OrderStatus='0' ORDER BY OrderDate DESC")
            If ds.Tables(0).Rows.Count > 0 Then sInvoiceID = component.openNull(ds.Tables(0).Rows(0)("InvoiceID"), False)
            ds.Dispose()
        End If
        If sInvoiceID <> "" Then
            ds = control.ExecuteSQL(1, "SELECT IP.UnitPrice,IP.RecurringPrice,IP.Quantity FROM Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND INV.inCart='1' AND INV.InvoiceID='" & component.FixWord(sInvoiceID) & "'")
            For Each dr In ds.Tables(0).Rows
                lItems += Val(component.openNull(dr("Quantity"), False))
                ' Each line adds its quantity to the item count and (UnitPrice + RecurringPrice) ×
                ' Quantity to the total. A line priced 10 plus 5 recurring, with quantity 2, adds
                ' 2 items and 30.
                dTotal += (Val(component.openNull(dr("UnitPrice"), False)) + Val(component.openNull(dr("RecurringPrice"), False))) * Val(component.openNull(dr("Quantity"), False))
            Next
            ds.Dispose()
        End If

        Return "<div class=""ViewCart"">" & component.insHref("viewcart.aspx", component.LangText("~~" & lItems & "~~ items in your cart", True), "", False) & "<br/>" & component.LangText("Total: ~~" & component.Format_Currency(dTotal) & "~~", True) & "</div>"
    End Function

    ''' <summary>The newsletters this visitor may join, posted to default.aspx?DoAction=JoinNewsletter.</summary>
    Public Function REP_Newsletters() As String
        Dim S As New StringBlock
        Dim ds As DataSet
        Dim dr As DataRow

        If component.Setup(24, "NewsLetEnable") <> "Enable" Then Return ""
        ' A newsletter is offered when its PortalIDs is empty, lists this portal, or lists -1. It
        ' is shown only when the visitor's keys pass its JoinKeys.
        ds = control.ExecuteSQL(1, "SELECT LetterID,NewsletName,JoinKeys FROM Newsletters WHERE PortalIDs='' OR PortalIDs LIKE '%|" & component.intPortalID & "|%' OR PortalIDs LIKE '%|-1|%' ORDER BY NewsletName")
        S.Send("<div id=""idNewsLetBox"" class=""Newsletters"">")
        ' The form posts into the frame named ajaxpublicframe, so joining does not leave the
        ' current page.
        S.Send(component.startForm("default.aspx?DoAction=JoinNewsletter", "frmNewsletters", "post", False, "ajaxpublicframe", ""))
        For Each dr In ds.Tables(0).Rows
            If component.CompareKeys(component.openNull(dr("JoinKeys"), False), True, "") = True Then
                ' Each checkbox is named by the LetterID, so the join action can tell which
                ' letters were ticked.
                S.Send(component.insCheckbox(component.openNull(dr("LetterID"), False), "1", "", "", "") & " " & HttpUtility.HtmlEncode(component.openNull(dr("NewsletName"), False)) & "<br/>")
            End If
        Next
        ds.Dispose()
        S.Send(component.insTextbox("EmailAddress", "120", "255", component.GetUserInformation("EmailAddress", ""), "Textbox", "", "", "", "", ""))
        S.Send(component.InsButton("Join", "javascript:document.frmNewsletters.submit()", "", "", "", "", ""))
        S.Send(component.endForm())
        S.Send("</div>")
        Return S.HTMLsource
    End Function

    ''' <summary>The portals to change to (default.aspx?DoAction=ChangePortal), the current one selected.</summary>
    Public Function REP_Portal_List() As String
        Dim S As New StringBlock
        Dim ds As DataSet
        Dim dr As DataRow

        ds = control.ExecuteSQL(1, "SELECT PortalID,PortalTitle FROM Portals WHERE Active='1' AND HideList='0' ORDER BY PortalTitle")
        S.Send("<select name=""PortalID"" class=""Dropdown"" onchange=""window.location='default.aspx?DoAction=ChangePortal&PortalID='+this.value"">")
        ' Option 0 stands for the main site and carries the site name.
        S.Send("<option value=""0"">" & HttpUtility.HtmlEncode(component.GetSiteName()) & "</option>")
        For Each dr In ds.Tables(0).Rows
            ' The option whose PortalID equals the current portal is preselected.
            S.Send("<option value=""" & component.openNull(dr("PortalID"), False) & """" & IIf(Val(component.openNull(dr("PortalID"), False)) = component.intPortalID, " selected=""selected""", "") & ">" & HttpUtility.HtmlEncode(component.openNull(dr("PortalTitle"), False)) & "</option>")
        Next
        ds.Dispose()
        S.Send("</select>")
        Return S.HTMLsource
    End Function

    ''' <summary>The languages of the site (skins\public\xml\lang&lt;code&gt;.xml), changed through default.aspx?DoAction=ChangeLang.</summary>
    Public Function REP_Languages() As String
        Dim S As New StringBlock
        ' The backslashes in the path are converted to the platform's separator.
        Dim sDir As String = Replace(component.GetDirValue("SkinsDir", False) & "public\xml\", "\", Path.DirectorySeparatorChar)
        Dim sCurrent As String = CStr(HttpContext.Current.Session("UserLang"))
        Dim sFile, sCode As String

        ' Without a language in the session, the site language is marked as current.
        If sCurrent = "" Then sCurrent = component.GetSiteLanguage()
        S.Send("<select name=""Language"" class=""Dropdown"" onchange=""window.location='default.aspx?DoAction=ChangeLang&Language='+this.value"">")
        If Directory.Exists(sDir) Then
            For Each sFile In Directory.GetFiles(sDir, "lang*.xml")
                ' Mid from position 5 drops the four letters of "lang", so "langen.xml" gives the
                ' code "en".
                sCode = Mid(Path.GetFileNameWithoutExtension(sFile), 5)
                ' Codes are compared ignoring case and shown uppercased.
                S.Send("<option value=""" & HttpUtility.HtmlAttributeEncode(sCode) & """" & IIf(UCase(sCode) = UCase(sCurrent), " selected=""selected""", "") & ">" & HttpUtility.HtmlEncode(UCase(sCode)) & "</option>")
            Next
        End If
        S.Send("</select>")
        Return S.HTMLsource
    End Function

    ''' <summary>The site search box (search.aspx).</summary>
    Public Function REP_Search_Engine() As String
        Dim S As New StringBlock
        S.Send(component.startForm("search.aspx", "frmSearchSite", "get", False, "", ""))
        ' The box keeps the keywords of the current request, so a results page shows what was
        ' searched.
        S.Send(component.insTextbox("Keywords", "120", "200", component.Request("Keywords", True), "Textbox", "", "", "", "", ""))
        S.Send(component.InsButton("Search", "javascript:document.frmSearchSite.submit()", "", "", "", "", ""))
        S.Send(component.endForm())
        Return S.HTMLsource
    End Function

    ''' <summary>The address of the site logo (no leading "/"): the portal's uploaded logo, else the site's LogoURL.</summary>
    Public Function REP_Site_Logo() As String
        Dim ds As DataSet
        Dim sLogo As String = ""

        ' A portal's own logo is its module 60 upload, keyed by the portal id, in the image
        ' directory.
        If component.intPortalID > 0 Then
            ds = control.ExecuteSQL(1, "SELECT FileName FROM Uploads WHERE ModuleID='60' AND UniqueID='" & component.intPortalID & "'")
            If ds.Tables(0).Rows.Count > 0 AndAlso component.openNull(ds.Tables(0).Rows(0)("FileName"), False) <> "" Then sLogo = component.GetDirValue("ImageDir", True) & component.openNull(ds.Tables(0).Rows(0)("FileName"), False)
            ds.Dispose()
        End If
        ' Without a portal logo, LogoURL from Setup 993 is used, and failing that logo.gif in the
        ' image directory.
        If sLogo = "" Then sLogo = component.Setup(993, "LogoURL")
        If sLogo = "" Then sLogo = component.GetDirValue("ImageDir", True) & "logo.gif"
        ' Every leading "/" is removed, so "/images/logo.gif" becomes "images/logo.gif".
        Return sLogo.TrimStart("/"c)
    End Function

#End Region

End Class
