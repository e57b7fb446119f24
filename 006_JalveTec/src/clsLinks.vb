''' <summary>
''' Runs a links directory where visitors browse approved websites by category, search them, see
''' newest and most-visited lists, and submit or edit entries, while administrators list, approve,
''' unapprove and edit them. Entries live in the LinksWebsites table and are joined to Categories
''' for category and sharing rules; SQL goes through the shared clsDBOpen instance, and request
''' reading, settings, HTML building and logging go through the shared clsFunctions instance.
''' PUB_Links_Modify renders a form posting DoAction=SaveLink with hidden CatID, LinkID and NewRec
''' fields. PUB_Links_Save stores the entry with Approved set to 0, runs the approval check and, for
''' non-admin callers, redirects to the category page with Posted=Y for USR_Links_Category to read.
''' Links shown to users point at links.aspx?DoAction=Redirect so USR_Links_Redirect can count the
''' visit, and the list pages share one paging scheme based on the RecPerAPage setting.
''' </summary>
Public Class clsLinks

    ''' <summary>
    ''' Database object shared by every method here; each query goes through its ExecuteSQL and
    ''' comes back as a DataSet whose first table holds the rows.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Helper object used throughout for request values, settings, translated text, HTML building,
    ''' activity logging and redirects.
    ''' </summary>
    Private component As New clsFunctions

    ''' <summary>
    ''' Module number passed to every module-specific helper call (settings, filters, custom fields,
    ''' activity, approval, points), so they all work on this module's data.
    ''' </summary>
    Private Const GetModuleID As Long = 19

#Region "Public"

    ''' <summary>
    ''' Stores a link posted from the form built by PUB_Links_Modify; fromAdmin skips both the
    ''' ownership check and the closing redirect.
    ''' </summary>
    Public Sub PUB_Links_Save(ByVal fromAdmin As Boolean)

        Dim objApproval As New clsApproval
        Dim lngRecID As String = ""
        Dim strMessage As String = ""
        Dim strExcludeColumns As String = "CatID,PortalID,LinkName,LinkURL,Description"
        Dim strTable As String = "LinksWebsites"
        Dim strKeyField As String = "LinkID"
        ' Field lists take the form names|$$|values, with "|%|" between items, as in the second
        ' list passed to UpdateRecord below.
        Dim strFieldList As String = "Approved|$$|0"

        ' NewRec is "Y" only when PUB_Links_Modify found no existing row, so any other value,
        ' including empty, takes the edit path and reuses the posted LinkID.
        If component.Request("NewRec", True) <> "Y" Then

            lngRecID = component.Request("LinkID", True)
            strMessage = component.LangText("Edit website to link directory.", True) & vbCrLf

            component.Activity_Write("EDITLINK", strMessage, GetModuleID, lngRecID)

        Else

            ' A new record keeps a LinkID posted with the form if one was sent; only an empty
            ' LinkID falls back to GetIdentity.
            If component.Request("LinkID", True) <> "" Then
                lngRecID = component.Request("LinkID", True)
            Else
                lngRecID = GetIdentity()
            End If

            strMessage = component.LangText("Link successfully added to the links directory", True) & vbCrLf

            ' Both activity entries are written before the ownership check below, so a request
            ' that stops there still leaves its log entry.
            component.Activity_Write("ADDLINK", strMessage, GetModuleID, lngRecID)

        End If

        ' Non-admin callers stop silently when the record belongs to someone else: nothing is
        ' saved and no redirect happens.
        If fromAdmin = False AndAlso component.Record_Owned_By_Other("LinksWebsites", "LinkID", lngRecID) Then
            Exit Sub
        End If

        component.Custom_Fields_Answers_Save(GetModuleID, lngRecID, component.Session_User_ID)

        ' The second list supplies DatePosted as now in ISO form, Visits as 0, LinkID as the
        ' chosen ID and UserID as the current user, and it is passed for edits as well as for new
        ' records.
        component.UpdateRecord(strExcludeColumns, strTable, strKeyField, lngRecID, strFieldList, "DatePosted|%|Visits|%|LinkID|%|UserID|$$|" & component.Format_Date(Now(), portalEnums.DateFormat.dtfISO, portalEnums.TimeFormat.tfNone) & "|%|0|%|" & lngRecID & "|%|" & component.Session_User_ID)

        ' Called after UpdateRecord for both new and edited records, with the same module and
        ' record ID.
        objApproval.USR_Approval_Check(GetModuleID, lngRecID, False)

        If fromAdmin = False Then
            ' Posted=Y makes USR_Links_Category show its success message; CatID and ListUnder are
            ' URL-encoded so the user returns to the same category view.
            component.Redirect("links.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&Posted=Y")
        End If

    End Sub

    'Admin
    Public Function ADM_Links_Manage() As String

        ' Builds the admin page: filter summary, bulk-action form, a paged table of matching links
        ' newest first, and page links, all returned as one HTML string.
        Dim db As StringBlock = New StringBlock
        Dim rsData As DataSet
        Dim intPage As Integer = 0
        Dim intStart As Integer = 0
        Dim intRecords As Integer = 0
        Dim intEnd As Integer = 0
        Dim intChecks As Integer = 0
        Dim intTotalRecords As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim lngApproved As Long = 0
        Dim lngWaiting As Long = 0
        Dim strQueryString As String = ""
        Dim strSQL As String = ""
        Dim strWhere As String = ""
        Dim arrCommands As New ArrayList
        Dim arrValues As New ArrayList

        ' Filter conditions are written against the "Mod." alias so they fit the LinksWebsites AS
        ' Mod queries below.
        strWhere = component.Filter_Where_Clause(GetModuleID, False, "Mod.")

        db.Send(component.Filter_Effect(GetModuleID))

        rsData = New DataSet

        ' Approved and waiting counts come from counting returned rows, and they are taken before
        ' the Approve update further down, so they reflect the state before this request's change.
        strSQL = "SELECT Mod.LinkID FROM LinksWebsites AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWhere & " AND Mod.Approved='1'")
        rsData = control.ExecuteSQL(portalEnums.DBCommand.ExecuteReader, strSQL)
        lngApproved = rsData.Tables(0).Rows.Count
        rsData.Dispose()

        strSQL = "SELECT Mod.LinkID FROM LinksWebsites AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWhere & " AND Mod.Approved='0'")
        rsData = control.ExecuteSQL(portalEnums.DBCommand.ExecuteReader, strSQL)
        lngWaiting = rsData.Tables(0).Rows.Count
        rsData.Dispose()

        If Not component.Request("Approve", True) = "" Then
            ' Val turns the Approve value into a number, so input without a leading number stores
            ' 0; the update runs before the listing query, so the table below already shows the
            ' new state.
            control.ExecuteSQL(portalEnums.DBCommand.ExecuteNonQuery, "UPDATE LinksWebsites SET Approved='" & Val(component.Request("Approve", True)) & "' WHERE LinkID='" & component.FixWord(component.Request("LinkID", True)) & "'")
        End If

        ' Unlike the two counting queries, this one adds no Approved condition, so approved and
        ' waiting links are listed together.
        strSQL = "SELECT Mod.* FROM LinksWebsites AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWhere) & " ORDER BY Mod.DatePosted DESC"
        rsData = control.ExecuteSQL(portalEnums.DBCommand.ExecuteReader, strSQL)

        If rsData.Tables(0).Rows.Count = 0 Then
            db.Send("<p class=""errorMsg"">" & component.LangText("No links have been added.", True) & "</p>")
        Else

            db.Send(component.startForm("/cwadmin/admlinks.aspx?PortalID=" & component.intPortalID, "LinksList"))
            db.Send(component.Filter_Inputs(GetModuleID))

            ' Display texts and action values are kept in two parallel lists matched by index;
            ' ADM_Links_Approve tests for ApproveLinks and treats any other action it receives as
            ' unapprove.
            arrCommands.Add("Delete links") : arrValues.Add("DeleteLinks")
            arrCommands.Add("Approve links") : arrValues.Add("ApproveLinks")
            arrCommands.Add("Unapprove links") : arrValues.Add("UnapproveLinks")
            arrCommands.Add("Copy to category") : arrValues.Add("CopyCategory")
            arrCommands.Add("Move to category") : arrValues.Add("MoveCategory")

            db.Send(component.drawFilterTable(arrCommands, arrValues, "LinksList", True))

            db.Send(component.startTable(GetModuleID))
            db.Send(component.drawTitleBar("Manage Links", "5", "", True, "", True))
            db.Send(component.startRow)
            db.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", , , " onclick=""checkAll(this.form);"""), True))
            db.Send(component.drawColumn(2, 0, "Date Posted", True))
            db.Send(component.drawColumn(3, 0, "Link Name", True))
            db.Send(component.drawColumn(4, 0, "Description", True))
            db.Send(component.drawColumn(5, 0, "Approved", True))
            db.Send(component.endRow)

            intPage = Val(component.Request("Page", True))
            ' intRecords is one less than RecPerAPage because the loop below runs from intStart to
            ' intEnd inclusive; with RecPerAPage 10, intRecords is 9 and pages show rows 0-9,
            ' 10-19 and so on.
            intRecords = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotalRecords = rsData.Tables(0).Rows.Count
            If intRecords <> 0 Then intTotalPages = (intTotalRecords / intRecords)

            If intPage <= 1 Then
                intStart = 0
                intPage = 1
            Else
                ' Equals (intPage - 1) * (intRecords + 1); page 3 with intRecords 9 gives 27 - 9 +
                ' 3 - 1 = 20, the first row of the third page of ten.
                intStart = (intPage * intRecords) - intRecords + intPage - 1
            End If

            intEnd = (intStart + intRecords)
            ' Clamps the last page: with 15 rows, page 2 has intEnd 19, which becomes 14. A total
            ' equal to intEnd is not clamped, which is why the loop checks for running past the
            ' last row.
            If intTotalRecords < intEnd Then
                intEnd = intTotalRecords - 1
            End If

            ' Starts at 1 and is incremented before each row, so data rows get indexes 2, 3 and so
            ' on while the header row uses 0.
            intChecks = 1

            For intRow As Integer = intStart To intEnd
                ' With 19 rows, page 2 leaves intEnd at 19, and this exits the loop before reading
                ' the nonexistent row 19.
                If rsData.Tables(0).Rows.Count = intRow Then
                    Exit For
                End If

                intChecks = intChecks + 1
                ' Every cell except the checkbox links to the edit view, carrying LinkID, CatID,
                ' the current filter and the portal.
                strQueryString = "/cwadmin/admlinks.aspx?DoAction=ModifyLink&LinkID=" & component.openNull(rsData.Tables(0).Rows(intRow)("LinkID")) & "&CatID=" & component.openNull(rsData.Tables(0).Rows(intRow)("CatID")) & component.Filter_QueryString(GetModuleID, True) & "&PortalID=" & component.intPortalID
                db.Send(component.startRow(intChecks))
                db.Send(component.drawColumn(1, intChecks, component.insCheckbox("LinkID", component.openNull(rsData.Tables(0).Rows(intRow)("LinkID")))))
                db.Send(component.drawColumn(2, intChecks, component.openNull(rsData.Tables(0).Rows(intRow)("DatePosted")), , , , strQueryString))
                db.Send(component.drawColumn(3, intChecks, component.openNull(rsData.Tables(0).Rows(intRow)("LinkName")), False, , , strQueryString))
                ' Tags are stripped from the description before it goes into the admin table.
                db.Send(component.drawColumn(4, intChecks, component.RemoveHTML(component.openNull(rsData.Tables(0).Rows(intRow)("Description"))), False, , , strQueryString))
                db.Send(component.drawColumn(5, intChecks, IIf(component.openBoolean(rsData.Tables(0).Rows(intRow)("Approved")) = False, component.LangText("No", True), component.LangText("Yes", True)), False, , , strQueryString))
                db.Send(component.endRow)
            Next
            db.Send(component.endTable)
            db.Send(component.endForm)
            ' Page links repeat CatID and the filter so later pages keep the same selection.
            db.Send(component.PageList(intTotalRecords, intRecords, intPage, "/cwadmin/admlinks.aspx?DoAction=DisplayLinks&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & component.Filter_QueryString(GetModuleID, False) & "&PortalID=" & component.intPortalID & "&"))
        End If

        rsData.Dispose()

        ADM_Links_Manage = db.HTMLsource
    End Function

    ''' <summary>
    ''' Applies bulk approval from the admin list: LinkID arrives as a comma-separated list of
    ''' ticked IDs, and each ID gets its own update.
    ''' </summary>
    Public Sub ADM_Links_Approve()

        Dim tmpID As String()

        ' An empty LinkID still splits into one empty element, so one update runs with an empty
        ' ID.
        tmpID = Split(component.Request("LinkID", True), ",")

        For intCounter As Integer = 0 To UBound(tmpID)
            ' Only ApproveLinks sets 1; any other DoAction value, including UnapproveLinks, sets
            ' 0.
            If component.Request("DoAction", True) = "ApproveLinks" Then
                control.ExecuteSQL(portalEnums.DBCommand.ExecuteNonQuery, "UPDATE LinksWebsites SET Approved='1' WHERE LinkID='" & component.FixWord(tmpID(intCounter)) & "'")
            Else
                control.ExecuteSQL(portalEnums.DBCommand.ExecuteNonQuery, "UPDATE LinksWebsites SET Approved='0' WHERE LinkID='" & component.FixWord(tmpID(intCounter)) & "'")
            End If
        Next intCounter

    End Sub

    'User
    Public Sub USR_Links_Redirect()

        ' Sends the visitor on to a link's URL after a points check, logging the visit and
        ' incrementing its counter; an unknown LinkID produces no output and no redirect.
        Dim rsData As DataSet
        Dim strMessage As String = ""

        rsData = New DataSet

        rsData = control.ExecuteSQL(portalEnums.DBCommand.ExecuteReader, "SELECT Visits,LinkURL FROM LinksWebsites WHERE LinkID='" & component.FixWord(component.Request("LinkID", True)) & "'")

        If rsData.Tables(0).Rows.Count > 0 Then

            ' The points check runs first, before anything is logged or counted.
            component.Points_Check_Redirect(GetModuleID, "PostViewLink")

            strMessage = component.LangText("Website visited in the link directory.", True) & vbCrLf
            strMessage = strMessage & component.LangText("Link URL: ~~" & component.openNull(rsData.Tables(0).Rows(0)("LinkURL")) & "~~", True) & vbCrLf

            component.Activity_Write("VIEWLINK", strMessage, GetModuleID, component.Request("LinkID", True))

            ' The counter is incremented inside the SQL statement rather than from the Visits
            ' value just read.
            control.ExecuteSQL(portalEnums.DBCommand.ExecuteNonQuery, "UPDATE LinksWebsites SET Visits=Visits+1 WHERE LinkID='" & component.FixWord(component.Request("LinkID", True)) & "'")
            ' The redirect is the last step, after the visit has been logged and counted.
            component.Redirect(component.Get_URL(component.openNull(rsData.Tables(0).Rows(0)("LinkURL"))))

        End If

        rsData.Dispose()

    End Sub

    ''' <summary>
    ''' Builds the links home page from the category layout and up to two side-by-side top-10 lists
    ''' chosen by settings.
    ''' </summary>
    Public Function USR_Links_Main() As String

        Dim db As StringBlock = New StringBlock
        Dim intNewest As Long = 0
        Dim intPopular As Long = 0

        db.Send(component.Category_Layout_Load(GetModuleID, "links.aspx"))
        db.Send("<table width=""95%""><tr>")

        If component.Setup(GetModuleID, "LinksDisplayNewest") = "Yes" Then
            ' Passing "DatePosted" labels the list Newest and "Visits" labels it Popular;
            ' PUB_Links_Newest returns empty HTML when the module is disabled or no rows come
            ' back.
            db.Send("<td valign=""top"">" & PUB_Links_Newest(10, "DatePosted", False) & "</td>")
        End If
        If component.Setup(GetModuleID, "LinksDisplayPopular") = "Yes" Then
            db.Send("<td valign=""top"">" & PUB_Links_Newest(10, "Visits", False) & "</td>")
        End If

        ' With both settings off, the table still closes around an empty row.
        db.Send("</tr></table>")

        USR_Links_Main = db.HTMLsource
    End Function

    ''' <summary>
    ''' Renders the add or edit form; the LinkID in the request decides which, since a matching row
    ''' gives edit mode with its values and no row gives add mode.
    ''' </summary>
    Public Function PUB_Links_Modify(ByVal fromAdmin As Boolean) As String

        Dim db As StringBlock = New StringBlock
        Dim strForm As String = ""
        Dim strNewRec As String = ""
        Dim strCatID As String = ""
        Dim strLinkName As String = ""
        Dim strLinkURL As String = ""
        Dim strDescription As String = ""
        Dim rsData As DataSet

        rsData = New DataSet

        rsData = control.ExecuteSQL(portalEnums.DBCommand.ExecuteReader, "SELECT * FROM LinksWebsites WHERE LinkID='" & component.FixWord(component.Request("LinkID", True)) & "'")

        If rsData.Tables(0).Rows.Count = 0 Then
            If fromAdmin = False Then
                ' Only non-admin adds go through the points check; edits and admin adds skip it.
                component.Points_Check_Redirect(GetModuleID, "PostPostLink")
            End If

            strForm = "Add Link"
            strCatID = component.Request("CatID", True)
            strLinkURL = "http://"
            ' NewRec stays empty in edit mode, which sends PUB_Links_Save down its edit path.
            strNewRec = "Y"
        Else
            strForm = "Edit Link"
            strCatID = component.openNull(rsData.Tables(0).Rows(0)("CatID"))
            strLinkName = component.openNull(rsData.Tables(0).Rows(0)("LinkName"))
            strLinkURL = component.openNull(rsData.Tables(0).Rows(0)("LinkURL"))
            strDescription = component.openNull(rsData.Tables(0).Rows(0)("Description"))
        End If

        rsData.Dispose()

        ' The first Verify_Form call is marked START and the last END, bracketing the four field
        ' checks; the submit button below calls javascript:Verify().
        db.Send(component.Verify_Form("frmLinks", "CatID", "Category", "String", "START", , , "Verify", False, "1"))
        db.Send(component.Verify_Form("frmLinks", "LinkName", "Site Title", "String", , , , "Verify", False, "1"))
        db.Send(component.Verify_Form("frmLinks", "LinkURL", "Site URL", "Url", , , , "Verify", False, "1"))
        db.Send(component.Verify_Form("frmLinks", "Description", "Description", "String", "END", , , "Verify", False, "1"))

        If fromAdmin = True Then
            db.Send(component.startFieldset("/cwadmin/admlinks.aspx?DoAction=SaveLink", strForm, "Links", True))
        Else
            db.Send(component.startFieldset("links.aspx?DoAction=SaveLink", strForm, "Links", True))
        End If

        db.Send(component.insHidden("CatID", strCatID))
        ' LinkID is echoed from the request, so an add whose LinkID matched no row is saved under
        ' that same ID.
        db.Send(component.insHidden("LinkID", component.Request("LinkID", True)))
        db.Send(component.insHidden("NewRec", strNewRec))
        If (fromAdmin = True) Then
            ' Admin forms carry the current filter inputs along with the post.
            db.Send(component.Filter_Inputs(GetModuleID))
        End If
        db.Send(component.Category_Select_Dropdown(GetModuleID, strCatID, "frmLinks", "CatID"))
        db.Send(component.makeLabel("Site Title", True, True))
        db.Send(component.insTextbox("LinkName", 250, 100, strLinkName) & "<br/>")
        db.Send(component.makeLabel("Site URL", True, True))
        db.Send(component.insTextbox("LinkURL", 250, 255, strLinkURL) & "<br/>")
        db.Send(component.Custom_Fields_User_List("frmLinks", GetModuleID, component.Request("LinkID", True), component.Session_User_ID))
        db.Send(component.makeLabel("Description", True, True))
        db.Send(component.insTextarea("Description", 250, 70, strDescription) & "<br/>")
        db.Send(component.FieldsetButtons("javascript:Verify()", True))
        db.Send(component.endFieldset)

        PUB_Links_Modify = db.HTMLsource
    End Function

    ''' <summary>
    ''' Lists approved links in the requested category, paged by RecPerAPage, each linking through
    ''' the visit-counting redirect.
    ''' </summary>
    Public Function USR_Links_Category() As String

        Dim db As StringBlock = New StringBlock
        Dim strPrev As String = ""
        Dim strNext As String = ""
        Dim intCounter As Long = 0
        Dim intPage As Integer = 0
        Dim intStart As Integer = 0
        Dim intRecords As Integer = 0
        Dim intEnd As Integer = 0
        Dim intChecks As Integer = 0
        Dim intTotalRecords As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim rsData As DataSet

        If component.Request("Posted", True) = "Y" Then
            ' Posted=Y is added by the redirect in PUB_Links_Save after a non-admin save.
            db.Send("<p class=""successMsg"">" & component.LangText("Your website has been successfully added.", True) & "</p>")
        End If

        db.Send(component.Category_Layout_Load(GetModuleID, "links.aspx"))

        rsData = New DataSet

        ' A link is shown when its category matches CatID and either the category is shared
        ' (Sharing='1', any portal) or it is unshared and the link belongs to the current portal;
        ' AND binds before OR, so the two alternatives group as written, and rows are ordered by
        ' LinkName.
        rsData = control.ExecuteSQL(portalEnums.DBCommand.ExecuteReader, "SELECT Links.LinkID,Links.DatePosted,Links.LinkName,Links.Visits,Links.Description,Links.CatID,Links.UserID FROM LinksWebsites AS Links, Categories AS CAT WHERE Links.CatID=CAT.CatID AND Links.Approved='1'" & " AND (CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1' OR CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='0' AND Links.PortalID='" & component.intPortalID & "') ORDER BY Links.LinkName")

        intPage = Val(component.Request("Page", True))
        ' Same paging as the admin list: intRecords = RecPerAPage - 1, start = (page - 1) *
        ' RecPerAPage, end clamped to the last row.
        intRecords = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        intTotalRecords = rsData.Tables(0).Rows.Count
        If intRecords <> 0 Then intTotalPages = (intTotalRecords / intRecords)

        If intPage <= 1 Then
            intStart = 0
            intPage = 1
        Else
            intStart = (intPage * intRecords) - intRecords + intPage - 1
        End If

        intEnd = (intStart + intRecords)
        If intTotalRecords < intEnd Then
            intEnd = intTotalRecords - 1
        End If

        If rsData.Tables(0).Rows.Count > 0 Then
            db.Send(component.startTable(GetModuleID))
            db.Send(component.startRow)
            db.Send(component.drawColumn(1, 0, "Site Name", True))
            db.Send(component.drawColumn(2, 0, "Description", True))
            db.Send(component.drawColumn(3, 0, "Date Posted", True))
            db.Send(component.drawColumn(4, 0, "Visits", True))
            db.Send(component.endRow)

            For intRow As Integer = intStart To intEnd
                ' Covers the case where the total equals intEnd and the clamp above did not apply.
                If rsData.Tables(0).Rows.Count = intRow Then
                    Exit For
                End If

                intChecks = intChecks + 1

                ' Rows pass 0 to startRow while cells get intChecks, which counts from 1.
                db.Send(component.startRow(0, , ))
                db.Send(component.drawColumn(1, intChecks, component.insHref("links.aspx?DoAction=Redirect&LinkID=" & component.openNull(rsData.Tables(0).Rows(intRow)("LinkID")), component.openNull(rsData.Tables(0).Rows(intRow)("LinkName")), "_blank", False)))
                ' The description is HTML-encoded here, whereas the admin list strips tags
                ' instead.
                db.Send(component.drawColumn(2, intChecks, System.Web.HttpUtility.HtmlEncode(component.openNull(rsData.Tables(0).Rows(intRow)("Description")))))
                db.Send(component.drawColumn(3, intChecks, component.openNull(rsData.Tables(0).Rows(intRow)("DatePosted"))))
                db.Send(component.drawColumn(4, intChecks, component.openNull(rsData.Tables(0).Rows(intRow)("Visits"))))
                db.Send(component.endRow)
            Next intRow
            db.Send(component.endTable)
        End If

        rsData.Dispose()

        ' Page links are written even when there are no rows; CatID and ListUnder are carried so
        ' other pages stay in the same category.
        db.Send(component.PageList(intTotalRecords, intRecords, intPage, "links.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&") & "</p>")

        USR_Links_Category = db.HTMLsource
    End Function

    ''' <summary>
    ''' Shows the keyword box unless TopMenu is "False", then always appends the results from
    ''' PUB_Links_Search.
    ''' </summary>
    Public Function USR_Links_Search() As String

        Dim db As StringBlock = New StringBlock

        If Not component.Request("TopMenu", True) = "False" Then
            db.Send(component.startForm("links.aspx?DoAction=Search", "frmSearchLinks"))
            db.Send("<p align=""center"">")
            ' The box is refilled with the submitted Keywords so the query stays visible.
            db.Send("<b>" & component.LangText("Search", True) & "</b> " & component.insTextbox("Keywords", 150, 200, component.Request("Keywords", True)) & " ")
            db.Send(component.InsButton("Go", "javascript:document.frmSearchLinks.submit()") & "</p>")
            db.Send(component.Custom_Fields_Search_Form(GetModuleID))
            db.Send(component.endForm)
        End If

        ' The base URL ends in "&" because PUB_Links_Search appends "Keywords=..." to it directly.
        db.Send(PUB_Links_Search("links.aspx?DoAction=Search&"))

        USR_Links_Search = db.HTMLsource
    End Function

    ''' <summary>
    ''' Builds a top-N table of links; SelItems names the column handed to Data_Table_Reader, and
    ''' "Visits" switches the table to popularity mode. It returns empty HTML when LinksEnable is
    ''' not "Enable" or no rows come back.
    ''' </summary>
    Public Function PUB_Links_Newest(ByRef intTop As Long, ByRef SelItems As String, ByVal fromHome As Boolean) As String

        Dim db As StringBlock = New StringBlock
        Dim strType As String = ""
        Dim intCount As Integer = 0
        Dim rsData As DataSet

        ' Any SelItems other than "Visits" is treated as the newest list.
        If SelItems = "Visits" Then
            strType = "Popular"
        Else
            strType = "Newest"
        End If

        If component.Setup(GetModuleID, "LinksEnable") = "Enable" Then

            rsData = New DataSet

            rsData = control.ExecuteSQL(portalEnums.DBCommand.ExecuteReader, component.Data_Table_Reader(clsFunctions.enTable.Links, intTop, SelItems))

            If rsData.Tables(0).Rows.Count > 0 Then
                db.Send(component.startTable(GetModuleID))
                ' The title reads "Top ~~N~~ Newest Links" or "Top ~~N~~ Popular Links", with N
                ' taken from intTop, and the title bar also receives the links RSS path.
                db.Send(component.drawTitleBar("Top ~~" & intTop & "~~ " & strType & " Links", 2, "rss.aspx?DoAction=Links", True, "", True))
                db.Send(component.startRow)

                If strType = "Popular" Then
                    db.Send(component.drawColumn(1, 0, "Visits", True))
                Else
                    db.Send(component.drawColumn(1, 0, "Date Posted", True))
                End If

                db.Send(component.drawColumn(2, 0, "Site Name", True))
                db.Send(component.endRow)

                For Each dr As DataRow In rsData.Tables(0).Rows
                    intCount = intCount + 1
                    db.Send(component.startRow)
                    If strType = "Popular" Then
                        db.Send(component.drawColumn(1, intCount, component.openNull(dr("Visits"))))
                    Else
                        ' Newest lists show the post date in short format; popular lists show the
                        ' raw visit count.
                        db.Send(component.drawColumn(1, intCount, component.Format_Date(component.openNull(dr("DatePosted")), portalEnums.DateFormat.dtfShort)))
                    End If
                    ' Site names go through the redirect action so clicks are counted, and they
                    ' open with target "_blank".
                    db.Send(component.drawColumn(2, intCount, component.insHref("links.aspx?DoAction=Redirect&LinkID=" & component.openNull(dr("LinkID")), component.openNull(dr("LinkName")), "_blank", False)))
                    db.Send(component.endRow)
                Next
                db.Send(component.endTable)
                ' fromHome adds a right-aligned Read More link to the main links page.
                If fromHome = True Then
                    db.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("links.aspx", "Read More", , True) & "</div>")
                End If

            End If

            rsData.Dispose()

        End If

        PUB_Links_Newest = db.HTMLsource
    End Function

    ''' <summary>
    ''' Uses the same enable check and query as PUB_Links_Newest but outputs only link names, one
    ''' per line, with fromHome appending Read More.
    ''' </summary>
    Public Function PUB_Links_Newest_Simple(ByRef intTop As Long, ByRef SelItems As String, ByVal fromHome As Boolean) As String

        Dim db As StringBlock = New StringBlock
        Dim rsData As DataSet
        Dim rsRow As DataRow

        If component.Setup(GetModuleID, "LinksEnable") = "Enable" Then

            rsData = New DataSet

            rsData = control.ExecuteSQL(portalEnums.DBCommand.ExecuteReader, component.Data_Table_Reader(clsFunctions.enTable.Links, intTop, SelItems))

            If rsData.Tables(0).Rows.Count > 0 Then
                For Each rsRow In rsData.Tables(0).Rows
                    db.Send(component.insHref("links.aspx?DoAction=Redirect&LinkID=" & component.openNull(rsRow("LinkID")), component.openNull(rsRow("LinkName")), "_blank", False, "NewestSimple") & "<br/>")
                Next
                If fromHome = True Then
                    db.Send(component.insHref("links.aspx", "Read More", , True, "topmore"))
                End If
            End If

            rsData.Dispose()

        End If

        PUB_Links_Newest_Simple = db.HTMLsource
    End Function

    ''' <summary>
    ''' Searches only when Keywords or UserID is given and returns empty HTML otherwise; Keywords
    ''' takes precedence when both are present.
    ''' </summary>
    Public Function PUB_Links_Search(ByVal strPageName As String) As String

        Dim db As StringBlock = New StringBlock
        Dim intCounter As Long = 0
        Dim intPage As Integer = 0
        Dim intStart As Integer = 0
        Dim intRecords As Integer = 0
        Dim intEnd As Integer = 0
        Dim intTotalRecords As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intTotalResults As Integer = 0
        Dim rsData As DataSet
        Dim strSQL As String = ""

        If Not component.Request("Keywords", True) = "" Or Not component.Request("UserID", True) = "" Then
            rsData = New DataSet

            If component.Request("Keywords", True) <> "" Then
                ' Matches the keyword anywhere in LinkName or Description; both portal
                ' alternatives require the link's PortalID to equal the current portal, for shared
                ' and unshared categories alike. Custom field select and where clauses are spliced
                ' in so custom field searches narrow the results.
                strSQL = "SELECT Mod.* FROM LinksWebsites AS Mod,Categories AS CAT" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE CAT.CatID=Mod.CatID AND Mod.Approved='1' AND (Mod.PortalID='" & component.intPortalID & "' AND CAT.Sharing='0' OR Mod.PortalID='" & component.intPortalID & "' AND CAT.Sharing='1') AND (LinkName LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR Mod.Description LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%')" & component.Custom_Fields_Where_Clause(GetModuleID, "Mod.LinkID") & " ORDER BY Mod.LinkName"
            Else
                ' Without keywords, lists the given user's approved links in the current portal.
                strSQL = "SELECT Mod.* FROM LinksWebsites AS Mod,Categories AS CAT" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE CAT.CatID=Mod.CatID AND Mod.Approved='1' AND Mod.UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND Mod.PortalID='" & component.intPortalID & "'" & component.Custom_Fields_Where_Clause(GetModuleID, "Mod.LinkID") & " ORDER BY Mod.LinkName"
            End If

            rsData = control.ExecuteSQL(portalEnums.DBCommand.ExecuteReader, strSQL)
            intPage = Val(component.Request("Page", True))
            ' Paging works as in USR_Links_Category: RecPerAPage 10 gives ten results per page,
            ' with page 2 showing rows 10-19.
            intRecords = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotalRecords = rsData.Tables(0).Rows.Count
            If intRecords <> 0 Then intTotalPages = (intTotalRecords / intRecords)

            If intPage <= 1 Then
                intStart = 0
                intPage = 1
            Else
                intStart = (intPage * intRecords) - intRecords + intPage - 1
            End If

            intEnd = (intStart + intRecords)
            ' Uses <= unlike the other lists, so with 19 results page 2 ends at row 18, the last
            ' index; the Exit For check below guards the loop as in the other lists.
            If intTotalRecords <= intEnd Then
                intEnd = intTotalRecords - 1
            End If

            If rsData.Tables(0).Rows.Count > 0 Then
                ' The header shows 1-based positions: intStart 10 and intEnd 18 read "11 - 19 of
                ' about 19".
                db.Send("<div style=""width:100%"" class=""TableTitle"">" & component.LangText("Search Results", True) & " " & intStart + 1 & " - " & intEnd + 1 & " " & component.LangText("of about", True) & " " & intTotalRecords & "</div><br/>")

                For intRow As Integer = intStart To intEnd
                    If rsData.Tables(0).Rows.Count = intRow Then
                        Exit For
                    End If

                    db.Send("<b>" & component.insHref("links.aspx?DoAction=Redirect&LinkID=" & component.openNull(rsData.Tables(0).Rows(intRow)("LinkID")), component.openNull(rsData.Tables(0).Rows(intRow)("LinkName")), "_blank", False, "SearchTitle") & "</b><br/>")
                    If component.openNull(rsData.Tables(0).Rows(intRow)("Description")) <> "" Then
                        db.Send(System.Web.HttpUtility.HtmlEncode(component.openNull(rsData.Tables(0).Rows(intRow)("Description"))) & "<br/>")
                    Else
                        db.Send(component.LangText("(No Description Available)", True) & "<br/>")
                    End If
                    ' Shows the formatted URL as text but links it through the redirect, so this
                    ' click is counted too.
                    db.Send("" & component.insHref("links.aspx?DoAction=Redirect&LinkID=" & component.openNull(rsData.Tables(0).Rows(intRow)("LinkID")), component.FormatHref(component.openNull(rsData.Tables(0).Rows(intRow)("LinkURL"))), "_blank", False, "SearchURL") & "<br/>")
                    ' Val turns an empty or null Visits value into 0.
                    db.Send("<span class=""SearchVisits"">" & component.LangText("Visits:", True) & " " & Val(component.openNull(rsData.Tables(0).Rows(intRow)("Visits"))) & "</span>")
                    db.Send("<br/><br/>")
                    intTotalResults = intTotalResults + 1
                Next

                ' Keywords and UserID go into every page link so later pages rerun the same
                ' search.
                db.Send(component.PageList(intTotalRecords, intRecords, intPage, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&"))
            Else
                ' The no-match message appears only when a search actually ran.
                db.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.", True) & "</p>")
            End If

            rsData.Dispose()
        End If

        PUB_Links_Search = db.HTMLsource
    End Function

    ''' <summary>
    ''' Returns a fixed translated notice that a posted website is waiting for approval.
    ''' </summary>
    Public Function USR_Links_Waiting_Approval() As String

        USR_Links_Waiting_Approval = "<p class=""SuccessMsg"">" & component.LangText("The website that you have just posted is waiting for approval.", True) & "</p>"
    End Function

#End Region

End Class
