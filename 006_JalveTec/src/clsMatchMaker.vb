''' <summary>
''' Builds the HTML for a member matchmaking feature: an admin grid with bulk approve and unapprove,
''' a public list of approved profiles, create and edit forms and their save, a single-profile page
''' with star reviews and a friends strip, a full friends page, and a search form with results.
''' Every method collects markup in a StringBlock and returns its HTMLsource, reading request values
''' and settings through component and running SQL through control. Profiles are MatchMaker rows
''' keyed by UserID and joined to Members; PUB_Match_Save inserts them with Approved '0', and only
''' rows with Approved '1' reach the public list and the search. USR_Match_View emits review
''' dropdowns named Review plus a ReviewID, which USR_Match_Review_User reads back, and
''' USR_Match_Search appends the output of PUB_Match_Search so the form and its results come back as
''' one page. The admin grid, the public list and the search results share the same paging
''' arithmetic, driven by the Page parameter and the RecPerAPage setting.
''' </summary>
Public Class clsMatchMaker
    ''' <summary>
    ''' Database gateway: ExecuteSQL(1, sql) is used where the returned DataSet is read, and
    ''' ExecuteSQL(0, sql) for most inserts and updates.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Shared helper for request values, settings, language text, HTML widgets and the current
    ''' portal (intPortalID); every method takes its input from it and builds its markup through it.
    ''' </summary>
    Private component As New clsFunctions
    ''' <summary>
    ''' Module key passed to every upload, setting, custom-field, activity, review and rating call
    ''' in this class, and written into the admin edit links, so all of those records are scoped to
    ''' this one module.
    ''' </summary>
    Const GetModuleID As Long = 18

    '##########################################################################################
    Public Function ADM_Match_Manage() As String
        ' Renders the admin grid of profiles in the current portal inside frmMatchMaker, with a
        ' checkbox per row. The checked UserID values and the DoAction picked in the filter table
        ' post back to admmatchmaker.aspx, where ADM_MatchMaker_Approve handles the approve and
        ' unapprove actions. Each row links to the EditProfile action and carries the current Page
        ' number.
        Dim arrValues As ArrayList
        Dim arrOptions As ArrayList
        Dim sURL As String
        Dim lngApproved As Long
        Dim lngUnApproved As Long
        Dim iMainline As Integer
        Dim iDoPage As Integer
        Dim iRecordPerPage As Integer
        Dim iStart As Integer
        Dim iCounter As Integer
        Dim iNumberOfRecords As Integer
        Dim iNumberOfPages As Integer
        Dim iEnd As Integer
        Dim dstMatch As DataSet
        Dim Block As New StringBlock
        iMainline = 0
        iDoPage = 0
        iStart = 0
        iRecordPerPage = 0
        iNumberOfRecords = 0
        iNumberOfPages = 0
        iEnd = 0
        lngApproved = 0
        lngUnApproved = 0
        sURL = ""
        arrValues = New ArrayList
        arrOptions = New ArrayList
        dstMatch = New DataSet
        ' The approved and unapproved totals come from the row counts of these portal-filtered
        ' queries; an empty result leaves the value at 0.
        dstMatch = control.ExecuteSQL(1, "SELECT UserID FROM MatchMaker WHERE Approved='1' AND PortalID='" & component.intPortalID & "'")
        If dstMatch.Tables(0).Rows.Count > 0 Then
            lngApproved = dstMatch.Tables(0).Rows.Count
        End If
        dstMatch.Dispose()
        dstMatch = control.ExecuteSQL(1, "SELECT UserID FROM MatchMaker WHERE Approved='0' AND PortalID='" & component.intPortalID & "'")
        If dstMatch.Tables(0).Rows.Count > 0 Then
            lngUnApproved = dstMatch.Tables(0).Rows.Count
        End If
        dstMatch.Dispose()
        ' Counts MatchMaker rows across every portal; when the joined listing below has rows, this
        ' value is replaced by the listing's own count before paging.
        dstMatch = control.ExecuteSQL(1, "SELECT UserID FROM MatchMaker")
        If dstMatch.Tables(0).Rows.Count > 0 Then
            iNumberOfRecords = dstMatch.Tables(0).Rows.Count
        End If
        dstMatch.Dispose()
        ' Inner join on UserID, so a MatchMaker row without a matching Members row is not listed.
        ' Ordering by Username fixes the row positions that the paging window indexes into.
        dstMatch = control.ExecuteSQL(1, "SELECT Members.Username,Members.UserID,MatchMaker.Views,MatchMaker.Approved,MatchMaker.DatePosted,MatchMaker.Views FROM Members,MatchMaker WHERE Members.UserID=MatchMaker.UserID AND MatchMaker.PortalID='" & component.intPortalID & "' ORDER BY Members.Username")
        ' With no listed profiles only the message is emitted: no form, no table and no page
        ' links.
        If dstMatch.Tables(0).Rows.Count = 0 Then
            Block.Send("<p class=""errorMsg"">" & component.LangText("No profiles have been added.", True) & "</p>")
        Else

            ' The form keeps the portal in its action URL and the current Page in a hidden field,
            ' so a posted action comes back to the same grid page.
            Block.Send(component.startForm("/cwadmin/admmatchmaker.aspx?PortalID=" & component.intPortalID, "frmMatchMaker", "post", False, "", ""))
            Block.Send(component.insHidden("Page", component.Request("Page", True), ""))
            ' Each visible label is added in step with its DoAction value, so a new action needs
            ' an entry in both lists at the same position.
            arrValues.Add("Delete profile")
            arrOptions.Add("DeleteProfile")
            arrValues.Add("Approve profile")
            arrOptions.Add("ApproveProfile")
            arrValues.Add("Unapprove profile")
            arrOptions.Add("UnapproveProfile")
            Block.Send(component.drawFilterTable(arrValues, arrOptions, "frmMatchMaker", False, "DoAction"))
            Block.Send(component.startTable(GetModuleID))
            Block.Send(component.drawTitleBar("Manage Profiles", "5", "", True, "", True))
            Block.Send(component.startRow(0, "", ""))
            ' Header checkbox whose onclick passes true or false, from its own checked state, to
            ' the page's boxcheck script together with the form.
            Block.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            Block.Send(component.drawColumn(2, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
            Block.Send(component.drawColumn(3, 0, "Approved", True, "", 0, "", "", "", "", True, "", "", ""))
            Block.Send(component.drawColumn(4, 0, "Date Posted", True, "", 0, "", "", "", "", True, "", "", ""))
            Block.Send(component.drawColumn(5, 0, "Views", True, "", 0, "", "", "", "", True, "", "", ""))
            Block.Send(component.endRow())
            If dstMatch.Tables(0).Rows.Count > 0 Then
                ' Val turns a missing or non-numeric Page into 0, which the check below treats as
                ' page 1.
                iMainline = CInt(Val(component.Request("Page", True)))
                ' The setting minus one is the offset from a page's first row to its last: a
                ' setting of 20 gives 19, so each page spans 20 rows. An empty setting gives -1,
                ' which puts iEnd below iDoPage so the loop renders no rows.
                iRecordPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
                iNumberOfRecords = dstMatch.Tables(0).Rows.Count
                ' The guard skips the division when the offset is zero or negative, as happens
                ' when the setting is 1 or missing.
                iNumberOfPages = If(iRecordPerPage > 0, CInt(iNumberOfRecords / iRecordPerPage), 0)
                If (iNumberOfRecords Mod 20) <> 0 Then
                    iNumberOfPages = iNumberOfPages
                End If
                ' Page 0, page 1 and negative numbers all start at row 0 and are reported to
                ' PageList as page 1.
                If iMainline <= 1 Then
                    iDoPage = 0
                    iMainline = 1
                Else
                    ' First row index of the page: with an offset of 19, page 2 gives 2*19 - 19 +
                    ' 2 - 1 = 20 and page 3 gives 40, that is (page - 1) * (offset + 1).
                    iDoPage = (iMainline * iRecordPerPage) - iRecordPerPage + iMainline - 1
                End If
                ' Last row index, inclusive: on page 2 row 20 plus 19 gives row 39.
                iEnd = iDoPage + iRecordPerPage
                ' Clamps the window to the data when it runs past the end: with 30 rows and iEnd
                ' 39, iEnd becomes 29.
                If iNumberOfRecords < iEnd Then
                    iEnd = iNumberOfRecords - 1
                End If
                For iCounter = iDoPage To iEnd
                    ' Covers the case the clamp leaves: when the row count equals iEnd exactly (39
                    ' rows, iEnd 39) the loop would otherwise reach index 39, one past the last
                    ' row.
                    If dstMatch.Tables(0).Rows.Count = iCounter Then Exit For
                    ' Visible row number starting at 1, handed to startRow and to each drawColumn
                    ' of the row.
                    iStart += 1
                    ' Every data cell of the row links to the admin EditProfile action for this
                    ' UserID. Page is URL-encoded into the link, and PUB_Match_Modify writes it
                    ' back into a hidden field for admin edits.
                    sURL = "/cwadmin/admmatchmaker.aspx?DoAction=EditProfile&UserID=" & component.openNull(dstMatch.Tables(0).Rows(iCounter).Item("UserID"), False) & "&ModuleID=" & GetModuleID & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID
                    Block.Send(component.startRow(iStart, "", ""))
                    ' Every row's checkbox is named UserID, so the checked ones arrive as one
                    ' comma-separated value that ADM_MatchMaker_Approve splits.
                    Block.Send(component.drawColumn(1, iStart, component.insCheckbox("UserID", component.openNull(dstMatch.Tables(0).Rows(iCounter).Item("UserID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                    Block.Send(component.drawColumn(2, iStart, component.openNull(dstMatch.Tables(0).Rows(iCounter).Item("Username"), False), False, "", 0, sURL, "", "", "", True, "", "", ""))
                    ' Shows the stored Approved value as it is, '1' or '0' as this class writes
                    ' it.
                    Block.Send(component.drawColumn(3, iStart, component.openNull(dstMatch.Tables(0).Rows(iCounter).Item("Approved"), False), False, "", 0, sURL, "", "", "", True, "", "", ""))
                    Block.Send(component.drawColumn(4, iStart, component.openNull(dstMatch.Tables(0).Rows(iCounter).Item("DatePosted"), False), False, "", 0, sURL, "", "", "", True, "", "", ""))
                    Block.Send(component.drawColumn(5, iStart, component.openNull(dstMatch.Tables(0).Rows(iCounter).Item("Views"), False), False, "", 0, sURL, "", "", "", True, "", "", ""))
                    Block.Send(component.endRow())
                Next
            End If
            Block.Send(component.endTable())
            Block.Send(component.endForm())
            ' Page links use the full listing count, the same row offset and the page number,
            ' which by now is at least 1.
            Block.Send(component.PageList(iNumberOfRecords, iRecordPerPage, iMainline, "/cwadmin/admmatchmaker.aspx?PortalID=" & component.intPortalID & "&", ""))
        End If
        dstMatch.Dispose()
        ' Returns the collected markup; in the empty case this is only the message.
        ADM_Match_Manage = Block.HTMLsource
    End Function

    ''' <summary>
    ''' Applies the posted DoAction to every UserID in the posted comma-separated list:
    ''' ApproveProfile sets Approved to '1', and any other action value sets it to '0'. Rows are
    ''' matched on UserID alone with no portal condition, so a member's MatchMaker rows change in
    ''' every portal.
    ''' </summary>
    Public Sub ADM_MatchMaker_Approve()
        Dim arrUserID() As String = Nothing
        ' Splitting an empty UserID value still returns one empty element, so the loop then runs
        ' once with an empty id.
        arrUserID = Split(component.Request("UserID", True), ",")
        For i As Integer = 0 To UBound(arrUserID)
            ' DoAction is read again on each pass, so one request applies the same action to every
            ' listed id.
            If component.Request("DoAction", True) = "ApproveProfile" Then
                ' FixWord is applied to each id before it is placed inside the quoted SQL literal.
                control.ExecuteSQL(0, "UPDATE MatchMaker SET Approved='1' WHERE UserID='" & component.FixWord(arrUserID(i)) & "'")
            Else
                control.ExecuteSQL(0, "UPDATE MatchMaker SET Approved='0' WHERE UserID='" & component.FixWord(arrUserID(i)) & "'")
            End If
        Next
    End Sub

    '##########################################################################################
    Public Function USR_Match_Main() As String
        ' Lists approved profiles a page at a time as two-column cards: photo, linked username,
        ' last login and view count on the left; age, gender, location and, if enabled, the
        ' distance from the viewer's zip code on the right.
        Dim sAge As String
        Dim sLocation As String
        Dim sUserID As String
        Dim dateLastLogin As Date
        Dim sGender As String
        Dim sZipCode As String
        Dim Block As New StringBlock
        sUserID = ""
        sGender = ""
        sLocation = ""
        sZipCode = ""
        sAge = ""
        dateLastLogin = Now
        Dim iMainline As Integer = 0
        Dim iDoPage As Integer = 0
        Dim iStart As Integer = 0
        Dim iRecordPerPage As Integer = 0
        Dim iNumberOfRecords As Integer = 0
        Dim iNumberOfPages As Integer = 0
        Dim iEnd As Integer = 0
        Dim iCounter As Integer
        Dim dstMatchMaker As DataSet = New DataSet
        ' Upload_SQL_Select adds a FileName column with each member's image for this module, keyed
        ' by M.UserID, which LoadImage renders below. A PortalProfiles setting of Yes drops the
        ' portal condition so approved profiles from all portals appear.
        dstMatchMaker = control.ExecuteSQL(1, "SELECT M.Username,M.UserID,P.Views,M.Male,M.City,M.State,M.BirthDate,M.LastLogin,M.ZipCode," & component.Upload_SQL_Select("", GetModuleID, "1", "FileName", "M.UserID") & " FROM Members M,MatchMaker P WHERE M.UserID=P.UserID AND P.Approved='1'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND P.PortalID='" & component.intPortalID & "'") & " ORDER BY M.Username")
        '############## PAGING START ##############
        iMainline = CInt(Val(component.Request("Page", True)))
        iRecordPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        iNumberOfRecords = dstMatchMaker.Tables(0).Rows.Count
        iNumberOfPages = If(iRecordPerPage > 0, CInt(iNumberOfRecords / iRecordPerPage), 0)
        If (iNumberOfRecords Mod 20) <> 0 Then
            iNumberOfPages = iNumberOfPages
        End If
        If iMainline <= 1 Then
            iDoPage = 0
            iMainline = 1
        Else
            iDoPage = (iMainline * iRecordPerPage) - iRecordPerPage + iMainline - 1
        End If
        iEnd = iDoPage + iRecordPerPage
        ' With no rows iEnd becomes -1, and the row-count check below then skips the whole table.
        If iNumberOfRecords < iEnd Then
            iEnd = iNumberOfRecords - 1
        End If
        If dstMatchMaker.Tables(0).Rows.Count > 0 Then
            Block.Send("<table width=""90%"" border=""0"" align=""center"">")
            For iCounter = iDoPage To iEnd
                ' Stops one past the last row when the row count equals iEnd exactly.
                If dstMatchMaker.Tables(0).Rows.Count = iCounter Then Exit For
                iStart = iStart + 1
                '##################################################
                If component.openBoolean(dstMatchMaker.Tables(0).Rows(iCounter).Item("Male")) = True Then
                    sGender = "Male"
                Else
                    sGender = "Female"
                End If
                ' City and State are joined with a comma, which stays even when one of them is
                ' empty.
                sLocation = component.openNull(dstMatchMaker.Tables(0).Rows(iCounter).Item("City"), False) & ", " & component.openNull(dstMatchMaker.Tables(0).Rows(iCounter).Item("State"), False)
                sUserID = component.openNull(dstMatchMaker.Tables(0).Rows(iCounter).Item("UserID"), False)
                ' Age comes from GetUserAge for this UserID, not from the BirthDate column
                ' selected above.
                sAge = component.GetUserAge(sUserID)
                ' CDate needs LastLogin to hold text that parses as a date.
                dateLastLogin = CDate(component.openNull(dstMatchMaker.Tables(0).Rows(iCounter).Item("LastLogin"), False))
                sZipCode = component.openNull(dstMatchMaker.Tables(0).Rows(iCounter).Item("ZipCode"), False)
                ' OffSetRows on the running card number chooses between the TableBody1 and
                ' TableBody2 row classes.
                If component.OffSetRows(iStart) Then
                    Block.Send("<tr class=""TableBody1"">")
                Else
                    Block.Send("<tr class=""TableBody2"">")
                End If
                Block.Send("<td><table width=""100%""><tr>")
                Block.Send("<td width=""50%"" valign=""top"">" & component.LoadImage(component.openNull(dstMatchMaker.Tables(0).Rows(iCounter).Item("FileName"), False), GetModuleID, 1, False, "left", ""))
                ' The username links to the ViewMatch action with the UserID URL-encoded.
                Block.Send("<b>" & component.insHref("matchmaker.aspx?DoAction=ViewMatch&UserID=" & clsEncoding.UrlEncode(sUserID), component.openNull(dstMatchMaker.Tables(0).Rows(iCounter).Item("Username"), False), "", False, "", "", "", "", "", True, "") & "</b><br/>")
                Block.Send(component.LangText("Last Login", True) & ": " & component.Format_Date(dateLastLogin, 1, 1) & "<br/>")
                Block.Send(component.LangText("Views", True) & ": " & component.openNull(dstMatchMaker.Tables(0).Rows(iCounter).Item("Views"), False) & "</td>")
                Block.Send("<td width=""50%"" valign=""top"">" & component.LangText("Age", True) & ": " & sAge & "<br/>")
                Block.Send(component.LangText("Gender", True) & ": " & sGender & "<br/>")
                Block.Send(component.LangText("Location", True) & ": " & sLocation & "<br/>")
                ' Distance is shown only when the viewer has a ZipCode on record and the
                ' SearchRadius setting is not No; And evaluates both conditions. The figure is
                ' Radius_findZipDistance from the viewer's code to this profile's code.
                If component.GetUserInformation("ZipCode", "") <> "" And component.Setup(3, "SearchRadius") <> "No" Then
                    Block.Send(component.LangText("Distance", True) & ": " & component.Radius_findZipDistance(component.GetUserInformation("ZipCode", ""), sZipCode) & " " & component.LangText("Miles", True))
                End If
                Block.Send("</td></tr></table></td></tr>")
            Next
            Block.Send("</table><br/>")
        End If
        dstMatchMaker.Dispose()
        ' Page links are emitted even when no profile was found, using the same count, offset and
        ' page number.
        Block.Send(component.PageList(iNumberOfRecords, iRecordPerPage, iMainline, "matchmaker.aspx?", ""))
        USR_Match_Main = Block.HTMLsource
    End Function

    '##########################################################################################
    Public Function PUB_Match_Modify(ByVal fromAdmin As Boolean) As String
        ' Builds the create or edit form for one profile and posts it to the SaveMatch action, on
        ' the admin page when fromAdmin is True and on the public page otherwise. An admin edits
        ' the UserID named in the request, a member edits the profile of the session user. The
        ' form shows read-only member details, the upload selector, two rich-text fields and
        ' custom fields, with client-side checks run through Verify().
        Dim sAboutMe As String
        Dim sAboutMyMatch As String
        Dim sUsername As String
        Dim sPageTitle As String
        Dim sUserID As String
        Dim dstMatch As DataSet
        Dim lngFiles As Long
        Dim Block As New StringBlock
        sUserID = ""
        sUsername = ""
        lngFiles = 0
        sAboutMe = ""
        sAboutMyMatch = ""
        sPageTitle = ""
        If fromAdmin = True Then
            sUserID = component.Request("UserID", True)
            sUsername = component.UserIDRead(sUserID)
        Else
            sUserID = component.Session_User_ID
            sUsername = component.Session_User_Name
        End If
        dstMatch = New DataSet
        ' Upload_SQL_Select_Count adds the FileCount column read below. The PortalProfiles setting
        ' decides whether the lookup is limited to the current portal, the same condition
        ' PUB_Match_Save uses.
        dstMatch = control.ExecuteSQL(1, "SELECT MM.*," & component.Upload_SQL_Select_Count("UploadID", GetModuleID, "MM.UserID") & " FROM MatchMaker AS MM WHERE MM.UserID='" & component.FixWord(sUserID) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND MM.PortalID='" & component.intPortalID & "'"))
        ' No row means a new profile: a member first passes through Points_Check_Redirect for the
        ' PostCreateProfile action, while an admin skips that check.
        If dstMatch.Tables(0).Rows.Count = 0 Then
            If fromAdmin = False Then
                component.Points_Check_Redirect(GetModuleID, "PostCreateProfile")
            End If
            sPageTitle = "Create Profile"
        Else
            ' CLng needs FileCount to be numeric; the count is handed to Upload_Select_Files
            ' below.
            lngFiles = CLng(component.openNull(dstMatch.Tables(0).Rows(0).Item("FileCount"), False))
            sAboutMe = component.openNull(dstMatch.Tables(0).Rows(0).Item("AboutMe"), False)
            sAboutMyMatch = component.openNull(dstMatch.Tables(0).Rows(0).Item("AboutMyMatch"), False)
            sPageTitle = "Edit Profile"
        End If
        dstMatch.Dispose()
        ' The frmMatch checks are emitted between the START and END calls: first the custom-field
        ' checks, then one check for each rich-text field. The Save button at the bottom calls
        ' javascript:Verify().
        Block.Send(component.Verify_Form("frmMatch", "", "", "", "START", "", "", "Verify", False, "1", False, True))
        Block.Send(component.Verify_Form_Custom("frmMatch", GetModuleID, ""))
        ' The trailing "1" and "2" are the same values passed to insWYSIWYG for AboutMe and
        ' AboutMyMatch below.
        Block.Send(component.Verify_Form("frmMatch", "AboutMe", "About Me", "WYSIWYG", "", "", "", "Verify", False, "1", False, True))
        Block.Send(component.Verify_Form("frmMatch", "AboutMyMatch", "About My Match", "WYSIWYG", "", "", "", "Verify", False, "2", False, True))
        Block.Send(component.Verify_Form("frmMatch", "", "", "", "END", "", "", "Verify", False, "1", False, True))
        If sPageTitle <> "Create Match" Then
            ' Separate UploadPhoto check block for the FileName image field, run through
            ' ImageVerify.
            Block.Send(component.Verify_Form("UploadPhoto", "FileName", "Image File", "Image", "START", "", "", "ImageVerify", False, "1", False, True))
            Block.Send(component.Verify_Form("UploadPhoto", "", "", "", "END", "", "", "Verify", False, "1", False, True))
        End If
        If fromAdmin = True Then
            Block.Send(component.startFieldset("/cwadmin/admmatchmaker.aspx?DoAction=SaveMatch&PortalID=" & component.intPortalID, sPageTitle, "Match", True, False, "", True, ""))
        Else
            Block.Send(component.startFieldset("matchmaker.aspx?DoAction=SaveMatch", sPageTitle, "Match", True, False, "", True, ""))
        End If
        ' The target UserID travels in a hidden field, which PUB_Match_Save reads back when called
        ' from the admin page; a member's save uses the session id instead.
        Block.Send(component.insHidden("UserID", sUserID, ""))
        If fromAdmin = True Then
            ' Admin edits also carry the grid Page forward.
            Block.Send(component.insHidden("Page", component.Request("Page", True), ""))
        End If
        Block.Send(component.makeLabel("Username", False, True, False, False, "", "", ""))
        Block.Send(sUsername & "<br/>")
        ' For an admin the edited UserID is passed so uploads belong to that member; for a member
        ' an empty string is passed.
        Block.Send(component.Upload_Select_Files(lngFiles, GetModuleID, "", IIf(fromAdmin, sUserID, "")))
        Block.Send(component.makeLabel("Age", False, True, False, False, "", "", ""))
        Block.Send(component.GetUserInformation("Age", sUserID) & "<br/>")
        Block.Send(component.makeLabel("Sex", False, True, False, False, "", "", ""))
        Block.Send(component.GetUserInformation("Sex", sUserID) & "<br/>")
        Block.Send(component.makeLabel("City/Location", False, True, False, False, "", "", ""))
        Block.Send(component.GetUserInformation("City", "") & ", " & component.GetUserInformation("State", sUserID) & "<br/>")
        ' Custom fields are listed twice, once with an empty fifth argument before the text areas
        ' and once with "Match Maker" after them.
        Block.Send(component.Custom_Fields_User_List("frmMatch", GetModuleID, "0", sUserID, "", "1m"))
        Block.Send(component.LangText("About Me", True) & "<br/>")
        ' The rich-text editors are prefilled with the stored text, which is empty for a new
        ' profile.
        Block.Send(component.insWYSIWYG("AboutMe", "540", "300", "Match", sAboutMe, False, "", "1", False, False, False) & "<br/>")
        Block.Send(component.LangText("About My Match", True) & "<br/>")
        Block.Send(component.insWYSIWYG("AboutMyMatch", "540", "300", "Match", sAboutMyMatch, False, "", "2", False, False, False) & "<br/>")
        Block.Send(component.Custom_Fields_User_List("frmMatch", GetModuleID, "0", sUserID, "Match Maker", "1m"))
        Block.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        Block.Send(component.endFieldset())
        PUB_Match_Modify = Block.HTMLsource
    End Function

    '##########################################################################################
    Public Function PUB_Match_Save(ByVal fromAdmin As Boolean) As String
        ' Saves the posted profile form, inserting a MatchMaker row when the user has none and
        ' updating it otherwise, then stores uploads and custom-field answers and runs the
        ' approval check. fromAdmin takes the UserID from the request instead of the session and
        ' suppresses the success message.
        Dim sUserID As String
        Dim sProfileID As String
        Dim sActivity As String
        Dim dstMember As DataSet
        Dim approval As clsApproval
        Dim Block As New StringBlock
        approval = New clsApproval
        sProfileID = ""
        sUserID = ""
        sActivity = ""
        ' The login check runs before any data is read or written.
        component.RequireLogin("2", False, "", False)
        If fromAdmin = True Then
            sUserID = component.Request("UserID", True)
        Else
            sUserID = component.Session_User_ID
        End If
        dstMember = New DataSet
        ' Whether a ProfileID is found decides between insert and update; with PortalProfiles set
        ' to Yes the lookup spans all portals, otherwise only this one.
        dstMember = control.ExecuteSQL(1, "SELECT ProfileID FROM MatchMaker WHERE UserID='" & component.FixWord(sUserID) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND PortalID='" & component.intPortalID & "'"))
        If dstMember.Tables(0).Rows.Count = 0 Then
            ' A new identity becomes the ProfileID of the new row and is the key later given to
            ' the approval check.
            sProfileID = modIdentity.GetIdentity()
            sActivity = component.LangText("MatchMaker profile successfully created.", True) & vbCrLf
            ' Both branches log the ADDMATCHPROFILE activity type and differ only in the message
            ' text.
            component.Activity_Write("ADDMATCHPROFILE", sActivity, GetModuleID, "", "", "")
            ' New rows start with Views 0, Approved '0' and the database server's current time
            ' from getDate(), so they stay out of the public list and the search until Approved
            ' becomes '1'. Val turns a missing EnableComment or EnableMatch into 0.
            control.ExecuteSQL(0, "INSERT MatchMaker (ProfileID,UserID,EnableComment,EnableMatch,AboutMe,AboutMyMatch,PortalID,Views,Approved,DatePosted) values('" & sProfileID & "','" & component.FixWord(sUserID) & "','" & Val(component.Request("EnableComment", True)) & "','" & Val(component.Request("EnableMatch", True)) & "','" & component.FixWord(component.Request("AboutMe", True)) & "','" & component.FixWord(component.Request("AboutMyMatch", True)) & "','" & component.intPortalID & "',0,'0',getDate())")
        Else
            ' An existing row keeps its ProfileID, Views, Approved state and DatePosted; only the
            ' two flags and the two texts are rewritten.
            sProfileID = component.openNull(dstMember.Tables(0).Rows(0).Item("ProfileID"), False)
            sActivity = component.LangText("MatchMaker profile successfully edited.", True) & vbCrLf
            component.Activity_Write("ADDMATCHPROFILE", sActivity, GetModuleID, "", "", "")
            control.ExecuteSQL(0, "UPDATE MatchMaker SET EnableComment='" & Val(component.Request("EnableComment", True)) & "',EnableMatch='" & Val(component.Request("EnableMatch", True)) & "',AboutMe='" & component.FixWord(component.Request("AboutMe", True)) & "',AboutMyMatch='" & component.FixWord(component.Request("AboutMyMatch", True)) & "' WHERE UserID='" & component.FixWord(sUserID) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND PortalID='" & component.intPortalID & "'"))
        End If
        dstMember.Dispose()
        ' Uploads, custom-field answers and the approval check all run after the row has been
        ' written. Uploads and answers are keyed by UserID, the approval check by ProfileID.
        component.Upload_Save_Temp(GetModuleID, "", sUserID)
        component.Custom_Fields_Answers_Save(GetModuleID, "0", sUserID, "")
        approval.USR_Approval_Check(GetModuleID, sProfileID, False)
        If fromAdmin = False Then
            Block.Send("<p class=""successMsg"">" & component.LangText("Your profile has been successfully saved.", True) & "</p>")
        End If
        PUB_Match_Save = Block.HTMLsource
    End Function

    '##########################################################################################
    Public Function USR_Match_View() As String
        ' Renders one profile page for the UserID in the request: a header with action buttons,
        ' member details, photos, About Me with custom fields, the star-review form, up to eight
        ' friends and About My Match. Each visit also adds one to the profile's stored view count.
        Dim sFileName As String
        Dim sAboutMe As String
        Dim sEnableMatch As String
        Dim sLoc As String
        Dim dtLastLogin As Date
        Dim sUsername As String
        Dim intAge As Integer
        Dim dtDateCreated As Date
        Dim dstMatchMaker As DataSet
        Dim sAboutMyMatch As String
        Dim SGender As String
        Dim dblViews As Double
        Dim iCounter As Integer
        Dim sNumFriends As String
        Dim Block As New StringBlock
        sFileName = ""
        sAboutMe = ""
        sEnableMatch = ""
        sAboutMyMatch = ""
        dblViews = 0
        sUsername = ""
        SGender = ""
        sLoc = ""
        intAge = 0
        dtLastLogin = Now
        dtDateCreated = Now
        sNumFriends = ""
        Dim iCurrent As Long
        Dim score As Double = 0.0
        iCurrent = 0
        Dim iCount As Long = 0
        Dim bolAlreadyReviewed As Boolean = False
        dstMatchMaker = New DataSet
        ' Looks up the profile with its first image FileName; unless PortalProfiles is Yes the
        ' profile must belong to the current portal.
        dstMatchMaker = control.ExecuteSQL(1, "SELECT MM.UserID,MM.AboutMe,MM.EnableMatch,MM.AboutMyMatch,MM.Views," & component.Upload_SQL_Select("", GetModuleID, "1", "FileName", "MM.UserID") & " FROM MatchMaker AS MM WHERE MM.UserID='" & component.FixWord(component.Request("UserID", True)) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND MM.PortalID='" & component.intPortalID & "'"))
        ' No profile: only error 102 is shown, and none of the sections below are built.
        If dstMatchMaker.Tables(0).Rows.Count = 0 Then
            Block.Send(component.Error_Show(102))
            dstMatchMaker.Dispose()
            USR_Match_View = Block.HTMLsource
        Else
            sFileName = component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("FileName"), False)
            sAboutMe = component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("AboutMe"), False)
            sEnableMatch = component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("EnableMatch"), False)
            sAboutMyMatch = component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("AboutMyMatch"), False)
            ' The shown count adds one to the stored Views, so it already includes the increment
            ' written further down.
            dblViews = (Val(component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("Views"), False)) + 1)
            dstMatchMaker.Dispose()
            ' Member details come from a second query. Without a Members row, gender, location and
            ' age keep their empty or zero defaults and both dates stay at the current time.
            dstMatchMaker = control.ExecuteSQL(1, "SELECT * FROM Members WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'")
            If dstMatchMaker.Tables(0).Rows.Count > 0 Then
                If component.openBoolean(dstMatchMaker.Tables(0).Rows(0).Item("Male")) = True Then
                    SGender = "Male"
                Else
                    SGender = "Female"
                End If
                sLoc = component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("City"), False) & ", " & component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("State"), False)
                ' DateDiff by year counts calendar-year boundaries, not birthdays passed, so
                ' someone born in December is shown a year older from January onward. CDate needs
                ' BirthDate to parse as a date.
                intAge = CInt(DateDiff(DateInterval.Year, CDate(component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("BirthDate"), False)), Today))
                ' The IsDate checks guard both optional dates; a value that does not parse leaves
                ' the current time in place.
                If IsDate(component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("LastLogin"), False)) = True Then
                    dtLastLogin = CDate(component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("LastLogin"), False))
                End If
                If IsDate(component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("CreateDate"), False)) = True Then
                    dtDateCreated = CDate(component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("CreateDate"), False))
                End If
                sUsername = component.openNull(dstMatchMaker.Tables(0).Rows(0).Item("Username"), False)
            End If
            dstMatchMaker.Dispose()
            ' Writes the view increment to the database with the same portal condition as the
            ' lookup.
            control.ExecuteSQL(1, "UPDATE MatchMaker SET Views=Views+1 WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND PortalID='" & component.intPortalID & "'"))
            Block.Send("<table class=""Table"" width=""95%"" align=""center"">")
            Block.Send("<tr class=""TableHeader"">")
            Block.Send("<td colspan=""3""><b>" & sUsername & "</b><br/>")
            ' The friend, message and user-info buttons all carry the URL-encoded UserID of the
            ' viewed profile.
            Block.Send(component.InsButton("Add to Friends", "account.aspx?DoAction=Save&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)), "", "", "", "", "") & " " & component.InsButton("Send Message", "messenger.aspx?DoAction=Compose&ToUserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)), "", "", "", "", "") & " " & component.InsButton("User Information", "userinfo.aspx?UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)), "", "", "", "", "") & "</td>")
            Block.Send("</tr><tr class=""TableBody1"">")
            Block.Send("<td valign=""top"" width=""95"">" & component.LoadImage(sFileName, GetModuleID, 1, False, "", "") & "</td>")
            Block.Send("<td valign=""top""><table><tr>")
            Block.Send("<td align=""right"">" & component.LangText("Member Since", True) & ":</td>")
            ' Member Since prints the Date in its default string form, while the two login fields
            ' go through Format_Date with different second arguments for date and time.
            Block.Send("<td>" & dtDateCreated & "</td>")
            Block.Send("</tr><tr>")
            Block.Send("<td align=""right"">" & component.LangText("Last Login Date", True) & ":</td>")
            Block.Send("<td>" & component.Format_Date(dtLastLogin, 1, 1) & "<td>")
            Block.Send("</tr><tr>")
            Block.Send("<td align=""right"">" & component.LangText("Last Login Time", True) & ":</td>")
            Block.Send("<td>" & component.Format_Date(dtLastLogin, 4, 1) & "<td>")
            Block.Send("</tr><tr>")
            Block.Send("<td align=""right"">" & component.LangText("Views", True) & ":</td>")
            Block.Send("<td>" & dblViews & "<td>")
            Block.Send("</tr>")
            Block.Send("</table></td>")
            Block.Send("<td valign=""top""><table><tr>")
            Block.Send("<td align=""right"">" & component.LangText("Age", True) & ":</td>")
            Block.Send("<td>" & intAge & "<td>")
            Block.Send("</tr><tr>")
            Block.Send("<td valign=""top"" align=""right"">" & component.LangText("Gender", True) & ":</td>")
            Block.Send("<td>" & SGender & "<td>")
            Block.Send("</tr><tr>")
            Block.Send("<td align=""right"">" & component.LangText("Location", True) & ":</td>")
            Block.Send("<td>" & sLoc & "<td>")
            Block.Send("</tr>")
            Block.Send("</table></td>")
            Block.Send("</tr>")
            Block.Send("</table><br/>")
            ' Further photos uploaded under this module for the viewed user.
            Block.Send(component.Upload_Image_Display("", GetModuleID, component.Request("UserID", True), False, False))
            Block.Send("<table class=""Table"" width=""95%"" align=""center"">")
            Block.Send("<tr class=""TableHeader"">")
            Block.Send("<td colspan=""2""><b>" & component.LangText("About Me", True) & "</b></td>")
            Block.Send("</tr><tr class=""TableBody1"">")
            Block.Send("<td colspan=""2"">" & sAboutMe & "</td>")
            Block.Send("</tr>")
            Block.Send("<tr><td colspan=""2"">")
            Block.Send(component.Custom_Fields_Display(component.Request("UserID", True), "0", GetModuleID))
            Block.Send("</td></tr>")
            Block.Send("</table><br/>")
            '##################################################
            '######## REVIEWS START
            dstMatchMaker = control.ExecuteSQL(1, "SELECT * FROM Reviews WHERE ModuleIDs LIKE '%|" & GetModuleID & "|%' ORDER BY Weight,Question")
            If dstMatchMaker.Tables(0).Rows.Count > 0 Then
                Dim ds2 As DataSet = New DataSet
                iCurrent = dstMatchMaker.Tables(0).Rows.Count
                Block.Send("<table class=""Table"" width=""95%"" align=""center"">")
                ' The review form posts to the ReviewMe action with the viewed UserID in a hidden
                ' field.
                Block.Send(component.startForm("matchmaker.aspx?DoAction=ReviewMe", "frmReview", "post", False, "", ""))
                Block.Send(component.insHidden("UserID", component.Request("UserID", True), ""))
                Block.Send("<tr class=""TableHeader"">")
                Block.Send("<td colspan=""3""><b>" & component.LangText("Review Me", True) & "</b></td>")
                Block.Send("</tr>")
                For Each dRow As DataRow In dstMatchMaker.Tables(0).Rows
                    Block.Send("<tr class=""TableBody1"">")
                    Block.Send("<td valign=""top"" width=""180""><b>" & component.openNull(dRow.Item("Question"), False) & "</b></td>")
                    ' ReviewsUsers holds the running TotalStars and TotalUsers for this question
                    ' and profile; without such a row the cell shows Not Rated.
                    ds2 = control.ExecuteSQL(1, "SELECT * FROM ReviewsUsers WHERE ReviewID='" & component.openNull(dRow.Item("ReviewID"), True) & "' AND UserID='" & component.FixWord(component.Request("UserID", True)) & "'")
                    If ds2.Tables(0).Rows.Count <= 0 Then
                        Block.Send("<td valign=""top"">" & component.LangText("Not Rated", True) & "</td>")
                    Else
                        ' Average rounded with CInt, which rounds halves to the even number: 14
                        ' stars from 4 users is 3.5 and becomes 4, and 9 stars from 2 users is 4.5
                        ' and also becomes 4.
                        score = CInt(CInt(component.openNull(ds2.Tables(0).Rows(0).Item("TotalStars"), False)) / CInt(component.openNull(ds2.Tables(0).Rows(0).Item("TotalUsers"), False)))
                        Block.Send("<td valign=""top"">" & component.GetRateStars(score, "") & "</td>")
                    End If
                    ds2.Dispose()
                    Block.Send("<td valign=""top"">")
                    ' When Check_Rating reports no prior rating, a 1 to 5 star dropdown named
                    ' Review plus the ReviewID is offered; USR_Match_Review_User reads exactly
                    ' these names back.
                    If component.Check_Rating(GetModuleID, component.openNull(dRow.Item("ReviewID"), False), component.Request("UserID", True)) = False Then
                        bolAlreadyReviewed = False
                        Block.Send("<select name=""Review" & component.openNull(dRow.Item("ReviewID"), False) & """ class=""Dropdown"">")
                        Block.Send("<option value=""5"">" & component.LangText("5 Stars", True) & "</option>")
                        Block.Send("<option value=""4"">" & component.LangText("4 Stars", True) & "</option>")
                        Block.Send("<option value=""3"">" & component.LangText("3 Stars", True) & "</option>")
                        Block.Send("<option value=""2"">" & component.LangText("2 Stars", True) & "</option>")
                        Block.Send("<option value=""1"">" & component.LangText("1 Stars", True) & "</option>")
                        Block.Send("</select>")
                    Else
                        bolAlreadyReviewed = True
                    End If
                    Block.Send("</td>")
                    Block.Send("</tr>")
                    '########## RATING
                    ds2 = control.ExecuteSQL(1, "SELECT ActivityID FROM Activities WHERE ModuleID='" & GetModuleID & "' AND UniqueID='" & component.openNull(dRow.Item("ReviewID"), True) & "' AND UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND ActType='RATING'")
                    If ds2.Tables(0).Rows.Count > 0 Then
                        iCount = iCount + 1
                    End If
                    ds2.Dispose()
                Next
                If bolAlreadyReviewed = False Then
                    Block.Send("<tr class=""TableBody1"">")
                    Block.Send("<td colspan=""2""></td>")
                    Block.Send("<td>" & component.InsButton("Save", "javascript:document.frmReview.submit()", "", "", "", "", "") & "</td>")
                    Block.Send("</tr>")
                End If
                Block.Send(component.endForm())
                Block.Send("</table><br/>")
            End If
            '######## REVIEWS END
            dstMatchMaker.Dispose()
            '##################################################
            '######## FRIENDS START
            dstMatchMaker = control.ExecuteSQL(1, "SELECT FL.ID,FL.AddedUserID,M.BirthDate,M.Male,FL.Approved," & component.Upload_SQL_Select("", GetModuleID, "1", "FileName", "FL.AddedUserID") & ",(SELECT Username FROM Members WHERE UserID=FL.AddedUserID) AS AddedUsername FROM FriendsList AS FL,Members AS M WHERE M.UserID=FL.AddedUserID AND FL.UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND FL.Approved='1' ORDER BY M.Username")
            If dstMatchMaker.Tables(0).Rows.Count > 0 Then
                sNumFriends = dstMatchMaker.Tables(0).Rows.Count
                Block.Send("<table class=""Table"" width=""95%"" align=""center"">")
                Block.Send("<tr class=""TableHeader"">")
                Block.Send("<td colspan=""" & sNumFriends & """><table cellpadding=""0"" cellspacing=""0"" width=""100%""><tr><td><b>" & component.LangText("My Friends", True) & "</b></td>")
                ' The More Friends link appears only when there are more than the eight shown
                ' here; it opens USR_Match_Friends through the Friends action.
                If dstMatchMaker.Tables(0).Rows.Count > 8 Then
                    Block.Send("<td align=""right"">.. " & component.insHref("matchmaker.aspx?DoAction=Friends&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)), "More Friends", "", True, "", "", "", "", "", True, "") & "&nbsp;</td>")
                End If
                Block.Send("</tr></table></td>")
                Block.Send("</tr><tr class=""TableBody1"">")
                ' At most eight friends, four to a row: index 4 starts the second row, and Exit
                ' For stops early when there are fewer than eight.
                For iCounter = 0 To 7
                    If dstMatchMaker.Tables(0).Rows.Count = iCounter Then Exit For
                    If iCounter = 4 Then
                        Block.Send("</tr><tr class=""TableBody1"">")
                    End If
                    Block.Send("<td align=""center"">" & component.LoadImage(component.openNull(dstMatchMaker.Tables(0).Rows(iCounter).Item("FileName"), False), GetModuleID, 1, False, "", "") & "<br/>")
                    ' Friend links go to userinfo.aspx, not to the matchmaker profile view.
                    Block.Send(component.insHref("userinfo.aspx?UserID=" & component.openNull(dstMatchMaker.Tables(0).Rows(iCounter).Item("AddedUserID"), False), component.openNull(dstMatchMaker.Tables(0).Rows(iCounter).Item("AddedUsername"), False), "", False, "", "", "", "", "", True, "") & "</td>")
                Next
                Block.Send("</tr>")
                Block.Send("</table><br/>")
            End If
            dstMatchMaker.Dispose()
            '######## FRIENDS END
            '##################################################
            '######## ABOUT MY MATCH START
            Block.Send("<table class=""Table"" width=""95%"" align=""center"">")
            Block.Send("<tr class=""TableHeader"">")
            Block.Send("<td><b>" & component.LangText("About My Match", True) & "</b></td>")
            Block.Send("</tr><tr class=""TableBody1"">")
            Block.Send("<td>" & sAboutMyMatch & "</td>")
            Block.Send("</tr>")
            Block.Send("</table><br/>")
            '######## ABOUT MY MATCH END
            USR_Match_View = Block.HTMLsource
        End If
    End Function

    '##########################################################################################
    Public Sub USR_Match_Review_User()
        ' Applies a posted review form: for each review question of this module with a nonempty
        ' ReviewN value, it adds the stars to the running TotalStars and one to TotalUsers for the
        ' viewed UserID, saves both totals and records the rating through Write_Rating.
        Dim total_stars As Long = 0
        Dim total_users As Long = 0
        Dim tmpSet As DataSet = New DataSet
        tmpSet = control.ExecuteSQL(1, "SELECT * FROM Reviews WHERE ModuleIDs LIKE '%|" & GetModuleID & "|%' ORDER BY Weight,Question")
        If tmpSet.Tables(0).Rows.Count > 0 Then
            Dim ds2 As DataSet = New DataSet
            For Each dRow As DataRow In tmpSet.Tables(0).Rows
                ' Questions without a posted value, such as those the form left out because
                ' Check_Rating already found a rating, are skipped.
                If component.Request("Review" & component.openNull(dRow.Item("ReviewID"), False), True) <> "" Then
                    ds2 = control.ExecuteSQL(1, "SELECT * FROM ReviewsUsers WHERE ReviewID='" & component.openNull(dRow.Item("ReviewID"), True) & "' AND UserID='" & component.FixWord(component.Request("UserID", True)) & "'")
                    If ds2.Tables(0).Rows.Count <= 0 Then
                        ' First rating for this question and profile: the totals start at the
                        ' submitted stars and one user.
                        total_stars = CLng(Val(component.Request("Review" & component.openNull(dRow.Item("ReviewID"), False), True)))
                        total_users = 1
                    Else
                        ' Later ratings add to the stored totals: 14 stars from 4 users plus a
                        ' 5-star rating gives 19 from 5. A non-numeric posted value adds 0 stars
                        ' but still counts one user.
                        total_stars = CLng(Val(component.openNull(ds2.Tables(0).Rows(0).Item("TotalStars"), False)) + Val(component.Request("Review" & component.openNull(dRow.Item("ReviewID"), False), True)))
                        total_users = CLng(Val(component.openNull(ds2.Tables(0).Rows(0).Item("TotalUsers"), False)) + 1.0)
                    End If
                    ds2.Dispose()
                    ' UpdateRecord gets the key columns UserID and ReviewID with their
                    ' comma-joined values, then the field names ReviewID, TotalStars and
                    ' TotalUsers before |$$| and their values after it, each separated by |%|.
                    component.UpdateRecord("UserID", "ReviewsUsers", "UserID,ReviewID", component.Request("UserID", True) & "," & component.openNull(dRow.Item("ReviewID"), False), "ReviewID|%|TotalStars|%|TotalUsers|$$|" & component.openNull(dRow.Item("ReviewID"), False) & "|%|" & total_stars & "|%|" & total_users, "")
                    ' Write_Rating records the rating for the module, question and profile, the
                    ' same three values Check_Rating is asked about in USR_Match_View.
                    component.Write_Rating(GetModuleID, component.openNull(dRow.Item("ReviewID"), False), component.Request("UserID", True))
                End If
            Next
        End If
        tmpSet.Dispose()
    End Sub

    '##########################################################################################
    Public Function USR_Match_Search() As String
        ' Builds the search form, restoring each control from the query string, and then appends
        ' the results PUB_Match_Search produces for the same request.
        Dim NumMiles5 As String
        Dim NumMiles10 As String
        Dim NumMiles25 As String
        Dim NumMiles50 As String
        Dim NumMiles100 As String
        Dim sChoice As String
        Dim sIsSelectedMan As String
        Dim sIsSelectedWoman As String
        Dim sIsSelectedForMan As String
        Dim sIsSelectedForWoman As String
        Dim sPostalCode As String
        Dim Block As New StringBlock
        NumMiles5 = ""
        NumMiles10 = ""
        NumMiles25 = ""
        NumMiles50 = ""
        NumMiles100 = ""
        sChoice = ""
        sIsSelectedMan = ""
        sIsSelectedWoman = ""
        sIsSelectedForMan = ""
        sIsSelectedForWoman = ""
        sPostalCode = ""
        ' GET puts DoAction=Search and all filters in the query string, so a result URL reproduces
        ' its search; the Go button submits the form by its name.
        Block.Send(component.startForm("matchmaker.aspx", "frmMatchMakerearch", "get", False, "", ""))
        Block.Send(component.insHidden("DoAction", "Search", ""))
        Block.Send("<p align=""center"">" & component.LangText("Keywords", True) & " " & component.insTextbox("Keywords", "150", "200", component.Request("Keywords", True), "Textbox", "", "", "", "", "") & " " & component.InsButton("Go", "javascript:document.frmMatchMakerearch.submit()", "", "", "", "", "") & "</p>")
        ' At most one distance option is marked selected: the one matching the posted value, or
        ' Any for every other value including none.
        Select Case component.Request("Miles", True)
            Case "5"
                NumMiles5 = " selected=""selected"""
            Case "10"
                NumMiles10 = " selected=""selected"""
            Case "25"
                NumMiles25 = " selected=""selected"""
            Case "50"
                NumMiles50 = " selected=""selected"""
            Case "100"
                NumMiles100 = " selected=""selected"""
            Case Else
                sChoice = " selected=""selected"""
        End Select
        ' A posted PostalCode wins; otherwise the viewer's stored ZipCode prefills the box.
        If component.Request("PostalCode", True) <> "" Then
            sPostalCode = component.Request("PostalCode", True)
        Else
            sPostalCode = component.GetUserInformation("ZipCode", "")
        End If
        ' With no FromSex value Man is preselected; a value other than 1 or 0 marks nothing, so
        ' the browser shows the first option.
        If component.Request("FromSex", True) <> "" Then
            If component.Request("FromSex", True) = "1" Then
                sIsSelectedMan = " selected=""selected"""
            End If
            If component.Request("FromSex", True) = "0" Then
                sIsSelectedWoman = " selected=""selected"""
            End If
        Else
            sIsSelectedMan = " selected=""selected"""
        End If
        ' ToSex defaults to Woman when absent, following the same rules as FromSex.
        If component.Request("ToSex", True) <> "" Then
            If component.Request("ToSex", True) = "1" Then
                sIsSelectedForMan = " selected=""selected"""
            End If
            If component.Request("ToSex", True) = "0" Then
                sIsSelectedForWoman = " selected=""selected"""
            End If
        Else
            sIsSelectedForWoman = " selected=""selected"""
        End If
        Block.Send("<p align=""center"">" & component.LangText("I'm a", True) & " <select name=""FromSex"" class=""Dropdown"">")
        Block.Send("<option value=""1""" & sIsSelectedMan & ">" & component.LangText("Man", True) & "</option>")
        Block.Send("<option value=""0""" & sIsSelectedWoman & ">" & component.LangText("Woman", True) & "</option>")
        Block.Send("</select> " & component.LangText("seeking a", True) & " <select name=""ToSex"" class=""Dropdown"">")
        Block.Send("<option value=""1""" & sIsSelectedForMan & ">" & component.LangText("Man", True) & "</option>")
        Block.Send("<option value=""0""" & sIsSelectedForWoman & ">" & component.LangText("Woman", True) & "</option>")
        Block.Send("</select></p>")
        ' The radius row, including the PostalCode box, is left out when SearchRadius is No.
        If component.Setup(3, "SearchRadius") <> "No" Then
            Block.Send("<p align=""center"">" & component.LangText("Within", True) & " <select name=""Miles"" class=""Dropdown"">")
            Block.Send("<option value=""5""" & NumMiles5 & ">5</option>")
            Block.Send("<option value=""10""" & NumMiles10 & ">10</option>")
            Block.Send("<option value=""25""" & NumMiles25 & ">25</option>")
            Block.Send("<option value=""50""" & NumMiles50 & ">50</option>")
            Block.Send("<option value=""100""" & NumMiles100 & ">100</option>")
            Block.Send("<option value=""ANY""" & sChoice & ">" & component.LangText("Any", True) & "</option>")
            Block.Send("</select> " & component.LangText("miles from", True) & " " & component.insTextbox("PostalCode", "100", "12", sPostalCode, "Textbox", "", "", "", "", "") & "</p>")
        End If
        ' The age range pickers appear only when this module's AskBirthDate setting is Yes; each
        ' keeps its posted value.
        If component.Setup(GetModuleID, "AskBirthDate") = "Yes" Then
            Block.Send("<p align=""center"">" & component.LangText("Between", True) & " " & PUB_Match_Age_Dropdown("FromAge", component.Request("FromAge", True)))
            Block.Send(component.LangText("and", True) & " " & PUB_Match_Age_Dropdown("ToAge", component.Request("ToAge", True)))
            Block.Send(component.LangText("years old", True) & "</p>")
        End If
        Block.Send("<p align=""center"">" & component.Custom_Fields_Search_Form(GetModuleID) & "</p>")
        Block.Send(component.endForm())
        ' The base URL ends in & so PUB_Match_Search can append Keywords and the other filters
        ' directly for its page links.
        Block.Send(PUB_Match_Search("matchmaker.aspx?DoAction=Search&"))
        USR_Match_Search = Block.HTMLsource
    End Function

    '##########################################################################################
    Public Function PUB_Match_Age_Dropdown(ByVal sName As String, ByVal sSel As String) As String
        ' Returns a select named sName with an empty Any option followed by ages 18 through 80.
        ' Only an option whose text equals sSel exactly is marked selected, so an empty or
        ' out-of-range sSel leaves Any as the first, default choice, and an empty bound turns the
        ' age filter in PUB_Match_Search off.
        Dim Block As New StringBlock
        Block.Send("<select name=""" & sName & """ class=""Dropdown"">")
        Block.Send("<option value="""">" & component.LangText("Any", True) & "</option>")
        Block.Send("<option value=""18""" & IIf(sSel = "18", " selected=""selected""", "") & ">18</option>")
        Block.Send("<option value=""19""" & IIf(sSel = "19", " selected=""selected""", "") & ">19</option>")
        Block.Send("<option value=""20""" & IIf(sSel = "20", " selected=""selected""", "") & ">20</option>")
        Block.Send("<option value=""21""" & IIf(sSel = "21", " selected=""selected""", "") & ">21</option>")
        Block.Send("<option value=""22""" & IIf(sSel = "22", " selected=""selected""", "") & ">22</option>")
        Block.Send("<option value=""23""" & IIf(sSel = "23", " selected=""selected""", "") & ">23</option>")
        Block.Send("<option value=""24""" & IIf(sSel = "24", " selected=""selected""", "") & ">24</option>")
        Block.Send("<option value=""25""" & IIf(sSel = "25", " selected=""selected""", "") & ">25</option>")
        Block.Send("<option value=""26""" & IIf(sSel = "26", " selected=""selected""", "") & ">26</option>")
        Block.Send("<option value=""27""" & IIf(sSel = "27", " selected=""selected""", "") & ">27</option>")
        Block.Send("<option value=""28""" & IIf(sSel = "28", " selected=""selected""", "") & ">28</option>")
        Block.Send("<option value=""29""" & IIf(sSel = "29", " selected=""selected""", "") & ">29</option>")
        Block.Send("<option value=""30""" & IIf(sSel = "30", " selected=""selected""", "") & ">30</option>")
        Block.Send("<option value=""31""" & IIf(sSel = "31", " selected=""selected""", "") & ">31</option>")
        Block.Send("<option value=""32""" & IIf(sSel = "32", " selected=""selected""", "") & ">32</option>")
        Block.Send("<option value=""33""" & IIf(sSel = "33", " selected=""selected""", "") & ">33</option>")
        Block.Send("<option value=""34""" & IIf(sSel = "34", " selected=""selected""", "") & ">34</option>")
        Block.Send("<option value=""35""" & IIf(sSel = "35", " selected=""selected""", "") & ">35</option>")
        Block.Send("<option value=""36""" & IIf(sSel = "36", " selected=""selected""", "") & ">36</option>")
        Block.Send("<option value=""37""" & IIf(sSel = "37", " selected=""selected""", "") & ">37</option>")
        Block.Send("<option value=""38""" & IIf(sSel = "38", " selected=""selected""", "") & ">38</option>")
        Block.Send("<option value=""39""" & IIf(sSel = "39", " selected=""selected""", "") & ">39</option>")
        Block.Send("<option value=""40""" & IIf(sSel = "40", " selected=""selected""", "") & ">40</option>")
        Block.Send("<option value=""41""" & IIf(sSel = "41", " selected=""selected""", "") & ">41</option>")
        Block.Send("<option value=""42""" & IIf(sSel = "42", " selected=""selected""", "") & ">42</option>")
        Block.Send("<option value=""43""" & IIf(sSel = "43", " selected=""selected""", "") & ">43</option>")
        Block.Send("<option value=""44""" & IIf(sSel = "44", " selected=""selected""", "") & ">44</option>")
        Block.Send("<option value=""45""" & IIf(sSel = "45", " selected=""selected""", "") & ">45</option>")
        Block.Send("<option value=""46""" & IIf(sSel = "46", " selected=""selected""", "") & ">46</option>")
        Block.Send("<option value=""47""" & IIf(sSel = "47", " selected=""selected""", "") & ">47</option>")
        Block.Send("<option value=""48""" & IIf(sSel = "48", " selected=""selected""", "") & ">48</option>")
        Block.Send("<option value=""49""" & IIf(sSel = "49", " selected=""selected""", "") & ">49</option>")
        Block.Send("<option value=""50""" & IIf(sSel = "50", " selected=""selected""", "") & ">50</option>")
        Block.Send("<option value=""51""" & IIf(sSel = "51", " selected=""selected""", "") & ">51</option>")
        Block.Send("<option value=""52""" & IIf(sSel = "52", " selected=""selected""", "") & ">52</option>")
        Block.Send("<option value=""53""" & IIf(sSel = "53", " selected=""selected""", "") & ">53</option>")
        Block.Send("<option value=""54""" & IIf(sSel = "54", " selected=""selected""", "") & ">54</option>")
        Block.Send("<option value=""55""" & IIf(sSel = "55", " selected=""selected""", "") & ">55</option>")
        Block.Send("<option value=""56""" & IIf(sSel = "56", " selected=""selected""", "") & ">56</option>")
        Block.Send("<option value=""57""" & IIf(sSel = "57", " selected=""selected""", "") & ">57</option>")
        Block.Send("<option value=""58""" & IIf(sSel = "58", " selected=""selected""", "") & ">58</option>")
        Block.Send("<option value=""59""" & IIf(sSel = "59", " selected=""selected""", "") & ">59</option>")
        Block.Send("<option value=""60""" & IIf(sSel = "60", " selected=""selected""", "") & ">60</option>")
        Block.Send("<option value=""61""" & IIf(sSel = "61", " selected=""selected""", "") & ">61</option>")
        Block.Send("<option value=""62""" & IIf(sSel = "62", " selected=""selected""", "") & ">62</option>")
        Block.Send("<option value=""63""" & IIf(sSel = "63", " selected=""selected""", "") & ">63</option>")
        Block.Send("<option value=""64""" & IIf(sSel = "64", " selected=""selected""", "") & ">64</option>")
        Block.Send("<option value=""65""" & IIf(sSel = "65", " selected=""selected""", "") & ">65</option>")
        Block.Send("<option value=""66""" & IIf(sSel = "66", " selected=""selected""", "") & ">66</option>")
        Block.Send("<option value=""67""" & IIf(sSel = "67", " selected=""selected""", "") & ">67</option>")
        Block.Send("<option value=""68""" & IIf(sSel = "68", " selected=""selected""", "") & ">68</option>")
        Block.Send("<option value=""69""" & IIf(sSel = "69", " selected=""selected""", "") & ">69</option>")
        Block.Send("<option value=""70""" & IIf(sSel = "70", " selected=""selected""", "") & ">70</option>")
        Block.Send("<option value=""71""" & IIf(sSel = "71", " selected=""selected""", "") & ">71</option>")
        Block.Send("<option value=""72""" & IIf(sSel = "72", " selected=""selected""", "") & ">72</option>")
        Block.Send("<option value=""73""" & IIf(sSel = "73", " selected=""selected""", "") & ">73</option>")
        Block.Send("<option value=""74""" & IIf(sSel = "74", " selected=""selected""", "") & ">74</option>")
        Block.Send("<option value=""75""" & IIf(sSel = "75", " selected=""selected""", "") & ">75</option>")
        Block.Send("<option value=""76""" & IIf(sSel = "76", " selected=""selected""", "") & ">76</option>")
        Block.Send("<option value=""77""" & IIf(sSel = "77", " selected=""selected""", "") & ">77</option>")
        Block.Send("<option value=""78""" & IIf(sSel = "78", " selected=""selected""", "") & ">78</option>")
        Block.Send("<option value=""79""" & IIf(sSel = "79", " selected=""selected""", "") & ">79</option>")
        Block.Send("<option value=""80""" & IIf(sSel = "80", " selected=""selected""", "") & ">80</option>")
        Block.Send("</select>")
        PUB_Match_Age_Dropdown = Block.HTMLsource
    End Function

    '##########################################################################################
    Public Function USR_Match_Friends() As String
        ' Lists every approved friend of the requested UserID, four to a row, each with image and
        ' a username link to userinfo.aspx, followed by a link back to that profile's ViewMatch
        ' page.
        Dim iColCount As Integer = 0
        Dim itd As Long = 0
        Dim i As Integer
        Dim dstMatchMaker As DataSet = New DataSet
        Dim Block As New StringBlock
        dstMatchMaker = control.ExecuteSQL(1, "SELECT FL.ID,FL.AddedUserID,M.BirthDate,M.Male,FL.Approved," & component.Upload_SQL_Select("", GetModuleID, "1", "FileName", "FL.AddedUserID") & ",(SELECT Username FROM Members WHERE UserID=FL.AddedUserID) AS AddedUsername FROM FriendsList AS FL,Members AS M WHERE M.UserID=FL.AddedUserID AND FL.UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND FL.Approved='1' ORDER BY M.Username")
        If dstMatchMaker.Tables(0).Rows.Count > 0 Then
            iColCount = dstMatchMaker.Tables(0).Rows.Count
            Block.Send("<table class=""Table"" width=""95%"" align=""center"">")
            Block.Send("<tr class=""TableHeader"">")
            Block.Send("<td colspan=""" & iColCount & """><b>" & component.UserIDRead(component.Request("UserID", True)) & " " & component.LangText("Friends", True) & "</b></td>")
            Block.Send("</tr><tr class=""TableBody1"">")
            For i = 0 To (dstMatchMaker.Tables(0).Rows.Count - 1)
                ' itd counts cells in the current row and resets after four, so 10 friends give
                ' rows of 4, 4 and 2.
                If itd = 4 Then
                    Block.Send("</tr><tr class=""TableBody1"">")
                    itd = 0
                End If
                Block.Send("<td align=""center"">" & component.LoadImage(component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("FileName"), False), GetModuleID, 1, False, "", "") & "<br/>")
                Block.Send(component.insHref("userinfo.aspx?UserID=" & component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("AddedUserID"), False), component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("AddedUsername"), False), "", False, "", "", "", "", "", True, "") & "</td>")
                itd = (itd + 1)
            Next
            Block.Send("</tr>")
            Block.Send("</table><br/>")
        End If
        dstMatchMaker.Dispose()
        ' The Go Back link is emitted even when the member has no friends.
        Block.Send("<p align=""center"">" & component.insHref("matchmaker.aspx?DoAction=ViewMatch&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)), "Go Back", "", True, "", "", "", "", "", True, "") & "</p>")
        USR_Match_Friends = Block.HTMLsource
    End Function

    '##########################################################################################
    Public Function PUB_Match_Search(ByVal strPageName As String) As String
        ' Runs the profile search from request values and returns result cards with page links, or
        ' a not-found message. It returns an empty string when none of Keywords, PostalCode, State
        ' or ToSex is present, as on a first visit to the search page.
        Dim iAge As Integer
        Dim sLocation As String
        Dim sGender As String
        Dim dateLastLogin As Date
        Dim Block As New StringBlock
        sGender = ""
        sLocation = ""
        iAge = 0
        dateLastLogin = Now
        Dim sQuery As String = ""
        Dim bValid As Boolean = False
        Dim iLimit As Integer = 0
        Dim iDoPage As Integer = 0
        Dim iStart As Integer = 0
        Dim iRecordPerPage As Integer = 0
        Dim iNumberOfRecords As Integer = 0
        Dim iNumberOfPages As Integer = 0
        Dim iEnd As Integer = 0
        Dim i As Integer
        ' Or evaluates all four tests; State only triggers the search and adds no condition of its
        ' own.
        If component.Request("Keywords", True) <> "" Or component.Request("PostalCode", True) <> "" Or component.Request("State", True) <> "" Or component.Request("ToSex", True) <> "" Then
            ' sQuery starts with the join condition and the approved-only rule, and each filter
            ' after it is appended with AND.
            sQuery = sQuery & " M.UserID=MM.UserID AND MM.Approved='1'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND MM.PortalID='" & component.intPortalID & "'") & " "
            If component.Request("ToSex", True) <> "" Then
                ' Val of ToSex is compared to Members.Male, so 1 finds men and 0 finds women.
                sQuery = sQuery & " AND M.Male='" & Val(component.Request("ToSex", True)) & "'"
            End If
            ' The keyword must appear in both AboutMyMatch and AboutMe; an empty keyword gives
            ' LIKE '%%', which matches any non-null text.
            sQuery = sQuery & " AND MM.AboutMyMatch LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%'"
            sQuery = sQuery & " AND MM.AboutMe LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%'"
            ' The age filter applies only when both bounds are set: equal bounds test one age,
            ' otherwise the range is inclusive. SQL Server's DATEDIFF(year) counts year
            ' boundaries, like the DateDiff used for display.
            If component.Request("FromAge", True) <> "" And component.Request("ToAge", True) <> "" Then
                If component.Request("FromAge", True) = component.Request("ToAge", True) Then
                    sQuery = sQuery & " AND DateDiff(year, M.BirthDate, getDate()) = '" & component.FixWord(component.Request("FromAge", True)) & "'"
                Else
                    sQuery = sQuery & " AND DateDiff(year, M.BirthDate, getDate()) >= '" & component.FixWord(component.Request("FromAge", True)) & "' AND DateDiff(year, M.BirthDate, getDate()) <= '" & component.FixWord(component.Request("ToAge", True)) & "'"
                End If
            End If
            Dim dstMatchMaker As DataSet = New DataSet
            ' Custom_Fields_Select_Clause and Custom_Fields_Where_Clause extend the FROM list and
            ' the WHERE condition with the custom-field search criteria from the form.
            dstMatchMaker = control.ExecuteSQL(1, "SELECT M.Username,M.UserID,M.ZipCode,M.City,M.State,M.Male,M.LastLogin,M.BirthDate,MM.Views," & component.Upload_SQL_Select("", GetModuleID, "1", "FileName", "M.UserID") & " FROM Members AS M,MatchMaker AS MM" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE" & sQuery & component.Custom_Fields_Where_Clause(GetModuleID, "MM.UserID", "") & " ORDER BY M.Username")
            '############## PAGING START ##############
            iLimit = CInt(Val(component.Request("Page", True)))
            iRecordPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            iNumberOfRecords = dstMatchMaker.Tables(0).Rows.Count
            iNumberOfPages = If(iRecordPerPage > 0, CInt(iNumberOfRecords / iRecordPerPage), 0)
            If (iNumberOfRecords Mod 20) <> 0 Then
                iNumberOfPages = iNumberOfPages
            End If
            If iLimit <= 1 Then
                iDoPage = 0
                iLimit = 1
            Else
                iDoPage = (iLimit * iRecordPerPage) - iRecordPerPage + iLimit - 1
            End If
            iEnd = iDoPage + iRecordPerPage
            If iNumberOfRecords < iEnd Then
                iEnd = iNumberOfRecords - 1
            End If
            If dstMatchMaker.Tables(0).Rows.Count > 0 Then
                Block.Send("<table width=""90%"" border=""0"" align=""center"">")
                For i = iDoPage To iEnd
                    If dstMatchMaker.Tables(0).Rows.Count = i Then Exit For
                    ' A row passes the radius test when its distance from the posted PostalCode is
                    ' strictly below Miles. With Miles empty and a PostalCode given, nothing is
                    ' below 0, so every row fails.
                    If component.Request("Miles", True) <> "ANY" And Val(component.Radius_findZipDistance(component.Request("PostalCode", True), component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("ZipCode"), False))) < Val(component.Request("Miles", True)) Then
                        bValid = True
                    Else
                        bValid = False
                    End If
                    ' A row is shown when it passes the radius test, when Miles is ANY or when no
                    ' PostalCode was given. The test runs only on rows inside the current page
                    ' window, so a page can show fewer cards than RecPerAPage while the page links
                    ' still count every SQL row.
                    If bValid = True Or component.Request("Miles", True) = "ANY" Or component.Request("PostalCode", True) = "" Then
                        If component.OffSetRows(iStart) Then
                            Block.Send("<tr class=""TableBody1"">")
                        Else
                            Block.Send("<tr class=""TableBody2"">")
                        End If
                        Block.Send("<td><table width=""100%""><tr>")
                        '################## Member Image
                        Block.Send("<td width=""50%"" valign=""top"">" & component.LoadImage(component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("FileName"), False), GetModuleID, 1, False, "left", ""))
                        '##################
                        If component.openBoolean(dstMatchMaker.Tables(0).Rows(i).Item("Male")) = True Then
                            sGender = "Male"
                        Else
                            sGender = "Female"
                        End If
                        sLocation = component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("City"), False) & ", " & component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("State"), False)
                        iAge = CInt(DateDiff(DateInterval.Year, CDate(component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("BirthDate"), False)), Today))
                        dateLastLogin = CDate(component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("LastLogin"), False))
                        ' The username links to the ViewProfile action with the raw UserID.
                        Block.Send("<b>" & component.insHref("matchmaker.aspx?DoAction=ViewProfile&UserID=" & component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("UserID"), False), component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("Username"), False), "", False, "", "", "", "", "", True, "") & "</b><br/>")
                        Block.Send(component.LangText("Last Login", True) & ": " & component.Format_Date(dateLastLogin, 1, 1) & "<br/>")
                        Block.Send(component.LangText("Views", True) & ": " & component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("Views"), False) & "</td>")
                        Block.Send("<td width=""50%"" valign=""top"">" & component.LangText("Age", True) & ": " & iAge & "<br/>")
                        Block.Send(component.LangText("Gender", True) & ": " & sGender & "<br/>")
                        Block.Send(component.LangText("Location", True) & ": " & sLocation & "<br/>")
                        ' Distance is printed whenever a PostalCode was posted, recomputed with
                        ' the same call used for the radius test.
                        If component.Request("PostalCode", True) <> "" Then
                            Block.Send(component.LangText("Distance", True) & ": " & component.Radius_findZipDistance(component.Request("PostalCode", True), component.openNull(dstMatchMaker.Tables(0).Rows(i).Item("ZipCode"), False)) & " " & component.LangText("Miles", True))
                        End If
                        Block.Send("</td></tr></table></td></tr>")
                        ' iStart counts only rendered cards, so OffSetRows sees the number of
                        ' cards shown, not of rows skipped.
                        iStart = iStart + 1
                    End If
                Next
                Block.Send("</table><br/>")
                ' Page links repeat Keywords, ToSex, PostalCode, Miles, FromAge and ToAge,
                ' URL-encoded, so later pages run the same search.
                Block.Send(component.PageList(iNumberOfRecords, iRecordPerPage, iLimit, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords", True)) & "&ToSex=" & clsEncoding.UrlEncode(component.Request("ToSex", True)) & "&PostalCode=" & clsEncoding.UrlEncode(component.Request("PostalCode", True)) & "&Miles=" & clsEncoding.UrlEncode(component.Request("Miles", True)) & "&FromAge=" & clsEncoding.UrlEncode(component.Request("FromAge", True)) & "&ToAge=" & clsEncoding.UrlEncode(component.Request("ToAge", True)) & "&", ""))
            Else
                ' Shown only when the SQL returns nothing; when every row fails the radius test an
                ' empty table is returned instead.
                Block.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.", True) & "</p>")
            End If
            dstMatchMaker.Dispose()
        End If
        PUB_Match_Search = Block.HTMLsource
    End Function

    '##########################################################################################
    Public Function USR_Match_Waiting_Approval() As String
        ' Fixed notice, in the page language, that a just-posted profile is waiting for approval.
        USR_Match_Waiting_Approval = "<p class=""SuccessMsg"">" & component.LangText("The profile that you have just posted is waiting for approval.", True) & "</p>"
    End Function


End Class
