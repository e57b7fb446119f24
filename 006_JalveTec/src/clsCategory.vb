Imports System.Data
Imports System.Web
Imports JalveTec.FSOScript

''' <summary>
''' Builds the admin and public HTML for the category tree and runs its database changes. Every
''' method assembles its markup in a StringBlock and returns sb.HTMLsource, except
''' ADM_Category_Delete, which only writes. Key, portal and module lists pass between the screens as
''' comma-joined, pipe-wrapped IDs such as "|1|,|3|". The same request field names are shared by the
''' forms rendered here and the save and filter code that reads them.
''' </summary>
Public Class clsCategory

    ''' <summary>
    ''' Every query in the class goes through control.ExecuteSQL. Calls with first argument 1 are
    ''' read and their result is used as a DataSet through Tables(0). Calls with first argument 0
    ''' are used for INSERT, UPDATE and DELETE, and their return value is ignored.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper used for request values, HTML builders, language text, setup lookups and key
    ''' checks. Its intPortalID is the portal that most queries here are scoped to.
    ''' </summary>
    Dim component As New clsFunctions
    Const GetModuleID As Long = 0

    ''' <summary>
    ''' Returns the whole category management screen as a two-column table. The left cell holds a
    ''' scrolling tree of top-level categories (ListUnder='0') with a delete and mass-update action
    ''' form. The right cell holds the catModify pane and the hidden catSave iframe. The filters
    ''' come from iModuleID and from the AccessKey, WriteKey, ManageKey, Module and Portal request
    ''' fields posted by ADM_Category_Search's form.
    ''' </summary>
    Public Function ADM_Category_Manage(ByVal iModuleID As Long) As String
        Dim i As Integer
        Dim X As DataSet
        Dim sTemp As String
        Dim sCatImg As String
        Dim sCatRow As String
        Dim sSQL As String
        Dim drCat As DataRow
        Dim Y As DataSet
        Dim sb As New StringBlock

        sSQL = ""
        i = 0
        sCatImg = ""
        sCatRow = ""
        sTemp = ""

        sb.Send("<script src=""/scripts/other/category.js"" type=""text/javascript"" language=""JavaScript""></script>")
        ' The START and END calls bracket a client-side validation block for frmModifyCategory;
        ' every field rule for that form must be sent between them. VerifyModify is the name that
        ' ADM_Category_Modify's fieldset and Save button call.
        sb.Send(component.Verify_Form("frmModifyCategory", "", "", "", "START", "", "", "VerifyModify", False))
        ' The Sel1 to Sel3 key lists and the portal list get rules only when the user passes the
        ' AdminSecurity key check. ADM_Category_Modify renders those lists as visible pickers
        ' under the same check and otherwise sends them as hidden inputs.
        If component.CompareKeys(component.Security("AdminSecurity"), False) = True Then
            sb.Send(component.Verify_Form("frmModifyCategory", "Sel1", "", "", "", "SelItems1", "GatherIDs", "Verify", False))
            sb.Send(component.Verify_Form("frmModifyCategory", "Sel2", "", "", "", "SelItems2", "GatherIDs", "Verify", False))
            sb.Send(component.Verify_Form("frmModifyCategory", "Sel3", "", "", "", "SelItems3", "GatherIDs", "Verify", False))
            If component.Setup(60, "PortalsEnable") = "Enable" Then
                sb.Send(component.Verify_Form("frmModifyCategory", "PortalIDs", "", "", "", "SelPortals", "GatherIDs", "Verify", False))
            End If
        End If
        sb.Send(component.Verify_Form("frmModifyCategory", "ModuleIDs", "", "", "", "SelModules", "GatherIDs", "Verify", False))
        sb.Send(component.Verify_Form("frmModifyCategory", "CategoryName", "Category Name", "String", "", "", "", "Verify", False))
        sb.Send(component.Verify_Form("frmModifyCategory", "", "", "", "END", "", "", "Verify", False))

        ' Second, independent validation block for the frmMassUpdate form built by
        ' ADM_Category_Mass_Update. Its entry function is VerifyMassUpdate. Unlike the modify
        ' block, the PortalIDs rule here is always emitted, whether or not portals are enabled.
        sb.Send(component.Verify_Form("frmMassUpdate", "Sel1", "", "", "START", "SelItems1", "GatherIDs", "VerifyMassUpdate", False))
        sb.Send(component.Verify_Form("frmMassUpdate", "Sel2", "", "", "", "SelItems2", "GatherIDs", "Verify", False))
        sb.Send(component.Verify_Form("frmMassUpdate", "Sel3", "", "", "", "SelItems3", "GatherIDs", "Verify", False))
        sb.Send(component.Verify_Form("frmMassUpdate", "ModuleIDs", "", "", "", "SelModules", "GatherIDs", "Verify", False))
        sb.Send(component.Verify_Form("frmMassUpdate", "PortalIDs", "", "", "", "SelPortals", "GatherIDs", "Verify", False))
        sb.Send(component.Verify_Form("frmMassUpdate", "", "", "", "END", "", "", "Verify", False))

        ' sTemp gathers extra WHERE conditions, each starting with " AND ", so it can be appended
        ' after any base WHERE clause. For example, iModuleID=7 adds " AND CAT.CatID IN (SELECT
        ' TOP 1 CatID FROM CategoriesModules WHERE ModuleID='7' AND CatID=CAT.CatID)", so only
        ' categories linked to that module are kept.
        If iModuleID <> 0 Then
            sTemp = " AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & iModuleID & "' AND CatID=CAT.CatID)"
        Else
            sTemp = ""
        End If
        ' Exactly one portal condition is always added. DoAction=ModifyPortal keeps categories
        ' linked to portal '0'. Otherwise a posted Portal value is used, falling back to the
        ' current intPortalID. Every branch also accepts PortalID '-1', so categories linked to -1
        ' show up under any portal.
        If component.Request("DoAction", True) = "ModifyPortal" Then
            sTemp = sTemp & " AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesPortals WHERE (PortalID='0' OR PortalID='-1') AND CatID=CAT.CatID)"
        Else
            If component.Request("Portal", True) <> "" Then
                sTemp = sTemp & " AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesPortals WHERE (PortalID='" & component.FixWord(component.Request("Portal", True)) & "' OR PortalID='-1') AND CatID=CAT.CatID)"
            Else
                sTemp = sTemp & " AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID)"
            End If
        End If
        ' Key columns hold pipe-wrapped IDs, so the LIKE pattern '%|3|%' matches the stored value
        ' "|1|,|3|" but not "|13|". The pipes on both sides are what stop one ID from matching
        ' inside a longer ID.
        If component.Request("AccessKey", True) <> "" Then sTemp = sTemp & " AND AccessKeys LIKE '%|" & component.FixWord(component.Request("AccessKey", True)) & "|%'"
        If component.Request("WriteKey", True) <> "" Then sTemp = sTemp & " AND WriteKeys LIKE '%|" & component.FixWord(component.Request("WriteKey", True)) & "|%'"
        If component.Request("ManageKey", True) <> "" Then sTemp = sTemp & " AND ManageKeys LIKE '%|" & component.FixWord(component.Request("ManageKey", True)) & "|%'"
        ' This Module filter from the search form stacks with the iModuleID filter above. When
        ' both are set, a category must be linked to both modules to be listed.
        If component.Request("Module", True) <> "" Then sTemp = sTemp & " AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & component.FixWord(component.Request("Module", True)) & "' AND CatID=CAT.CatID)"

        i = 0
        sb.Send("<table width=""100%"">")
        sb.Send("<tr>")
        sb.Send("<td valign=""top"" width=""200"" align=""center"">")
        X = New DataSet
        ' HasSubs returns one child CatID, or nothing when there are no children. Replace swaps
        ' every "CAT." in the filters for "SCAT.", so the child subquery applies the same module
        ' and portal tests to the child row. A parent therefore shows an expander only when it has
        ' at least one child that passes the filters. Rows sort by Weight, then CategoryName.
        sSQL = "SELECT CatID,CategoryName," & _
               "(SELECT TOP 1 SCAT.CatID FROM Categories AS SCAT WHERE SCAT.ListUnder=CAT.CatID" & _
               Replace(sTemp, "CAT.", "SCAT.", 1) & ") AS HasSubs" & _
               " FROM Categories AS CAT" & _
               " WHERE ListUnder='0'" & _
                sTemp & " ORDER BY Weight,CategoryName"
        X = control.ExecuteSQL(1, sSQL)
        ' When the filtered query returns no rows, neither the action form nor the scrolling list
        ' is rendered, and the left cell stays empty.
        If X.Tables(0).Rows.Count > 0 Then
            sb.Send(component.startForm("/cwadmin/admcategory.aspx", "frmManageCategory", "post"))
            sb.Send(component.insHidden("ModuleID", component.Request("ModuleID", True)))
            sb.Send(component.insHidden("PortalID", component.intPortalID))
            sb.Send(component.insHidden("Filter", component.Request("Filter", True)))
            sb.Send("<select name=""DoAction"" class=""Dropdown"">")
            sb.Send("<option value="""">" & component.LangText("Choose an Action", True) & "</option>")
            sb.Send("<option value=""DeleteCategory"">" & component.LangText("Delete Categories", True) & "</option>")
            sb.Send("<option value=""MassUpdate"">" & component.LangText("Mass Update", True) & "</option>")
            sb.Send("</select> ")
            sb.Send(component.InsButton("GO", "javascript:submitManageForm(document.frmManageCategory)") & " ")
            sb.Send("<div style=""width:200px;height:400px;overflow:auto;text-align:left;white-space:nowrap;"" id=""catManageList"">")
            For Each drCat In X.Tables(0).Rows
                ' Each row must pass Category_Check_Security for its CatID with mode 2. Rows that
                ' fail are skipped entirely, and they do not advance i.
                If component.Category_Check_Security(component.openNull(drCat.Item("CatID")), 2) = True Then
                    Y = control.ExecuteSQL(1, "SELECT ListUnder,CatID,CategoryName,CatType," & _
                                               "(SELECT TOP 1 SCAT.CatID FROM Categories AS SCAT WHERE SCAT.ListUnder=CAT.CatID" & _
                                                Replace(sTemp, "CAT.", "SCAT.", 1) & ") AS HasSubs" & _
                                                " FROM Categories AS CAT" & _
                                                " WHERE ListUnder='0'" & _
                                                sTemp & " ORDER BY CategoryName")
                    ' i counts only the rows actually rendered. It makes the blank and folder
                    ' image ids unique within this top level.
                    i = (i + 1)
                    ' Clicking the name calls cat_ExpandCat with the CatID, module, level '1',
                    ' HasSubs, 'false' and the portal. The folder icon built below makes the same
                    ' call with 'true' as the fifth argument, so the two click targets differ only
                    ' in that flag.
                    sCatRow = "cat_ExpandCat('" & component.openNull(drCat.Item("CatID")) & "','" & iModuleID & "','1','" & component.openNull(drCat.Item("HasSubs")) & "','false','" & component.intPortalID & "');return false;"
                    ' When HasSubs reads back as empty, the category has no qualifying children. A
                    ' 10px spacer then replaces the clickable folder icon so that names stay
                    ' aligned.
                    If component.openNull(drCat.Item("HasSubs")) <> "" Then
                        sCatImg = component.insImage("/images/admin/tree/fm_close.gif", "Close Folder", "", "", True, "mfolder" & component.openNull(drCat.Item("CatID")), " style=""cursor:pointer;"" onclick=""cat_ExpandCat('" & component.openNull(drCat.Item("CatID")) & "','" & iModuleID & "','1','" & component.openNull(drCat.Item("HasSubs")) & "','true','" & component.intPortalID & "');return false;""")
                    Else
                        sCatImg = "<img src=""/images/admin/spacer.gif"" border=""0"" style=""width:10px;height:15px;"" id=""blank" & i & """/>"
                    End If
                    sb.Send(sCatImg)
                    ' Every row carries a checkbox named CatID. The checked values post as one
                    ' comma-separated CatID field, which ADM_Category_Delete and the mass-update
                    ' screens split on commas.
                    sb.Send(component.insCheckbox("CatID", component.openNull(drCat.Item("CatID"))) & " ")
                    sb.Send("<span style=""cursor:pointer;"" id=""mcatSelect" & component.openNull(drCat.Item("CatID")) & """ onclick=""" & sCatRow & """>")
                    sb.Send(component.insImage("/images/admin/tree/fm_folder.gif", "Folder", "", "", True, "folder" & i) & " ")
                    sb.Send(component.openNull(drCat.Item("CategoryName")) & "</span><br/>")
                    ' Empty hidden container keyed by CatID. The child rows from
                    ' PUB_Category_Manage_AJAX end with the same kind of mopencat div, so the tree
                    ' can nest level after level.
                    sb.Send("<div id=""mopencat" & component.openNull(drCat.Item("CatID")) & """ style=""display:none;""></div>")
                End If
            Next
            sb.Send(component.endForm)
            sb.Send("</div>")
        End If
        X.Dispose()
        sb.Send("</td><td width=""100%"" valign=""top"">")
        ' The iframe named catSave is the post target that the fieldset in ADM_Category_Modify and
        ' the forms in ADM_Category_Mass_Update and ADM_Category_Layout pass. Saves therefore run
        ' without leaving this screen.
        sb.Send("<div id=""catSave"" style=""display:none""><iframe name=""catSave"" src="""" width=""1"" height=""1"" frameborder=""0"" style=""visibility: hidden;""></iframe></div>")
        sb.Send("<div id=""catModify"">")
        ' Show=AddCategory pre-renders the edit form in the right pane. With no matching CatID in
        ' the request, ADM_Category_Modify takes its add path and creates a fresh ID.
        If component.Request("Show", True) = "AddCategory" Then sb.Send(ADM_Category_Modify(iModuleID))
        sb.Send("</div>")
        sb.Send("</td>")
        sb.Send("</tr>")
        sb.Send("</table>")
        ' Sizes the catManageList div to the window height with an offset of 48, and resizes it
        ' again on every window resize. The try/catch keeps the page working when adminnav_Height
        ' is not defined.
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sb.Send("try{")
        sb.Send("adminnav_Height('catManageList',48);")
        sb.Send("window.onresize = function (){adminnav_Height('catManageList',48);}")
        sb.Send("}catch(e){}")
        sb.Send("</script>")

        ADM_Category_Manage = sb.HTMLsource
    End Function

    ''' <summary>
    ''' Deletes or unlinks each category in the comma-separated CatID request field. With iModuleID
    ''' 0, each category and everything attached to it is removed. With a module ID, the category is
    ''' only unlinked from that module, and it is fully removed only when no other module link
    ''' remains.
    ''' </summary>
    Public Sub ADM_Category_Delete(ByVal iModuleID As Long)
        Dim sCatID() As String = Nothing
        Dim fso As New FileSystemObject
        Dim blnDelete2 As Boolean = False
        Dim X As DataSet
        Dim Y As Integer

        ' Without the AdminAccess key the Sub returns immediately and changes nothing. No message
        ' is produced, because a Sub returns no HTML.
        If component.CompareKeys(component.Security("AdminAccess"), True) = False Then Exit Sub

        ' Example: a CatID of "5,9" gives ("5","9") and two passes of the loop. An empty CatID
        ' still splits into one empty element, so the loop runs once with an empty ID.
        sCatID = Split(component.Request("CatID", False), ",")

        X = New DataSet

        For Y = 0 To UBound(sCatID)
            ' Reset for each ID, so one category's full-delete decision never carries over to the
            ' next.
            blnDelete2 = False
            If iModuleID = 0 Then
                blnDelete2 = True
            Else
                ' The link for this module is removed first, and then the remaining links are
                ' counted. Example: a category linked to modules 10 and 12, deleted under 10,
                ' loses only its module 10 link. One link row remains, so blnDelete2 stays False
                ' and the category row survives.
                control.ExecuteSQL(0, "DELETE FROM CategoriesModules WHERE CatID='" & component.FixWord(sCatID(Y)) & "' AND ModuleID='" & iModuleID & "'")
                X = control.ExecuteSQL(1, "SELECT CatID FROM CategoriesModules WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
                If X.Tables(0).Rows.Count = 0 Then blnDelete2 = True
                X.Dispose()
            End If
            If blnDelete2 = True Then
                ' A full delete removes the category row, then its module, portal and page links,
                ' then its uploaded picture. The picture is stored in Uploads with UniqueID equal
                ' to CatID and ModuleID '0', the same key ADM_Category_Save writes through
                ' Upload_Save_Record(0, sCatID, "ImageDir").
                control.ExecuteSQL(0, "DELETE FROM Categories WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
                control.ExecuteSQL(0, "DELETE FROM CategoriesModules WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
                control.ExecuteSQL(0, "DELETE FROM CategoriesPortals WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
                control.ExecuteSQL(0, "DELETE FROM CategoriesPages WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
                X = control.ExecuteSQL(1, "SELECT FileName FROM Uploads WHERE UniqueID='" & component.FixWord(sCatID(Y)) & "' AND ModuleID='0'")
                If X.Tables(0).Rows.Count > 0 Then
                    ' The file path is the ImageDir value joined with the stored FileName. The
                    ' FileExists test means a file already missing from disk does not stop the
                    ' cleanup. Only the first Uploads row's file is removed from disk, while the
                    ' DELETE below removes every matching Uploads row.
                    If FileSystemObject.FileExists(component.GetDirValue("ImageDir") & component.openNull(X.Tables(0).Rows(0).Item("FileName"))) Then FileSystemObject.DeleteFile(component.GetDirValue("ImageDir") & component.openNull(X.Tables(0).Rows(0).Item("FileName")))
                    fso = Nothing
                    control.ExecuteSQL(0, "DELETE FROM Uploads WHERE UniqueID='" & component.FixWord(sCatID(Y)) & "' AND ModuleID='0'")
                End If
                X.Dispose()
            End If
            ' Content rows in each module's table are removed in two cases. The first is when the
            ' category was fully deleted. The second is when iModuleID equals the number paired
            ' with that table, even if the category itself survives because other modules still
            ' link to it.
            If blnDelete2 = True Or iModuleID = 35 Then control.ExecuteSQL(0, "DELETE FROM Articles WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 31 Then control.ExecuteSQL(0, "DELETE FROM AuctionAds WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 20 Then control.ExecuteSQL(0, "DELETE FROM BusinessListings WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 44 Then control.ExecuteSQL(0, "DELETE FROM ClassifiedsAds WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 9 Then control.ExecuteSQL(0, "DELETE FROM FAQ WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 12 Then control.ExecuteSQL(0, "DELETE FROM ForumsMessages WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 52 Then control.ExecuteSQL(0, "DELETE FROM GalleryPhotos WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 10 Then control.ExecuteSQL(0, "DELETE FROM LibrariesFiles WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 19 Then control.ExecuteSQL(0, "DELETE FROM LinksWebSites WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 41 Then control.ExecuteSQL(0, "DELETE FROM ShopProducts WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            ' These four tables share one module number, so unlinking from that module clears all
            ' four for this CatID.
            If blnDelete2 = True Or iModuleID = 36 Then control.ExecuteSQL(0, "DELETE FROM UserReviewAnswers WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 36 Then control.ExecuteSQL(0, "DELETE FROM UserReviewCustomOptions WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 36 Then control.ExecuteSQL(0, "DELETE FROM UserReviewQuestions WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 36 Then control.ExecuteSQL(0, "DELETE FROM UserReviewTitles WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")

            If blnDelete2 = True Or iModuleID = 5 Then control.ExecuteSQL(0, "DELETE FROM DiscountSystem WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
            If blnDelete2 = True Or iModuleID = 32 Then control.ExecuteSQL(0, "DELETE FROM RStateProperty WHERE CatID='" & component.FixWord(sCatID(Y)) & "'")
        Next Y

    End Sub

    ''' <summary>
    ''' Returns the add or edit fieldset for the category named by the request CatID. With no
    ''' matching row, it builds an add form with a new CatID and default keys, portal and module.
    ''' The fields sit in spans (idCatMain, idCatSEO, idPermissions, idAdvanced) toggled by client
    ''' links, and they post the field names ADM_Category_Save reads.
    ''' </summary>
    Public Function ADM_Category_Modify(ByVal intModuleID As Long) As String
        Dim sCatID, sListUnder, sCategoryName, sDescription, sSEODescription, sAccessKeys, sAccessHide, sWriteKeys, sWriteHide As String
        Dim sManageKeys, sExcAdmSecurity, sPortalIDs, sModuleIDs, sModerator, sKeywords, sSEOPageTitle As String
        Dim sTitle, sISAPIURL, sFileName, sCatType As String
        Dim lnKeys As Long
        Dim X, Y As DataSet
        Dim drKeys, drPortalIDs, drModuleIDs As DataRow
        Dim sb As New StringBlock
        Dim sSel1, sSel4, sSel5, sSelAudio, sSelDoc, sSelImage, sSelSoft, sSelVideo As String

        sCatID = ""
        sManageKeys = ""
        sWriteKeys = ""
        sListUnder = ""
        sCategoryName = ""
        sSEODescription = ""
        sAccessKeys = ""
        sAccessHide = ""
        sWriteKeys = ""
        sWriteHide = ""
        sPortalIDs = ""
        sExcAdmSecurity = ""
        sModerator = ""
        sModuleIDs = ""
        sKeywords = ""
        sSEOPageTitle = ""
        sDescription = ""
        sISAPIURL = ""
        lnKeys = 0
        sTitle = ""
        sFileName = ""
        sCatType = ""
        sSel1 = ""
        sSel4 = ""
        sSel5 = ""
        sSelAudio = ""
        sSelDoc = ""
        sSelImage = ""
        sSelSoft = ""
        sSelVideo = ""

        ' Remove=Picture is handled before the category is selected, so any upload it deletes is
        ' already gone when the FileName column is read below.
        If component.Request("Remove", True) = "Picture" Then component.Module_Delete_Associated("", "", component.Request("CatID", True))

        X = New DataSet
        Y = New DataSet

        ' The select adds a FileName column from Upload_SQL_Select, and adds the URL-rewrite
        ' columns only when intModuleID is above 0. The ISAPIURL read in the edit branch is
        ' guarded by the same test, so the two must stay in step or the Item lookup fails.
        X = control.ExecuteSQL(1, "SELECT CAT.*," & component.Upload_SQL_Select("CAT.CatID", 0, "1", "FileName") & IIf(intModuleID > 0, "," & component.ISAPI_SQL_Select("CAT.CatID", intModuleID), "") & " FROM Categories AS CAT WHERE CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "'")

        If X.Tables(0).Rows.Count = 0 Then
            sTitle = "Add Category"
            ' The new ID is created before anything is saved. It travels in the hidden CatID
            ' field, so on post ADM_Category_Save finds no row with it and takes the INSERT path.
            sCatID = GetIdentity()

            ' By default a new category is accessible with every key, in KeyName order. Example:
            ' keys 1, 3 and 4 give "|1|,|3|,|4|".
            Y = control.ExecuteSQL(1, "SELECT ID FROM AccessKeys ORDER BY KeyName")
            For Each drKeys In Y.Tables(0).Rows
                lnKeys = (lnKeys + 1)
                If lnKeys = 1 Then
                    sSel1 = (sSel1 & "|" & component.openNull(drKeys.Item("ID")) & "|")
                Else
                    sSel1 = (sSel1 & ",|" & component.openNull(drKeys.Item("ID")) & "|")
                End If
            Next
            Y.Dispose()
            sAccessKeys = sSel1
            ' Write keys are the access list without key 1. Example: "|1|,|3|,|4|" becomes
            ' "|3|,|4|", and "|3|,|1|" becomes "|3|" through the second Replace. A list holding
            ' only "|1|" matches neither pattern and is kept unchanged.
            sWriteKeys = Replace(Replace(sSel1, "|1|,", ""), ",|1|", "")
            ' The remaining add-mode defaults are these. Manage key 2 only. Module list from the
            ' request ModuleID, e.g. "|7|". The current portal. Sharing set to Yes. CatType
            ' Software. A top-level parent, with ListUnder "0".
            sManageKeys = "|2|"
            sModuleIDs = "|" & component.Request("ModuleID", True) & "|"
            sSel4 = " selected=""selected"""
            sSelSoft = " selected=""selected"""
            sPortalIDs = "|" & component.intPortalID & "|"
            sListUnder = "0"
        Else
            sTitle = "Edit Category"
            sCatID = component.openNull(X.Tables(0).Rows(0).Item("CatID"))
            sListUnder = component.openNull(X.Tables(0).Rows(0).Item("ListUnder"))
            sCategoryName = component.openNull(X.Tables(0).Rows(0).Item("CategoryName"))
            sDescription = component.openNull(X.Tables(0).Rows(0).Item("Description"))
            sSEODescription = component.openNull(X.Tables(0).Rows(0).Item("SEODescription"))
            sAccessKeys = component.openNull(X.Tables(0).Rows(0).Item("AccessKeys"))
            If component.openBoolean(X.Tables(0).Rows(0).Item("AccessHide")) = True Then sAccessHide = " checked=""checked"""
            sWriteKeys = component.openNull(X.Tables(0).Rows(0).Item("WriteKeys"))
            If component.openBoolean(X.Tables(0).Rows(0).Item("WriteHide")) = True Then sWriteHide = " checked=""checked"""
            sManageKeys = component.openNull(X.Tables(0).Rows(0).Item("ManageKeys"))
            If component.openBoolean(X.Tables(0).Rows(0).Item("ExcPortalSecurity")) = True Then sExcAdmSecurity = " checked=""checked"""
            ' Portal links are rebuilt into the pipe format by appending "|id|," and then cutting
            ' the last character. Example: portals 0 and 3 give "|0|,|3|," and then "|0|,|3|".
            ' With no links the string stays empty, because the Len test needs more than one
            ' character.
            Y = control.ExecuteSQL(1, "SELECT DISTINCT PortalID FROM CategoriesPortals WHERE CatID='" & component.FixWord(component.Request("CatID", True)) & "'")
            For Each drPortalIDs In Y.Tables(0).Rows
                sPortalIDs = (sPortalIDs & "|" & component.openNull(drPortalIDs.Item("PortalID")) & "|,")
            Next
            Y.Dispose()
            If Len(sPortalIDs) > 1 Then sPortalIDs = Left(sPortalIDs, (Len(sPortalIDs) - 1))
            ' The module links are rebuilt the same way as the portals, so GetModuleList receives
            ' a value such as "|7|,|10|".
            Y = control.ExecuteSQL(1, "SELECT DISTINCT ModuleID FROM CategoriesModules WHERE CatID='" & component.FixWord(component.Request("CatID", True)) & "'")
            For Each drModuleIDs In Y.Tables(0).Rows
                sModuleIDs = (sModuleIDs & "|" & component.openNull(drModuleIDs.Item("ModuleID")) & "|,")
            Next
            Y.Dispose()
            If Len(sModuleIDs) > 1 Then sModuleIDs = Left(sModuleIDs, (Len(sModuleIDs) - 1))
            sModerator = component.openNull(X.Tables(0).Rows(0).Item("Moderator"))
            sKeywords = component.openNull(X.Tables(0).Rows(0).Item("Keywords"))
            sSEOPageTitle = component.openNull(X.Tables(0).Rows(0).Item("SEOPageTitle"))
            If intModuleID > 0 Then sISAPIURL = component.openNull(X.Tables(0).Rows(0).Item("ISAPIURL"))
            ' The stored Sharing flag picks the Yes or No option in the Sharing dropdown shown
            ' under Advanced.
            If component.openBoolean(X.Tables(0).Rows(0).Item("Sharing")) = True Then
                sSel4 = " selected=""selected"""
            Else
                sSel5 = " selected=""selected"""
            End If
            sFileName = component.openNull(X.Tables(0).Rows(0).Item("FileName"))
            sCatType = component.openNull(X.Tables(0).Rows(0).Item("CatType"))
            ' Only the stored CatType gets a selected attribute. An unrecognised value leaves
            ' every option unselected, so the browser shows the first option, Audio.
            Select Case sCatType
                Case "Audio"
                    sSelAudio = " selected=""selected"""
                Case "Document"
                    sSelDoc = " selected=""selected"""
                Case "Image"
                    sSelImage = " selected=""selected"""
                Case "Software"
                    sSelSoft = " selected=""selected"""
                Case "Video"
                    sSelVideo = " selected=""selected"""
            End Select
        End If
        X.Dispose()

        If component.Request("Show", True) = "Save" Then sb.Send("<p class=""successMsg"">" & component.LangText("Changes successfully saved.", True) & "</p>")

        ' Without a stored picture, the form posts to upload.aspx with the upload directory, the
        ' return page and NoResize as hidden fields, and shows a file input. With a picture, it
        ' posts straight to admcategory.aspx and carries the FileName. Both use
        ' DoAction=SaveCategory and the catSave target.
        If sFileName = "" Then
            sb.Send(component.startFieldset("/cwadmin/upload.aspx?DoAction=SaveCategory", sTitle, "ModifyCategory", True, True, "catSave", True, "VerifyModify()"))
            sb.Send(component.insHidden("UploadDirectory", "ImageDir"))
            sb.Send(component.insHidden("PageName", "/cwadmin/admcategory.aspx"))
            sb.Send(component.insHidden("NoResize", "True"))
        Else
            sb.Send(component.startFieldset("/cwadmin/admcategory.aspx?DoAction=SaveCategory", sTitle, "ModifyCategory", True, False, "catSave", True, "VerifyModify()"))
            sb.Send(component.insHidden("FileName", sFileName))
        End If

        sb.Send(component.insHidden("ModuleID", intModuleID))
        sb.Send(component.insHidden("CatID", sCatID))
        sb.Send(component.insHidden("ListUnder", sListUnder))
        sb.Send(component.insHidden("PortalID", component.intPortalID))
        sb.Send("| " & component.insHref("javascript:showCatMain()", "Main", "", True) & " | ")
        ' The Permissions link appears under the same AdminSecurity check that renders the
        ' idPermissions span further down.
        If component.CompareKeys(component.Security("AdminSecurity"), False) = True Then sb.Send(component.insHref("javascript:showPermissions()", "Permissions", "", True) & " | ")
        sb.Send(component.insHref("javascript:showCatSEO()", "SEO", "", True) & " | ")
        ' The Advanced link needs the same three conditions as the idAdvanced span below: portals
        ' enabled, AdminSecurity, and at least one Portals row. This way the link never points at
        ' a span that was not rendered.
        If component.Setup(60, "PortalsEnable") = "Enable" And component.CompareKeys(component.Security("AdminSecurity"), False) = True Then
            Y = control.ExecuteSQL(1, "SELECT PortalID FROM Portals")
            If Y.Tables(0).Rows.Count > 0 Then sb.Send(component.insHref("javascript:showAdvanced()", "Advanced", "", True) & " | ")
            Y.Dispose()
        End If
        sb.Send("<br/><br/>")
        sb.Send("<span id=""idCatMain"">")
        sb.Send(component.Category_Select_Dropdown(intModuleID, sListUnder, "frmModifyCategory", "ListUnder", 1, "", sCatID, False))

        If sFileName = "" Then
            sb.Send(component.makeLabel("Picture"))
            sb.Send(component.insFileUpload("200", "FileName") & "<br/>")
        End If

        ' Only module 10 shows the CatType dropdown. Every other module posts the stored CatType
        ' in a hidden field, because ADM_Category_Save always writes CatType from the request and
        ' would otherwise blank it.
        If intModuleID = 10 Then
            sb.Send(component.makeLabel("Category Type"))
            sb.Send("<select name=""CatType"">")
            sb.Send("<option value=""Audio""" & sSelAudio & ">" & component.LangText("Audio", True) & "</option>")
            sb.Send("<option value=""Document""" & sSelDoc & ">" & component.LangText("Document", True) & "</option>")
            sb.Send("<option value=""Image""" & sSelImage & ">" & component.LangText("Image", True) & "</option>")
            sb.Send("<option value=""Software""" & sSelSoft & ">" & component.LangText("Software", True) & "</option>")
            sb.Send("<option value=""Video""" & sSelVideo & ">" & component.LangText("Video", True) & "</option>")
            sb.Send("</select><br/>")
        Else
            sb.Send(component.insHidden("CatType", sCatType))
        End If

        sb.Send(component.makeLabel("Category Name", True))
        sb.Send(component.insTextbox("CategoryName", "250", "100", sCategoryName) & "<br/>")
        ' Only module 12 shows the Moderator textbox. For the other modules, the existing value
        ' rides along as a hidden field for the same reason as CatType.
        If intModuleID = 12 Then
            sb.Send(component.makeLabel("Moderator"))
            sb.Send(component.insTextbox("Moderator", "100", "25", sModerator) & "<br/>")
        Else
            sb.Send(component.insHidden("Moderator", sModerator))
        End If
        sb.Send(component.makeLabel("Description"))
        sb.Send(component.insTextarea("Description", "250", "70", sDescription) & "<br/>")
        sb.Send(component.makeLabel("Modules to show category in", False, True, True, True))
        sb.Send(component.GetModuleList("Categories", sModuleIDs, "frmModifyCategory") & "<br/>")

        sb.Send("</span>")

        sb.Send("<span id=""idCatSEO"" style=""display:none;"">")

        sb.Send(component.makeLabel("Page Title"))
        sb.Send(component.insTextbox("SEOPageTitle", "250", "150", sSEOPageTitle) & "<br/>")

        sb.Send(component.makeLabel("URL Rewrite"))
        ' The URL Rewrite box is always shown. It is filled only when intModuleID is above 0, and
        ' ADM_Category_Save stores it through ISAPI_Save_Record only in that case.
        sb.Send(component.insTextbox("ISAPIURL", "250", "100", sISAPIURL) & "<br/>")

        sb.Send(component.makeLabel("Description"))
        sb.Send(component.insTextarea("SEODescription", "250", "40", sSEODescription) & "<br/>")

        sb.Send(component.makeLabel("Keywords"))
        sb.Send(component.insTextarea("Keywords", "250", "70", sKeywords) & "<br/>")

        sb.Send("</span>")

        ' The permissions and portal pickers appear only for AdminSecurity users. Whenever a
        ' picker is not shown, its current value is still posted as a hidden field, because a full
        ' save rewrites keys, portal links and Sharing from the request every time.
        If component.CompareKeys(component.Security("AdminSecurity"), False) = True Then
            If component.Setup(60, "PortalsEnable") = "Enable" Then
                Y = control.ExecuteSQL(1, "SELECT PortalID FROM Portals ORDER BY PortalTitle")
                If Y.Tables(0).Rows.Count > 0 Then
                    sb.Send("<span id=""idAdvanced"" style=""display:none;"">")
                    sb.Send(component.makeLabel("List contents in the following selected Portals", False, True, True, True))
                    sb.Send(component.GetPortalList(sPortalIDs, "frmModifyCategory", True))
                    sb.Send(component.LangText("Share the contents in this category?", True) & " <select name=""Sharing"">")
                    sb.Send("<option value=""1""" & sSel4 & ">" & component.LangText("Yes", True) & "</option>")
                    sb.Send("<option value=""0""" & sSel5 & ">" & component.LangText("No", True) & "</option>")
                    sb.Send("</select><br/>")
                    sb.Send("</span>")
                Else
                    ' Portals are enabled but none exist, so the current portal links post back
                    ' unchanged and Sharing is forced to 1.
                    sb.Send(component.insHidden("PortalIDs", sPortalIDs))
                    sb.Send(component.insHidden("Sharing", "1"))
                End If
                Y.Dispose()
            Else
                sb.Send(component.insHidden("PortalIDs", sPortalIDs))
                sb.Send(component.insHidden("Sharing", "1"))
            End If

            sb.Send("<span id=""idPermissions"" style=""display:none;"">")
            sb.Send(component.makeLabel("Keys to access this category.", False, True, True, True))
            sb.Send(component.GetAccessKeyList("1", sAccessKeys, "frmModifyCategory"))
            sb.Send(component.insCheckbox("AccessHide", "1", sAccessHide) & " " & component.LangText("Hide if no access is granted.", True) & "<br/>")

            sb.Send(component.makeLabel("Keys to write to this category.", False, True, True, True))
            sb.Send(component.GetAccessKeyList("2", sWriteKeys, "frmModifyCategory", True))
            sb.Send(component.insCheckbox("WriteHide", "1", sWriteHide) & " " & component.LangText("Hide if no access is granted.", True) & "<br/>")

            sb.Send(component.makeLabel("Keys to manage to this category.", False, True, True, True))
            sb.Send(component.GetAccessKeyList("3", sManageKeys, "frmModifyCategory", True))
            sb.Send(component.insCheckbox("ExcPortalSecurity", "1", sExcAdmSecurity) & " " & component.LangText("Overwrite portal manager security.", True) & "<br/>")

            sb.Send("</span>")
        Else
            sb.Send(component.insHidden("Sel1", sAccessKeys))
            sb.Send(component.insHidden("Sel2", sWriteKeys))
            sb.Send(component.insHidden("Sel3", sManageKeys))
            sb.Send(component.insHidden("PortalIDs", sPortalIDs))
            sb.Send(component.insHidden("Sharing", "1"))
        End If
        sb.Send(component.FieldsetButtons("javascript:VerifyModify()", False, "Save Category"))

        sb.Send(component.endFieldset)
        ' The picture preview comes with a Delete link. The link reloads this form into catModify
        ' through ajaxLoadPage with Remove=Picture, which triggers the removal at the top of this
        ' function. The CatID, ListUnder and ModuleID values are URL-encoded into the query
        ' string.
        If sFileName <> "" Then
            sb.Send("<p>" & component.insImage(component.GetDirValue("ImageDir", True) & sFileName, "Category Image"))
            sb.Send("<br/>" & component.insHref("#", "Delete", "", True, "", "ajaxLoadPage('/cwadmin/admcategory.aspx?DoAction=CategoryModify&CatID=" & clsEncoding.UrlEncode(sCatID) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&Remove=Picture&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID", True)) & "&PortalID=" & component.intPortalID & "','catModify')") & "</p>")
        End If

        ADM_Category_Modify = sb.HTMLsource
    End Function

    ''' <summary>
    ''' Writes one category from the request fields and returns a script that reloads the edit form
    ''' with Show=Save. With bMassUpdate False, every column, the module and portal links, the
    ''' picture and the URL rewrite are saved. With bMassUpdate True, only the groups whose flags
    ''' are True are saved. The flags map as follows: bAccessKeys to AccessKeys and AccessHide,
    ''' bWriteKeys to WriteKeys and WriteHide, bManageKeys to ManageKeys, bPortalSecurity to
    ''' ExcPortalSecurity, bPortalIDs to the portal links and Sharing, and bModuleIDs to the module
    ''' links.
    ''' </summary>
    Public Function ADM_Category_Save(ByVal intModuleID As Long, _
                                   ByVal sCatID As String, _
                                   ByVal bAccessKeys As Boolean, _
                                   ByVal bWriteKeys As Boolean, _
                                   ByVal bManageKeys As Boolean, _
                                   ByVal bPortalSecurity As Boolean, _
                                   ByVal bPortalIDs As Boolean, _
                                   ByVal bModuleIDs As Boolean, _
                                   ByVal bMassUpdate As Boolean) As String

        Dim sPortalIDs() As String = Nothing
        Dim sModuleIDs() As String = Nothing
        Dim sSQL As String
        Dim X As DataSet
        Dim lnLoop As Integer
        Dim lnLoopA As Integer
        Dim lnLoopB As Integer
        Dim lnLoopC As Integer
        Dim sb As New StringBlock

        X = New DataSet

        lnLoop = 0
        lnLoopA = 0
        lnLoopB = 0
        lnLoopC = 0
        sSQL = ""

        'Save Category Information
        X = control.ExecuteSQL(1, "SELECT CatID FROM Categories WHERE CatID='" & component.FixWord(sCatID) & "'")

        ' No existing row means INSERT. The new row is written with Weight 0 and ShowList 1, and
        ' every other column comes from the request.
        If X.Tables(0).Rows.Count = 0 Then

            ' The hide flags, ExcPortalSecurity and Sharing go through Val, so an unchecked
            ' checkbox (empty value) is stored as 0, while "1" is stored as 1.
            control.ExecuteSQL(0, "INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,Moderator,Description,Keywords,SEODescription,SEOPageTitle,AccessKeys,WriteKeys,ManageKeys,AccessHide,WriteHide,ExcPortalSecurity,Weight,ShowList,Sharing) VALUES('" & component.FixWord(sCatID) & "','" & component.FixWord(component.Request("ListUnder", True)) & "','" & component.FixWord(component.Request("CategoryName", True)) & "','" & component.FixWord(component.Request("CatType", True)) & "','" & component.FixWord(component.Request("Moderator", True)) & "','" & component.FixWord(component.Request("Description", True)) & "','" & component.FixWord(component.Request("Keywords", True)) & "','" & component.FixWord(component.Request("SEODescription", True)) & "','" & component.FixWord(component.Request("SEOPageTitle", True)) & "','" & component.FixWord(component.Request("Sel1", True)) & "','" & component.FixWord(component.Request("Sel2", True)) & "','" & component.FixWord(component.Request("Sel3", True)) & "','" & Val(component.Request("AccessHide", True)) & "','" & Val(component.Request("WriteHide", True)) & "','" & Val(component.Request("ExcPortalSecurity", True)) & "','0','1','" & Val(component.Request("Sharing", True)) & "')")

            ' On insert, the links are written unless this is a mass update that excludes them.
            If bModuleIDs = True Or bMassUpdate = False Then
                ' ModuleIDs arrives as e.g. "|3|,|7|". Splitting on commas and stripping the pipes
                ' inserts ModuleID '3' and '7', each link row with its own GetIdentity UniqueID.
                ' An empty ModuleIDs value still splits into one empty element, so one link row
                ' with an empty ModuleID is written.
                sModuleIDs = Split(component.Request("ModuleIDs", True), ",")
                For lnLoop = 0 To UBound(sModuleIDs)
                    control.ExecuteSQL(0, "INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('" & GetIdentity() & "','" & component.FixWord(sCatID) & "','" & component.FixWord(Replace(sModuleIDs(lnLoop), "|", "")) & "')")
                Next
            End If
            If bPortalIDs = True Or bMassUpdate = False Then
                sPortalIDs = Split(component.Request("PortalIDs", True), ",")
                For lnLoopA = 0 To UBound(sPortalIDs)
                    control.ExecuteSQL(0, "INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('" & GetIdentity() & "','" & component.FixWord(sCatID) & "','" & component.FixWord(Replace(sPortalIDs(lnLoopA), "|", "")) & "')")
                Next
            End If

        Else

            If bMassUpdate = True Then

                ' ExcPortalSecurity always opens the SET list, either with the posted value or set
                ' to itself as a no-op. This gives every later clause a column to follow with its
                ' leading comma. Example: only bWriteKeys gives "SET
                ' ExcPortalSecurity=ExcPortalSecurity,WriteKeys='…',WriteHide='0' WHERE
                ' CatID='…'".
                sSQL = "UPDATE Categories SET ExcPortalSecurity=" & IIf(bPortalSecurity = True, "'" & Val(component.Request("ExcPortalSecurity", True)) & "'", "ExcPortalSecurity")
                If bAccessKeys = True Then sSQL = sSQL & ",AccessKeys='" & component.FixWord(component.Request("Sel1", True)) & "',AccessHide='" & Val(component.Request("AccessHide", True)) & "'"
                If bWriteKeys = True Then sSQL = sSQL & ",WriteKeys='" & component.FixWord(component.Request("Sel2", True)) & "',WriteHide='" & Val(component.Request("WriteHide", True)) & "'"
                If bManageKeys = True Then sSQL = sSQL & ",ManageKeys='" & component.FixWord(component.Request("Sel3", True)) & "'"
                ' Sharing belongs to the portal group, so it changes in a mass update only when
                ' bPortalIDs is True.
                If bPortalIDs = True Then sSQL = sSQL & ",Sharing='" & Val(component.Request("Sharing", True)) & "'"
                sSQL = sSQL & " WHERE CatID='" & component.FixWord(sCatID) & "'"

            Else

                ' A full edit overwrites every editable column from the request. A field absent
                ' from the post becomes an empty string, or 0 for the Val-converted flags. This is
                ' why ADM_Category_Modify sends hidden copies of everything it does not show.
                sSQL = "UPDATE Categories SET ListUnder='" & component.FixWord(component.Request("ListUnder", True)) & "',CategoryName='" & component.FixWord(component.Request("CategoryName", True)) & "',CatType='" & component.FixWord(component.Request("CatType", True)) & "',Moderator='" & component.FixWord(component.Request("Moderator", True)) & "',Description='" & component.FixWord(component.Request("Description", True)) & "',Keywords='" & component.FixWord(component.Request("Keywords", True)) & "',SEODescription='" & component.FixWord(component.Request("SEODescription", True)) & "',SEOPageTitle='" & component.FixWord(component.Request("SEOPageTitle", True)) & "',AccessKeys='" & component.FixWord(component.Request("Sel1", True)) & "',WriteKeys='" & component.FixWord(component.Request("Sel2", True)) & "',ManageKeys='" & component.FixWord(component.Request("Sel3", True)) & "',AccessHide='" & Val(component.Request("AccessHide", True)) & "',WriteHide='" & Val(component.Request("WriteHide", True)) & "',ExcPortalSecurity='" & Val(component.Request("ExcPortalSecurity", True)) & "',Sharing='" & Val(component.Request("Sharing", True)) & "' WHERE CatID='" & component.FixWord(sCatID) & "'"

            End If

            control.ExecuteSQL(0, sSQL)

            ' Links are replaced, not merged. Every link row for this CatID is deleted, and then
            ' one row is inserted per posted ID, so IDs missing from the post are dropped.
            If bModuleIDs = True Or bMassUpdate = False Then
                control.ExecuteSQL(0, "DELETE FROM CategoriesModules WHERE CatID='" & component.FixWord(sCatID) & "'")
                sModuleIDs = Split(component.Request("ModuleIDs", True), ",")
                For lnLoopB = 0 To UBound(sModuleIDs)
                    control.ExecuteSQL(0, "INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES('" & GetIdentity() & "','" & component.FixWord(sCatID) & "','" & component.FixWord(Replace(sModuleIDs(lnLoopB), "|", "")) & "')")
                Next
            End If

            If bPortalIDs = True Or bMassUpdate = False Then
                control.ExecuteSQL(0, "DELETE FROM CategoriesPortals WHERE CatID='" & component.FixWord(sCatID) & "'")
                sPortalIDs = Split(component.Request("PortalIDs", True), ",")
                For lnLoopC = 0 To UBound(sPortalIDs)
                    control.ExecuteSQL(0, "INSERT INTO CategoriesPortals (UniqueID,CatID,PortalID) VALUES('" & GetIdentity() & "','" & component.FixWord(sCatID) & "','" & component.FixWord(Replace(sPortalIDs(lnLoopC), "|", "")) & "')")
                Next
            End If

        End If
        X.Dispose()

        ' The picture and URL-rewrite records are saved only on full saves.
        ' ADM_Category_Mass_Update_Save also passes intModuleID 0, so a mass update never reaches
        ' ISAPI_Save_Record.
        If bMassUpdate = False Then
            component.Upload_Save_Record(0, sCatID, "ImageDir")
            If intModuleID > 0 Then component.ISAPI_Save_Record(intModuleID, sCatID)
        End If

        sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
        ' The reload script points catModify back at the edit form for this CatID with Show=Save,
        ' which shows the success message. ModuleID goes through Val, so a missing or non-numeric
        ' value becomes 0.
        sb.Send("ajaxLoadPage('/cwadmin/admcategory.aspx?DoAction=CategoryModify&Show=Save&CatID=" & clsEncoding.UrlEncode(sCatID) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&ModuleID=" & Val(component.Request("ModuleID", True)) & "&PortalID=" & component.intPortalID & "','catModify','yes','no')")
        sb.Send("</script>")
        ADM_Category_Save = sb.HTMLsource
    End Function

    ''' <summary>
    ''' Returns one level of child categories for the picker tree. The children are those of the
    ''' request CatID, limited to the current portal (or -1) and, when ModuleID is above 0, to that
    ''' module. Each row is a clickable span that calls fm_ExpandCat with the next Offset, followed
    ''' by a hidden opencat div keyed by CatID plus AppendName, ready for the next level.
    ''' </summary>
    Public Function PUB_Category_Dropdown_AJAX() As String
        Dim sSQL As String
        Dim X As DataSet
        Dim lnCount As Long
        Dim sCatIMG As String
        Dim sCatID As String
        Dim drCat As DataRow
        Dim sWriteKeys As String
        Dim sCatOffset As String
        Dim sb As New StringBlock
        Dim lnModuleID As Long
        Dim sAppendID As String
        Dim sFormName As String
        Dim sPopulateID As String
        Dim sFromPage As String
        Dim sAppendName As String

        sSQL = ""
        lnCount = 0
        sCatIMG = ""
        ' Offset is the depth of the level being listed, and the indent is 10 pixels per level.
        ' Example: Offset 2 gives padding-left of 20px.
        sCatOffset = CStr(Val(component.Request("Offset", True)) * 10)
        lnModuleID = Val(component.Request("ModuleID", True))
        sCatID = component.Request("CatID", True)
        sWriteKeys = ""
        ' AppendName is encoded twice. The attribute-encoded copy suffixes element ids, and the
        ' JavaScript-encoded copy is passed as a string argument. The suffix keeps ids distinct
        ' when several pickers share one page.
        sAppendID = HttpUtility.HtmlAttributeEncode(component.Request("AppendName", True))
        sFormName = HttpUtility.JavaScriptStringEncode(component.Request("FormName", True))
        sPopulateID = HttpUtility.JavaScriptStringEncode(component.Request("PopulateID", True))
        sFromPage = HttpUtility.JavaScriptStringEncode(component.Request("FromPage", True))
        sAppendName = HttpUtility.JavaScriptStringEncode(component.Request("AppendName", True))

        ' For module IDs 12 and 36, a request at Offset 2 returns an empty string, so those trees
        ' list nothing at that depth.
        If (lnModuleID = 12 Or lnModuleID = 36) And Val(component.Request("Offset", True)) = 2 Then
            PUB_Category_Dropdown_AJAX = ""
            Exit Function
        End If

        ' Unlike ADM_Category_Manage, HasSubs here counts any child row, with no portal or module
        ' filter on the child.
        sSQL = "SELECT CatID,CategoryName,CatType,WriteKeys," & _
               "(SELECT TOP 1 CatID FROM Categories WHERE ListUnder=CAT.CatID) AS HasSubs" & _
               " FROM Categories AS CAT" & _
               " WHERE CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID)" & _
               " AND ListUnder='" & component.FixWord(sCatID) & "'" & IIf(lnModuleID > 0, " AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & lnModuleID & "' AND CatID=CAT.CatID)", "") & _
               " ORDER BY Weight,CategoryName"

        X = New DataSet
        X = control.ExecuteSQL(1, sSQL)

        If X.Tables(0).Rows.Count > 0 Then
            For Each drCat In X.Tables(0).Rows
                If component.Category_Check_Security(component.openNull(drCat.Item("CatID")), 2) = True Then
                    lnCount = (lnCount + 1)
                    ' The expander icon needs a HasSubs value that is neither empty nor "0", a
                    ' FromCat of 0, 1 or 2, and an Offset below 4. Example: FromCat 1 at Offset 3
                    ' gets the icon, Offset 4 gets the spacer, and FromCat 3 always gets the
                    ' spacer.
                    If component.openNull(drCat.Item("HasSubs")) <> "" And component.openNull(drCat.Item("HasSubs")) <> "0" And (Val(component.Request("FromCat", True)) = 1 And Val(component.Request("Offset", True)) < 4 Or Val(component.Request("FromCat", True)) = 0 And Val(component.Request("Offset", True)) < 4 Or Val(component.Request("FromCat", True)) = 2 And Val(component.Request("Offset", True)) < 4) Then
                        sCatIMG = component.insImage("/images/admin/tree/fm_close.gif", "Close Folder", "", "", True, "folder" & component.openNull(drCat.Item("CatID")) & sAppendID, " style=""cursor:pointer;""")
                    Else
                        sCatIMG = "<img src=""/images/admin/spacer.gif"" border=""0"" style=""width:13px;height:15px;"" id=""blank" & lnCount & sAppendID & """/>"
                    End If
                    ' sWriteKeys is passed to fm_ExpandCat as a bare 0 or 1. Without
                    ' HonorSelection=Yes it is always 1. With it, the value is 0 when the
                    ' CatLowestLvl setup is "Yes" and the category has children. Otherwise it is 1
                    ' only if CompareKeys accepts the category's WriteKeys.
                    If component.Request("HonorSelection", True) = "Yes" Then
                        If component.Setup(992, "CatLowestLvl") = "Yes" And component.openNull(drCat.Item("HasSubs")) <> "" And component.openNull(drCat.Item("HasSubs")) <> "0" Then
                            sWriteKeys = "0"
                        Else
                            If component.CompareKeys(component.openNull(drCat.Item("WriteKeys")), True) = True Then
                                sWriteKeys = "1"
                            Else
                                sWriteKeys = "0"
                            End If
                        End If
                    Else
                        sWriteKeys = "1"
                    End If
                    ' The next level is requested with Offset+1. The category name is passed
                    ' through EscQuotes inside unescape('…'), while the visible label after the
                    ' images uses the raw name.
                    sb.Send("<span id=""catSelect" & component.openNull(drCat.Item("CatID")) & sAppendID & """ onclick=""fm_ExpandCat('" & component.openNull(drCat.Item("CatID")) & "',unescape('" & clsEncoding.EscQuotes(component.openNull(drCat.Item("CategoryName"))) & "'),'" & lnModuleID & "','" & Val(component.Request("Offset", True)) + 1 & "','" & component.openNull(drCat.Item("HasSubs")) & "',document['" & sFormName & "']['" & sPopulateID & "'],'" & sFormName & "','" & sPopulateID & "','" & sFromPage & "','" & sAppendName & "','" & component.openNull(drCat.Item("CatType")) & "','" & component.intPortalID & "'," & sWriteKeys & ",unescape('" & clsEncoding.EscQuotes(component.Request("HonorSelection", True)) & "'));return false;"" style=""cursor:pointer;padding-left:" & sCatOffset & "px;"">" & sCatIMG & component.insImage("/images/admin/tree/fm_folder.gif", "Folder", "", "", True, "folder" & lnCount & sAppendID) & " " & component.openNull(drCat.Item("CategoryName")) & "</span><br/>")
                    sb.Send("<div id=""opencat" & component.openNull(drCat.Item("CatID")) & sAppendID & """ style=""display:none;""></div>")
                End If
            Next
        End If

        X.Dispose()
        PUB_Category_Dropdown_AJAX = sb.HTMLsource

    End Function

    ''' <summary>
    ''' Returns one deeper level of the admin management tree for the request CatID, scoped to the
    ''' current portal (or -1) and optionally to ModuleID. It emits the same mfolder, mcatSelect and
    ''' mopencat ids and CatID checkboxes as ADM_Category_Manage. The search key filters are not
    ''' applied here.
    ''' </summary>
    Public Function PUB_Category_Manage_AJAX() As String
        Dim sSQL As String
        Dim X As DataSet
        Dim lnCount As Long
        Dim sCatRow As String
        Dim sCatOffset As String
        Dim sCatID As String
        Dim drCat As DataRow
        Dim sb As New StringBlock
        Dim lnModuleID As Long

        sSQL = ""
        lnCount = 0
        ' Indent for this level, 10px per Offset step.
        sCatOffset = CStr(Val(component.Request("Offset", True)) * 10)
        sCatRow = ""
        lnModuleID = Val(component.Request("ModuleID", True))
        sCatID = component.Request("CatID", True)

        X = New DataSet
        sCatID = component.Request("CatID", True)
        sSQL = "SELECT CatID,CategoryName,CatType," & _
               "(SELECT TOP 1 CatID FROM Categories WHERE ListUnder=CAT.CatID) AS HasSubs" & _
               " FROM Categories AS CAT" & _
               " WHERE CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID)" & _
               " AND ListUnder='" & component.FixWord(sCatID) & "'" & IIf(lnModuleID > 0, " AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & lnModuleID & "' AND CatID=CAT.CatID)", "") & _
               " ORDER BY Weight,CategoryName"
        X = control.ExecuteSQL(1, sSQL)

        If X.Tables(0).Rows.Count > 0 Then
            For Each drCat In X.Tables(0).Rows
                If component.Category_Check_Security(component.openNull(drCat.Item("CatID")), 2) = True Then
                    lnCount = (lnCount + 1)
                    ' Clicks here request the next level by passing Offset+1, where the top level
                    ' in ADM_Category_Manage always passes '1'.
                    sCatRow = "cat_ExpandCat('" & component.openNull(drCat.Item("CatID")) & "','" & lnModuleID & "','" & Val(component.Request("Offset", True)) + 1 & "','" & component.openNull(drCat.Item("HasSubs")) & "','false','" & component.intPortalID & "');return false;"
                    ' Any HasSubs value other than empty counts as having children here, including
                    ' "0", unlike the picker's test.
                    If component.openNull(drCat.Item("HasSubs")) <> "" Then
                        sb.Send("<span style=""padding-left:" & sCatOffset & "px;"">" & component.insImage("/images/admin/tree/fm_close.gif", "Close Folder", "", "", True, "mfolder" & component.openNull(drCat.Item("CatID")), " style=""cursor:pointer;"" onclick=""cat_ExpandCat('" & component.openNull(drCat.Item("CatID")) & "','" & lnModuleID & "','" & Val(component.Request("Offset", True)) + 1 & "','" & component.openNull(drCat.Item("HasSubs")) & "','true','" & component.intPortalID & "');return false;""") & "</span>")
                    Else
                        ' A leaf row gets a spacer 11 pixels wider than the indent. Example:
                        ' Offset 2 gives a width of 31px, which lines it up with sibling rows that
                        ' show an indented folder icon.
                        sb.Send("<img src=""/images/admin/spacer.gif"" border=""0"" style=""width:" & (11 + Val(sCatOffset)) & "px;height:15px;"" id=""blank" & lnCount & """/>")
                    End If
                    sb.Send(component.insCheckbox("CatID", component.openNull(drCat.Item("CatID"))) & " ")
                    sb.Send("<span style=""cursor:pointer;"" id=""mcatSelect" & component.openNull(drCat.Item("CatID")) & """ onclick=""" & sCatRow & """>")
                    sb.Send(component.insImage("/images/admin/tree/fm_folder.gif", "Folder", "", "", True, "folder" & lnCount) & " ")
                    sb.Send(component.openNull(drCat.Item("CategoryName")) & "</span><br/>")
                    sb.Send("<div id=""mopencat" & component.openNull(drCat.Item("CatID")) & """ style=""display:none;""></div>")
                End If
            Next
        End If
        X.Dispose()
        PUB_Category_Manage_AJAX = sb.HTMLsource
    End Function

    ''' <summary>
    ''' Renders the filter form above the management tree. Its select names (AccessKey, WriteKey,
    ''' ManageKey, Module, Portal) are the request fields ADM_Category_Manage turns into WHERE
    ''' conditions, and it posts back with the current PortalID in the query string.
    ''' </summary>
    Public Function ADM_Category_Search() As String
        Dim X As DataSet
        Dim Y As Integer
        Dim drSearchBy As DataRow
        Dim sModuleName() As String = Nothing
        Dim sModuleID() As String = Nothing
        Dim sb As New StringBlock

        sb.Send(component.startForm("/cwadmin/admcategory.aspx?PortalID=" & component.intPortalID, "SearchBy", "post"))
        sb.Send("<table align=""center""><tr>")
        X = New DataSet

        sb.Send("<td>" & component.LangText("Access Key", True) & ":<br/><select name=""AccessKey"" class=""Dropdown"">")
        sb.Send("<option value="""">" & component.LangText("Any", True) & "</option>")

        ' Each of the three key dropdowns runs the same AccessKeys query. An option is preselected
        ' when the Val of the request equals the Val of its ID. An empty "Any" request gives Val
        ' 0, so it preselects only a key whose ID is 0.
        X = control.ExecuteSQL(1, "SELECT ID, KeyName FROM AccessKeys ORDER BY KeyName")
        For Each drSearchBy In X.Tables(0).Rows
            If Val(component.Request("AccessKey", True)) = Val(component.openNull(drSearchBy.Item("ID"))) Then
                sb.Send("<option value=""" & component.openNull(drSearchBy.Item("ID")) & """ selected>" & component.openNull(drSearchBy.Item("KeyName")) & "</option>")
            Else
                sb.Send("<option value=""" & component.openNull(drSearchBy.Item("ID")) & """>" & component.openNull(drSearchBy.Item("KeyName")) & "</option>")
            End If
        Next
        X.Dispose()
        sb.Send("</select></td>")

        sb.Send("<td>" & component.LangText("Write Key", True) & ":<br/><select name=""WriteKey"" class=""Dropdown"">")
        sb.Send("<option value="""">" & component.LangText("Any", True) & "</option>")

        X = control.ExecuteSQL(1, "SELECT ID, KeyName FROM AccessKeys ORDER BY KeyName")
        For Each drSearchBy In X.Tables(0).Rows
            If Val(component.Request("WriteKey", True)) = Val(component.openNull(drSearchBy.Item("ID"))) Then
                sb.Send("<option value=""" & component.openNull(drSearchBy.Item("ID")) & """ selected>" & component.openNull(drSearchBy.Item("KeyName")) & "</option>")
            Else
                sb.Send("<option value=""" & component.openNull(drSearchBy.Item("ID")) & """>" & component.openNull(drSearchBy.Item("KeyName")) & "</option>")
            End If
        Next
        X.Dispose()
        sb.Send("</select></td>")

        sb.Send("<td>" & component.LangText("Manage Key", True) & ":<br/><select name=""ManageKey"" class=""Dropdown"">")
        sb.Send("<option value="""">" & component.LangText("Any", True) & "</option>")

        X = control.ExecuteSQL(1, "SELECT ID, KeyName FROM AccessKeys ORDER BY KeyName")
        For Each drSearchBy In X.Tables(0).Rows
            If Val(component.Request("ManageKey", True)) = Val(component.openNull(drSearchBy.Item("ID"))) Then
                sb.Send("<option value=""" & component.openNull(drSearchBy.Item("ID")) & """ selected>" & component.openNull(drSearchBy.Item("KeyName")) & "</option>")
            Else
                sb.Send("<option value=""" & component.openNull(drSearchBy.Item("ID")) & """>" & component.openNull(drSearchBy.Item("KeyName")) & "</option>")
            End If
        Next
        X.Dispose()
        sb.Send("</select></td>")

        sb.Send("</tr></table><table align=""center""><tr>")

        sb.Send("<td>" & component.LangText("Modules", True) & ":<br/><select name=""Module"" class=""Dropdown"">")
        sb.Send("<option value="""">" & component.LangText("Any", True) & "</option>")

        ' Module names and IDs arrive as two separate comma lists and are paired by index. They
        ' must have the same count and order, or a name is shown with the wrong ID.
        sModuleName = Split(component.GetModuleArray("Categories", "ModuleName"), ",")
        sModuleID = Split(component.GetModuleArray("Categories", "IDs"), ",")
        For Y = 0 To UBound(sModuleName)
            If Val(component.Request("Module", True)) = Val(sModuleID(Y)) Then
                sb.Send("<option value=""" & sModuleID(Y) & """ selected>" & sModuleName(Y) & "</option>")
            Else
                sb.Send("<option value=""" & sModuleID(Y) & """>" & sModuleName(Y) & "</option>")
            End If
        Next
        sb.Send("</select></td>")

        If component.Setup(60, "PortalsEnable") = "Enable" Then
            sb.Send("<td>" & component.LangText("Portal", True) & ":<br/><select name=""Portal"" class=""Dropdown"">")
            sb.Send("<option value="""">" & component.LangText("Any", True) & "</option>")
            ' Master Portal is matched by exact string "0". With a Val comparison, an empty "Any"
            ' request (Val 0) would select it too.
            If component.Request("Portal", True) = "0" Then
                sb.Send("<option value=""0"" selected>" & component.LangText("Master Portal", True) & "</option>")
            Else
                sb.Send("<option value=""0"">" & component.LangText("Master Portal", True) & "</option>")
            End If
            X = control.ExecuteSQL(1, "SELECT PortalID, PortalTitle FROM Portals ORDER BY PortalTitle")
            For Each drSearchBy In X.Tables(0).Rows
                If Val(component.Request("Portal", True)) = Val(component.openNull(drSearchBy.Item("PortalID"))) Then
                    sb.Send("<option value=""" & component.openNull(drSearchBy.Item("PortalID")) & """ selected>" & component.openNull(drSearchBy.Item("PortalTitle")) & "</option>")
                Else
                    sb.Send("<option value=""" & component.openNull(drSearchBy.Item("PortalID")) & """>" & component.openNull(drSearchBy.Item("PortalTitle")) & "</option>")
                End If
            Next
            X.Dispose()
            sb.Send("</select></td>")
        End If
        sb.Send("<td valign=""Bottom"">" & component.InsButton("Go", "javascript:document.SearchBy.submit()", "", "", "", "", "") & "</td>")
        sb.Send("</tr></table>")
        sb.Send(component.endForm)
        ADM_Category_Search = sb.HTMLsource
    End Function

    ''' <summary>
    ''' Shows the category layout choices with sample markup and marks the stored choice. When
    ''' DoAction=SaveLayout, it first saves the posted ScriptText as the CATLAYOUT script and emits
    ''' a script that reloads this view into catModify.
    ''' </summary>
    Public Function ADM_Category_Layout() As String
        Dim X As DataSet
        Dim sSel1, sSel2, sSel3, sSel4, sSel5, sSel6, sSel7 As String
        Dim sb As New StringBlock

        sSel1 = ""
        sSel2 = ""
        sSel3 = ""
        sSel4 = ""
        sSel5 = ""
        sSel6 = ""
        sSel7 = ""
        If component.Request("DoAction", True) = "SaveLayout" Then
            ' The save runs before the CATLAYOUT row is read below, so the selected marker already
            ' reflects the new choice.
            component.UpdateRecord("ScriptText,DatePosted", "Scripts", "ScriptType", "CATLAYOUT", "ModuleIDs|%|CatIDs|%|UserID|%|PortalIDs|%|ScriptType|$$||0||%||0||%|0|%||0||%|CATLAYOUT")
            sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
            sb.Send("ajaxLoadPage('/cwadmin/admcategory.aspx?DoAction=CategoryLayout&PortalID=" & component.intPortalID & "','catModify','yes','no');")
            sb.Send("</script>")
        End If

        X = New DataSet
        X = control.ExecuteSQL(1, "SELECT * FROM Scripts WHERE ScriptType='CATLAYOUT'")
        ' With no CATLAYOUT row, Layout 1 is marked as selected. A stored text that matches none
        ' of the cases leaves every marker empty.
        If X.Tables(0).Rows.Count = 0 Then
            sSel1 = "-- <b>(" & component.LangText("selected", True) & ")</b>"
        Else
            Select Case component.openNull(X.Tables(0).Rows(0).Item("ScriptText"))
                Case "Layout01"
                    sSel1 = "-- <b>(" & component.LangText("selected", True) & ")</b>"
                Case "Layout02"
                    sSel2 = "-- <b>(" & component.LangText("selected", True) & ")</b>"
                Case "Layout03"
                    sSel3 = "-- <b>(" & component.LangText("selected", True) & ")</b>"
                Case "Layout04"
                    sSel4 = "-- <b>(" & component.LangText("selected", True) & ")</b>"
                Case "Layout05"
                    sSel5 = "-- <b>(" & component.LangText("selected", True) & ")</b>"
                Case "Layout06"
                    sSel6 = "-- <b>(" & component.LangText("selected", True) & ")</b>"
                Case "Layout07"
                    sSel7 = "-- <b>(" & component.LangText("selected", True) & ")</b>"
            End Select
        End If
        X.Dispose()
        sb.Send("<table width=""90%"" align=""center"">")
        sb.Send("<tr class=""TableHeader"">")
        ' The Select button posts SaveLayout with ScriptText=Layout01 into the catSave iframe, so
        ' the choice is saved without leaving the page.
        sb.Send("<td colspan=""2""><table width=""98%"" align=""center"" cellpadding=""0"" cellspacing=""0""><tr><td><b>Category Layout 1</b> " & sSel1 & "</td><td align=""right"">" & component.InsButton("Select", "/cwadmin/admcategory.aspx?DoAction=SaveLayout&ScriptText=Layout01&PortalID=" & component.intPortalID, "", "", "catSave", "", "") & "</td></tr></table></td>")
        sb.Send("</tr><tr>")
        ' The category names, counts and descriptions below are fixed sample text showing the
        ' layout, not data from the Categories table.
        sb.Send("<td>" & component.insHref("#", "Main Category 1 (99)", "", True))
        sb.Send("<br/>Description of main category</td>")
        sb.Send("<td>" & component.insHref("#", "Main Category 2 (99)", "", True))
        sb.Send("<br/>Description of main category</td>")
        sb.Send("</tr><tr>")
        sb.Send("<td>" & component.insHref("#", "Main Category 3 (99)", "", True))
        sb.Send("<br/>Description of main category</td>")
        sb.Send("<td>" & component.insHref("#", "Main Category 4 (99)", "", True))
        sb.Send("<br/>Description of main category</td>")
        sb.Send("</tr><tr class=""TableHeader"">")
        sb.Send("<td colspan=""2""><table width=""98%"" align=""center"" cellpadding=""0"" cellspacing=""0""><tr><td><b>Category Layout 2</b> " & sSel2 & "</td><td align=""right"">" & component.InsButton("Select", "/cwadmin/admcategory.aspx?DoAction=SaveLayout&ScriptText=Layout02&PortalID=" & component.intPortalID, "", "", "catSave", "", "") & "</td></tr></table></td>")
        sb.Send("</tr><tr>")
        sb.Send("<td>" & component.insHref("#", "Main Category 1 (99)", "", True))
        sb.Send("<br/>" & component.insHref("#", "Sub 1", "", True) & ", " & component.insHref("#", "Sub 2", "", True) & ", " & component.insHref("#", "Sub 3", "", True))
        sb.Send("<br/>Description of main category</td>")
        sb.Send("<td>" & component.insHref("#", "Main Category 2 (99)", "", True))
        sb.Send("<br/>" & component.insHref("#", "Sub 1", "", True) & ", " & component.insHref("#", "Sub 2", "", True) & ", " & component.insHref("#", "Sub 3", "", True))
        sb.Send("<br/>Description of main category</td>")
        sb.Send("</tr><tr>")
        sb.Send("<td>" & component.insHref("#", "Main Category 3 (99)", "", True))
        sb.Send("<br/>" & component.insHref("#", "Sub 1", "", True) & ", " & component.insHref("#", "Sub 2", "", True) & ", " & component.insHref("#", "Sub 3", "", True))
        sb.Send("<br/>Description of main category</td>")
        sb.Send("<td>" & component.insHref("#", "Main Category 4 (99)", "", True))
        sb.Send("<br/>" & component.insHref("#", "Sub 1", "", True) & ", " & component.insHref("#", "Sub 2", "", True) & ", " & component.insHref("#", "Sub 3", "", True))
        sb.Send("<br/>Description of main category</td>")
        sb.Send("</tr>")
        sb.Send("</table>")

        ADM_Category_Layout = sb.HTMLsource
    End Function

    ''' <summary>
    ''' Applies one mass update to every CatID posted by frmMassUpdate. Each category is saved
    ''' through ADM_Category_Save in mass mode, and the method returns a script that reloads the
    ''' mass-update view with Show=Save.
    ''' </summary>
    Public Function ADM_Category_Mass_Update_Save() As String
        Dim sCatID() As String = Nothing
        Dim blnExcAccessKeys As Boolean = False
        Dim blnExcWriteKeys As Boolean = False
        Dim blnExcManageKeys As Boolean = False
        Dim blnExcSysAdmSecurity As Boolean = False
        Dim blnExcPortalIDs As Boolean = False
        Dim blnExcModuleIDs As Boolean = False
        Dim sb As New StringBlock

        sCatID = Split(component.Request("CatID", False), ",")

        ' The flags depend only on the request, so every category gets the same set of flags. Once
        ' a flag is True it stays True for the rest of the loop.
        For X As Integer = LBound(sCatID) To UBound(sCatID)
            ' A "Check…" box posts "1" when its section is excluded. Any other value, including a
            ' box that was never rendered, sets the flag True, and that group is then written.
            If component.Request("CheckAccessKeys", True) <> "1" Then blnExcAccessKeys = True
            If component.Request("CheckWriteKeys", True) <> "1" Then blnExcWriteKeys = True
            If component.Request("CheckManageKeys", True) <> "1" Then blnExcManageKeys = True
            ' The ExcPortalSecurity dropdown posts "" for Don't Update and "1" or "0" otherwise.
            ' Only a non-empty value makes the flag True.
            If component.Request("ExcPortalSecurity", True) <> "" Then blnExcSysAdmSecurity = True
            If component.Request("CheckPortals", True) <> "1" Then blnExcPortalIDs = True
            If component.Request("CheckModules", True) <> "1" Then blnExcModuleIDs = True

            If blnExcAccessKeys = True Or blnExcWriteKeys = True Or blnExcManageKeys = True Or blnExcSysAdmSecurity = True Or blnExcPortalIDs = True Or blnExcModuleIDs = True Then
                ' intModuleID is 0 and bMassUpdate is True, so the picture and URL-rewrite saves
                ' are skipped. The HTML that ADM_Category_Save returns is discarded.
                ADM_Category_Save(0, sCatID(X), blnExcAccessKeys, blnExcWriteKeys, blnExcManageKeys, blnExcSysAdmSecurity, blnExcPortalIDs, blnExcModuleIDs, True)
            End If
        Next X

        sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sb.Send("ajaxLoadPage('/cwadmin/admcategory.aspx?DoAction=MassUpdate&Show=Save&PortalID=" & component.intPortalID & "','catModify','yes','no')")
        sb.Send("</script>")
        ADM_Category_Mass_Update_Save = sb.HTMLsource
    End Function

    ''' <summary>
    ''' Renders the mass-update form for the CatIDs selected in the tree, which are carried in a
    ''' hidden CatID field. Each section has an "Exclude Option" checkbox that hides its rows on the
    ''' client. The posted Check… fields decide in ADM_Category_Mass_Update_Save which groups are
    ''' written.
    ''' </summary>
    Public Function ADM_Category_Mass_Update() As String
        Dim W As DataSet
        Dim lnSortNumber As Long
        Dim sSel1, sSel2, sSel3, sSel4, sSel5, sSel6 As String
        Dim sSel7, sSel8, sSel9, sSel10, sSel11 As String
        Dim drKeys As DataRow
        Dim sb As New StringBlock

        sSel1 = ""
        sSel2 = ""
        sSel3 = ""
        sSel4 = ""
        sSel5 = ""
        sSel6 = ""
        sSel7 = ""
        sSel8 = ""
        sSel9 = ""
        sSel10 = ""
        sSel11 = ""
        lnSortNumber = 0
        W = New DataSet
        ' The defaults are a plain comma list of key IDs in ID order, without pipes. Example: keys
        ' 1, 3 and 4 give "1,3,4", and every key is preselected for access.
        W = control.ExecuteSQL(1, "SELECT * FROM AccessKeys ORDER BY ID")
        lnSortNumber = 0
        For Each drKeys In W.Tables(0).Rows
            lnSortNumber = (lnSortNumber + 1)
            If lnSortNumber = 1 Then
                sSel1 = (sSel1 & component.openNull(drKeys.Item("ID")))
            Else
                sSel1 = (sSel1 & "," & component.openNull(drKeys.Item("ID")))
            End If
        Next
        W.Dispose()

        sSel2 = sSel1
        ' The write default drops key 1. Prefixing a comma makes ",1,3,4"; replacing ",1," gives
        ' ",3,4", and Mid from position 2 gives "3,4". Key 1 is removed only when another ID
        ' follows it.
        sSel7 = Mid(Replace("," & sSel1, ",1,", ","), 2)
        ' The manage default preselects key 2 only.
        sSel3 = "2"

        If component.Request("Show", True) = "Save" Then sb.Send("<p class=""successMsg"">" & component.LangText("Changes successfully saved.", True) & "</p>")
        sb.Send(component.startForm("/cwadmin/admcategory.aspx?DoAction=SaveMassUpdate&PortalID=" & component.intPortalID, "frmMassUpdate", "post", False, "catSave", ""))
        ' The full comma-separated CatID list from the tree's checked boxes is posted again, so
        ' the save step receives the same set of categories.
        sb.Send(component.insHidden("CatID", component.Request("CatID", False)))
        sb.Send("<table align=""center"" class=""Table"">")
        'Set Access Keys
        sb.Send("<tr class=""TableTitle"">")
        sb.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Mass Update Category", True) & "</b></td>")
        sb.Send("</tr><tr class=""TableHeader"">")
        sb.Send("<td colspan=""2""><table cellpadding=""0"" cellspacing=""0"" width=""98%"" align=""center""><tr><td id=""ExcAccessText""><b>" & component.LangText("Keys to access this category.", True) & "</b></td>")
        sb.Send("<td align=""right"">" & component.insCheckbox("CheckAccessKeys", "1", "", "CheckAccessKeys", " onclick=""if(document.getElementById('CheckAccessKeys').checked == true){document.getElementById('ExcAccessKeys').style.display='none';document.getElementById('ExcAccessText').style.display='none'}else{document.getElementById('ExcAccessKeys').style.display='';document.getElementById('ExcAccessText').style.display='';}""") & " " & component.LangText("Exclude Option", True) & "</td>")
        sb.Send("</tr></table></td>")
        sb.Send("</tr><tr class=""TableBody1"" id=""ExcAccessKeys"">")
        sb.Send("<td colspan=""2"">")
        sb.Send(component.GetAccessKeyList("1", sSel2, "frmMassUpdate"))
        sb.Send(component.insCheckbox("AccessHide", "1", sSel6, "", "") & " " & component.LangText("Hide if no access is granted.", True))
        sb.Send("</td>")
        sb.Send("</tr><tr class=""TableHeader"">")
        sb.Send("<td colspan=""2""><table cellpadding=""0"" cellspacing=""0"" width=""98%"" align=""center""><tr><td id=""ExcWriteText""><b>" & component.LangText("Keys to write to this category.", True) & "</b></td>")
        sb.Send("<td align=""right"">" & component.insCheckbox("CheckWriteKeys", "1", "", "CheckWriteKeys", " onclick=""if(document.getElementById('CheckWriteKeys').checked == true){document.getElementById('ExcWriteKeys').style.display='none';document.getElementById('ExcWriteText').style.display='none'}else{document.getElementById('ExcWriteKeys').style.display='';document.getElementById('ExcWriteText').style.display='';}""") & " " & component.LangText("Exclude Option", True) & "</td>")
        sb.Send("</tr></table></td>")
        sb.Send("</tr><tr class=""TableBody1"" id=""ExcWriteKeys"">")
        sb.Send("<td colspan=""2"">")
        sb.Send(component.GetAccessKeyList("2", sSel7, "frmMassUpdate", True))
        sb.Send(component.insCheckbox("WriteHide", "1", sSel9, "", "") & " " & component.LangText("Hide if no access is granted.", True))
        sb.Send("</td>")
        sb.Send("</tr><tr class=""TableHeader"">")
        sb.Send("<td colspan=""2""><table cellpadding=""0"" cellspacing=""0"" width=""98%"" align=""center""><tr><td id=""ExcManageText""><b>" & component.LangText("Keys to manage this category.", True) & "</b></td>")
        sb.Send("<td align=""right"">" & component.insCheckbox("CheckManageKeys", "1", "", "CheckManageKeys", " onclick=""if(document.getElementById('CheckManageKeys').checked == true){document.getElementById('ExcManageKeys').style.display='none';document.getElementById('ExcManageText').style.display='none'}else{document.getElementById('ExcManageKeys').style.display='';document.getElementById('ExcManageText').style.display='';}""") & " " & component.LangText("Exclude Option", True) & "</td>")
        sb.Send("</tr></table></td>")
        sb.Send("</tr><tr class=""TableBody1"" id=""ExcManageKeys"">")
        sb.Send("<td colspan=""2"">")
        sb.Send(component.GetAccessKeyList("3", sSel3, "frmMassUpdate", True))
        sb.Send("</td>")
        sb.Send("</tr>")
        ' The portal section appears only when portals are enabled. When no Portals rows exist, a
        ' hidden PortalIDs of "|0|" is sent instead. Since no CheckPortals box is rendered then,
        ' the save treats the portal group as included, writes a single portal 0 link and stores
        ' Sharing as 0.
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            Dim X As DataSet

            X = New DataSet
            X = control.ExecuteSQL(1, "SELECT * FROM Portals ORDER BY PortalTitle")
            If X.Tables(0).Rows.Count > 0 Then
                sb.Send("<tr class=""TableHeader"">")
                sb.Send("<td colspan=""2""><table cellpadding=""0"" cellspacing=""0"" width=""98%"" align=""center""><tr><td id=""excPortalText""><b>" & component.LangText("Portals to show category in:", True) & "</b></td>")
                sb.Send("<td align=""right"">" & component.insCheckbox("CheckPortals", "1", "", "CheckPortals", " onclick=""if(document.getElementById('CheckPortals').checked == true){document.getElementById('ExcPortals').style.display='none';document.getElementById('ExcPortalText').style.display='none'}else{document.getElementById('ExcPortals').style.display='';document.getElementById('ExcPortalText').style.display='';}""") & " " & component.LangText("Exclude Option", True) & "</td>")
                sb.Send("</tr></table></td>")
                sb.Send("</tr><tr class=""TableBody1"" id=""ExcPortals"">")
                sb.Send("<td colspan=""2"">")
                sb.Send(component.GetPortalList(sSel8, "frmMassUpdate", True))
                sb.Send(component.LangText("Share the contents in this category?", True) & " <select name=""Sharing"" class=""Dropdown"">")
                sb.Send("<option value=""1""" & sSel10 & ">" & component.LangText("Yes", True) & "</option>")
                sb.Send("<option value=""0""" & sSel11 & ">" & component.LangText("No", True) & "</option>")
                sb.Send("</select></td>")
                sb.Send("</tr>")
            Else
                sb.Send(component.insHidden("PortalIDs", "|0|"))
            End If
            X.Dispose()
            sb.Send("</tr><tr class=""TableBody1"">")
            sb.Send("<td colspan=""2"">")
            ' The empty "Don't Update" option is the default, so ExcPortalSecurity is left alone
            ' unless Yes or No is picked.
            sb.Send("<center><select name=""ExcPortalSecurity"">")
            sb.Send("<option value="""">" & component.LangText("Don't Update", True) & "</option>")
            sb.Send("<option value=""1"">" & component.LangText("Yes", True) & "</option>")
            sb.Send("<option value=""0"">" & component.LangText("No", True) & "</option>")
            sb.Send("</select> " & component.LangText("Overwrite portal manager security.", True) & "</center>")
            sb.Send("</td>")
        Else
            sb.Send(component.insHidden("PortalIDs", "|0|"))
        End If
        sb.Send("<tr class=""TableHeader"">")
        sb.Send("<td colspan=""2""><table cellpadding=""0"" cellspacing=""0"" width=""98%"" align=""center""><tr><td id=""excModuleText""><b>" & component.LangText("Modules to show category in:", True) & "</b></td>")
        ' The module section starts out excluded, with its box checked and its row hidden, so
        ' module links stay untouched unless the box is unchecked. No modules are preselected in
        ' the list.
        sb.Send("<td align=""right"">" & component.insCheckbox("CheckModules", "1", "checked", "CheckModules", " onclick=""if(document.getElementById('CheckModules').checked == true){document.getElementById('ExcModules').style.display='none';document.getElementById('ExcModuleText').style.display='none'}else{document.getElementById('ExcModules').style.display='';document.getElementById('ExcModuleText').style.display='';}""") & " " & component.LangText("Exclude Option", True) & "</td>")
        sb.Send("</tr></table></td>")
        sb.Send("</tr><tr class=""TableBody1"" id=""ExcModules"" style=""display:none"">")
        sb.Send("<td colspan=""2"">")
        sb.Send(component.GetModuleList("Categories", sSel4, "frmMassUpdate"))
        sb.Send("</td>")
        sb.Send("</tr><tr class=""TableBody1"">")
        sb.Send("<td colspan=""2"" align=""center""><table border=""0""><tr><td>" & component.InsButton("Cancel", "javascript:history.back(1)", "", "", "", "", "") & "</td><td>" & component.InsButton("Save", "javascript:VerifyMassUpdate()", "", "", "", "", "") & "</td></tr></table></td>")
        sb.Send("</tr></table>")
        sb.Send(component.endForm)
        ADM_Category_Mass_Update = sb.HTMLsource
    End Function

    ''' <summary>
    ''' Prefix search on CategoryName with the posted Keywords followed by '%', so an empty Keywords
    ''' matches every category. Each result row shows "Parent / Name" and calls addCategory with its
    ''' CatID when clicked.
    ''' </summary>
    Public Function ADM_Category_Search_AJAX() As String
        Dim lnLoop As Long
        Dim X, Y As DataSet
        Dim drCat As DataRow
        Dim sb As New StringBlock

        X = New DataSet
        Y = New DataSet
        lnLoop = 0

        X = control.ExecuteSQL(1, "SELECT CatID,ListUnder,CategoryName" & _
                                  " FROM Categories" & _
                                  " WHERE CategoryName LIKE '" & component.FixWord(component.Request("Keywords", True)) & "%'")

        If X.Tables(0).Rows.Count > 0 Then
            sb.Send("<table width=""100%"" class=""Table"" id=""availableItems"">")
            For Each drCat In X.Tables(0).Rows
                ' lnLoop is raised only after each row, so the first row is checked with
                ' OffSetRows(0) and the row classes alternate from there.
                If component.OffSetRows(lnLoop) = True Then
                    sb.Send("<tr class=""TableBody1"" id=""avail" & component.openNull(drCat.Item("CatID")) & """>")
                Else
                    sb.Send("<tr class=""TableBody2"" id=""avail" & component.openNull(drCat.Item("CatID")) & """>")
                End If
                sb.Send("<td style=""cursor:pointer;"" onclick=""addCategory('" & component.openNull(drCat.Item("CatID")) & "');"" id=""availtd" & component.openNull(drCat.Item("CatID")) & """><b>")
                ' The parent name is looked up only for rows whose ListUnder is neither empty nor
                ' "0". If the parent row no longer exists, the name is shown without a prefix.
                If component.openNull(drCat.Item("ListUnder")) <> "" And component.openNull(drCat.Item("ListUnder")) <> "0" Then
                    Y = control.ExecuteSQL(1, "SELECT CategoryName FROM Categories WHERE CatID='" & component.FixWord(component.openNull(drCat.Item("ListUnder"))) & "'")
                    If Y.Tables(0).Rows.Count > 0 Then sb.Send(component.openNull(Y.Tables(0).Rows(0).Item("CategoryName")) & " / ")
                    Y.Dispose()
                End If
                sb.Send(component.openNull(drCat.Item("CategoryName")))
                sb.Send("</b></td>")
                sb.Send("</tr>")
                lnLoop = (lnLoop + 1)
            Next
            sb.Send("</table>")
        End If
        X.Dispose()
        ADM_Category_Search_AJAX = sb.HTMLsource
    End Function

    ''' <summary>
    ''' Only DoAction=PortalList produces output; any other action returns an empty string. The
    ''' output is a script that refills the idPortalID select in the parent document with "Top
    ''' Level" (value 0) followed by the portals for a single CatID.
    ''' </summary>
    Public Function PUB_Category_AJAX() As String
        Dim X As DataSet
        Dim Y As DataSet
        Dim Z As DataSet
        Dim drPortal As DataRow
        Dim drPortals As DataRow
        Dim sb As New StringBlock

        X = New DataSet
        Y = New DataSet
        Z = New DataSet

        Select Case component.Request("DoAction", True)
            Case "PortalList"
                ' A CatID containing a comma names several categories, and nothing is emitted for
                ' it.
                If InStr(component.Request("CatID", True), ",", CompareMethod.Text) = 0 Then
                    'One CatID
                    X = control.ExecuteSQL(1, "SELECT PortalID FROM CategoriesPortals WHERE CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND PortalID='-1'")
                    ' A category linked to portal -1 lists every portal by PortalTitle. Otherwise
                    ' only its own linked portals are listed, each looked up by ID, and links
                    ' whose portal row is missing are skipped. A category with no portal links
                    ' emits no script.
                    If X.Tables(0).Rows.Count > 0 Then
                        sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
                        ' Each client call has its own try/catch, so a missing parent element or
                        ' helper function does not stop the calls that follow.
                        sb.Send("try{removeSelectList(parent.document.getElementById('idPortalID'))}catch(e){}")
                        sb.Send("try{AddSelectList(parent.document.getElementById('idPortalID'),'" & component.LangText("Top Level", True) & "','0')}catch(e){}")
                        Y = control.ExecuteSQL(1, "SELECT PortalID,PortalTitle FROM Portals ORDER BY PortalTitle")
                        For Each drPortals In Y.Tables(0).Rows
                            sb.Send("try{AddSelectList(parent.document.getElementById('idPortalID'),'" & component.openNull(drPortals.Item("PortalTitle")) & "','" & component.openNull(drPortals.Item("PortalID")) & "')}catch(e){}")
                        Next
                        Y.Dispose()
                        sb.Send("</script>")
                    Else
                        Y = control.ExecuteSQL(1, "SELECT PortalID FROM CategoriesPortals WHERE CatID='" & component.FixWord(component.Request("CatID", True)) & "'")
                        If Y.Tables(0).Rows.Count > 0 Then
                            sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
                            sb.Send("try{removeSelectList(parent.document.getElementById('idPortalID'))}catch(e){}")
                            sb.Send("try{AddSelectList(parent.document.getElementById('idPortalID'),'" & component.LangText("Top Level", True) & "','0')}catch(e){}")
                            For Each drPortal In Y.Tables(0).Rows
                                Z = control.ExecuteSQL(1, "SELECT PortalID,PortalTitle FROM Portals WHERE PortalID='" & component.openNull(drPortal.Item("PortalID"), True) & "'")
                                If Z.Tables(0).Rows.Count > 0 Then
                                    sb.Send("try{AddSelectList(parent.document.getElementById('idPortalID'),'" & component.openNull(Z.Tables(0).Rows(0).Item("PortalTitle")) & "','" & component.openNull(Z.Tables(0).Rows(0).Item("PortalID")) & "')}catch(e){}")
                                End If
                                Z.Dispose()
                            Next
                            sb.Send("</script>")
                        End If
                        Y.Dispose()
                    End If
                End If

                X.Dispose()
        End Select
        PUB_Category_AJAX = sb.HTMLsource
    End Function
End Class
