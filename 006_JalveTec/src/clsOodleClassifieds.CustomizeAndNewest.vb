' Holds the admin and public screens of the classifieds module. They store an uploaded logo on an
' ad, save and render a per-category form that turns the Price and Quantity fields on or off, and
' list the newest ads. The customize form names its selects "Price<CatID>" and "Quantity<CatID>".
' On submit those names are read back and turned into PRICE<CatID> and QUANTITY<CatID> tags in one
' text block kept in the Scripts table under ScriptType CUSTOMCLASS. The same block is then parsed
' to preselect each select. Both rendering functions build their HTML in a StringBlock and return
' its source.
Imports System.Data.SqlClient

Partial Public Class clsOodleClassifieds

	''' <summary>
	''' Stores the posted FileName as ClassifiedLogo, then sends the admin back to the ad's edit
	''' page.
	''' </summary>
	Sub ADM_Classified_Upload_Image()

		' The first update hits the row matching AdID. The second sets the same logo on every row
		' whose LinkID equals the posted LinkID, so linked ads share one image.
		control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET ClassifiedLogo='" & component.FixWord(component.Request("FileName", True)) & "' WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "'")
		control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET ClassifiedLogo='" & component.FixWord(component.Request("FileName", True)) & "' WHERE LinkID='" & component.FixWord(component.Request("LinkID", True)) & "'")

		' AdID and CatID are URL-encoded because they come straight from the request. PortalID
		' comes from the component itself.
		component.Redirect("/cwadmin/admclassifieds.aspx?DoAction=ModifyAd&AdID=" & clsEncoding.UrlEncode(component.Request("AdID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&PortalID=" & component.intPortalID)

	End Sub

	''' <summary>
	''' Runs any pending save first and then renders, so the form reflects values the admin just
	''' submitted. Returns the form HTML, or no form at all when the module has no top-level
	''' categories.
	''' </summary>
	Function ADM_Customize_Form() As String
		Dim strTemp, strScript As String
		Dim intCount As Integer = 0
		Dim dsCat, dsCat2, dsCat3, dsCat4 As DataSet
		Dim drCat, drCat2, drCat3, drCat4 As DataRow
		Dim blnShowPrice, blnShowQuantity As Boolean
		Dim SB As New StringBlock	'New v.4.0.30

		strScript = ""
		blnShowPrice = False
		blnShowQuantity = False

		dsCat = New DataSet

		If component.Request("DoAction", True) = "SaveCustomize" Then
			' There is no ListUnder filter here, so a posted answer is picked up for a category at
			' any nesting level, as long as that category is linked to this module.
			dsCat = control.ExecuteSQL(1, "SELECT CatID FROM Categories AS CAT WHERE CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & GetModuleID & "' AND CatID=CAT.CatID) ORDER BY Weight,CategoryName")
			strScript = "<CUSTOMIZE>" & vbCrLf
			For Each drCat In dsCat.Tables(0).Rows
				' Only "No" answers are written, and a missing tag later reads as "shown". For
				' example, CatID 7 posted with Price=No and Quantity=Yes adds just
				' "<PRICE7>No</PRICE7>".
				If component.Request("Price" & component.openNull(drCat.Item("CatID"), False), True) = "No" Then
					strScript = strScript & "<PRICE" & component.openNull(drCat.Item("CatID"), False) & ">"
					strScript = strScript & component.Request("Price" & component.openNull(drCat.Item("CatID"), False), True)
					strScript = strScript & "</PRICE" & component.openNull(drCat.Item("CatID"), False) & ">" & vbCrLf
				End If
				If component.Request("Quantity" & component.openNull(drCat.Item("CatID"), False), True) = "No" Then
					strScript = strScript & "<QUANTITY" & component.openNull(drCat.Item("CatID"), False) & ">"
					strScript = strScript & component.Request("Quantity" & component.openNull(drCat.Item("CatID"), False), True)
					strScript = strScript & "</QUANTITY" & component.openNull(drCat.Item("CatID"), False) & ">" & vbCrLf
				End If
			Next
			strScript = strScript & "</CUSTOMIZE>" & vbCrLf
			dsCat.Dispose()
			' Field names and values are each separated by "|%|", and the two lists are split by
			' "|$$|", pairing them by position. The module ID is wrapped in pipes, and PortalIDs
			' gets "|0|".
			component.UpdateRecord("DatePosted", "Scripts", "ScriptType", "CUSTOMCLASS", "ScriptText|%|ModuleIDs|%|UserID|%|PortalIDs|%|ScriptType|$$|" & strScript & "|%||" & GetModuleID & "||%|" & component.Session_User_ID() & "|%||0||%|CUSTOMCLASS", "")
		End If

		'Get Script
		'New v.4.0.30 used to be CategoryScripts
		dsCat = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='CUSTOMCLASS'")
		' Reads the first CUSTOMCLASS row. If none exists, strScript keeps whatever the save step
		' built, or stays empty.
		If dsCat.Tables(0).Rows.Count > 0 Then
			strScript = component.openNull(dsCat.Tables(0).Rows(0).Item("ScriptText"), False)
		End If
		dsCat.Dispose()


		' Fetches top-level categories (ListUnder '0') linked to this module, ordered by Weight
		' and then CategoryName. Each one is expanded below through three more fixed levels.
		dsCat = control.ExecuteSQL(1, "SELECT CatID,ListUnder,CategoryName,Description FROM Categories AS CAT WHERE ListUnder IN (SELECT ListUnder FROM Categories WHERE ListUnder='0') AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & GetModuleID & "' AND CatID=CAT.CatID) ORDER BY Weight,CategoryName")

		' With no top-level categories, nothing is sent to SB, so the function returns without a
		' form.
		If dsCat.Tables(0).Rows.Count > 0 Then
			dsCat2 = New DataSet
			dsCat3 = New DataSet
			dsCat4 = New DataSet
			' The form posts back to this page with DoAction=SaveCustomize, which triggers the
			' save branch above on the next request.
			SB.Send(component.startForm("/cwadmin/admclassifieds.aspx?DoAction=SaveCustomize&PortalID=" & component.intPortalID, "Customize", "post", False, "", ""))
			'New v.4.0.30 - Forms needs a FAKE Fusebox switch
			SB.Send(component.insHidden("ModuleID", component.Request("ModuleID", True), ""))
			SB.Send("<table width=""100%"" class=""Table"">")
			SB.Send(component.drawTitleBar("Customize Form", "3", "", True, "", True))
			SB.Send("<tr class=""TableHeader"">")
			SB.Send("<td width=""200""><b>" & component.LangText("Category Name", True) & "</b></td>")
			SB.Send("<td><b>" & component.LangText("Show Price?", True) & "</b></td>")
			SB.Send("<td><b>" & component.LangText("Show Quantity?", True) & "</b></td>")
			SB.Send("</tr>")
			For Each drCat In dsCat.Tables(0).Rows
				' A single counter runs across all four levels, so row striping alternates through
				' the flattened tree instead of restarting under each parent.
				intCount = intCount + 1
				' Any value other than "No", including a tag that is absent, leaves the select on
				' Yes.
				If component.ParseXML("PRICE" & component.openNull(drCat.Item("CatID"), False), strScript) = "No" Then
					blnShowPrice = False
				Else
					blnShowPrice = True
				End If
				If component.ParseXML("QUANTITY" & component.openNull(drCat.Item("CatID"), False), strScript) = "No" Then
					blnShowQuantity = False
				Else
					blnShowQuantity = True
				End If
				If component.OffSetRows(intCount) Then
					SB.Send("<tr class=""TableBody1"">")
				Else
					SB.Send("<tr class=""TableBody2"">")
				End If
				'New v.4.0.30 One word Images
				SB.Send("<td valign=""top"">" & component.insImage(component.GetDirValue("ImageDir", True) & "admin/dir_dir.gif", "Folder", "", "", True, "", "") & " " & component.openNull(drCat.Item("CategoryName"), False) & "</td>")
				SB.Send("<td valign=""top"">" & component.insSelect_YN("Price" & component.openNull(drCat.Item("CatID"), False), blnShowPrice) & "</td>")
				SB.Send("<td valign=""top"">" & component.insSelect_YN("Quantity" & component.openNull(drCat.Item("CatID"), False), blnShowQuantity) & "</td>")
				SB.Send("</tr>")
				'Sub Categories 2nd level
				dsCat2 = control.ExecuteSQL(1, "SELECT CatID,ListUnder,CategoryName,Description FROM Categories AS CAT WHERE ListUnder IN (SELECT ListUnder FROM Categories WHERE ListUnder='" & component.FixWord(drCat.Item("CatID")) & "') AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & GetModuleID & "' AND CatID=CAT.CatID) ORDER BY Weight,CategoryName")
				If dsCat2.Tables(0).Rows.Count > 0 Then
					For Each drCat2 In dsCat2.Tables(0).Rows
						intCount = intCount + 1
						If component.OffSetRows(intCount) Then
							SB.Send("<tr class=""TableBody1"">")
						Else
							SB.Send("<tr class=""TableBody2"">")
						End If
						SB.Send("<td valign=""top"">" & component.insImage(component.GetDirValue("ImageDir", True) & "admin/folder.gif", "Folder", "", "", True, "", " style=""padding-left:15px;""") & " " & component.openNull(drCat2.Item("CategoryName"), False) & "</td>")
						If component.ParseXML("PRICE" & component.openNull(drCat2.Item("CatID"), False), strScript) = "No" Then
							blnShowPrice = False
						Else
							blnShowPrice = True
						End If
						SB.Send("<td valign=""top"">" & component.insSelect_YN("Price" & component.openNull(drCat2.Item("CatID"), False), blnShowPrice) & "</td>")
						If component.ParseXML("QUANTITY" & component.openNull(drCat2.Item("CatID"), False), strScript) = "No" Then
							blnShowQuantity = False
						Else
							blnShowQuantity = True
						End If
						SB.Send("<td valign=""top"">" & component.insSelect_YN("Quantity" & component.openNull(drCat2.Item("CatID"), False), blnShowQuantity) & "</td>")
						SB.Send("</tr>")

						'Sub Categories 3rd level
						dsCat3 = control.ExecuteSQL(1, "SELECT CatID,ListUnder,CategoryName,Description FROM Categories AS CAT WHERE ListUnder IN (SELECT ListUnder FROM Categories WHERE ListUnder='" & component.FixWord(drCat2.Item("CatID")) & "') AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & GetModuleID & "' AND CatID=CAT.CatID) ORDER BY Weight,CategoryName")
						If dsCat3.Tables(0).Rows.Count > 0 Then
							For Each drCat3 In dsCat3.Tables(0).Rows
								intCount = intCount + 1
								If component.OffSetRows(intCount) Then
									SB.Send("<tr class=""TableBody1"">")
								Else
									SB.Send("<tr class=""TableBody2"">")
								End If
								SB.Send("<td valign=""top"">" & component.insImage(component.GetDirValue("ImageDir", True) & "admin/folder.gif", "Folder", "", "", True, "", " style=""padding-left:30px;""") & " " & component.openNull(drCat3.Item("CategoryName"), False) & "</td>")
								If component.ParseXML("PRICE" & component.openNull(drCat3.Item("CatID"), False), strScript) = "No" Then
									blnShowPrice = False
								Else
									blnShowPrice = True
								End If
								SB.Send("<td valign=""top"">" & component.insSelect_YN("Price" & component.openNull(drCat3.Item("CatID"), False), blnShowPrice) & "</td>")
								If component.ParseXML("QUANTITY" & component.openNull(drCat3.Item("CatID"), False), strScript) = "No" Then
									blnShowQuantity = False
								Else
									blnShowQuantity = True
								End If
								SB.Send("<td valign=""top"">" & component.insSelect_YN("Quantity" & component.openNull(drCat3.Item("CatID"), False), blnShowQuantity) & "</td>")
								SB.Send("</tr>")

								'Sub Categories 4th level
								dsCat4 = control.ExecuteSQL(1, "SELECT CatID,ListUnder,CategoryName,Description FROM Categories AS CAT WHERE ListUnder IN (SELECT ListUnder FROM Categories WHERE ListUnder='" & component.FixWord(drCat3.Item("CatID")) & "') AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & GetModuleID & "' AND CatID=CAT.CatID) ORDER BY Weight,CategoryName")
								If dsCat4.Tables(0).Rows.Count > 0 Then
									For Each drCat4 In dsCat4.Tables(0).Rows
										intCount = intCount + 1
										If component.OffSetRows(intCount) Then
											SB.Send("<tr class=""TableBody1"">")
										Else
											SB.Send("<tr class=""TableBody2"">")
										End If
										SB.Send("<td valign=""top"">" & component.insImage(component.GetDirValue("ImageDir", True) & "admin/folder.gif", "Folder", "", "", True, "", " style=""padding-left:45px;""") & " " & component.openNull(drCat4.Item("CategoryName"), False) & "</td>")
										If component.ParseXML("PRICE" & component.openNull(drCat4.Item("CatID"), False), strScript) = "No" Then
											blnShowPrice = False
										Else
											blnShowPrice = True
										End If
										SB.Send("<td valign=""top"">" & component.insSelect_YN("Price" & component.openNull(drCat4.Item("CatID"), False), blnShowPrice) & "</td>")
										If component.ParseXML("QUANTITY" & component.openNull(drCat4.Item("CatID"), False), strScript) = "No" Then
											blnShowQuantity = False
										Else
											blnShowQuantity = True
										End If
										SB.Send("<td valign=""top"">" & component.insSelect_YN("Quantity" & component.openNull(drCat4.Item("CatID"), False), blnShowQuantity) & "</td>")
										SB.Send("</tr>")
									Next
								End If

								' Each fourth-level result is disposed once its parent's rows have
								' been rendered, before the next third-level row reuses the
								' variable.
								dsCat4.Dispose()

							Next
						End If

						dsCat3.Dispose()

					Next
				End If

				dsCat2.Dispose()

			Next
			' The Save row passes the unchanged counter to OffSetRows, just as the last category
			' row did.
			If component.OffSetRows(intCount) Then
				SB.Send("<tr class=""TableBody1"">")
			Else
				SB.Send("<tr class=""TableBody2"">")
			End If
			SB.Send("<td colspan=""3"" align=""center"">" & component.InsButton("Save", "javascript:document.Customize.submit()", "", "", "", "", "") & "</td>")
			SB.Send("</tr>")
			SB.Send("</table>")
			SB.Send(component.endForm())
		End If

		dsCat.Dispose()

		' Returns the accumulated HTML, which covers both the saved and the unsaved path.
		strTemp = SB.HTMLsource
		Return strTemp

	End Function

	''' <summary>
	''' Lists the newest classifieds in a table when the module setting ClassifiedEnable is
	''' "Enable". intTop goes to the data reader and into the title, and fromHome adds a Read More
	''' link under the table.
	''' </summary>
	Function PUB_Classifieds_Newest(ByRef intTop As Long, ByVal fromHome As Boolean) As String
		Dim strRdr, strTemp As String
		Dim intCount As Integer = 0
		Dim dsCat As DataSet
		Dim drCat As DataRow
		Dim strBold1, strBold2, strHighlight As String
		Dim SB As New StringBlock	'New v.4.0.30

		' "Yes" hides the Username column. Every check below compares against this value.
		strTemp = component.Setup(GetModuleID, "ClassifiedNoUser")
		strBold1 = ""
		strBold2 = ""
		strHighlight = ""

		' If the module is not enabled, nothing is rendered, so the function returns SB's source
		' with nothing sent to it.
		If component.Setup(GetModuleID, "ClassifiedEnable") = "Enable" Then

			dsCat = New DataSet

			dsCat = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Classifieds, intTop, "", ""))
			If dsCat.Tables(0).Rows.Count > 0 Then
				SB.Send(component.startTable(GetModuleID))
				'Column Headers
				SB.Send(component.startRow(0, "", ""))
				'New v.4.0.30 Added a 4 column if no username.
				SB.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Classifieds", IIf(component.Setup(GetModuleID, "ClassifiedNoUser") <> "Yes", "4", "3"), "rss.aspx?DoAction=Classified", True, "", True))
				SB.Send(component.endRow())
				SB.Send(component.startRow(0, "", ""))
				' Column indexes are fixed at 1, 2, 3 and 4. Column 3 is skipped rather than
				' renumbered when usernames are hidden.
				SB.Send(component.drawColumn(1, 0, "Title", True, "", 0, "", "", "", "", True, "", "", ""))
				SB.Send(component.drawColumn(2, 0, "Price", True, "", 0, "", "", "", "", True, "", "", ""))
				If strTemp <> "Yes" Then
					SB.Send(component.drawColumn(3, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
				End If
				SB.Send(component.drawColumn(4, 0, "Date Posted", True, "", 0, "", "", "", "", True, "", "", ""))
				SB.Send(component.endRow())
				For Each drCat In dsCat.Tables(0).Rows
					intCount = intCount + 1
					' Both branches assign the markers on every row, so one ad's bold or highlight
					' styling never carries over to the next row.
					If component.openBoolean(drCat.Item("BoldTitle")) Then
						strBold1 = "<b>"
						strBold2 = "</b>"
					Else
						strBold1 = ""
						strBold2 = ""
					End If
					If component.openBoolean(drCat.Item("Highlight")) Then
						strHighlight = "TableBodyHighlight"
					Else
						strHighlight = ""
					End If
					SB.Send(component.startRow(0, "", ""))
					' The link passes CatID, AdID and ListUnder, which the display page receives
					' in the query string.
					SB.Send(component.drawColumn(1, intCount, strBold1 & component.insHref("classifieds.aspx?DoAction=Display&CatID=" & component.openNull(drCat.Item("CatID"), False) & "&AdID=" & component.openNull(drCat.Item("AdID"), False) & "&ListUnder=" & component.openNull(drCat.Item("ListUnder"), False), component.openNull(drCat.Item("Title"), False), "", False, "", "", "", "", "", True, "") & strBold2, False, "", 0, "", "", "", "", True, strHighlight, "", ""))
					' An empty price shows the localized "N/A" instead of a formatted currency
					' value.
					If component.openNull(drCat.Item("Price"), False) <> "" Then
						SB.Send(component.drawColumn(2, intCount, strBold1 & component.Format_Currency(component.openNull(drCat.Item("Price"), False)) & strBold2, False, "", 0, "", "", "", "", True, strHighlight, "", ""))
					Else
						SB.Send(component.drawColumn(2, intCount, strBold1 & component.LangText("N/A", True) & strBold2, False, "", 0, "", "", "", "", True, strHighlight, "", ""))
					End If
					If strTemp <> "Yes" Then
						SB.Send(component.drawColumn(3, intCount, strBold1 & component.openNull(drCat.Item("Username"), False) & strBold2, False, "", 0, "", "", "", "", True, strHighlight, "", ""))
					End If
					' DatePosted goes to Format_Date with the arguments 1 and 1. Every cell in the
					' row uses the same bold markers and highlight class.
					SB.Send(component.drawColumn(4, intCount, strBold1 & component.Format_Date(component.openNull(drCat.Item("DatePosted"), False), 1, 1) & strBold2, False, "", 0, "", "", "", "", True, strHighlight, "", ""))
					SB.Send(component.endRow())
				Next
				SB.Send(component.endTable())
				' The Read More link is added only when the list is embedded on the home page.
				If fromHome = True Then
					SB.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("classifieds.aspx", "Read More", "", True, "", "", "", "", "", True, "") & "</div>")
				End If
			End If

			' Disposal happens inside the enabled branch, the only place dsCat is assigned.
			dsCat.Dispose()

		End If

		strRdr = SB.HTMLsource

		Return strRdr
	End Function


End Class
