Imports System.Data
Imports System.Data.SqlClient
Public Class clsNews
	''' <summary>
	''' Database helper; every query in this class goes through its ExecuteSQL, which returns a
	''' DataSet when the first argument is 1.
	''' </summary>
	Private control As New clsDBOpen
	''' <summary>
	''' Shared helper for request values, setup values, language text, HTML building, filters and
	''' uploads; almost every output line is produced through it.
	''' </summary>
	Private component As New clsFunctions
	''' <summary>
	''' Module identifier passed to every Setup, filter, upload and table-styling call, so this
	''' class reads its own settings and files.
	''' </summary>
	Private Const GetModuleID As Long = 23
	
	'**********************************************************************************************************************************************
	'*	News Administration
	'**********************************************************************************************************************************************
	Public Function ADM_News_Manage() As String
		Dim sb As New StringBlock
		Dim x As Integer = 0, z As Integer = 0, y As Integer = 0, FirstRecord As Integer = 0, TotalRecords As Integer = 0, TotalPages As Integer = 0, LastRec As Integer = 0
		Dim Link As String = ""
		Dim Headline As String = ""
		Dim strWhere As String = ""
		Dim arrReady As New ArrayList
		Dim arrValues As New ArrayList
		
		' The returned text is appended straight after the PortalID condition, so it must continue
		' the WHERE clause or be empty.
		strWhere = component.Filter_Where_Clause(GetModuleID,False,"")
		
		sb.Send(component.Filter_Effect(GetModuleID))
		
		Dim drNews As New Data.DataSet()
		' Rows are ordered newest first, and the paging below indexes into this order.
		drNews = control.ExecuteSQL(1, "SELECT * FROM News WHERE PortalID='" & component.intPortalID & "'" & strWhere & " ORDER BY DatePosted DESC")

		If drNews.Tables(0).Rows.Count = 0 Then
			sb.Send("<p class=""errorMsg"">" & component.LangText("No news have been added.",True) & "</p>")
		Else
			sb.Send(component.startForm("/cwadmin/admnews.aspx?PortalID=" & component.intPortalID, "frmNews", "post",False,"",""))
			sb.Send(component.Filter_Inputs(GetModuleID))
			' Labels and action values are parallel lists, so each label must be added at the same
			' index as its value.
			arrReady.Add("Delete news") : arrValues.Add("DeleteNews")
			sb.Send(component.drawFilterTable(arrReady,arrValues,"frmNews",True,"DoAction"))
			sb.Send(component.startTable(GetModuleID))
			sb.Send(component.drawTitleBar("Manage News","4","",True,"",True))
			sb.Send(component.startRow(0,"",""))
			' The header checkbox passes its own checked state to boxcheck, which ticks or clears
			' the row boxes in the same form.
			sb.Send(component.drawColumn(1,0,component.insCheckbox("checkall","1","","", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""),True,"",0,"","","","",true,"","",""))
			sb.Send(component.drawColumn(2,0,"Date Posted",True,"",0,"","","","",true,"","",""))
			sb.Send(component.drawColumn(3,0,"Topic",True,"",0,"","","","",true,"","",""))
			sb.Send(component.drawColumn(4,0,"Headline",True,"",0,"","","","",true,"","",""))
			sb.Send(component.endRow())

			' A missing or non-numeric Page gives 0 through Val, which the check below treats as
			' page 1.
			z = Val(component.Request("Page",True))
			' One less than the records-per-page setting, because the loop below runs from
			' FirstRecord to LastRec inclusive.
			y = CInt(Val(component.Setup(992,"RecPerAPage"))) - 1

			TotalRecords = drNews.Tables(0).Rows.Count	'Get total number of records returned

			If y <> 0 Then TotalPages = TotalRecords / y	'Get total number of pages to be displayed

			If TotalRecords Mod 20 <> 0 Then
				TotalPages = TotalPages
			End If

			' For page z above 1 the first index is (z-1)*(y+1); with 10 per page (y=9), page 3
			' starts at row 20 and ends at row 29.
			If z <= 1 Then
				FirstRecord = 0
				z = 1
			Else
				FirstRecord = ((z * y) - y) + z - 1
			End If

			LastRec = FirstRecord + y

			' Clamps the last index only when it is past the total; when TotalRecords equals
			' LastRec the Exit For below stops the loop instead.
			If TotalRecords < LastRec Then LastRec = TotalRecords - 1  'Set the ending record number

			x = 1
			For i As Integer = FirstRecord To LastRec
				' Stops when the index reaches the row count, e.g. 29 rows on page 3 with y=9
				' leaves LastRec at 29, which would otherwise read past the last row.
				If drNews.Tables(0).Rows.Count = i Then Exit For
				' The header row used index 0, so data rows are numbered from 2 upward.
				x = x + 1
				' Every cell except the checkbox links to the edit screen for this item, carrying
				' the filter state and portal.
				Link = "admnews.aspx?DoAction=ModifyNews&NewsID=" & component.openNull(drNews.Tables(0).Rows(i).Item("NewsID"),False) & component.Filter_QueryString(GetModuleID,True) & "&PortalID=" & component.intPortalID
				' HTML is stripped before the length check, so the 255-character limit applies to
				' visible text only.
				Headline = component.RemoveHTML(component.openNull(drNews.Tables(0).Rows(i).Item("Headline"),False))
				If Len(Headline) > 255 Then
					Headline = Left(Headline, 255) & " ..."
				End If
				sb.Send(component.startRow(x,"",""))
				sb.Send(component.drawColumn(1,x,component.insCheckbox("NewsID",component.openNull(drNews.Tables(0).Rows(i).Item("NewsID"),False),"","",""),False,"",0,"","","","",true,"","",""))
				sb.Send(component.drawColumn(2,x,component.Format_Date(component.openNull(drNews.Tables(0).Rows(i).Item("DatePosted"),False),1,1),False,"",0,Link,"","","",True,"","",""))
				sb.Send(component.drawColumn(3,x,component.openNull(drNews.Tables(0).Rows(i).Item("Topic"),False),False,"",0,Link,"","","",True,"","",""))
				sb.Send(component.drawColumn(4,x,Headline,False,"",0,Link,"","","",True,"","",""))
				sb.Send(component.endRow())
			Next i
			sb.Send(component.endTable())
			sb.Send(component.endForm())
			
			' Paging receives y (per-page minus one) and the page number that was normalised to at
			' least 1.
			sb.Send(component.PageList(TotalRecords,y,z,"/cwadmin/admnews.aspx?DoAction=ManageNews&PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID,False) & "&",""))
			
		End If

		drNews.Dispose()

		Return sb.HTMLsource
	End Function

	''' <summary>
	''' Builds the add/edit form; an unknown or empty NewsID gives an Add form with today's date and
	''' a freshly generated ID, otherwise the stored values are loaded.
	''' </summary>
	Public Function ADM_News_Modify() As String
		Dim sb As New StringBlock
		Dim Heading As String = "", NewsID As String = "", DatePosted As String = "", DisplayType As String = "", ForwardURL As String = ""
		Dim PortalID As String = "", Story As String = ""
		Dim Topic As String = "", Headline As String = ""
		Dim intFileCount As Long = 0
		Dim drNews As New Data.DataSet()
		' FileCount is read from the count expression added beside News.* in this select.
		drNews = control.ExecuteSQL(1, "SELECT News.*," & component.Upload_SQL_Select_Count("News.NewsID",GetModuleID,"") & " FROM News WHERE NewsID='" & component.FixWord(component.Request("NewsID",True)) & "'")
		If drNews.Tables(0).Rows.Count = 0 Then
			Heading = "Add News"
			DatePosted = component.Format_Date(Today(), 1, 1)
			' The new ID goes into the hidden NewsID field, so the save and any uploads made
			' before saving use the same ID.
			NewsID = modIdentity.GetIdentity()
		Else
			Heading = "Edit News"
			NewsID = component.Request("NewsID",True)
			intFileCount = component.openNull(drNews.Tables(0).Rows(0).Item("FileCount"),False)
			Topic = component.openNull(drNews.Tables(0).Rows(0).Item("Topic"),False)
			Headline = component.openNull(drNews.Tables(0).Rows(0).Item("Headline"),False)
			Story = component.openNull(drNews.Tables(0).Rows(0).Item("Message"),False)
			PortalID = component.openNull(drNews.Tables(0).Rows(0).Item("PortalID"),False)
			DatePosted = component.Format_Date(component.openNull(drNews.Tables(0).Rows(0).Item("DatePosted"),False),1,1)
			DisplayType = component.openNull(drNews.Tables(0).Rows(0).Item("DisplayType"),False)
			' DisplayType is stored as option, "||", then URL; dropping 9 characters (the length
			' of "Forward||") leaves the URL, e.g. "Forward||abc" gives "abc".
			If Len(DisplayType) > 9 Then ForwardURL = Right(DisplayType, Len(DisplayType) - 9)
		End If
		drNews.Dispose()
		
		'Write script to show extra type of news display
		sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
		' Shows the forward URL box only while the Forward radio is the one clicked; any other
		' option hides it.
		sb.Send("function changeRadioOptions(objField)")
		sb.Send("{")
		sb.Send("if(objField.value == 'Forward'){")
		sb.Send("if(objField.checked == false){")
		sb.Send("document.getElementById('idForward').style.display='none';")
		sb.Send("}else{")
		sb.Send("document.getElementById('idForward').style.display='';")
		sb.Send("}}else{")
		sb.Send("document.getElementById('idForward').style.display='none';")
		sb.Send("}}")
		sb.Send("</script>")

		' The first call is marked START and the last END, so these three validation calls stay
		' together and in this order.
		sb.Send(component.Verify_Form("frmNews","Topic","Topic","String","START","","","Verify",False,"1",False,True))
		sb.Send(component.Verify_Form("frmNews","Headline","News Headline","WYSIWYG","","","","Verify",False,"1",False,True))
		sb.Send(component.Verify_Form("frmNews","Story","News Story","WYSIWYG","END","","","Verify",False,"2",False,True))
		sb.Send(component.startFieldset("/cwadmin/admnews.aspx?DoAction=SaveNews",Heading,"News",True,False,"",True,""))
		sb.Send(component.insHidden("NewsID",NewsID,""))
		sb.Send(component.Filter_Inputs(GetModuleID))
		sb.Send(component.makeLabel("Topic Name",True,True,False,False,"","",""))
		sb.Send(component.insTextbox("Topic","250","255",Topic,"Textbox","","","","","") & "<br/>")
		sb.Send(component.makeLabel("Date Posted",True,True,False,False,"","",""))
		sb.Send(component.insTextbox("DatePosted","80","10",DatePosted,"Textbox","","","","","") & "<br/>")
		sb.Send(component.makeLabel("Additional Options",False,True,False,False,"","",""))
		
		'Show the various news display options
		sb.Send("<div style=""margin-left:160px"">" & component.insRadio("Options","Parent",IIf(DisplayType="" Or Left(DisplayType,8)="Parent||"," checked=""checked""",""), " onclick=""changeRadioOptions(this)""") & " " & component.LangText("Parent Window (Default)",True) & "<br/>")
		sb.Send(component.insRadio("Options","NewWin",IIf(Left(DisplayType,8)="NewWin||"," checked=""checked""",""), " onclick=""changeRadioOptions(this)""") & " " & component.LangText("New Window",True) & "<br/>")
		sb.Send(component.insRadio("Options","NoLink",IIf(Left(DisplayType,8)="NoLink||"," checked=""checked""",""), " onclick=""changeRadioOptions(this)""") & " " & component.LangText("No Link to Story",True) & "<br/>")
		sb.Send(component.insRadio("Options","Forward",IIf(Left(DisplayType,9)="Forward||"," checked=""checked""",""), " onclick=""changeRadioOptions(this)""") & " " & component.LangText("Forward to URL",True) & "<br/>")
		' The URL box starts visible only when the stored option is Forward; afterwards the script
		' above toggles it.
		sb.Send("<span id=""idForward"" style=""display:" & IIf(Left(DisplayType,9)="Forward||","","none") & """>" & component.insTextbox("ForwardURL","250","120",ForwardURL,"Textbox","","","","","") & "<br/></span></div><br/>")

		' Without portals the current PortalID is still posted through a hidden field, so saving
		' keeps the stored value.
		If component.Setup(60,"PortalsEnable") = "Enable" Then
			sb.Send(component.makeLabel("List Under Portal",true,True,False,False,"","",""))
			sb.Send(component.insPortalSelect(PortalID,"",false,false) & "<br/>")
		Else
			sb.Send(component.insHidden("PortalID",PortalID,""))
		End If
		sb.Send(component.Upload_Select_Files(intFileCount,GetModuleID,NewsID,""))
		sb.Send(component.LangText("News Headline",True) & "<br/>")
		sb.Send(component.insWYSIWYG("Headline","540","200","News",Headline,true,"","1",false,false,false))
		sb.Send(component.LangText("News Story",True) & "<br/>")
		sb.Send(component.insWYSIWYG("Story","540","300","News",Story,true,"","2",False,False,False))
		sb.Send(component.FieldsetButtons("javascript:Verify()",True,"Save"))
		sb.Send(component.endFieldset())
		Return sb.HTMLsource
	End Function

	''' <summary>
	''' Saves the posted form; it writes the option and URL back in the same "option||URL" form that
	''' the edit and display methods split.
	''' </summary>
	Public Sub ADM_News_Save()
		Dim Options As String="", NewsID As String = ""
		If component.Request("NewsID",True) <> "" Then
			NewsID = component.Request("NewsID",True)
		Else
			' Falls back to a new identity when the form posted no NewsID.
			NewsID = modIdentity.GetIdentity()
		End If
		Options = component.Request("Options",True) & "||" & component.Request("ForwardURL",True)
		' Field names before "|$$|" are matched by position to the "|%|"-separated values after
		' it; ExpireDate is now plus NewsDeleteDays, so a setting of 30 gives 30 days ahead and an
		' empty setting gives 0 days through Val.
		component.UpdateRecord("Topic,Headline,PortalID", "News", "NewsID", NewsID, "DatePosted|%|Message|%|ExpireDate|%|DisplayType|$$|" & component.Format_Date(component.Request("DatePosted",True),2,0) & "|%|" & component.Request("Story",True) & "|%|" & component.Format_Date(DateAdd("D",Val(component.Setup(GetModuleID,"NewsDeleteDays")),now()),2,0) & "|%|" & Options, "NewsID|$$|" & NewsID)
		' Runs after the record update so the temporary uploads are attached under the same NewsID
		' that was just saved.
		component.Upload_Save_Temp(GetModuleID,NewsID,"")
	End Sub

	''' <summary>
	''' Stores the uploaded file name as the item's picture and returns to its edit screen, with the
	''' NewsID URL-encoded in the redirect.
	''' </summary>
	Public Sub ADM_News_Upload_Image()
		control.ExecuteSQL(0,"UPDATE News SET Picture='" & component.FixWord(component.Request("FileName",True)) & "' WHERE NewsID='" & component.FixWord(component.Request("NewsID",True)) & "'")
		'Redirect back to page
		component.Redirect("/cwadmin/admnews.aspx?DoAction=ModifyNews&NewsID=" & clsEncoding.UrlEncode(component.Request("NewsID",True)) & "&PortalID=" & component.intPortalID)
	End Sub

	'*********************************************************************************************************************************************
	'*	News End-User Area
	'*********************************************************************************************************************************************
	Public Function USR_News_Main() As String
		Dim sb As New StringBlock
		Dim z As Integer = 0, y As Integer = 0, x As Integer = 0, FirstRecord As Integer = 0, TotalRecords As Integer = 0, TotalPages As Integer = 0, LastRec As Integer = 0
		Dim ReadMore As String = ""
		Dim arrDisplay() As String = Nothing
		Dim Title As String = ""

		Dim drNews As New Data.DataSet()
		drNews = control.ExecuteSQL(1, "SELECT * FROM News WHERE PortalID='" & component.intPortalID & "' ORDER BY DatePosted DESC")

		z = Val(component.Request("Page",True))
		y = CInt(Val(component.Setup(992,"RecPerAPage"))) - 1

		TotalRecords = drNews.Tables(0).Rows.Count	'Get total number of records returned

		If y <> 0 Then TotalPages = TotalRecords / y	'Get total number of pages to be displayed

		If TotalRecords Mod 20 <> 0 Then
			TotalPages = TotalPages
		End If

		If z <= 1 Then
			FirstRecord = 0
			z = 1
		Else
			FirstRecord = ((z * y) - y) + z - 1
		End If

		LastRec = FirstRecord + y

		If TotalRecords < LastRec Then LastRec = TotalRecords - 1  'Set the ending record number
		If drNews.Tables(0).Rows.Count > 0 Then
			For i As Integer = FirstRecord To LastRec   'Loop thru all records needing to show....
				If drNews.Tables(0).Rows.Count = i Then Exit For
				arrDisplay = Split(component.openNull(drNews.Tables(0).Rows(i).Item("DisplayType"),False),"||")
				' Guarantees a second element, so arrDisplay(1) can be read even when DisplayType
				' has no "||" (an empty value falls to the default link).
				ReDim Preserve arrDisplay(1)
				Select Case arrDisplay(0)
					Case "NoLink"
						ReadMore = component.openNull(drNews.Tables(0).Rows(i).Item("Topic"),False)
					Case "NewWin"
						' New-window links open the print view of the story in a new target.
						ReadMore = component.insHref("news.aspx?DoAction=ReadMore&NewsID=" & component.openNull(drNews.Tables(0).Rows(i).Item("NewsID"),False) & "&View=Print" ,component.openNull(drNews.Tables(0).Rows(i).Item("Topic"),False),"_blank",False,"","","","","",True,"")
					Case "Forward"
						' Forward links go straight to the stored URL instead of the story page.
						ReadMore = component.insHref(arrDisplay(1),component.openNull(drNews.Tables(0).Rows(i).Item("Topic"),False),"",False,"","","","","",True,"")
					Case Else
						ReadMore = component.insHref("news.aspx?DoAction=ReadMore&NewsID=" & component.openNull(drNews.Tables(0).Rows(i).Item("NewsID"),False),component.openNull(drNews.Tables(0).Rows(i).Item("Topic"),False),"",False,"","","","","",True,"")
				End Select
				
				Title = component.openNull(drNews.Tables(0).Rows(i).Item("Headline"),False) & "<br/>"
				' Reuses the topic link with its text swapped for "Read More"; skipped for NoLink
				' because ReadMore is then plain topic text.
				If arrDisplay(0) <> "NoLink" Then Title = Title & "<div align=""right"">.. " & Replace(ReadMore,	component.openNull(drNews.Tables(0).Rows(i).Item("Topic"),False),component.LangText("Read More",true)) & "</div>"

				' The row index is added to the id and name, so each item's table is distinct on
				' the page.
				sb.Send(component.startTable2(GetModuleID, "Table", "100%", "center", "", "", "idNews" & i, "tblNews" & i))
				sb.Send(component.drawTitleBar(ReadMore & " (" & component.Format_Date(component.openNull(drNews.Tables(0).Rows(i).Item("DatePosted"),False),1,1) & ")","1","",False,"",true))

				'Draw News Table
				sb.Send(component.startRow(0,"",""))
				sb.Send(component.drawColumn(0,x,Title,False,"",0,"","","","",true,"","",""))
				sb.Send(component.endRow())
				sb.Send(component.endTable())
				sb.Send("<br/>")
			Next i
			' Shown only when rows exist, since the whole block sits inside the row-count check.
			sb.Send(component.PageList(TotalRecords,y,z,"news.aspx?",""))
		End If
		drNews.Dispose()

		Return sb.HTMLsource
	End Function

	''' <summary>
	''' Shows one full story by NewsID with its topic, posted date, message and attached images; an
	''' unknown ID gives an empty string.
	''' </summary>
	Public Function USR_News_More() As String
		Dim sb As New StringBlock
		Dim drNews As New Data.DataSet()
		drNews = control.ExecuteSQL(1, "SELECT * FROM News WHERE NewsID='" & component.FixWord(component.Request("NewsID",True)) & "'")
		If drNews.Tables(0).Rows.Count > 0 Then
			sb.Send("<span class=""ListingTitle"">" & component.openNull(drNews.Tables(0).Rows(0).Item("Topic"),False) & "</span><br/>")
			sb.Send(component.LangText("Posted on",True) & " " & component.Format_Date(component.openNull(drNews.Tables(0).Rows(0).Item("DatePosted"),False),2,1) & "<br/><br/>")
			sb.Send(component.openNull(drNews.Tables(0).Rows(0).Item("Message"),False))
			sb.Send("<br/><br/>")
			sb.Send(component.Upload_Image_Display(component.openNull(drNews.Tables(0).Rows(0).Item("NewsID"),False),GetModuleID,"",FALSE,False))
		End If
		drNews.Dispose()

		Return sb.HTMLsource
	End Function

	''' <summary>
	''' Sidebar table of the newest intTop items, built only when the module setting is Enable;
	''' otherwise an empty string is returned.
	''' </summary>
	Public Function PUB_News_Newest(ByRef intTop As Long) As String
		Dim sb As New StringBlock
		Dim z As Integer = 0
		Dim Link As String = ""
		Dim arrDisplay() As String = Nothing
		If component.Setup(GetModuleID,"NewsEnable") = "Enable" Then
			Dim drNews As New Data.DataSet()
			' The query text comes from Data_Table_Reader for the News table, limited by intTop.
			drNews = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.News,intTop,"",""))
			If drNews.Tables(0).Rows.Count > 0 Then
				sb.Send("<table width=""100%"" align=""center"" class=""Table"">")
				sb.Send("<tr class=""TableTitle"">")
				' The count is put between "~~" markers inside the text handed to LangText.
				sb.Send("<td width=""100%"" colspan=""2"">" & component.GetRSSImage("rss.aspx?DoAction=News") & "<b>" & component.LangText("Top ~~" & intTop & "~~ Newest News",true) & "</b></td>")
				sb.Send("</tr>")
				For Each dr As DataRow In drNews.Tables(0).Rows						
					' Running count of rows, used to pick between the two body-row classes.
					z = z + 1
					arrDisplay = Split(component.openNull(dr("DisplayType"),False),"||")
					ReDim Preserve arrDisplay(1)
					Select Case arrDisplay(0)
						Case "NoLink"
							Link = component.openNull(dr("Topic"),False)
						Case "NewWin"
							' These links use news.aspx with NewsID only, without the DoAction
							' parameter used by USR_News_Main.
							Link = component.insHref("news.aspx?NewsID=" & component.openNull(dr("NewsID"),False) & "&View=Print" ,component.openNull(dr("Topic"),False),"_blank",False,"","","","","",True,"")
						Case "Forward"
							Link = component.insHref(arrDisplay(1),component.openNull(dr("Topic"),False),"",False,"","","","","",True,"")
						Case Else
							Link = component.insHref("news.aspx?NewsID=" & component.openNull(dr("NewsID"),False),component.openNull(dr("Topic"),False),"",False,"","","","","",True,"")
					End Select
					sb.Send("<tr class=""TableHeader"">")
					sb.Send("<td>" & Link & "</td>")
					' The date is written as returned by openNull, with no Format_Date call.
					sb.Send("<td align=""right"">" & component.openNull(dr("DatePosted"),False) & "</td>")
					If component.OffSetRows(z) Then
						sb.Send("</tr><tr class=""TableBody1"">")
					Else
						sb.Send("</tr><tr class=""TableBody2"">")
					End If
					sb.Send("<td colspan=""2"">" & component.openNull(dr("Headline"),False))
					' Same "Read More" link as the topic link, with the text replaced; NoLink
					' items get none.
					If arrDisplay(0) <> "NoLink" Then sb.Send("<div align=""right"">.. " & Replace(Link, component.openNull(dr("Topic"),False), component.LangText("Read More",true)) & "</div>")
					sb.Send("</td>")
					sb.Send("</tr>")
				Next dr
				sb.Send("</table>")
			End If
			drNews.Dispose()
		End If
		Return sb.HTMLsource

	End Function

	''' <summary>
	''' Compact list of the newest intTop items, showing only a date and a link, when the module
	''' setting is Enable.
	''' </summary>
	Public Function PUB_News_Newest_Simple(ByRef intTop As Long) As String
		Dim sb As New StringBlock
		Dim z As Integer = 0
		Dim Link As String = ""
		Dim arrDisplay() As String = Nothing
		If component.Setup(GetModuleID,"NewsEnable") = "Enable" Then
			Dim drNews As New Data.DataSet()
			drNews = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.News,intTop,"",""))
			If drNews.Tables(0).Rows.Count > 0 Then
				For Each dr As DataRow In drNews.Tables(0).Rows						
					z = z + 1
					arrDisplay = Split(component.openNull(dr("DisplayType"),False),"||")
					ReDim Preserve arrDisplay(1)
					Select Case arrDisplay(0)
						Case "NoLink"
							' NoLink items get an empty link and are left out of the output
							' entirely by the check below.
							Link = ""
						Case "NewWin"
							' The "NewestSimple" argument is passed to every link in this list.
							Link = component.insHref("news.aspx?NewsID=" & component.openNull(dr("NewsID"),False) & "&View=Print" ,component.openNull(dr("Topic"),False),"_blank",false,"NewestSimple","","","","",True,"")
						Case "Forward"
							Link = component.insHref(arrDisplay(1),component.openNull(dr("Topic"),False),"",false,"NewestSimple","","","","",True,"")
						Case Else
							Link = component.insHref("news.aspx?NewsID=" & component.openNull(dr("NewsID"),False),component.openNull(dr("Topic"),False),"",false,"NewestSimple","","","","",True,"")
					End Select
					' Date format 5 is used here, unlike the formats used in the other methods.
					If arrDisplay(0) <> "NoLink" Then sb.Send("<span class=""NewestDate"">" & component.Format_Date(component.openNull(dr("DatePosted"),False),5,1) & "<br/></span>" & Link & "<br/>")
				Next dr
			End If
			drNews.Dispose()
		End If
		Return sb.HTMLsource
	End Function

End Class
