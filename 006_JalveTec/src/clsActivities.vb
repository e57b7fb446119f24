''' <summary>
''' Builds the admin HTML for listing activity records and for adding a new activity by hand.
''' ADM_Activity_Main collects filter and user conditions into a WHERE clause and reads the matching
''' activity IDs, newest first. It then shows one page of them, loading each row's details with a
''' separate query. ADM_Activity_Modify handles the SaveActivity post first: it resolves the member,
''' writes the activity and redirects. Otherwise it renders the entry form, refilled from the
''' request. Both methods share the clsDBOpen and clsFunctions instances and the module ID constant.
''' </summary>
Public Class clsActivities

    Dim control As New clsDBOpen
    Dim component As New clsFunctions
    ''' <summary>
    ''' Passed to every filter helper and to startTable so both methods read and write the same
    ''' filter state for this listing.
    ''' </summary>
    Const GetModuleID As Long = 998

    Public Function ADM_Activity_Main(ByVal strPageName As String, ByVal showFilter As Boolean, ByVal sUserID As String) As String

        Dim results As New StringBlock
        Dim ArrTopic As New ArrayList
        Dim ArrLink As New ArrayList
        Dim page As Integer = 0
        Dim start As Integer = 0
        Dim ending As Integer = 0
        Dim rpage As Integer = 0
        Dim total As Integer = 0
        Dim pagecount As Integer = 0
        Dim count As Integer = 0
        Dim strWhereClause As String = ""
        ' The filter helper may return an empty string, so the user condition below has to choose
        ' between starting a WHERE clause and extending one with AND.
        strWhereClause = component.Filter_Where_Clause(GetModuleID, True, "")
        results.Send(component.Filter_Effect(GetModuleID))

        If sUserID <> "" Then
            If strWhereClause = "" Then
                strWhereClause = " WHERE UserID='" & component.FixWord(sUserID) & "'"
            Else
                strWhereClause = strWhereClause & " AND UserID='" & component.FixWord(sUserID) & "'"
            End If
        End If

        Dim sdrActivities As New Data.DataSet
        Dim sdrBody As New Data.DataSet

        ' Only IDs are read here, in date order, so the total count for paging is cheap; the
        ' columns for each shown row are fetched one at a time further down.
        sdrActivities = control.ExecuteSQL(1, "SELECT ActivityID FROM Activities" & strWhereClause & " ORDER BY DatePosted DESC")
        If sdrActivities.Tables(0).Rows.Count = 0 Then
            results.Send("<p class=""errorMsg"">" & component.LangText("Sorry, there currently isn't any actitiies to list.", True) & "</p>")
        Else

            ' A missing or non-numeric Page value gives 0 through Val, which the check below
            ' treats as page 1.
            page = Val(component.Request("Page", True))
            ' rpage is one less than the configured records per page because start and ending are
            ' both inclusive indexes.
            rpage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            total = sdrActivities.Tables(0).Rows.Count
            pagecount = If(rpage > 0, total / rpage, 0)
            If total Mod 20 <> 0 Then
                pagecount = pagecount
            End If
            If page <= 1 Then
                start = 0
                page = 1
            Else
                ' Each page covers rpage + 1 rows. With RecPerAPage 10, rpage is 9, page 1 covers
                ' rows 0 to 9, and page 2 starts at 2*9 - 9 + 1 = 10 and ends at 19.
                start = (page * rpage) - rpage + (page - 1)
            End If
            ending = start + rpage
            ' Clamps the last index to the final row. With 15 rows on page 2, ending drops from 19
            ' to 14.
            If total < ending Then
                ending = total - 1
            End If

            ' The page name is joined straight to the query parameters here and in PageList, so
            ' the caller passes it already ending in its query separator.
            results.Send(component.startForm("/cwadmin/" & strPageName & "UserID=" & Uri.EscapeDataString(sUserID), "frmActivity", "post", False, "", ""))
            results.Send(component.insHidden("PortalID", component.intPortalID, ""))
            results.Send(component.Filter_Inputs(GetModuleID))

            ' ArrTopic and ArrLink are parallel lists: each label shown in the action menu pairs
            ' with the DoAction value at the same index.
            ArrTopic.Add("Delete activities")
            ArrLink.Add("DeleteActivities")

            results.Send(component.drawFilterTable(ArrTopic, ArrLink, "frmActivity", showFilter, "DoAction"))

            results.Send(component.startTable(GetModuleID))
            results.Send(component.drawTitleBar("Activities", "7", "", True, "", True))
            results.Send(component.startRow(0, "", ""))
            ' The header checkbox's onclick passes its checked state to boxcheck for the whole
            ' form, so every row's ActivityID box can be ticked at once.
            results.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            results.Send(component.drawColumn(2, 0, "Date/Time", True, "", 0, "", "", "", "", True, "", "", ""))
            results.Send(component.drawColumn(3, 0, "Type", True, "", 0, "", "", "", "", True, "", "", ""))
            results.Send(component.drawColumn(4, 0, "Description", True, "", 0, "", "", "", "", True, "", "", ""))
            results.Send(component.drawColumn(5, 0, "Module Name", True, "", 0, "", "", "", "", True, "", "", ""))
            results.Send(component.drawColumn(6, 0, "User Name", True, "", 0, "", "", "", "", True, "", "", ""))
            results.Send(component.drawColumn(7, 0, "IP Address", True, "", 0, "", "", "", "", True, "", "", ""))
            results.Send(component.endRow())

            For i = start To ending

                ' When total equals ending exactly (for example 19 rows with ending 19), the clamp
                ' above does not apply, so this stops before reading past the last row.
                If sdrActivities.Tables(0).Rows.Count = i Then
                    Exit For
                End If

                sdrBody = control.ExecuteSQL(1, "SELECT DatePosted,ActType,Description,ModuleID,IPAddress,UserID FROM Activities WHERE ActivityID='" & component.FixWord(component.openNull(sdrActivities.Tables(0).Rows(i).Item("ActivityID"), False)) & "'")
                ' If an ID no longer returns a row, it is skipped. count only advances for rows
                ' actually drawn and is passed to drawColumn as the row position.
                If sdrBody.Tables(0).Rows.Count > 0 Then

                    count = count + 1

                    results.Send(component.startRow(0, "", ""))
                    results.Send(component.drawColumn(1, count, component.insCheckbox("ActivityID", component.openNull(sdrActivities.Tables(0).Rows(i).Item("ActivityID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                    results.Send(component.drawColumn(2, count, component.Format_Date(component.openNull(sdrBody.Tables(0).Rows(0).Item("DatePosted"), False), 1, 1) & "<br/>" & component.Format_Date(component.openNull(sdrBody.Tables(0).Rows(0).Item("DatePosted"), False), 4, 1), False, "", 0, "", "", "", "", True, "", "", ""))
                    results.Send(component.drawColumn(3, count, component.openNull(sdrBody.Tables(0).Rows(0).Item("ActType"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    ' The description is HTML-encoded before Activity_Replace runs with the row's
                    ' user ID, and line breaks become <br/> last. The CrLf appended when saving
                    ' therefore ends up as a trailing break.
                    results.Send(component.drawColumn(4, count, Replace(component.Activity_Replace(HttpUtility.HtmlEncode(component.openNull(sdrBody.Tables(0).Rows(0).Item("Description"), False)), component.openNull(sdrBody.Tables(0).Rows(0).Item("UserID"), False)), vbCrLf, "<br/>"), False, "", 0, "", "", "", "", True, "", "", ""))
                    ' ModuleID is parsed with Val, so a null or non-numeric value is looked up as
                    ' module 0.
                    results.Send(component.drawColumn(5, count, component.LangText(component.Get_Mod_Name(CLng(Val(component.openNull(sdrBody.Tables(0).Rows(0).Item("ModuleID"), False))), True), True), False, "", 0, "", "", "", "", True, "", "", ""))
                    results.Send(component.drawColumn(6, count, component.UserIDRead(component.openNull(sdrBody.Tables(0).Rows(0).Item("UserID"), False)), False, "", 0, "", "", "", "", True, "", "", ""))
                    results.Send(component.drawColumn(7, count, component.openNull(sdrBody.Tables(0).Rows(0).Item("IPAddress"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    results.Send(component.endRow())
                End If

                ' Each per-row DataSet is disposed inside the loop, because a new one is created
                ' on every iteration.
                sdrBody.Dispose()

            Next

            results.Send(component.endTable())
            results.Send(component.endForm())

            ' PageList receives rpage rather than the configured count, so it works with the same
            ' page arithmetic as the start and ending calculation above.
            results.Send(component.PageList(total, rpage, page, "/cwadmin/" & strPageName & "DoAction=Activity&UserID=" & Uri.EscapeDataString(sUserID) & component.Filter_QueryString(GetModuleID, False) & "&", ""))

        End If

        sdrActivities.Dispose()

        ADM_Activity_Main = results.HTMLsource
    End Function

    Public Function ADM_Activity_Modify(ByVal strPageName As String, Optional ByVal sUserID As String = "") As String

        Dim results As New StringBlock
        Dim memberid As String = ""

        ' Saving happens before any output is built. On success Redirect sends the browser away;
        ' on failure the form below is shown again with the posted values.
        If component.Request("DoAction", True) = "SaveActivity" Then
            ' An explicit UserID from the request takes priority; otherwise the typed Username is
            ' looked up in Members, and no match leaves memberid empty.
            If component.Request("UserID", True) <> "" Then
                memberid = component.Request("UserID", True)
            Else
                Dim sdrMember As New Data.DataSet
                sdrMember = control.ExecuteSQL(1, "SELECT UserID FROM Members WHERE Username='" & component.FixWord(component.Request("Username", True)) & "'")
                If sdrMember.Tables(0).Rows.Count > 0 Then
                    memberid = component.openNull(sdrMember.Tables(0).Rows(0).Item("UserID"), False)
                End If
                sdrMember.Dispose()
            End If

            If memberid = "" Then
                results.Send("<p class=""errorMsg"">" & component.LangText("Username does not exist in your database.", True) & "</p>")
            Else
                ' A CrLf is appended to the description, which the list view later turns into
                ' <br/>.
                component.Activity_Write(component.Request("ActType", True), component.Request("ActDescription", True) & vbCrLf, 0, "", memberid, "")
                ' When the form was opened for a specific user, the redirect returns to that
                ' user's activity list with the portal ID. Otherwise it goes back to the posted
                ' page name.
                If component.Request("UserID", True) <> "" Then
                    component.Redirect("/cwadmin/" & component.Request("PageName", True) & "?DoAction=Activity&UserID=" & Uri.EscapeDataString(component.Request("UserID", True)) & "&PortalID=" & CStr(component.intPortalID))
                Else
                    component.Redirect("/cwadmin/" & component.Request("PageName", True))
                End If
            End If
        End If

        ' The first Verify_Form call is marked START and the last END, so any new field check must
        ' be placed between them.
        results.Send(component.Verify_Form("frmActivity", "Username", "Username", "String", "START", "", "", "Verify", False, "1", False, True))
        results.Send(component.Verify_Form("frmActivity", "ActType", "Activity Type", "String", "", "", "", "Verify", False, "1", False, True))
        results.Send(component.Verify_Form("frmActivity", "ActDescription", "Description", "String", "END", "", "", "Verify", False, "1", False, True))

        results.Send(component.startFieldset("/cwadmin/" & strPageName & "?DoAction=SaveActivity", "Add Activity", "Activity", True, False, "", True, ""))
        results.Send(component.insHidden("PortalID", component.intPortalID, ""))
        results.Send(component.insHidden("PageName", strPageName, ""))
        results.Send(component.Filter_Inputs(GetModuleID))

        ' With a known user, the ID travels in a hidden field and the Username box is omitted, so
        ' the save path takes the UserID branch instead of the Members lookup.
        If sUserID <> "" Then
            results.Send(component.insHidden("UserID", sUserID, ""))
        Else
            results.Send(component.makeLabel("Username", True, True, False, False, "", "", ""))
            results.Send(component.insTextbox("Username", "180", "100", component.Request("Username", True), "Textbox", "", "", "", "", "") & "<br/>")
        End If

        results.Send(component.makeLabel("Activity Type", True, True, False, False, "", "", ""))
        results.Send(component.Activity_Dropdown(component.Request("ActType", True)) & "<br/>")

        results.Send(component.makeLabel("Description", True, True, False, False, "", "", ""))
        results.Send(component.insTextarea("ActDescription", "250", "100", component.Request("ActDescription", True), "") & "<br/>")

        results.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        results.Send(component.endFieldset())

        ADM_Activity_Modify = results.HTMLsource
    End Function

End Class
