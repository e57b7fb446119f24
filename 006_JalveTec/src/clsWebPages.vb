Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web.HttpContext

''' <summary>
''' Builds and processes the admin screens for web pages and menu links stored in ModulesNPages,
''' plus per-category page text in CategoriesPages and portal copies in PortalPages. The list,
''' editor and popup methods return HTML strings built from request values and query results. The
''' save, delete, enable and reorder subs write rows and then redirect or clear the cache. Rows with
''' PageID 200 are content pages, created by ADM_Page_Save, and rows with PageID 201 are links,
''' created by ADM_External_Link_Save. That value decides which editor, which keys and which list
''' controls apply.
''' </summary>
Public Class clsWebPages
    ''' <summary>
    ''' Every SQL statement in the class goes through this field's ExecuteSQL. Wherever rows are
    ''' needed, the result is read as a DataSet and indexed through Tables(0).
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Supplies the helpers used throughout the class: request reading, the FixWord wrapper applied
    ''' to request text before it is placed in SQL, security key lookups and checks, redirects, and
    ''' the HTML builders.
    ''' </summary>
    Dim component As New clsFunctions
    Const GetModuleID As Long = 0

    ''' <summary>
    ''' Picks the key set that guards the page editor. A PageID 200 row requested with
    ''' DoAction=EditPage uses its own EditKeys; everything else uses the AdminEditPage keys.
    ''' ADM_Page_Modify and ADM_Page_Save apply the same PageID 200 rule, so a change here should be
    ''' mirrored there.
    ''' </summary>
    Public Function ADM_WebPages_Security() As String
        Dim DSources As New DataSet()
        ' The ID comes straight from the request, and only the first matching row is inspected.
        DSources = control.ExecuteSQL(1, "SELECT * FROM ModulesNPages WHERE ID='" & component.FixWord(component.Request("ID")) & "'")
        If DSources.Tables(0).Rows.Count > 0 Then
            ' Both conditions must hold. For example, a PageID 200 row opened with
            ' DoAction=EditLink still gets the AdminEditPage keys.
            If Val(component.openNull(DSources.Tables(0).Rows(0)("PageID"))) = 200 And component.Request("DoAction") = "EditPage" Then
                ADM_WebPages_Security = component.openNull(DSources.Tables(0).Rows(0)("EditKeys"))
            Else
                ADM_WebPages_Security = component.Security("AdminEditPage")
            End If
        Else
            ' An ID that matches no row, including an empty one, also falls back to the
            ' AdminEditPage keys.
            ADM_WebPages_Security = component.Security("AdminEditPage")
        End If
    End Function

    ''' <summary>
    ''' Renders one page of the admin list for a menu, or for a keyword search, and returns it as
    ''' HTML. Matching IDs are read once, ordered by Weight then LinkText. Each row in the visible
    ''' slice is then reloaded by ID to fill its five columns. The page size comes from the
    ''' RecPerAPage setting, and the current page comes from the Page request value.
    ''' </summary>
    Public Function ADM_Main_Pages(ByVal intMenuID As Long) As String
        Dim recnum As Integer, c As Integer, TotalPages As Integer, CurPage As Integer
        Dim StartNumber As Integer, StartRec As Integer, EndNumber As Integer, NumOfRecs As Integer
        Dim strURL As String, strEnableWID As String
        Dim TotalUnabled As Long, TotalEnabled As Long, SQL As String
        Dim DScounter As New DataSet(), Header As ArrayList = New ArrayList(), Fields As ArrayList = New ArrayList()

        Dim IP As New StringBlock
        StartNumber = 0 : StartRec = 0 : recnum = 0 : NumOfRecs = 0 : TotalPages = 0 : CurPage = 0 : EndNumber = 0
        strURL = "" : strEnableWID = "" : TotalEnabled = 0 : TotalUnabled = 0 : SQL = ""

        SQL = "SELECT ID FROM ModulesNPages WHERE Activated='1' AND UserPageName <> '' AND Enable='1' AND MenuID='" & intMenuID & "'"
        DScounter = control.ExecuteSQL(1, SQL)
        TotalEnabled = DScounter.Tables(0).Rows.Count
        DScounter.Dispose()
        SQL = "SELECT ID FROM ModulesNPages WHERE Activated=1 AND UserPageName <> '' AND Enable=0 AND MenuID='" & intMenuID & "'"
        DScounter = control.ExecuteSQL(1, SQL)
        TotalUnabled = DScounter.Tables(0).Rows.Count
        DScounter.Dispose()

        If component.Request("Keywords") <> "" Then
            ' With keywords, the menu filter is not applied. In SQL, AND binds before OR, so a row
            ' matches in either of two cases, in any menu. The first is a LinkText match on an
            ' activated row with a nonzero PageID. The second is a Description match on an
            ' activated row that has a UserPageName.
            SQL = "SELECT ID FROM ModulesNPages WHERE LinkText LIKE '%" & component.FixWord(component.Request("Keywords")) & "%' AND Activated='1' AND PageID <> 0 OR Description LIKE '%" & component.FixWord(component.Request("Keywords")) & "%' AND Activated=1 AND UserPageName <> '' ORDER BY Weight, LinkText"
        Else
            ' Without keywords, only activated rows of this menu with a nonzero PageID are listed.
            SQL = "SELECT ID FROM ModulesNPages WHERE Activated='1' AND PageID <> '0' AND MenuID='" & intMenuID & "' ORDER BY Weight, LinkText"
        End If
        DScounter = control.ExecuteSQL(1, SQL)
        ' When nothing matches, only an error paragraph is emitted: no form, no paging and no
        ' search box.
        If DScounter.Tables(0).Rows.Count = 0 Then
            IP.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no pages to list for this menu.", True) & "</p>")
        Else
            ' Everything up to endForm sits in one posted form. The row checkboxes named PageID
            ' and the DoAction filter are therefore submitted together when the delete action is
            ' chosen.
            IP.Send(component.startForm("/cwadmin/admwpages.aspx", "UserList", "post"))
            ' MenuID and Page are posted back so the handler can return to the same menu and list
            ' page after the action.
            IP.Send(component.insHidden("MenuID", CStr(intMenuID)))
            IP.Send(component.insHidden("Page", component.Request("Page")))
            ' The filter table pairs the label "Delete pages" with the value Delete and ties it to
            ' the DoAction field of the UserList form.
            Header.Add("Delete pages") : Fields.Add("Delete")
            IP.Send(component.drawFilterTable(Header, Fields, "UserList", , "DoAction"))

            IP.Send(component.startTable())
            IP.Send(component.drawTitleBar("Manage Web Pages", "5"))
            IP.Send(component.startRow())
            ' The header checkbox's inline script passes its checked state to boxcheck for the
            ' whole form. This toggles every row checkbox at once.
            IP.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", , , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            IP.Send(component.drawColumn(2, 0, "Page Name", True))
            IP.Send(component.drawColumn(3, 0, "Order", True))
            IP.Send(component.drawColumn(4, 0, "Enabled", True))
            IP.Send(component.drawColumn(5, 0, "URL", True))
            IP.Send(component.endRow())

            ' Page numbers are 1-based. A missing, zero or non-numeric Page value becomes 0
            ' through Val and is treated as page 1 below.
            StartNumber = Val(component.Request("Page"))
            ' NumOfRecs is one less than the configured page size because the loop bounds below
            ' are inclusive.
            NumOfRecs = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            ' TotalPages holds the number of matching rows, not a page count. PageList and
            ' insWeight both receive it as that row count.
            TotalPages = DScounter.Tables(0).Rows.Count
            CurPage = If(NumOfRecs > 0, CInt(TotalPages / NumOfRecs), 0)
            If TotalPages Mod 20 <> 0 Then
                CurPage = CurPage
            End If
            ' Page 1 starts at row index 0.
            If StartNumber <= 1 Then
                StartRec = 0 : StartNumber = 1
            Else
                ' The start offset equals (page - 1) times the page size. With RecPerAPage 20,
                ' NumOfRecs is 19, and page 2 gives 2*19 - 19 + 2 - 1 = 20.
                StartRec = StartNumber * NumOfRecs - NumOfRecs + StartNumber - 1
            End If
            ' EndNumber is inclusive: a start of 20 plus 19 gives 39, which is twenty rows. When
            ' fewer rows exist, it is clamped to the last index; for example, 25 rows gives 24.
            EndNumber = StartRec + NumOfRecs
            If TotalPages < EndNumber Then
                EndNumber = TotalPages - 1
            End If
            ' recnum is incremented before each row, so the first row drawn uses 2. It is passed
            ' to startRow and drawColumn, and it also yields the row position given to insWeight.
            recnum = 1
            Dim DSedit As New DataSet()
            For c = StartRec To EndNumber
                ' This catches the case where the row count equals EndNumber exactly, such as 39
                ' rows on page 2. The clamp above does not fire then, so the loop stops here
                ' before indexing past the last row.
                If DScounter.Tables(0).Rows.Count = c Then
                    Exit For
                End If
                recnum = recnum + 1
                ' Each listed row is reloaded by its ID, one query per row, to get the columns the
                ' list needs.
                SQL = "SELECT ID,Activated,UserPageName,MenuID,PageID,ModuleID,LinkText,Description,Weight,Enable FROM ModulesNPages WHERE ID='" & component.openNull(DScounter.Tables(0).Rows(c)("ID"), True) & "'"
                DSedit = control.ExecuteSQL(1, SQL)

                ' AND binds before OR, so the edit-page link is used whenever PageID is below 201.
                ' PageID 201 rows get the link editor instead, and larger PageID values get no
                ' link. Both URLs carry the menu, list page and portal so the editor can come back
                ' to this spot.
                If Val(component.openNull(DSedit.Tables(0).Rows(0)("PageID"), False)) < 201 Or Val(component.openNull(DSedit.Tables(0).Rows(0)("ModuleID"), False)) = 0 And Val(component.openNull(DSedit.Tables(0).Rows(0)("PageID"), False)) = 0 Then
                    strURL = "/cwadmin/admwpages.aspx?DoAction=EditPage&ID=" & component.openNull(DSedit.Tables(0).Rows(0)("ID")) & "&MenuID=" & clsEncoding.UrlEncode(component.Request("MenuID")) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page")) & "&PortalID=" & component.intPortalID
                ElseIf Val(component.openNull(DSedit.Tables(0).Rows(0)("PageID"), False)) = 201 Then
                    strURL = "/cwadmin/admwpages.aspx?PageID=" & component.openNull(DSedit.Tables(0).Rows(0)("ID")) & "&DoAction=EditLink&MenuID=" & clsEncoding.UrlEncode(component.Request("MenuID")) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page")) & "&PortalID=" & component.intPortalID
                Else
                    strURL = ""
                End If

                IP.Send(component.startRow(recnum))
                ' Only PageID 200 and 201 rows get a delete checkbox, so other rows cannot be
                ' selected for ADM_Page_Delete from this list.
                If Val(component.openNull(DSedit.Tables(0).Rows(0)("PageID"), False)) = 200 Or Val(component.openNull(DSedit.Tables(0).Rows(0)("PageID"), False)) = 201 Then
                    IP.Send(component.drawColumn(1, recnum, component.insCheckbox("PageID", component.openNull(DSedit.Tables(0).Rows(0)("ID"))), False))
                Else
                    IP.Send(component.drawColumn(1, recnum, "", False))
                End If
                IP.Send(component.drawColumn(2, recnum, component.openNull(DSedit.Tables(0).Rows(0)("LinkText")), False, , , strURL))
                ' The position given to insWeight counts across pages as StartRec + recnum - 1.
                ' The first row of page 1 is 0 + 2 - 1 = 1, and the first row of page 2 (page size
                ' 20) is 20 + 2 - 1 = 21. The base URL ends in & so insWeight can append more
                ' parameters, and UpdateWeight is the action name it receives.
                IP.Send(component.drawColumn(3, recnum, component.insWeight(TotalPages, StartRec + recnum - 1, "/cwadmin/admwpages.aspx?ID=" & component.openNull(DSedit.Tables(0).Rows(0)("ID")) & "&MenuID=" & intMenuID & "&Page=" & clsEncoding.UrlEncode(component.Request("Page")) & "&PortalID=" & component.intPortalID & "&", "UpdateWeight"), False))
                ' The Enabled link always requests the opposite state: Enabled=0 for an enabled
                ' row and Enabled=1 otherwise. It sends the PageID and Enabled values that
                ' ADM_Page_Enable reads.
                If component.openBoolean(DSedit.Tables(0).Rows(0)("Enable")) = True Then
                    IP.Send(component.drawColumn(4, recnum, component.insHref("/cwadmin/admwpages.aspx?PageID=" & component.openNull(DSedit.Tables(0).Rows(0)("ID")) & "&MenuID=" & clsEncoding.UrlEncode(component.Request("MenuID")) & "&Enabled=0&Page=" & clsEncoding.UrlEncode(component.Request("Page")) & "&PortalID=" & component.intPortalID, component.LangText("Yes", True)), False))
                Else
                    IP.Send(component.drawColumn(4, recnum, component.insHref("/cwadmin/admwpages.aspx?PageID=" & component.openNull(DSedit.Tables(0).Rows(0)("ID")) & "&MenuID=" & clsEncoding.UrlEncode(component.Request("MenuID")) & "&Enabled=1&Page=" & clsEncoding.UrlEncode(component.Request("Page")) & "&PortalID=" & component.intPortalID, component.LangText("No", True)), False))
                End If
                ' Only PageID 200 rows have a public view address. Their button shows that
                ' address, built from the row ID, in an alert box rather than navigating. Other
                ' rows show N/A, linked to the same edit URL as the name column, which is empty
                ' above PageID 201.
                If Val(component.openNull(DSedit.Tables(0).Rows(0)("PageID"), False)) = 200 Then
                    IP.Send(component.drawColumn(5, recnum, component.InsButton("URL", "javascript:" & component.Verify_Alert_Box("Page URL", "/viewpage.aspx?ID=" & component.openNull(DSedit.Tables(0).Rows(0)("ID")), , , True, True, "400")), False))
                Else
                    IP.Send(component.drawColumn(5, recnum, component.LangText("N/A", True), False, , , strURL))
                End If
                IP.Send(component.endRow())

                ' Disposed inside the loop because DSedit is reassigned on every pass.
                DSedit.Dispose()
            Next c
            IP.Send(component.endTable())
            IP.Send(component.endForm())
            ' PageList receives the row count, NumOfRecs (page size minus one) and the current
            ' page. Its base URL ends in & so further parameters can be appended.
            IP.Send(component.PageList(TotalPages, NumOfRecs, StartNumber, "/cwadmin/admwpages.aspx?MenuID=" & intMenuID & "&PortalID=" & component.intPortalID & "&"))

            ' The search form posts Keywords back to the list handler, with the box prefilled from
            ' the current Keywords value.
            IP.Send(component.startForm("/cwadmin/admwpages.aspx?PortalID=" & component.intPortalID, "Search", "post"))
            IP.Send("<p><b>" & component.LangText("Find a Page:", True) & "</b> " & component.insTextbox("Keywords", "100", "100", component.Request("Keywords")))
            IP.Send(component.InsButton("Go", "javascript:document.Search.submit()") & "</p>")
            IP.Send(component.endForm())
        End If
        ' DScounter is disposed on both the empty and the non-empty path.
        DScounter.Dispose()

        ADM_Main_Pages = IP.HTMLsource
    End Function

    ''' <summary>
    ''' Moves the page named by the request ID to the request NewWeight within one menu. Pass 1
    ''' renumbers every other active page in the menu 1..n in Weight, LinkText order. The moved page
    ''' then gets NewWeight. Pass 2 takes the others whose weight is at or above NewWeight and
    ''' renumbers them from n+1, so they sort behind it. For example, with A, B, C, D and D moved to
    ''' 2: pass 1 gives A1 B2 C3, D becomes 2, pass 2 gives B4 C5, and the final order is A D B C.
    ''' </summary>
    Public Sub ADM_Page_Weight_Save(ByVal intMenuID As Long)
        Dim SQL As String, DSpass As DataSet, Counter As Long = 0
        SQL = ""

        ' The key check runs before any update. On failure it redirects to the error page and
        ' exits without touching any weight.
        component.RequireLogin(component.Security("AdminEditPage"))
        If component.CompareKeys(component.Security("AdminEditPage")) = False Then Call component.Redirect("/cwadmin/error.aspx?ErrorID=19519195") : Exit Sub

        DSpass = New DataSet
        SQL = "SELECT ID,Weight,UserPageName,MenuID,Activated FROM ModulesNPages WHERE ID <> '" & component.FixWord(component.Request("ID")) & "' AND UserPageName <> '' AND MenuID='" & intMenuID & "' AND Activated='1' ORDER BY Weight, LinkText"
        DSpass = control.ExecuteSQL(1, SQL)
        If DSpass.Tables(0).Rows.Count > 0 Then
            For Each Row As DataRow In DSpass.Tables(0).Rows
                ' Counter is not reset between passes, so pages moved in pass 2 are numbered after
                ' every weight assigned in pass 1.
                Counter = Counter + 1
                Call control.ExecuteSQL(1, "UPDATE ModulesNPages SET Weight='" & Counter & "' WHERE ID='" & component.openNull(Row("ID"), True) & "'")
            Next
        End If : DSpass.Dispose()
        ' This write must come after pass 1 and before pass 2, because pass 2 selects by the dense
        ' weights that pass 1 has just assigned.
        Call control.ExecuteSQL(1, "UPDATE ModulesNPages SET Weight='" & component.FixWord(component.Request("NewWeight")) & "' WHERE ID='" & component.FixWord(component.Request("ID")) & "'")

        SQL = "SELECT ID,Weight,UserPageName,MenuID,Activated FROM ModulesNPages WHERE ID <> '" & component.FixWord(component.Request("ID")) & "' AND Weight >= '" & component.FixWord(component.Request("NewWeight")) & "' AND UserPageName <> '' AND MenuID='" & intMenuID & "' AND Activated='1' ORDER BY Weight, LinkText"
        DSpass = control.ExecuteSQL(1, SQL)
        If DSpass.Tables(0).Rows.Count > 0 Then
            For Each Row As DataRow In DSpass.Tables(0).Rows
                Counter = Counter + 1
                Call control.ExecuteSQL(1, "UPDATE ModulesNPages SET Weight='" & Counter & "' WHERE ID='" & component.openNull(Row("ID"), True) & "'")
            Next
        End If : DSpass.Dispose()

        ' Cache_Remove is called only after both passes and the moved row have been written.
        Call component.Cache_Remove()
    End Sub

    ''' <summary>
    ''' Builds the page editor form from one of three sources. Category mode (CatID and ModuleID
    ''' both given) loads category text. ModuleID alone loads a module's page, from PortalPages when
    ''' a portal is active and otherwise from ModulesNPages. Otherwise the page is loaded by ID. If
    ''' no row matches, the form switches to create mode. Hidden fields mirror the request values
    ''' ADM_Page_Save reads. The result is HTML, except that a failed key check returns only
    ''' Error_Show(300).
    ''' </summary>
    Public Function ADM_Page_Modify() As String
        Dim IP As New StringBlock, MenuLinks As Boolean, MenuID As Long, DSlinks As DataSet
        Dim strLabel As String, Title As String, PID As String, Security As String, PageTitle As String, RewriteURL As String
        Dim strPageText As String, AccessKeys As String, PageKeys As String, PageName As String, Keywords As String
        Dim Description As String, ModuleID As Long, AddEdit As String, PageID As Long, PageSQL As String
        Dim KeyList As String, x As Long
        Security = ""
        AccessKeys = ""
        PageKeys = ""
        PageID = 0
        strPageText = ""
        PageName = ""
        PID = ""
        Title = ""
        ModuleID = 0
        MenuID = 0
        MenuLinks = False
        strLabel = ""
        RewriteURL = ""
        PageTitle = ""
        Description = ""
        Keywords = ""
        AddEdit = ""
        x = 0
        KeyList = ""
        PageSQL = ""

        ' Category mode edits only the PageText stored per category, module and portal. AddEdit is
        ' "Edit" even when no CategoriesPages row exists yet, because ADM_Page_Save decides
        ' between insert and update with its own lookup.
        If component.Request("CatID") <> "" And component.Request("ModuleID") <> "" Then
            Dim mt As New clsTemplate
            ' The module's admin top menu is emitted first, so it appears above the script and the
            ' form.
            IP.Send(mt.Menu_Admin_Top_Menu(Val(component.Request("ModuleID"))))
            ModuleID = Val(component.Request("ModuleID"))
            Title = "Edit Web Page"
            Security = component.Security("AdminEditPage")
            ' Category text is scoped by CatID, ModuleID and the current portal. Only PageText is
            ' read, so every other editor field keeps its blank default.
            DSlinks = control.ExecuteSQL(1, "SELECT PageText FROM CategoriesPages WHERE CatID='" & component.FixWord(component.Request("CatID")) & "' AND ModuleID='" & component.FixWord(component.Request("ModuleID")) & "' AND PortalID='" & component.intPortalID & "'")
            If DSlinks.Tables(0).Rows.Count > 0 Then
                strPageText = component.openNull(DSlinks.Tables(0).Rows(0)("PageText"))
            End If : DSlinks.Dispose()
            AddEdit = "Edit"
        Else
            If Val(component.Request("ModuleID")) <> 0 Then
                Dim mt As New clsTemplate
                IP.Send(mt.Menu_Admin_Top_Menu(Val(component.Request("ModuleID"))))
                ' With a portal active, the module's page is taken from PortalPages for this
                ' PortalID, matched on PageID equal to the requested ModuleID.
                If component.intPortalID > 0 Then
                    PageSQL = "SELECT PP.*," & component.ISAPI_SQL_Select("PP.ID") & " FROM PortalPages AS PP WHERE PP.PortalID='" & component.intPortalID & "' AND PP.PageID='" & component.FixWord(component.Request("ModuleID")) & "'"
                Else
                    PageSQL = "SELECT MP.*," & component.ISAPI_SQL_Select("MP.ID") & " FROM ModulesNPages AS MP WHERE MP.ModuleID='" & component.FixWord(component.Request("ModuleID")) & "'"
                End If
                ModuleID = Val(component.Request("ModuleID"))
            Else
                ' Without a ModuleID, the page is found by the request ID alone.
                PageSQL = "SELECT MP.*," & component.ISAPI_SQL_Select("MP.ID") & " FROM ModulesNPages AS MP WHERE MP.ID='" & component.FixWord(component.Request("ID")) & "'"
            End If
            Dim DSp As New DataSet()
            DSp = control.ExecuteSQL(1, PageSQL)

            ' Create mode defaults: the new page gets every access key, the AdminEditPage keys as
            ' its edit keys, PageID 200, the requested menu and Enabled set to Yes.
            If DSp.Tables(0).Rows.Count = 0 Then
                Title = "Create Web Page"
                Security = component.Security("AdminEditPage")
                Dim DSd As New DataSet()
                DSd = control.ExecuteSQL(1, "SELECT * FROM AccessKeys ORDER BY ID") : x = 0
                For Each Row As DataRow In DSd.Tables(0).Rows
                    x = x + 1
                    ' The first ID is added without a leading comma. IDs 1, 2 and 5 give "1,2,5",
                    ' and an empty AccessKeys table gives an empty list.
                    If x = 1 Then
                        KeyList = KeyList & component.openNull(Row("ID"))
                    Else
                        KeyList = KeyList & "," & component.openNull(Row("ID"))
                    End If
                Next : DSd.Dispose()
                AccessKeys = KeyList
                PageKeys = component.Security("AdminEditPage")
                PageID = 200
                MenuID = Val(component.Request("MenuID"))
                MenuLinks = True
                AddEdit = "Add"
            Else
                ' An explicit request ID takes precedence. For module lookups, the row's own ID is
                ' used so the save targets that record.
                If component.Request("ID") <> "" Then
                    PID = component.Request("ID")
                Else
                    PID = component.openNull(DSp.Tables(0).Rows(0)("ID"))
                End If
                ' Same rule as ADM_WebPages_Security: PageID 200 rows are guarded by their own
                ' EditKeys, and all other rows by AdminEditPage.
                If Val(component.openNull(DSp.Tables(0).Rows(0)("PageID"), False)) = 200 Then
                    Security = component.openNull(DSp.Tables(0).Rows(0)("EditKeys"))
                Else
                    Security = component.Security("AdminEditPage")
                End If
                Title = "Edit Web Page"
                RewriteURL = component.openNull(DSp.Tables(0).Rows(0)("ISAPIURL"))
                PageTitle = component.openNull(DSp.Tables(0).Rows(0)("PageTitle"))
                PageName = component.openNull(DSp.Tables(0).Rows(0)("UserPageName"))
                ' Key lists are loaded only on the main site. With a portal active, AccessKeys and
                ' PageKeys stay empty.
                If component.intPortalID = 0 Then
                    AccessKeys = component.openNull(DSp.Tables(0).Rows(0)("AccessKeys"))
                    PageKeys = component.openNull(DSp.Tables(0).Rows(0)("EditKeys"))
                End If
                ' PageID and MenuID decide which controls are emitted below: the Enabled select,
                ' the menu list, the key lists and the URL Rewrite box.
                PageID = CLng(component.openNull(DSp.Tables(0).Rows(0)("PageID"), False))
                strPageText = component.openNull(DSp.Tables(0).Rows(0)("PageText"))
                MenuID = CLng(component.openNull(DSp.Tables(0).Rows(0)("MenuID"), False))
                ' MenuLinks holds the row's Enable flag and later preselects the Enabled dropdown.
                MenuLinks = component.openBoolean(DSp.Tables(0).Rows(0)("Enable"))
                strLabel = component.openNull(DSp.Tables(0).Rows(0)("LinkText"))
                Description = component.openNull(DSp.Tables(0).Rows(0)("Description"))
                Keywords = component.openNull(DSp.Tables(0).Rows(0)("Keywords"))
                AddEdit = "Edit"
            End If
            DSp.Dispose()
        End If

        ' The Verify script is built before the key check. If the check fails, everything built so
        ' far, script included, is dropped and only the error markup is returned.
        IP.Send("<script type=""text/javascript"" language=""JavaScript"">")
        IP.Send("function Verify()")
        IP.Send("{")
        IP.Send("var atext = '';")
        If component.Request("CatID") <> "" And component.Request("ModuleID") <> "" Then
            IP.Send(component.Verify_Form("frmWebPages", "txtContent", "Page Text", "WYSIWYG", , , , "Verify"))
        Else
            ' Sel1 and Sel2 are filled from the key lists only for PageID 200 or 0. Keep this test
            ' in step with the one further down that emits those lists; in the other case that
            ' code writes Sel1 and Sel2 as hidden zeros.
            If PageID = 200 Or PageID = 0 Then
                IP.Send("document.frmWebPages.Sel1.value = GatherIDs(document.frmWebPages.SelItems1);")
                IP.Send("document.frmWebPages.Sel2.value = GatherIDs(document.frmWebPages.SelItems2);")
            End If
            IP.Send(component.Verify_Form("frmWebPages", "SelPageIDs", , , , "SelPages", "GatherIDs", "Verify"))
            IP.Send(component.Verify_Form("frmWebPages", "txtContent", "Page Text", "WYSIWYG", , , , "Verify"))
            ' Link Text is required for normal pages. Category mode skips this check, and it also
            ' hides the Link Text box once the page renders.
            IP.Send("if (document.frmWebPages.LinkText.value == ''){")
            IP.Send(component.Verify_Alert_Box("The Following Fields Are Required:", "Link Text: Required field", , True, True, True, "400"))
            IP.Send("return false;}")
        End If
        IP.Send("document.frmWebPages.submit();")
        IP.Send("}")
        IP.Send("</script>")
        ' RequireLogin and CompareKeys use the key set chosen above. PageID 200 pages can
        ' therefore grant editing to keys other than AdminEditPage.
        component.RequireLogin(Security)
        If component.CompareKeys(Security) = False Then
            ADM_Page_Modify = component.Error_Show(300) : Exit Function
        End If
        ' The two tab functions switch between the Main panel, which holds the editor, and the SEO
        ' panel. The SEO panel starts hidden.
        IP.Send("<script type=""text/javascript"" language=""JavaScript"">")
        IP.Send("function showPageMain()")
        IP.Send("{")
        IP.Send("document.getElementById('idEditor').style.display='';")
        IP.Send("document.getElementById('idPageMain').style.display='';")
        IP.Send("document.getElementById('idPageSEO').style.display='none';")
        IP.Send("}")
        IP.Send("function showPageSEO()")
        IP.Send("{")
        IP.Send("document.getElementById('idEditor').style.display='none';")
        IP.Send("document.getElementById('idPageMain').style.display='none';")
        IP.Send("document.getElementById('idPageSEO').style.display='';")
        IP.Send("}")
        IP.Send("</script>")
        ' ADM_Page_Save's redirects add Saved=Success after a save.
        If component.Request("Saved") = "Success" Then
            IP.Send("<p class=""successMsg"">" & component.LangText("Web Page has been successfully saved.", True) & "</p>")
        End If
        IP.Send(component.startFieldset("/cwadmin/admwpages.aspx?DoAction=SavePage", Title, "WebPages"))
        ' These hidden fields carry the mode and context to ADM_Page_Save, which branches on
        ' CatID/ModuleID, AddEdit and isAdmin.
        IP.Send(component.insHidden("PortalID", component.intPortalID))
        IP.Send(component.insHidden("AddEdit", AddEdit))
        IP.Send(component.insHidden("PageID", CStr(PageID)))
        IP.Send(component.insHidden("ModuleID", component.Request("ModuleID")))
        IP.Send(component.insHidden("CatID", component.Request("CatID")))
        IP.Send(component.insHidden("ShowCat", component.Request("ShowCat")))
        IP.Send(component.insHidden("Page", component.Request("Page")))
        IP.Send(component.insHidden("TopMenu", component.Request("TopMenu")))
        IP.Send("<div id=""editorTitle"">| " & component.insHref("javascript:showPageMain()", "Main") & " | " & component.insHref("javascript:showPageSEO()", "SEO") & " |<br/></div>")
        ' isAdmin=Yes makes ADM_Page_Save return to the module editor or the menu list instead of
        ' reopening this page by ID.
        If component.isAdmin = True Then
            IP.Send(component.insHidden("isAdmin", "Yes"))
        End If
        ' ID is the row key for the save's UPDATE. In create mode PID is empty.
        IP.Send(component.insHidden("ID", PID))
        IP.Send("<div id=""idPageSEO"" style=""display:none;"">")
        IP.Send(component.makeLabel("Page Title"))
        IP.Send(component.insTextbox("PageTitle", "300", "150", PageTitle) & "<br/>")
        ' The URL Rewrite box appears only for AddPage requests or PageID 200 pages.
        If component.Request("DoAction") = "AddPage" Or PageID = 200 Then
            IP.Send(component.makeLabel("URL Rewrite"))
            IP.Send(component.insTextbox("ISAPIURL", "300", "100", RewriteURL) & "<br/>")
        End If
        IP.Send(component.makeLabel("Description"))
        IP.Send(component.insTextarea("Description", "300", "40", Description) & "<br/>")
        IP.Send(component.makeLabel("Keywords"))
        IP.Send(component.insTextarea("Keywords", "300", "40", Keywords) & "<br/>")
        IP.Send("</div>")

        IP.Send("<div id=""idPageMain"">")
        ' ShowCat=True adds a category dropdown for the module, bound to the CatID field of
        ' frmWebPages.
        If component.Request("ShowCat") = "True" Then
            IP.Send(component.Category_Select_Dropdown(Val(component.Request("ModuleID")), component.Request("CatID"), "frmWebPages", "CatID", 2))
        End If
        IP.Send("<div id=""idHideOptions"">")
        ' When there is no menu and PageID is not 200, the Enabled choice is replaced by a hidden
        ' Enable=1.
        If MenuID <> 0 Or PageID = 200 Then
            IP.Send(component.makeLabel("Enabled", True))
            IP.Send("<select name=""Enable"" class=""Dropdown"">")
            ' The stored Enable flag, or Yes in create mode, decides which option starts selected.
            If MenuLinks = True Then
                IP.Send("<option value=""1"" selected=""selected"">" & component.LangText("Yes", True) & "</option>")
                IP.Send("<option value=""0"">" & component.LangText("No", True) & "</option>")
            Else
                IP.Send("<option value=""1"">" & component.LangText("Yes", True) & "</option>")
                IP.Send("<option value=""0"" selected=""selected"">" & component.LangText("No", True) & "</option>")
            End If
            IP.Send("</select><br/>")
        Else
            IP.Send(component.insHidden("Enable", "1"))
        End If

        IP.Send(component.makeLabel("Link Text", True))
        IP.Send(component.insTextbox("LinkText", "300", "100", strLabel) & "<br/>")

        ' AND binds before OR here. The menu list is shown for a named page with a nonzero PageID,
        ' for AddPage, or for PageID 200; otherwise MenuID is posted as 0.
        If PageName <> "" And PageID <> 0 Or component.Request("DoAction") = "AddPage" Or PageID = 200 Then
            IP.Send(component.makeLabel("Menu", True))
            IP.Send("<select name=""MenuID"" class=""Dropdown"">")
            ' Main-site labels come from the Setup menu texts. Portal labels use the portal's own
            ' SiteMenu names and fall back to the translated "Site Menu n" text when a name is
            ' empty. Option values 1–9 and 0 are the MenuID stored on the row.
            If component.intPortalID = 0 Then
                IP.Send("<option value=""1""" & IIf(MenuID = 1, " selected=""selected""", "") & ">" & component.Setup(993, "Menu1Text") & "</option>")
                IP.Send("<option value=""2""" & IIf(MenuID = 2, " selected=""selected""", "") & ">" & component.Setup(993, "Menu2Text") & "</option>")
                IP.Send("<option value=""3""" & IIf(MenuID = 3, " selected=""selected""", "") & ">" & component.Setup(993, "Menu3Text") & "</option>")
                IP.Send("<option value=""4""" & IIf(MenuID = 4, " selected=""selected""", "") & ">" & component.Setup(993, "Menu4Text") & "</option>")
                IP.Send("<option value=""5""" & IIf(MenuID = 5, " selected=""selected""", "") & ">" & component.Setup(993, "Menu5Text") & "</option>")
                IP.Send("<option value=""6""" & IIf(MenuID = 6, " selected=""selected""", "") & ">" & component.Setup(993, "Menu6Text") & "</option>")
                IP.Send("<option value=""7""" & IIf(MenuID = 7, " selected=""selected""", "") & ">" & component.Setup(993, "Menu7Text") & "</option>")
                IP.Send("<option value=""8""" & IIf(MenuID = 8, " selected=""selected""", "") & ">" & component.LangText("Account Info Top Menu", True) & "</option>")
                IP.Send("<option value=""9""" & IIf(MenuID = 9, " selected=""selected""", "") & ">" & component.LangText("Account Info Main Menu", True) & "</option>")
                ' On the main site, "Not on a Menu" (value 0) is offered only for PageID 200
                ' pages. Portals always offer it.
                If PageID = 200 Then
                    IP.Send("<option value=""0""" & IIf(MenuID = 0, " selected=""selected""", "") & ">" & component.LangText("Not on a Menu", True) & "</option>")
                End If
            Else
                IP.Send("<option value=""1""" & IIf(MenuID = 1, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu1") <> "", component.PortalSetup("SiteMenu1"), component.LangText("Site Menu ~~1~~", True)) & "</option>")
                IP.Send("<option value=""2""" & IIf(MenuID = 2, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu2") <> "", component.PortalSetup("SiteMenu2"), component.LangText("Site Menu ~~2~~", True)) & "</option>")
                IP.Send("<option value=""3""" & IIf(MenuID = 3, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu3") <> "", component.PortalSetup("SiteMenu3"), component.LangText("Site Menu ~~3~~", True)) & "</option>")
                IP.Send("<option value=""4""" & IIf(MenuID = 4, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu4") <> "", component.PortalSetup("SiteMenu4"), component.LangText("Site Menu ~~4~~", True)) & "</option>")
                IP.Send("<option value=""5""" & IIf(MenuID = 5, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu5") <> "", component.PortalSetup("SiteMenu5"), component.LangText("Site Menu ~~5~~", True)) & "</option>")
                IP.Send("<option value=""6""" & IIf(MenuID = 6, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu6") <> "", component.PortalSetup("SiteMenu6"), component.LangText("Site Menu ~~6~~", True)) & "</option>")
                IP.Send("<option value=""7""" & IIf(MenuID = 7, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu7") <> "", component.PortalSetup("SiteMenu7"), component.LangText("Site Menu ~~7~~", True)) & "</option>")
                IP.Send("<option value=""8""" & IIf(MenuID = 8, " selected=""selected""", "") & ">" & component.LangText("Account Info Top Menu", True) & "</option>")
                IP.Send("<option value=""9""" & IIf(MenuID = 9, " selected=""selected""", "") & ">" & component.LangText("Account Info Main Menu", True) & "</option>")
                IP.Send("<option value=""0""" & IIf(MenuID = 0, " selected=""selected""", "") & ">" & component.LangText("Not on a Menu", True) & "</option>")
            End If
            IP.Send("</select><br/>")
        Else
            IP.Send(component.insHidden("MenuID", "0"))
        End If
        ' The key lists appear for PageID 200 or 0, which includes create mode. Other pages post
        ' "0" for Sel1, Sel2, Avail1 and Avail2, so those fields are present in every post.
        If PageID = 200 Or PageID = 0 Then
            IP.Send(component.makeLabel("Keys to access this web page", False, True, True, True))
            IP.Send(component.GetAccessKeyList("1", AccessKeys, "frmWebPages") & "<br/>")
            IP.Send(component.makeLabel("Keys to edit the page text", False, True, True, True))
            IP.Send(component.GetAccessKeyList("2", PageKeys, "frmWebPages", True) & "<br/>")
        Else
            IP.Send(component.insHidden("Sel1", "0"))
            IP.Send(component.insHidden("Sel2", "0"))
            IP.Send(component.insHidden("Avail1", "0"))
            IP.Send(component.insHidden("Avail2", "0"))
        End If
        IP.Send("</div>")

        ' txtContent carries the page text that ADM_Page_Save writes to PageText, or to
        ' CategoriesPages in category mode.
        IP.Send("<div id=""idEditor"">" & component.insWYSIWYG("txtContent", "540", "350", "WebPages", strPageText, True, , "1", True) & "</div><br/>")
        IP.Send("</div>")
        ' The save button calls Verify, which fills the key fields, validates the form and submits
        ' it.
        IP.Send(component.FieldsetButtons("javascript:Verify()"))
        IP.Send(component.endFieldset())

        ' In category mode, the options block and the Main/SEO bar are hidden after rendering,
        ' leaving the editor as the only visible control.
        If component.Request("CatID") <> "" And component.Request("ModuleID") <> "" Then
            IP.Send("<script type=""text/javascript"" language=""JavaScript"">")
            IP.Send("document.getElementById('idHideOptions').style.display='none';")
            IP.Send("document.getElementById('editorTitle').style.display='none';")
            IP.Send("document.getElementById('idEditor').style.position='relative';")
            IP.Send("</script>")
        End If

        ADM_Page_Modify = IP.HTMLsource
    End Function

    ''' <summary>
    ''' Saves the editor form. Category mode inserts or updates CategoriesPages and returns to the
    ''' category editor. On the main site it re-checks the edit keys and either inserts a new PageID
    ''' 200 row or reuses the posted ID. It then refreshes the rewrite record and cache, and either
    ''' starts an approval chain or writes the edit directly. With a portal active, only the
    ''' PortalPages row for that ID and portal is updated. Every path ends in a redirect.
    ''' </summary>
    Public Sub ADM_Page_Save()
        Dim mt As New clsApproval
        Dim DS As DataSet, NextWeight As Long
        Dim strEditKeys As String = "", AddEditID As String, EnableOption As String
        EnableOption = "" : NextWeight = 0 : AddEditID = ""
        DS = New DataSet
        ' Category mode keeps one row per CatID, ModuleID and PortalID. A missing row is inserted
        ' with a new identity value; an existing row only has its PageText replaced.
        If component.Request("CatID") <> "" And component.Request("ModuleID") <> "" Then
            DS = control.ExecuteSQL(1, "SELECT CatID FROM CategoriesPages WHERE CatID='" & component.FixWord(component.Request("CatID")) & "' AND ModuleID='" & component.FixWord(component.Request("ModuleID")) & "' AND PortalID='" & component.intPortalID & "'")
            If DS.Tables(0).Rows.Count = 0 Then
                Call control.ExecuteSQL(0, "INSERT INTO CategoriesPages (UniqueID,CatID,ModuleID,PortalID,PageText) VALUES('" & modIdentity.GetIdentity & "','" & component.FixWord(component.Request("CatID")) & "','" & component.FixWord(component.Request("ModuleID")) & "','" & component.intPortalID & "','" & component.FixWord(component.Request("txtContent")) & "')")
            Else
                Call control.ExecuteSQL(0, "UPDATE CategoriesPages SET PageText='" & component.FixWord(component.Request("txtContent")) & "' WHERE CatID='" & component.FixWord(component.Request("CatID")) & "' AND ModuleID='" & component.FixWord(component.Request("ModuleID")) & "' AND PortalID='" & component.intPortalID & "'")
            End If
            DS.Dispose()
            ' Category saves return to the editor with ShowCat=True and Saved=Success, keeping
            ' CatID and TopMenu.
            Call component.Redirect("/cwadmin/admwpages.aspx?DoAction=EditPage&Saved=Success&ModuleID=" & Val(component.Request("ModuleID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&TopMenu=" & clsEncoding.UrlEncode(component.Request("TopMenu")) & "&ShowCat=True&PortalID=" & component.intPortalID)
        Else
            If component.intPortalID = 0 Then
                ' Keys are recomputed from the stored row, not taken from the form, using the
                ' editor's PageID 200 rule. A new page, with no row yet, falls back to
                ' AdminEditPage.
                DS = control.ExecuteSQL(1, "SELECT PageID,EditKeys FROM ModulesNPages WHERE ID='" & component.FixWord(component.Request("ID")) & "'")
                If DS.Tables(0).Rows.Count = 0 Then
                    strEditKeys = component.Security("AdminEditPage")
                Else
                    If Val(component.openNull(DS.Tables(0).Rows(0)("PageID"), False)) = 200 Then
                        strEditKeys = component.openNull(DS.Tables(0).Rows(0)("EditKeys"), False)
                    Else
                        strEditKeys = component.Security("AdminEditPage")
                    End If
                End If : DS.Dispose()
                ' A PageID 200 row whose EditKeys is empty also falls back to AdminEditPage.
                If strEditKeys = "" Then
                    strEditKeys = component.Security("AdminEditPage")
                End If
                ' If the AdminEditPage key set is empty too, the save is refused with the error
                ' redirect.
                If strEditKeys = "" Then
                    Call component.Redirect("/cwadmin/error.aspx?ErrorID=19519195") : Exit Sub
                Else
                    ' RequireLogin runs before CompareKeys here, the same order used by the other
                    ' write methods.
                    component.RequireLogin(strEditKeys)
                    If component.CompareKeys(strEditKeys) = False Then
                        Call component.Redirect("/cwadmin/error.aspx?ErrorID=19519195") : Exit Sub
                    End If
                End If

                ' Edit reuses the posted ID. Add inserts the row before any approval lookup, so a
                ' new page is stored at once.
                If component.Request("AddEdit") = "Edit" Then
                    AddEditID = component.Request("ID")
                Else
                    DS = control.ExecuteSQL(1, "SELECT ID FROM ModulesNPages WHERE MenuID='" & component.FixWord(component.Request("MenuID")) & "' AND Activated=1 ORDER BY Weight, LinkText ASC")
                    ' A new page's weight is the count of active rows in the target menu; for
                    ' example, three existing rows give 3.
                    NextWeight = DS.Tables(0).Rows.Count : DS.Dispose()
                    ' New pages always get PageID 200, UserPageName viewpage.aspx, Enable 1 and
                    ' Activated 1. The form's Enable choice is not used on insert. Sel1 and Sel2
                    ' become AccessKeys and EditKeys.
                    Call control.ExecuteSQL(0, "INSERT INTO ModulesNPages (PageID, PageTitle, LinkText, UserPageName, Description, Keywords, PageText, MenuID, Enable, AccessKeys, EditKeys, Activated, Weight, ModuleID, TargetWindow, AdminPageName) VALUES('200', '" & component.FixWord(component.RemoveHTML(component.Request("PageTitle"))) & "', '" & component.FixWord(component.RemoveHTML(component.Request("LinkText"))) & "', 'viewpage.aspx', '" & component.FixWord(component.RemoveHTML(component.Request("Description"))) & "', '" & component.FixWord(component.RemoveHTML(component.Request("Keywords"))) & "', '" & component.FixWord(component.Request("txtContent")) & "', '" & component.FixWord(Val(component.Request("MenuID"))) & "', 1, '" & component.FixWord(component.Request("Sel1")) & "', '" & component.FixWord(component.Request("Sel2")) & "', '1', '" & NextWeight & "', '0', '', '')")
                    ' The new row's ID is taken as the highest ID in the table immediately after
                    ' the insert.
                    DS = control.ExecuteSQL(1, "SELECT ID FROM ModulesNPages ORDER BY ID DESC")
                    AddEditID = component.openNull(DS.Tables(0).Rows(0)("ID"), False) : DS.Dispose()
                End If

                ' ISAPI_Save_Record and Cache_Remove run for both add and edit, before the
                ' approval decision.
                component.ISAPI_Save_Record(0, AddEditID)
                Call component.Cache_Remove()

                ' An approval chain applies when an Approvals row lists 999 in its pipe-delimited
                ' ModuleIDs and the current portal in its PortalIDs. For example, "|999|" must
                ' appear as a whole token. The first approver, in Weight, FullName, EmailAddress
                ' order, starts the chain.
                DS = control.ExecuteSQL(1, "SELECT AE.EmailID,AE.EmailAddress,AP.ApproveID FROM Approvals AS AP,ApprovalEmails AS AE WHERE AP.ApproveID=AE.ApproveID AND AP.ModuleIDs LIKE '%|999|%' AND AP.PortalIDs LIKE '%|" & component.intPortalID & "|%' ORDER BY Weight,FullName,EmailAddress")

                If DS.Tables(0).Rows.Count > 0 Then
                    ' When approval applies, the edited fields are not written here. The chain
                    ' receives the record ID and the first approver's email.
                    Call mt.USR_Approval_Chain_Start(999, component.openNull(DS.Tables(0).Rows(0)("ApproveID")), component.openNull(DS.Tables(0).Rows(0)("EmailAddress")), AddEditID, component.openNull(DS.Tables(0).Rows(0)("EmailID")))
                ElseIf component.Request("AddEdit") = "Edit" Then
                    ' Without approval, an edit overwrites every editable column, including both
                    ' key lists and Enable, and sets Activated back to 1.
                    Call control.ExecuteSQL(0, "UPDATE ModulesNPages SET LinkText='" & component.FixWord(component.RemoveHTML(component.Request("LinkText"))) & "', PageTitle='" & component.FixWord(component.RemoveHTML(component.Request("PageTitle"))) & "', PageText='" & component.FixWord(component.Request("txtContent")) & "', Description='" & component.FixWord(component.RemoveHTML(component.Request("Description"))) & "', Keywords='" & component.FixWord(component.RemoveHTML(component.Request("Keywords"))) & "', AccessKeys='" & component.FixWord(component.Request("Sel1")) & "', EditKeys='" & component.FixWord(component.Request("Sel2")) & "', Enable='" & component.FixWord(component.Request("Enable")) & "', MenuID='" & component.FixWord(Val(component.Request("MenuID"))) & "', Activated='1' WHERE ID='" & component.FixWord(component.Request("ID")) & "'")
                    ' For module pages, the module's Enable setup option follows the page's Enable
                    ' choice: 1 writes "Enable" and anything else writes "Disable".
                    If Val(component.Request("ModuleID")) <> 0 Then
                        If Val(component.Request("Enable")) = 1 Then
                            EnableOption = "Enable"
                        Else
                            EnableOption = "Disable"
                        End If
                        Call control.ExecuteSQL(0, "UPDATE SetupOptions SET ValueText='" & EnableOption & "' WHERE ValueType='Enable' AND ModuleID='" & component.FixWord(component.Request("ModuleID")) & "'")
                    End If
                Else
                    ' An add with no approval chain goes back to the menu list.
                    Call component.Redirect("/cwadmin/admwpages.aspx?MenuID=" & clsEncoding.UrlEncode(component.Request("MenuID")) & "&PortalID=" & component.intPortalID)
                End If : DS.Dispose()
            Else
                ' Portal saves change only the PortalPages row matching both ID and PortalID.
                ' AccessKeys and EditKeys are left as they are.
                Call control.ExecuteSQL(0, "UPDATE PortalPages SET LinkText='" & component.FixWord(component.RemoveHTML(component.Request("LinkText"))) & "', PageTitle='" & component.FixWord(component.RemoveHTML(component.Request("PageTitle"))) & "', PageText='" & component.FixWord(component.Request("txtContent")) & "', Description='" & component.FixWord(component.RemoveHTML(component.Request("Description"))) & "', Keywords='" & component.FixWord(component.RemoveHTML(component.Request("Keywords"))) & "', Enable='" & component.FixWord(component.Request("Enable")) & "', MenuID='" & component.FixWord(Val(component.Request("MenuID"))) & "' WHERE ID='" & component.FixWord(component.Request("ID")) & "' AND PortalID='" & component.intPortalID & "'")
            End If

            ' isAdmin comes from the hidden field the editor sets for admins. Admins return to the
            ' module editor when ModuleID is set, or to the menu list otherwise. Others go back to
            ' this page by its ID with Saved=Success.
            If component.Request("isAdmin") = "Yes" Then
                If Val(component.Request("ModuleID")) <> 0 Then
                    Call component.Redirect("/cwadmin/admwpages.aspx?DoAction=EditPage&Saved=Success&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID")) & "&TopMenu=" & clsEncoding.UrlEncode(component.Request("TopMenu")) & "&ShowCat=" & clsEncoding.UrlEncode(component.Request("ShowCat")) & "&PortalID=" & component.intPortalID)
                Else
                    Call component.Redirect("/cwadmin/admwpages.aspx?MenuID=" & clsEncoding.UrlEncode(component.Request("MenuID")) & "&TopMenu=" & clsEncoding.UrlEncode(component.Request("TopMenu")) & "&ShowCat=" & clsEncoding.UrlEncode(component.Request("ShowCat")) & "&PortalID=" & component.intPortalID)
                End If
            Else
                Call component.Redirect("/cwadmin/admwpages.aspx?DoAction=EditPage&Saved=Success&ID=" & clsEncoding.UrlEncode(AddEditID) & "&TopMenu=" & clsEncoding.UrlEncode(component.Request("TopMenu")) & "&ShowCat=" & clsEncoding.UrlEncode(component.Request("ShowCat")) & "&PortalID=" & component.intPortalID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the add/edit form for a menu link, a PageID 201 row. DoAction=AddLink gives defaults;
    ''' otherwise the row is loaded by the PageID request value, which holds the row ID. The form
    ''' posts AddEdit and PageID to SaveLink, the values ADM_External_Link_Save reads.
    ''' </summary>
    Public Function ADM_External_Link_Modify() As String
        Dim IP As New StringBlock, MenuLinks As Boolean, MenuID As Long, DSlinks As DataSet
        Dim strLabel As String, Title As String, PID As Long, PageName As String, TargetWindow As String
        Dim AddEdit As String

        Title = ""
        PID = 0
        MenuID = 0
        MenuLinks = False
        strLabel = ""
        TargetWindow = ""
        AddEdit = ""
        PageName = ""

        ' The first and last Verify_Form calls are tagged START and END and check Link Text and
        ' Page URL in frmMenuLinks. The middle call is the SelPages check also used by the page
        ' editor.
        IP.Send(component.Verify_Form("frmMenuLinks", "LinkText", "Link Text", "String", "START"))
        IP.Send(component.Verify_Form("frmWebPages", "SelPageIDs", , , , "SelPages", "GatherIDs", "Verify"))
        IP.Send(component.Verify_Form("frmMenuLinks", "PageName", "Page URL", "String", "END"))
        ' New links default to MenuID 3 and target window _parent.
        If component.Request("DoAction") = "AddLink" Then
            Title = "Create Menu Link"
            PID = 0
            MenuID = 3
            MenuLinks = True
            strLabel = ""
            PageName = ""
            TargetWindow = "_parent"
            AddEdit = "Add"
        Else
            DSlinks = New DataSet : DSlinks = control.ExecuteSQL(1, "SELECT * FROM ModulesNPages WHERE ID='" & component.FixWord(component.Request("PageID")) & "'")
            ' If no row matches, the fields stay blank and AddEdit stays empty. A save from this
            ' form then takes the insert path in ADM_External_Link_Save.
            If DSlinks.Tables(0).Rows.Count > 0 Then
                Title = "Edit Menu Link"
                PID = CLng(component.openNull(DSlinks.Tables(0).Rows(0)("ID"), False))
                MenuID = CLng(component.openNull(DSlinks.Tables(0).Rows(0)("MenuID"), False))
                MenuLinks = component.openBoolean(DSlinks.Tables(0).Rows(0)("Enable"))
                strLabel = component.openNull(DSlinks.Tables(0).Rows(0)("LinkText"), False)
                PageName = component.openNull(DSlinks.Tables(0).Rows(0)("UserPageName"), False)
                TargetWindow = component.openNull(DSlinks.Tables(0).Rows(0)("TargetWindow"), False)
                AddEdit = "Edit"
            End If
            DSlinks.Dispose()
        End If
        ' The row is loaded before the key check. On failure, only Error_Show(300) is returned.
        component.RequireLogin(component.Security("AdminEditPage"))
        If component.CompareKeys(component.Security("AdminEditPage")) = False Then
            ADM_External_Link_Modify = component.Error_Show(300)
        Else
            IP.Send(component.startFieldset("/cwadmin/admwpages.aspx?DoAction=SaveLink&PortalID=" & component.intPortalID, Title, "MenuLinks"))
            IP.Send(component.insHidden("AddEdit", AddEdit))
            IP.Send(component.insHidden("PageID", CStr(PID)))
            IP.Send(component.insHidden("Page", component.Request("Page")))
            ' Unlike the page editor, this list has no "Not on a Menu" choice and always uses the
            ' main-site Setup labels, even under a portal.
            IP.Send(component.makeLabel("Menu", False))
            IP.Send("<select name=""MenuID"" class=""Dropdown"">")
            IP.Send("<option value=""1""" & IIf(MenuID = 1, " selected=""selected""", "") & ">" & component.Setup(993, "Menu1Text") & "</option>")
            IP.Send("<option value=""2""" & IIf(MenuID = 2, " selected=""selected""", "") & ">" & component.Setup(993, "Menu2Text") & "</option>")
            IP.Send("<option value=""3""" & IIf(MenuID = 3, " selected=""selected""", "") & ">" & component.Setup(993, "Menu3Text") & "</option>")
            IP.Send("<option value=""4""" & IIf(MenuID = 4, " selected=""selected""", "") & ">" & component.Setup(993, "Menu4Text") & "</option>")
            IP.Send("<option value=""5""" & IIf(MenuID = 5, " selected=""selected""", "") & ">" & component.Setup(993, "Menu5Text") & "</option>")
            IP.Send("<option value=""6""" & IIf(MenuID = 6, " selected=""selected""", "") & ">" & component.Setup(993, "Menu6Text") & "</option>")
            IP.Send("<option value=""7""" & IIf(MenuID = 7, " selected=""selected""", "") & ">" & component.Setup(993, "Menu7Text") & "</option>")
            IP.Send("<option value=""8""" & IIf(MenuID = 8, " selected=""selected""", "") & ">" & component.LangText("Account Info Top Menu", True) & "</option>")
            IP.Send("<option value=""9""" & IIf(MenuID = 9, " selected=""selected""", "") & ">" & component.LangText("Account Info Main Menu", True) & "</option>")
            IP.Send("</select><br/>")

            IP.Send(component.makeLabel("Link Text", True))
            IP.Send(component.insTextbox("LinkText", "250", "50", strLabel) & "<br/>")
            IP.Send(component.makeLabel("Page URL", True))
            IP.Send(component.insTextbox("PageName", "250", "200", PageName) & "<br/>")
            IP.Send(component.makeLabel("Target Window", False))
            IP.Send(component.insTextbox("TargetWindow", "250", "50", TargetWindow) & "<br/>")
            IP.Send(component.FieldsetButtons("javascript:Verify()"))
            IP.Send(component.endFieldset())

            ADM_External_Link_Modify = IP.HTMLsource
        End If
    End Function

    ''' <summary>
    ''' Deletes every row whose ID is in the comma-separated PageID value posted by the list's
    ''' checkboxes. Each row's rewrite record is removed before the row itself, and the cache is
    ''' cleared once at the end.
    ''' </summary>
    Public Sub ADM_Page_Delete()
        Dim DeleteIDs() As String, CountDel As Integer
        component.RequireLogin(component.Security("AdminEditPage"))
        If component.CompareKeys(component.Security("AdminEditPage")) = False Then Call component.Redirect("/cwadmin/error.aspx?ErrorID=19519195") : Exit Sub
        ' Splitting "12,15" gives two IDs. An empty value gives a single empty entry, so the loop
        ' still runs once.
        DeleteIDs = Split(component.Request("PageID"), ",")

        For CountDel = 0 To UBound(DeleteIDs)
            Call component.ISAPI_Delete_Record(0, DeleteIDs(CountDel))
            Call control.ExecuteSQL(0, "DELETE FROM ModulesNPages WHERE ID='" & component.FixWord(DeleteIDs(CountDel)) & "'")
        Next
        Call component.Cache_Remove()
    End Sub

    ''' <summary>
    ''' Sets Enable for one row from the Enabled and PageID values sent by the list's Yes/No links.
    ''' Enabled goes through Val, so it reaches SQL as a number, and any non-numeric text becomes 0.
    ''' </summary>
    Public Sub ADM_Page_Enable()
        component.RequireLogin(component.Security("AdminEditPage"))
        If component.CompareKeys(component.Security("AdminEditPage")) = False Then Call component.Redirect("/cwadmin/error.aspx?ErrorID=19519195") : Exit Sub
        ' Only Enable changes; weight and menu are left untouched.
        Call control.ExecuteSQL(0, "UPDATE ModulesNPages SET Enable=" & Val(component.Request("Enabled")) & " WHERE ID='" & component.FixWord(component.Request("PageID")) & "'")
        Call component.Cache_Remove()
    End Sub

    ''' <summary>
    ''' Saves a menu link from the link form. AddEdit=Edit updates the row given by PageID, and any
    ''' other value inserts a new link row. Both paths clear the cache first and end on the menu
    ''' list.
    ''' </summary>
    Public Sub ADM_External_Link_Save()
        Dim DS As DataSet, NextWeight As Long, SQL As String
        NextWeight = 0
        Call component.Cache_Remove()
        If component.Request("AddEdit") = "Edit" Then
            ' An edit changes only the link text, URL, target window and menu; Enable and Weight
            ' keep their stored values.
            Call control.ExecuteSQL(0, "UPDATE ModulesNPages SET LinkText='" & component.FixWord(component.RemoveHTML(component.Request("LinkText"))) & "', UserPageName='" & component.FixWord(component.RemoveHTML(component.Request("PageName"))) & "', TargetWindow='" & component.FixWord(component.RemoveHTML(component.Request("TargetWindow"))) & "', MenuID='" & Val(component.Request("MenuID")) & "' WHERE ID='" & component.FixWord(component.Request("PageID")) & "'")
            Call component.Redirect("/cwadmin/admwpages.aspx?MenuID=" & clsEncoding.UrlEncode(component.Request("MenuID")) & "&PortalID=" & component.intPortalID)
        Else
            DS = New DataSet
            SQL = "SELECT MenuID,Activated,Weight FROM ModulesNPages WHERE MenuID='" & component.FixWord(component.Request("MenuID")) & "' AND Activated=1 ORDER BY Weight, LinkText ASC"
            DS = control.ExecuteSQL(1, SQL)
            ' A new link's weight is the count of active rows already in the menu; for example, 4
            ' rows give 4.
            NextWeight = DS.Tables(0).Rows.Count : DS.Dispose()

            ' New links get PageID 201, ModuleID 0, Enable 1 and Activated 1, with empty page
            ' text, description, keywords and key lists.
            Call control.ExecuteSQL(0, "INSERT INTO ModulesNPages (LinkText, ModuleID, PageText, UserPageName, TargetWindow, MenuID, Enable, PageID, Activated, Weight, Description, Keywords, AdminPageName, AccessKeys, EditKeys) VALUES('" & component.FixWord(component.RemoveHTML(component.Request("LinkText"))) & "', '0', '', '" & component.FixWord(component.RemoveHTML(component.Request("PageName"))) & "', '" & component.FixWord(component.RemoveHTML(component.Request("TargetWindow"))) & "', '" & component.FixWord(Val(component.Request("MenuID"))) & "', 1, '201', '1', '" & NextWeight & "', '', '', '', '', '')")
            Call component.Redirect("/cwadmin/admwpages.aspx?MenuID=" & clsEncoding.UrlEncode(component.Request("MenuID")) & "&PortalID=" & component.intPortalID)
        End If
    End Sub

    ''' <summary>
    ''' Returns the body of an editor popup chosen by the Show request value: a cart form builder,
    ''' an RSS feed token, a dynamic function token or, by default, a newest-content token. Each
    ''' choice is inserted into the parent editor through insertHTML. That function calls the editor
    ''' object held on parent.oUtil, ignores any error it raises and closes the popup.
    ''' </summary>
    Public Function ADM_WPages_Dropdowns() As String
        Dim IP As New StringBlock, DS As DataSet
        IP.Send("<script type=""text/javascript"" language=""JavaScript"">")
        IP.Send("function insertHTML(htmlCode)")
        IP.Send("{")
        IP.Send("var oEdit=parent.oUtil.obj;")
        IP.Send("try{oEdit.insertHTML(htmlCode);}catch(e){}")
        IP.Send("self.close();")
        IP.Send("}")
        IP.Send("function windowClose() {")
        IP.Send("parent.oUtil.onSelectionChanged=null;")
        IP.Send("self.closeWin();")
        IP.Send("}")
        IP.Send("</script>")
        IP.Send(component.startForm("#", "frmMain", "Post"))
        Select Case component.Request("Show")
            ' The cart option builds a hidden-field form whose values are read from the text boxes
            ' below when Insert is pressed.
            Case "PayPal"
                IP.Send("<script type=""text/javascript"" language=""JavaScript"">")
                IP.Send("function insertPayPal()")
                IP.Send("{")
                IP.Send("insertHTML('<div class=\""PayPalCart\""><form action=\""https://www.paypal.com/cgi-bin/webscr\"" name=\""PayPal\"" target=\""_blank\"" method=\""post\""><input type=\""hidden\"" name=\""cmd\"" value=\""_cart\""><input type=\""hidden\"" name=\""business\"" value=\""'+document.getElementById('PayPalEmail').value+'\""><input type=\""hidden\"" name=\""item_name\"" value=\""'+document.getElementById('PayPalItemName').value+'\""><input type=\""hidden\"" name=\""item_number\"" value=\""'+document.getElementById('PayPalItemID').value+'\""><input type=\""hidden\"" name=\""amount\"" value=\""'+document.getElementById('PayPalSalePrice').value+'\""><input type=\""hidden\"" name=\""shipping\"" value=\""'+document.getElementById('PayPalShippingPrice').value+'\""><input type=\""hidden\"" name=\""shipping2\"" value=\""'+document.getElementById('PayPalShippingPrice2').value+'\""><input type=\""hidden\"" name=\""handling_cart\"" value=\""'+document.getElementById('PayPalHandling').value+'\""><input type=\""image\"" src=\""https://www.paypal.com/en_US/i/btn/btn_buynowCC_LG.gif\"" name=\""add\""></form></div>');")
                IP.Send("}")
                IP.Send("</script>")
                IP.Send("<br/><p align=""center""><b>" & component.LangText("Insert PayPal Item", True) & "</b></p>")
                IP.Send("<table width=""97%"" align=""center"">")
                IP.Send("<tr>")
                IP.Send("<td>" & component.LangText("Your PayPal Email", True) & "</td>")
                ' The email box is prefilled from the current user's stored payment address.
                IP.Send("<td>" & component.insTextbox("PayPalEmail", "200", "100", component.GetUserInformation("PayPal")) & "</td>")
                IP.Send("</tr><tr>")
                IP.Send("<td>" & component.LangText("Item Name", True) & "</td>")
                IP.Send("<td>" & component.insTextbox("PayPalItemName", "200", "100", "") & "</td>")
                IP.Send("</tr><tr>")
                IP.Send("<td>" & component.LangText("Item ID", True) & "</td>")
                IP.Send("<td>" & component.insTextbox("PayPalItemID", "200", "100", "") & "</td>")
                IP.Send("</tr><tr>")
                IP.Send("<td>" & component.LangText("Sale Price", True) & "</td>")
                IP.Send("<td>" & component.insTextbox("PayPalSalePrice", "200", "20", "") & "</td>")
                IP.Send("</tr><tr>")
                IP.Send("<td>" & component.LangText("Shipping Price", True) & "</td>")
                IP.Send("<td>" & component.insTextbox("PayPalShippingPrice", "200", "20", "") & "</td>")
                IP.Send("</tr><tr>")
                IP.Send("<td>" & component.LangText("Ad'l Shipping", True) & "</td>")
                IP.Send("<td>" & component.insTextbox("PayPalShippingPrice2", "200", "20", "") & "</td>")
                IP.Send("</tr><tr>")
                IP.Send("<td>" & component.LangText("Handling Fee", True) & "</td>")
                IP.Send("<td>" & component.insTextbox("PayPalHandling", "200", "20", "") & "</td>")
                IP.Send("</tr>")
                IP.Send("</table>")
                IP.Send("<p align=""center"">" & component.InsButton("Cancel", "javascript:windowClose()") & " " & component.InsButton("Insert", "javascript:insertPayPal()") & "</p>")
            ' RSS inserts [RSS]url||count[/RSS]; for example, a feed URL with 10 items gives
            ' [RSS]url||10[/RSS]. The count defaults to 10.
            Case "RSS"
                IP.Send("<br/><p align=""center""><b>" & component.LangText("Insert External RSS Feed", True) & "</b></p>")
                IP.Send("<p align=""center"">" & component.LangText("Items to Show:", True) & " <select name=""RSSItems"">")
                IP.Send("<option value=""1"">1</option>")
                IP.Send("<option value=""2"">2</option>")
                IP.Send("<option value=""3"">3</option>")
                IP.Send("<option value=""4"">4</option>")
                IP.Send("<option value=""5"">5</option>")
                IP.Send("<option value=""6"">6</option>")
                IP.Send("<option value=""7"">7</option>")
                IP.Send("<option value=""8"">8</option>")
                IP.Send("<option value=""9"">9</option>")
                IP.Send("<option value=""10"" selected=""selected"">10</option>")
                IP.Send("</select></p>")
                IP.Send("<p align=""center"">" & component.LangText("RSS URL:", True) & " " & component.insTextbox("RSSURL", "150", "255", "") & "</p>")
                ' The Insert button builds the token from the current URL box and item count at
                ' the moment it is clicked.
                IP.Send("<p align=""center"">" & component.InsButton("Cancel", "javascript:windowClose()") & " " & component.InsButton("Insert", "javascript:insertHTML('[RSS]'+document.frmMain.RSSURL.value+'||'+document.frmMain.RSSItems.value+'[/RSS]')") & "</p>")
            ' Function tokens are [[Name]] strings. Options for optional modules appear only when
            ' their Setup flag equals "Enable".
            Case "Functions"
                DS = New DataSet
                IP.Send("<br/><p align=""center""><b>" & component.LangText("Insert Dynamic Function", True) & "</b></p>")
                IP.Send("<p align=""center""><select name=""dinsNew"" class=""Dropdown"">")
                IP.Send("<option value="""">" & component.LangText("--=== Make Your Selection ===--", True) & "</option>")
                IP.Send("<option value=""[[AccountMenu]]"">" & component.LangText("Account Menu", True) & "</option>")
                ' Ad entries list TargetZones rows with ModuleID 2, and content rotator entries
                ' list rows with ModuleID 1, one option per ZoneName.
                If component.Setup(2, "AdsEnable") = "Enable" Then
                    DS = control.ExecuteSQL(1, "SELECT ZoneName FROM TargetZones WHERE ModuleID='2' ORDER BY ZoneName")
                    For Each Row As DataRow In DS.Tables(0).Rows
                        IP.Send("<option value=""[[Ads|" & component.openNull(Row("ZoneName")) & "]]"">" & component.LangText("Advertisement (~~" & component.openNull(Row("ZoneName")) & "~~)", True) & "</option>")
                    Next
                    DS.Dispose()
                End If
                If component.Setup(39, "AffiliateEnable") = "Enable" Then
                    IP.Send("<option value=""[[AffiliateInfo]]"">" & component.LangText("Affiliate Information", True) & "</option>")
                End If
                If component.Setup(39, "AffiliateEnable") = "Enable" Then
                    IP.Send("<option value=""[[AffiliateStats]]"">" & component.LangText("Affiliate Stats", True) & "</option>")
                End If
                IP.Send("<option value=""[[Languages]]"">" & component.LangText("Choose a Language", True) & "</option>")
                DS = control.ExecuteSQL(1, "SELECT ZoneName FROM TargetZones WHERE ModuleID='1' ORDER BY ZoneName")
                For Each Row As DataRow In DS.Tables(0).Rows
                    IP.Send("<option value=""[[CR|" & component.openNull(Row("ZoneName")) & "]]"">" & component.LangText("Content Rotator (~~" & component.openNull(Row("ZoneName")) & "~~)", True) & "</option>")
                Next : DS.Dispose()
                If component.Setup(46, "EventsEnable") = "Enable" Then
                    IP.Send("<option value=""[[Calendar]]"">" & component.LangText("Event Calendar", True) & "</option>")
                End If

                If component.Setup(992, "FMember1") <> "" Then
                    IP.Send("<option value=""[[FMember1]]"">" & component.LangText("Featured Member ~~1~~", True) & "</option>")
                End If
                If component.Setup(992, "FMember2") <> "" Then
                    IP.Send("<option value=""[[FMember2]]"">" & component.LangText("Featured Member ~~2~~", True) & "</option>")
                End If
                If component.Setup(33, "FriendsEnable") = "Enable" Then
                    IP.Send("<option value=""[[Friends]]"">" & component.LangText("Friends List", True) & "</option>")
                End If
                IP.Send("<option value=""[[Members]]"">" & component.LangText("Latest Signups", True) & "</option>")
                If component.Setup(60, "PortalsEnable") = "Enable" Then
                    IP.Send("<option value=""[[PortalList]]"">" & component.LangText("List of Portals", True) & "</option>")
                End If
                If component.Setup(27, "LSupportEnable") = "Enable" Then
                    IP.Send("<option value=""[[LiveSupport]]"">" & component.LangText("Live Support", True) & "</option>")
                End If
                If component.Setup(60, "PortalsEnable") = "Enable" Then
                    IP.Send("<option value=""[[MasterDomain]]"">" & component.LangText("Main Site Domain", True) & "</option>")
                End If
                IP.Send("<option value=""[[MemberStats]]"">" & component.LangText("Member Statistics", True) & "</option>")
                IP.Send("<option value=""[[Newsletters]]"">" & component.LangText("Newsletters", True) & "</option>")
                IP.Send("<option value=""[[PrintView]]"">" & component.LangText("Printable Page", True) & "</option>")
                If component.Setup(25, "PollsEnable") = "Enable" Then
                    IP.Send("<option value=""[[Polls]]"">" & component.LangText("Random Polls", True) & "</option>")
                End If
                IP.Send("<option value=""[[SearchEngine]]"">" & component.LangText("Search Engine", True) & "</option>")
                IP.Send("<option value=""[[SiteLogo]]"">" & component.LangText("Site Logo", True) & "</option>")
                IP.Send("<option value=""[[SiteStats]]"">" & component.LangText("Site Statistics", True) & "</option>")
                If component.Setup(993, "UsrChangeLayout") = "Enable" Then
                    IP.Send("<option value=""[[SiteSkins]]"">" & component.LangText("Skins Dropdown", True) & "</option>")
                End If
                IP.Send("<option value=""[[Stocks]]"">" & component.LangText("Stock Quotes", True) & "</option>")
                IP.Send("<option value=""[[TitleBar]]"">" & component.LangText("Title Bar", True) & "</option>")
                If component.Setup(17, "MessengerEnable") = "Enable" Then
                    IP.Send("<option value=""[[UnreadMessages]]"">" & component.LangText("Unread Messages", True) & "</option>")
                End If
                If component.Setup(63, "ProfilesEnable") = "Enable" Then
                    IP.Send("<option value=""[[ProfilePic]]"">" & component.LangText("User Profile Picture", True) & "</option>")
                End If
                IP.Send("<option value=""[[UserZipCode]]"">" & component.LangText("User Zip Code", True) & "</option>")
                IP.Send("<option value=""[[SiteName]]"">" & component.LangText("Website Name", True) & "</option>")
                IP.Send("<option value=""[[WhosOn]]"">" & component.LangText("Who's Online", True) & "</option>")
                ' Menu tokens show their Setup menu text in the label but insert only
                ' [[SiteMenuN]].
                IP.Send("<option value=""[[SiteMenu1]]"">" & component.LangText("Menu (~~" & component.Setup(0, "Menu1Text") & "~~)", True) & "</option>")
                IP.Send("<option value=""[[SiteMenu2]]"">" & component.LangText("Menu (~~" & component.Setup(0, "Menu2Text") & "~~)", True) & "</option>")
                IP.Send("<option value=""[[SiteMenu3]]"">" & component.LangText("Menu (~~" & component.Setup(0, "Menu3Text") & "~~)", True) & "</option>")
                IP.Send("<option value=""[[SiteMenu4]]"">" & component.LangText("Menu (~~" & component.Setup(0, "Menu4Text") & "~~)", True) & "</option>")
                IP.Send("<option value=""[[SiteMenu5]]"">" & component.LangText("Menu (~~" & component.Setup(0, "Menu5Text") & "~~)", True) & "</option>")
                IP.Send("<option value=""[[SiteMenu6]]"">" & component.LangText("Menu (~~" & component.Setup(0, "Menu6Text") & "~~)", True) & "</option>")
                IP.Send("<option value=""[[SiteMenu7]]"">" & component.LangText("Menu (~~" & component.Setup(0, "Menu7Text") & "~~)", True) & "</option>")
                ' Category tokens carry the module number after ||, for example
                ' [[Categories||35]].
                If component.Setup(35, "ArticlesEnable") = "Enable" Then
                    IP.Send("<option value=""[[Categories||35]]"">" & component.LangText("Categories Articles", True) & "</option>")
                End If
                If component.Setup(31, "AuctionEnable") = "Enable" Then
                    IP.Send("<option value=""[[Categories||31]]"">" & component.LangText("Categories Auctions", True) & "</option>")
                End If
                If component.Setup(20, "BusinessEnable") = "Enable" Then
                    IP.Send("<option value=""[[Categories||20]]"">" & component.LangText("Categories Businesses", True) & "</option>")
                End If
                If component.Setup(44, "ClassifiedEnable") = "Enable" Then
                    IP.Send("<option value=""[[Categories||44]]"">" & component.LangText("Categories Classifieds", True) & "</option>")
                End If
                If component.Setup(5, "DiscountsEnable") = "Enable" Then
                    IP.Send("<option value=""[[Categories||05]]"">" & component.LangText("Categories Discounts", True) & "</option>")
                End If
                If component.Setup(10, "LibraryEnable") = "Enable" Then
                    IP.Send("<option value=""[[Categories||10]]"">" & component.LangText("Categories Files", True) & "</option>")
                End If
                If component.Setup(19, "LinksEnable") = "Enable" Then
                    IP.Send("<option value=""[[Categories||19]]"">" & component.LangText("Categories Links", True) & "</option>")
                End If
                If component.Setup(41, "ShopMallEnable") = "Enable" Then
                    IP.Send("<option value=""[[Categories||41]]"">" & component.LangText("Categories Products", True) & "</option>")
                End If
                If component.Setup(9, "FAQEnable") = "Enable" Then
                    IP.Send("<option value=""[[Categories||9]]"">" & component.LangText("Categories FAQ's", True) & "</option>")
                End If
                If component.Setup(32, "RStateEnable") = "Enable" Then
                    IP.Send("<option value=""[[Categories||32]]"">" & component.LangText("Categories Properties", True) & "</option>")
                End If
                IP.Send("</select></p>")
                ' Insert passes the selected option value unchanged, so the placeholder option
                ' inserts an empty string.
                IP.Send("<p align=""center"">" & component.InsButton("Cancel", "javascript:windowClose()") & " " & component.InsButton("Insert", "javascript:insertHTML(document.frmMain.dinsNew.value)") & "</p>")
            ' The default view pairs a count (01–40, default 05) with a feature token.
            ' insertFunction appends the count and closes the token. For "Simple" entries it
            ' strips the six-letter suffix and re-adds it after the count. For example,
            ' "[[DisplayTop5News||" with 05 gives "[[DisplayTop5News||05]]", and
            ' "[[DisplayTop5News||Simple" gives "[[DisplayTop5News||05|Simple]]".
            Case Else
                IP.Send("<script type=""text/javascript"" language=""JavaScript"">")
                IP.Send("function insertFunction()")
                IP.Send("{")
                IP.Send("var text = '';")
                IP.Send("var sValue = document.frmMain.dinsFeature.value;")
                IP.Send("if(Right(sValue,6) == 'Simple'){")
                IP.Send("text = Left(sValue,sValue.length - 6) + document.frmMain.dinsNum.value + '|Simple]]';")
                IP.Send("}else{")
                IP.Send("text = sValue + document.frmMain.dinsNum.value + ']]';")
                IP.Send("}")
                IP.Send("insertHTML(text);")
                IP.Send("}")
                IP.Send("function Left(str, n){")
                IP.Send("if (n <= 0)")
                IP.Send("return '';")
                IP.Send("else if (n > String(str).length)")
                IP.Send("return str;")
                IP.Send("else")
                IP.Send("return String(str).substring(0,n);")
                IP.Send("}")
                ' Right relies on JavaScript substring swapping its arguments when the start is
                ' larger, so substring(len, len-n) returns the last n characters.
                IP.Send("function Right(str, n){")
                IP.Send("if (n <= 0)")
                IP.Send("return '';")
                IP.Send("else if (n > String(str).length)")
                IP.Send("return str;")
                IP.Send("else {")
                IP.Send("var iLen = String(str).length;")
                IP.Send("return String(str).substring(iLen, iLen - n);")
                IP.Send("}")
                IP.Send("}")
                IP.Send("</script>")
                IP.Send("<br/><p align=""center""><b>" & component.LangText("Insert Newest Content Features", True) & "</b></p>")
                IP.Send("<p align=""center""><select name=""dinsNum"" class=""Dropdown"">")
                ' Count values are two-digit strings, so the inserted token always carries two
                ' digits; for example, 5 becomes "05".
                IP.Send("<option value=""01"">1</option>")
                IP.Send("<option value=""02"">2</option>")
                IP.Send("<option value=""03"">3</option>")
                IP.Send("<option value=""04"">4</option>")
                IP.Send("<option value=""05"" selected>5</option>")
                IP.Send("<option value=""06"">6</option>")
                IP.Send("<option value=""07"">7</option>")
                IP.Send("<option value=""08"">8</option>")
                IP.Send("<option value=""09"">9</option>")
                IP.Send("<option value=""10"">10</option>")
                IP.Send("<option value=""11"">11</option>")
                IP.Send("<option value=""12"">12</option>")
                IP.Send("<option value=""13"">13</option>")
                IP.Send("<option value=""14"">14</option>")
                IP.Send("<option value=""15"">15</option>")
                IP.Send("<option value=""16"">16</option>")
                IP.Send("<option value=""17"">17</option>")
                IP.Send("<option value=""18"">18</option>")
                IP.Send("<option value=""19"">19</option>")
                IP.Send("<option value=""20"">20</option>")
                IP.Send("<option value=""21"">21</option>")
                IP.Send("<option value=""22"">22</option>")
                IP.Send("<option value=""23"">23</option>")
                IP.Send("<option value=""24"">24</option>")
                IP.Send("<option value=""25"">25</option>")
                IP.Send("<option value=""26"">26</option>")
                IP.Send("<option value=""27"">27</option>")
                IP.Send("<option value=""28"">28</option>")
                IP.Send("<option value=""29"">29</option>")
                IP.Send("<option value=""30"">30</option>")
                IP.Send("<option value=""31"">31</option>")
                IP.Send("<option value=""32"">32</option>")
                IP.Send("<option value=""33"">33</option>")
                IP.Send("<option value=""34"">34</option>")
                IP.Send("<option value=""35"">35</option>")
                IP.Send("<option value=""36"">36</option>")
                IP.Send("<option value=""37"">37</option>")
                IP.Send("<option value=""38"">38</option>")
                IP.Send("<option value=""39"">39</option>")
                IP.Send("<option value=""40"">40</option>")
                IP.Send("</select> <select name=""dinsFeature"" class=""Dropdown"">")
                IP.Send("<option value="""">" & component.LangText("--=== Make Your Selection ===--", True) & "</option>")
                ' Each feature value ends in "||" so the count can be appended directly.
                If component.Setup(35, "ArticlesEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Articles||"">" & component.LangText("Newest Articles", True) & "</option>")
                End If
                If component.Setup(31, "AuctionEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Auctions||"">" & component.LangText("Newest Auctions", True) & "</option>")
                    IP.Send("<option value=""[[DisplayFeaturedAuctions||"">" & component.LangText("Newest Featured Auctions", True) & "</option>")
                End If
                If component.Setup(61, "BlogsEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Blogs||"">" & component.LangText("Newest Blogs", True) & "</option>")
                End If
                If component.Setup(20, "BusinessEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Business||"">" & component.LangText("Newest Businesses", True) & "</option>")
                    IP.Send("<option value=""[[DisplayFeaturedBusiness||"">" & component.LangText("Newest Featured Businesses", True) & "</option>")
                End If
                If component.Setup(44, "ClassifiedEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Classifieds||"">" & component.LangText("Newest Classifieds", True) & "</option>")
                    IP.Send("<option value=""[[DisplayFeaturedClassifieds||"">" & component.LangText("Newest Featured Classifieds", True) & "</option>")
                End If
                If component.Setup(5, "DiscountsEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Discounts||"">" & component.LangText("Newest Discounts", True) & "</option>")
                End If
                If component.Setup(46, "EventsEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Events||"">" & component.LangText("Newest Events", True) & "</option>")
                End If
                If component.Setup(9, "FAQEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5FAQs||"">" & component.LangText("Newest FAQ's", True) & "</option>")
                End If
                If component.Setup(10, "LibraryEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Files||"">" & component.LangText("Newest Files", True) & "</option>")
                End If
                If component.Setup(12, "ForumsEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Forums||"">" & component.LangText("Newest Forums", True) & "</option>")
                End If
                If component.Setup(48, "JobListEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Jobs||"">" & component.LangText("Newest Jobs", True) & "</option>")
                End If
                If component.Setup(19, "LinksEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Links||"">" & component.LangText("Newest Links", True) & "</option>")
                End If
                If component.Setup(23, "NewsEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5News||"">" & component.LangText("Newest News", True) & "</option>")
                End If
                If component.Setup(41, "ShopMallEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Products||"">" & component.LangText("Newest Products", True) & "</option>")
                End If
                If component.Setup(63, "ProfilesEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Profiles||"">" & component.LangText("Newest Profiles", True) & "</option>")
                End If
                If component.Setup(32, "RStateEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Properties||"">" & component.LangText("Newest Properties", True) & "</option>")
                End If
                If component.Setup(32, "VoucherEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Vouchers||"">" & component.LangText("Newest Vouchers", True) & "</option>")
                End If
                If component.Setup(7, "UPagesEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTopUserPages||"">" & component.LangText("Newest User Sites", True) & "</option>")
                End If
                If component.Setup(10, "LibraryEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5PFiles||"">" & component.LangText("Popular Files", True) & "</option>")
                End If
                If component.Setup(20, "BusinessEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayRandomBusiness||"">" & component.LangText("Random Businesses", True) & "</option>")
                End If
                If component.Setup(20, "BusinessEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayRandomBusinessPics||"">" & component.LangText("Random Business Pictures", True) & "</option>")
                End If
                If component.Setup(63, "ProfilesEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayRandomProfiles||"">" & component.LangText("Random Profiles", True) & "</option>")
                End If
                ' Simple variants end in "||Simple", and insertFunction detects that suffix with
                ' Right(value, 6).
                If component.Setup(35, "ArticlesEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Articles||Simple"">" & component.LangText("(Simple) Newest Articles", True) & "</option>")
                End If
                If component.Setup(31, "AuctionEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Auctions||Simple"">" & component.LangText("(Simple) Newest Auctions", True) & "</option>")
                End If
                If component.Setup(61, "BlogsEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Blogs||Simple"">" & component.LangText("(Simple) Newest Blogs", True) & "</option>")
                End If
                If component.Setup(20, "BusinessEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Business||Simple"">" & component.LangText("(Simple) Newest Businesses", True) & "</option>")
                End If
                If component.Setup(44, "ClassifiedEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Classifieds||Simple"">" & component.LangText("(Simple) Newest Classifieds", True) & "</option>")
                End If
                If component.Setup(46, "EventsEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Events||Simple"">" & component.LangText("(Simple) Newest Events", True) & "</option>")
                End If
                If component.Setup(9, "FAQEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5FAQs||Simple"">" & component.LangText("(Simple) Newest FAQ's", True) & "</option>")
                End If
                If component.Setup(10, "LibraryEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Files||Simple"">" & component.LangText("(Simple) Newest Files", True) & "</option>")
                End If
                If component.Setup(12, "ForumsEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Forums||Simple"">" & component.LangText("(Simple) Newest Forums", True) & "</option>")
                End If
                If component.Setup(48, "JobListEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Jobs||Simple"">" & component.LangText("(Simple) Newest Jobs", True) & "</option>")
                End If
                If component.Setup(19, "LinksEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Links||Simple"">" & component.LangText("(Simple) Newest Links", True) & "</option>")
                End If
                If component.Setup(23, "NewsEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5News||Simple"">" & component.LangText("(Simple) Newest News", True) & "</option>")
                End If
                If component.Setup(41, "ShopMallEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Products||Simple"">" & component.LangText("(Simple) Newest Products", True) & "</option>")
                End If
                If component.Setup(63, "ProfilesEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Profiles||Simple"">" & component.LangText("(Simple) Newest Profiles", True) & "</option>")
                End If
                If component.Setup(32, "RStateEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Properties||Simple"">" & component.LangText("(Simple) Newest Properties", True) & "</option>")
                End If
                If component.Setup(32, "VoucherEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5Vouchers||Simple"">" & component.LangText("(Simple) Newest Vouchers", True) & "</option>")
                End If
                If component.Setup(10, "LibraryEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayTop5PFiles||Simple"">" & component.LangText("(Simple) Popular Files", True) & "</option>")
                End If
                If component.Setup(20, "BusinessEnable") = "Enable" Then
                    IP.Send("<option value=""[[DisplayRandomBusiness||Simple"">" & component.LangText("(Simple) Random Businesses", True) & "</option>")
                End If
                IP.Send("</select></p>")
                IP.Send("<p align=""center"">" & component.InsButton("Cancel", "javascript:windowClose()") & " " & component.InsButton("Insert", "javascript:insertFunction()") & "</p>")
        End Select
        ' The form wraps every variant. Its action is "#" because the popup never posts; it only
        ' inserts into the parent editor.
        IP.Send(component.endForm())
        ADM_WPages_Dropdowns = IP.HTMLsource
    End Function

    ''' <summary>
    ''' Message shown after a save that was handed to the approval chain; it returns a fixed
    ''' translated paragraph.
    ''' </summary>
    Public Function ADM_Waiting_Approval() As String
        ADM_Waiting_Approval = "<p class=""SuccessMsg"">" & component.LangText("The web page that you have just posted is waiting for approval.", True) & "</p>"
    End Function
End Class
