''' <summary>
''' Shows or saves a rating for one item of some module. It first works out the module and item from
''' the request, in this order: BusinessID (20), ArticleID (35), FileID (10), FAQID (9), else
''' ModuleID with UniqueID. A "SaveRating" post stores the rating and redirects to the item's page
''' for the known modules. Otherwise it shows either an already-rated notice or a form that posts
''' back here with hidden fields, so the same resolution runs again on submit. The module number
''' lives in a field that the main method overwrites.
''' </summary>
Public Class clsRating
	Dim control As New clsDBOpen
	Dim component As New clsFunctions
	Private GetModuleID As Long = 0

	Public Function USR_Rating_Main() As String
		Dim Message As New StringBlock
		Dim ReferID As String = ""
		' This runs before the module is resolved, so it always receives the field's starting
		' value of 0.
		component.Points_Check_Redirect(GetModuleID, "PostRateList")
		If component.Request("BusinessID", True) <> "" Then
			GetModuleID = 20
			ReferID = component.Request("BusinessID", True)
		ElseIf component.Request("ArticleID", True) <> "" Then
			GetModuleID = 35
			ReferID = component.Request("ArticleID", True)
		ElseIf component.Request("FileID", True) <> "" Then
			GetModuleID = 10
			ReferID = component.Request("FileID", True)
		ElseIf component.Request("FAQID", True) <> "" Then
			GetModuleID = 9
			ReferID = component.Request("FAQID", True)
		Else
			' Val reads leading digits and yields 0 for non-numeric text, e.g. "12x" gives 12 and
			' "abc" gives 0.
			GetModuleID = CLng(Val(component.Request("ModuleID", True)))
			ReferID = component.Request("UniqueID", True)
		End If
		
		If component.Request("DoAction", True) = "SaveRating" Then
			component.Rating_Save(GetModuleID, ReferID)
			' Module IDs other than 7, 9, 10, 20 and 35 get no redirect and carry on to the rating
			' check below.
			Select Case GetModuleID
				Case 7
					component.Redirect("userpages.aspx")
				Case 9			'FAQ
					component.Redirect("faq.aspx?DoAction=Display&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&FAQID=" & clsEncoding.UrlEncode(ReferID))
				Case 10			'LIBRARY
					' Show holds the DoAction of the page that opened the form. When it is set,
					' e.g. Show="Display" and FileID=4, "&DoAction=Display&FileID=4" is appended.
					' When it is empty, only the category listing is requested.
					component.Redirect("library.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & IIf(component.Request("Show", True) <> "", "&DoAction=" & clsEncoding.UrlEncode(component.Request("Show", True)) & "&FileID=" & clsEncoding.UrlEncode(component.Request("FileID", True)), ""))
				Case 20			'BUSINESSES
					component.Redirect("businesses.aspx?DoAction=Display&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&BusinessID=" & clsEncoding.UrlEncode(ReferID))
				Case 35			'ARTICLES
					component.Redirect("articles.aspx?DoAction=Display&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&ArticleID=" & clsEncoding.UrlEncode(ReferID))
			End Select
		End If
		If component.Rating_Check(GetModuleID, ReferID) Then
			Message.Send("<p class=""errorMsg"">" & component.LangText("You have already rated this resource", True) & "</p>")
			Message.Send("<p align=""center"">" & component.insHref("javascript:history.back(1)", "Go Back", "", True, "", "", "", "", "", True, "") & "</p>")
		Else
			Message.Send(component.startForm("rating.aspx?DoAction=SaveRating", "frmRating", "post", False, "", ""))
			' Only businesses and files post back their own ID field. Articles and FAQs are sent
			' as UniqueID plus ModuleID, so on submit they resolve through the ModuleID branch
			' with the same number.
			If GetModuleID = 20 Then
				Message.Send(component.insHidden("BusinessID", ReferID, ""))
			ElseIf GetModuleID = 10 Then
				Message.Send(component.insHidden("FileID", ReferID, ""))
				Message.Send(component.insHidden("Show", component.Request("DoAction", True), ""))
			Else
				Message.Send(component.insHidden("UniqueID", ReferID, ""))
				Message.Send(component.insHidden("ModuleID", CStr(GetModuleID), ""))
			End If
			' CatID and ListUnder are carried through the post so the redirects above can rebuild
			' the listing context.
			Message.Send(component.insHidden("CatID", component.Request("CatID", True), ""))
			Message.Send(component.insHidden("ListUnder", component.Request("ListUnder", True), ""))
			Message.Send("<table width=""290"" align=""center"">")
			Message.Send("<tr>")
			Message.Send("<td width=""190"" align=""right"">" & component.LangText("Your Rating", True) & "</td>")
			Message.Send("<td width=""50"">")
			Message.Send(component.Rating_Dropdown(""))
			Message.Send("</td>")
			' The script submits the form by the name frmRating given in startForm, so the two
			' must match.
			Message.Send("<td width=""50"">" & component.InsButton("Rate", "javascript:document.frmRating.submit()", "", "", "", "", "") & "</td>")
			Message.Send("</tr>")
			Message.Send("</table>")
			Message.Send(component.endForm)
		End If
		Return Message.HTMLsource
	End Function

End Class
