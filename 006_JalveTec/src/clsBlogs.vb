
''' <summary>
''' Builds the HTML for a portal's blog area: the admin pages under /cwadmin, the member pages and
''' the public pages, plus the deletes and saves those pages post back. Each rendering method
''' queries the Blog table, often joined to Members, through the shared control object. Every query
''' is scoped to component.intPortalID, and markup is streamed into a StringBlock whose HTMLsource
''' the method returns. Comments live in the Comments table, keyed by a blog's BlogID in UniqueID
''' together with this module's ID, so each of the three delete paths removes them alongside the
''' blog rows. The admin listing, the public list and the search results all page one in-memory
''' result set with the same row-window arithmetic. The save path redirects to the read page with
''' Posted=Y, which that page uses to show a success message and skip its points check.
''' </summary>
Public Class clsBlogs

	''' <summary>
	''' ExecuteSQL(1, sql) is used wherever a DataSet is read back, and ExecuteSQL(0, sql) for
	''' DELETE statements whose result is ignored.
	''' </summary>
	Private control As New clsDBOpen
	''' <summary>
	''' Shared helper for request values, settings, language text, HTML building and the current
	''' portal ID; its intPortalID appears in every Blog query here.
	''' </summary>
	Private component As New clsFunctions

	''' <summary>
	''' Module key passed to filters, table styling, points checks, activity logging and the
	''' Comments.ModuleID column, so it ties this module's comments and settings together.
	''' </summary>
	Const GetModuleID As Long = 61

	''' <summary>
	''' Admin overview with one row per member who owns blogs in this portal, showing their blog
	''' count and total comments. It has a check-all column and a bulk "delete user's blog" action,
	''' and it pages through the full result set.
	''' </summary>
	Function ADM_Main() As String
		Dim strOutput As New StringBlock
		Dim lngPoints As Long = 0
		Dim lngTotal As Long = 0
		Dim intRowCounter As Integer = 0
		Dim intEndRow As Integer = 0
		Dim intCurrentPageNo As Integer = 0
		Dim intTotalPages As Integer = 0
		Dim intCurrentRow As Integer = 0
		Dim intTotalRecords As Integer = 0
		Dim intRowsPerPage As Integer = 0
		Dim intCounter As Integer
		Dim strPagingString As String = ""
		Dim strURL As String = ""
		Dim strSQL As String = ""
		Dim strWhereClause As String = ""
		Dim strUsername As String = ""
		Dim strArray As New ArrayList
		Dim strArray_Opt As New ArrayList
		Dim objResults, objResults2 As DataSet
		Dim objRow As DataRow

		' The filter's WHERE fragment is built with the "B." alias so it can be appended straight
		' after the portal condition of the joined query below.
		strWhereClause = component.Filter_Where_Clause(GetModuleID, False, "B.")

		strOutput.Send(component.Filter_Effect(GetModuleID))

		objResults = New DataSet
		' Sorting by Username puts each member's blogs in consecutive rows, which the Username
		' comparison in the loop relies on to emit one row per member.
		strSQL = "SELECT B.*,M.Username FROM Blog AS B,Members AS M WHERE B.UserID=M.UserID AND B.PortalID='" & component.intPortalID & "'" & strWhereClause & " ORDER By Username, BlogID"
		objResults = control.ExecuteSQL(1, strSQL)
		If objResults.Tables(0).Rows.Count = 0 Then
			strOutput.Send("<p class=""errorMsg"">" & component.LangText("There have been no blogs created yet.", True) & "</p>")
		Else
			strOutput.Send(component.startForm("/cwadmin/admblogs.aspx?PortalID=" & component.intPortalID, "frmBlogs"))
			strOutput.Send(component.Filter_Inputs(GetModuleID))

			' The visible label and the posted option value travel as parallel lists, so index 0
			' of each must describe the same action.
			strArray.Add("Delete user's blog")
			strArray_Opt.Add("DeleteUsers")

			strOutput.Send(component.drawFilterTable(strArray, strArray_Opt, "frmBlogs", True))

			strOutput.Send(component.startTable(GetModuleID))

			strOutput.Send(component.drawTitleBar("Manage Users", "4", "", True))
			strOutput.Send(component.startRow(0))
			' The header checkbox passes its checked state to boxcheck for the whole form, so it
			' ticks or clears every UserID checkbox at once.
			strOutput.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
			strOutput.Send(component.drawColumn(2, 0, "Username", True))
			strOutput.Send(component.drawColumn(3, 0, "Total Blogs", True))
			strOutput.Send(component.drawColumn(4, 0, "Total Comments", True))
			strOutput.Send(component.endRow())

			' Val turns a missing or non-numeric Page into 0, which the page check below treats as
			' page 1.
			intCurrentPageNo = Val(component.Request("Page", True))
			' The row window is inclusive at both ends, so one is subtracted from the configured
			' page size; a setting of 10 gives 9 here and the loop covers 10 rows.
			intRowsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
			intTotalRecords = objResults.Tables(0).Rows.Count
			If intRowsPerPage <> 0 Then intTotalPages = intTotalRecords / intRowsPerPage
			If intTotalRecords Mod 20 <> 0 Then
				intTotalPages = intTotalPages
			End If
			If intCurrentPageNo <= 1 Then
				intCurrentRow = 0
				intCurrentPageNo = 1
			Else
				' With 9 from a setting of 10, page 2 starts at 2*9 - 9 + 2 - 1 = 10 and page 3 at
				' 20, which is (page - 1) times the configured size.
				intCurrentRow = (intCurrentPageNo * intRowsPerPage) - intRowsPerPage + intCurrentPageNo - 1
			End If

			' Page 2 then ends at row 19, covering rows 10 to 19.
			intEndRow = intCurrentRow + intRowsPerPage
			' Only a strictly smaller total is clamped. When the total equals intEndRow, the loop
			' reaches an index one past the last row, and the Exit For below stops it there.
			If intTotalRecords < intEndRow Then
				intEndRow = intTotalRecords - 1
			End If

			intRowCounter = 1

			objResults2 = New DataSet
			Dim objResults3 As New DataSet

			' The window counts Blog rows, not members, so a page can show fewer member rows than
			' the page size when members own several blogs.
			For intCounter = intCurrentRow To intEndRow
				' Stops before reading a row index equal to Rows.Count, which the clamp above can
				' leave inside the loop range.
				If objResults.Tables(0).Rows.Count = intCounter Then
					Exit For
				End If

				' Both totals are reset for each source row so one member's figures never carry
				' over into the next.
				lngPoints = 0
				lngTotal = 0

				' The counts are per member, so every row of the same member computes the same
				' figures; only the first row's figures are drawn, because later rows with the
				' same Username are skipped below.
				strSQL = "SELECT Count(UserID) as TotalBlogs FROM Blog WHERE UserID='" & component.openNull(objResults.Tables(0).Rows(intCounter)("UserID"), True) & "' AND PortalID='" & component.intPortalID & "'"
				objResults2 = control.ExecuteSQL(1, strSQL)
				If objResults2.Tables(0).Rows.Count > 0 Then
					lngPoints = component.openNull(objResults2.Tables(0).Rows(0)("TotalBlogs"), False)
				End If
				objResults2.Dispose()

				' Lists the member's blogs so the comment rows for each BlogID can be counted and
				' summed into lngTotal.
				strSQL = "SELECT BlogID,UserID FROM Blog WHERE UserID='" & component.openNull(objResults.Tables(0).Rows(intCounter)("UserID"), True) & "' AND PortalID='" & component.intPortalID & "' ORDER BY BlogID"
				objResults2 = control.ExecuteSQL(1, strSQL)
				If objResults2.Tables(0).Rows.Count > 0 Then
					For Each objRow In objResults2.Tables(0).Rows
						' Comments are matched to a blog by UniqueID equal to its BlogID.
						strSQL = "SELECT Count(UniqueID) as TotalPosts FROM Comments WHERE UniqueID='" & component.openNull(objRow("BlogID"), True) & "'"
						objResults3 = control.ExecuteSQL(1, strSQL)
						If objResults3.Tables(0).Rows.Count > 0 Then
							lngTotal = lngTotal + (CLng(component.openNull(objResults3.Tables(0).Rows(0)("TotalPosts"), False)) * 1)
						End If
						objResults3.Dispose()
					Next
				End If
				objResults2.Dispose()

				' strUsername holds the previous row's Username, and a row is drawn only when it
				' differs, so rows for ann, ann, bob draw ann once and bob once. It starts empty,
				' so the first row on a page is drawn unless its Username is empty.
				If strUsername <> component.openNull(objResults.Tables(0).Rows(intCounter)("Username"), False) Then
					intRowCounter = intRowCounter + 1
					' Every cell of the member row links to the admin ModifyUser view, and the
					' filter query string is carried along so the active filters survive the
					' visit.
					strPagingString = "/cwadmin/admblogs.aspx?DoAction=ModifyUser&UserID=" & component.openNull(objResults.Tables(0).Rows(intCounter)("UserID"), False) & component.Filter_QueryString(GetModuleID, True) & "&PortalID=" & component.intPortalID

					strOutput.Send(component.startRow(intRowCounter))
					strOutput.Send(component.drawColumn(1, intRowCounter, component.insCheckbox("UserID", component.openNull(objResults.Tables(0).Rows(intCounter)("UserID"), False)), False))
					strOutput.Send(component.drawColumn(2, intRowCounter, component.openNull(objResults.Tables(0).Rows(intCounter)("Username"), False), , , , strPagingString))
					strOutput.Send(component.drawColumn(3, intRowCounter, lngPoints, , , , strPagingString))
					strOutput.Send(component.drawColumn(4, intRowCounter, lngTotal, , , , strPagingString))
					strOutput.Send(component.endRow())
				End If

				strUsername = component.openNull(objResults.Tables(0).Rows(intCounter)("Username"), False)
			Next

			strOutput.Send(component.endTable())
			strOutput.Send(component.endForm())
			' The base URL ends with "&" so a further parameter can be appended, and it repeats
			' the filter query string so moving between pages keeps the active filter.
			strOutput.Send(component.PageList(intTotalRecords, intRowsPerPage, intCurrentPageNo, "/cwadmin/admblogs.aspx?PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&"))
		End If
		objResults.Dispose()

		Return strOutput.HTMLsource
	End Function

	''' <summary>
	''' Deletes the blogs whose IDs arrive as a comma-separated BlogID request value, which is also
	''' the name of the checkboxes ADM_Blogs_Users draws. For each ID, this module's comments on it
	''' are removed before the Blog row, within the current portal. An empty value still yields one
	''' empty ID, so the loop runs once.
	''' </summary>
	Sub ADM_Blogs_Delete()
		Dim strBlogID() As String = Nothing
		strBlogID = Split(component.Request("BlogID", True), ",")

		Dim intCounter As Integer
		For intCounter = 0 To UBound(strBlogID)
			control.ExecuteSQL(0, "DELETE FROM Comments WHERE UniqueID='" & component.FixWord(strBlogID(intCounter)) & "' AND ModuleID='" & GetModuleID & "'")
			control.ExecuteSQL(0, "DELETE FROM Blog WHERE BlogID='" & component.FixWord(strBlogID(intCounter)) & "' AND PortalID='" & component.intPortalID & "'")
		Next
	End Sub

	''' <summary>
	''' Removes every blog, along with this module's comments on them, for each member ID in the
	''' comma-separated UserID request value. That value matches the name of the checkboxes ADM_Main
	''' draws.
	''' </summary>
	Sub ADM_Blogs_Delete_Users()
		Dim strUserID() As String = Nothing
		strUserID = Split(component.Request("UserID", True), ",")

		Dim objResults As New DataSet
		Dim objRow As DataRow
		Dim intCounter As Integer
		For intCounter = 0 To UBound(strUserID)
			' The blog IDs must be read before the Blog rows are deleted, because the comment rows
			' can be found only through those IDs.
			objResults = control.ExecuteSQL(1, "SELECT BlogID FROM Blog WHERE UserID='" & component.FixWord(strUserID(intCounter)) & "' AND PortalID='" & component.intPortalID & "'")
			For Each objRow In objResults.Tables(0).Rows
				control.ExecuteSQL(0, "DELETE FROM Comments WHERE UniqueID='" & component.openNull(objRow("BlogID"), True) & "' AND ModuleID='" & GetModuleID & "'")
			Next
			objResults.Dispose()

			' Runs last, after the comments on these blogs have already been deleted.
			control.ExecuteSQL(0, "DELETE FROM Blog WHERE UserID='" & component.FixWord(strUserID(intCounter)) & "' AND PortalID='" & component.intPortalID & "'")
		Next
	End Sub

	''' <summary>
	''' Admin view of one member's blogs, taking UserID from the request. Each blog gets a checkbox,
	''' a link to the admin edit page and a Yes/No flag for whether it has any comments.
	''' </summary>
	Function ADM_Blogs_Users() As String
		Dim strOutput As New StringBlock
		Dim intRowCounter As Integer = 0
		Dim strPagingString As String = ""
		Dim strArray As New ArrayList
		Dim strArray_Opt As New ArrayList
		Dim objResults, objResults2 As DataSet
		Dim objRow As DataRow

		objResults = New DataSet
		objResults = control.ExecuteSQL(1, "SELECT * FROM Blog WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND PortalID='" & component.intPortalID & "' ORDER BY BlogName")
		If objResults.Tables(0).Rows.Count = 0 Then
			strOutput.Send("<p class=""errorMsg"">" & component.LangText("No blogs have been added.", True) & "</p>")
		Else
			objResults2 = New DataSet

			strOutput.Send(component.startForm("/cwadmin/admblogs.aspx?PortalID=" & component.intPortalID, "frmBlogs"))
			' Echoes the member's UserID into the form so the posted bulk action still knows whose
			' list it came from.
			strOutput.Send(component.insHidden("UserID", component.Request("UserID", True)))

			strArray.Add("Delete blogs")
			strArray_Opt.Add("DeleteBlogs")

			strOutput.Send(component.drawFilterTable(strArray, strArray_Opt, "frmBlogs"))

			strOutput.Send(component.startTable(GetModuleID))

			strOutput.Send(component.drawTitleBar("Manage Blogs", "3", "", True))

			strOutput.Send(component.startRow(0))
			strOutput.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
			strOutput.Send(component.drawColumn(2, 0, "Blog Name", True))
			strOutput.Send(component.drawColumn(3, 0, "Comments", True))
			strOutput.Send(component.endRow())

			For Each objRow In objResults.Tables(0).Rows
				intRowCounter = intRowCounter + 1
				' The edit link carries both BlogID and UserID. PUB_Blogs_Modify keeps that UserID
				' in a hidden field, and PUB_Blogs_Save uses it to redirect back to this member's
				' list.
				strPagingString = "/cwadmin/admblogs.aspx?DoAction=ModifyBlog&BlogID=" & component.openNull(objRow("BlogID"), False) & "&UserID=" & component.openNull(objRow("UserID"), False) & "&PortalID=" & component.intPortalID

				strOutput.Send(component.startRow(intRowCounter))
				strOutput.Send(component.drawColumn(1, intRowCounter, component.insCheckbox("BlogID", component.openNull(objRow("BlogID"), False)), False))
				strOutput.Send(component.drawColumn(2, intRowCounter, component.openNull(objRow("BlogName"), False), , , , strPagingString))

				' Only existence matters here, so the rows are fetched rather than counted; any
				' row at all gives Yes.
				objResults2 = control.ExecuteSQL(1, "SELECT UniqueID FROM Comments WHERE UniqueID='" & component.openNull(objRow("BlogID"), True) & "' AND ModuleID='" & GetModuleID & "'")
				If objResults2.Tables(0).Rows.Count = 0 Then
					strOutput.Send(component.drawColumn(3, intRowCounter, component.LangText("No", True), , , , strPagingString))
				Else
					strOutput.Send(component.drawColumn(3, intRowCounter, component.LangText("Yes", True), , , , strPagingString))
				End If
				objResults2.Dispose()

				strOutput.Send(component.endRow())
			Next
			strOutput.Send(component.endTable())
			strOutput.Send(component.endForm())
		End If
		objResults.Dispose()

		Return strOutput.HTMLsource
	End Function

	''' <summary>
	''' Public list of all blogs in the portal, newest first, paged with the same window arithmetic
	''' as ADM_Main. Each entry shows a title link, how long ago it was posted, its author and a
	''' plain-text excerpt.
	''' </summary>
	Function USR_Blogs_Main() As String
		Dim strOutput As New StringBlock
		Dim strURL As String = ""
		Dim intCurrentPageNo As Integer = 0
		Dim intRowsPerPage As Integer = 0
		Dim intTotalPages As Integer = 0
		Dim intCounter As Integer
		Dim intColCount As Integer = 0
		Dim intCurrentRow As Integer = 0
		Dim intTotalRecords As Integer = 0
		Dim intEndRow As Integer = 0
		Dim objResults As New DataSet

		objResults = control.ExecuteSQL(1, "SELECT B.*,M.Username FROM Blog AS B,Members AS M WHERE B.UserID=M.UserID AND B.PortalID='" & component.intPortalID & "' ORDER BY DatePosted DESC")
		If objResults.Tables(0).Rows.Count = 0 Then
			strOutput.Send("<p align=""center"">" & component.LangText("There hasn't been any blogs posted.", True) & "</p>")
		Else
			intCurrentPageNo = Val(component.Request("Page", True))
			intRowsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
			intTotalRecords = objResults.Tables(0).Rows.Count
			If intRowsPerPage <> 0 Then intTotalPages = intTotalRecords / intRowsPerPage
			If intTotalRecords Mod 20 <> 0 Then
				intTotalPages = intTotalPages
			End If

			If intCurrentPageNo <= 1 Then
				intCurrentRow = 0
				intCurrentPageNo = 1
			Else
				intCurrentRow = (intCurrentPageNo * intRowsPerPage) - intRowsPerPage + intCurrentPageNo - 1
			End If

			intEndRow = intCurrentRow + intRowsPerPage
			If intTotalRecords < intEndRow Then
				intEndRow = intTotalRecords - 1
			End If

			If objResults.Tables(0).Rows.Count > 0 Then
				strOutput.Send(component.startTable(GetModuleID))
				strOutput.Send(component.drawTitleBar("Blog Posts", "1", "", True))

				For intCounter = intCurrentRow To intEndRow
					If objResults.Tables(0).Rows.Count = intCounter Then
						Exit For
					End If

					intColCount = intColCount + 1

					' The read link carries both UserID and BlogID, with the blog name as the link
					' text.
					strURL = component.insHref("blogs.aspx?DoAction=BlogRead&UserID=" & component.openNull(objResults.Tables(0).Rows(intCounter)("UserID"), False) & "&BlogID=" & component.openNull(objResults.Tables(0).Rows(intCounter)("BlogID"), False), component.openNull(objResults.Tables(0).Rows(intCounter)("BlogName"), False)) & "<br/>"
					strURL = strURL & component.LangText("Posted", True) & " " & component.Time_Long_Difference(component.openNull(objResults.Tables(0).Rows(intCounter)("DatePosted"), False)) & " " & component.LangText("ago by", True) & " " & component.openNull(objResults.Tables(0).Rows(intCounter)("Username"), False) & "<br/>"
					' HTML is stripped before cutting, so the excerpt holds at most 500 text
					' characters, and " ..." is added only when the stripped text is longer. A
					' 620-character message shows its first 500 characters plus " ...".
					strURL = strURL & Left(component.RemoveHTML(component.openNull(objResults.Tables(0).Rows(intCounter)("Message"), False)), 500) & IIf(Len(component.RemoveHTML(component.openNull(objResults.Tables(0).Rows(intCounter)("Message"), False))) > 500, " ...", "") & "<br/>"

					strOutput.Send(component.startRow(0))
					strOutput.Send(component.drawColumn(0, intColCount, strURL))
					strOutput.Send(component.endRow())
				Next

				strOutput.Send(component.endTable())
				' The base "blogs.aspx?" lets the page parameter follow directly.
				strOutput.Send(component.PageList(intTotalRecords, intRowsPerPage, intCurrentPageNo, "blogs.aspx?"))
			End If
		End If
		objResults.Dispose()

		Return strOutput.HTMLsource
	End Function

	''' <summary>
	''' Member search page: it draws a keyword box unless the request's TopMenu value is exactly
	''' "False", then appends the PUB_Blogs_Search output.
	''' </summary>
	Function USR_Blogs_Search() As String
		Dim strOutput As New StringBlock
		Dim strHREF As String
		Dim strVal1, strVal2, strVal3, strVal4, strVal5, strVal6 As String

		If component.Request("TopMenu", True) <> "False" Then
			strOutput.Send(component.startForm("blogs.aspx?DoAction=Search", "frmBlogSearch"))
			strOutput.Send("<p align=""center"">" & component.LangText("Search", True) & " ")
			strOutput.Send(component.insTextBox("Keywords", "150", "200", component.Request("Keywords", True), , , , , , ) & " ")
			strOutput.Send(component.InsButton("Go", "javascript:document.frmBlogSearch.submit()") & "</p>")
			strOutput.Send(component.endForm())
		End If

		' The base URL ends with "&" because PUB_Blogs_Search appends its own Keywords and UserID
		' parameters straight onto it.
		strOutput.Send(PUB_Blogs_Search("blogs.aspx?DoAction=Search&"))

		Return strOutput.HTMLsource
	End Function

	''' <summary>
	''' Renders search results for the Keywords or UserID request value. strPageName must end with
	''' "?" or "&amp;", since parameters are appended to it directly. The output is empty when both
	''' values are empty.
	''' </summary>
	Function PUB_Blogs_Search(ByVal strPageName As String) As String
		Dim strOutput As New StringBlock
		Dim strURL As String = ""
		Dim intCurrentPageNo As Integer = 0
		Dim intCurrentRow As Integer = 0
		Dim intRowsPerPage As Integer = 0
		Dim intTotalPages As Integer = 0
		Dim intCounter As Integer = 0
		Dim intTotalRecords As Integer = 0
		Dim intEndRow As Integer = 0
		Dim intRowCounter As Integer = 0
		Dim strArray As New ArrayList
		Dim strSQL As String = ""

		If component.Request("Keywords", True) <> "" Or component.Request("UserID", True) <> "" Then
			If component.Request("Keywords", True) <> "" Then
				' Keywords win over UserID when both are present, and the term is matched anywhere
				' in the blog name or the message.
				strSQL = "SELECT BL.*,M.Username FROM Blog AS BL,Members AS M WHERE BL.UserID=M.UserID AND BL.PortalID='" & component.intPortalID & "' AND (BL.BlogName LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR BL.Message LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%') ORDER BY BL.DatePosted DESC"
			Else
				strSQL = "SELECT BL.*,M.Username FROM Blog AS BL,Members AS M WHERE BL.UserID=M.UserID AND BL.PortalID='" & component.intPortalID & "' AND BL.UserID='" & component.FixWord(component.Request("UserID", True)) & "' ORDER BY BL.DatePosted DESC"
			End If

			Dim objResults As New DataSet
			objResults = control.ExecuteSQL(1, strSQL)

			intCurrentPageNo = Val(component.Request("Page", True))
			intRowsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
			intTotalRecords = objResults.Tables(0).Rows.Count
			If intRowsPerPage <> 0 Then intTotalPages = intTotalRecords / intRowsPerPage
			If intTotalRecords Mod 20 <> 0 Then
				intTotalPages = intTotalPages
			End If
			If intCurrentPageNo <= 1 Then
				intCurrentRow = 0
				intCurrentPageNo = 1
			Else
				intCurrentRow = (intCurrentPageNo * intRowsPerPage) - intRowsPerPage + intCurrentPageNo - 1
			End If

			intEndRow = intCurrentRow + intRowsPerPage
			' Unlike the other listings, this clamp also catches an equal total, so for an
			' in-range page intEndRow is the last row actually shown and the heading below matches
			' it. With 15 results and a page-size setting of 10, page 2 runs 10..19, is clamped to
			' 14 and reads "11 - 15 of about 15".
			If intTotalRecords <= intEndRow Then
				intEndRow = intTotalRecords - 1
			End If

			If objResults.Tables(0).Rows.Count > 0 Then
				strOutput.Send("<div style=""width:100%"" class=""TableTitle"">" & component.LangText("Search Results", True) & " " & intCurrentRow + 1 & " - " & intEndRow + 1 & " " & component.LangText("of about", True) & " " & intTotalRecords & "</div><br/>")
				For intCounter = intCurrentRow To intEndRow
					If objResults.Tables(0).Rows.Count = intCounter Then
						Exit For
					End If

					strURL = "blogs.aspx?DoAction=BlogRead&UserID=" & component.openNull(objResults.Tables(0).Rows(intCounter)("UserID"), False) & "&BlogID=" & component.openNull(objResults.Tables(0).Rows(intCounter)("BlogID"), False)

					strOutput.Send("<b>" & component.insHref(strURL, component.openNull(objResults.Tables(0).Rows(intCounter)("BlogName"), False), , , "SearchTitle") & "</b><br/>")

					' A null message comes back from openNull as empty text and gets the
					' placeholder line instead of an excerpt.
					If component.openNull(objResults.Tables(0).Rows(intCounter)("Message"), False) = "" Then
						strOutput.Send(component.LangText("(No Description Available)", True) & "<br/>")
					Else
						strOutput.Send(Left(component.RemoveHTML(component.openNull(objResults.Tables(0).Rows(intCounter)("Message"), False)), 500))
						If Len(component.RemoveHTML(component.openNull(objResults.Tables(0).Rows(intCounter)("Message"), False))) > 500 Then
							strOutput.Send(" ...")
						End If
						strOutput.Send("<br/>")
					End If

					' Shows the full address, the site domain plus the relative read URL, as a
					' second link to the same blog.
					strOutput.Send(component.insHref(strURL, component.FormatHref(component.GetSiteDomain() & strURL), , , "SearchURL") & "<br/>")
					' Val turns a null or non-numeric Hits value into 0.
					strOutput.Send("<span class=""SearchVisits"">" & component.LangText("Visits:", True) & " " & Val(component.openNull(objResults.Tables(0).Rows(intCounter)("Hits"), False)) & "</span>")
					strOutput.Send("<br/><br/>")
					intRowCounter = intRowCounter + 1
				Next
				' Both criteria are URL-encoded into the paging link so later pages repeat the
				' same search.
				strOutput.Send(component.PageList(intTotalRecords, intRowsPerPage, intCurrentPageNo, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&"))
			Else
				strOutput.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.", True) & "</p>")
			End If
			objResults.Dispose()
		End If

		Return strOutput.HTMLsource
	End Function

	''' <summary>
	''' The member's own blog list, with Edit and Del buttons; it requires login and the BlogsCreate
	''' key. DeleteBlog requests are handled before drawing, so a blog deleted just now is already
	''' gone from the list.
	''' </summary>
	Function USR_Blogs_Manage() As String
		Dim strOutput As New StringBlock
		Dim intRowCounter As Integer = 0
		Dim objResults, objResults2 As DataSet
		Dim objRow As DataRow

		component.RequireLogin(component.Security("BlogsCreate"))
		If Not component.CompareKeys(component.Security("BlogsCreate")) Then
			'ACCESS DENIED
			Return component.Error_Show(300)

		End If

		If component.Request("DoAction", True) = "DeleteBlog" Then
			' This select is restricted to the session user and portal, so a BlogID belonging to
			' someone else leads to no deletes at all, not even of its comments.
			objResults = control.ExecuteSQL(1, "SELECT BlogID FROM Blog WHERE BlogID='" & component.FixWord(component.Request("BlogID", True)) & "' AND UserID='" & component.Session_User_ID() & "' AND PortalID='" & component.intPortalID & "'")
			If objResults.Tables(0).Rows.Count > 0 Then
				control.ExecuteSQL(0, "DELETE FROM Blog WHERE BlogID='" & component.FixWord(component.Request("BlogID", True)) & "' AND UserID='" & component.Session_User_ID() & "' AND PortalID='" & component.intPortalID & "'")
				control.ExecuteSQL(0, "DELETE FROM Comments WHERE UniqueID='" & component.FixWord(component.Request("BlogID", True)) & "' AND ModuleID='" & GetModuleID & "'")
			End If
			objResults.Dispose()
		End If

		objResults = New DataSet
		' Loaded after any delete above, so the list reflects it.
		objResults = control.ExecuteSQL(1, "SELECT * FROM Blog WHERE UserID='" & component.Session_User_ID() & "' AND PortalID='" & component.intPortalID & "' ORDER BY BlogName")
		If objResults.Tables(0).Rows.Count = 0 Then
			strOutput.Send("<p class=""errorMsg"">" & component.LangText("No blogs have been added.", True) & "</p>")
		Else
			objResults2 = New DataSet

			strOutput.Send(component.startTable(GetModuleID))
			strOutput.Send(component.drawTitleBar("Manage Your Blogs", "4", "", True))
			strOutput.Send(component.startRow(0))
			strOutput.Send(component.drawColumn(1, 0, "Blog Name", True))
			strOutput.Send(component.drawColumn(2, 0, "Comments", True))
			strOutput.Send(component.drawColumn(3, 0, "Edit", True))
			strOutput.Send(component.drawColumn(4, 0, "Del", True))
			strOutput.Send(component.endRow())

			For Each objRow In objResults.Tables(0).Rows
				intRowCounter = intRowCounter + 1

				strOutput.Send(component.startRow(intRowCounter))
				strOutput.Send(component.drawColumn(1, intRowCounter, component.openNull(objRow("BlogName"), False)))

				objResults2 = control.ExecuteSQL(1, "SELECT UniqueID FROM Comments WHERE UniqueID='" & component.openNull(objRow("BlogID"), True) & "' AND ModuleID='" & GetModuleID & "'")
				If objResults2.Tables(0).Rows.Count > 0 Then
					strOutput.Send(component.drawColumn(2, intRowCounter, component.LangText("Yes", True)))
				Else
					strOutput.Send(component.drawColumn(2, intRowCounter, component.LangText("No", True)))
				End If
				objResults2.Dispose()

				' Edit opens ModifyBlog, and Del sends DoAction=DeleteBlog with the same BlogID,
				' the action value checked at the top of this method.
				strOutput.Send(component.drawColumn(3, intRowCounter, component.InsButton("Edit", "blogs.aspx?DoAction=ModifyBlog&BlogID=" & component.openNull(objRow("BlogID"), False))))
				strOutput.Send(component.drawColumn(4, intRowCounter, component.InsButton("Del", "blogs.aspx?DoAction=DeleteBlog&BlogID=" & component.openNull(objRow("BlogID"), False))))
				strOutput.Send(component.endRow())
			Next
			strOutput.Send(component.endTable())
		End If
		objResults.Dispose()

		Return strOutput.HTMLsource
	End Function

	''' <summary>
	''' Add/edit form for a blog, shared by the admin side (fromAdmin True) and members. The blog is
	''' looked up by BlogID, and when nothing matches the form opens in add mode.
	''' </summary>
	Function PUB_Blogs_Modify(ByVal fromAdmin As Boolean) As String
		Dim strOutput As New StringBlock
		Dim objCMS As New clsComments
		Dim strSQL As String = ""
		Dim strNewRec As String = ""
		Dim lngDelBlogID As Long = 0
		Dim strTitle As String = ""
		Dim strBlogName As String = ""
		Dim strMessage As String = ""
		Dim strYESComments As String = ""
		Dim strNOComments As String = ""
		Dim objResults As DataSet

		component.RequireLogin(component.Security("BlogsCreate"))
		If Not component.CompareKeys(component.Security("BlogsCreate")) Then
			'ACCESS DENIED
			Return component.Error_Show(300)

		End If

		' Admins may open any blog in the portal, but members only their own, so a member who
		' requests another user's BlogID gets an empty add form.
		If fromAdmin = True Then
			strSQL = "SELECT * FROM Blog WHERE BlogID='" & component.FixWord(component.Request("BlogID", True)) & "' AND PortalID='" & component.intPortalID & "'"
		Else
			strSQL = "SELECT * FROM Blog WHERE BlogID='" & component.FixWord(component.Request("BlogID", True)) & "' AND UserID='" & component.Session_User_ID() & "' AND PortalID='" & component.intPortalID & "'"
		End If

		objResults = New DataSet
		objResults = control.ExecuteSQL(1, strSQL)
		If objResults.Tables(0).Rows.Count = 0 Then
			strTitle = "Add Blog"
			' The points check runs only in add mode.
			component.Points_Check_Redirect(GetModuleID, "PostAddBlog")
			' NewRec "Y" is posted back so PUB_Blogs_Save logs an add rather than an edit.
			strNewRec = "Y"
		Else
			strTitle = "Edit Blog"
			strBlogName = component.openNull(objResults.Tables(0).Rows(0)("BlogName"), False)
			strMessage = component.openNull(objResults.Tables(0).Rows(0)("Message"), False)
			' In add mode neither option is marked selected, so the browser shows the first
			' option, Yes.
			If component.openBoolean(objResults.Tables(0).Rows(0)("Comments")) = True Then
				strYESComments = " selected=""selected"""
			Else
				strNOComments = " selected=""selected"""
			End If
		End If
		objResults.Dispose()

		' The "Verify" name passed to both validation blocks matches the javascript:Verify() that
		' the fieldset buttons call below.
		strOutput.Send(component.Verify_Form("frmBlogs", "BlogName", "Blog Name", "String", "START", , , "Verify", , "1", , True))
		strOutput.Send(component.Verify_Form("frmBlogs", "Message", "Description", "WYSIWYG", "END", , , "Verify", , "1", , True))
		If fromAdmin = True Then
			strOutput.Send(component.startFieldset("/cwadmin/admblogs.aspx?DoAction=SaveBlog", strTitle, "Blogs", , , , True))
			' An admin save needs the member's UserID, both as a field to store and for the
			' redirect back to that member's list.
			strOutput.Send(component.insHidden("UserID", component.Request("UserID", True)))
		Else
			strOutput.Send(component.startFieldset("blogs.aspx?DoAction=SaveBlog", strTitle, "Blogs", , , , True))
		End If
		' Echoes the requested BlogID even in add mode; PUB_Blogs_Save reuses a non-empty posted
		' BlogID as the new record's ID.
		strOutput.Send(component.insHidden("BlogID", component.Request("BlogID", True)))
		strOutput.Send(component.insHidden("NewRec", strNewRec))

		strOutput.Send(component.makeLabel("Blog Name", True, True))
		strOutput.Send(component.insTextbox("BlogName", "250", "50", strBlogName) & "<br/>")

		strOutput.Send(component.insWYSIWYG("Message", "540", "300", "Blogs", strMessage, , , "1") & "<br/>")

		strOutput.Send(component.makeLabel("Allow Comments", , True))
		strOutput.Send("<select name=""Comments"" class=""Dropdown"">")
		strOutput.Send("<option value=""1""" & strYESComments & ">" & component.LangText("Yes", True) & "</option>")
		strOutput.Send("<option value=""0""" & strNOComments & ">" & component.LangText("No", True) & "</option>")
		strOutput.Send("</select><br/>")

		strOutput.Send(component.FieldsetButtons("javascript:Verify()"))
		strOutput.Send(component.endFieldset())

		' Comment management is invoked only for a non-empty BlogID, with a return URL that
		' matches the caller's area.
		If component.Request("BlogID", True) <> "" Then
			If fromAdmin = True Then
				objCMS.PUB_Comments_Manage(GetModuleID, component.Request("BlogID", True), "/cwadmin/admblogs.aspx?PortalID=" & component.intPortalID)
			Else
				objCMS.PUB_Comments_Manage(GetModuleID, component.Request("BlogID", True), "blogs.aspx")
			End If
		End If

		Return strOutput.HTMLsource
	End Function

	''' <summary>
	''' Saves the posted blog form. It checks the BlogsCreate key and exits silently without it, and
	''' it stops members from saving over another user's BlogID. It then logs the add or edit,
	''' writes the record and redirects.
	''' </summary>
	Sub PUB_Blogs_Save(ByVal fromAdmin As Boolean)
		Dim lngDelBlogID As String = ""
		Dim strDesc As String = ""
		Dim strFieldNames As String

		component.RequireLogin(component.Security("BlogsCreate"))
		If Not component.CompareKeys(component.Security("BlogsCreate")) Then
			Exit Sub
		End If

		' Admins skip the ownership check, and a new member blog with no BlogID has nothing to
		' check.
		If fromAdmin = False AndAlso component.Request("BlogID", True) <> "" AndAlso component.Record_Owned_By_Other("Blog", "BlogID", component.Request("BlogID", True)) Then Exit Sub

		' Any NewRec value other than "Y" is treated as an edit of the posted BlogID.
		If component.Request("NewRec", True) <> "Y" Then
			lngDelBlogID = component.Request("BlogID", True)
			strDesc = component.LangText("Blog successfully edited", True) & vbCrLf
			component.Activity_Write("EDITBLOG", strDesc, GetModuleID, lngDelBlogID)
		Else
			If component.Request("BlogID", True) <> "" Then
				lngDelBlogID = component.Request("BlogID", True)
			Else
				' With no posted ID, the new record's ID comes from GetIdentity.
				lngDelBlogID = GetIdentity()
			End If

			strDesc = component.LangText("Blog successfully added", True) & vbCrLf
			component.Activity_Write("ADDBLOG", strDesc, GetModuleID, lngDelBlogID)
		End If

		strFieldNames = "BlogName,UserID,Message,Comments"
		' The member's form posts no UserID: a member's blog is his own.
		If fromAdmin = False Then strFieldNames = "BlogName,Message,Comments"

		' Each pipe string lists field names before "|$$|" and their values after it, with entries
		' separated by "|%|". A member save adds EmailReply=1 and UserID set to the session user,
		' while an admin save adds only EmailReply=1. The last string sets BlogID, PortalID and
		' DatePosted to the ID chosen above, the current portal and the current time.
		component.UpdateRecord(strFieldNames, "Blog", "BlogID", lngDelBlogID, IIf(fromAdmin, "EmailReply|$$|1", "EmailReply|%|UserID|$$|1|%|" & component.Session_User_ID()), "BlogID|%|PortalID|%|DatePosted|$$|" & lngDelBlogID & "|%|" & component.intPortalID & "|%|" & component.Format_Date(Date.Now, 2))

		If fromAdmin = False Then
			' Posted=Y tells USR_Blogs_Read to skip its points check and show the success message.
			component.Redirect("blogs.aspx?DoAction=BlogRead&UserID=" & component.Session_User_ID() & "&BlogID=" & clsEncoding.UrlEncode(lngDelBlogID) & "&Posted=Y")
		Else
			' Returns to the admin list of the member whose UserID was posted in the form's hidden
			' field.
			component.Redirect("/cwadmin/admblogs.aspx?DoAction=ModifyUser&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&PortalID=" & component.intPortalID)
		End If
	End Sub

	''' <summary>
	''' Shows one blog by BlogID within the portal. It logs the view, lists the author's other blogs
	''' in a jump dropdown, and adds a Facebook Like button and the comments section when their
	''' settings are on.
	''' </summary>
	Function USR_Blogs_Read() As String
		Dim strOutput As New StringBlock
		Dim strSQL As String = ""
		Dim strActivity As String = ""
		Dim objCMS As New clsComments
		Dim strMore As String = ""
		Dim objResults, objResults2 As DataSet
		Dim objRow As DataRow

		objResults = New DataSet
		strSQL = "SELECT * FROM Blog WHERE BlogID='" & component.FixWord(component.Request("BlogID", True)) & "' AND PortalID='" & component.intPortalID & "'"
		objResults = control.ExecuteSQL(1, strSQL)
		If objResults.Tables(0).Rows.Count = 0 Then
			strOutput.Send(component.Error_Show(102))
		Else

			' Skipping this on Posted=Y means the redirect that follows a save does not go through
			' the viewing points check.
			If component.Request("Posted", True) <> "Y" Then component.Points_Check_Redirect(GetModuleID, "PostViewBlog")

			strActivity = component.LangText("[[Username]] has viewed a blog", True) & vbCrLf
			strActivity = strActivity & component.LangText("Blog Name: ~~" & component.openNull(objResults.Tables(0).Rows(0)("BlogName"), False) & "~~", True) & vbCrLf
			component.Activity_Write("VIEWBLOG", strActivity, GetModuleID, component.Request("BlogID", True))

			If component.Request("Posted", True) = "Y" Then
				strOutput.Send("<p class=""successMsg"">" & component.LangText("You have successfully added a blog to our website.", True) & "</p>")
			End If

			strOutput.Send("<table width=""95%"">")
			strOutput.Send("<tr class=""TableTitle"">")
			strOutput.Send("<td colspan=""2"" align=""center""><b>" & component.openNull(objResults.Tables(0).Rows(0)("BlogName"), False) & "</b></td>")
			strOutput.Send("</tr><tr class=""TableBody1"">")
			strOutput.Send("<td valign=""top"" width=""75%""><b>" & component.LangText("Date Added", True) & "</b> " & component.Format_Date(component.openNull(objResults.Tables(0).Rows(0)("DatePosted"), False), 1, 1) & "</td>")
			strOutput.Send(component.startForm("blogs.aspx?DoAction=BlogRead", "frmOtherBlogs"))
			strOutput.Send("</td><td valign=""top"">")

			objResults2 = New DataSet
			' The author comes from the loaded blog, not the request, and the current blog is
			' excluded so the dropdown lists only the author's other blogs.
			strSQL = "SELECT * FROM Blog WHERE UserID='" & component.openNull(objResults.Tables(0).Rows(0)("UserID"), True) & "' AND BlogID <> '" & component.FixWord(component.Request("BlogID", True)) & "' AND PortalID='" & component.intPortalID & "' ORDER BY BlogID"
			objResults2 = control.ExecuteSQL(1, strSQL)
			If objResults2.Tables(0).Rows.Count = 0 Then
				strOutput.Send(component.LangText("User's first blog posting.", True))
			Else
				' Choosing an entry submits frmOtherBlogs, whose action is BlogRead, with the
				' chosen BlogID; the empty first option only serves as the prompt.
				strOutput.Send("<select name=""BlogID"" onchange=""javascript:document.frmOtherBlogs.submit()"" class=""Dropdown"">")
				strOutput.Send("<option value="""">" & component.LangText("Other Blogs by this User", True) & "</option>")

				For Each objRow In objResults2.Tables(0).Rows
					strOutput.Send("<option value=""" & component.openNull(objRow("BlogID"), False) & """>" & component.openNull(objRow("BlogName"), False) & "</option>")
				Next
				strOutput.Send("</select>")
			End If
			objResults2.Dispose()
			strOutput.Send("</td></tr><tr class=""TableBody1"">")
			strOutput.Send(component.endForm())
			strOutput.Send("<td colspan=""2"">")

			If component.Setup(8, "FacebookLike") = "Yes" Then
				strOutput.Send("<p align=""right""><fb:like href=""" & component.GetMasterDomain(True) & "/facebook.aspx?UserID=" & component.openNull(objResults.Tables(0).Rows(0)("UserID"), False) & "&BlogID=" & component.openNull(objResults.Tables(0).Rows(0)("BlogID"), False) & "&ModuleID=" & GetModuleID & """ send=""true"" layout=""button_count"" show_faces=""true"" width=""450"" action=""like"" font="""" colorscheme=""light""></fb:like></p>")
			End If

			' The message is written as stored, HTML included, unlike the stripped excerpts in the
			' listings.
			strOutput.Send(component.openNull(objResults.Tables(0).Rows(0)("Message"), False) & "</td>")

			strOutput.Send("</tr>")
			strOutput.Send("</table>")

			' Comments appear only when the CNRCEnable setting is "Yes", and the post form is
			' added only when PUB_Comments_Check returns False.
			If component.Setup(8, "CNRCEnable") = "Yes" Then
				strOutput.Send(objCMS.PUB_Comments_View(component.Request("BlogID", True), GetModuleID))
				If objCMS.PUB_Comments_Check(GetModuleID, component.Request("BlogID", True)) = False Then
					strOutput.Send(objCMS.PUB_Comments_Post("comment.aspx?UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&BlogID=" & clsEncoding.UrlEncode(component.Request("BlogID", True)) & "&"))
				End If
			End If
		End If
		objResults.Dispose()

		Return strOutput.HTMLsource
	End Function

	''' <summary>
	''' Table of the newest intTop blogs with author, comment count and date, drawn only when this
	''' module's BlogsEnable setting is "Enable". The SQL comes from Data_Table_Reader.
	''' </summary>
	Function PUB_Blogs_Newest(ByRef intTop As Long, ByVal fromHome As Boolean) As String
		Dim strOutput As New StringBlock
		Dim strURL As String = ""
		Dim intCurrentPageNo As Integer = 0
		Dim intTotalPages As Integer = 0
		Dim intColCount As Integer = 0
		Dim lngTotal As Long = 0
		Dim objResults, objResults2 As DataSet
		Dim objRow As DataRow

		If component.Setup(GetModuleID, "BlogsEnable") = "Enable" Then
			objResults = New DataSet
			objResults2 = New DataSet
			objResults = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Blogs, intTop, "", ""))
			If objResults.Tables(0).Rows.Count > 0 Then
				strOutput.Send(component.startTable(GetModuleID))
				strOutput.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Blogs", "4", "rss.aspx?DoAction=Blog"))
				strOutput.Send(component.startRow(0))
				strOutput.Send(component.drawColumn(1, 0, "Blog Name", True))
				strOutput.Send(component.drawColumn(2, 0, "Posted By", True))
				strOutput.Send(component.drawColumn(3, 0, "Comments", True))
				strOutput.Send(component.drawColumn(4, 0, "Date Posted", True))
				strOutput.Send(component.endRow())

				For Each objRow In objResults.Tables(0).Rows
					intColCount = intColCount + 1
					' Counts only this module's comments on each blog.
					objResults2 = control.ExecuteSQL(1, "SELECT Count(UniqueID) as Counter FROM Comments WHERE UniqueID='" & component.openNull(objRow("BlogID"), True) & "' AND ModuleID='" & GetModuleID & "'")
					If objResults2.Tables(0).Rows.Count > 0 Then
						lngTotal = component.openNull(objResults2.Tables(0).Rows(0)("Counter"), False)
					End If
					objResults2.Dispose()

					strOutput.Send(component.startRow(0))
					strOutput.Send(component.drawColumn(1, intColCount, component.insHref("blogs.aspx?DoAction=BlogRead&BlogID=" & component.openNull(objRow("BlogID"), False), component.openNull(objRow("BlogName"), False))))
					strOutput.Send(component.drawColumn(2, intColCount, component.insHref("userinfo.aspx?UserID=" & component.openNull(objRow("UserID"), False), component.openNull(objRow("Username"), False))))
					strOutput.Send(component.drawColumn(3, intColCount, lngTotal))
					strOutput.Send(component.drawColumn(4, intColCount, component.Format_Date(component.openNull(objRow("DatePosted"), False), 1, 1)))
					strOutput.Send(component.endRow())
				Next
				strOutput.Send(component.endTable())

				' The "Read More" link is added only when fromHome is True.
				If fromHome = True Then strOutput.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("blogs.aspx", "Read More", , True) & "</div>")
			End If
		End If

		Return strOutput.HTMLsource
	End Function

	''' <summary>
	''' Plain list of links to the newest intTop blogs under the same BlogsEnable setting, plus a
	''' "Read More" link when fromHome is True.
	''' </summary>
	Function PUB_Blogs_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean) As String
		Dim strOutput As New StringBlock
		Dim objResults As DataSet
		Dim objRow As DataRow

		If component.Setup(GetModuleID, "BlogsEnable") = "Enable" Then
			objResults = New DataSet
			objResults = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Blogs, intTop, "", ""))
			If objResults.Tables(0).Rows.Count > 0 Then
				For Each objRow In objResults.Tables(0).Rows
					strOutput.Send(component.insHref("blogs.aspx?DoAction=BlogRead&BlogID=" & component.openNull(objRow("BlogID"), False), component.openNull(objRow("BlogName"), False), , , "NewestSimple") & "<br/>")
				Next
				If fromHome = True Then strOutput.Send(component.insHref("blogs.aspx", "Read More", , True, "topmore"))
			End If
		End If

		Return strOutput.HTMLsource
	End Function

End Class
