''' <summary>
''' Renders the guestbook for members and administrators and saves, edits and deletes its entries,
''' all scoped to the current portal. The public list and the admin table both read Guestbook rows
''' joined to Members for the poster's username, and the public list pages through them in memory.
''' One entry form serves both sides: an empty EntryID means a new entry. That EntryID, plus a
''' UserID for admins, travels as hidden fields to PUB_Guestbook_Save, which redirects back to a
''' list. The public list shows a success note when Posted=Y arrives, and each method gathers its
''' HTML in a StringBlock and returns it as a string.
''' </summary>
Public Class clsGuestbook

	Dim control As New clsDBOpen
	Dim component As New clsFunctions

	Private Const GetModuleID As Long = 14

	Public Function USR_Guestbook_Main() As String
		Dim RowColor As Integer = 0
		Dim CurrentPage, CurrentPageStart, PageSize, CurrentPageEnd, TotalPages, TotalRecords As Integer
		Dim objRS As DataSet
		Dim StringBlock As New StringBlock

		CurrentPage = 0
		RowColor = 0
		CurrentPageStart = 0
		CurrentPageEnd = 0
		PageSize = 0
		TotalRecords = 0
		TotalPages = 0

		' Save redirects here with Posted=Y after a public post, so the note follows a fresh
		' entry.
		If component.Request("Posted", True) = "Y" Then
			StringBlock.Send("<p class=""successMsg"">" & component.LangText("Your guestbook entry has been successfully posted to our website.") & "</p>")
		End If

		objRS = New DataSet
		' All rows for the portal are loaded, newest first, and the paging below picks a slice by
		' row index rather than in SQL.
		objRS = control.ExecuteSQL(1, "SELECT G.*,M.Username FROM Guestbook AS G,Members AS M WHERE G.UserID=M.UserID AND G.PortalID='" & component.intPortalID & "' ORDER BY G.DatePosted DESC")

		CurrentPage = Val(component.Request("Page", True))
		' PageSize holds the per-page setting minus one, which is the offset from a page's first
		' row index to its last; the counts below add the one back.
		PageSize = Val(component.Setup(992, "RecPerAPage")) - 1
		TotalRecords = objRS.Tables(0).Rows.Count
		' Pages are rounded up: 25 rows at 10 per page give 25 \ 10 = 2, remainder 5, so 3 pages.
		TotalPages = TotalRecords \ (PageSize + 1)
		If TotalRecords Mod (PageSize + 1) <> 0 Then TotalPages = TotalPages + 1

		' A missing or non-numeric Page value gives Val 0, which is treated as page 1.
		If CurrentPage <= 1 Then
			CurrentPageStart = 0
			CurrentPage = 1
		Else
			' Equals (CurrentPage - 1) * (PageSize + 1); with 10 per page (PageSize 9), page 3
			' gives 27 - 9 + 3 - 1 = 20, so rows 20 to 29.
			CurrentPageStart = CurrentPage * PageSize - PageSize + CurrentPage - 1
		End If

		CurrentPageEnd = CurrentPageStart + PageSize
		' When the page runs past the data, the last index is clamped to the final row: 25 rows on
		' page 3 end at index 24 instead of 29.
		If TotalRecords < CurrentPageEnd Then CurrentPageEnd = TotalRecords - 1

		If objRS.Tables(0).Rows.Count > 0 Then
			For count = CurrentPageStart To CurrentPageEnd
				' When TotalRecords equals CurrentPageEnd the clamp above does not fire, so the
				' end index is one past the last row and this exit stops before reading it.
				If objRS.Tables(0).Rows.Count = count Then Exit For
				RowColor = RowColor + 1
				StringBlock.Send("<table width=""100%"" align=""center"" class=""Table"">")
				StringBlock.Send("<tr class=""TableHeader"">")
				StringBlock.Send("<td width=""33%""><b>" & component.LangText("Posted By") & "</b> " & component.insHref("userinfo.aspx?UserID=" & component.openNull(objRS.Tables(0).Rows(count).Item("UserID")), component.openNull(objRS.Tables(0).Rows(count).Item("Username"))) & "</td>")
				StringBlock.Send("<td width=""33%"" align=""center""><b>" & component.LangText("Email Address") & "</b> " & component.insHref("mailto:" & component.openNull(objRS.Tables(0).Rows(count).Item("EmailAddress")), component.openNull(objRS.Tables(0).Rows(count).Item("EmailAddress"))) & "</td>")
				StringBlock.Send("<td width=""33%"" align=""right""><b>" & IIf(component.openNull(objRS.Tables(0).Rows(count).Item("SiteURL")) <> "" And Left(component.openNull(objRS.Tables(0).Rows(count).Item("SiteURL")), 7) = "http://" And Len(component.openNull(objRS.Tables(0).Rows(count).Item("SiteURL"))) > 11, component.LangText("Site URL") & "</b> " & component.insHref(component.openNull(objRS.Tables(0).Rows(count).Item("SiteURL")), component.openNull(objRS.Tables(0).Rows(count).Item("SiteURL")), "_blank"), "") & "</td>")
				StringBlock.Send("</tr><tr class=""TableBody1"">")
				' Line feeds in the stored message become <br/> so multi-line entries keep their
				' breaks.
				StringBlock.Send("<td colspan=""3"">" & Replace(component.openNull(objRS.Tables(0).Rows(count).Item("Message")), Chr(10), "<br/>") & "</td>")
				StringBlock.Send("</tr><tr class=""TableBody1"">")
				StringBlock.Send("<td colspan=""3"" align=""right""><b>" & component.LangText("Date Posted") & "</b> " & component.openNull(objRS.Tables(0).Rows(count).Item("DatePosted")) & "</td>")
				StringBlock.Send("</tr></table><br/>")
			Next
		End If
		objRS.Dispose()

		If TotalRecords > PageSize Then
			StringBlock.Send("<p align=""center"">" & component.LangText("Pages") & " [")
			' CurrentPage is reused here as the loop counter for the page links.
			For CurrentPage = 1 To TotalPages
				If CurrentPage = Val(component.Request("Page", True)) Then
					StringBlock.Send(" <b>" & CurrentPage & "</b> ")
				Else
					StringBlock.Send(component.insHref("guestbook.aspx?Page=" & CurrentPage, CurrentPage) & " ")
				End If
			Next
			StringBlock.Send("]</p>")
		End If

		Return StringBlock.HTMLsource
	End Function

	Public Function ADM_Guestbook_Manage() As String
		Dim link As String
		Dim count As Integer
		Dim result As DataSet
		Dim ThisRow As DataRow
		Dim StringBlock As New StringBlock

		link = ""
		count = 0
		Dim where As String = ""

		Dim fItems As New ArrayList
		Dim fAbbr As New ArrayList

		' The filter condition uses the G. prefix so its columns refer to the Guestbook alias in
		' the query below.
		where = component.Filter_Where_Clause(GetModuleID, False, "G.")

		StringBlock.Send(component.Filter_Effect(GetModuleID))

		result = New DataSet
		' Unlike the public list, entries here are listed oldest first.
		result = control.ExecuteSQL(1, "SELECT G.*,M.Username FROM Guestbook AS G,Members AS M WHERE G.UserID=M.UserID AND G.PortalID='" & component.intPortalID & "'" & where & " ORDER BY G.DatePosted")
		If result.Tables(0).Rows.Count = 0 Then
			StringBlock.Send("<p class=""errorMsg"">" & component.LangText("There currently are not any entries to list.") & "</p>")
		Else
			StringBlock.Send(component.startForm("/cwadmin/admguestbook.aspx?PortalID=" & component.intPortalID, "frmGuestbook", "post"))
			StringBlock.Send(component.Filter_Inputs(GetModuleID))

			' fItems and fAbbr are parallel lists, so each label is paired with the key at the
			' same index.
			fItems.Add("Delete entries")
			fAbbr.Add("DeleteEntry")
			StringBlock.Send(component.drawFilterTable(fItems, fAbbr, "frmGuestbook"))

			StringBlock.Send(component.startTable(GetModuleID))
			StringBlock.Send(component.drawTitleBar("Manage Entries", "4", "", True))
			StringBlock.Send(component.startRow(0, "", ""))
			' The header checkbox passes its checked state to the page script boxcheck for the
			' whole form.
			StringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
			StringBlock.Send(component.drawColumn(2, 0, "Username", True))
			StringBlock.Send(component.drawColumn(3, 0, "Message", True))
			StringBlock.Send(component.drawColumn(4, 0, "Date Posted", True))
			StringBlock.Send(component.endRow)
			For Each ThisRow In result.Tables(0).Rows
				count = count + 1
				' Each cell links to its entry's edit view and carries the current filter in the
				' query string, which the edit form re-emits through Filter_Inputs.
				link = "admguestbook.aspx?DoAction=ModifyEntry&EntryID=" & component.openNull(ThisRow.Item("EntryID"), False) & component.Filter_QueryString(GetModuleID, True) & "&PortalID=" & component.intPortalID
				StringBlock.Send(component.startRow(count, "", ""))
				' Checkbox values are the EntryIDs, and ADM_Guestbook_Delete reads the ticked ones
				' as a comma-separated GuestbookID value.
				StringBlock.Send(component.drawColumn(1, count, component.insCheckbox("GuestbookID", component.openNull(ThisRow.Item("EntryID"), False), "", "", "")))
				StringBlock.Send(component.drawColumn(2, count, component.openNull(ThisRow.Item("Username"), False), , , , link, , , , True))
				StringBlock.Send(component.drawColumn(3, count, component.openNull(ThisRow.Item("Message"), False), , , , link, , , , True))
				StringBlock.Send(component.drawColumn(4, count, component.openNull(ThisRow.Item("DatePosted"), False), , , , link, , , , True))
				StringBlock.Send(component.endRow)
			Next
			StringBlock.Send(component.endTable)
		End If

		result.Dispose()

		Return StringBlock.HTMLsource
	End Function

	Public Sub PUB_Guestbook_Save(ByVal fromAdmin As Boolean)
		Dim ID As String
		Dim msg As String
		Dim UserID As String

		UserID = ""
		ID = ""
		msg = ""

		If fromAdmin = False Then
			UserID = component.Session_User_ID
			' Public users stop without saving when the entry named by EntryID belongs to someone
			' else; an empty EntryID skips this check as a new entry.
			If component.Request("EntryID", True) <> "" AndAlso component.Record_Owned_By_Other("Guestbook", "EntryID", component.Request("EntryID", True)) Then Exit Sub
		Else
			' Admins save under the UserID hidden field written by the admin form. When it is
			' empty, as for a new entry, their own session ID is used.
			If component.Request("UserID", True) <> "" Then
				UserID = component.Request("UserID", True)
			Else
				UserID = component.Session_User_ID
			End If
		End If

		ID = modIdentity.GetIdentity

		' Message is stripped of HTML before storing. The last argument pairs a |%|-separated
		' field list with a |%|-separated value list across the |$$| marker, so names and values
		' must stay in the same order.
		component.UpdateRecord("EmailAddress,SiteURL", "Guestbook", "EntryID", component.Request("EntryID", True), "Message|$$|" & component.RemoveHTML(component.Request("Message", True)), "UserID|%|EntryID|%|DatePosted|%|PortalID|$$|" & UserID & "|%|" & ID & "|%|" & component.Format_Date(Now, 6) & "|%|" & component.intPortalID)

		' The activity record is written only for new entries and uses the same ID generated
		' above.
		If component.Request("EntryID", True) = "" Then
			msg = component.LangText("Sign Guestboook") & vbCrLf
			msg = msg & component.Request("Message", True) & vbCrLf
			component.Activity_Write("SIGNGUESTBOOK", msg, GetModuleID, ID, "", "")
		End If
		' Back to the list, which tells of the saved entry (Posted=Y).
		component.Redirect(IIf(fromAdmin, "/cwadmin/admguestbook.aspx?PortalID=" & component.intPortalID, "guestbook.aspx?Posted=Y"))
	End Sub

	''' <summary>
	''' When no row matches EntryID, this builds a blank sign form prefilled from the logged-in
	''' member; otherwise it loads the entry for editing.
	''' </summary>
	Public Function PUB_Guestbook_Modify(ByVal fromAdmin As Boolean) As String
		Dim Title As String
		Dim btnlabel As String
		Dim Msg As String
		Dim RemoteUserID As String
		Dim RemoteName As String
		Dim Email As String
		Dim URL As String
		Dim objRS As DataSet
		Dim StringBlock As New StringBlock

		Title = ""
		RemoteUserID = ""
		RemoteName = ""
		Email = ""
		URL = ""
		Msg = ""
		btnlabel = ""

		component.RequireLogin("2")

		' The START and END calls bracket the checks for EmailAddress and Message inside Verify,
		' which the submit button calls.
		StringBlock.Send(component.Verify_Form("frmGuestbook", "EmailAddress", "Email Address", "Email", "START", "", "", "Verify", False, "1"))
		StringBlock.Send(component.Verify_Form("frmGuestbook", "Message", "Message", "String", "END", "", "", "Verify", False, "1"))

		objRS = New DataSet
		objRS = control.ExecuteSQL(1, "SELECT G.*,M.Username FROM Guestbook AS G,Members AS M WHERE G.UserID=M.UserID AND G.EntryID='" & component.FixWord(component.Request("EntryID", True)) & "'")
		If objRS.Tables(0).Rows.Count = 0 Then
			' A public new entry first goes through this module's points check.
			If fromAdmin = False Then component.Points_Check_Redirect(GetModuleID, "PostSubmitForm")
			Title = "Sign the Guestbook"
			btnlabel = "Sign"
			Email = component.GetUserInformation("EmailAddress")
			RemoteName = component.Session_User_Name
			URL = "http://"
		Else
			Title = "Edit Guestbook Entry"
			btnlabel = "Save"
			RemoteUserID = component.openNull(objRS.Tables(0).Rows(0).Item("UserID"))
			RemoteName = component.openNull(objRS.Tables(0).Rows(0).Item("Username"))
			Email = component.openNull(objRS.Tables(0).Rows(0).Item("EmailAddress"))
			URL = component.openNull(objRS.Tables(0).Rows(0).Item("SiteURL"))
			Msg = component.openNull(objRS.Tables(0).Rows(0).Item("Message"))
		End If
		objRS.Dispose()

		If fromAdmin = True Then
			StringBlock.Send(component.startFieldset("/cwadmin/admguestbook.aspx?DoAction=SaveEntry&PortalID=" & component.intPortalID, Title, "Guestbook"))
			' Admin edits carry the entry's original owner, so Save keeps that UserID instead of
			' the admin's.
			StringBlock.Send(component.insHidden("UserID", RemoteUserID))
		Else
			StringBlock.Send(component.startFieldset("guestbook.aspx?DoAction=SaveEntry", Title, "Guestbook"))
		End If

		' The echoed EntryID decides in Save whether an entry is updated or a new one is created
		' and logged.
		StringBlock.Send(component.insHidden("EntryID", component.Request("EntryID", True)))

		If fromAdmin = True Then
			StringBlock.Send(component.Filter_Inputs(GetModuleID))
		End If

		StringBlock.Send(component.makeLabel("User Name", False, True))
		StringBlock.Send(RemoteName & "<br/>")
		StringBlock.Send(component.makeLabel("Email Address", False, True))
		StringBlock.Send(component.insTextbox("EmailAddress", "250", "100", Email) & "<br/>")
		StringBlock.Send(component.makeLabel("Web Site", False, True))
		StringBlock.Send(component.insTextbox("SiteURL", "250", "100", URL) & "<br/>")
		StringBlock.Send(component.makeLabel("Message", True, True))
		StringBlock.Send(component.insTextarea("Message", "250", "100", Msg) & "<br/>")

		StringBlock.Send("<div class=""fieldsetButton"">" & component.InsButton(btnlabel, "javascript:Verify()") & "</div>")

		StringBlock.Send(component.endFieldset)

		Return StringBlock.HTMLsource
	End Function

	Public Sub ADM_Guestbook_Delete()
		Dim lstEP() As String
		' GuestbookID holds the comma-joined values of the ticked checkboxes, and each EntryID is
		' deleted by its own statement.
		lstEP = Split(component.Request("GuestbookID", True), ",")
		For count = 0 To UBound(lstEP)
			control.ExecuteSQL(0, "DELETE FROM Guestbook WHERE EntryID='" & component.FixWord(lstEP(count)) & "'")
		Next
	End Sub

End Class
