Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports JalveTec.FSOScript

Partial Public Class clsPortals
    ''' <summary>
    ''' Both methods share these two instances: control runs every SQL query through ExecuteSQL and
    ''' returns DataSets, and component supplies request values, translated text, HTML helpers and
    ''' key checks.
    ''' </summary>
    Dim control As New clsDBOpen
    Dim component As New clsFunctions

#Region "User Side"
    ''' <summary>
    ''' Builds a two-level HTML table of active portals in the requested category. Each visible
    ''' top-level portal is written as a row, followed by the rows of the portals listed under it.
    ''' All output is accumulated in a StringBlock and returned as one string.
    ''' </summary>
    Public Function USR_Portals_Main() As String
        Dim strReturn As String
        Dim _htmlSB As New StringBlock()
        Dim dsPortal, dsList As DataSet
        Dim rowPortals, rowList As DataRow

        Dim WebSite As String = ""
        ' A request carrying Posted=Y gets a success notice ahead of the category layout.
        If component.Request("Posted") = "Y" Then
            _htmlSB.Send("<p class=""successMsg"">" & component.LangText("Your have successfully created a portal website.") & "</p>")
        End If

        _htmlSB.Send(component.Category_Layout_Load(GetModuleID, "portals.aspx"))
        dsPortal = New DataSet
        ' Only root portals are selected here: ListUnder='0' marks a portal that is not listed
        ' under another, and HideList='0' and Active='1' filter out hidden and inactive rows.
        ' Results are sorted by title.
        dsPortal = control.ExecuteSQL(1, "SELECT P.*," & component.ISAPI_SQL_Select("P.PortalID", GetModuleID, False) & " FROM Portals AS P WHERE P.CatID='" & component.FixWord(component.Request("CatID")) & "' AND P.HideList='0' AND P.ListUnder='0' AND P.Active='1' ORDER BY P.PortalTitle")
        ' With no root portals, no table is written at all. The output is then only the optional
        ' notice and the category layout.
        If dsPortal.Tables(0).Rows.Count > 0 Then
            dsList = New DataSet
            _htmlSB.Send("<table width=""95%"" align=""center"" class=""Table"">")
            _htmlSB.Send("<tr class=""TableHeader"">")
            _htmlSB.Send("<td valign=""top"" width=""220""><b>" & component.LangText("Portal Title") & "</b></td>")
            _htmlSB.Send("<td valign=""top""><b>" & component.LangText("Description") & "</b></td>")
            _htmlSB.Send("</tr>")
            For Each rowPortals In dsPortal.Tables(0).Rows
                ' The link target is chosen by precedence: DomainName first, then ISAPIURL, then
                ' the default page path. For example, an empty DomainName with ISAPIURL "shop"
                ' gives "/shop/". With both empty and PortalID 12, the result is
                ' "/portals/12/default.aspx".
                If component.openNull(rowPortals("DomainName")) <> "" Then
                    WebSite = "http://" & component.openNull(rowPortals("DomainName")) & "/"
                ElseIf component.openNull(rowPortals("ISAPIURL")) <> "" Then
                    WebSite = "/" & component.openNull(rowPortals("ISAPIURL")) & "/"
                Else
                    WebSite = "/portals/" & component.openNull(rowPortals("PortalID")) & "/default.aspx"
                End If

                _htmlSB.Send("<tr class=""TableBody1"">")
                _htmlSB.Send("<td valign=""top"" width=""40%""><table width=""98%"" border=""0"" cellpadding=""0"" cellspacing=""0""><tr>")
                _htmlSB.Send("<td>" & component.insHref(WebSite, component.openNull(rowPortals("PortalTitle")), "", False, "", "", "", "", "", True, "") & "</td>")

                ' The Manage button appears only when CompareKeys accepts the portal's ManageKeys
                ' value. It opens the admin page for this PortalID in a new window.
                If component.CompareKeys(component.openNull(rowPortals("ManageKeys")), True) = True Then
                    _htmlSB.Send("<td align=""right"">" & component.InsButton(component.LangText("Manage"), "javascript:OpenWindow('/cwadmin/default.aspx?PortalID=" & component.openNull(rowPortals("PortalID")) & "','_blank','yes','no','650','900','yes','no','no','yes')", "", "", "", "", "") & "</td>")
                End If
                _htmlSB.Send("</tr></table></td>")

                ' The description goes through RemoveHTML before it is written into the cell.
                _htmlSB.Send("<td valign=""top"" width=""60%"">" & component.RemoveHTML(component.openNull(rowPortals("Description"))) & "</td>")
                _htmlSB.Send("</tr>")

                ' One extra query runs per root portal to fetch its children, whose ListUnder
                ' equals the parent's PortalID. Only this one level is fetched. Child links always
                ' use the /portals/ID/default.aspx form, regardless of DomainName or ISAPIURL, and
                ' carry a folder icon.
                dsList = control.ExecuteSQL(1, "SELECT * FROM Portals WHERE CatID='" & component.FixWord(component.Request("CatID")) & "' AND HideList='0' AND ListUnder='" & component.openNull(rowPortals("PortalID"), True) & "' AND Active='1' ORDER BY PortalTitle")
                If dsList.Tables(0).Rows.Count > 0 Then
                    For Each rowList In dsList.Tables(0).Rows
                        _htmlSB.Send("<tr class=""TableBody1"">")
                        _htmlSB.Send("<td valign=""top"" width=""40%""><table width=""98%"" border=""0"" cellpadding=""0"" cellspacing=""0""><tr>")
                        _htmlSB.Send("<td>" & component.insImage(component.GetDirValue("ImageDir", True) & "admin/folder.gif", "Folder", "", "", True) & " " & component.insHref("/portals/" & component.openNull(rowList("PortalID")) & "/default.aspx", component.openNull(rowList("PortalTitle")), "", False, "", "", "", "", "", True, "") & "</td>")

                        If component.CompareKeys(component.openNull(rowList("ManageKeys")), True) = True Then
                            _htmlSB.Send("<td align=""right"">" & component.InsButton(component.LangText("Manage"), "javascript:OpenWindow('/cwadmin/default.aspx?PortalID=" & component.openNull(rowList("PortalID")) & "','_blank','yes','no','650','900','yes','no','no','yes')", "", "", "", "", "") & "</td>")
                        End If
                        _htmlSB.Send("</tr></table></td>")

                        _htmlSB.Send("<td valign=""top"" width=""60%"">" & component.RemoveHTML(component.openNull(rowList("Description"))) & "</td>")
                        _htmlSB.Send("</tr>")
                    Next
                End If
                ' The child DataSet is disposed on every pass. The next iteration replaces it with
                ' a fresh ExecuteSQL result.
                dsList.Dispose()
            Next
            _htmlSB.Send("</table>")
        End If
        dsPortal.Dispose()

        strReturn = _htmlSB.HTMLsource
        Return strReturn
    End Function

    ''' <summary>
    ''' Renders the portal signup form and also handles its own submission. It requires login and
    ''' the PortalsCreate keys, saves a portal when DoAction=SavePortal, and then shows either a
    ''' license-limit message or the form.
    ''' </summary>
    Public Function USR_Portals_Create() As String
        Dim strReturn As String
        Dim _htmlSB As New StringBlock()
        Dim TempDS As DataSet
        Dim RowPages As DataRow
        Dim Counter As Long = 0
        Dim LimitHit As Boolean = False
        Dim NotificationEnabled As Boolean = False
        Dim AccessKeys As String
        Dim TotalKeys As Long
        Dim TemplateFolder As Folder = New Folder()
        Dim fileObj As JalveTec.FSOScript.FileSystemObject = New JalveTec.FSOScript.FileSystemObject()

        'used to pull predefined templates
        TemplateFolder = JalveTec.FSOScript.FileSystemObject.GetFolder(component.GetDirValue("SkinsDir", False) & "Predefined\")
        Dim Template As File

        ' The login requirement runs first. A user who fails the CompareKeys check gets
        ' Error_Show(300) and no form.
        component.RequireLogin(component.Security("PortalsCreate"))

        TotalKeys = 0
        AccessKeys = ""
        If component.CompareKeys(component.Security("PortalsCreate"), False) = False Then
            Return component.Error_Show(300)
        End If

        ' Saving happens before the limit check and form rendering, so the same response still
        ' shows the form or the limit message afterward. The portal count below includes a portal
        ' saved in this request.
        If component.Request("DoAction") = "SavePortal" Then
            ' Builds the key list passed to the save call: every AccessKeys ID is wrapped in pipes
            ' and the entries are joined by commas. For example, IDs 3 and 7 give "|3|,|7|". An
            ' empty table leaves the string empty.
            TempDS = control.ExecuteSQL(1, "SELECT ID FROM AccessKeys ORDER BY KeyName")
            For Each RowPages In TempDS.Tables(0).Rows
                TotalKeys = TotalKeys + 1
                If TotalKeys = 1 Then
                    AccessKeys = AccessKeys & "|" & component.openNull(RowPages("ID")) & "|"
                Else
                    AccessKeys = AccessKeys & ",|" & component.openNull(RowPages("ID")) & "|"
                End If
            Next
            TempDS.Dispose()

            ' All portal fields are taken straight from the posted request values, along with the
            ' current session user ID.
            PUB_Portals_Save(False, component.Session_User_ID(), True, component.Request("CatID"), component.Request("PortalTitle"), component.Request("Description"), component.Request("DomainName"), component.Request("Template"), AccessKeys)
        End If

        ' The license limit compares the number of portal rows with Val of the serial's NumPortals
        ' value. For example, 5 rows against "5" sets LimitHit. When the table is empty the
        ' comparison is skipped, so the form is always shown.
        TempDS = control.ExecuteSQL(1, "SELECT PortalID FROM Portals")
        If TempDS.Tables(0).Rows.Count > 0 Then
            If TempDS.Tables(0).Rows.Count >= Val(component.Serial_Information(0, clsFunctions.enSerialReturn.NumPortals)) Then
                LimitHit = True
            End If
        End If
        TempDS.Dispose()

        ' The presence of a CategoriesModules row for ModuleID 60 decides whether the category
        ' dropdown and its CatID verification are included.
        TempDS = control.ExecuteSQL(1, "SELECT ModuleID FROM CategoriesModules WHERE ModuleID='60'")
        If TempDS.Tables(0).Rows.Count > 0 Then
            NotificationEnabled = True
        End If
        TempDS.Dispose()

        If LimitHit = True Then
            _htmlSB.Send("<p class=""errorMsg"">" & component.LangText("You are not authorized to add anymore Portals.") & "<br/>" & component.LangText("You must contact your sales representative to update your license key.") & "</p>")
        Else
            ' The Verify_Form calls form one chain: the first verified field gets "START" and
            ' Description gets "END". Because of this, START moves to PortalTitle when the
            ' category dropdown is absent.
            If NotificationEnabled = True Then
                _htmlSB.Send(component.Verify_Form("frmPortal", "CatID", "Category", "String", "START", "", "", "Verify", False, "1"))
                _htmlSB.Send(component.Verify_Form("frmPortal", "PortalTitle", "Title", "String", "", "", "", "Verify", False, "1"))
            Else
                _htmlSB.Send(component.Verify_Form("frmPortal", "PortalTitle", "Title", "String", "START", "", "", "Verify", False, "1"))
            End If
            _htmlSB.Send(component.Verify_Form("frmPortal", "Description", "Description", "String", "END", "", "", "Verify", False, "1"))

            _htmlSB.Send(component.startFieldset("upload.aspx?DoAction=SavePortal", "Signup for a Portal", "Portal", True, True, "", True))
            ' CatID starts empty. When the dropdown is shown, it targets this CatID field in
            ' frmPortal. The form posts to upload.aspx with DoAction=SavePortal.
            _htmlSB.Send(component.insHidden("CatID", ""))
            _htmlSB.Send(component.insHidden("UploadDirectory", "ImageDir"))
            _htmlSB.Send(component.insHidden("PageName", "portals.aspx"))
            _htmlSB.Send(component.insHidden("ModuleID", GetModuleID))
            If NotificationEnabled = True Then _htmlSB.Send(component.Category_Select_Dropdown(GetModuleID, , "frmPortal", "CatID"))

            _htmlSB.Send(component.makeLabel("Portal Title"))
            _htmlSB.Send(component.insTextbox("PortalTitle", "250", "100") & "<br/>")

            _htmlSB.Send(component.makeLabel("Description"))
            _htmlSB.Send(component.insTextbox("Description", "250", "60") & "<br/>")

            _htmlSB.Send(component.makeLabel("Select Language", False))
            _htmlSB.Send("<select name=""Language"">")
            _htmlSB.Send("<option value=""EN-US"">" & component.LangText("English (United States)") & "</option>")
            _htmlSB.Send("<option value=""NL-NL"">" & component.LangText("Dutch (The Netherlands)") & "</option>")
            _htmlSB.Send("<option value=""FR-CA"">" & component.LangText("French (Canada)") & "</option>")
            _htmlSB.Send("<option value=""FR-FR"">" & component.LangText("French (France)") & "</option>")
            _htmlSB.Send("<option value=""ms-MY"">" & component.LangText("Malaya (Malaysia)") & "</option>")
            _htmlSB.Send("<option value=""PT-BR"">" & component.LangText("Portuguese (Brazil)") & "</option>")
            _htmlSB.Send("<option value=""RU-RU"">" & component.LangText("Russian (Russia)") & "</option>")
            _htmlSB.Send("<option value=""ES-MX"">" & component.LangText("Spanish (Mexico)") & "</option>")
            _htmlSB.Send("<option value=""ES-ES"">" & component.LangText("Spanish (Spain)") & "</option>")
            _htmlSB.Send("</select><br/>")

            'Template
            _htmlSB.Send(component.makeLabel("Template", False))
            _htmlSB.Send("<select name=""Template"">")
            'next get skin predefined into dropdown
            For Each Template In TemplateFolder.Files
                ' Only files ending in ".master" are offered. The option value keeps the full file
                ' name, while the label drops the extension; for example, "Blue.master" is shown
                ' as "Blue".
                If Right(Template.Name, 7) = ".master" Then
                    _htmlSB.Send("<option value=""" & Template.Name & """>" & Replace(Template.Name, ".master", "") & "</option>")
                End If
            Next
            _htmlSB.Send("</select><br/>")

            _htmlSB.Send(component.LangText("Modules to enable:") & "<br/>")
            _htmlSB.Send("<table border=""0"" width=""95%"" align=""center""><tr>")
            ' Offered pages are the enabled PortalPages rows of PortalID '0' whose ModulesNPages
            ' entry is enabled and activated, excluding PageIDs 200 and 201.
            TempDS = control.ExecuteSQL(1, "SELECT PP.Enable,PP.PageID,PP.LinkText FROM PortalPages AS PP, ModulesNPages AS MP WHERE PP.PageID=MP.PageID AND MP.Enable='1' AND MP.Activated='1' AND PP.PortalID='0' AND PP.Enable='1' AND PP.PageID <> '201' AND PP.PageID <> '200' ORDER BY PP.LinkText")
            For Each RowPages In TempDS.Tables(0).Rows
                ' Two checkboxes go in each table row. A new row opens before every even-indexed
                ' item except the first, so items 0 and 1 share the first row and item 2 starts
                ' the next.
                If Counter Mod 2 = 0 AndAlso Counter > 0 Then
                    _htmlSB.Send("</tr><tr>")
                End If
                ' Each checkbox is named "Page" plus the PageID, carries the value 1 and starts
                ' checked.
                _htmlSB.Send("<td width=""50%"">" & component.insCheckbox("Page" & component.openNull(RowPages("PageID")), "1", "checked") & " " & component.openNull(RowPages("LinkText")) & "</td>")
                Counter = Counter + 1
            Next
            TempDS.Dispose()
            _htmlSB.Send("</tr></table>")
            ' The Save button calls the client-side Verify() produced by the Verify_Form chain
            ' above, rather than submitting directly.
            _htmlSB.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
            _htmlSB.Send(component.endFieldset())
        End If

        strReturn = _htmlSB.HTMLsource
        Return strReturn
    End Function
#End Region

End Class
