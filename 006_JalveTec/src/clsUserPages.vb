Imports System.Web
Imports System.Data
Imports System.Data.OleDb
Imports JalveTec.FSOScript

''' <summary>
''' Builds the member personal-site feature. It covers the public site directory, the site and page
''' editors, the stub .aspx files written into each member's folder, and the runtime that fills a
''' template's [[...]] tokens when a stub is requested. It also covers the guestbook and the
''' administration screens. Most Function members collect HTML in a StringBlock and return its
''' HTMLsource. Posted requests are told apart by the DoAction request value, and ownership of
''' sites, pages and folders comes from the session user that component reports.
''' </summary>
Public class clsUserPages

    ''' <summary>
    ''' Every SQL statement in the class goes through ExecuteSQL on this object. The first argument
    ''' is 1 wherever a DataSet is read back. It is 0 for most DELETE, INSERT and UPDATE statements.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Shared helper for request values, settings, security keys, paths and HTML fragments. Its
    ''' Session_User_ID and Session_User_Name decide whose site row, page rows and member folder an
    ''' action reads or changes.
    ''' </summary>
    Private component As New clsFunctions

    ''' <summary>
    ''' Module number for page-level data: comments, ratings, activity entries and page custom
    ''' fields are keyed to it. Site-level custom fields use the literal 107 instead. The same
    ''' number is also written as text into every generated stub by USR_UPages_Page_ASPX, so the two
    ''' places must change together.
    ''' </summary>
    Private Const GetModuleID As Long = 7

	'// Code Begin

    '// Web User Pages Functions Begin
    Public Function USR_UPages_Main() As String

        ' Public directory of this portal's member sites, ordered by username, with one boxed
        ' entry per site and PageList links after the list. The request's Page value picks which
        ' slice of rows is shown. When the portal has no sites nothing is emitted, not even the
        ' page list.
        Dim sTable As New StringBlock
        Dim iCurrentPage, sTableRow, iStartRec, iEndRec, iRecPerAPage, iTotalPages, iTotalRecs, iEndCounter, iCounter As Integer
        Dim sImageName As String = ""
        Dim rsCheck As DataSet
        Dim objComments As clsComments
        Dim strRating As String

        strRating = ""
        sTableRow = 0
        iStartRec = 0
        iRecPerAPage = 0
        iTotalPages = 0
        iTotalRecs = 0
        iEndCounter = 0
        iCounter = 0

        objComments = New clsComments

        rsCheck = New DataSet
        ' Sites are joined to their members by UserID and limited to the current portal. Visits is
        ' the counter that USR_Load_User_Page raises on each view of a member page.
        rsCheck = control.ExecuteSQL(1, "SELECT M.UserName,U.Description,U.SiteName,U.SiteID,U.Visits " & _
            "FROM UPagesSites AS U, Members AS M " & _
            "WHERE U.UserID=M.UserID AND U.PortalID='" & component.intPortalID & "' " & _
            "ORDER BY M.Username")

        ' Val turns a missing or non-numeric Page value into 0, which the check below treats as
        ' page 1.
        iCurrentPage = Val(component.Request("Page"))

        ' iRecPerAPage holds one less than the configured row count, so it is the distance from a
        ' page's first row index to its last. With RecPerAPage set to 10 it is 9.
        iRecPerAPage = Val(component.Setup(992, "RecPerAPage")) - 1
        iTotalRecs = rsCheck.Tables(0).Rows.Count

        iTotalPages = If(iRecPerAPage > 0, iTotalRecs / iRecPerAPage, 0)

        If (iTotalRecs Mod 20) <> 0 Then
            iTotalPages = iTotalPages
        End If

        ' Anything up to 1, including 0 and negatives, is normalised to page 1 starting at row 0,
        ' so PageList below always receives a page of at least 1.
        If iCurrentPage <= 1 Then
            iStartRec = 0
            iCurrentPage = 1
        Else
            ' With n = iRecPerAPage, the start index p*n - n + p - 1 equals (p-1)*(n+1). For n =
            ' 9, page 2 starts at 2*9 - 9 + 2 - 1 = 10 and page 3 starts at 20.
            iStartRec = (iCurrentPage * iRecPerAPage) - iRecPerAPage + iCurrentPage - 1
        End If

        ' iEndRec is inclusive, so page 2 with n = 9 covers rows 10 through 19, ten rows in all.
        iEndRec = iStartRec + iRecPerAPage

        ' When the table runs out before iEndRec, the end is pulled back to the last index: 15
        ' rows on page 2 gives 14. With exactly 19 rows the end stays at 19, and the Exit For
        ' inside the loop stops at that index instead.
        If iTotalRecs < iEndRec Then
            iEndRec = iTotalRecs - 1
        End If

        If (rsCheck.Tables(0).Rows.Count > 0) Then

            For iCounter = iStartRec To iEndRec

                ' Catches the case where iEndRec equals the row count, which the clamp above
                ' leaves in place, so Rows(iCounter) is never read one past the end.
                If rsCheck.Tables(0).Rows.Count = iCounter Then Exit For

                sTableRow = sTableRow + 1

                ' OffSetRows is given the zero-based row index and picks which of the two body
                ' classes stripes this entry.
                If (component.OffSetRows(iCounter)) Then
                    sImageName = "TableBody2"
                Else
                    sImageName = "TableBody1"
                End If

                ' Reset for each site so one entry's buttons never carry into the next.
                strRating = ""

                'Comments
                If (component.Setup(8, "CNRCEnable") = "Yes") Then
                    ' Comment and rating links identify the site by SiteID together with
                    ' GetModuleID. PUB_Comments_Total and Rating_Stars receive the same pair
                    ' further down, so the counts and stars refer to the same records these
                    ' buttons open.
                    strRating &= component.InsButton("Add Comment", "comment.aspx?UniqueID=" & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("SiteID"), False) & "&ModuleID=" & GetModuleID, "comment.png", "", "", "width:130px")
                    strRating &= component.InsButton("View Comments", "comment.aspx?DoAction=Comments&UniqueID=" & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("SiteID"), False) & "&ModuleID=" & GetModuleID, "comment.png", "", "", "width:130px")
                End If

                'Rating
                If (component.Setup(8, "CNRREnable") = "Yes") Then
                    strRating &= component.InsButton("Rate It", "rating.aspx?UniqueID=" & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("SiteID"), False) & "&ModuleID=" & GetModuleID, "rating.png", "", "", "width:130px")
                End If

                ' Visit opens the member's folder on the master domain in a new window. That
                ' folder is the one USR_UPages_Save_Page fills with stub pages.
                strRating &= component.InsButton("Visit", "#", "visit.png", "window.open('" & component.GetMasterDomain & "/members/" & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("Username"), False) & "/')", "_blank", "width:130px")
                ' Refer is given only the site-relative path, URL-encoded so the slashes travel as
                ' one query value.
                strRating &= component.InsButton("Refer", "refer.aspx?URL=" & clsEncoding.UrlEncode("/members/" & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("Username"), False) & "/"), "refer.png", "", "", "width:130px")

                sTable.Send("<table width=""95%"" align=""center"" class=""Table"">")
                sTable.Send("<tr class=""TableHeader"">")
                sTable.Send("<td>" & component.insHref(component.GetMasterDomain & "/members/" & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("Username"), False) & "/", component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("SiteName"), False), "_blank", False) & "</td>")
                sTable.Send("<td align=""right"">" & component.LangText("Hits:") & " " & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("Visits"), False) & "</td>")
                sTable.Send("</tr><tr class=""" & sImageName & """>")
                ' The description is member-entered text and is HTML-encoded before it reaches the
                ' page.
                sTable.Send("<td valign=""top"" width=""100%"">" & clsEncoding.HTMLEncode(component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("Description"), False)) & "</td>")
                sTable.Send("<td align=""right"" valign=""top"" width=""130"">" & strRating & "</td>")
                sTable.Send("</tr><tr class=""TableHeader"">")
                sTable.Send("<td colspan=""2"">")
                sTable.Send("<table width=""98%"" align=""center"">")
                sTable.Send("<tr class=""TableHeader"">")

                'Comments
                If (component.Setup(8, "CNRCEnable") = "Yes") Then
                    ' The footer cells appear only for the features switched on, so the inner row
                    ' can hold zero, one or two cells.
                    sTable.Send("<td width=""50%"" align=""left"">" & component.LangText("Member Comments") & " (" & objComments.PUB_Comments_Total(GetModuleID, component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("SiteID"), False)) & ")</td>")
                End If

                'Rating
                If (component.Setup(8, "CNRREnable") = "Yes") Then
                    sTable.Send("<td width=""50%"" align=""right"">" & component.LangText("Rating:") & " " & component.Rating_Stars(GetModuleID, component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("SiteID"), False)) & "</td>")
                End If

                sTable.Send("</tr>")
                sTable.Send("</table>")
                sTable.Send("</tr>")

                sTable.Send("</table>")
                sTable.Send("<br/>")

            Next

            ' PageList receives the reduced offset iRecPerAPage rather than the configured row
            ' count, along with the normalised current page.
            sTable.Send(component.PageList(iTotalRecs, iRecPerAPage, iCurrentPage, "userpages.aspx?", ""))

        End If

        ' The DataSet is disposed only after the loop, because every row read above goes through
        ' it.
        rsCheck.Dispose()

        '// Return Data
        USR_UPages_Main = sTable.HTMLsource

    End Function

    Public Function USR_UPages_Site_Modify() As String

        ' Create-or-configure screen for the signed-in member's site. It first handles two posted
        ' actions, SaveSite and RemoveImage, and then shows the form filled from the stored site
        ' row, if any. When no active template exists, only Error_Show(202) is returned.
        Dim sTable As New StringBlock
        Dim fsSO As New FileSystemObject
        Dim rsCheck, rsTemplates As DataSet
        Dim strTitle, strSiteName, strPassword, strDescription, strGuestbook, strTemplateID As String

        strTitle = ""
        strSiteName = ""
        strDescription = ""
        strGuestbook = ""
        strTemplateID = ""
        strPassword = ""

        ' Login is required before any branch runs, because every query and path below is built
        ' from the session user.
        component.RequireLogin("2")

        rsCheck = New DataSet

        If (component.Request("DoAction") = "SaveSite") Then

            ' Whether a site row already exists decides between the first-save hand-off and an
            ' ordinary update.
            rsCheck = control.ExecuteSQL(1, "SELECT UserID FROM UPagesSites WHERE UserID='" & component.Session_User_ID & "'")

            If rsCheck.Tables(0).Rows.Count = 0 Then

                ' First save writes no site row here. Custom field answers are saved under module
                ' 107 and an activity entry is logged. The posted values are then echoed into
                ' hidden fields of a form aimed at ModifyPage, so USR_UPages_Page_Modify creates
                ' the site row together with the first page.
                component.Custom_Fields_Answers_Save(107, component.Session_User_ID, component.Session_User_ID)
                component.Activity_Write("ADDSITE", component.LangText("New personal page has been created.") & vbCrLf, GetModuleID)
                sTable.Send(component.startForm("userpages.aspx?DoAction=ModifyPage", "frmCreateSite", "post"))
                sTable.Send(component.insHidden("SiteName", component.Request("SiteName")))
                sTable.Send(component.insHidden("Password", component.Request("Password")))
                sTable.Send(component.insHidden("Description", component.Request("Description")))
                sTable.Send(component.insHidden("TemplateID", component.Request("TemplateID")))
                sTable.Send(component.insHidden("Guestbook", component.Request("Guestbook")))
                sTable.Send(component.endForm)
                ' The script submits frmCreateSite as soon as the browser parses it. Returning
                ' straight away keeps the rest of this method's form out of the output.
                sTable.Send("<script type=""text/javascript"" language=""JavaScript"">document.frmCreateSite.submit()</script>")
                USR_UPages_Site_Modify = sTable.HTMLsource
                Exit Function

            Else

                ' The key is the session UserID. The next argument lists UserID, Guestbook and
                ' PortalID before |$$| and their values after it, each separated by |%|. The last
                ' argument pairs a new SiteID from modIdentity.GetIdentity with a Visits value of
                ' 0.
                component.UpdateRecord("SiteName,Password,Description,TemplateID", "UPagesSites", "UserID", component.Session_User_ID, "UserID|%|Guestbook|%|PortalID|$$|" & component.Session_User_ID & "|%|" & Val(component.Request("Guestbook")) & "|%|" & component.intPortalID, "SiteID|%|Visits|$$|" & modIdentity.GetIdentity & "|%|0")

                ' The member folder under MemberDir is named after the username, so stub files and
                ' image links resolve by username rather than by user ID.
                If Not fsSO.FolderExists(component.GetDirValue("MemberDir") & component.Session_User_Name) Then
                    fsSO.CreateFolder(component.GetDirValue("MemberDir") & component.Session_User_Name)
                End If

                ' A ticked Guestbook checkbox posts 1. An unticked one is not posted, and Val of
                ' the empty value gives 0.
                If (Val(component.Request("Guestbook")) > 0) Then

                    ' The guestbook page row is added only while guestbook.aspx is missing. Once
                    ' the file exists, later saves with the box still ticked add no further
                    ' guestbook rows.
                    If Not fsSO.FileExists(component.GetDirValue("MemberDir") & component.Session_User_Name & "\guestbook.aspx") Then
                        component.UpdateRecord("", "UPagesPages", "PageID,UserID", component.Request("PageID") & "," & component.Session_User_ID, "UserID|%|PageName|%|PageTitle|$$|" & component.Session_User_ID & "|%|guestbook|%|Guestbook", "PageID|$$|" & modIdentity.GetIdentity)
                    End If

                    ' USR_UPages_Save_Page writes guestbook.aspx and leaves the file alone if it
                    ' is already there.
                    USR_UPages_Save_Page("Guestbook", component.LangText("Guestbook"))

                Else

                    ' Unticking removes both possible guestbook files and the guestbook page row.
                    ' After that, the guestbook join in USR_Load_User_Page finds no row for this
                    ' member.
                    If fsSO.FileExists(component.GetDirValue("MemberDir") & component.Session_User_Name & "\guestbook.aspx") Then
                        fsSO.DeleteFile(component.GetDirValue("MemberDir") & component.Session_User_Name & "\guestbook.aspx")
                    End If
                    If fsSO.FileExists(component.GetDirValue("MemberDir") & component.Session_User_Name & "\guestbook.aspx.vb") Then
                        fsSO.DeleteFile(component.GetDirValue("MemberDir") & component.Session_User_Name & "\guestbook.aspx.vb")
                    End If
                    control.ExecuteSQL(0, "DELETE FROM UPagesPages WHERE UserID='" & component.Session_User_ID & "' AND PageName='guestbook'")

                End If

                fsSO = Nothing

                ' Answers are saved again on this path, after the folder work, and the redirect
                ' then ends the save with the SiteSaved action.
                component.Custom_Fields_Answers_Save(107, component.Session_User_ID, component.Session_User_ID)

                component.Redirect("userpages.aspx?DoAction=SiteSaved")

            End If

        End If

        ' RemoveImage looks up the stored answer for the posted FieldID. The lookup is limited to
        ' the session user and module 107, so only the member's own site-level image answers are
        ' found.
        If (component.Request("DoAction") = "RemoveImage") Then

            rsCheck = control.ExecuteSQL(1, "SELECT FieldValue FROM CustomFieldUsers WHERE UserFieldID='" & component.FixWord(component.Request("FieldID")) & "' AND UserID='" & component.FixWord(component.Session_User_ID) & "' AND ModuleID='107'")

            If rsCheck.Tables(0).Rows.Count > 0 Then

                ' FieldValue holds the image file name relative to ImageDir. The file is deleted
                ' first, then the answer row, so Custom_Fields_User_List below no longer shows the
                ' image.
                If fsSO.FileExists(component.GetDirValue("ImageDir") & component.openNull(rsCheck.Tables(0).Rows(0).Item("FieldValue"), False)) Then
                    fsSO.DeleteFile(component.GetDirValue("ImageDir") & component.openNull(rsCheck.Tables(0).Rows(0).Item("FieldValue"), False))
                End If

                control.ExecuteSQL(0, "DELETE FROM CustomFieldUsers WHERE UserFieldID='" & component.FixWord(component.Request("FieldID")) & "' AND UserID='" & component.FixWord(component.Session_User_ID) & "' AND ModuleID='107'")

            End If

            rsCheck.Dispose()

        End If

        ' The member's site row, if any, supplies the form's starting values. A missing row means
        ' the member is creating a site.
        rsCheck = control.ExecuteSQL(1, "SELECT * FROM UPagesSites WHERE UserID='" & component.Session_User_ID & "'")

        If rsCheck.Tables(0).Rows.Count = 0 Then
            ' Before the create form is shown, Points_Check_Redirect is consulted with the
            ' PostCreateSite action.
            component.Points_Check_Redirect(GetModuleID, "PostCreateSite")
            strTitle = "Create Your Site"
        Else
            strTitle = "Configuration"
            strSiteName = component.openNull(rsCheck.Tables(0).Rows(0).Item("SiteName"), False)
            strPassword = component.openNull(rsCheck.Tables(0).Rows(0).Item("Password"), False)
            strDescription = component.openNull(rsCheck.Tables(0).Rows(0).Item("Description"), False)
            strTemplateID = component.openNull(rsCheck.Tables(0).Rows(0).Item("TemplateID"), False)
            ' The stored Guestbook flag becomes the checked attribute that insCheckbox writes into
            ' the checkbox.
            If component.openBoolean(rsCheck.Tables(0).Rows(0).Item("Guestbook")) Then
                strGuestbook = " checked=""checked"""
            Else
                strGuestbook = ""
            End If
        End If

        rsCheck.Dispose()

        ' Only active templates are offered. If none are active, the whole form is replaced by
        ' error 202, so no site can be created.
        rsCheck = control.ExecuteSQL(1, "SELECT TemplateID,TemplateName,AccessKeys FROM UPagesTemplates WHERE Active='1' ORDER BY TemplateName")

        If rsCheck.Tables(0).Rows.Count = 0 Then
            sTable.Send(component.Error_Show(202))
        Else
            ' START opens the client-side Verify script and END closes it. The field checks and
            ' custom field checks in between go into that one function, which the Save button
            ' calls.
            sTable.Send(component.Verify_Form("frmCreateSite", "SiteName", "Site Name", "String", "START", "", "", "Verify", False, "1"))
            sTable.Send(component.Verify_Form("frmCreateSite", "Description", "Description", "String", "", "", "", "Verify", False, "1"))
            sTable.Send(component.Verify_Form_Custom("frmCreateSite", GetModuleID))
            sTable.Send(component.Verify_Form("frmCreateSite", "", "", "", "END", "", "", "Verify", False, "1"))

            rsTemplates = New DataSet
            ' Image-type custom fields for module 107, whose PortalIDs contain |0|, decide where
            ' the form posts. When any exist, it goes to upload.aspx with hidden UploadDirectory,
            ' PageName and NoResize values. Otherwise it posts straight to userpages.aspx with
            ' SaveSite.
            rsTemplates = control.ExecuteSQL(1, "SELECT * FROM CustomFields WHERE ModuleIDs LIKE '%|107|%' AND PortalIDs LIKE '%|0|%' AND AnswerType='Image' ORDER BY Weight,FieldName")

            If rsTemplates.Tables(0).Rows.Count = 0 Then
                sTable.Send(component.startFieldset("userpages.aspx?DoAction=SaveSite", strTitle, "CreateSite", True, False))
            Else
                sTable.Send(component.startFieldset("upload.aspx?DoAction=SaveSite", strTitle, "CreateSite", True, True))
                sTable.Send(component.insHidden("UploadDirectory", "ImageDir"))
                sTable.Send(component.insHidden("PageName", "userpages.aspx"))
                sTable.Send(component.insHidden("NoResize", "True"))
            End If

            rsTemplates.Dispose()

            sTable.Send(component.makeLabel("Web Site URL", True))
            ' Shows the same /members/<username> address used by the directory's Visit link.
            sTable.Send(component.GetMasterDomain & "/members/" & component.Session_User_Name & "<br/>")
            sTable.Send(component.makeLabel("Site Name", True))
            sTable.Send(component.insTextbox("SiteName", "250", "100", strSiteName) & "<br/>")
            sTable.Send(component.makeLabel("Description", True))
            sTable.Send(component.insTextarea("Description", "250", "60", strDescription) & "<br/>")
            sTable.Send(component.makeLabel("Select Template", True))
            sTable.Send("<select name=""TemplateID"" style=""width:250px"" class=""Dropdown"">")

            ' Each active template is listed only if its AccessKeys pass CompareKeys. The one
            ' matching the stored TemplateID is preselected, and for a new site nothing is
            ' preselected.
            For Each rRow As DataRow In rsCheck.Tables(0).Rows
                If component.CompareKeys(component.openNull(rRow.Item("AccessKeys"), False), True) Then
                    sTable.Send("<option value=""" & component.openNull(rRow("TemplateID"), False) & """" & IIf(strTemplateID = component.openNull(rRow("TemplateID"), False), " selected=""selected""", "") & ">" & component.openNull(rRow("TemplateName"), False) & "</option>")
                End If
            Next

            sTable.Send("</select><br/>")

            ' The site password field is offered only to members holding the UPagesPassword key.
            ' This stored password is what USR_Load_User_Page compares when a visitor logs in.
            If (component.CompareKeys(component.Security("UPagesPassword"), True)) Then
                sTable.Send(component.makeLabel("Site Password", False))
                sTable.Send(component.insPassword("Password", "250", "20", strPassword) & "<br/>")
            End If

            sTable.Send(component.makeLabel("Enable the Guestbook?", False))
            sTable.Send(component.insCheckbox("Guestbook", "1", strGuestbook) & "<br/>")

            ' Site-level custom field inputs use module 107, with the session user ID as both
            ' record key and owner. This matches the keys used when the answers are saved.
            sTable.Send(component.Custom_Fields_User_List("frmCreateSite", 107, component.Session_User_ID, component.Session_User_ID))

            sTable.Send("<div class=""fieldsetButton"">" & component.InsButton("Save", "javascript:Verify()") & "</div>")
            sTable.Send(component.endFieldset)
        End If

        rsCheck.Dispose()

        '// Return Data
        USR_UPages_Site_Modify = sTable.HTMLsource

    End Function

    Public Function USR_UPages_Page_Modify() As String

        ' Add-or-edit screen for one of the member's pages. It also handles the SavePage post,
        ' which can create the member's site row on its first pass.
        Dim sTable As New StringBlock
        Dim fsSO As New FileSystemObject
        Dim rsCheck, rsTemplates As DataSet
        Dim strTitle, strPageName, strPageTitle, strPageText, strTemplateID, strLastID As String

        strTitle = ""
        strPageName = ""
        strPageText = ""
        strPageTitle = ""
        strTemplateID = ""
        strLastID = ""

        ' Login is required before any page or folder work, because ownership checks all use the
        ' session user.
        component.RequireLogin("2", True)

        rsCheck = New DataSet

        If (component.Request("DoAction") = "SavePage") Then

            ' SiteName and Description arrive through the first-save form of
            ' USR_UPages_Site_Modify and the hidden fields this form echoes. When both are
            ' present, the site row is written with DateCreated, zero Visits and the posted
            ' Guestbook value. The member folder is then deleted and recreated, so any files
            ' already in it are removed before this page's stub is written.
            If (component.Request("SiteName") <> "" And component.Request("Description") <> "") Then
                component.UpdateRecord("SiteName,Password,Description,TemplateID,Guestbook", "UPagesSites", "UserID", component.Session_User_ID, "UserID|%|PortalID|$$|" & component.Session_User_ID & "|%|" & component.intPortalID, "SiteID|%|Visits|%|DateCreated|$$|" & modIdentity.GetIdentity & "|%|0|%|" & component.Format_Date(Date.Now, 2))
                If fsSO.FolderExists(component.GetDirValue("MemberDir") & component.Session_User_Name) Then
                    fsSO.DeleteFolder(component.GetDirValue("MemberDir") & component.Session_User_Name)
                    fsSO.CreateFolder(component.GetDirValue("MemberDir") & component.Session_User_Name)
                Else
                    fsSO.CreateFolder(component.GetDirValue("MemberDir") & component.Session_User_Name)
                End If
                fsSO = Nothing
            End If

            ' The page row is keyed by PageID and the session UserID. PageName is stored through
            ' USR_UPages_Get_PageName, so the database name matches the stub file name, the menu
            ' links and the delete path.
            component.UpdateRecord("PageTitle,PageText,TemplateID", "UPagesPages", "PageID,UserID", component.Request("PageID") & "," & component.Session_User_ID, "UserID|%|PageName|$$|" & component.Session_User_ID & "|%|" & USR_UPages_Get_PageName(component.Request("PageName")), "PageID|$$|" & modIdentity.GetIdentity)

            ' An edited page keeps its posted PageID. For a new page, the first row of this
            ' member's pages ordered by PageID descending is taken as the page just added.
            If component.Request("PageID") <> "" Then
                strLastID = component.Request("PageID")
            Else
                rsCheck = control.ExecuteSQL(1, "SELECT PageID FROM UPagesPages WHERE UserID='" & component.Session_User_ID & "' ORDER BY PageID DESC")
                If (rsCheck.Tables(0).Rows.Count > 0) Then
                    strLastID = component.openNull(rsCheck.Tables(0).Rows(0).Item("PageID"), False)
                End If
                rsCheck.Dispose()
            End If

            ' Page-level custom field answers are stored under GetModuleID with the page ID as
            ' record key. USR_UPages_Replace_Functions reads them back with that same page ID.
            component.Custom_Fields_Answers_Save(GetModuleID, strLastID, component.Session_User_ID)

            ' The raw PageName is passed on and normalised inside USR_UPages_Save_Page. The stub
            ' is only written if it does not exist yet.
            USR_UPages_Save_Page(component.Request("PageName"), component.Request("PageTitle"))

            ' The guestbook is set up here too, so a guestbook ticked on the first site save still
            ' gets its page row and stub.
            If (Val(component.Request("Guestbook")) > 0) Then

                If Not fsSO.FileExists(component.GetDirValue("MemberDir") & component.Session_User_Name & "\guestbook.aspx") Then
                    component.UpdateRecord("", "UPagesPages", "PageID,UserID", component.Request("PageID") & "," & component.Session_User_ID, "UserID|%|PageName|%|PageTitle|$$|" & component.Session_User_ID & "|%|guestbook|%|Guestbook", "PageID|$$|" & modIdentity.GetIdentity)
                End If

                fsSO = Nothing
                USR_UPages_Save_Page("Guestbook", component.LangText("Guestbook"))

            End If

            component.Redirect("userpages.aspx?DoAction=PageSaved")

        End If

        ' The page is looked up by PageID and the session user together. A PageID that belongs to
        ' another member finds nothing and opens the Add form instead.
        rsCheck = control.ExecuteSQL(1, "SELECT * FROM UPagesPages WHERE PageID='" & component.FixWord(component.Request("PageID")) & "' AND UserID='" & component.Session_User_ID & "'")

        If rsCheck.Tables(0).Rows.Count = 0 Then

            strTitle = "Add a Web Page"

            ' When default.aspx is missing from the member folder, the new page is forced to the
            ' name default. The first page therefore becomes the folder's default page.
            If Not fsSO.FileExists(component.GetDirValue("MemberDir") & component.Session_User_Name & "\default.aspx") Then
                strPageName = "default"
            End If

            fsSO = Nothing

            ' A new page starts with the site's template preselected.
            rsTemplates = control.ExecuteSQL(1, "SELECT TemplateID FROM UPagesSites WHERE UserID='" & component.FixWord(component.Session_User_ID) & "'")

            If rsTemplates.Tables(0).Rows.Count > 0 Then
                strTemplateID = component.openNull(rsTemplates.Tables(0).Rows(0).Item("TemplateID"), False)
            End If

            rsTemplates.Dispose()

        Else

            strTitle = "Edit Web Page"
            strPageName = component.openNull(rsCheck.Tables(0).Rows(0).Item("PageName"), False)
            strPageTitle = component.openNull(rsCheck.Tables(0).Rows(0).Item("PageTitle"), False)
            strPageText = component.openNull(rsCheck.Tables(0).Rows(0).Item("PageText"), False)
            strTemplateID = component.openNull(rsCheck.Tables(0).Rows(0).Item("TemplateID"), False)

        End If

        rsCheck.Dispose()

        rsCheck = control.ExecuteSQL(1, "SELECT TemplateID,TemplateName,AccessKeys FROM UPagesTemplates WHERE Active='1' ORDER BY TemplateName")

        If rsCheck.Tables(0).Rows.Count = 0 Then

            sTable.Send(component.Error_Show(202))

        Else

            sTable.Send(component.Verify_Form("frmCreatePage", "PageName", "Page Name", "String", "START", "", "", "Verify", False, "1"))
            sTable.Send(component.Verify_Form("frmCreatePage", "PageTitle", "Page Title", "String", "", "", "", "Verify", False, "1"))
            sTable.Send(component.Verify_Form("frmCreatePage", "PageText", "Page Text", "WYSIWYG", "", "", "", "Verify", False, "1"))
            sTable.Send(component.Verify_Form_Custom("frmCreatePage", GetModuleID))
            sTable.Send(component.Verify_Form("frmCreatePage", "", "", "", "END", "", "", "Verify", False, "1"))

            sTable.Send(component.startFieldset("userpages.aspx?DoAction=SavePage", strTitle, "CreatePage", True, False))

            ' Site values from the request are carried in hidden fields so that SavePage still
            ' sees them after the first-save hand-off.
            sTable.Send(component.insHidden("SiteName", component.Request("SiteName")))
            sTable.Send(component.insHidden("Password", component.Request("Password")))
            sTable.Send(component.insHidden("Description", component.Request("Description")))
            sTable.Send(component.insHidden("PageID", component.Request("PageID")))
            sTable.Send(component.insHidden("Guestbook", component.Request("Guestbook")))

            ' The name can only be typed when it is empty. Existing pages and a forced default
            ' page keep their name, because the stub's file name was derived from it.
            If (strPageName = "") Then
                sTable.Send(component.makeLabel("Page Name", True))
                sTable.Send(component.insTextbox("PageName", "250", "100", strPageName) & "<br/>")
            Else
                sTable.Send(component.insHidden("PageName", strPageName))
            End If

            ' Per-page template choice appears only when the UPagesTemplate setting is Yes.
            ' Otherwise the posted TemplateID is passed through unchanged.
            If (component.Setup(GetModuleID, "UPagesTemplate") = "Yes") Then
                sTable.Send(component.makeLabel("Template", True))
                sTable.Send("<select name=""TemplateID"" style=""width:250px"" class=""Dropdown"">")
                For Each rRow As DataRow In rsCheck.Tables(0).Rows
                    If component.CompareKeys(component.openNull(rRow.Item("AccessKeys"), False), True) Then
                        sTable.Send("<option value=""" & component.openNull(rRow("TemplateID"), False) & """" & IIf(strTemplateID = component.openNull(rRow("TemplateID"), False), " selected=""selected""", "") & ">" & component.openNull(rRow("TemplateName"), False) & "</option>")
                    End If
                Next
                sTable.Send("</select><br/>")
            Else
                sTable.Send(component.insHidden("TemplateID", component.Request("TemplateID")))
            End If

            sTable.Send(component.makeLabel("Page Title", True))
            sTable.Send(component.insTextbox("PageTitle", "250", "100", strPageTitle) & "<br/>")
            ' The final WYSIWYG argument is True only for members holding the UPagesPayPal key.
            sTable.Send(component.insWYSIWYG("PageText", "540", "300", "CreatePage", strPageText, False, "?UserAction=Members", "1", False, False, IIf(component.CompareKeys(component.Security("UPagesPayPal"), True), True, False)) & "<br/>")

            ' Page-level custom fields are shown under GetModuleID, keyed by the request PageID,
            ' which is empty for a new page.
            sTable.Send(component.Custom_Fields_User_List("frmCreatePage", GetModuleID, component.Request("PageID"), component.Session_User_ID))

            sTable.Send(component.FieldsetButtons("javascript:Verify()", True, "Save Page"))
            sTable.Send(component.endFieldset)

        End If

        rsCheck.Dispose()

        '// Return Data
        USR_UPages_Page_Modify = sTable.HTMLsource

    End Function

    Public Sub USR_UPages_Save_Page(ByVal strPageName As String, ByVal strPageTitle As String)

        ' Writes the stub .aspx for one page into the session member's folder, creating the folder
        ' first if needed. An existing file is left as it is, so a changed title never reaches an
        ' existing stub's title tag. Page content needs no rewrite, because the stub loads it at
        ' request time through USR_Load_User_Page.
        Dim fsSO As New FileSystemObject
        Dim txsStream As TextStream

        If Not fsSO.FolderExists(component.GetDirValue("MemberDir") & component.Session_User_Name) Then
            fsSO.CreateFolder(component.GetDirValue("MemberDir") & component.Session_User_Name)
        End If

        If Not fsSO.FileExists(component.GetDirValue("MemberDir") & component.Session_User_Name & "\" & USR_UPages_Get_PageName(strPageName) & ".aspx") Then
            txsStream = New TextStream
            ' ForWriting with create set to True makes the file, and the whole stub from
            ' USR_UPages_Page_ASPX is written in a single WriteLine.
            txsStream = fsSO.OpenTextFile(component.GetDirValue("MemberDir") & component.Session_User_Name & "\" & USR_UPages_Get_PageName(strPageName) & ".aspx", IOMode.ForWriting, True)
            txsStream.WriteLine(USR_UPages_Page_ASPX(strPageName, strPageTitle))
            txsStream.Close()
        End If

        fsSO = Nothing
        txsStream = Nothing

    End Sub

    Public Function USR_UPages_Replace_Functions(ByVal strHTMLCode As String, ByRef intUserID As String, ByRef strPageName As String, Optional ByVal strGuestbook As String = "") As String
		' Fills the [[...]] tokens of a template for owner intUserID and page strPageName. Text in
		' strGuestbook is appended after the page text. With On Error Resume Next, a failing
		' statement is skipped, and the string built so far is still returned.
		On Error Resume Next
		Dim strRT, strPageID As String
        Dim strHTMLTemplate, strData As String
        Dim rTable As DataSet

        ' Substitution runs in a fixed order on one growing string: user tokens, then site name,
        ' then page text and title, then menus, then custom fields. Because [[PAGETEXT]] is filled
        ' before the menu and custom steps, [[MENUH]], [[MENUV]] or [[CUSTOMn]] typed into page
        ' text are replaced too. [[UserID]], [[Username]], [[UserPortalID]] and [[SITENAME]]
        ' inside page text stay as typed.
        strRT = strHTMLCode
        strData = ""
        strPageID = ""

        'User
        strRT = Replace(strRT, "[[UserID]]", intUserID)
        ' The username is looked up from the owner's ID, not taken from the session, so visitors
        ' see the owner's name.
        strRT = Replace(strRT, "[[Username]]", component.UserIDRead(intUserID))

        rTable = New DataSet

        ' Each lookup runs only when its token appears, tested with InStr in text-compare mode. A
        ' template without a given token costs no query for it.
        If (InStr(strRT, "[[UserPortalID]]", CompareMethod.Text) > 0) Then
            rTable = control.ExecuteSQL(1, "SELECT PortalID FROM Members WHERE UserID='" & component.FixWord(intUserID) & "'")
            If rTable.Tables(0).Rows.Count > 0 Then
                strRT = Replace(strRT, "[[UserPortalID]]", component.openNull(rTable.Tables(0).Rows(0).Item("PortalID"), False))
            End If
            rTable.Dispose()
        End If

        If (InStr(strRT, "[[SITENAME]]", CompareMethod.Text) > 0) Then
            rTable = control.ExecuteSQL(1, "SELECT SiteName FROM UPagesSites WHERE UserID='" & component.FixWord(intUserID) & "'")
            If rTable.Tables(0).Rows.Count > 0 Then
                strRT = Replace(strRT, "[[SITENAME]]", component.openNull(rTable.Tables(0).Rows(0).Item("SiteName"), False))
            End If
            rTable.Dispose()
        End If

        'Pages
        If (InStr(strRT, "[[PAGETEXT]]", CompareMethod.Text) > 0 Or InStr(strRT, "[[PAGETITLE]]", CompareMethod.Text) > 0) Then

            ' The page row is found by the owner and the normalised page name. The guestbook text
            ' is appended after the stored page text, which is how entries and the sign form
            ' appear below the owner's words. If no row matches, both tokens stay in the output as
            ' written.
            rTable = control.ExecuteSQL(1, "SELECT * FROM UPagesPages WHERE UserID='" & component.FixWord(intUserID) & "' AND PageName='" & component.FixWord(USR_UPages_Get_PageName(strPageName)) & "'")

            If rTable.Tables(0).Rows.Count > 0 Then
                strPageID = component.openNull(rTable.Tables(0).Rows(0).Item("PageID"), False)
                strRT = Replace(strRT, "[[PAGETEXT]]", component.openNull(rTable.Tables(0).Rows(0).Item("PageText"), False) & strGuestbook)
                strRT = Replace(strRT, "[[PAGETITLE]]", component.openNull(rTable.Tables(0).Rows(0).Item("PageTitle"), False))
            End If

            rTable.Dispose()
        End If

        'Templates
        If (InStr(strRT, "[[MENUH]]", CompareMethod.Text) > 0) Then

            strHTMLTemplate = ""

            ' Horizontal menu: a leading bar, then each page link followed by a space and a bar.
            ' Pages Home and About give "| <Home link> |<About link> |". No pages leaves the token
            ' replaced by an empty string.
            rTable = control.ExecuteSQL(1, "SELECT PageName,PageTitle FROM UPagesPages WHERE UserID='" & component.FixWord(intUserID) & "' ORDER BY Weight,PageName")

            If rTable.Tables(0).Rows.Count > 0 Then
                strHTMLTemplate &= "| "
                For Each rRow As DataRow In rTable.Tables(0).Rows
                    strHTMLTemplate &= component.insHref(USR_UPages_Get_PageName(component.openNull(rRow("PageName"), False)) & ".aspx", component.openNull(rRow("PageTitle"), False)) & " |"
                Next
            End If

            rTable.Dispose()
            strRT = Replace(strRT, "[[MENUH]]", strHTMLTemplate)

        End If

        'Templates
        If (InStr(strRT, "[[MENUV]]", CompareMethod.Text) > 0) Then

            strHTMLTemplate = ""

            ' Vertical menu: the same links in the same Weight, PageName order, each followed by a
            ' line break.
            rTable = control.ExecuteSQL(1, "SELECT PageName,PageTitle FROM UPagesPages WHERE UserID='" & component.FixWord(intUserID) & "' ORDER BY Weight,PageName")

            If rTable.Tables(0).Rows.Count > 0 Then
                For Each rRow As DataRow In rTable.Tables(0).Rows
                    strHTMLTemplate &= component.insHref(USR_UPages_Get_PageName(component.openNull(rRow("PageName"), False)) & ".aspx", component.openNull(rRow("PageTitle"), False)) & "<br/>"
                Next
            End If

            rTable.Dispose()
            strRT = Replace(strRT, "[[MENUV]]", strHTMLTemplate)

        End If

        'User Pages Custom Profile
        If (InStr(strRT, "[[CUSTOM", CompareMethod.Text) > 0) Then

            ' Page-level fields under GetModuleID come first. Image answers are read with the
            ' owner's ID. Other answers are read with strPageID, which stays empty unless
            ' [[PAGETEXT]] or [[PAGETITLE]] matched a page row above.
            rTable = control.ExecuteSQL(1, "SELECT * FROM CustomFields WHERE ModuleIDs LIKE '%|" & GetModuleID & "|%' AND PortalIDs LIKE '%|" & component.intPortalID & "|%' ORDER BY Weight,FieldName")

            If (rTable.Tables(0).Rows.Count > 0) Then

                For Each rRow As DataRow In rTable.Tables(0).Rows

                    If component.openNull(rRow("AnswerType"), False) = "Image" Then
                        ' An image answer becomes an img tag pointing into ImageDir. An empty
                        ' answer replaces the token with nothing.
                        strRT = Replace(strRT, "[[CUSTOM" & component.openNull(rRow("FieldID"), False) & "]]", IIf(component.Custom_Fields_Read(component.openNull(rRow("FieldID"), False), intUserID, GetModuleID, intUserID) <> "", "<img src=""" & component.GetDirValue("ImageDir", True) & component.Custom_Fields_Read(component.openNull(rRow("FieldID"), False), intUserID, GetModuleID, intUserID) & """>", ""))
                    Else
                        strRT = Replace(strRT, "[[CUSTOM" & component.openNull(rRow("FieldID"), False) & "]]", component.Custom_Fields_Read(component.openNull(rRow("FieldID"), False), intUserID, GetModuleID, strPageID))
                    End If

                Next

            End If

            rTable.Dispose()

            ' Site-level fields under module 107 are all read with the owner's ID. Page-level
            ' fields were replaced first, so a field linked to both modules shows its module 7
            ' value.
            rTable = control.ExecuteSQL(1, "SELECT * FROM CustomFields WHERE ModuleIDs LIKE '%|107|%' AND PortalIDs LIKE '%|" & component.intPortalID & "|%' ORDER BY Weight,FieldName")

            If (rTable.Tables(0).Rows.Count > 0) Then

                For Each rRow2 As DataRow In rTable.Tables(0).Rows

                    If component.openNull(rRow2("AnswerType"), False) = "Image" Then
                        strRT = Replace(strRT, "[[CUSTOM" & component.openNull(rRow2("FieldID"), False) & "]]", IIf(component.Custom_Fields_Read(component.openNull(rRow2("FieldID"), False), intUserID, 107, intUserID) <> "", "<img src=""" & component.GetDirValue("ImageDir", True) & component.Custom_Fields_Read(component.openNull(rRow2("FieldID"), False), intUserID, 107, intUserID) & """>", ""))
                    Else
                        strRT = Replace(strRT, "[[CUSTOM" & component.openNull(rRow2("FieldID"), False) & "]]", component.Custom_Fields_Read(component.openNull(rRow2("FieldID"), False), intUserID, 107, intUserID))
                    End If

                Next

            End If

            rTable.Dispose()

        End If

        USR_UPages_Replace_Functions = strRT

    End Function

    Public Function USR_UPages_Page_ASPX(ByVal strPageName As String, ByVal strPageTitle As String) As String

        ' Generates the source of a member page stub. It is a bare XHTML shell with one Literal
        ' control, whose Page_Load fills the Literal with USR_Load_User_Page's output and whose
        ' Page_Error writes the error through sendError.
        Dim strCode As String = ""

        strCode &= "<%@ Page Language=""vb"" validateRequest=""false"" aspcompat=""true"" %>" & vbCrLf
        strCode &= "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf
        strCode &= "<html xmlns=""http://www.w3.org/1999/xhtml"" xml:lang=""en"">" & vbCrLf
        strCode &= "<head>" & vbCrLf
        ' The title is HTML-encoded once, when the stub is generated, and stays fixed in the file
        ' afterwards.
        strCode &= "<title>" & clsEncoding.HTMLEncode(strPageTitle) & "</title>" & vbCrLf
        strCode &= "</head>" & vbCrLf
        strCode &= "<body>" & vbCrLf
        strCode &= "<asp:Literal id=""lblcontent"" Runat=""server""></asp:Literal>" & vbCrLf
        strCode &= "</body>" & vbCrLf
        strCode &= "</html>" & vbCrLf & vbCrLf
        strCode &= "<script runat=""server"">" & vbCrLf
        ' Must equal this class's GetModuleID, because the stub declares the same number in its
        ' own script block.
        strCode &= "Const GetModuleID As Long = 7" & vbCrLf
        strCode &= "Dim component As New JalveTec.clsFunctions" & vbCrLf & vbCrLf

        strCode &= "Sub Page_Load(ByVal Sender As Object, ByVal e As EventArgs)" & vbCrLf
        strCode &= "Dim cModule As New JalveTec.clsUserPages" & vbCrLf
        ' The owner's ID (the session user at generation time) and the normalised page name are
        ' written into the stub as string literals. A stub therefore always renders its owner's
        ' page, whoever requests it.
        strCode &= "lblcontent.Text += cModule.USR_Load_User_Page(""" & component.Session_User_ID & """, """ & USR_UPages_Get_PageName(strPageName) & """)" & vbCrLf
        strCode &= "End Sub" & vbCrLf

        ' Unhandled errors in the stub are written to the response through sendError and then
        ' cleared, so they are not passed on to ASP.NET's error handling.
        strCode &= "Sub Page_Error(ByVal Sender As Object, ByVal e As EventArgs)" & vbCrLf
        strCode &= "Dim objErr As Exception = Server.GetLastError().GetBaseException()" & vbCrLf
        strCode &= "Dim masterContent As Label = CType(Master.FindControl(""idModuleContent""), Label)" & vbCrLf
        strCode &= "HttpContext.Current.Response.Write(component.sendError(objErr.Message.ToString()))" & vbCrLf
        strCode &= "Server.ClearError()" & vbCrLf
        strCode &= "End Sub" & vbCrLf

        strCode &= "</script>" & vbCrLf

        USR_UPages_Page_ASPX = strCode

    End Function

    Public Function USR_UPages_Get_PageName(ByVal strPageName As String) As String
        ' Spaces become underscores before ReplaceSpecial runs, so "My Page" enters ReplaceSpecial
        ' as "My_Page". Every file name, stored PageName, menu link and delete path goes through
        ' this function, so they keep matching each other.
        USR_UPages_Get_PageName = component.ReplaceSpecial(Replace(strPageName, " ", "_"))
    End Function

    Public Function USR_UPages_Page_Manage() As String

        ' Lists the member's pages with order, edit and delete controls, after first handling a
        ' DeletePage post. A member with no pages is redirected to the Add Page form.
        Dim iCurrentPage, sTableRow, iStartRec, iEndRec, iRecPerAPage, iTotalPages, iTotalRecs, iEndCounter, iCounter As Integer
        Dim rsCheck As DataSet
        Dim fsSO As New FileSystemObject
        Dim sTable As New StringBlock

        iCurrentPage = 0
        iStartRec = 0
        iRecPerAPage = 0
        iTotalPages = 0
        iTotalRecs = 0
        iEndCounter = 0
        iCounter = 0

        component.RequireLogin("2", True)

        ' Files are found by the normalised PageName from the request, and the row is found by
        ' PageID. The Del link below supplies both values.
        If (component.Request("DoAction") = "DeletePage") Then

            If fsSO.FileExists(component.GetDirValue("MemberDir") & component.Session_User_Name & "\" & USR_UPages_Get_PageName(component.Request("PageName")) & ".aspx") Then
                fsSO.DeleteFile(component.GetDirValue("MemberDir") & component.Session_User_Name & "\" & USR_UPages_Get_PageName(component.Request("PageName")) & ".aspx")
            End If
            If fsSO.FileExists(component.GetDirValue("MemberDir") & component.Session_User_Name & "\" & USR_UPages_Get_PageName(component.Request("PageName")) & ".aspx.vb") Then
                fsSO.DeleteFile(component.GetDirValue("MemberDir") & component.Session_User_Name & "\" & USR_UPages_Get_PageName(component.Request("PageName")) & ".aspx.vb")
            End If

            fsSO = Nothing

            ' The delete is limited to the session user, so another member's PageID removes
            ' nothing.
            control.ExecuteSQL(0, "DELETE FROM UPagesPages WHERE PageID='" & component.FixWord(component.Request("PageID")) & "' AND UserID='" & component.Session_User_ID & "'")

        End If

        rsCheck = New DataSet
        ' Listed by Weight then PageTitle. The menus in USR_UPages_Replace_Functions sort by
        ' Weight then PageName.
        rsCheck = control.ExecuteSQL(1, "SELECT * FROM UPagesPages WHERE UserID='" & component.Session_User_ID & "' ORDER BY Weight,PageTitle")

        If (rsCheck.Tables(0).Rows.Count > 0) Then

            iTotalRecs = rsCheck.Tables(0).Rows.Count

            sTable.Send(component.startTable(GetModuleID))
            sTable.Send(component.drawTitleBar("Manage Pages", "5"))
            sTable.Send(component.startRow(0, "", ""))
            sTable.Send(component.drawColumn(1, 0, "Page Name", True, "", 0, "", "", "", "", True))
            sTable.Send(component.drawColumn(2, 0, "Page Title", True, "", 0, "", "", "", "", True))
            sTable.Send(component.drawColumn(3, 0, "Order", True, "", 0, "", "", "", "", True))
            sTable.Send(component.drawColumn(4, 0, "Edit", True, "", 0, "", "", "", "", True))
            sTable.Send(component.drawColumn(5, 0, "Del", True, "", 0, "", "", "", "", True))
            sTable.Send(component.endRow)

            iCurrentPage = Val(component.Request("Page"))
            ' Same paging arithmetic as USR_UPages_Main: with RecPerAPage 10, page 2 covers row
            ' indexes 10 through 19.
            iRecPerAPage = Val(component.Setup(992, "RecPerAPage")) - 1
            iTotalRecs = rsCheck.Tables(0).Rows.Count
            iTotalPages = If(iRecPerAPage > 0, iTotalRecs / iRecPerAPage, 0)

            If (iTotalRecs Mod 20) <> 0 Then iTotalPages = iTotalPages

            If iCurrentPage <= 1 Then
                iStartRec = 0
                iCurrentPage = 1
            Else
                iStartRec = (iCurrentPage * iRecPerAPage) - iRecPerAPage + iCurrentPage - 1
            End If

            iEndRec = iStartRec + iRecPerAPage

            If iTotalRecs < iEndRec Then iEndRec = iTotalRecs - 1

            ' sTableRow starts at 1 and is raised before each row, so the first data row is row 2.
            ' The position given to insWeight, (iStartRec + sTableRow) - 1, is then 1-based: the
            ' first row on page 1 gets 0 + 2 - 1 = 1.
            sTableRow = 1

            For iCounter = iStartRec To iEndRec
                If rsCheck.Tables(0).Rows.Count = iCounter Then Exit For
                sTableRow = sTableRow + 1
                sTable.Send(component.startRow(0, "", ""))
                ' The link points at the stub's public address, built from the normalised page
                ' name, and opens in a new window.
                sTable.Send(component.drawColumn(1, sTableRow, component.insHref(component.GetMasterDomain & "/members/" & component.Session_User_Name & "/" & USR_UPages_Get_PageName(component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("PageName"), False)) & ".aspx", USR_UPages_Get_PageName(component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("PageName"), False)), "_blank"), False, "", 0, "", "", "", "", True))
                sTable.Send(component.drawColumn(2, sTableRow, component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("PageTitle"), False), False, "", 0, "", "", "", "", True))
                sTable.Send(component.drawColumn(3, sTableRow, component.insWeight(iTotalRecs, (iStartRec + sTableRow) - 1, "userpages.aspx?PageID=" & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("PageID"), False) & "&", "UpdateWeight"), False, "", 0, "", "", "", "", True))
                sTable.Send(component.drawColumn(4, sTableRow, component.InsButton("Edit", "userpages.aspx?DoAction=ModifyPage&PageID=" & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("PageID"), False), ""), False, "", 0, "", "", "", "", True))
                ' The Del link asks for confirmation in the browser, then requests DeletePage with
                ' both the PageID and the normalised name that the delete branch above needs.
                sTable.Send(component.drawColumn(5, sTableRow, component.InsButton("Del", "javascript:if(confirm(unescape('" & component.LangText("Are you sure you want to delete this page") & "'))) document.location.href='userpages.aspx?DoAction=DeletePage&PageID=" & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("PageID"), False) & "&PageName=" & USR_UPages_Get_PageName(component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("PageName"), False)) & "'; else return false;"), False, "", 0, "", "", "", "", True))
                sTable.Send(component.endRow)
            Next

            sTable.Send(component.endTable)

            sTable.Send(component.PageList(iTotalRecs, iRecPerAPage, iCurrentPage, "userpages.aspx?DoAction=ManagePages&", ""))
        Else

            ' With no pages left, the member is sent straight to the Add Page form.
            component.Redirect("userpages.aspx?DoAction=ModifyPage")

        End If

        rsCheck.Dispose()

        sTable.Send("<p align=""center"">[ " & component.insHref("userpages.aspx?DoAction=ModifyPage", "Add a Page", "", True) & " ]</p>")

        '// Return Data
        USR_UPages_Page_Manage = sTable.HTMLsource

    End Function

    Public Function USR_Load_User_Page(ByRef intUserID As String, ByRef strPageName As String) As String
		' Runtime entry point called from each generated stub. It handles the site password login
		' and guestbook posts, records the visit, and picks the template. It then fills tokens
		' through USR_UPages_Replace_Functions and finally through clsReplace. With On Error
		' Resume Next, a failing statement is skipped and the page text built so far is still
		' returned.
		On Error Resume Next
		Dim rReplace As New clsReplace
        Dim rTable, rTable2 As DataSet
        Dim strPageCode, strPageText, strHTMLCode, strGuestbook As String

        strPageCode = ""
        strPageText = ""
        strHTMLCode = ""

        rTable = New DataSet

        ' A posted Login is checked against the owner's site password. A match is remembered in
        ' the session for the gate checks below.
        If component.Request("DoAction") = "Login" Then
            rTable = control.ExecuteSQL(1, "SELECT Password FROM UPagesSites WHERE UserID='" & component.FixWord(intUserID) & "'")
            If rTable.Tables(0).Rows.Count > 0 Then
                If component.Request("Password") = component.openNull(rTable.Tables(0).Rows(0).Item("Password"), False) Then
                    ' The session has a single UPagePassword slot, so unlocking one member's site
                    ' replaces whatever was remembered for another.
                    HttpContext.Current.Session("UPagePassword") = component.Request("Password")
                End If
            End If
            rTable.Dispose()
            rTable = Nothing
        End If

        ' Activity text for this view, with the master-domain address of the owner's folder.
        strGuestbook = component.LangText("[[Username]] had a visitor to their personal page") & vbCrLf
        strGuestbook &= component.LangText("URL: ~~" & component.GetMasterDomain & "/members/" & component.UserIDRead(intUserID) & "/~~") & vbCrLf

        component.Activity_Write("VIEWUSERPAGE", strGuestbook, GetModuleID)

        ' Visits rises on every request that reaches this point, including login and
        ' guestbook-entry posts.
        control.ExecuteSQL(0, "UPDATE UPagesSites SET Visits=Visits+1 WHERE UserID='" & component.FixWord(intUserID) & "'")

        ' These script includes head every response, including the early return for a guestbook
        ' post.
        strPageCode &= "<script src=""/scripts/other/ajax.js"" type=""text/javascript"" language=""JavaScript""></script>" & vbCrLf
        strPageCode &= "<script src=""/scripts/other/popup.js"" type=""text/javascript"" language=""JavaScript""></script>" & vbCrLf
        strPageCode &= "<script src=""/scripts/other/main.js"" type=""text/javascript"" language=""JavaScript""></script>" & vbCrLf
        strPageCode &= "<script src=""/scripts/other/charts.js"" type=""text/javascript"" language=""JavaScript""></script>" & vbCrLf

        ' A guestbook post is saved by USR_UPages_Guestbook_Save, which redirects. Only the script
        ' includes are returned here.
        If component.Request("DoAction") = "SaveEntry" Then
            USR_UPages_Guestbook_Save()
            USR_Load_User_Page = strPageCode
            Exit Function
        End If

        ' The guestbook page needs an active template, a site with Guestbook set to 1, and a page
        ' row named guestbook. Without all three, the request falls through to the ordinary page
        ' path below.
        If LCase(strPageName) = "guestbook" Then

            rTable2 = New DataSet

            rTable2 = control.ExecuteSQL(1, "SELECT T.HTMLCode,S.Password FROM UPagesTemplates AS T,UPagesPages AS P,UPagesSites AS S WHERE T.Active='1' AND S.Guestbook=1 AND S.TemplateID=T.TemplateID AND P.UserID=S.UserID AND P.UserID='" & component.FixWord(intUserID) & "' AND P.PageName='guestbook'")

            If rTable2.Tables(0).Rows.Count > 0 Then
                ' When the site has a password that the session has not matched, the login form
                ' takes the place of [[PAGETEXT]] in the template.
                If (component.openNull(rTable2.Tables(0).Rows(0).Item("Password"), False) <> "" And HttpContext.Current.Session("UPagePassword") <> component.openNull(rTable2.Tables(0).Rows(0).Item("Password"), False)) Then
                    strPageCode &= USR_Load_Login(component.openNull(rTable2.Tables(0).Rows(0).Item("HTMLCode"), False), intUserID, strPageName)
                Else
                    strPageCode &= component.openNull(rTable2.Tables(0).Rows(0).Item("HTMLCode"), False)
                End If
                ' The entries and sign form are filled in first, then clsReplace processes the
                ' result. This branch returns before the AffiliateID step.
                strPageCode = USR_UPages_Guestbook_Load(strPageCode, intUserID)
                strPageCode = rReplace.Replace_Functions(strPageCode, GetModuleID, HttpContext.Current.Request.ServerVariables("SERVER_NAME"))
                USR_Load_User_Page = strPageCode
                Exit Function
            End If

            rTable2.Dispose()

        End If

        ' The page's template comes from the site's active template, joined by owner and exact
        ' page name.
        rTable = control.ExecuteSQL(1, "SELECT T.HTMLCode,S.Password,P.TemplateID FROM UPagesTemplates AS T,UPagesPages AS P,UPagesSites AS S WHERE T.Active='1' AND S.TemplateID=T.TemplateID AND P.UserID=S.UserID AND P.UserID='" & component.FixWord(intUserID) & "' AND P.PageName='" & component.FixWord(strPageName) & "'")

        ' No row means the page name is unknown or the site's template is inactive. A plain
        ' title-and-text layout with a note is then rendered through the same token filler.
        If rTable.Tables(0).Rows.Count = 0 Then
            strPageText = USR_UPages_Replace_Functions("<h1>[[PAGETITLE]]</h1><p>[[PAGETEXT]]</p><p><b>" & component.LangText("Note:") & "</b> " & component.LangText("The template that this web page is using is currently not active.") & "</p>", intUserID, strPageName)
        Else
            strHTMLCode = component.openNull(rTable.Tables(0).Rows(0).Item("HTMLCode"), False)
            ' A page-level TemplateID overrides the site template only when the UPagesTemplate
            ' setting is Yes. The override lookup does not filter on Active.
            If component.openNull(rTable.Tables(0).Rows(0).Item("TemplateID"), False) <> "" And component.Setup(GetModuleID, "UPagesTemplate") = "Yes" Then
                rTable2 = control.ExecuteSQL(1, "SELECT HTMLCode FROM UPagesTemplates WHERE TemplateID='" & component.FixWord(component.openNull(rTable.Tables(0).Rows(0).Item("TemplateID"), False)) & "'")
                If rTable2.Tables(0).Rows.Count > 0 Then
                    strHTMLCode = component.openNull(rTable2.Tables(0).Rows(0).Item("HTMLCode"), False)
                End If
                rTable2.Dispose()
            End If
            ' Password gate: USR_Load_Login puts the login form where [[PAGETEXT]] was, so the
            ' page text stays hidden while [[PAGETITLE]] is still filled.
            If (component.openNull(rTable.Tables(0).Rows(0).Item("Password"), False) <> "" And HttpContext.Current.Session("UPagePassword") <> component.openNull(rTable.Tables(0).Rows(0).Item("Password"), False)) Then
                strPageCode &= USR_Load_Login(strHTMLCode, intUserID, strPageName)
            Else
                strPageCode &= strHTMLCode
            End If
            strPageCode = USR_UPages_Replace_Functions(strPageCode, intUserID, strPageName, "")
        End If

        rTable.Dispose()

        ' AffiliateID is read from the owner's record, and only when the token is present.
        If (InStr(strPageCode, "[[AffiliateID]]", CompareMethod.Text) > 0) Then
            strPageCode = Replace(strPageCode, "[[AffiliateID]]", component.GetUserInformation("AffiliateID", intUserID))
        End If

        ' clsReplace runs last, after every [[...]] token handled in this class has been filled.
        strPageCode = rReplace.Replace_Functions(strPageCode, GetModuleID, HttpContext.Current.Request.ServerVariables("SERVER_NAME"))

        '// Return Data
        USR_Load_User_Page = strPageCode

    End Function

    Public Function USR_Load_Login(ByVal sText As String, ByVal sUserID As String, ByVal sPageName As String) As String

        ' Puts a password form in place of [[PAGETEXT]] in the given template. The rest of the
        ' template is kept, so menus and title still render.
        Dim strHTMLCode As String
        Dim sTable As New StringBlock

        strHTMLCode = ""

        ' The form posts back to the same page's stub with DoAction set to Login, so
        ' USR_Load_User_Page checks the password on the next request.
        strHTMLCode = component.startForm(sPageName & ".aspx", "frmLogin", "post")
        strHTMLCode &= component.insHidden("DoAction", "Login")
        strHTMLCode &= "<p align=""center"">" & component.LangText("Password required to view this page:") & " " & component.insPassword("Password", "100", "20", "") & " " & component.InsButton("Login", "javascript:document.frmLogin.submit()") & "</p>"
        strHTMLCode &= component.endForm

        sTable.Send(Replace(sText, "[[PAGETEXT]]", strHTMLCode))

        '// Return Data
        USR_Load_Login = sTable.HTMLsource

    End Function

    Public Sub USR_UPages_Save_Weight()

        ' Moves one page to NewWeight and renumbers the rest. First, every other page is numbered
        ' 1, 2, 3 and so on in Weight, PageName order. Then the moved page gets NewWeight.
        ' Finally, every other page at or above NewWeight is renumbered, continuing after the
        ' first pass. For example, with A=1, B=2, C=3 and C moved to 1: the first pass sets A=1,
        ' B=2; C becomes 1; then A becomes 3 and B becomes 4, giving the order C, A, B.
        Dim rsUpdate As DataSet
        Dim strSQL As String
        Dim intWeight As Long

        intWeight = 0
        strSQL = ""

        rsUpdate = New DataSet

        ' The page being moved is left out of the first pass, so its old weight is not counted in
        ' the numbering.
        strSQL = "SELECT PageID,Weight FROM UPagesPages WHERE PageID <> '" & component.FixWord(component.Request("PageID")) & "' AND UserID='" & component.Session_User_ID & "' ORDER BY Weight, PageName"
        rsUpdate = control.ExecuteSQL(1, strSQL)

        If (rsUpdate.Tables(0).Rows.Count > 0) Then
            For Each rRow As DataRow In rsUpdate.Tables(0).Rows
                intWeight = intWeight + 1
                control.ExecuteSQL(1, "UPDATE UPagesPages SET Weight='" & intWeight & "' WHERE PageID='" & component.openNull(rRow.Item("PageID"), True) & "' AND UserID='" & component.Session_User_ID & "'")
            Next
        End If

        rsUpdate.Dispose()

        control.ExecuteSQL(1, "UPDATE UPagesPages SET Weight='" & component.FixWord(component.Request("NewWeight")) & "' WHERE PageID='" & component.FixWord(component.Request("PageID")) & "' AND UserID='" & component.Session_User_ID & "'")

        ' Counting continues from the first pass's last number, so pages pushed down end up above
        ' every weight given out before.
        strSQL = "SELECT PageID,Weight FROM UPagesPages WHERE PageID <> '" & component.FixWord(component.Request("PageID")) & "' AND Weight >= '" & component.FixWord(component.Request("NewWeight")) & "' AND UserID='" & component.Session_User_ID & "' ORDER BY Weight, PageName"

        rsUpdate = control.ExecuteSQL(1, strSQL)

        If (rsUpdate.Tables(0).Rows.Count > 0) Then
            For Each rRow2 As DataRow In rsUpdate.Tables(0).Rows
                intWeight = intWeight + 1
                control.ExecuteSQL(1, "UPDATE UPagesPages SET Weight='" & intWeight & "' WHERE PageID='" & component.openNull(rRow2.Item("PageID"), True) & "' AND UserID='" & component.Session_User_ID & "'")
            Next
        End If

        rsUpdate.Dispose()

    End Sub
    '// Web User Pages Functions End

    '// Guestbook Functions Begin
    Public Function USR_UPages_Guestbook_Load(ByVal strPageText As String, ByVal intUserID As String) As String

        ' Builds the guestbook part of a member's guestbook page: a client-side check script, the
        ' newest entries first in pages, page links, and the sign form with a verification image.
        ' The whole block is handed to USR_UPages_Replace_Functions as the text appended after
        ' [[PAGETEXT]] of the guestbook page.
        Dim iCurrentPage, sTableRow, iStartRec, iEndRec, iRecPerAPage, iTotalPages, iTotalRecs, iEndCounter, iCounter As Integer
        Dim rsCheck As DataSet
        Dim rVer As New clsVerification
        Dim sTable As New StringBlock
        Dim randomNumber As String

        iCurrentPage = 0
        sTableRow = 0
        iStartRec = 0
        iRecPerAPage = 0
        iTotalPages = 0
        iTotalRecs = 0
        iEndCounter = 0
        iCounter = 0

        ' A fresh six-character code is stored in the session on every render.
        ' USR_UPages_Guestbook_Save compares the posted rndNumber against it.
        randomNumber = rVer.generateVCode(6)
        HttpContext.Current.Session("vcode") = randomNumber

        sTable.Send(component.Verify_Form("frmGuestbook", "Message", "Message", "String", "START", "", "", "Verify", False, "1"))
        ' These lines go into the Verify script between START and END. They add a message when the
        ' validation code box is empty.
        sTable.Send("if(document.frmGuestbook.rndNumber.value != ''){}else")
        sTable.Send("{atext = atext + '" & component.LangText("Validation Code is incorrect") & "\n';}")
        sTable.Send(component.Verify_Form("frmGuestbook", "", "", "", "END", "", "", "Verify", False, "1"))

        rsCheck = New DataSet
        rsCheck = control.ExecuteSQL(1, "SELECT * FROM UPagesGuestbook WHERE UserID='" & component.FixWord(intUserID) & "' ORDER BY DatePosted DESC")

        iCurrentPage = Val(component.Request("Page"))

        iRecPerAPage = Val(component.Setup(992, "RecPerAPage")) - 1
        iTotalRecs = rsCheck.Tables(0).Rows.Count

        ' This method counts pages by rounding up: with RecPerAPage 10 (offset 9) and 25 entries,
        ' 25 \ 10 = 2, and the remainder 5 adds a third page.
        iTotalPages = If(iRecPerAPage >= 0, iTotalRecs \ (iRecPerAPage + 1), iTotalRecs)

        If iRecPerAPage >= 0 AndAlso (iTotalRecs Mod (iRecPerAPage + 1)) <> 0 Then
            iTotalPages = iTotalPages + 1
        End If

        If iCurrentPage <= 1 Then
            iStartRec = 0
            iCurrentPage = 1
        Else
            ' Same start formula as the other listings: with offset 9, page 3 starts at entry
            ' index 20.
            iStartRec = (iCurrentPage * iRecPerAPage) - iRecPerAPage + iCurrentPage - 1
        End If

        iEndRec = iStartRec + iRecPerAPage

        If iTotalRecs < iEndRec Then
            iEndRec = iTotalRecs - 1
        End If

        If (rsCheck.Tables(0).Rows.Count > 0) Then

            For iCounter = iStartRec To iEndRec

                If rsCheck.Tables(0).Rows.Count = iCounter Then Exit For

                iEndCounter = iEndCounter + 1

                sTable.Send("<table width=""90%"" align=""center"" class=""Table"">")
                sTable.Send("<tr class=""TableHeader"">")
                sTable.Send("<td><b>" & component.LangText("Email Address") & "</b> " & component.insHref("mailto:" & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("EmailAddress"), False), component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("EmailAddress"), False)) & "</a></td>")
                sTable.Send("<td><b>" & IIf(component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("SiteURL"), False) <> "", component.LangText("Site URL") & "</b> " & component.insHref(component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("SiteURL"), False), component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("SiteURL"), False), "_blank"), "") & "</td>")
                sTable.Send("</tr><tr class=""TableBody1"">")
                sTable.Send("<td colspan=""2"">" & Replace(clsEncoding.HTMLEncode(component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("Message"), False)), vbLf, "<br/>") & "</td>")
                sTable.Send("</tr><tr class=""TableBody1"">")
                sTable.Send("<td colspan=""2"" align=""right""><b>" & component.LangText("Date Posted") & "</b> " & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("DatePosted"), False) & "</td>")
                sTable.Send("</tr></table><br/>")

            Next

        End If

        rsCheck.Dispose()

        ' The links are shown once there are more entries than the offset, so with RecPerAPage 10,
        ' ten entries already produce a single-page link list. They point at guestbook.aspx in the
        ' current folder.
        If iTotalRecs > iRecPerAPage Then
            sTable.Send("<p align=""center"">" & component.LangText("Pages") & " [")
            For iCurrentPage = 1 To iTotalPages
                If iCurrentPage = Val(component.Request("Page")) Then
                    sTable.Send(" <b>" & iCurrentPage & "</b> ")
                Else
                    sTable.Send(" " & component.insHref("guestbook.aspx?Page=" & iCurrentPage, iCurrentPage) & " ")
                End If
            Next
            sTable.Send("]</p>")
        End If

        ' The form posts to the member's own guestbook stub with SaveEntry. The hidden UserID
        ' tells the save step whose guestbook receives the entry.
        sTable.Send("<form action=""guestbook.aspx?DoAction=SaveEntry"" name=""frmGuestbook"" method=""post"">")
        sTable.Send(component.insHidden("UserID", intUserID))
        sTable.Send("<table align=""center"" class=""Table"">")
        sTable.Send("<tr class=""TableHeader"">")
        sTable.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Sign the Guestbook") & "</b></td>")
        sTable.Send("</tr><tr class=""TableBody"">")
        sTable.Send("<td width=""80""><b>" & component.LangText("Email Address") & "</b></td>")
        ' The email box is prefilled from the signed-in visitor's own record.
        sTable.Send("<td width=""80"">" & component.insTextbox("EmailAddress", "250", "100", component.GetUserInformation("EmailAddress")) & "</td>")
        sTable.Send("</tr><tr class=""TableBody"">")
        sTable.Send("<td width=""80"" valign=""top""><b>" & component.LangText("Message") & "</b></td>")
        sTable.Send("<td>" & component.insTextarea("Message", "250", "80", "") & "</td>")
        sTable.Send("</tr><tr class=""TableBody"">")
        sTable.Send("<td valign=""top"">" & component.LangText("Validation Code") & "</td>")
        sTable.Send("<td valign=""top"">" & component.insImage("/signup.aspx?DoAction=Verification", "Verification Image", "", "", True) & "<br/>")
        sTable.Send(component.LangText("Please enter validation code below:") & "<br/>")
        sTable.Send(component.insTextbox("rndNumber", "180", "11", "") & "</td>")
        sTable.Send("</tr><tr class=""TableBody"">")
        sTable.Send("<td colspan=""2"" align=""center"">" & component.InsButton("Sign Guestbook", "javascript:Verify()") & "</td>")
        sTable.Send("</tr></table>")
        sTable.Send(component.endForm)

        '// Return Data
        USR_UPages_Guestbook_Load = USR_UPages_Replace_Functions(strPageText, intUserID, "guestbook", sTable.HTMLsource)

    End Function

    Public Sub USR_UPages_Guestbook_Save()

        ' Stores a posted guestbook entry when the posted code matches the session's verification
        ' code, then redirects back to guestbook.aspx. A mismatch redirects to the error page.
        Dim strURL As String = ""

        ' Both values must match and be non-empty, so a missing session code or an empty box never
        ' passes.
        If (CStr(HttpContext.Current.Session("vcode")) = component.Request("rndNumber") And (HttpContext.Current.Session("vcode") <> "") And (component.Request("rndNumber") <> "")) Then
            strURL = component.Request("URL")
            If strURL = "http://" Then strURL = ""
            ' strURL is cleared here, so every inserted entry has an empty SiteURL.
            strURL = ""
            ' Each value is passed through FixWord before it goes into the statement, and the
            ' entry ID comes from modIdentity.GetIdentity.
            control.ExecuteSQL(0, "INSERT INTO UPagesGuestbook (EntryID, UserID, EmailAddress, DatePosted, SiteURL, Message) VALUES ('" & modIdentity.GetIdentity & "','" & component.FixWord(component.Request("UserID")) & "', '" & component.FixWord(component.Request("EmailAddress")) & "', '" & component.Format_Date(Date.Now, 6) & "', '" & component.FixWord(strURL) & "', '" & component.FixWord(component.Request("Message")) & "')")
            ' Clearing the session code makes a resubmission with the same code fail the non-empty
            ' check above.
            HttpContext.Current.Session("vcode") = ""
            component.Redirect("guestbook.aspx")
        Else
            component.Redirect("error.aspx?ErrorID=19519195")
        End If

    End Sub

    Public Function USR_UPages_Guestbook_Manage() As String

        ' Owner's list of guestbook entries, oldest first, with checkboxes and a Delete entries
        ' filter action. It handles a DeleteEntry post first.
        Dim iCurrentPage, sTableRow, iStartRec, iEndRec, iRecPerAPage, iTotalPages, iTotalRecs, iEndCounter, iCounter As Integer
        Dim strLink, strPath, strSQL As String
        Dim strEntryNames() As String = Nothing
        Dim arrContent, arrData As ArrayList
        Dim rsCheck As DataSet
        Dim sTable As New StringBlock

        strPath = ""
        iCurrentPage = 0
        iStartRec = 0
        iRecPerAPage = 0
        iTotalPages = 0
        iTotalRecs = 0
        iEndCounter = 0
        iCounter = 0

        arrContent = New ArrayList
        arrData = New ArrayList

        ' EntryID holds the ticked checkbox values joined by commas. Each delete is limited to the
        ' session user, so foreign IDs remove nothing.
        If component.Request("DoAction") = "DeleteEntry" Then
            strEntryNames = Split(component.Request("EntryID"), ",")
            For iCounter = 0 To UBound(strEntryNames)
                control.ExecuteSQL(0, "DELETE FROM UPagesGuestbook WHERE EntryID='" & component.FixWord(strEntryNames(iCounter)) & "' AND UserID='" & component.Session_User_ID & "'")
            Next
        End If

        rsCheck = New DataSet

        strSQL = "SELECT * FROM UPagesGuestbook WHERE UserID='" & component.Session_User_ID & "' ORDER BY DatePosted"

        rsCheck = control.ExecuteSQL(1, strSQL)

        If (rsCheck.Tables(0).Rows.Count > 0) Then

            sTable.Send(component.startForm("userpages.aspx", "frmGuestbook", "post"))

            arrContent.Add("Delete entries") : arrData.Add("DeleteEntry")

            sTable.Send(component.drawFilterTable(arrContent, arrData, "frmGuestbook", False, "DoAction"))

            sTable.Send(component.startTable(GetModuleID))
            sTable.Send(component.drawTitleBar("Manage Agents", "3"))
            sTable.Send(component.startRow(0, "", ""))
            sTable.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True))
            sTable.Send(component.drawColumn(2, 0, "Message", True, "", 0, "", "", "", "", True))
            sTable.Send(component.drawColumn(3, 0, "Date Posted", True, "", 0, "", "", "", "", True))
            sTable.Send(component.endRow)

            iCurrentPage = Val(component.Request("Page"))
            iRecPerAPage = Val(component.Setup(992, "RecPerAPage")) - 1
            iTotalRecs = rsCheck.Tables(0).Rows.Count
            iTotalPages = If(iRecPerAPage > 0, iTotalRecs / iRecPerAPage, 0)

            If (iTotalRecs Mod 20) <> 0 Then iTotalPages = iTotalPages

            If iCurrentPage <= 1 Then
                iStartRec = 0
                iCurrentPage = 1
            Else
                iStartRec = (iCurrentPage * iRecPerAPage) - iRecPerAPage + iCurrentPage - 1
            End If

            iEndRec = iStartRec + iRecPerAPage

            If iTotalRecs < iEndRec Then
                iEndRec = iTotalRecs - 1
            End If

            ' iEndCounter starts at 1 and is raised before each row, so data rows are numbered
            ' from 2, the same way as in USR_UPages_Page_Manage.
            iEndCounter = 1

            For iCounter = iStartRec To iEndRec

                If rsCheck.Tables(0).Rows.Count = iCounter Then Exit For

                iEndCounter = iEndCounter + 1
                ' Clicking a message or date opens that entry's edit form.
                strLink = "userpages.aspx?DoAction=EditEntry&EntryID=" & component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("EntryID"), False)

                sTable.Send(component.startRow(iEndCounter, "", ""))
                sTable.Send(component.drawColumn(1, iEndCounter, component.insCheckbox("EntryID", component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("EntryID"), False), "", "", ""), False, "", 0, "", "", "", "", True))
                sTable.Send(component.drawColumn(2, iEndCounter, clsEncoding.HTMLEncode(component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("Message"), False)), False, "", 0, strLink, "", "", "", True))
                sTable.Send(component.drawColumn(3, iEndCounter, component.openNull(rsCheck.Tables(0).Rows(iCounter).Item("DatePosted"), False), False, "", 0, strLink, "", "", "", True))
                sTable.Send(component.endRow)

            Next

            sTable.Send(component.endTable)
            sTable.Send(component.endForm)

            sTable.Send(component.PageList(iTotalRecs, iRecPerAPage, iCurrentPage, "userpages.aspx?DoAction=ManageGuestbook&", ""))

        End If

        rsCheck.Dispose()

        USR_UPages_Guestbook_Manage = sTable.HTMLsource

    End Function

    Public Function USR_UPages_Guestbook_Modify() As String

        ' Owner's editor for one guestbook entry. A posted SaveEntry updates it and returns to the
        ' list.
        Dim rsCheck As DataSet
        Dim sTable As New StringBlock
        Dim strTable, strWhere, strValues, strExtra As String

        ' The key pair EntryID,UserID is filled with the posted EntryID and the session user, so
        ' only the member's own entry can match.
        If (component.Request("DoAction") = "SaveEntry") Then
            strTable = "EmailAddress,SiteURL,Message"
            strWhere = component.Request("EntryID") & "," & component.Session_User_ID
            strValues = component.Session_User_ID
            strExtra = ""
            component.UpdateRecord(strTable, "UPagesGuestbook", "EntryID,UserID", strWhere, strValues, strExtra)
            component.Redirect("userpages.aspx?DoAction=ManageGuestbook")
        End If

        sTable.Send(component.Verify_Form("frmGuestbook", "EmailAddress", "Email Address", "Email", "START", "", "", "Verify", False, "1"))
        sTable.Send(component.Verify_Form("frmGuestbook", "SiteURL", "Site URL", "Url", "", "", "", "Verify", False, "1"))
        sTable.Send(component.Verify_Form("frmGuestbook", "Message", "Message", "String", "END", "", "", "Verify", False, "1"))

        ' The form appears only when the entry belongs to the session user. Otherwise only the
        ' check script is returned.
        rsCheck = control.ExecuteSQL(1, "SELECT * FROM UPagesGuestbook WHERE EntryID='" & component.FixWord(component.Request("EntryID")) & "' AND UserID='" & component.Session_User_ID & "'")

        If rsCheck.Tables(0).Rows.Count > 0 Then

            sTable.Send(component.startForm("userpages.aspx?DoAction=SaveEntry&PortalID=" & component.intPortalID, "frmGuestbook", "post"))

            sTable.Send(component.insHidden("EntryID", component.Request("EntryID")))

            sTable.Send("<table align=""center"" class=""Table"">")
            sTable.Send("<tr class=""TableTitle"">")
            sTable.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Edit Guestbook Entry") & "</b></td>")
            sTable.Send("</tr><tr class=""TableBody1"">")
            sTable.Send("<td width=""100""><b>" & component.LangText("Email Address") & "</b></td>")
            sTable.Send("<td>" & component.insTextbox("EmailAddress", "200", "100", component.openNull(rsCheck.Tables(0).Rows(0).Item("EmailAddress"), False)) & "</td>")
            sTable.Send("</tr><tr class=""TableBody1"">")
            sTable.Send("<td width=""100""><b>" & component.LangText("Site URL") & "</b></td>")
            sTable.Send("<td>" & component.insTextbox("SiteURL", "200", "250", component.openNull(rsCheck.Tables(0).Rows(0).Item("SiteURL"), False)) & "</td>")
            sTable.Send("</tr><tr class=""TableBody1"">")
            sTable.Send("<td width=""100"" valign=""top""><b>" & component.LangText("Message") & "</b></td>")
            sTable.Send("<td>" & component.insTextarea("Message", "200", "100", component.openNull(rsCheck.Tables(0).Rows(0).Item("Message"), False)) & "</td>")
            sTable.Send("</tr><tr class=""TableBody1"">")

            sTable.Send("<td colspan=""2"" align=""center"">")
            sTable.Send(component.InsButton("Cancel", "javascript:history.back(1)", "") & " ")
            sTable.Send(component.InsButton("Save", "javascript:Verify()", "") & "</td>")

            sTable.Send("</tr></table>")
            sTable.Send(component.endForm)

        End If

        rsCheck.Dispose()

        '// Return Data
        USR_UPages_Guestbook_Modify = sTable.HTMLsource

    End Function

    '// Guestbook Functions End

    '// Administration Functions
    Public Function ADM_UPages_Users_Manage() As String

        ' Admin list of every member site, linked to the edit screen and with a Delete users
        ' filter action. The query has no portal condition, so sites from all portals are listed.
        Dim sTableRow As Integer
        Dim strLink As String
        Dim arrContent, arrData As ArrayList
        Dim rsCheck As DataSet
        Dim sTable As New StringBlock

        sTableRow = 0
        strLink = ""

        arrContent = New ArrayList
        arrData = New ArrayList

        rsCheck = New DataSet
        rsCheck = control.ExecuteSQL(1, "SELECT M.UserName,U.Description,M.UserID " & _
            "FROM UPagesSites AS U, Members AS M " & _
            "WHERE U.UserID=M.UserID " & _
            "ORDER BY M.Username")

        If rsCheck.Tables(0).Rows.Count = 0 Then

            sTable.Send("<p class=""errorMsg"">" & component.LangText("Currently are not any users signed up for the user pages.") & "</p>")

        Else

            ' The form posts to the admin page, where the chosen filter action arrives as DoAction
            ' together with the ticked UserID values.
            sTable.Send(component.startForm("/cwadmin/admuserpages.aspx?PortalID=" & component.intPortalID, "frmUsers", "post"))

            arrContent.Add("Delete users") : arrData.Add("DeleteUsers")

            sTable.Send(component.drawFilterTable(arrContent, arrData, "frmUsers", False, "DoAction"))

            sTable.Send(component.startTable(GetModuleID))
            sTable.Send(component.drawTitleBar("Manage User Sites", "4"))
            sTable.Send(component.startRow(0, "", ""))
            sTable.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True))
            sTable.Send(component.drawColumn(2, 0, "Username", True, "", 0, "", "", "", "", True))
            sTable.Send(component.drawColumn(3, 0, "Description", True, "", 0, "", "", "", "", True))
            sTable.Send(component.endRow)

            For Each rRow As DataRow In rsCheck.Tables(0).Rows
                sTableRow = sTableRow + 1
                strLink = "/cwadmin/admuserpages.aspx?DoAction=ModifyUser&UserID=" & component.openNull(rRow("UserID"), False) & "&PortalID=" & component.intPortalID
                sTable.Send(component.startRow(sTableRow, "", ""))
                sTable.Send(component.drawColumn(1, sTableRow, component.insCheckbox("UserID", component.openNull(rRow("UserID"), False), "", "", ""), False, "", 0, "", "", "", "", True))
                sTable.Send(component.drawColumn(2, sTableRow, component.openNull(rRow("Username"), False), False, "", 0, strLink, "", "", "", True))
                sTable.Send(component.drawColumn(3, sTableRow, clsEncoding.HTMLEncode(component.openNull(rRow("Description"), False)), False, "", 0, strLink, "", "", "", True))
                sTable.Send(component.endRow)
            Next

            sTable.Send(component.endTable)
            sTable.Send(component.endForm)

        End If

        rsCheck.Dispose()

        '// Return Data
        ADM_UPages_Users_Manage = sTable.HTMLsource

    End Function

    Public Function ADM_UPages_Templates() As String

        ' Admin list of all templates, with delete checkboxes, edit links and an Active link in
        ' each row.
        Dim sTableRow As Integer
        Dim strLink As String
        Dim arrContent, arrData As ArrayList
        Dim rsCheck As DataSet
        Dim sTable As New StringBlock

        sTableRow = 0
        strLink = ""

        arrContent = New ArrayList
        arrData = New ArrayList

        rsCheck = New DataSet
        rsCheck = control.ExecuteSQL(1, "SELECT * FROM UPagesTemplates ORDER BY TemplateName")

        If rsCheck.Tables(0).Rows.Count = 0 Then

            sTable.Send("<p class=""errorMsg"">" & component.LangText("Currently are not any templates.") & "</p>")

        Else

            sTable.Send(component.startForm("/cwadmin/admuserpages.aspx?PortalID=" & component.intPortalID, "frmUsers", "post"))

            arrContent.Add("Delete templates") : arrData.Add("DeleteTemplates")

            sTable.Send(component.drawFilterTable(arrContent, arrData, "frmUsers", False, "DoAction"))

            sTable.Send(component.startTable(GetModuleID))
            sTable.Send(component.drawTitleBar("Manage Templates", "4"))
            sTable.Send(component.startRow(0, "", ""))
            sTable.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True))
            sTable.Send(component.drawColumn(2, 0, "Template Name", True, "", 0, "", "", "", "", True))
            sTable.Send(component.drawColumn(3, 0, "Active", True, "", 0, "", "", "", "", True))
            sTable.Send(component.endRow)

            For Each rRow As DataRow In rsCheck.Tables(0).Rows
                sTableRow = sTableRow + 1
                strLink = "/cwadmin/admuserpages.aspx?DoAction=ModifyTemplate&TemplateID=" & component.openNull(rRow("TemplateID"), False) & "&PortalID=" & component.intPortalID
                sTable.Send(component.startRow(sTableRow, "", ""))
                sTable.Send(component.drawColumn(1, sTableRow, component.insCheckbox("TemplateID", component.openNull(rRow("TemplateID"), False), "", "", ""), False, "", 0, "", "", "", "", True))
                sTable.Send(component.drawColumn(2, sTableRow, component.openNull(rRow("TemplateName"), False), False, "", 0, strLink, "", "", "", True))
                ' The Active link passes the value shown in the row, and
                ' ADM_UPages_Template_Active switches the flag based on that value.
                sTable.Send(component.drawColumn(3, sTableRow, component.insHref("/cwadmin/admuserpages.aspx?DoAction=SetActive&Active=" & component.openNull(rRow("Active"), False) & "&TemplateID=" & component.openNull(rRow("TemplateID"), False), component.openNull(rRow("Active"), False)), False, "", 0, strLink, "", "", "", True))
                sTable.Send(component.endRow)
            Next

            sTable.Send(component.endTable)
            sTable.Send(component.endForm)

        End If

        rsCheck.Dispose()

        '// Return Data
        ADM_UPages_Templates = sTable.HTMLsource

    End Function

    Public Function ADM_UPages_Template_Modify() As String

        ' Admin add-or-edit form for a template: name, access keys and HTML, followed by a legend
        ' of the tokens USR_UPages_Replace_Functions fills. SaveTemplate stores the form and
        ' returns the template list.
        Dim sTable As New StringBlock
        Dim rTable, rTable2 As DataSet
        Dim strTitle, strTemplateName, strHTMLCode, strAccessKeys As String
        Dim lKeyCount As Long

        strTitle = ""
        strTemplateName = ""
        strAccessKeys = ""
        strHTMLCode = ""
        lKeyCount = 0

        If (component.Request("DoAction") = "SaveTemplate") Then

            ' Saving always sets Active to 1, and AccessKeys comes from the Sel1 selection.
            component.UpdateRecord("TemplateName,HTMLCode", "UPagesTemplates", "TemplateID", component.Request("TemplateID"), "Active|%|AccessKeys|$$|1|%|" & component.Request("Sel1"), "TemplateID|$$|" & modIdentity.GetIdentity)

            ADM_UPages_Template_Modify = ADM_UPages_Templates()
            Exit Function

        End If

        rTable = New DataSet
        rTable = control.ExecuteSQL(1, "SELECT * FROM UPagesTemplates WHERE TemplateID='" & component.FixWord(component.Request("TemplateID")) & "'")

        If (rTable.Tables(0).Rows.Count = 0) Then
            strTitle = "Add Template"
            rTable2 = New DataSet
            ' A new template starts with every access key selected, stored as bar-wrapped IDs
            ' joined by commas. Keys 3 and 5 give "|3|,|5|".
            rTable2 = control.ExecuteSQL(1, "SELECT ID FROM AccessKeys ORDER BY KeyName")

            For Each rRow As DataRow In rTable2.Tables(0).Rows
                lKeyCount = lKeyCount + 1
                If lKeyCount = 1 Then
                    strAccessKeys = strAccessKeys & "|" & component.openNull(rRow.Item("ID"), False) & "|"
                Else
                    strAccessKeys = strAccessKeys & ",|" & component.openNull(rRow.Item("ID"), False) & "|"
                End If
            Next

            rTable2.Dispose()

        Else

            strTitle = "Edit Template"
            strTemplateName = component.openNull(rTable.Tables(0).Rows(0).Item("TemplateName"), False)
            strHTMLCode = component.openNull(rTable.Tables(0).Rows(0).Item("HTMLCode"), False)
            strAccessKeys = component.openNull(rTable.Tables(0).Rows(0).Item("AccessKeys"), False)

        End If

        rTable.Dispose()

        sTable.Send(component.Verify_Form("frmUser", "TemplateName", "Template Name", "String", "START", "", "", "Verify", False, "1"))
        ' The Sel1 check uses GatherIDs on SelItems1 inside the same Verify script.
        sTable.Send(component.Verify_Form("frmUser", "Sel1", "", "", "", "SelItems1", "GatherIDs", "Verify", False, "1"))
        sTable.Send(component.Verify_Form("frmUser", "HTMLCode", "HTML Code", "WYSIWYG", "END", "", "", "Verify", False, "1"))

        sTable.Send(component.startFieldset("/cwadmin/admuserpages.aspx?DoAction=SaveTemplate&PortalID=" & component.intPortalID, strTitle, "User", True, False))

        sTable.Send(component.insHidden("TemplateID", component.Request("TemplateID")))
        sTable.Send(component.makeLabel("Template Name", False) & "</b></td>")
        sTable.Send(component.insTextbox("TemplateName", "200", "100", strTemplateName) & "<br/>")

        sTable.Send(component.makeLabel("Keys to use this template on their site.", False, True, True, True))
        sTable.Send(component.GetAccessKeyList("1", strAccessKeys, "frmUser", False))

        sTable.Send(component.insWYSIWYG("HTMLCode", "540", "300", "User", strHTMLCode, True, , "1") & "<br/>")
        sTable.Send("<b>" & component.LangText("Legend") & ":</b> " & component.LangText("Insert the following functions to automatically populate dynamic content.") & "<br/>")
        sTable.Send("<b>[[PAGETEXT]]</b> - " & component.LangText("Dynamically populates the page text that was entered into the HTML editor when creating a new web page.") & " <b>" & component.LangText("(REQUIRED)") & "</b><br/>")
        sTable.Send("<b>[[UserID]]</b> - " & component.LangText("Insert the Primary Key for the user that created the page. (GUID)") & "<br/>")
        sTable.Send("<b>[[Username]]</b> - " & component.LangText("Insert username of the user that created this page.") & "<br/>")
        sTable.Send("<b>[[SITENAME]]</b> - " & component.LangText("Insert the web site name.") & "<br/>")
        sTable.Send("<b>[[PAGETITLE]]</b> - " & component.LangText("Dynamically populates the title of the web page.") & "<br/>")
        sTable.Send("<b>[[MENUH]]</b> - " & component.LangText("Inserts the horizonal page menu with dynamic links.") & "<br/>")
        sTable.Send("<b>[[MENUV]]</b> - " & component.LangText("Inserts the vertical page menu with dynamic links.") & "<br/>")

        ' The legend lists [[CUSTOMn]] for every field linked to module 107 or 7 in this portal,
        ' the two sets USR_UPages_Replace_Functions substitutes.
        rTable = control.ExecuteSQL(1, "SELECT * FROM CustomFields WHERE (ModuleIDs LIKE '%|107|%' OR ModuleIDs LIKE '%|7|%') AND PortalIDs LIKE '%|" & component.intPortalID & "|%' ORDER BY Weight,FieldName")

        If (rTable.Tables(0).Rows.Count > 0) Then

            For Each rRow As DataRow In rTable.Tables(0).Rows
                sTable.Send("<b>[[CUSTOM" & component.openNull(rRow("FieldID"), False) & "]]</b> - " & component.LangText("Dynamically populates the ""~~" & component.openNull(rRow("FieldName"), False) & "~~"" field name.") & "<br/>")
            Next

        End If

        rTable.Dispose()

        sTable.Send(component.FieldsetButtons("javascript:Verify()", True))
        sTable.Send(component.endFieldset)

        '// Return Data
        ADM_UPages_Template_Modify = sTable.HTMLsource

    End Function

    Public Function ADM_UPages_Users_Modify() As String

        ' Admin editor for a member site's name and description, selected by the UserID in the
        ' request. SaveUser stores the values and returns the site list.
        Dim sTable As New StringBlock
        Dim rTable As DataSet
        Dim strSiteName, strDescription As String

        strSiteName = ""
        strDescription = ""

        If (component.Request("DoAction") = "SaveUser") Then
            ' Only SiteName and Description are written, with the key taken from the posted
            ' UserID.
            component.UpdateRecord("SiteName,Description", "UPagesSites", "UserID", component.Request("UserID"), "", "SiteID|$$|" & modIdentity.GetIdentity)
            ADM_UPages_Users_Modify = ADM_UPages_Users_Manage()
            Exit Function
        End If

        rTable = New DataSet

        rTable = control.ExecuteSQL(1, "SELECT * FROM UPagesSites WHERE UserID='" & component.FixWord(component.Request("UserID")) & "'")

        If rTable.Tables(0).Rows.Count > 0 Then
            strSiteName = component.openNull(rTable.Tables(0).Rows(0).Item("SiteName"), False)
            strDescription = component.openNull(rTable.Tables(0).Rows(0).Item("Description"), False)
        End If

        rTable.Dispose()

        sTable.Send(component.Verify_Form("frmUser", "SiteName", "Site Name", "String", "START", "", "", "Verify", False, "1"))
        sTable.Send(component.Verify_Form("frmUser", "Description", "Description", "String", "END", "", "", "Verify", False, "1"))

        sTable.Send(component.startFieldset("/cwadmin/admuserpages.aspx?DoAction=SaveUser&PortalID=" & component.intPortalID, "Edit User", "User", True, False))

        sTable.Send(component.insHidden("UserID", component.Request("UserID")))
        sTable.Send(component.makeLabel("Site Name", True))
        sTable.Send(component.insTextbox("SiteName", "200", "100", strSiteName) & "<br/>")
        sTable.Send(component.makeLabel("Description", True))
        sTable.Send(component.insTextarea("Description", "200", "60", strDescription) & "<br/>")

        sTable.Send(component.FieldsetButtons("javascript:Verify()", True))
        sTable.Send(component.endFieldset)

        '// Return Data
        ADM_UPages_Users_Modify = sTable.HTMLsource

    End Function

    Public Sub ADM_UPages_Template_Delete()

        ' Deletes every template whose ID is in the comma-separated TemplateID value. Sites still
        ' pointing at a deleted template fail the template join in USR_Load_User_Page and fall
        ' back to its plain layout.
        Dim arrItems() As String = Nothing
        Dim strSQL As String = ""
        Dim iCounter As Integer

        arrItems = Split(component.Request("TemplateID"), ",")

        For iCounter = 0 To UBound(arrItems)
            control.ExecuteSQL(0, "DELETE FROM UPagesTemplates WHERE TemplateID='" & component.FixWord(arrItems(iCounter)) & "'")
        Next

    End Sub

    Public Sub ADM_UPages_Users_Delete()

        ' Removes whole member sites. For each posted UserID it deletes the member folder, the
        ' site row, pages, guestbook entries, and custom field answers under both GetModuleID and
        ' 107.
        Dim arrItems() As String
        Dim iCounter As Integer
        Dim rsCheck As DataSet
        Dim fsSO As New FileSystemObject

        arrItems = Nothing

        ' Nothing is removed unless the current user holds the AdminAccess key.
        If Not component.CompareKeys(component.Security("AdminAccess"), True) Then Exit Sub

        arrItems = Split(component.Request("UserID"), ",")

        rsCheck = New DataSet

        For iCounter = 0 To UBound(arrItems)

            rsCheck = control.ExecuteSQL(1, "SELECT M.UserName FROM UPagesSites AS U, Members AS M WHERE U.UserID=M.UserID AND U.UserID='" & component.FixWord(arrItems(iCounter)) & "'")

            If (rsCheck.Tables(0).Rows.Count > 0) Then
                ' The folder is found by the member's username, matching the folder naming used
                ' when pages are saved.
                If fsSO.FolderExists(component.GetDirValue("MemberDir") & component.openNull(rsCheck.Tables(0).Rows(0).Item("Username"), False)) Then
                    fsSO.DeleteFolder(component.GetDirValue("MemberDir") & component.openNull(rsCheck.Tables(0).Rows(0).Item("Username"), False))
                End If
            End If

            rsCheck.Dispose()

            ' The rows are deleted even when no site row matched, so stray page and guestbook rows
            ' for that ID are cleared as well.
            control.ExecuteSQL(0, "DELETE FROM UPagesSites WHERE UserID='" & component.FixWord(arrItems(iCounter)) & "'")
            control.ExecuteSQL(0, "DELETE FROM UPagesPages WHERE UserID='" & component.FixWord(arrItems(iCounter)) & "'")
            control.ExecuteSQL(0, "DELETE FROM UPagesGuestbook WHERE UserID='" & component.FixWord(arrItems(iCounter)) & "'")
            control.ExecuteSQL(0, "DELETE FROM CustomFieldUsers WHERE UserID='" & component.FixWord(arrItems(iCounter)) & "' AND ModuleID='" & GetModuleID & "'")
            control.ExecuteSQL(0, "DELETE FROM CustomFieldUsers WHERE UserID='" & component.FixWord(arrItems(iCounter)) & "' AND ModuleID='107'")

        Next

    End Sub

    Public Sub ADM_UPages_Template_Active()

        ' Only the exact text True deactivates the template. Any other value, including empty,
        ' sets Active to 1.
        If component.Request("Active") = "True" Then
            control.ExecuteSQL(0, "UPDATE UPagesTemplates SET Active='0' WHERE TemplateID='" & component.FixWord(component.Request("TemplateID")) & "'")
        Else
            control.ExecuteSQL(0, "UPDATE UPagesTemplates SET Active='1' WHERE TemplateID='" & component.FixWord(component.Request("TemplateID")) & "'")
        End If

    End Sub

    '// Public Functions
    Public Function PUB_Newest_Sites(ByRef intTop As Long, ByVal fromHome As Boolean) As String

        ' Renders the newest member sites in the same boxed layout as USR_UPages_Main, using the
        ' query that Data_Table_Reader builds for intTop rows. When fromHome is set, a Read More
        ' link to the full directory follows the list.
        Dim sTable As New StringBlock
        Dim objComments As clsComments
        Dim rsCheck As DataSet
        Dim strRowClass, strRating As String
        Dim iCounter As Long

        strRowClass = ""
        strRating = ""
        objComments = New clsComments

        iCounter = 0

        rsCheck = New DataSet
        ' The SQL text comes from Data_Table_Reader. The columns read below (SiteID, Username,
        ' SiteName, Visits, Description) must be present in its result.
        rsCheck = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.UserPages, intTop))

        If (rsCheck.Tables(0).Rows.Count > 0) Then

            For Each rRow As DataRow In rsCheck.Tables(0).Rows

                iCounter = iCounter + 1

                ' iCounter is 1-based here, while USR_UPages_Main passes the 0-based row index to
                ' OffSetRows.
                If (component.OffSetRows(iCounter)) Then
                    strRowClass = "TableBody2"
                Else
                    strRowClass = "TableBody1"
                End If

                strRating = ""

                'Comments
                If (component.Setup(8, "CNRCEnable") = "Yes") Then
                    strRating &= component.InsButton("Add Comment", "comment.aspx?UniqueID=" & component.openNull(rRow("SiteID"), False) & "&ModuleID=" & GetModuleID, "comment.png", "", "", "width:130px")
                    strRating &= component.InsButton("View Comments", "comment.aspx?DoAction=Comments&UniqueID=" & component.openNull(rRow("SiteID"), False) & "&ModuleID=" & GetModuleID, "comment.png", "", "", "width:130px")
                End If

                'Rating
                If (component.Setup(8, "CNRREnable") = "Yes") Then
                    strRating &= component.InsButton("Rate It", "rating.aspx?UniqueID=" & component.openNull(rRow("SiteID"), False) & "&ModuleID=" & GetModuleID, "rating.png", "", "", "width:130px")
                End If

                strRating &= component.InsButton("Visit", "#", "visit.png", "window.open('" & component.GetMasterDomain & "/members/" & component.openNull(rRow("Username"), False) & "/')", "_blank", "width:130px")
                strRating &= component.InsButton("Refer", "refer.aspx?URL=" & clsEncoding.UrlEncode("/members/" & component.openNull(rRow("Username"), False) & "/"), "refer.png", "", "", "width:130px")

                sTable.Send("<table width=""95%"" align=""center"" class=""Table"">")
                sTable.Send("<tr class=""TableHeader"">")
                sTable.Send("<td>" & component.insHref(component.GetMasterDomain & "/members/" & component.openNull(rRow("Username"), False) & "/", component.openNull(rRow("SiteName"), False), "_blank", False) & "</td>")
                sTable.Send("<td align=""right"">" & component.LangText("Hits:") & " " & component.openNull(rRow("Visits"), False) & "</td>")
                sTable.Send("</tr><tr class=""" & strRowClass & """>")
                sTable.Send("<td valign=""top"" width=""100%"">" & clsEncoding.HTMLEncode(component.openNull(rRow("Description"), False)) & "</td>")
                sTable.Send("<td align=""right"" valign=""top"" width=""130"">" & strRating & "</td>")
                sTable.Send("</tr><tr class=""TableHeader"">")
                sTable.Send("<td colspan=""2"">")
                sTable.Send("<table width=""98%"" align=""center"">")
                sTable.Send("<tr class=""TableHeader"">")

                'Comments
                If (component.Setup(8, "CNRCEnable") = "Yes") Then
                    sTable.Send("<td width=""50%"" align=""left"">" & component.LangText("Member Comments") & " (" & objComments.PUB_Comments_Total(GetModuleID, component.openNull(rRow.Item("SiteID"), False)) & ")</td>")
                End If

                'Rating
                If (component.Setup(8, "CNRREnable") = "Yes") Then
                    sTable.Send("<td width=""50%"" align=""right"">" & component.LangText("Rating:") & " " & component.Rating_Stars(GetModuleID, component.openNull(rRow("SiteID"), False)) & "</td>")
                End If

                sTable.Send("</tr>")
                sTable.Send("</table>")
                sTable.Send("</tr>")

                sTable.Send("</table>")
                sTable.Send("<br/>")

            Next

            ' The Read More link is added only when the caller passes fromHome and at least one
            ' site was listed.
            If (fromHome) Then
                sTable.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("userpages.aspx", "Read More", "", True) & "</div>")
            End If

        End If

        rsCheck.Dispose()

        '// Return Data
        PUB_Newest_Sites = sTable.HTMLsource

    End Function

    '// Code End

End Class
