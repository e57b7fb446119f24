Imports System.Web

''' <summary>
''' Builds the admin reporting screens: a report picker, a list of saved reports, an editor, a
''' field-chooser popup, and the report output as an HTML table or as comma-separated text. A report
''' is a row in Scripts with ScriptType REPORT. Its ScriptText is a flat run of tags holding
''' SQLSTATEMENT, HEAD1 to HEAD18 and BODY1 to BODY18; ADM_Report_Modify writes it and both
''' ADM_Report_Modify and ADM_Report_Print read it back through component.ParseXML. Printing first
''' strips the pseudo-field tokens from the stored SQL with ADM_SQL_Replace, then renders every body
''' cell through ADM_Replace_Fields, which resolves lookups and also adds each rendered value to a
''' tally in the class field sXML. The totals table in ADM_Report_Print reads that tally, so every
''' row must be rendered on the same instance before totals are built. The DoAction request value
''' ("Print" or anything else) decides between HTML and CSV output at each step.
''' </summary>
Public Class clsReports

	''' <summary>
	''' Database helper. Every query in the class goes through its ExecuteSQL with first argument 1,
	''' and the code always reads Tables(0) of the returned DataSet.
	''' </summary>
	Dim control As New clsDBOpen
	''' <summary>
	''' Shared helper for request values, translated text, HTML controls and the tag parsing used on
	''' report definitions.
	''' </summary>
	Dim component As New clsFunctions
	Const GetModuleID As Long = 0
	''' <summary>
	''' Running tally written by ADM_Replace_Fields and read by the totals section of
	''' ADM_Report_Print. Each distinct rendered cell value becomes three CRLF-ended lines: an
	''' opening tag of the value in upper case, a VALUE line with its count, and the matching
	''' closing tag. It starts empty and is only reset when a new instance is created, so counts
	''' build up across every call made on one instance.
	''' </summary>
	Dim sXML As String = ""

#Region "System Admin"

	''' <summary>
	''' For any DoAction other than Print, the response is cleared, buffered and marked as an
	''' attachment named export.csv before the report is written, then ended. For Print, the HTML is
	''' written into the normal page.
	''' </summary>
	Public Sub ADM_Report_Export()
		If (component.Request("DoAction", True) <> "Print") Then
			HttpContext.Current.Response.Clear()
			HttpContext.Current.Response.Buffer = True
			HttpContext.Current.Response.ContentType = "text/plain"
			HttpContext.Current.Response.AddHeader("content-disposition", "attachment;filename=export.csv")
		End If

		' ADM_Report_Print makes the same DoAction check, so the headers set above always match
		' the format of the text it returns.
		HttpContext.Current.Response.Write(ADM_Report_Print())

		' Ending the response only in the download case stops any further page output from being
		' appended to the CSV file.
		If (component.Request("DoAction", True) <> "Print") Then HttpContext.Current.Response.End()
	End Sub

	''' <summary>
	''' Loads the report named by ScriptID, writes up to 18 header cells, runs the stored SQL, and
	''' writes one line per result row with up to 18 body cells, each formatted by
	''' ADM_Replace_Fields. Cells are laid out in three bands of six (1 to 6, 7 to 12, 13 to 18). A
	''' blank HEADn or BODYn is skipped rather than written as an empty cell, so a report that uses
	''' HEAD1 and HEAD3 produces two cells, not three.
	''' </summary>
	Public Function ADM_Report_Print() As String
		' PURPOSE: Manage the generated reports for the admin
		Dim sb As New System.Text.StringBuilder
		Dim sReportXML As String = ""
		Dim sHTML As String = ""
		Dim sTableEnd As String = ""
		Dim sTRS As String = ""
		Dim sTRE As String = ""
		Dim sTDS As String = ""
		Dim sTDE As String = ""
		Dim sHead() As String
		Dim iCounter As Long
		Dim myDataR, myData As DataSet
		Dim i As Integer
		Dim sValue As String

		iCounter = 0
		sHead = Nothing
		sValue = ""

		' Print wraps everything in table markup. Every other action leaves all wrappers empty and
		' puts a comma after each cell, so a CSV line ends with a trailing comma: body cells A and
		' B give "A,B," followed by CRLF.
		If (component.Request("DoAction", True) = "Print") Then
			sHTML = "<table width=""640"">"
			sTableEnd = "</table>"
			sTRS = "<tr>"
			sTRE = "</tr>"
			sTDS = "<td valign=""top"">"
			sTDE = "</td>"
		Else
			sHTML = ""
			sTableEnd = ""
			sTRS = ""
			sTRE = ""
			sTDS = ""
			sTDE = ","
		End If

		myData = New DataSet()
		' ScriptID goes through FixWord before it is quoted into the query. No rows means the ID
		' does not belong to a REPORT script, and only the error message and a Close button are
		' returned.
		myData = control.ExecuteSQL(1, "SELECT * FROM Scripts WHERE ScriptType='REPORT' AND ID='" & component.FixWord(component.Request("ScriptID", True)) & "'")
		If (myData.Tables(0).Rows.Count = 0) Then
			sb.Append("<p class=""errorMsg"">" & component.LangText("No valid report found", True) & "</p>")
			sb.Append("<p align=""center"">" & component.InsButton("Close", "javascript:window.close()", "", "", "", "", "") & "</p>")
		Else
			sReportXML = component.openNull(myData.Tables(0).Rows(0)("ScriptText"), False)

			'SUPPORTS UP TO A 18 COLUMN REPORT
			sb.Append(sHTML)
			sb.Append(sTRS)
			' In CSV mode sTRE and sTRS are empty, so the three bands run together into one header
			' line. In Print mode each band becomes its own table row.
			For i = 1 To 6
				If (component.ParseXML("HEAD" & i, sReportXML) <> "") Then
					sb.Append(sTDS & component.ParseXML("HEAD" & i, sReportXML) & sTDE)
				End If
			Next
			sb.Append(sTRE & sTRS)
			For i = 7 To 12
				If (component.ParseXML("HEAD" & i, sReportXML) <> "") Then
					sb.Append(sTDS & component.ParseXML("HEAD" & i, sReportXML) & sTDE)
				End If
			Next
			sb.Append(sTRE & sTRS)
			For i = 13 To 18
				If (component.ParseXML("HEAD" & i, sReportXML) <> "") Then
					sb.Append(sTDS & component.ParseXML("HEAD" & i, sReportXML) & sTDE)
				End If
			Next
			' The CRLF ends the CSV header line. In Print mode a ruled row is added under the
			' headers instead.
			sb.Append(sTRE & Chr(13) & Chr(10))
			If (component.Request("DoAction", True) = "Print") Then sb.Append("<tr><td colspan=""6""><hr height=""1"" width=""100%""/></td></tr>")

			myDataR = New DataSet()
			' The stored SQL passes through ADM_SQL_Replace first, so pseudo-field tokens such as
			' {PaidSales} are removed before the database sees the query. They are resolved per
			' row only as BODY cell names.
			myDataR = control.ExecuteSQL(1, ADM_SQL_Replace(component.ParseXML("SQLSTATEMENT", sReportXML)))
			For Each myDataROW As DataRow In myDataR.Tables(0).Rows
				sb.Append(sTRS)
				For i = 1 To 6
					If (component.ParseXML("BODY" & i, sReportXML) <> "") Then
						' Besides returning the formatted cell text, each call adds that text to
						' the sXML tally used for totals.
						sb.Append(sTDS & ADM_Replace_Fields(myDataROW, component.ParseXML("BODY" & i, sReportXML)) & sTDE)
					End If
				Next
				sb.Append(sTRE & sTRS)
				For i = 7 To 12
					If (component.ParseXML("BODY" & i, sReportXML) <> "") Then
						sb.Append(sTDS & ADM_Replace_Fields(myDataROW, component.ParseXML("BODY" & i, sReportXML)) & sTDE)
					End If
				Next
				sb.Append(sTRE & sTRS)
				For i = 13 To 18
					If (component.ParseXML("BODY" & i, sReportXML) <> "") Then
						sb.Append(sTDS & ADM_Replace_Fields(myDataROW, component.ParseXML("BODY" & i, sReportXML)) & sTDE)
					End If
				Next
				sb.Append(sTRE)
				sb.Append(Chr(13) & Chr(10))
				If (component.Request("DoAction", True) = "Print") Then sb.Append("<tr><td colspan=""6""><hr height=""1"" width=""100%""/></td></tr>")
				' Counts the data rows rendered; the count is shown as Total Records when totals
				' are requested.
				iCounter = iCounter + 1
			Next
			myDataR.Dispose()

			sb.Append(sTableEnd)

			' Totals appear only in Print mode and only when ShowTotals is 1, which is the value
			' of the checkbox on the ADM_Report_Main form.
			If (component.Request("DoAction", True) = "Print") And Val(component.Request("ShowTotals", True)) = 1 Then
				sb.Append("<table width=""250"">")
				sb.Append("<tr><td width=""200"">" & component.LangText("Total Records:", True) & "</td><td width=""50"">" & iCounter & "</td></tr>")

				' Splitting the tally on CRLF gives lines such as "<YES>", "<VALUE>3</VALUE>" and
				' "</YES>". Only opening-tag lines pass the filter below. Mid then drops the first
				' and last character, so "<YES>" becomes "YES", and that name's count is read back
				' through ParseXML.
				sHead = Split(sXML, Chr(13) & Chr(10))
				For i = 0 To UBound(sHead)
					sValue = ""
					If (sHead(i) <> "") Then
						' Lines containing <VALUE> or "</" are skipped, so each tallied value
						' yields exactly one totals row.
						If (InStr(sHead(i), "<VALUE>", CompareMethod.Text) = 0) And (InStr(sHead(i), "</", CompareMethod.Text) = 0) Then
							sValue = Mid(sHead(i), 2, Len(sHead(i)) - 2)
						End If
					End If
					If (sValue <> "") Then
						sb.Append("<tr><td>" & sValue & "</td><td>" & component.ParseXML("VALUE", component.ParseXML(sValue, sXML)) & "</td></tr>")
					End If
				Next
				sb.Append("</table>")
			End If
		End If
		' myData is disposed on both the found and not-found branches.
		myData.Dispose()

		ADM_Report_Print = sb.ToString()
	End Function

	''' <summary>
	''' Lists every report by Description. Each row has a checkbox and a link to the editor, all
	''' inside a form that posts back to the reports page with a Delete Reports action available in
	''' the filter table. With no reports, only a message is returned and no form is drawn.
	''' </summary>
	Public Function ADM_Report_Manage() As String
		' PURPOSE: Manage reports
		Dim myConn As StringBlock = New StringBlock()
		Dim myData As DataSet
		Dim iCounter As Integer = 0
		Dim sLinkURL As String = ""
		Dim alHeadings As New ArrayList()
		Dim alValues As New ArrayList()
		Dim mydataROW As DataRow

		myData = New DataSet()
		' The list needs only ID and Description, sorted by Description for display.
		myData = control.ExecuteSQL(1, "SELECT ID,Description FROM Scripts WHERE ScriptType='REPORT' ORDER BY Description")
		If (myData.Tables(0).Rows.Count = 0) Then
			myConn.Send("<p class=""errorMsg"">" & component.LangText("No reports have been added.", True) & "</p>")
		Else
			myConn.Send(component.startForm("/cwadmin/admreports.aspx?PortalID=" & component.intPortalID, "frmReports", "post", False, "", ""))
			alHeadings.Add("Delete Reports")
			alValues.Add("DeleteReport")
			' drawFilterTable receives two parallel lists: the heading shown and the DoAction
			' value posted, matched by position.
			myConn.Send(component.drawFilterTable(alHeadings, alValues, "frmReports", True, "DoAction"))
			myConn.Send(component.startTable(0))
			myConn.Send(component.drawTitleBar("Manage Reports", "2", "", True, "", True))

			myConn.Send(component.startRow(0, "", ""))
			' The header checkbox calls checkAll on the form. Every data row uses the field name
			' ReportID with its own report ID as the value, so one post carries all checked IDs
			' under that single name.
			myConn.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);"""), True, "", 0, "", "", "", "", True, "", "", ""))
			myConn.Send(component.drawColumn(2, 0, "Report Name", True, "", 0, "", "", "", "", True, "", "", ""))
			myConn.Send(component.endRow())
			For Each myDataROW In myData.Tables(0).Rows
				' The header row is drawn with 0, and data rows are drawn with 1, 2, 3 and so on.
				iCounter = iCounter + 1

				' The link reopens the reports page in Modify mode for this ScriptID, which
				' ADM_Report_Modify then loads.
				sLinkURL = "/cwadmin/admreports.aspx?DoAction=Modify&ScriptID=" & component.openNull(myDataROW("ID"), False) & "&PortalID=" & component.intPortalID

				myConn.Send(component.startRow(iCounter, "", ""))
				myConn.Send(component.drawColumn(1, iCounter, component.insCheckbox("ReportID", component.openNull(myDataROW("ID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
				myConn.Send(component.drawColumn(2, iCounter, component.openNull(myDataROW("Description"), False), False, "", 0, sLinkURL, "", "", "", True, "", "", ""))
				myConn.Send(component.endRow())
			Next
			myConn.Send(component.endTable())
			myConn.Send(component.endForm())
		End If
		myData.Dispose()

		ADM_Report_Manage = myConn.HTMLsource
	End Function

	''' <summary>
	''' Takes one of two paths based on DoAction. SaveReport rebuilds ScriptText from the posted
	''' fields, writes it, and returns the manage list. Any other action loads the report named by
	''' ScriptID and renders the editor, prefilled with its title, SQL and 36 cell values. The local
	''' sXML here hides the class field, so editing never touches the print tally.
	''' </summary>
	Public Function ADM_Report_Modify() As String
		Dim myConn As New StringBlock()
		Dim sName, sSQLStatement, sXML, sHead1, sHead2, sHead3, sHead4, sHead5, sHead6, sHead7, sHead8, sHead9, sHead10, sHead11, sHead12, sHead13, sHead14, sHead15, sHead16, sHead17, sHead18, sBody1, sBody2, sBody3, sBody4, sBody5, sBody6, sBody7, sBody8, sBody9, sBody10, sBody11, sBody12, sBody13, sBody14, sBody15, sBody16, sBody17, sBody18 As String
		Dim myData As DataSet
		Dim i As Integer

		sXML = ""
		sName = ""
		sSQLStatement = ""

		sHead1 = ""
		sHead2 = ""
		sHead3 = ""
		sHead4 = ""
		sHead5 = ""
		sHead6 = ""
		sHead7 = ""
		sHead8 = ""
		sHead9 = ""
		sHead10 = ""
		sHead11 = ""
		sHead12 = ""
		sHead13 = ""
		sHead14 = ""
		sHead15 = ""
		sHead16 = ""
		sHead17 = ""
		sHead18 = ""

		sBody1 = ""
		sBody2 = ""
		sBody3 = ""
		sBody4 = ""
		sBody5 = ""
		sBody6 = ""
		sBody7 = ""
		sBody8 = ""
		sBody9 = ""
		sBody10 = ""
		sBody11 = ""
		sBody12 = ""
		sBody13 = ""
		sBody14 = ""
		sBody15 = ""
		sBody16 = ""
		sBody17 = ""
		sBody18 = ""

		If (component.Request("DoAction", True) = "SaveReport") Then
			' Tags are written in the order SQLSTATEMENT, HEAD1 to HEAD18, then BODY1 to BODY18.
			' Empty inputs still get their tag pair, for example <HEAD5></HEAD5>, which ParseXML
			' later reads back as empty so the cell is skipped when printing.
			sXML = "<SQLSTATEMENT>" & component.Request("SqlStatement", True) & "</SQLSTATEMENT>"

			For i = 1 To 18
				sXML = sXML & "<HEAD" & i & ">" & component.Request("Head" & i, True) & "</HEAD" & i & ">"
			Next

			For i = 1 To 18
				sXML = sXML & "<BODY" & i & ">" & component.Request("Body" & i, True) & "</BODY" & i & ">"
			Next

			' UpdateRecord receives field names and values as one string: the name list, then $$,
			' then the values in matching order, with entries separated by |%|. ModuleIDs,
			' PortalIDs and CatIDs get 0, UserID gets the session user, ScriptType gets REPORT,
			' ScriptText gets the built tags, and Description gets the posted title. The key is ID
			' equal to the posted ScriptID.
			Call component.UpdateRecord("DatePosted", "Scripts", "ID", component.Request("ScriptID", True), "ModuleIDs|%|PortalIDs|%|CatIDs|%|UserID|%|ScriptType|%|ScriptText|%|Description|$$||0||%||0||%||0||%|" & component.Session_User_ID() & "|%|REPORT|%|" & sXML & "|%|" & component.Request("ReportTitle", True), "")
			' After saving, the manage list is returned in place of the form, so the saved title
			' appears in the list.
			ADM_Report_Modify = ADM_Report_Manage()
		Else
			myData = New DataSet()
			myData = control.ExecuteSQL(1, "SELECT * FROM Scripts WHERE ScriptType='REPORT' AND ID='" & component.FixWord(component.Request("ScriptID", True)) & "'")
			' If ScriptID matches no report, every variable keeps its empty value and the editor
			' is shown blank.
			If (myData.Tables(0).Rows.Count > 0) Then
				sName = component.openNull(myData.Tables(0).Rows(0)("Description"), False)
				sXML = component.openNull(myData.Tables(0).Rows(0)("ScriptText"), False)

				sSQLStatement = component.ParseXML("SQLSTATEMENT", sXML)

				sHead1 = component.ParseXML("HEAD1", sXML)
				sHead2 = component.ParseXML("HEAD2", sXML)
				sHead3 = component.ParseXML("HEAD3", sXML)
				sHead4 = component.ParseXML("HEAD4", sXML)
				sHead5 = component.ParseXML("HEAD5", sXML)
				sHead6 = component.ParseXML("HEAD6", sXML)
				sHead7 = component.ParseXML("HEAD7", sXML)
				sHead8 = component.ParseXML("HEAD8", sXML)
				sHead9 = component.ParseXML("HEAD9", sXML)
				sHead10 = component.ParseXML("HEAD10", sXML)
				sHead11 = component.ParseXML("HEAD11", sXML)
				sHead12 = component.ParseXML("HEAD12", sXML)
				sHead13 = component.ParseXML("HEAD13", sXML)
				sHead14 = component.ParseXML("HEAD14", sXML)
				sHead15 = component.ParseXML("HEAD15", sXML)
				sHead16 = component.ParseXML("HEAD16", sXML)
				sHead17 = component.ParseXML("HEAD17", sXML)
				sHead18 = component.ParseXML("HEAD18", sXML)

				sBody1 = component.ParseXML("BODY1", sXML)
				sBody2 = component.ParseXML("BODY2", sXML)
				sBody3 = component.ParseXML("BODY3", sXML)
				sBody4 = component.ParseXML("BODY4", sXML)
				sBody5 = component.ParseXML("BODY5", sXML)
				sBody6 = component.ParseXML("BODY6", sXML)
				sBody7 = component.ParseXML("BODY7", sXML)
				sBody8 = component.ParseXML("BODY8", sXML)
				sBody9 = component.ParseXML("BODY9", sXML)
				sBody10 = component.ParseXML("BODY10", sXML)
				sBody11 = component.ParseXML("BODY11", sXML)
				sBody12 = component.ParseXML("BODY12", sXML)
				sBody13 = component.ParseXML("BODY13", sXML)
				sBody14 = component.ParseXML("BODY14", sXML)
				sBody15 = component.ParseXML("BODY15", sXML)
				sBody16 = component.ParseXML("BODY16", sXML)
				sBody17 = component.ParseXML("BODY17", sXML)
				sBody18 = component.ParseXML("BODY18", sXML)
			End If
			myData.Dispose()

			' Client script for the editor. openHelp toggles the help div and swaps its link text.
			' ChangeOption opens the field-picker popup (ADM_Select_Fields) with the current SQL
			' text and a cell number. updatePredefined copies the chosen predefined query into the
			' SQL box.
			myConn.Send("<script type=""text/javascript"" language=""JavaScript"">")
			myConn.Send("function openHelp(){")
			myConn.Send("if(document.getElementById('fieldHelp').style.display==''){")
			myConn.Send("document.getElementById('fieldHelp').style.display='none';")
			myConn.Send("document.getElementById('helpText').innerHTML='" & component.LangText("Show Additional SQL Functions Help", True) & "';")
			myConn.Send("}else{")
			myConn.Send("document.getElementById('fieldHelp').style.display='';")
			myConn.Send("document.getElementById('helpText').innerHTML='" & component.LangText("Hide Additional SQL Functions Help", True) & "';")
			myConn.Send("}}")
			myConn.Send("function ChangeOption(svalue){")
			' The SQL text is URI-encoded because it travels in the query string. FieldName is the
			' cell number 1 to 18 that the popup writes back into Head n and Body n of this form.
			myConn.Send("window.open('/cwadmin/admreports.aspx?DoAction=SelectFields&SqlStatement='+encodeURIComponent(document.frmReports.SqlStatement.value)+'&FieldName='+svalue+'&TopMenu=False&PortalID=" & component.intPortalID & "','dropdown','top=0,left=0,scrollbars=yes,menubar=no,height=400,width=300,resizable=no,toolbar=no,location=no,status=no')")
			myConn.Send("}")
			myConn.Send("function updatePredefined()")
			myConn.Send("{")
			myConn.Send("document.frmReports.SqlStatement.value=document.frmReports.Predefined.value;")
			myConn.Send("}</script>")
			' Adds client-side checks for ReportTitle and SqlStatement under the name Verify,
			' which the Save button below calls before the form is submitted.
			myConn.Send(component.Verify_Form("frmReports", "ReportTitle", "Report Title", "String", "START", "", "", "Verify", False, "1", False, True))
			myConn.Send(component.Verify_Form("frmReports", "SqlStatement", "SQL Statement", "STRING", "END", "", "", "Verify", False, "1", False, True))
			' The form posts with DoAction=SaveReport in its URL. The hidden ScriptID field tells
			' the save branch which record to update.
			myConn.Send(component.startForm("/cwadmin/admreports.aspx?DoAction=SaveReport&PortalID=" & component.intPortalID, "frmReports", "post", False, "", ""))
			myConn.Send(component.insHidden("ScriptID", component.Request("ScriptID", True), ""))
			myConn.Send("<table width=""480"" class=""Table"" cellpadding=""0"" cellspacing=""1"">")
			myConn.Send("<tr class=""TableTitle"">")
			myConn.Send("<td align=""center"" colspan=""6""><b>" & component.LangText("Report Title", True) & "</b></td>")
			myConn.Send("</tr><tr class=""TableBody1"">")
			myConn.Send("<td align=""center"" colspan=""6"">" & component.insTextbox("ReportTitle", "400", "255", sName, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("</tr><tr class=""TableTitle"">")
			myConn.Send("<td align=""center"" colspan=""6""><b>" & component.LangText("SQL Statement", True) & "</b></td>")
			myConn.Send("</tr><tr class=""TableBody1"">")
			myConn.Send("<td colspan=""6""><center>")
			myConn.Send(component.insTextarea("SqlStatement", "400", "80", sSQLStatement, "") & "<br/>")
			myConn.Send(component.LangText("Predifined Reports", True) & " " & ADM_Predefined_Dropdown() & "<br/>")
			myConn.Send("<a href=""#"" onclick=""openHelp()""><span id=""helpText"">" & component.LangText("Show Additional SQL Functions Help", True) & "</span></a></center>")
			myConn.Send("<div id=""fieldHelp"" style=""width:100%;display:none"">")
			myConn.Send(ADM_Additional_Help())
			myConn.Send("</div>")
			myConn.Send("</td>")
			myConn.Send("</tr>")
			myConn.Send("<tr class=""TableTitle"">")
			myConn.Send("<td align=""center"" colspan=""6""><b>" & component.LangText("Report Header Rows", True) & "</b></td>")
			myConn.Send("</tr><tr class=""TableHeader"">")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~1~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~2~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~3~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~4~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~5~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~6~~", True) & "</b></td>")
			myConn.Send("</tr><tr class=""TableBody1"">")
			' The textbox names Head1 to Head18 and Body1 to Body18 must match both the Request
			' names read on save and the names the picker popup writes into through window.opener.
			myConn.Send("<td>" & component.insTextbox("Head1", "80", "100", sHead1, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head2", "80", "100", sHead2, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head3", "80", "100", sHead3, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head4", "80", "100", sHead4, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head5", "80", "100", sHead5, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head6", "80", "100", sHead6, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("</tr><tr class=""TableHeader"">")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~7~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~8~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~9~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~10~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~11~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~12~~", True) & "</b></td>")
			myConn.Send("</tr><tr class=""TableBody1"">")
			myConn.Send("<td>" & component.insTextbox("Head7", "80", "100", sHead7, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head8", "80", "100", sHead8, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head9", "80", "100", sHead9, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head10", "80", "100", sHead10, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head11", "80", "100", sHead11, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head12", "80", "100", sHead12, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("</tr><tr class=""TableHeader"">")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~13~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~14~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~15~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~16~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~17~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Header ~~18~~", True) & "</b></td>")
			myConn.Send("</tr><tr class=""TableBody1"">")
			myConn.Send("<td>" & component.insTextbox("Head13", "80", "100", sHead13, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head14", "80", "100", sHead14, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head15", "80", "100", sHead15, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head16", "80", "100", sHead16, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head17", "80", "100", sHead17, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Head18", "80", "100", sHead18, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("</tr>")
			myConn.Send("<tr class=""TableTitle"">")
			myConn.Send("<td align=""center"" colspan=""6""><b>" & component.LangText("Report Body Rows", True) & "</b></td>")
			myConn.Send("</tr><tr class=""TableHeader"">")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~1~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~2~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~3~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~4~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~5~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~6~~", True) & "</b></td>")
			myConn.Send("</tr><tr class=""TableBody1"">")
			myConn.Send("<td>" & component.insTextbox("Body1", "80", "100", sBody1, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body2", "80", "100", sBody2, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body3", "80", "100", sBody3, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body4", "80", "100", sBody4, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body5", "80", "100", sBody5, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body6", "80", "100", sBody6, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("</tr><tr class=""TableBody1"">")
			' Change buttons appear only under the body cells. Each passes its cell number, which
			' sets both the body cell and its header.
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('1')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('2')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('3')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('4')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('5')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('6')", "", "", "", "", "") & "</td>")
			myConn.Send("</tr><tr class=""TableHeader"">")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~7~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~8~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~9~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~10~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~11~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~12~~", True) & "</b></td>")
			myConn.Send("</tr><tr class=""TableBody1"">")
			myConn.Send("<td>" & component.insTextbox("Body7", "80", "100", sBody7, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body8", "80", "100", sBody8, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body9", "80", "100", sBody9, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body10", "80", "100", sBody10, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body11", "80", "100", sBody11, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body12", "80", "100", sBody12, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("</tr><tr class=""TableBody1"">")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('7')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('8')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('9')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('10')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('11')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('12')", "", "", "", "", "") & "</td>")
			myConn.Send("</tr><tr class=""TableHeader"">")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~13~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~14~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~15~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~16~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~17~~", True) & "</b></td>")
			myConn.Send("<td align=""center""><b>" & component.LangText("Body ~~18~~", True) & "</b></td>")
			myConn.Send("</tr><tr class=""TableBody1"">")
			myConn.Send("<td>" & component.insTextbox("Body13", "80", "100", sBody13, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body14", "80", "100", sBody14, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body15", "80", "100", sBody15, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body16", "80", "100", sBody16, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body17", "80", "100", sBody17, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.insTextbox("Body18", "80", "100", sBody18, "Textbox", "", "", "", "", "") & "</td>")
			myConn.Send("</tr><tr class=""TableBody1"">")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('13')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('14')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('15')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('16')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('17')", "", "", "", "", "") & "</td>")
			myConn.Send("<td>" & component.InsButton("Change", "javascript:ChangeOption('18')", "", "", "", "", "") & "</td>")
			myConn.Send("</tr>")
			myConn.Send("<tr class=""TableBody1"">")
			' Cancel goes back in browser history without posting, so nothing is saved.
			myConn.Send("<td align=""center"" colspan=""6"">" & component.InsButton("Cancel", "javascript:history.back(1)", "", "", "", "", "") & " " & component.InsButton("Save", "javascript:Verify()", "", "", "", "", "") & "</td>")
			myConn.Send("</tr>")
			myConn.Send("</table>")
			myConn.Send(component.endForm())

			ADM_Report_Modify = myConn.HTMLsource
		End If
	End Function

	''' <summary>
	''' Builds the report picker: a dropdown of all reports, a Show Totals checkbox, and Print and
	''' Export buttons. Both buttons submit the same form into a new window (target _blank), with
	''' TopMenu set to False.
	''' </summary>
	Public Function ADM_Report_Main() As String
		' PURPOSE: Reporting section
		Dim sb As New StringBlock()
		Dim myData As DataSet
		Dim myDataROW As DataRow

		sb.Send(component.CountryJavaScript())
		sb.Send(component.startForm("/cwadmin/admreports.aspx?PortalID=" & component.intPortalID, "frmReports", "post", False, "_blank", ""))
		' DoAction defaults to Print. Each button overwrites it before submitting, which decides
		' between HTML output and the CSV download.
		sb.Send(component.insHidden("DoAction", "Print", ""))
		sb.Send(component.insHidden("TopMenu", "False", ""))
		sb.Send("<table width=""100%"" class=""Table"">")
		sb.Send("<tr class=""TableTitle"">")
		sb.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Reports", True) & "</b></td>")
		sb.Send("</tr>")
		sb.Send("<tr>")
		sb.Send("<td class=""TableHeader"" width=""150""><b>" & component.LangText("Report Name", True) & "</b></td>")

		myData = New DataSet()
		myData = control.ExecuteSQL(1, "SELECT * FROM Scripts WHERE ScriptType='REPORT' ORDER BY Description")
		sb.Send("<td class=""TableBody1""><select name=""ScriptID"" style=""width:250px"" class=""Dropdown"">")
		If (myData.Tables(0).Rows.Count = 0) Then
			' With no reports, the only option has an empty value, so submitting posts an empty
			' ScriptID.
			sb.Send("<option value="""">" & component.LangText("(No Reports Defined)", True) & "</option>")
		Else
			For Each myDataROW In myData.Tables(0).Rows
				' The option value is the report ID read as ScriptID by ADM_Report_Print; the text
				' is its Description.
				sb.Send("<option value=""" & component.openNull(myDataROW("ID"), False) & """>" & component.openNull(myDataROW("Description"), False) & "</option>")
			Next
		End If
		sb.Send("</select></td>")
		myData.Dispose()
		sb.Send("</tr><tr>")
		sb.Send("<td class=""TableHeader"" width=""150""><b>" & component.LangText("Show Totals?", True) & "</b></td>")
		sb.Send("<td class=""TableBody1"">" & component.insCheckbox("ShowTotals", "1", "", "", "") & "</td>")
		sb.Send("</tr><tr>")
		sb.Send("<td class=""TableHeader""><b>" & component.LangText("Print Report", True) & "</b></td>")
		sb.Send("<td class=""TableBody1"">" & component.InsButton("Print", "javascript:document.frmReports.DoAction.value='Print';document.frmReports.submit()", "", "", "", "", "") & " " & component.InsButton("Export", "javascript:document.frmReports.DoAction.value='Export';document.frmReports.submit()", "", "", "", "", "") & "</td>")
		sb.Send("</tr>")
		sb.Send("</table>")
		sb.Send(component.endForm())

		ADM_Report_Main = sb.HTMLsource
	End Function

	''' <summary>
	''' Popup that lists the fields available for one report cell: the columns returned by the
	''' current SQL, followed by the four pseudo fields. Clicking an entry writes the raw name into
	''' the opener's Body n and a display name into Head n, then closes the popup.
	''' </summary>
	Public Function ADM_Select_Fields() As String
		Dim myConn As New StringBlock()
		Dim myData As DataSet
		Dim iCounter As Integer = 0
		Dim i As Integer
		Dim sHead() As String = Nothing

		' The SQL runs only if its first six characters read SELECT, ignoring case. "select * from
		' Members" passes; " SELECT" with a leading space fails and shows the invalid message
		' instead.
		If (UCase(Left(component.Request("SqlStatement", True), 6)) = "SELECT") Then
			myConn.Send("<table width=""100%"" border=""0"" class=""Table"" cellpadding=""0"" cellspacing=""0"">")
			myConn.Send("<tr class=""TableTitle"">")
			myConn.Send("<td align=""center""><b>" & component.LangText("Select Fields", True) & "</b></td>")
			myConn.Send("</tr>")

			myData = New DataSet()
			' The query runs only to read its column names. Pseudo tokens are stripped first so
			' the database never sees them.
			myData = control.ExecuteSQL(1, ADM_SQL_Replace(component.Request("SqlStatement", True)))
			For i = 0 To myData.Tables(0).Columns.Count - 1
				iCounter = iCounter + 1
				' The row counter continues from the column list into the pseudo-field list, so
				' OffSetRows chooses between TableBody1 and TableBody2 across one continuous
				' sequence.
				If (component.OffSetRows(iCounter)) Then
					myConn.Send("<tr class=""TableBody1"" onmouseover=""this.className='TableBodyHighlight'"" onmouseout=""this.className='TableBody1'"">")
				Else
					myConn.Send("<tr class=""TableBody2"" onmouseover=""this.className='TableBodyHighlight'"" onmouseout=""this.className='TableBody2'"">")
				End If

				' Body receives the exact column name, which ADM_Replace_Fields later reads from
				' each row. Head receives the ADM_Replace_Select_Fields name, so PortalID is
				' headed PortalName. FieldName passes through Val, so only a number reaches the
				' script: "3" targets Body3 and Head3.
				myConn.Send("<td onclick=""window.opener.document.frmReports.Body" & Val(component.Request("FieldName", True)) & ".value='" & myData.Tables(0).Columns(i).ColumnName.ToString & "';window.opener.document.frmReports.Head" & Val(component.Request("FieldName", True)) & ".value='" & ADM_Replace_Select_Fields(myData.Tables(0).Columns(i).ColumnName.ToString) & "';window.close();"" style=""cursor:pointer"">&nbsp;&nbsp;" & ADM_Replace_Select_Fields(myData.Tables(0).Columns(i).ColumnName.ToString) & "</td>")
				myConn.Send("</tr>")
			Next
			myData.Dispose()

			' The pseudo-field list comes from the same source that ADM_SQL_Replace uses to strip
			' these tokens.
			sHead = Split(ADM_Select_Additional_Array(), ",")
			For i = 0 To UBound(sHead)
				iCounter = iCounter + 1
				If (component.OffSetRows(iCounter)) Then
					myConn.Send("<tr class=""TableBody1"" onMouseOver=""this.className='TableBodyHighlight'"" onMouseOut=""this.className='TableBody1'"">")
				Else
					myConn.Send("<tr class=""TableBody2"" onMouseOver=""this.className='TableBodyHighlight'"" onMouseOut=""this.className='TableBody2'"">")
				End If

				' Pseudo fields keep their braces in Body so that ADM_Replace_Fields matches its
				' brace cases. Head drops the braces, so {PaidSales} is headed PaidSales.
				myConn.Send("<td onclick=""window.opener.document.frmReports.Body" & Val(component.Request("FieldName", True)) & ".value='" & sHead(i) & "';window.opener.document.frmReports.Head" & Val(component.Request("FieldName", True)) & ".value='" & Replace(Replace(sHead(i), "{", ""), "}", "") & "';window.close();"" style=""cursor:pointer"">&nbsp;&nbsp;" & sHead(i) & "</td>")
				myConn.Send("</tr>")
			Next
			myConn.Send("</table>")
		Else
			myConn.Send("<p class=""errorMsg"">" & component.LangText("Invalid SQL Statement", True) & "</p>")
			myConn.Send("<p align=""center"">" & component.InsButton("Close", "javascript:window.close()", "", "", "", "", "") & "</p>")
		End If
		ADM_Select_Fields = myConn.HTMLsource
	End Function

	''' <summary>
	''' Removes each pseudo token from the SQL text together with one adjacent comma, trying
	''' ",token" first and then "token,". For example, "SELECT UserID,{PaidSales} FROM Members"
	''' becomes "SELECT UserID FROM Members". A token with no comma next to it stays in the text.
	''' Matching is case-sensitive because Replace uses binary comparison by default.
	''' </summary>
	Public Function ADM_SQL_Replace(ByVal sSQL As String) As String
		Dim sTempSQL As String = sSQL
		Dim sHead() As String = Nothing
		Dim i As Integer

		sHead = Split(ADM_Select_Additional_Array(), ",")
		For i = 0 To UBound(sHead)
			sTempSQL = Replace(sTempSQL, "," & sHead(i), "")
			sTempSQL = Replace(sTempSQL, sHead(i) & ",", "")
		Next

		ADM_SQL_Replace = sTempSQL
	End Function

	''' <summary>
	''' Display-name mapping for picker headers. Only PortalID is renamed, which fits the portalid
	''' case in ADM_Replace_Fields that prints a portal title instead of the ID.
	''' </summary>
	Public Function ADM_Replace_Select_Fields(ByVal sField As String) As String
		Select Case sField
			Case "PortalID"
				ADM_Replace_Select_Fields = "PortalName"
			Case Else
				ADM_Replace_Select_Fields = sField
		End Select
	End Function

	''' <summary>
	''' Single source of the four pseudo-field tokens, returned joined by commas. Callers split the
	''' result on commas, so a token must not contain one. ADM_Replace_Fields has its own lowercase
	''' Case labels, so a new token also needs a matching case there.
	''' </summary>
	Public Function ADM_Select_Additional_Array() As String
		Dim arFields(0 To 3) As String

		arFields(0) = "{NonPaidSales}" : arFields(1) = "{PaidSales}" : arFields(2) = "{TotalLogins}" : arFields(3) = "{TotalActivities}"

		ADM_Select_Additional_Array = (Join(arFields, ","))
	End Function

	''' <summary>
	''' Fixed list of predefined queries. Each option's value is the SQL that updatePredefined
	''' copies into the editor, and its label goes through LangText.
	''' </summary>
	Public Function ADM_Predefined_Dropdown() As String
		Dim sb As New StringBlock()

		sb.Send("<select name=""Predefined"" onchange=""updatePredefined()"" class=""Dropdown"">")
		sb.Send("<option value="""">" & component.LangText("Select a Predefined Report", True) & "</option>")
		sb.Send("<option value=""SELECT * FROM Members WHERE Deleted='0' ORDER BY Username"">" & component.LangText("List All Members", True) & "</option>")
		sb.Send("<option value=""SELECT IP.* FROM Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND INV.inCart='0' AND INV.OrderStatus <> '0' ORDER BY IP.ProductName"">" & component.LangText("All Paid Orders", True) & "</option>")
		sb.Send("<option value=""SELECT *,* FROM Members,Profiles WHERE Profiles.UserID=Members.UserID AND Members.Deleted='0' ORDER BY Members.Username"">" & component.LangText("All User Profiles", True) & "</option>")
		sb.Send("<option value=""SELECT * FROM Advertisements ORDER BY UserID"">" & component.LangText("All Advertisements", True) & "</option>")
		sb.Send("<option value=""SELECT M2.Username AS Username,M2.EmailAddress,M2.FirstName,M2.LastName,M1.Username AS ReferredBy FROM Members AS M1,Members AS M2 WHERE M1.AffiliateID=M2.ReferralID AND M1.Deleted='0' ORDER BY M1.Username"">" & component.LangText("Affiliate Referrals", True) & "</option>")
		sb.Send("<option value=""SELECT TOP 100 M.* FROM Members AS M,Activities AS ACT WHERE ACT.UserID=M.UserID AND M.Deleted='0' ORDER BY ACT.DatePosted DESC"">" & component.LangText("Last 100 Deleted Items", True) & "</option>")
		sb.Send("<option value=""SELECT TOP 100 * FROM Members WHERE Deleted='0' ORDER BY LastLogin DESC"">" & component.LangText("Last 100 Logins", True) & "</option>")
		sb.Send("<option value=""SELECT TOP 100 * FROM Members WHERE Deleted='0' ORDER BY CreateDate DESC"">" & component.LangText("Last 100 Signups", True) & "</option>")
		sb.Send("<option value=""SELECT * FROM Members WHERE Deleted='1' ORDER BY Username"">" & component.LangText("All Deleted Members", True) & "</option>")
		sb.Send("<option value=""SELECT * FROM Members WHERE UserPoints > '0' AND Deleted='0' ORDER BY UserPoints DESC,Username"">" & component.LangText("All Members /w Points", True) & "</option>")
		sb.Send("<option value=""SELECT * FROM ReferralAddresses ORDER BY FromEmailAddress"">" & component.LangText("Referral Email Addresses (Refer a Friend)", True) & "</option>")
		sb.Send("</select>")

		ADM_Predefined_Dropdown = sb.HTMLsource
	End Function

	''' <summary>
	''' Renders one body cell for one result row. sFieldName is matched in lower case: some names
	''' trigger a lookup query (access class, access keys, portal, referrer), price columns are
	''' formatted as currency, the four pseudo fields run per-user aggregates keyed on the row's
	''' UserID, and any other name reads the row column of that name. The result is then escaped for
	''' the output format and counted in the class field sXML.
	''' </summary>
	Public Function ADM_Replace_Fields(ByVal myData3 As System.Data.DataRow, ByVal sFieldName As String) As String
		Dim arHead() As String = Nothing
		Dim myData As DataSet
		Dim sField, sSpaceInField, sXMLTemplate As String
		Dim i As Integer

		sField = ""
		sSpaceInField = ""
		sXMLTemplate = ""
		arHead = Nothing
		i = 1

		myData = New DataSet()

		Select Case LCase(sFieldName)
			Case "accessclass"
				myData = control.ExecuteSQL(1, "SELECT * FROM AccessClasses WHERE ID='" & component.openNull(myData3("AccessClass"), True) & "'")
				If (myData.Tables(0).Rows.Count > 0) Then
					sField = component.openNull(myData.Tables(0).Rows(0)("ClassName"), False)
				End If
				myData.Dispose()
			Case "accesskeys"
				' AccessKeys holds comma-separated IDs, and any pipes are removed before each
				' lookup, so "|2|,|5|" looks up 2 and then 5. Each name found is followed by CRLF,
				' which the Print branch below turns into <br/>.
				arHead = Split(component.openNull(myData3("AccessKeys"), False), ",")
				sField = ""
				For i = 0 To UBound(arHead)
					myData = control.ExecuteSQL(1, "SELECT * FROM AccessKeys WHERE ID='" & component.FixWord(Replace(arHead(i), "|", "")) & "'")
					If (myData.Tables(0).Rows.Count > 0) Then
						sField = sField & component.openNull(myData.Tables(0).Rows(0)("KeyName"), False) & vbCrLf
					End If
					myData.Dispose()
				Next
			Case "portalid"
				' PortalID 0 is shown as Main Portal without running a query.
				If (component.openNull(myData3("PortalID"), False) = "0") Then
					sField = component.LangText("Main Portal", True)
				Else
					myData = control.ExecuteSQL(1, "SELECT PortalTitle FROM Portals WHERE PortalID='" & component.openNull(myData3("PortalID"), True) & "'")
					If (myData.Tables(0).Rows.Count > 0) Then
						sField = component.openNull(myData.Tables(0).Rows(0)("PortalTitle"), False)
					End If
					myData.Dispose()
				End If
			Case "referralid"
				' A ReferralID of 0 or empty is shown as N/A. Otherwise the code looks up the
				' member whose AffiliateID equals this ReferralID.
				If (component.openNull(myData3("ReferralID"), False) = "0") Or (component.openNull(myData3("ReferralID"), False) = "") Then
					sField = component.LangText("N/A", True)
				Else
					myData = control.ExecuteSQL(1, "SELECT Username FROM Members WHERE AffiliateID='" & component.openNull(myData3("ReferralID"), True) & "'")
					If (myData.Tables(0).Rows.Count > 0) Then
						sField = component.openNull(myData.Tables(0).Rows(0)("Username"), False)
					End If
					myData.Dispose()
				End If
			Case "unitprice", "recurringprice", "unitprice1", "recurringprice1"
				' The row column is read using sFieldName in its original case, not the lowercased
				' form used for matching.
				sField = component.Format_Currency(component.openNull(myData3(sFieldName), False))
			Case "{nonpaidsales}"
				' Sums UnitPrice plus RecurringPrice over the user's invoice lines with
				' OrderStatus 0 and not in the cart. The paid case below uses the same sum with
				' OrderStatus other than 0.
				myData = control.ExecuteSQL(1, "SELECT Sum(Cast(UnitPrice As Double) + Cast(RecurringPrice As Double)) AS TotalAmount FROM Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND INV.UserID='" & component.openNull(myData3("UserID"), True) & "' AND INV.OrderStatus='0' AND INV.inCart='0'")
				If (myData.Tables(0).Rows.Count = 0) Then
					sField = component.Format_Currency(0)
				Else
					sField = component.Format_Currency(component.openNull(myData.Tables(0).Rows(0)("TotalAmount"), False))
				End If
				myData.Dispose()
			Case "{paidsales}"
				myData = control.ExecuteSQL(1, "SELECT Sum(Cast(UnitPrice As Double) + Cast(RecurringPrice As Double)) AS TotalAmount FROM Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND INV.UserID='" & component.openNull(myData3("UserID"), True) & "' AND INV.OrderStatus <> '0' AND INV.inCart='0'")
				If (myData.Tables(0).Rows.Count = 0) Then
					sField = component.Format_Currency(0)
				Else
					sField = component.Format_Currency(component.openNull(myData.Tables(0).Rows(0)("TotalAmount"), False))
				End If
				myData.Dispose()
			Case "{totallogins}"
				' Counts only LOGIN activities for the user; the next case counts all of the
				' user's activities.
				myData = control.ExecuteSQL(1, "SELECT Count(ActivityID) AS Counter FROM Activities WHERE UserID='" & component.openNull(myData3("UserID"), True) & "' AND ActType='LOGIN'")
				If (myData.Tables(0).Rows.Count = 0) Then
					sField = "0"
				Else
					sField = component.openNull(myData.Tables(0).Rows(0)("Counter"), False)
				End If
				myData.Dispose()
			Case "{totalactivities}"
				myData = control.ExecuteSQL(1, "SELECT Count(ActivityID) AS Counter FROM Activities WHERE UserID='" & component.openNull(myData3("UserID"), True) & "'")
				If (myData.Tables(0).Rows.Count = 0) Then
					sField = "0"
				Else
					sField = component.openNull(myData.Tables(0).Rows(0)("Counter"), False)
				End If
				myData.Dispose()
			Case Else
				' Any other name must be a column of the row. The pseudo fields also need a UserID
				' column in the report SQL, as the help text tells the user.
				sField = component.openNull(myData3(sFieldName), False)
		End Select

		' Print: the value is HTML-encoded and each CRLF becomes <br/>. CSV: a value containing a
		' comma, quote, CR or LF is wrapped in quotes with inner quotes doubled, so a"b,c becomes
		' "a""b,c".
		If (component.Request("DoAction", True) = "Print") Then
			sField = Replace(HttpUtility.HtmlEncode(sField), vbCrLf, "<br/>")
		ElseIf InStr(sField, ",") > 0 Or InStr(sField, """") > 0 Or InStr(sField, vbCr) > 0 Or InStr(sField, vbLf) > 0 Then
			sField = """" & Replace(sField, """", """""") & """"
		End If

		' Tallies the escaped value, using it as a tag name in sXML. If found, the current
		' three-line block is rebuilt with its present count and replaced with a block holding
		' count plus one; a second "YES" turns <VALUE>1</VALUE> into <VALUE>2</VALUE>. If not
		' found, a new block with count 1 is appended.
		If (component.ParseXML(sField, sXML) <> "") Then
			sSpaceInField = "<" & UCase(sField) & ">" & vbCrLf
			sSpaceInField = sSpaceInField & "<VALUE>" & Val(component.ParseXML("VALUE", component.ParseXML(sField, sXML))) & "</VALUE>" & vbCrLf
			sSpaceInField = sSpaceInField & "</" & UCase(sField) & ">" & vbCrLf

			i = CInt(Val(component.ParseXML("VALUE", component.ParseXML(sField, sXML)))) + 1
			sXMLTemplate = "<" & UCase(sField) & ">" & vbCrLf
			sXMLTemplate = sXMLTemplate & "<VALUE>" & i & "</VALUE>" & vbCrLf
			sXMLTemplate = sXMLTemplate & "</" & UCase(sField) & ">" & vbCrLf

			sXML = Replace(sXML, sSpaceInField, sXMLTemplate)
		Else
			sXML = sXML & "<" & UCase(sField) & ">" & vbCrLf
			sXML = sXML & "<VALUE>1</VALUE>" & vbCrLf
			sXML = sXML & "</" & UCase(sField) & ">" & vbCrLf
		End If

		' Returns the escaped text. The tally update above is a side effect that the caller does
		' not see in the return value.
		ADM_Replace_Fields = sField
	End Function

	''' <summary>
	''' Help text shown in the editor's hidden div. Each pseudo field lists UserID as a requirement
	''' because ADM_Replace_Fields reads the row's UserID column for all four.
	''' </summary>
	Public Function ADM_Additional_Help() As String
		' PURPOSE: Return the help information on the report query page
		Dim myConn As New StringBlock()

		myConn.Send("<p><b>{NonPaidSales}</b> : " & component.LangText("Calculate the total amount in the shopping cart that the user has not paid for.", True) & "<br/>")
		myConn.Send("<b>" & component.LangText("Requirements:", True) & "</b><br/>")
		myConn.Send(component.LangText("Select the UserID field from the members table.", True) & "</p>")

		myConn.Send("<p><b>{PaidSales}</b> : " & component.LangText("Calculate the total sales a user has paid for on your website.", True) & "<br/>")
		myConn.Send("<b>" & component.LangText("Requirements:", True) & "</b><br/>")
		myConn.Send(component.LangText("Select the UserID field from the members table.", True) & "</p>")

		myConn.Send("<p><b>{TotalLogins}</b> : " & component.LangText("Returns the total number of times a user has logged into your website.", True) & "<br/>")
		myConn.Send("<b>" & component.LangText("Requirements:", True) & "</b><br/>")
		myConn.Send(component.LangText("Select the UserID field from the members table.", True) & "</p>")

		myConn.Send("<p><b>{TotalActivities}</b> : " & component.LangText("Returns a number with how many activities a user has in the database.", True) & "<br/>")
		myConn.Send("<b>" & component.LangText("Requirements:", True) & "</b><br/>")
		myConn.Send(component.LangText("Select the UserID field from the members table.", True) & "</p>")

		ADM_Additional_Help = myConn.HTMLsource
	End Function

#End Region

End Class
