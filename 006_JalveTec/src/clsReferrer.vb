Imports System.Web
''' <summary>
''' Runs a refer-a-friend page: it shows the referral form, sends invitation emails and counts
''' visits that come back through the emailed links. USR_Refer_Send records each new recipient in
''' ReferralAddresses with Visited '0' and makes sure the sender has a ReferralStats row. It then
''' mails each recipient a link carrying ReferralFrom and ReferralTo. When that link is opened,
''' USR_Refer_Main matches the pair, adds one to the sender's Visitors count and marks the address
''' visited. USR_Refer_Stats and the optional top-ten table in USR_Refer_Main read the same
''' ReferralStats rows. Errors in Send reach Main as DoAction values through redirects back to
''' referrer.aspx.
''' </summary>
Public Class clsReferrer

	''' <summary>
	''' Database helper for every query here; ExecuteSQL is called with 1 where its DataSet is read
	''' and with 0 where the result is ignored.
	''' </summary>
	Dim control As New clsDBOpen
	''' <summary>
	''' Shared helper for request values, setup lookups, form and table markup, activity logging and
	''' email.
	''' </summary>
	Dim component As New clsFunctions
	''' <summary>
	''' Module id passed to Setup, Activity_Write and startTable2, so every setting and log entry
	''' read or written here is keyed to it.
	''' </summary>
	Const GetModuleID As Long = 43

	Public Function USR_Refer_Main() As String
		'***********************************************************************
		'* NAME:				USR_Refer_Main
		'* DESCRIPTION:	Main method that shows the referral form, the stats lookup and the top referrals.
		'***********************************************************************
		Dim strOutput As New StringBlock
		Dim intVisitors As Integer = 0
		Dim intCounter As Integer = 0

		Dim dsReferrals As New DataSet
		Dim dsVisitors As New DataSet
		Dim drReferrals As DataRow

		' A visit that arrives through an emailed link is handled first: ReferralFrom and
		' ReferralTo come from the URL that USR_Refer_Send builds.
		If component.Request("ReferralFrom") <> "" Then
			dsReferrals = control.ExecuteSQL(1, "SELECT * FROM ReferralAddresses WHERE ToEmailAddress=@p0 AND FromEmailAddress=@p1", component.Request("ReferralTo"), component.Request("ReferralFrom"))
			' Counts only when the exact sender and recipient pair exists and is not yet visited,
			' so each emailed address can add at most one visitor.
			If dsReferrals.Tables(0).Rows.Count > 0 AndAlso Not component.openBoolean(dsReferrals.Tables(0).Rows(0)("Visited")) Then
				dsVisitors = New DataSet
				dsVisitors = control.ExecuteSQL(1, "SELECT * FROM ReferralStats WHERE FromEmailAddress='" & component.FixWord(component.Request("ReferralFrom")) & "'")
				If dsVisitors.Tables(0).Rows.Count > 0 Then
					intVisitors = CInt(component.openNull(dsVisitors.Tables(0).Rows(0)("Visitors"), False)) + 1
					control.ExecuteSQL(0, "UPDATE ReferralStats SET Visitors='" & intVisitors & "' WHERE FromEmailAddress='" & component.FixWord(component.Request("ReferralFrom")) & "'")
					control.ExecuteSQL(0, "UPDATE ReferralAddresses SET Visited='1' Where ToEmailAddress='" & component.FixWord(component.Request("ReferralTo")) & "'")
				End If
				dsVisitors.Dispose()
			End If
			dsReferrals.Dispose()
			' Whether or not a visit was counted, the visitor is sent on to the site's home domain
			' instead of seeing the form.
			component.Redirect(component.GetSiteDomain)
		End If

		' NoEmail is the redirect target USR_Refer_Send uses when no sender address was posted.
		If component.Request("DoAction") = "NoEmail" Then
			strOutput.Send("<p class=""errorMsg"">" & component.LangText("You must enter an email address in both fields listed below.") & "</p>")
		End If
		' Exists comes from USR_Refer_Send when a recipient is already in ReferralAddresses, and
		' the clashing address comes back in the Address parameter, encoded here before display.
		If component.Request("DoAction") = "Exists" Then
			strOutput.Send("<p class=""errorMsg"">" & component.LangText("Someone has already sent an email to") & " " & clsEncoding.HTMLEncode(component.Request("Address")) & "</p>")
		End If
		strOutput.Send(component.Verify_Form("frmReferral", "FromEmailAddress", "Your Email Address", "Email", "START"))
		strOutput.Send(component.Verify_Form("frmReferral", "ToEmailAddress1", "Email Address 1", "Email", "END"))

		strOutput.Send(component.startFieldset("referrer.aspx?DoAction=Send", "Refer a Friend", "Referral"))
		' Passes the page the user came from without its print-view flag, for example
		' "page.aspx?id=3&view=Print" becomes "page.aspx?id=3".
		strOutput.Send(component.insHidden("URL", Replace(Replace(component.Request("URL"), "?view=Print", ""), "&view=Print", "")))
		strOutput.Send(component.makeLabel("Your Email Address", True))
		' The sender field is prefilled with the logged-in user's address from GetUserInformation.
		strOutput.Send(component.insTextbox("FromEmailAddress", "250", "100", component.GetUserInformation("EmailAddress")) & "<br/>")
		strOutput.Send(component.makeLabel("Email Address 1", True))
		strOutput.Send(component.insTextbox("ToEmailAddress1", "250", "100") & "<br/>")
		strOutput.Send(component.makeLabel("Email Address 2"))
		strOutput.Send(component.insTextbox("ToEmailAddress2", "250", "100") & "<br/>")
		strOutput.Send(component.makeLabel("Email Address 3"))
		strOutput.Send(component.insTextbox("ToEmailAddress3", "250", "100") & "<br/>")
		strOutput.Send(component.makeLabel("Email Address 4"))
		strOutput.Send(component.insTextbox("ToEmailAddress4", "250", "100") & "<br/>")
		strOutput.Send(component.makeLabel("Email Address 5"))
		strOutput.Send(component.insTextbox("ToEmailAddress5", "250", "100") & "<br/>")
		strOutput.Send("<div class=""fieldsetButton"">" & component.InsButton("Send Email", "javascript:Verify()") & "</div>")
		strOutput.Send(component.endFieldset)

		' The stats lookup posts LookupEmail with DoAction=Stats, and USR_Refer_Stats reads that
		' value.
		If component.Setup(GetModuleID, "ReferDisplayStats") = "Yes" Then
			strOutput.Send(component.startFieldset("referrer.aspx?DoAction=Stats", "Lookup Your Stats", "Stats"))
			strOutput.Send(component.makeLabel("Your Email Address", False, True, False, False, "", "YEmailAddress"))
			strOutput.Send(component.insTextbox("LookupEmail", "250", "100") & "<br/>")
			strOutput.Send("<div class=""fieldsetButton"">" & component.InsButton("Lookup", "javascript:document.frmStats.submit()") & "</div>")
			strOutput.Send(component.endFieldset)
		End If

		If component.Setup(GetModuleID, "ReferDisplayTop") = "Yes" Then
			' Takes the ten senders with the highest Visitors values, highest first.
			dsReferrals = control.ExecuteSQL(1, "SELECT TOP 10 * FROM ReferralStats ORDER BY Visitors DESC")
			If dsReferrals.Tables(0).Rows.Count > 0 Then
				strOutput.Send(component.startTable2(GETMODULEID, "Table", "300", "center"))
				strOutput.Send(component.drawTitleBar("Top 10 Referrals", "2", , True))
				strOutput.Send(component.startRow)
				strOutput.Send(component.drawColumn(1, 0, "Email Address", True, , , , "", , , , , "", "", ""))
				strOutput.Send(component.drawColumn(2, 0, "Visitors", True, , , , "", , , , , "", "", ""))
				strOutput.Send(component.endRow)
				If dsReferrals.Tables(0).Rows.Count > 0 Then
					For Each drReferrals In dsReferrals.Tables(0).Rows
						' The header row is drawn with row index 0 and data rows with 1 to 10, so
						' drawColumn can tell the header from the data rows.
						intCounter = intCounter + 1
						strOutput.Send(component.startRow)
						strOutput.Send(component.drawColumn(1, intCounter, clsEncoding.HTMLEncode(component.openNull(drReferrals("FromEmailAddress"), False)), False, , , , "", , , , , "", "", ""))
						strOutput.Send(component.drawColumn(2, intCounter, component.openNull(drReferrals("Visitors"), False), False, , , , "", , , , , "", "", ""))
						strOutput.Send(component.endRow)
					Next
				End If
				strOutput.Send(component.endTable)
			End If
			dsReferrals.Dispose()
		End If

		Return strOutput.HTMLsource
	End Function


	Public Function USR_Refer_Send() As String
		'***********************************************************************
		'* NAME:				USR_Refer_Send
		'* DESCRIPTION:	Method to send emails and store stats.
		'***********************************************************************
		Dim strOutput As New StringBlock
		Dim strMessage As String = ""
		Dim strSubject As String = ""
		Dim strBody As String = ""
		Dim strFromEmailAddress As String = ""
		Dim strToEmailAddress1 As String
		Dim strToEmailAddress2 As String
		Dim strToEmailAddress3 As String
		Dim strToEmailAddress4 As String
		Dim strToEmailAddress5 As String

		Dim dsReferrals As New DataSet
		Dim drReferrals As DataRow
		Dim blnOnceOnly As Boolean = False

		' Loads every stored recipient and compares each with all five posted fields. A field
		' redirects to Exists only when it equals a stored address exactly and neither value is
		' blank. A new address typed into two fields is not caught here, because it has no stored
		' row yet.
		dsReferrals = control.ExecuteSQL(1, "SELECT ToEmailAddress FROM ReferralAddresses WHERE ToEmailAddress IS NOT NULL ORDER BY ToEmailAddress")
		For Each drReferrals In dsReferrals.Tables(0).Rows
			If component.Request("ToEmailAddress1") = component.openNull(drReferrals("ToEmailAddress"), False) And Trim(component.openNull(drReferrals("ToEmailAddress"), False)) <> "" And Trim(component.Request("ToEmailAddress1")) <> "" Then
				component.Redirect("referrer.aspx?DoAction=Exists&Address=" & clsEncoding.UrlEncode(component.Request("ToEmailAddress1")))
			End If
			If component.Request("ToEmailAddress2") = component.openNull(drReferrals("ToEmailAddress"), False) And Trim(component.openNull(drReferrals("ToEmailAddress"), False)) <> "" And Trim(component.Request("ToEmailAddress2")) <> "" Then
				component.Redirect("referrer.aspx?DoAction=Exists&Address=" & clsEncoding.UrlEncode(component.Request("ToEmailAddress2")))
			End If
			If component.Request("ToEmailAddress3") = component.openNull(drReferrals("ToEmailAddress"), False) And Trim(component.openNull(drReferrals("ToEmailAddress"), False)) <> "" And Trim(component.Request("ToEmailAddress3")) <> "" Then
				component.Redirect("referrer.aspx?DoAction=Exists&Address=" & clsEncoding.UrlEncode(component.Request("ToEmailAddress3")))
			End If
			If component.Request("ToEmailAddress4") = component.openNull(drReferrals("ToEmailAddress"), False) And Trim(component.openNull(drReferrals("ToEmailAddress"), False)) <> "" And Trim(component.Request("ToEmailAddress4")) <> "" Then
				component.Redirect("referrer.aspx?DoAction=Exists&Address=" & clsEncoding.UrlEncode(component.Request("ToEmailAddress4")))
			End If
			If component.Request("ToEmailAddress5") = component.openNull(drReferrals("ToEmailAddress"), False) And Trim(component.openNull(drReferrals("ToEmailAddress"), False)) <> "" And Trim(component.Request("ToEmailAddress5")) <> "" Then
				component.Redirect("referrer.aspx?DoAction=Exists&Address=" & clsEncoding.UrlEncode(component.Request("ToEmailAddress5")))
			End If
		Next
		dsReferrals.Dispose()
		' A sender address is required on the server; without one the request goes back to the
		' form with DoAction=NoEmail. No recipient field is required here.
		If component.Request("FromEmailAddress") <> "" Then

			'-------------------------------------------------------------
			' Add email address to ReferralAddresses, for visitor tracking
			'-------------------------------------------------------------
			If component.Request("ToEmailAddress1") <> "" Then
				' Each filled recipient field gets its own activity entry and its own
				' ReferralAddresses row with Visited '0'. USR_Refer_Main later looks for that row
				' when the link is opened.
				strMessage = component.LangText("[[Username]] has referred someone to your web site") & vbNewLine
				strMessage = strMessage & component.LangText("Email Address: ~~" & component.Request("ToEmailAddress1") & "~~") & vbNewLine
				Call component.Activity_Write("REFERAFRIEND", strMessage, GetModuleID)
				control.ExecuteSQL(0, "INSERT INTO ReferralAddresses (FromEmailAddress, ToEmailAddress, Visited) VALUES('" & component.FixWord(component.Request("FromEmailAddress")) & "', '" & component.FixWord(component.Request("ToEmailAddress1")) & "', '0')")
			End If

			If component.Request("ToEmailAddress2") <> "" Then
				strMessage = component.LangText("[[Username]] has referred someone to your web site") & vbNewLine
				strMessage = strMessage & component.LangText("Email Address: ~~" & component.Request("ToEmailAddress2") & "~~") & vbNewLine
				Call component.Activity_Write("REFERAFRIEND", strMessage, GetModuleID)
				control.ExecuteSQL(0, "INSERT INTO ReferralAddresses (FromEmailAddress, ToEmailAddress, Visited) VALUES('" & component.FixWord(component.Request("FromEmailAddress")) & "', '" & component.FixWord(component.Request("ToEmailAddress2")) & "', '0')")
			End If

			If component.Request("ToEmailAddress3") <> "" Then
				strMessage = component.LangText("[[Username]] has referred someone to your web site") & vbNewLine
				strMessage = strMessage & component.LangText("Email Address: ~~" & component.Request("ToEmailAddress3") & "~~") & vbNewLine
				Call component.Activity_Write("REFERAFRIEND", strMessage, GetModuleID)
				control.ExecuteSQL(0, "INSERT INTO ReferralAddresses (FromEmailAddress, ToEmailAddress, Visited) VALUES('" & component.FixWord(component.Request("FromEmailAddress")) & "', '" & component.FixWord(component.Request("ToEmailAddress3")) & "', '0')")
			End If

			If component.Request("ToEmailAddress4") <> "" Then
				strMessage = component.LangText("[[Username]] has referred someone to your web site") & vbNewLine
				strMessage = strMessage & component.LangText("Email Address: ~~" & component.Request("ToEmailAddress4") & "~~") & vbNewLine
				Call component.Activity_Write("REFERAFRIEND", strMessage, GetModuleID)
				control.ExecuteSQL(0, "INSERT INTO ReferralAddresses (FromEmailAddress, ToEmailAddress, Visited) VALUES('" & component.FixWord(component.Request("FromEmailAddress")) & "', '" & component.FixWord(component.Request("ToEmailAddress4")) & "', '0')")
			End If

			If component.Request("ToEmailAddress5") <> "" Then
				strMessage = component.LangText("[[Username]] has referred someone to your web site") & vbNewLine
				strMessage = strMessage & component.LangText("Email Address: ~~" & component.Request("ToEmailAddress5") & "~~") & vbNewLine
				Call component.Activity_Write("REFERAFRIEND", strMessage, GetModuleID)
				control.ExecuteSQL(0, "INSERT INTO ReferralAddresses (FromEmailAddress, ToEmailAddress, Visited) VALUES('" & component.FixWord(component.Request("FromEmailAddress")) & "', '" & component.FixWord(component.Request("ToEmailAddress5")) & "', '0')")
			End If

			' The loop only sets the flag when a stats row exists for the sender. The insert below
			' then adds one with Visitors '0', so there is a row for USR_Refer_Main to increment
			' when a recipient clicks through.
			dsReferrals = control.ExecuteSQL(1, "SELECT * FROM ReferralStats WHERE FromEmailAddress='" & component.FixWord(component.Request("FromEmailAddress")) & "' ORDER BY FromEmailAddress")
			For Each drReferrals In dsReferrals.Tables(0).Rows
				blnOnceOnly = True
			Next
			dsReferrals.Dispose()
			If blnOnceOnly = False Then
				control.ExecuteSQL(0, "INSERT INTO ReferralStats (FromEmailAddress, Visitors) VALUES('" & component.FixWord(component.Request("FromEmailAddress")) & "', '0')")
			End If

			strFromEmailAddress = component.Request("FromEmailAddress")
			' The subject is read once and shared by all emails. The body is rebuilt for each
			' recipient because its link carries that recipient's address.
			strSubject = component.Setup(GetModuleID, "ReferEmailSubject")
			If component.Request("ToEmailAddress1") <> "" Then
				strToEmailAddress1 = component.Request("ToEmailAddress1")
				' The link holds the URL-encoded sender and recipient, which USR_Refer_Main reads
				' back as ReferralFrom and ReferralTo. The email passes the recipient, an
				' AdminEmailAddress setup value read under module 991, and the sender's address.
				strBody = component.Setup(GetModuleID, "ReferEmailBody") & "<p align=""center""><b>" & component.insHref(component.GetSiteDomain & "referrer.aspx?ReferralFrom=" & clsEncoding.UrlEncode(component.Request("FromEmailAddress")) & "&ReferralTo=" & clsEncoding.UrlEncode(component.Request("ToEmailAddress1")), "Visit Website", "_blank", True) & "</b></p>"
				component.Send_Email(strToEmailAddress1, component.Setup(991, "AdminEmailAddress"), strFromEmailAddress, strSubject, strBody)
			End If

			If component.Request("ToEmailAddress2") <> "" Then
				strToEmailAddress2 = component.Request("ToEmailAddress2")
				strBody = component.Setup(GetModuleID, "ReferEmailBody") & "<p align=""center""><b>" & component.insHref(component.GetSiteDomain & "referrer.aspx?ReferralFrom=" & clsEncoding.UrlEncode(component.Request("FromEmailAddress")) & "&ReferralTo=" & clsEncoding.UrlEncode(component.Request("ToEmailAddress2")), "Visit Website", "_blank", True) & "</b></p>"
				component.Send_Email(strToEmailAddress2, component.Setup(991, "AdminEmailAddress"), strFromEmailAddress, strSubject, strBody)
			End If

			If component.Request("ToEmailAddress3") <> "" Then
				strToEmailAddress3 = component.Request("ToEmailAddress3")
				strBody = component.Setup(GetModuleID, "ReferEmailBody") & "<p align=""center""><b>" & component.insHref(component.GetSiteDomain & "referrer.aspx?ReferralFrom=" & clsEncoding.UrlEncode(component.Request("FromEmailAddress")) & "&ReferralTo=" & clsEncoding.UrlEncode(component.Request("ToEmailAddress3")), "Visit Website", "_blank", True) & "</b></p>"
				component.Send_Email(strToEmailAddress3, component.Setup(991, "AdminEmailAddress"), strFromEmailAddress, strSubject, strBody)
			End If

			If component.Request("ToEmailAddress4") <> "" Then
				strToEmailAddress4 = component.Request("ToEmailAddress4")
				strBody = component.Setup(GetModuleID, "ReferEmailBody") & "<p align=""center""><b>" & component.insHref(component.GetSiteDomain & "referrer.aspx?ReferralFrom=" & clsEncoding.UrlEncode(component.Request("FromEmailAddress")) & "&ReferralTo=" & clsEncoding.UrlEncode(component.Request("ToEmailAddress4")), "Visit Website", "_blank", True) & "</b></p>"
				component.Send_Email(strToEmailAddress4, component.Setup(991, "AdminEmailAddress"), strFromEmailAddress, strSubject, strBody)
			End If

			If component.Request("ToEmailAddress5") <> "" Then
				strToEmailAddress5 = component.Request("ToEmailAddress5")
				strBody = component.Setup(GetModuleID, "ReferEmailBody") & "<p align=""center""><b>" & component.insHref(component.GetSiteDomain & "referrer.aspx?ReferralFrom=" & clsEncoding.UrlEncode(component.Request("FromEmailAddress")) & "&ReferralTo=" & clsEncoding.UrlEncode(component.Request("ToEmailAddress5")), "Visit Website", "_blank", True) & "</b></p>"
				component.Send_Email(strToEmailAddress5, component.Setup(991, "AdminEmailAddress"), strFromEmailAddress, strSubject, strBody)
			End If
			' The thank-you message appears once a sender address is given, even if every
			' recipient field was blank and no email was sent.
			strOutput.Send("<p class=""successMsg"">" & component.LangText("Thank you for referring people to our website.") & "</p>")
		Else
			' With no sender address nothing is inserted or mailed before this redirect.
			component.Redirect("referrer.aspx?DoAction=NoEmail")
		End If

		Return strOutput.HTMLsource
	End Function


	Public Function USR_Refer_Stats() As String
		'****************************************************
		'* Nodule:			REFERRER.ASPX
		'* Description:		Displays sent to stats for the person specified.
		'****************************************************
		Dim strOutput As New StringBlock

		Dim dsStats As New DataSet
		Dim drStats As DataRow
		' Looks up stats rows whose sender equals the posted LookupEmail exactly.
		dsStats = control.ExecuteSQL(1, "SELECT * FROM ReferralStats WHERE FromEmailAddress='" & component.FixWord(component.Request("LookupEmail")) & "' ORDER BY FromEmailAddress")
		' No matching row gives an error message and a link back to the form instead of an empty
		' table.
		If dsStats.Tables(0).Rows.Count = 0 Then
			strOutput.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no statistics found with the email address you have provided.") & "</p>")
			strOutput.Send("<p>" & component.insHref("referrer.aspx", "Go Back") & "</p>")
		Else
			strOutput.Send("<table width=""300"" align=""center"" class=""Table"">")
			strOutput.Send("<tr class=""TableHeader"">")
			strOutput.Send("<td align=""center"" colspan=""2""><b>" & component.LangText("Lookup Your Stats") & "</b></td>")
			strOutput.Send("</tr><tr class=""TableHeader"">")
			strOutput.Send("<td><b>" & component.LangText("Email Address") & "</b></td>")
			strOutput.Send("<td align=""center""><b>" & component.LangText("Visitors") & "</b></td>")
			strOutput.Send("</tr>")
			For Each drStats In dsStats.Tables(0).Rows
				strOutput.Send("<tr class=""TableBody1"">")
				' The address is HTML-encoded before output; the Visitors value on the next line
				' is written as stored.
				strOutput.Send("<td>" & clsEncoding.HTMLEncode(component.openNull(drStats("FromEmailAddress"), False)) & "</td>")
				strOutput.Send("<td align=""center"">" & component.openNull(drStats("Visitors"), False) & "</td>")
				strOutput.Send("</tr>")
			Next
			strOutput.Send("</table>")
		End If
		dsStats.Dispose()
		Return strOutput.HTMLsource
	End Function

End Class
