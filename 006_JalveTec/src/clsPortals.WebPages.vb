' Builds the admin HTML list of one menu's portal pages and deletes pages picked from that list.
' ADM_Portals_Web_Pages first applies any pending enable toggle from the request. It then reads
' the menu's active page IDs in Weight, LinkText order and takes one screen of them. Each record
' is fetched on its own to render a row with an edit link, a checkbox, an order control, an enable
' toggle and a URL cell. The form posts the chosen DoAction and the checked PageID values, and
' ADM_Portals_Web_Pages_Delete reads that same PageID field. Every query is limited to
' component.intPortalID.
Imports System.Web
Partial Public Class clsPortals
	
    Function ADM_Portals_Web_Pages() As String
		Dim DB As New StringBlock
		Dim DR As System.Data.DataSet
		Dim Body As String = ""
		Dim intMenuID As Integer = 0
		Dim intPage As Integer = 0
		Dim intPageStart As Integer = 0
		Dim intPageEnd As Integer = 0
		Dim intPageSize As Integer = 0
		Dim intRecord As Integer
		Dim intNoOfRecords As Integer = 0
		Dim intNoOfPages As Integer = 0
		Dim intRowCount As Integer = 0
		Dim strOnclick As String = ""
		Dim strSQL As String = ""
		
        ' The toggle runs before the listing queries, so the rows drawn below already show the new
        ' Enable value. The cache is cleared so other readers do not keep the old state.
        If component.Request("DoAction", True) = "WPagesEnable" Then
            control.ExecuteSQL(0, "UPDATE PortalPages SET Enable='" & Val(component.Request("Enabled", True)) & "' WHERE PortalID='" & component.intPortalID & "' AND ID='" & component.FixWord(component.Request("PageID", True)) & "'")
            component.Cache_Remove()
        End If
        'end update
        intPageSize = Val(component.Setup(992, "RecPerAPage"))
        ' With no MenuID in the request, menu 3 is listed. The same value goes into the hidden
        ' field and the pager links, so the menu stays the same across posts.
        If component.Request("MenuID", True) <> "" Then
            intMenuID = Val(component.Request("MenuID", True))
        Else
            intMenuID = 3
        End If
        If component.Request("Page", True) <> "" Then
            intPage = Val(component.Request("Page", True))
        Else
            intPage = 1
        End If
        ' form
        DB.Send(component.startForm("/cwadmin/admportals.aspx", "frmPages", "post", False, "", ""))
        DB.Send("<table width=""100%"" cellspacing=""1"" align=""center"" class=""TableTop"">")
        DB.Send("<tr class=""TableTop"">")
        DB.Send("<td align=""left""><select name=""DoAction"" class=""Dropdown"">")
        DB.Send("<option value="""">" & component.LangText("Choose an Action", True) & "</option>")
        DB.Send("<option value=""DeleteWPages"">" & component.LangText("Delete pages", True) & "</option>")
        DB.Send("</select> " & component.InsButton("Go", "javascript:document.frmPages.submit()", "", "if(confirm('" & component.LangText("Are you sure you want to perform this action", True) & "')) return true; else return false;", "", "", "") & "</td>")
		DB.Send("</tr></table>")
        DB.Send("<table width=""100%"" align=""center"" class=""Table"">")
        DB.Send(component.insHidden("MenuID", CStr(intMenuID), ""))
        DB.Send(component.insHidden("PortalID", CStr(component.intPortalID), ""))
        DB.Send("<tr class=""TableHeader"">")
		' This count only decides whether the check-all box is drawn. Only PageID 200 and 201 are
		' counted, which matches the pages that get a delete checkbox below.
		strSQL = "SELECT ID FROM PortalPages WHERE UserPageName <> '' AND MenuID=" & intMenuID & " AND PageID IN ('200','201') AND PortalID='" & component.intPortalID & "' AND Activated='1' ORDER BY Weight, LinkText"
		DR = control.ExecuteSQL(1,strSQL)
        If DR.Tables(0).Rows.Count = 0 Then
            DB.Send("<td width=""10"">&nbsp;</td>")
        Else
            DB.Send("<td width=""10"">" & component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""") & "</td>")
        End If
        DR.Dispose()
        DB.Send("<td width=""140""><b>" & component.LangText("Page Name", True) & "</b></td>")
		DB.Send("<td><b>" & component.LangText("Description", True) & "</b></td>")
		DB.Send("<td width=""50"" align=""center""><b>" & component.LangText("Order", True) & "</b></td>")
		DB.Send("<td width=""60"" align=""center""><b>" & component.LangText("Enabled", True) & "</b></td>")
		DB.Send("<td width=""30"" align=""center""><b>" & component.LangText("URL", True) & "</b></td>")
		DB.Send("</tr>")
		' Unlike the check-all count above, this selects every active page of the menu, whatever
		' its PageID or UserPageName. Only IDs are read here; the full record for each row is
		' fetched inside the loop.
		strSQL = "SELECT ID FROM PortalPages WHERE MenuID='" & intMenuID & "' AND PortalID='" & component.intPortalID & "' AND Activated='1' ORDER BY Weight, LinkText"
		DR = control.ExecuteSQL(1,strSQL)
		If DR.Tables(0).Rows.Count = 0 Then
			DB.Send("<tr class=""TableBody1"">")
            DB.Send("<td colspan=""6"" align=""center""><b>" & component.LangText("Sorry, no pages to list for this menu.", True) & "</b></td>")
			DB.Send("</tr>")
			DB.Send("</table>")
			DB.Send(component.endForm())
        Else
            ' The page number is read again from the request. An empty value gives Val 0, which
            ' the branch below treats as page 1.
            intPage = Val(component.Request("Page", True))
            ' intPageSize is one less than the setting because the loop below runs from start to
            ' end inclusive. With RecPerAPage 10, intPageSize is 9 and each screen covers indexes
            ' start to start+9, which is ten rows.
            intPageSize = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intNoOfRecords = DR.Tables(0).Rows.Count
            intNoOfPages = If(intPageSize > 0, CInt(intNoOfRecords / intPageSize), 0)
            If intNoOfRecords Mod 20 <> 0 Then
                intNoOfPages = intNoOfPages
            End If
            If intPage <= 1 Then  'get start page
                intPageStart = 0
                intPage = 1
            Else
                ' This works out to (intPage-1)*(intPageSize+1), the zero-based index of the first
                ' row. With RecPerAPage 10 and page 3: 3*9-9+3-1 = 20, so rows 20 to 29 are shown.
                intPageStart = intPage * intPageSize - intPageSize + intPage - 1
            End If
            intPageEnd = intPageStart + intPageSize
            ' The end is clamped to the last row index. With 25 records, page 3 ends at 24 instead
            ' of 29.
            If intNoOfRecords < intPageEnd Then
                intPageEnd = intNoOfRecords - 1
            End If
            intRowCount = 1
			Dim DR1 As New System.Data.DataSet

			For intRecord = intPageStart To intPageEnd
				' The clamp above does not fire when the record count equals intPageEnd. For
				' example, with 29 records the end stays 29, and this check stops the loop before
				' reading the missing index 29.
				If DR.Tables(0).Rows.Count = intRecord Then
					Exit For
				End If
				'do a query for each page
				intRowCount = intRowCount + 1
				strSQL = "SELECT ID,UserPageName,MenuID,PageID,LinkText,Description,Weight,Enable FROM PortalPages WHERE PortalID='" & Me.component.intPortalID & "' AND ID='" & Me.component.openNull(DR.Tables(0).Rows(intRecord)("ID"), True) & "' AND Activated='1'"
				DR1 = control.ExecuteSQL(1, strSQL)
				If component.OffSetRows(intRowCount) = True Then
                    DB.Send("<tr class=""TableBody1"" onMouseOver=""this.className='TableBodyHighlight'"" onMouseOut=""this.className='TableBody1'"">")
				Else
                    DB.Send("<tr class=""TableBody2"" onMouseOver=""this.className='TableBodyHighlight'"" onMouseOut=""this.className='TableBody2'"">")
				End If
                ' Rows with PageID 201 open the external-link editor and pass the record ID as
                ' PageID. All other rows open the page editor and pass it as ID.
                If Val(component.openNull(DR1.Tables(0).Rows(0)("PageID"), False)) = 201 Then
                    strOnclick = " onclick=""document.location.href='/cwadmin/admportals.aspx?DoAction=ModifyELink&PageID=" & component.openNull(DR1.Tables(0).Rows(0)("ID"), False) & "&PortalID=" & component.intPortalID & "'"""
                Else
                    strOnclick = " onclick=""document.location.href='/cwadmin/admportals.aspx?DoAction=ModifyWPage&ID=" & component.openNull(DR1.Tables(0).Rows(0)("ID"), False) & "&PortalID=" & component.intPortalID & "'"""
                End If
                ' Only PageID 200 and 201 rows get a PageID checkbox holding the record ID. The
                ' other rows show a blank cell that still opens the editor when clicked.
                If Val(component.openNull(DR1.Tables(0).Rows(0)("PageID"), False)) = 200 Or Val(component.openNull(DR1.Tables(0).Rows(0)("PageID"), False)) = 201 Then
                    DB.Send("<td valign=""top"" width=""10"" align=""center"">" & component.insCheckbox("PageID", component.openNull(DR1.Tables(0).Rows(0)("ID"), False), "", "", "") & "</td>")
                Else
                    DB.Send("<td valign=""top"" width=""10"" align=""center""" & strOnclick & ">&nbsp;</td>")
                End If
                DB.Send("<td valign=""top""" & strOnclick & ">" & HttpUtility.HtmlEncode(component.openNull(DR1.Tables(0).Rows(0)("LinkText"), False)) & "</td>")
                ' PageID 201 rows show a fixed translated label instead of their Description.
                ' Every free-text value from the table is HTML-encoded before output.
                If Val(component.openNull(DR1.Tables(0).Rows(0)("PageID"), False)) = 201 Then
                    DB.Send("<td valign=""top""" & strOnclick & ">" & component.LangText("External Menu Link", True) & "</td>")
                Else
                    DB.Send("<td valign=""top""" & strOnclick & ">" & HttpUtility.HtmlEncode(component.openNull(DR1.Tables(0).Rows(0)("Description"), False)) & "</td>")
                End If
                DB.Send("<td width=""50"" align=""center"" valign=""top"">")
                ' The position passed is intPageStart + intRowCount - 1, the one-based place of
                ' the row among all records. For the first row on page 3 with ten rows per screen:
                ' 20 + 2 - 1 = 21.
                DB.Send(component.insWeight(intNoOfRecords, intPageStart + intRowCount - 1, "/cwadmin/admportals.aspx?ID=" & component.openNull(DR1.Tables(0).Rows(0)("ID"), False) & "&MenuID=" & intMenuID & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID & "&", "UpdateWeight"))
                DB.Send("</td>")
                ' Rows with PageID 33, 11, 21, 29 or 34 always show Yes and get no toggle link,
                ' whatever their Enable value is.
                If Val(component.openNull(DR1.Tables(0).Rows(0)("PageID"), False)) = 33 Or Val(component.openNull(DR1.Tables(0).Rows(0)("PageID"), False)) = 11 Or Val(component.openNull(DR1.Tables(0).Rows(0)("PageID"), False)) = 21 Or Val(component.openNull(DR1.Tables(0).Rows(0)("PageID"), False)) = 29 Or Val(component.openNull(DR1.Tables(0).Rows(0)("PageID"), False)) = 34 Then
                    DB.Send("<td width=""60"" align=""center"" valign=""top""" & strOnclick & ">" & component.LangText("Yes", True) & "</td>")
                ElseIf component.openBoolean(DR1.Tables(0).Rows(0)("Enable")) Then
                    ' The link sends the opposite of the current state, Enabled=0 here and
                    ' Enabled=1 below. The WPagesEnable branch at the top of this function reads
                    ' it on the next request.
                    DB.Send("<td width=""60"" align=""center"" valign=""top""" & strOnclick & ">" & component.insHref("/cwadmin/admportals.aspx?DoAction=WPagesEnable&PageID=" & component.openNull(DR1.Tables(0).Rows(0)("ID"), False) & "&MenuID=" & clsEncoding.UrlEncode(component.Request("MenuID", True)) & "&Enabled=0&PortalID=" & component.intPortalID, "Yes", "", True, "", "", "", "", "", True, "") & "</td>")
                Else
                    DB.Send("<td width=""60"" align=""center"" valign=""top""" & strOnclick & ">" & component.insHref("/cwadmin/admportals.aspx?DoAction=WPagesEnable&PageID=" & component.openNull(DR1.Tables(0).Rows(0)("ID"), False) & "&MenuID=" & clsEncoding.UrlEncode(component.Request("MenuID", True)) & "&Enabled=1&PortalID=" & component.intPortalID, "No", "", True, "", "", "", "", "", True, "") & "</td>")
                End If
                ' Only PageID 200 rows get a button that shows their /viewpage.aspx address in a
                ' dialog. Every other row shows N/A.
                If Val(component.openNull(DR1.Tables(0).Rows(0)("PageID"), False)) = 200 Then
                    DB.Send("<td valign=""top"" width=""30"" align=""center"">" & component.InsButton("URL", "javascript:" & component.Verify_Alert_Box("Page URL", "/viewpage.aspx?ID=" & component.openNull(DR1.Tables(0).Rows(0)("ID"), False), False, False, True, True, "400", ""), "", "", "", "", "") & "</td>")
                Else
                    DB.Send("<td valign=""top"" width=""30"" align=""center"">" & component.LangText("N/A", True) & "</td>")
                End If
                DB.Send("</tr>")
				DR1.Dispose()
			Next intRecord
			DB.Send("</table>")
            DB.Send(component.endForm())
            ' The pager is placed after the form closes. Its links return with DoAction=WPages and
            ' keep the MenuID and PortalID.
            DB.Send(component.PageList(intNoOfRecords, intPageSize, intPage, "/cwadmin/admportals.aspx?DoAction=WPages&MenuID=" & intMenuID & "&PortalID=" & component.intPortalID & "&", ""))
		End If
		DR.Dispose()
		Return DB.HTMLsource
	End Function
    Public Sub ADM_Portals_Web_Pages_Delete()
        ' Checked boxes that share the name PageID arrive as one comma-joined string, which is
        ' split back into single record IDs here. If none are checked, the split gives one empty
        ' element.
        Dim strPages() As String = Split(component.Request("PageID", True), ",")
        For i = 0 To UBound(strPages)
            ' The PageID >= '200' condition limits deletes to the rows this portal allows to be
            ' removed, matching the rows that get a checkbox. Each ID goes through FixWord before
            ' it is placed in the SQL.
            control.ExecuteSQL(0,"DELETE FROM PortalPages WHERE PageID >= '200' AND PortalID='" & component.intPortalID & "' AND ID='" & component.FixWord(strPages(i)) & "'")
        Next
        ' The cache is cleared once, after all the deletes have run.
        component.Cache_Remove()
    End Sub
End Class
