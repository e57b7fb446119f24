' Builds the administrator's add or edit page for one portal as an HTML string, after first acting
' on any posted DoAction: saving the portal, recording an uploaded site logo or deleting the logo.
' It then loads the portal given by component.intPortalID. A found row means edit mode, which
' fills the fields from that row and from the portal's SETTINGS script. No row means add mode,
' which preselects every access key for login and checks the portal count against the licensed
' limit. Because the actions run before the load, the redisplayed form reflects what was just
' saved or deleted, and the markup gathered in a StringBlock is returned at the end.
Imports System.Data
Imports System.Web
Imports System.Web.HttpContext

Partial Public Class clsPortals
	
	'administrator functions
	Function ADM_Portals_Modify() As String
		Dim strPage As String
		Dim sbPage As New StringBlock
		
		' strPageTitle doubles as the mode flag: later branches compare it with "Add Portal" and
		' "Edit Portal" to pick the form target and which logo controls appear.
		Dim strPageTitle As String = ""
		Dim strCatID As String = ""
		Dim strPortalTitle As String = ""
		Dim strDomainName As String = ""
		Dim strDescription As String = ""
		Dim strLoginKeys As String = ""
		Dim strEditKeys As String = ""
		Dim strISAPIURL As String = ""
		Dim intListUnder As Long = 0
		' Counts the access key rows so that only the first id is appended without a leading
		' comma.
		Dim intNumKeys As Long = 0
		Dim strCheck As String = ""
		Dim strSiteLang As String = ""
		Dim strLayout As String = ""
		Dim strSiteLogo As String = ""
        Dim strStatus As String = ""

		Dim objFileSystem As New JalveTec.FSOScript.FileSystemObject
		Dim objFolder As New JalveTec.FSOScript.Folder
		' Set only in add mode when the licence limit is reached; it replaces the whole form with
		' an error message.
		Dim FoundPortal As Boolean = False
		Dim GetPortalDS As DataSet
		Dim GetPortalsDS As DataSet
		Dim CatSelect As Boolean
		Dim strSQL As String
		Dim AccessKeysDR As DataRow
		Dim objFile As JalveTec.FSOScript.File

		' Saving happens before the portal row is read below, so the form that follows shows the
		' stored values.
		If component.Request("DoAction", True) = "SavePortal" Then
			PUB_Portals_Save(True, component.Session_User_ID(), True, component.Request("CatID", True), component.Request("PortalTitle", True), component.Request("Description", True), component.Request("DomainName", True), component.Request("Template", True), component.Request("sel2", True))
		End If

		'save the site logo
		If component.Request("DoAction", True) = "SaveLogo" Then
			' Existing logo uploads keyed by this portal id and module are removed first, so the
			' new row replaces them; the SiteLogo subquery below reads a single FileName.
			component.Upload_Delete_File("UniqueID", component.intPortalID, GetModuleID)

			' The upload page stored the file; the row keeps it too (getupload.aspx), under the portal's id.
			Dim strLogoID As String = GetIdentity()
			' The row stores FileSize 0, empty FileContents and isTemp 0, with the portal id as
			' both UniqueID and PortalID; UniqueID is what the SiteLogo subquery and the delete
			' calls match on.
			control.ExecuteSQL(0, "INSERT INTO Uploads (UploadID,UniqueID,UserID,ModuleID,FileName,FileSize,FileContents,DatePosted,ContentType,isTemp,PortalID) VALUES('" & strLogoID & "','" & component.intPortalID & "','" & component.Session_User_ID() & "','" & GetModuleID & "','" & component.FixWord(component.Request("FileName", True)) & "','0','','" & component.Format_Date(Now, enDateFormat.YMD, 0) & "','','0','" & component.intPortalID & "')")
			component.Upload_Store_Contents(strLogoID, "ImageDir", component.Request("FileName", True))
		End If

		'delete the site logo
		If component.Request("DoAction", True) = "DeleteLogo" Then
			' Reached from the Delete Image link rendered under the logo preview at the end of
			' this function.
			component.Upload_Delete_File("UniqueID", component.intPortalID, GetModuleID)
		End If

		'get the current portals
		GetPortalDS = New DataSet
		GetPortalsDS = New DataSet
		' The SiteLogo subquery matches Uploads on the same module and portal id keys used by
		' SaveLogo and DeleteLogo; ISAPI_SQL_Select appends further columns to the select list.
		GetPortalDS = control.ExecuteSQL(1, "SELECT PORT.*,(SELECT FileName FROM Uploads WHERE ModuleID='" & GetModuleID & "' AND UniqueID='" & component.intPortalID & "') AS SiteLogo," & component.ISAPI_SQL_Select("PORT.PortalID", GetModuleID, False) & " FROM Portals AS PORT WHERE PortalID='" & component.intPortalID & "'")
		' A matching row means edit mode; zero rows means add mode.
		If GetPortalDS.Tables(0).Rows.Count > 0 Then
			strPageTitle = "Edit Portal"
			strCatID = component.openNull(GetPortalDS.Tables(0).Rows(0).Item("CatID"), False)
			strPortalTitle = component.openNull(GetPortalDS.Tables(0).Rows(0).Item("PortalTitle"), False)
			strDomainName = component.openNull(GetPortalDS.Tables(0).Rows(0).Item("DomainName"), False)
			strDescription = component.openNull(GetPortalDS.Tables(0).Rows(0).Item("Description"), False)
			strLoginKeys = component.openNull(GetPortalDS.Tables(0).Rows(0).Item("LoginKeys"), False)
			strEditKeys = component.openNull(GetPortalDS.Tables(0).Rows(0).Item("ManageKeys"), False)
			intListUnder = component.openNull(GetPortalDS.Tables(0).Rows(0).Item("ListUnder"), False)
			strSiteLogo = component.openNull(GetPortalDS.Tables(0).Rows(0).Item("SiteLogo"), False)
            strISAPIURL = component.openNull(GetPortalDS.Tables(0).Rows(0).Item("ISAPIURL"), False)
			' strCheck holds the attribute text later placed inside the HideList checkbox, so it
			' stays empty unless HideList is true.
			If component.openBoolean(GetPortalDS.Tables(0).Rows(0).Item("HideList")) = True Then
				strCheck = " checked=""checked"""
			End If
			
			' Language and layout are kept as tagged values inside the portal's SETTINGS script
			' text; ParseXML pulls SITELANG and WEBSITELAYOUT, which preselect the Language and
			' Template dropdowns.
			GetPortalsDS = control.ExecuteSQL(1, "SELECT ScriptText FROM PortalScripts WHERE PortalID='" & component.intPortalID & "' AND ScriptType='SETTINGS'")
			If GetPortalsDS.Tables(0).Rows.Count > 0 Then
				strStatus = component.openNull(GetPortalsDS.Tables(0).Rows(0).Item("ScriptText"), False)
				strSiteLang = component.ParseXML("SITELANG", strStatus)
				strLayout = component.ParseXML("WEBSITELAYOUT", strStatus)
			End If
			GetPortalsDS.Dispose()
		Else
			strPageTitle = "Add Portal"
			' Every access key id is joined into a comma-separated list of pipe-wrapped ids, so
			' ids 3 then 7 give "|3|,|7|" and a new portal starts with all keys allowed to log in.
			GetPortalDS = control.ExecuteSQL(1, "SELECT ID FROM AccessKeys ORDER BY KeyName")
			For Each AccessKeysDR In GetPortalDS.Tables(0).Rows()
				intNumKeys = intNumKeys + 1
				If intNumKeys = 1 Then
					strLoginKeys = strLoginKeys & "|" & component.openNull(AccessKeysDR.Item("ID"), False) & "|"
				Else
					strLoginKeys = strLoginKeys & ",|" & component.openNull(AccessKeysDR.Item("ID"), False) & "|"
				End If
			Next AccessKeysDR
			GetPortalDS.Dispose()
            ' Manage keys for a new portal default to the keys that guard PortalsAdmin.
            strEditKeys = component.Security("PortalsAdmin")
            GetPortalsDS = control.ExecuteSQL(1, "SELECT PortalID FROM Portals")
            ' Adding is blocked when the existing portal count is at or above the NumPortals
            ' figure; with a limit of 5 and 5 portals, FoundPortal becomes true. Val gives 0 for a
            ' non-numeric result, and then any nonzero count blocks, while the Count > 0 test
            ' still lets a first portal be added.
            If GetPortalsDS.Tables(0).Rows.Count > 0 AndAlso GetPortalsDS.Tables(0).Rows.Count >= Val(component.Serial_Information(0, clsFunctions.enSerialReturn.NumPortals, "")) Then
                FoundPortal = True
            End If
			GetPortalsDS.Dispose()
		End If
		' In edit mode this releases the portal row set; in add mode the AccessKeys set was
		' already disposed above.
		GetPortalDS.Dispose()

		' The category dropdown further down is rendered only when this CategoriesModules lookup
		' returns a row.
		GetPortalDS = control.ExecuteSQL(1, "SELECT ModuleID FROM CategoriesModules WHERE ModuleID='60'")
		If GetPortalDS.Tables(0).Rows.Count > 0 Then
			CatSelect = True
		End If
		GetPortalDS.Dispose()

		If FoundPortal = True Then
            sbPage.Send("<p class=""errorMsg"">" & component.LangText("You are not authorized to add anymore Portals.", True) & "<br/>" & component.LangText("You must contact your sales representative to update your license key.", True) & "</p>")
		Else
			' The Verify script is assembled in pieces between the START and END calls. The Sel1
			' and Sel2 key-list checks are wrapped in try/catch in the emitted script, so a
			' failure there, for instance when those fields are hidden inputs rather than lists,
			' does not stop the title and description checks.
			sbPage.Send(component.Verify_Form("frmPortal", "", "", "", "START", "", "", "Verify", False, "1", False, True))
			sbPage.Send("try{")
			sbPage.Send(component.Verify_Form("frmPortal", "Sel1", "", "", "", "SelItems1", "GatherIDs", "Verify", False, "1", False, True))
			sbPage.Send("} catch(e) {}")
			sbPage.Send("try{")
			sbPage.Send(component.Verify_Form("frmPortal", "Sel2", "", "", "", "SelItems2", "GatherIDs", "Verify", False, "1", False, True))
			sbPage.Send("} catch(e) {}")
			sbPage.Send(component.Verify_Form("frmPortal", "PortalTitle", "Title", "String", "", "", "", "Verify", False, "1", False, True))
			sbPage.Send(component.Verify_Form("frmPortal", "Description", "Description", "String", "END", "", "", "Verify", False, "1", False, True))

			' A new portal posts through upload.aspx with UploadDirectory, PageName and ModuleID
			' hidden fields, so a logo chosen in the same form travels with the save; an existing
			' portal posts straight to admportals.aspx and takes its logo through the separate
			' form below.
			If strPageTitle = "Add Portal" Then
				sbPage.Send(component.startFieldset("upload.aspx?DoAction=SavePortal", strPageTitle, "Portal", True, True, "", True, ""))
				sbPage.Send(component.insHidden("UploadDirectory", "ImageDir", ""))
				sbPage.Send(component.insHidden("PageName", "/cwadmin/admportals.aspx", ""))
				sbPage.Send(component.insHidden("ModuleID", GetModuleID, ""))
			Else
				sbPage.Send(component.startFieldset("/cwadmin/admportals.aspx?DoAction=SavePortal", strPageTitle, "Portal", True, False, "", True, ""))
			End If
			sbPage.Send(component.insHidden("CatID", strCatID, ""))
			' Carries the current portal id on the post; it is blank or zero context in add mode
			' depending on intPortalID.
			sbPage.Send(component.insHidden("PortalID", component.intPortalID, ""))

			If CatSelect = True Then
				sbPage.Send(component.Category_Select_Dropdown(GetModuleID, strCatID, "frmPortal", "CatID", 0, "", "", False, True))
			End If
			sbPage.Send(component.makeLabel("List Under", False, True, False, False, "", "", ""))
			sbPage.Send(component.insPortalSelect(intListUnder, "ListUnder", True, False) & "<br/>")
			sbPage.Send(component.makeLabel("Portal Title", True, True, False, False, "", "", "") & component.insTextbox("PortalTitle", "250", "100", strPortalTitle, "Textbox", "", "", "", "", "") & "<br/>")
			sbPage.Send(component.makeLabel("Description", True, True, False, False, "", "", "") & component.insTextbox("Description", "250", "60", strDescription, "Textbox", "", "", "", "", "") & "<br/>")
			sbPage.Send(component.makeLabel("Domain Name", False, True, False, False, "", "", "") & component.insTextbox("DomainName", "250", "100", strDomainName, "Textbox", "", "", "", "", "") & "<br/>")

			sbPage.Send(component.makeLabel("Select Language", False, True, False, False, "", "", ""))
			sbPage.Send("<select name=""Language"">")
			' Each option is compared with strSiteLang, which stays empty in add mode, so nothing
			' is preselected and the browser shows the first option, EN-US.
			sbPage.Send("<option value=""EN-US""" & IIf(strSiteLang = "EN-US", " selected=""selected""", "") & ">" & component.LangText("English (United States)", True) & "</option>")
			sbPage.Send("<option value=""NL-NL""" & IIf(strSiteLang = "NL-NL", " selected=""selected""", "") & ">" & component.LangText("Dutch (The Netherlands)", True) & "</option>")
			sbPage.Send("<option value=""FR-CA""" & IIf(strSiteLang = "FR-CA", " selected=""selected""", "") & ">" & component.LangText("French (Canada)", True) & "</option>")
			sbPage.Send("<option value=""FR-FR""" & IIf(strSiteLang = "FR-FR", " selected=""selected""", "") & ">" & component.LangText("French (France)", True) & "</option>")
			sbPage.Send("<option value=""MS-MY""" & IIf(strSiteLang = "MS-MY", " selected=""selected""", "") & ">" & component.LangText("Malaya (Malaysia)", True) & "</option>")
			sbPage.Send("<option value=""PT-BR""" & IIf(strSiteLang = "PT-BR", " selected=""selected""", "") & ">" & component.LangText("Portuguese (Brazil)", True) & "</option>")
			sbPage.Send("<option value=""RU-RU""" & IIf(strSiteLang = "RU-RU", " selected=""selected""", "") & ">" & component.LangText("Russian (Russia)", True) & "</option>")
			sbPage.Send("<option value=""ES-MX""" & IIf(strSiteLang = "ES-MX", " selected=""selected""", "") & ">" & component.LangText("Spanish (Mexico)", True) & "</option>")
			sbPage.Send("<option value=""ES-ES""" & IIf(strSiteLang = "ES-ES", " selected=""selected""", "") & ">" & component.LangText("Spanish (Spain)", True) & "</option>")
			sbPage.Send("</select><br/>")

			' Template choices come from the Predefined folder under SkinsDir and are skipped
			' entirely if that folder is absent; the first option, BlankTemp, is labelled Select a
			' Template.
			If objFileSystem.FolderExists(component.GetDirValue("SkinsDir", False) & "Predefined\") = True Then
				objFolder = objFileSystem.GetFolder(component.GetDirValue("SkinsDir", False) & "Predefined\", "", "")
				sbPage.Send(component.makeLabel("Template", False, True, False, False, "", "", ""))
				sbPage.Send("<select name=""Template"">")
				sbPage.Send("<option value=""BlankTemp"">" & component.LangText("Select a Template", True) & "</option>")
				For Each objFile In objFolder.Files
					' Only names ending in ".master" are listed, compared case-sensitively, so
					' Blue.MASTER is left out. The option value is the full file name, which is
					' what strLayout is compared with, and the label drops the extension, so
					' Blue.master shows as Blue.
					If Right(objFile.Name, 7) = ".master" Then
						sbPage.Send("<option value=""" & objFile.Name & """" & IIf(strLayout = objFile.Name, " selected=""selected""", "") & ">" & Replace(objFile.Name, ".master", "") & "</option>")
					End If
				Next
				sbPage.Send("</select><br/>")
			End If

			' The file field appears only in add mode because only that form posts through
			' upload.aspx.
			If strPageTitle = "Add Portal" Then
				sbPage.Send(component.makeLabel("Site Logo", False, True, False, False, "", "", ""))
				sbPage.Send(component.insFileUpload("250", "FileName") & "<br/>")
			End If

            sbPage.Send(component.makeLabel("URL Rewrite", False, True, False, False, "", "", ""))
            sbPage.Send(component.insTextbox("ISAPIURL", "250", "100", strISAPIURL, "Textbox", "", "", "", "", "") & "<br/>")

			' Users holding the PortalsAdmin keys get editable key lists; others get hidden Sel2
			' and Sel1 fields carrying the current values, so a save by them passes the existing
			' keys back unchanged.
			If component.CompareKeys(component.Security("PortalsAdmin"), False, "") = True Then
                sbPage.Send(component.makeLabel("Keys to login to this portal", False, True, True, False, "", "", "") & "</b></td>")
				sbPage.Send(component.GetAccessKeyList("2", strLoginKeys, "frmPortal", False, ""))
			Else
				sbPage.Send(component.insHidden("Sel2", strLoginKeys, ""))
			End If

			If component.CompareKeys(component.Security("PortalsAdmin"), False, "") = True Then
                sbPage.Send(component.makeLabel("Keys to manage this portal", False, True, True, False, "", "", "") & "</b></td>")
				sbPage.Send(component.GetAccessKeyList("1", strEditKeys, "frmPortal", True, ""))
			Else
				sbPage.Send(component.insHidden("Sel1", strEditKeys, ""))
			End If

			' The checkbox posts the value 1 when ticked and is pre-ticked from strCheck.
			sbPage.Send(component.insCheckbox("HideList", "1", strCheck, "", "") & " " & component.LangText("Hide portal from showing on directory list.", True))
			sbPage.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
			sbPage.Send(component.endFieldset())
			' The logo preview and its delete link appear whenever the portal already has a logo,
			' in either mode.
			If strSiteLogo <> "" Then
				sbPage.Send("<p align=""center"">" & component.insImage(component.GetDirValue("ImageDir", True) & strSiteLogo, "Website Logo", "", "", True, "", "") & "<br/>")
				sbPage.Send(component.insHref("/cwadmin/admportals.aspx?DoAction=DeleteLogo&PortalID=" & component.intPortalID, "Delete Image", "", True, "", "", "", "", "", True, "") & "</p>")
			End If
            ' The separate upload form appears only when editing a portal that has no logo. It
            ' posts to upload.aspx with DoAction=SaveLogo, the same action name handled at the top
            ' of this function, plus hidden fields naming ImageDir, admportals.aspx, the module
            ' and the portal.
            If strSiteLogo = "" And strPageTitle = "Edit Portal" Then
                sbPage.Send(component.startForm("/cwadmin/upload.aspx?DoAction=SaveLogo&PortalID=" & component.intPortalID, "frmUpload", "post", True, "", ""))
                sbPage.Send(component.insHidden("UploadDirectory", "ImageDir", ""))
                sbPage.Send(component.insHidden("PageName", "/cwadmin/admportals.aspx", ""))
                sbPage.Send(component.insHidden("ModuleID", GetModuleID, ""))
                sbPage.Send(component.insHidden("PortalID", component.intPortalID, ""))

                sbPage.Send("<table class=""Table"" align=""center"">")
                sbPage.Send("<tr class=""TableTitle"">")
                sbPage.Send("<td align=""center""><b>" & component.LangText("Upload Logo", True) & "</b></td>")
                sbPage.Send("</tr><tr class=""TableBody1"">")
                sbPage.Send("<td>" & component.insFileUpload("200", "FileName") & "</td>")
                sbPage.Send("</tr><tr class=""TableBody1"">")
                ' The button submits frmUpload directly, bypassing the Verify script used by the
                ' main form.
                sbPage.Send("<td align=""center"">" & component.InsButton("Upload", "javascript:document.frmUpload.submit()", "", "", "", "", "") & "</td>")
                sbPage.Send("</tr></table>")
                sbPage.Send(component.endForm())
            End If

		End If

		' Either the licence error or the full form markup is returned; nothing is written to the
		' response here.
		Return sbPage.HTMLsource
	End Function
	
End Class
