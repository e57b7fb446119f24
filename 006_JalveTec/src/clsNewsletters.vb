Imports System
Imports System.Collections
Imports System.Data
Imports System.Web.HttpContext
Imports System.Web
Public Class clsNewsletters
	Private control As New clsDBOpen
	Private component As New clsFunctions
	Const GetModuleID As Long = 24 'Newsletter module: 24

	'Manage newsletters
	Function ADM_Newsletters_Manage() As String
		' Builds the admin list of newsletters as one HTML string; the row checkboxes and the
		' delete action post back to admnewsletters.aspx, where the ticked LetterID values arrive
		' as the comma-joined list that ADM_Newsletters_Delete splits.
		Dim items As New StringBlock
		Dim intCounter As Integer = 0
		Dim SQL As String = ""
		Dim strLink As String = ""
		Dim FilterNames As New ArrayList
		Dim FilterValues As New ArrayList
		' The filter WHERE clause for this module is appended straight after the table name below,
		' so it must arrive with its own leading " WHERE" or be empty.
		SQL = component.Filter_Where_Clause(GetModuleID, True, "")
		items.Send(component.Filter_Effect(GetModuleID))
		Dim db As DataSet = New DataSet
		db = control.ExecuteSQL(1, "SELECT * FROM Newsletters" & SQL & " ORDER BY NewsletName")
		' With no matching rows, only the message is sent and no form or table is drawn, so the
		' delete action cannot be posted from this page.
		If db.Tables(0).Rows.Count = 0 Then
			items.Send("<p class=""errorMsg"">" & component.LangText("No newsletters have been added", True) & "</p>")
		Else
			items.Send(component.startForm("/cwadmin/admnewsletters.aspx?PortalID=" & component.intPortalID, "Newsletters", "post", False, "", ""))
			items.Send(component.Filter_Inputs(GetModuleID))
			' The two lists run in parallel: each caption in FilterNames pairs with the DoAction
			' value at the same index in FilterValues.
			FilterNames.Add("Delete Newsletters")
			FilterValues.Add("DeleteNewsletters")
			items.Send(component.drawFilterTable(FilterNames, FilterValues, "Newsletters", True, "DoAction"))
			items.Send(component.startTable(GetModuleID))
			items.Send(component.drawTitleBar("Manage Newsletters", "3", "", True, "", True))
			items.Send(component.startRow(0, "", ""))
			' The header checkbox calls the page's boxcheck script to tick or clear every checkbox
			' in the same form.
			items.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
			items.Send(component.drawColumn(2, 0, "Newsletter Name", True, "", 0, "", "", "", "", True, "", "", ""))
			items.Send(component.drawColumn(3, 0, "Description", True, "", 0, "", "", "", "", True, "", "", ""))
			items.Send(component.endRow)
			For Each dbRow As DataRow In db.Tables(0).Rows
				' intCounter starts at 1 for data rows because row index 0 is used for the header
				' row above.
				intCounter = intCounter + 1
				' The edit link carries the current filter query string, so the filter is still in
				' force when the editor opens the newsletter through ADM_Newsletters_Modify.
				strLink = "/cwadmin/admnewsletters.aspx?PortalID=" & component.intPortalID & "&LetterID=" & component.openNull(dbRow("LetterID"), False) & "&DoAction=NewsletterModify" & component.Filter_QueryString(GetModuleID, True)
				items.Send(component.startRow(intCounter, "", ""))
				items.Send(component.drawColumn(1, intCounter, component.insCheckbox("LetterID", component.openNull(dbRow("LetterID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
				items.Send(component.drawColumn(2, intCounter, component.openNull(dbRow("NewsletName"), False), False, "", 0, strLink, "", "", "", True, "", "", ""))
				' HTML is stripped from the description so that stored markup cannot break the
				' list's layout.
				items.Send(component.drawColumn(3, intCounter, component.RemoveHTML(component.openNull(dbRow("Description"), False)), False, "", 0, strLink, "", "", "", True, "", "", ""))
				items.Send(component.endRow)
			Next
			items.Send(component.endTable)
			items.Send(component.endForm)
		End If
		db.Dispose()
		db = Nothing
		ADM_Newsletters_Manage = items.HTMLsource
	End Function

	'Send a newsletter
	Function ADM_Newsletters_Send() As String
		Dim items As New StringBlock
		Dim db As DataSet, EmailArray As String(), EmailBody As String = "", EmailSubject As String = ""
		EmailArray = Nothing
		EmailSubject = ""
		EmailBody = ""
		' changeTemplate resubmits the form to this page with DoAction=ChangeTemplate whenever a
		' template is picked, and the check at the template lookup below then fills the subject
		' and body from that template.
		items.Send("<script type=""text/javascript"" language=""JavaScript"">")
		items.Send("function changeTemplate()")
		items.Send("{")
		items.Send("if(document.frmNewsletter.EmailTemplate.value != ''){")
		items.Send("document.frmNewsletter.action='/cwadmin/admnewsletters.aspx?DoAction=ChangeTemplate&PortalID=" & component.intPortalID & "';")
		items.Send("document.frmNewsletter.submit();")
		items.Send("}}")
		items.Send("</script>")
		' The START and END markers bracket the two field checks, so together they form the single
		' Verify() routine that the Send Newsletter button calls.
		items.Send(component.Verify_Form("frmNewsletter", "Subject", "Subject", "String", "START", "", "", "Verify", False, "1", False, True))
		items.Send(component.Verify_Form("frmNewsletter", "NewsletBody", "Email Body", "WYSIWYG", "END", "", "", "Verify", False, "1", False, True))
		items.Send("<p align=""center"">" & component.insHref("/cwadmin/canspam.pdf", "Click Here For Information Regarding Unsolicited Commercial Email", "_blank", True, "", "", "", "", "", True, "") & "</p>")
		db = New DataSet
		'Get email subject and body
		If component.Request("EmailTemplate", True) <> "" And component.Request("DoAction", True) = "ChangeTemplate" Then
			db = control.ExecuteSQL(1, "SELECT EmailSubject,EmailBody FROM EmailTemplates WHERE TemplateID='" & component.FixWord(component.Request("EmailTemplate", True)) & "'")
			If db.Tables(0).Rows.Count > 0 Then
				EmailSubject = component.openNull(db.Tables(0).Rows(0)("EmailSubject"), False)
				EmailBody = component.openNull(db.Tables(0).Rows(0)("EmailBody"), False)
			End If
			db.Dispose()
		End If
		'Start the upload field options
		items.Send(component.startFieldset("/cwadmin/upload.aspx?DoAction=SendNewsletter&PortalID=" & component.intPortalID, "Send Newsletter", "Newsletter", True, True, "", True, ""))
		items.Send(component.insHidden("UploadDirectory", "AttachmentDir", ""))
		items.Send(component.insHidden("PageName", "/cwadmin/admnewsletters.aspx", ""))
		items.Send(component.insHidden("ModuleID", GetModuleID, ""))
		items.Send(component.insHidden("NoRename", "True", ""))
		items.Send(component.insHidden("FileType", "All", ""))
		' Find email templates
		db = control.ExecuteSQL(1, "SELECT TemplateID,TemplateName FROM EmailTemplates ORDER BY TemplateName")
		If db.Tables(0).Rows.Count > 0 Then
			items.Send(component.makeLabel("Select a Template", False, True, False, False, "", "", ""))
			items.Send("<select name=""EmailTemplate"" style=""width:200px"" onchange=""changeTemplate()"">")
			items.Send("<option value="""">" & component.LangText("--- Select a Template ---", True) & "</option>")
			For Each dbRow As DataRow In db.Tables(0).Rows
				' The template that triggered the reload is marked selected, so the dropdown keeps
				' showing the choice whose subject and body were loaded.
				items.Send("<option value=""" & component.openNull(dbRow("TemplateID"), False) & """" & CStr(IIf(component.Request("EmailTemplate", True) = component.openNull(dbRow("TemplateID"), False), " selected=""selected""", "")) & ">" & component.openNull(dbRow("TemplateName"), False) & "</option>")
			Next
			items.Send("</select><br/>")
		End If
		db.Dispose()
		db = Nothing

		'Send from
		items.Send(component.makeLabel("Send From", True, True, False, False, "", "", ""))
		items.Send("<select name=""SendFrom"" class=""Dropdown"">")
		' NewsletFromEmail holds one sender address per line; blank lines are skipped, and the
		' admin address is always added as the last option, so the list is never empty.
		If Trim(component.Setup(GetModuleID, "NewsletFromEmail")) <> "" Then
			EmailArray = Split(component.Setup(GetModuleID, "NewsletFromEmail"), vbCrLf)
			For i As Integer = 0 To UBound(EmailArray)
				If Trim(EmailArray(i)) <> "" Then
					items.Send("<option value=""" & Trim(EmailArray(i)) & """>" & Trim(EmailArray(i)) & "</option>")
				End If
			Next i
		End If
		items.Send("<option value=""" & Trim(component.Setup(991, "AdminEmailAddress")) & """>" & Trim(component.Setup(991, "AdminEmailAddress")) & "</option>")
		items.Send("</select><br/>")
		'Send to
		items.Send(component.makeLabel("Send To", True, True, False, False, "", "", ""))
		items.Send("<select name=""LetterID"" class=""Dropdown"">")
		' The option values form the protocol that ADM_Newsletters_Send_Email dispatches on: four
		' fixed keywords, then "LTR:" plus a LetterID and "GRP:" plus a ListID, e.g. "LTR:17" for
		' the newsletter whose LetterID is 17.
		items.Send("<option value=""ALLNEWSLETTERS"">" & component.LangText("All Newsletters", True) & "</option>")
		items.Send("<option value=""ALLMEMBERS"">" & component.LangText("All Members", True) & "</option>")
		items.Send("<option value=""ALLNONCUST"">" & component.LangText("All Non-Customers", True) & "</option>")
		items.Send("<option value=""ALLPAID"">" & component.LangText("All Paid Customers", True) & "</option>")
		db = control.ExecuteSQL(1, "SELECT LetterID,NewsletName FROM Newsletters ORDER BY NewsletName")
		For Each dbRow As DataRow In db.Tables(0).Rows
			items.Send("<option value=""LTR:" & component.openNull(dbRow("LetterID"), False) & """>Letter: " & component.openNull(dbRow("NewsletName"), False) & "</option>")
		Next
		db.Dispose()
		db = Nothing
		db = control.ExecuteSQL(1, "SELECT ListID,ListName FROM GroupLists ORDER BY ListName")
		For Each dbRow As DataRow In db.Tables(0).Rows
			items.Send("<option value=""GRP:" & component.openNull(dbRow("ListID"), False) & """>Group: " & component.openNull(dbRow("ListName"), False) & "</option>")
		Next
		db.Dispose()
		db = Nothing
		items.Send("</select><br/>")

		'Send to Key
		items.Send(component.makeLabel("Send to Access Key", False, True, False, False, "", "", ""))
		items.Send("<select name=""SendToKey"" class=""Dropdown"">")
		' An empty value means no access-key restriction; the sending code treats an empty
		' SendToKey as permission for every recipient.
		items.Send("<option value="""">" & component.LangText("All", True) & "</option>")
		db = control.ExecuteSQL(1, "SELECT * FROM AccessKeys ORDER BY KeyName")
		For Each dbRow As DataRow In db.Tables(0).Rows
			items.Send("<option value=""" & component.openNull(dbRow("ID"), False) & """>" & component.openNull(dbRow("KeyName"), False) & "</option>")
		Next
		db.Dispose()
		db = Nothing
		items.Send("</select><br/>")

		'Send to Portal
		If component.Setup(60, "PortalsEnable") = "Enable" Then
			items.Send(component.makeLabel("Send to Portal", True, True, False, False, "", "", ""))
			items.Send(component.insPortalSelect(component.intPortalID, "SendPortal", False, True) & "<br/>")
		Else
			' "All" is the value the sending queries test against, so when portals are disabled no
			' PortalID condition is added.
			items.Send(component.insHidden("SendPortal", "All", ""))
		End If
		' Newsletter information
		items.Send(component.makeLabel("Email Subject", True, True, False, False, "", "", ""))
		items.Send(component.insTextbox("Subject", "200", "40", EmailSubject, "Textbox", "", "", "", "", "") & "<br/>")
		items.Send(component.insWYSIWYG("NewsletBody", "540", "300", "Newsletter", EmailBody, True, "", "1", True, False, False) & "<br/>")
		items.Send(component.makeLabel("Attachment", False, True, False, False, "", "", ""))
		items.Send(component.insFileUpload("200", "FileName") & "<br/>")

		items.Send("<center>" & component.InsButton("Send Newsletter", "javascript:Verify()", "", "", "", "", "") & "</center>")
		items.Send(component.endFieldset)
		ADM_Newsletters_Send = items.HTMLsource
	End Function

	Function ADM_Newsletters_View() As String
		Dim items As New StringBlock
		' Loads one sent record by SentID together with its uploaded attachment name;
		' Upload_SQL_Select joins on NS.SentID, the same ID under which ADM_Newsletters_Send_Email
		' saves the upload record.
		Dim db As New DataSet
		Dim db2 As DataSet
		db = control.ExecuteSQL(1, "SELECT NS.*," & component.Upload_SQL_Select("NS.SentID", GetModuleID, "1", "FileName", "") & " FROM NewslettersSent AS NS WHERE NS.SentID='" & component.FixWord(component.Request("SentID", True)) & "'")
		If db.Tables(0).Rows.Count = 0 Then
			items.Send("<p class=""errorMsg"">" & component.LangText("Invalid Newsletter", True) & "</p>")
		Else
			items.Send("<table align=""center"" class=""Table"">")
			items.Send("<tr class=""TableTitle"">")
			items.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("View Newsletter", True) & "</b></td>")
			items.Send("<tr class=""TableBody1"">")
			items.Send("<td width=""120""><b>" & component.LangText("Send to Key", True) & "</b></td>")
			items.Send("<td>")
			db2 = New DataSet
			' The stored AccessKey is looked up to show its name; when no key row comes back, for
			' example because the newsletter went out with an empty SendToKey, "All" is shown.
			db2 = control.ExecuteSQL(1, component.Access_Key_Select(component.openNull(db.Tables(0).Rows(0)("AccessKey"), False)))
			If db2.Tables(0).Rows.Count = 0 Then
				items.Send(component.LangText("All", True))
			Else
				items.Send(component.openNull(db2.Tables(0).Rows(0)("KeyName"), False))
			End If
			db2.Dispose()
			items.Send("</td>")
			items.Send("</tr><tr class=""TableBody1""> ")
			items.Send("<td width=""120""><b>" & component.LangText("Email Subject", True) & "</b></td>")
			items.Send("<td>" & component.openNull(db.Tables(0).Rows(0)("EmailSubject"), False) & "</td>")
			items.Send("</tr><tr class=""TableHeader"">")
			items.Send("<td colspan=""2""><b>" & component.LangText("Email Body", True) & "</b></td>")
			items.Send("</tr><tr class=""TableBody1"">")
			' The body is written out as stored, so the HTML that was sent is rendered as HTML
			' here.
			items.Send("<td colspan=""2"">" & component.openNull(db.Tables(0).Rows(0)("EmailBody"), False) & "</td>")
			items.Send("</tr>")
			' The attachment row appears only when an upload record exists for this SentID.
			If component.openNull(db.Tables(0).Rows(0)("FileName"), False) <> "" Then
				items.Send("<tr class=""TableBody1"">")
				items.Send("<td width=""120""><b>" & component.LangText("Attachment", True) & "</b></td>")
				' The link is the AttachmentDir directory value followed by the stored file name,
				' and it opens in a new window.
				items.Send("<td>" & component.insHref(component.GetDirValue("AttachmentDir", True) & component.openNull(db.Tables(0).Rows(0)("FileName"), False), component.openNull(db.Tables(0).Rows(0)("FileName"), False), "_blank", False, "", "", "", "", "", True, "") & "</td>")
				items.Send("</tr>")
			End If
			items.Send("</table>")
		End If
		db.Dispose()
		db = Nothing
		ADM_Newsletters_View = items.HTMLsource
	End Function

	Function ADM_Newsletters_Modify() As String
		Dim items As New StringBlock
		' intCounter only numbers the access keys while the default key list for a new newsletter
		' is built.
		Dim intCounter As Long = 0
		' LinkUrl serves two purposes: first it holds the comma-separated join keys passed to
		' GetAccessKeyList, then it is reused as the per-row link in the Previously Sent list.
		Dim LinkUrl, NewsletName, strDescription, ListNames, PortalIDs, Title As String
		Dim intCount As Integer = 0
		Dim FilterNames As New ArrayList
		Dim FilterValues As New ArrayList
		Dim db, db2 As DataSet
		LinkUrl = ""
		Title = ""
		PortalIDs = ""
		NewsletName = ""
		strDescription = ""
		ListNames = ""
		intCount = 0
		db = New DataSet
		' No matching LetterID, including an empty one, puts the page in add mode; the form still
		' carries the request's LetterID in a hidden field.
		db = control.ExecuteSQL(1, "SELECT * FROM Newsletters WHERE LetterID='" & component.FixWord(component.Request("LetterID", True)) & "'")
		If db.Tables(0).Rows.Count = 0 Then
			Title = "Add Newsletter"
			db2 = New DataSet
			db2 = control.ExecuteSQL(1, "SELECT * FROM AccessKeys ORDER BY ID")
			' A new newsletter starts with every access key selected; with key IDs 1, 3 and 4 the
			' loop produces "1,3,4", with no comma before the first ID.
			For Each dbRow As DataRow In db2.Tables(0).Rows
				intCounter = intCounter + 1
				LinkUrl = LinkUrl & CStr(IIf(intCounter = 1, "", ",")) & component.openNull(dbRow("ID"), False)
			Next
			db2.Dispose()
			' New newsletters default to "|-1|"; PortalIDs values are pipe-delimited IDs, the same
			' form as the "|0|" fallback used further down.
			PortalIDs = "|-1|"
		Else
			Title = "Edit Newsletter"
			NewsletName = component.openNull(db.Tables(0).Rows(0)("NewsletName"), False)
			strDescription = component.openNull(db.Tables(0).Rows(0)("Description"), False)
			LinkUrl = component.openNull(db.Tables(0).Rows(0)("JoinKeys"), False)
			PortalIDs = component.openNull(db.Tables(0).Rows(0)("PortalIDs"), False)
		End If
		db.Dispose()
		db = Nothing
		items.Send("<script type=""text/javascript"" language=""JavaScript"">")
		items.Send("function Verify(){")
		' GatherIDs collects the chosen key and portal items into the Sel1 and PortalIDs fields
		' before submit; ADM_Newsletters_Save reads Sel1 as JoinKeys.
		items.Send(component.Verify_Form("frmNewsletters", "Sel1", "", "", "", "SelItems1", "GatherIDs", "Verify", False, "1", False, True))
		items.Send(component.Verify_Form("frmNewsletters", "PortalIDs", "", "", "", "SelPortals", "GatherIDs", "Verify", False, "1", False, True))
		items.Send("if (document.frmNewsletters.NewsletName.value == '')")
		items.Send("{")
		items.Send(component.Verify_Alert_Box("The Following Fields Are Required:", "Name: Required field.", False, True, True, True, "400", ""))
		items.Send("return false;")
		items.Send("}")
		items.Send("document.frmNewsletters.submit();}")
		items.Send("</script>")
		' The tab links are drawn only in edit mode; they switch between the three divs by
		' toggling display, so idEdit is the only one visible at first.
		If Title = "Edit Newsletter" Then
			items.Send("<p align=""center"">[ ")
			items.Send(component.insHref("#", "Edit Newsletter", "", True, "", "document.getElementById('idEdit').style.display='';document.getElementById('idJoined').style.display='none';document.getElementById('idSent').style.display='none';", "", "", "", True, "") & " | ")
			items.Send(component.insHref("#", "Previously Sent", "", True, "", "document.getElementById('idEdit').style.display='none';document.getElementById('idJoined').style.display='none';document.getElementById('idSent').style.display='';", "", "", "", True, "") & " | ")
			items.Send(component.insHref("#", "Members", "", True, "", "document.getElementById('idEdit').style.display='none';document.getElementById('idJoined').style.display='';document.getElementById('idSent').style.display='none';", "", "", "", True, ""))
			items.Send(" ] </p>")
		End If
		items.Send("<div id=""idEdit"">")
		items.Send(component.startFieldset("/cwadmin/admnewsletters.aspx?DoAction=NewsletterSave&PortalID=" & component.intPortalID, Title, "Newsletters", True, False, "", True, ""))
		items.Send(component.insHidden("LetterID", component.Request("LetterID", True), ""))
		items.Send(component.Filter_Inputs(GetModuleID))
		items.Send(component.makeLabel("Name", True, True, False, False, "", "", ""))
		items.Send(component.insTextbox("NewsletName", "250", "50", NewsletName, "Textbox", "", "", "", "", "") & "<br/>")
		items.Send(component.makeLabel("Description", False, True, False, False, "", "", ""))
		items.Send(component.insTextarea("Description", "250", "70", strDescription, "") & "<br/>")
		'Keys to be able to join this newsletter:
		items.Send(component.makeLabel("Keys to be able to join this newsletter.", False, True, True, True, "", "", ""))
		items.Send(component.GetAccessKeyList("1", LinkUrl, "frmNewsletters", False, "") & "<br/>")
		'Portals to show this newsletter in:
		If component.Setup(60, "PortalsEnable") = "Enable" Then
			db2 = New DataSet
			db2 = control.ExecuteSQL(1, "SELECT * FROM Portals ORDER BY PortalTitle")
			If db2.Tables(0).Rows.Count > 0 Then
				items.Send(component.makeLabel("Portals to show newsletter in", False, True, True, True, "", "", ""))
				items.Send(component.GetPortalList(PortalIDs, "frmNewsletters", True) & "<br/>")
			Else
				' When portals are enabled but none exist, or portals are disabled, "|0|" is
				' posted so PortalIDs always has a value to save.
				items.Send(component.insHidden("PortalIDs", "|0|", ""))
			End If
			db2.Dispose()
			db2 = Nothing
		Else
			items.Send(component.insHidden("PortalIDs", "|0|", ""))
		End If
		items.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
		items.Send(component.endFieldset)
		items.Send("</div>")
		items.Send("<div id=""idJoined"" style=""Display:none"">")
		' The subquery pulls the member's Username by UserID; subscribers without a member record
		' get a null Username, which is shown as "N/A" below.
		db = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=NewslettersUsers.UserID) AS Username FROM NewslettersUsers WHERE LetterID='" & component.FixWord(component.Request("LetterID", True)) & "' ORDER BY EmailAddress")
		If db.Tables(0).Rows.Count = 0 Then
			items.Send("<p class=""errorMsg"">" & component.LangText("Sorry, there currently are not any members in this newsletter.", True) & "</p>")
		Else
			' The LetterID is URL-encoded here because it is put back into a query string, while
			' inside SQL it goes through FixWord instead.
			items.Send(component.startForm("/cwadmin/admnewsletters.aspx?LetterID=" & clsEncoding.UrlEncode(component.Request("LetterID", True)) & "&PortalID=" & component.intPortalID, "frmMembers", "post", False, "", ""))
			FilterNames.Add("Delete members")
			FilterValues.Add("DeleteMembers")
			items.Send(component.drawFilterTable(FilterNames, FilterValues, "frmMembers", False, "DoAction"))
			items.Send(component.startTable(GetModuleID))
			items.Send(component.drawTitleBar("Members in this Newsletter", "3", "", True, "", True))
			items.Send(component.startRow(0, "", ""))
			items.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
			items.Send(component.drawColumn(2, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
			items.Send(component.drawColumn(3, 0, "Email Address", True, "", 0, "", "", "", "", True, "", "", ""))
			items.Send(component.endRow)
			For Each dbRow As DataRow In db.Tables(0).Rows
				intCount = intCount + 1
				items.Send(component.startRow(intCount, "", ""))
				' The checkbox value is NUserID, the key of the subscription row, which
				' ADM_Newsletters_Users_Delete uses to remove the subscription rather than the
				' member.
				items.Send(component.drawColumn(1, intCount, component.insCheckbox("UserID", component.openNull(dbRow("NUserID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
				items.Send(component.drawColumn(2, intCount, CStr(IIf(component.openNull(dbRow("Username"), False) <> "", component.openNull(dbRow("Username"), False), component.LangText("N/A", True))), False, "", 0, "", "", "", "", True, "", "", ""))
				items.Send(component.drawColumn(3, intCount, component.openNull(dbRow("EmailAddress"), False), False, "", 0, "", "", "", "", True, "", "", ""))
				items.Send(component.endRow)
			Next
			items.Send(component.endTable)
			items.Send(component.endForm)
		End If
		db.Dispose()
		db = Nothing
		items.Send("</div>")
		items.Send("<div id=""idSent"" style=""Display:none"">")
		' Only sends whose LetterID equals this newsletter's ID are listed;
		' ADM_Newsletters_Send_Email stores the ID with "LTR:" removed, so single-newsletter sends
		' match here.
		db = control.ExecuteSQL(1, "SELECT SentID,LetterID,DateSent,EmailSubject FROM NewslettersSent WHERE LetterID='" & component.FixWord(component.Request("LetterID", True)) & "' ORDER BY DateSent DESC")
		If db.Tables(0).Rows.Count = 0 Then
			items.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no newsletters have been sent.", True) & "</p>")
		Else
			items.Send(component.startForm("/cwadmin/admnewsletters.aspx?LetterID=" & clsEncoding.UrlEncode(component.Request("LetterID", True)) & "&PortalID=" & component.intPortalID, "frmMembers", "post", False, "", ""))
			' The lists still hold "Delete members" from the members tab, so they are cleared so
			' that this form offers only DeleteSent.
			FilterNames.Clear()
			FilterValues.Clear()
			FilterNames.Add("Delete sent newsletters")
			FilterValues.Add("DeleteSent")
			items.Send(component.drawFilterTable(FilterNames, FilterValues, "frmMembers", False, "DoAction"))
			items.Send(component.startTable(GetModuleID))
			items.Send(component.drawTitleBar("Previously Sent Newsletters", "3", "", True, "", True))
			items.Send(component.startRow(0, "", ""))
			items.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
			items.Send(component.drawColumn(2, 0, "Subject", True, "", 0, "", "", "", "", True, "", "", ""))
			items.Send(component.drawColumn(3, 0, "Date Sent", True, "", 0, "", "", "", "", True, "", "", ""))
			items.Send(component.endRow)
			For Each dbRow As DataRow In db.Tables(0).Rows
				' intCount is not reset, so row numbering continues from the members table; with 5
				' members, the first sent row is number 6.
				intCount = intCount + 1
				LinkUrl = "/cwadmin/admnewsletters.aspx?PortalID=" & component.intPortalID & "&SentID=" & component.openNull(dbRow("SentID"), False) & "&DoAction=ViewLetter"
				items.Send(component.startRow(intCount, "", ""))
				items.Send(component.drawColumn(1, intCount, component.insCheckbox("SentID", component.openNull(dbRow("SentID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
				items.Send(component.drawColumn(2, intCount, component.openNull(dbRow("EmailSubject"), False), False, "", 0, LinkUrl, "", "", "", True, "", "", ""))
				items.Send(component.drawColumn(3, intCount, component.openNull(dbRow("DateSent"), False), False, "", 0, LinkUrl, "", "", "", True, "", "", ""))
				items.Send(component.endRow)
			Next
			items.Send(component.endTable)
			items.Send(component.endForm)
		End If
		db.Dispose()
		db = Nothing
		items.Send("</div>")
		ADM_Newsletters_Modify = items.HTMLsource
	End Function

	'Save Newsletter
	Sub ADM_Newsletters_Save()
		' Sel1 holds the join-key IDs gathered by Verify() in the edit form, and it is stored as
		' JoinKeys next to the three named form fields; the final pair supplies a newly generated
		' identity for LetterID.
		component.UpdateRecord("NewsletName,Description,PortalIDs", "Newsletters", "LetterID", component.Request("LetterID", True), "JoinKeys|$$|" & component.Request("Sel1", True), "LetterID|$$|" & modIdentity.GetIdentity())
		' The cache is cleared after every save so that pages built from cached newsletter data
		' show the change.
		component.Cache_Remove()
	End Sub

	'Send a newsletter
	Function ADM_Newsletters_Send_Email() As String
		Dim items As New StringBlock
		Dim SQL1, EmailBody As String
		Dim EmailReplace As New clsReplace
		Dim ctr, Counter As Integer
		Dim db, db2 As DataSet
		Dim RemoveText As String
		Dim FromEmail As String
		Dim KeyArray() As String
		Dim Authenticate As Boolean
		Dim CheckEmailAddress As String
		Dim NewsletterSentID As String

		ctr = 0
		EmailBody = ""
		KeyArray = Nothing
		Authenticate = False
		CheckEmailAddress = ""
		SQL1 = ""
		NewsletterSentID = ""
		Dim FileName As String
		FileName = ""
		'Find the sort remove
		RemoveText = component.Setup(GetModuleID, "NewsletRemoveText")

		FromEmail = component.Request("SendFrom", True)
		' Sending is one long request that mails each recipient in turn, so the script timeout is
		' raised to 3600 seconds (one hour).
		HttpContext.Current.Server.ScriptTimeout = 3600
		items.Send("<p><b>" & component.LangText("Newsletter being sent.", True) & "</b>")
		items.Send("<br/>")
		items.Send(component.LangText("Do not Hit Refresh or some members will receive the e-mail twice.", True))
		items.Send("<br/><br/>")
		items.Send(component.LangText("This may take some time depending on the speed of the mail server and how many e-mail's you are sending.", True) & "</p>")
		items.Send("</p>")
		items.Send("<table width=""200"" cellpadding=""0"" cellspacing=""0""><tr><td><p><img src=""" & component.GetDirValue("ImageDir", True) & "admin/progress.gif"" style=""width:1px;height:15px;"" id=""ProgressBar"" alt=""" & component.LangText("Progress Bar", True) & """/><br/>")
		items.Send("<div align=""center"" id=""Percentage""></div></p></td></tr></table>")
		items.Send("<div id=""SentTo""></div>")
		'Find attachment
		If component.Request("FileName", True) <> "" Then
			' Path.GetFileName keeps only the last segment of the posted name, e.g.
			' "uploads/report.pdf" becomes "report.pdf", which is appended to the AttachmentDir
			' path.
			FileName = component.GetDirValue("AttachmentDir", False) & System.IO.Path.GetFileName(component.Request("FileName", True))
		End If

		' Each branch builds a query that returns EmailAddress and UserID for the chosen audience,
		' and the same PortalID condition is added whenever SendPortal is not "All".
		Select Case component.Request("LetterID", True)
			Case "ALLNEWSLETTERS"
				SQL1 = "SELECT DISTINCT EmailAddress,UserID FROM NewslettersUsers WHERE EmailAddress <> ''" & CStr(IIf(component.Request("SendPortal", True) <> "All", " AND PortalID='" & component.FixWord(component.Request("SendPortal", True)) & "'", ""))
			Case "ALLMEMBERS"
				SQL1 = "SELECT DISTINCT EmailAddress,UserID FROM Members WHERE EmailAddress <> '' AND Active='1' AND Deleted='0'" & CStr(IIf(component.Request("SendPortal", True) <> "All", " AND PortalID='" & component.FixWord(component.Request("SendPortal", True)) & "'", ""))
			Case "ALLPAID"
				SQL1 = "SELECT DISTINCT M.EmailAddress,M.UserID FROM Members AS M,Invoices AS INV WHERE M.UserID=INV.UserID AND INV.inCart='0' AND INV.OrderStatus <> '0' AND M.EmailAddress <> '' AND M.Active='1' AND M.Deleted='0'" & CStr(IIf(component.Request("SendPortal", True) <> "All", " AND M.PortalID='" & component.FixWord(component.Request("SendPortal", True)) & "'", ""))
			Case "ALLNONCUST"
				' Non-customers are active, undeleted members with no Invoices row at all, whereas
				' ALLPAID requires an invoice that is out of the cart and has a nonzero
				' OrderStatus.
				SQL1 = "SELECT DISTINCT M.EmailAddress,M.UserID FROM Members AS M WHERE M.UserID NOT IN (SELECT UserID FROM Invoices WHERE UserID=M.UserID) AND M.EmailAddress <> '' AND M.Active='1' AND M.Deleted='0'" & CStr(IIf(component.Request("SendPortal", True) <> "All", " AND M.PortalID='" & component.FixWord(component.Request("SendPortal", True)) & "'", ""))
			Case Else
				' Values not matched above are taken by their four-character prefix; a value with
				' neither prefix leaves SQL1 empty.
				Select Case Left(component.Request("LetterID", True), 4)
					Case "LTR:"
						SQL1 = "SELECT DISTINCT EmailAddress,UserID FROM NewslettersUsers WHERE EmailAddress <> '' AND LetterID='" & component.FixWord(Replace(component.Request("LetterID", True), "LTR:", "")) & "'" & CStr(IIf(component.Request("SendPortal", True) <> "All", " AND PortalID='" & component.FixWord(component.Request("SendPortal", True)) & "'", ""))
					Case "GRP:"
						SQL1 = "SELECT DISTINCT M.EmailAddress,M.UserID FROM GroupListsUsers AS GU,Members AS M WHERE GU.UserID=M.UserID AND GU.ListID='" & component.FixWord(Replace(component.Request("LetterID", True), "GRP:", "")) & "' AND M.EmailAddress <> '' AND M.Active='1' AND M.Deleted='0'" & CStr(IIf(component.Request("SendPortal", True) <> "All", " AND M.PortalID='" & component.FixWord(component.Request("SendPortal", True)) & "'", ""))
				End Select
		End Select

		db = New DataSet
		db2 = New DataSet
		db = control.ExecuteSQL(1, SQL1)
		' Counter is the total row count, including rows later skipped for a repeated address or a
		' missing key, so the percentage may stay below 100 until the final update forces it.
		Counter = db.Tables(0).Rows.Count
		For Each dbRow As DataRow In db.Tables(0).Rows
			' The address is compared only with the previous row's, so a repeated address is
			' skipped only when its rows come one after another.
			If CheckEmailAddress <> component.openNull(dbRow("EmailAddress"), False) Then
				Authenticate = False
				If component.Request("SendToKey", True) <> "" Then
					' With a key chosen, the member's comma-separated AccessKeys must contain it;
					' Val is used on both sides, so with AccessKeys "2, 5,7" a SendToKey of "5"
					' matches.
					SQL1 = "SELECT AccessKeys FROM Members WHERE UserID='" & component.openNull(dbRow("UserID"), True) & "' AND Deleted='0'" & CStr(IIf(component.Request("SendPortal", True) <> "All", " AND PortalID='" & component.FixWord(component.Request("SendPortal", True)) & "'", ""))
					db2 = control.ExecuteSQL(1, SQL1)
					If db2.Tables(0).Rows.Count > 0 Then
						KeyArray = Split(component.openNull(db2.Tables(0).Rows(0)("AccessKeys"), False), ",")
						For keyIndex As Integer = 0 To UBound(KeyArray)
							If Val(component.Request("SendToKey", True)) = Val(KeyArray(keyIndex)) Then
								Authenticate = True
								Exit For
							End If
						Next
					End If
					db2.Dispose()
				Else
					' No key chosen means every recipient returned by the audience query is
					' mailed.
					Authenticate = True
				End If
				If Authenticate = True Then
					' Function placeholders are expanded first; the unsubscribe link is appended
					' next, and Replace_Fields then fills member fields for this UserID only in
					' the copy being sent.
					EmailBody = EmailReplace.Replace_Functions(component.Request("NewsletBody", True), GetModuleID, HttpContext.Current.Request.ServerVariables("SERVER_NAME"), "", False)
					' The unsubscribe link points at the current host with the recipient's
					' URL-encoded address, and it uses the configured NewsletRemoveText when one
					' is set.
					EmailBody = EmailBody & "<br/><br/><center>" & component.insHref("http://" & HttpContext.Current.Request.Url.Host & "/default.aspx?DoAction=NewsletterRemove&EmailAddress=" & clsEncoding.UrlEncode(component.openNull(dbRow("EmailAddress"), False)), CStr(IIf(RemoveText <> "", RemoveText, component.LangText("Click here to unsubscribe to our newsletters.", True))), "_blank", False, "", "", "", "", "", True, "") & "</center>"

					component.Send_Email(component.openNull(dbRow("EmailAddress"), False), FromEmail, FromEmail, component.Request("Subject", True), EmailReplace.Replace_Fields(EmailBody, component.openNull(dbRow("UserID"), False), "", False), FileName)
					' Each script block is sent as the loop runs, so the browser can update the
					' SentTo, Percentage and ProgressBar elements written above while sending
					' continues.
					items.Send("<script type=""text/javascript"" language=""JavaScript"">document.getElementById('SentTo').innerHTML='" & component.LangText("Adding", True) & " " & component.openNull(dbRow("EmailAddress"), False) & "'</script>")
					' Right(ctr, 1) looks at the last digit of the counter, so the percentage is
					' updated at ctr 0, 10, 20 and so on; with Counter 250 and ctr 40 it shows 16%
					' and a 32-pixel bar, since the width is double the percentage and reaches
					' 200.
					If Val(Right(ctr, 1)) = 0 Then
						items.Send("<script type=""text/javascript"" language=""JavaScript"">document.getElementById('Percentage').innerHTML='" & CInt(ctr / Counter * 100) & "%'</script>")
						items.Send("<script type=""text/javascript"" language=""JavaScript"">document.getElementById('ProgressBar').style.width='" & CInt(ctr / Counter * 100) * 2 & "'</script>")
					End If
					ctr = ctr + 1
				End If
			End If

			' The address is recorded even for skipped rows, so the next row is compared with this
			' one.
			CheckEmailAddress = component.openNull(dbRow("EmailAddress"), False)
		Next
		db.Dispose()
		db = Nothing

		items.Send("<script type=""text/javascript"" language=""JavaScript"">document.getElementById('Percentage').innerHTML='100%'</script>")
		items.Send("<script type=""text/javascript"" language=""JavaScript"">document.getElementById('ProgressBar').style.width='200'</script>")
		items.Send("<script type=""text/javascript"" language=""JavaScript"">document.getElementById('SentTo').innerHTML='" & component.LangText("~~" & ctr & "~~ newsletters sent successful", True) & "'</script>")

		' One new SentID is shared by the NewslettersSent row and the upload record, which lets
		' ADM_Newsletters_View find the attachment again.
		NewsletterSentID = modIdentity.GetIdentity()
		' Only "LTR:" is removed before storing, so single-newsletter sends are filed under the
		' bare LetterID, while group and audience sends keep their "GRP:" or keyword value.
		control.ExecuteSQL(0, "INSERT INTO NewslettersSent (SentID, LetterID, AccessKey, EmailSubject, EmailBody, DateSent) VALUES('" & component.FixWord(NewsletterSentID) & "','" & component.FixWord(Replace(component.Request("LetterID", True), "LTR:", "")) & "', '" & component.FixWord(component.Request("SendToKey", True)) & "', '" & component.FixWord(component.Request("Subject", True)) & "', '" & component.FixWord(component.Request("NewsletBody", True)) & "', '" & Now & "')")
		component.Upload_Save_Record(GetModuleID, NewsletterSentID, "AttachmentDir", "", "", "", "")
		ADM_Newsletters_Send_Email = items.HTMLsource
	End Function

	'******** Remove ID ********************************************
	Sub ADM_Newsletters_Delete()
		Dim user As String()
		user = Nothing
		' The IDs come from the checkbox list as a comma-separated string; when nothing is ticked,
		' Split returns one empty element, so a single DELETE runs with an empty LetterID.
		user = Split(component.Request("LetterID", True), ",")
		For i As Integer = 0 To UBound(user)
			control.ExecuteSQL(0, "DELETE FROM Newsletters WHERE LetterID='" & component.FixWord(user(i)) & "'")
		Next
	End Sub

	'******** Remove NewsletterUsers ID ********************************************
	Sub ADM_Newsletters_Users_Delete()
		Dim user As String()
		user = Nothing
		' UserID here carries the NUserID values from the members tab of ADM_Newsletters_Modify,
		' so each DELETE removes one subscription row.
		user = Split(component.Request("UserID", True), ",")
		For i As Integer = 0 To UBound(user)
			control.ExecuteSQL(0, "DELETE FROM NewslettersUsers WHERE NUserID='" & component.FixWord(user(i)) & "'")
		Next
	End Sub

End Class
