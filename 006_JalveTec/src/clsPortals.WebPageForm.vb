Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Math
Imports System.Drawing

Partial Public Class clsPortals

#Region "Web Pages"

    ''' <summary>
    ''' Handles the save when DoAction is SaveWPage, then builds the add or edit form for one page
    ''' of the current portal and returns its markup; the form posts back here with
    ''' DoAction=SaveWPage, so save and display share this method.
    ''' </summary>
    Public Function ADM_Portals_Web_Page_Modify() As String
        Dim projBlock As New StringBlock
        Dim strPageID As String = ""
        Dim strTitle As String = ""
        Dim strPageTitle As String = ""
        Dim strLinkText As String = ""
        Dim strContent As String = ""
        Dim lngMenuID As Long = 0
        Dim blnEnabled As Boolean = False
        Dim strDescription As String = ""
        Dim strKeywords As String = ""
        Dim strPortalIDs As String = ""
        Dim strRewriteURL As String = ""
        Dim tmpSql As String = ""
        Dim myTmpDS As New DataSet

        Select Case component.Request("DoAction", True)

            Case "SaveWPage"

                ' The lookup ignores Activated, so any existing row with this ID for the portal
                ' counts as an edit; only a missing row leads to an insert.
                tmpSql = "SELECT PageID FROM PortalPages WHERE PortalID='" & component.intPortalID & "' AND ID='" & component.FixWord(component.Request("ID", True)) & "'"
                myTmpDS = control.ExecuteSQL(1, tmpSql)
                If myTmpDS.Tables(0).Rows.Count = 0 Then
                    ' For a new page, the five names before |$$| pair in order with the five
                    ' values after it, so the row gets PageID 200, Activated 1, Weight 0,
                    ' UserPageName viewpage.aspx and the posted content. PageID 200 is what gives
                    ' the page a delete box and a URL button in the list.
                    component.UpdateRecord("PortalID,MenuID,Enable,LinkText,Description,Keywords,PageTitle,PortalIDs", "PortalPages", "PortalID,ID", component.intPortalID & "," & component.Request("ID", True), "PageID|%|Activated|%|Weight|%|UserPageName|%|PageText|$$|200|%|1|%|0|%|viewpage.aspx|%|" & component.Request("txtContent", True))

                    Dim myPageDS As New DataSet
                    ' The new row's ID is not returned by the insert, so the active row with the
                    ' highest ID for this portal is taken as the page just created and its rewrite
                    ' record is saved under that ID.
                    myPageDS = control.ExecuteSQL(1, "SELECT ID FROM PortalPages WHERE PortalID='" & component.intPortalID & "' AND Activated='1' ORDER BY ID DESC")
                    If myPageDS.Tables(0).Rows.Count > 0 Then
                        component.ISAPI_Save_Record(GetModuleID, component.openNull(myPageDS.Tables(0).Rows(0).Item("ID")), 1)
                    End If
                    myPageDS.Dispose()
                Else
                    ' For an existing page only PageText and Activated are set beyond the listed
                    ' form fields, so an edit also reactivates a deactivated row.
                    component.UpdateRecord("PortalID,MenuID,Enable,LinkText,Description,Keywords,PageTitle,PortalIDs", "PortalPages", "PortalID,ID", component.intPortalID & "," & component.Request("ID", True), "PageText|%|Activated|$$|" & component.Request("txtContent", True) & "|%|1")

                    component.ISAPI_Save_Record(GetModuleID, component.Request("ID", True), 1)
                End If
                ' The page cache is cleared before leaving, so the listing and public pages show
                ' the change at once.
                component.Cache_Remove()
                ' The redirect goes to the listing for the posted MenuID, so the code below never
                ' runs after a save.
                component.Redirect("/cwadmin/admportals.aspx?DoAction=WPages&MenuID=" & clsEncoding.UrlEncode(component.Request("MenuID", True)) & "&PortalID=" & component.intPortalID)
        End Select

        ' Only an active row loads into the form; an inactive or missing ID shows the Add form
        ' with empty fields.
        tmpSql = "SELECT PP.*," & component.ISAPI_SQL_Select("PP.ID", GetModuleID, False, 1) & " FROM PortalPages AS PP WHERE PP.PortalID='" & component.intPortalID & "' AND PP.ID='" & component.FixWord(component.Request("ID", True)) & "' AND PP.Activated='1'"
        myTmpDS = control.ExecuteSQL(1, tmpSql)
        If myTmpDS.Tables(0).Rows.Count = 0 Then
            ' A new page defaults to enabled, and its menu comes from the query string; Val gives
            ' 0 for a missing MenuID, which selects Not on a Menu.
            blnEnabled = True
            strTitle = "Add a Web Page"
            lngMenuID = Val(component.Request("MenuID", True))
        Else
            strTitle = "Edit Web Page"
            strPageID = component.openNull(myTmpDS.Tables(0).Rows(0).Item("PageID"))
            strRewriteURL = component.openNull(myTmpDS.Tables(0).Rows(0).Item("ISAPIURL"))
            strContent = component.openNull(myTmpDS.Tables(0).Rows(0).Item("PageText"))
            ' MenuID arrives as text from openNull and is converted to Long on assignment, so it
            ' must hold a number.
            lngMenuID = component.openNull(myTmpDS.Tables(0).Rows(0).Item("MenuID"))
            blnEnabled = component.openBoolean(myTmpDS.Tables(0).Rows(0).Item("Enable"))
            strLinkText = component.openNull(myTmpDS.Tables(0).Rows(0).Item("LinkText"))
            strDescription = component.openNull(myTmpDS.Tables(0).Rows(0).Item("Description"))
            strKeywords = component.openNull(myTmpDS.Tables(0).Rows(0).Item("Keywords"))
            strPageTitle = component.openNull(myTmpDS.Tables(0).Rows(0).Item("PageTitle"))
            strPortalIDs = component.openNull(myTmpDS.Tables(0).Rows(0).Item("PortalIDs"))
        End If
        myTmpDS.Dispose()

        ' Both helpers insert the value of a form field into the WYSIWYG editor object oEdit1 at
        ' its cursor. InsertNewest joins two field values, for example a feature tag plus a count.
        projBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
        projBlock.Send("function InsertNewest()")
        projBlock.Send("{")
        projBlock.Send("var text = document.frmWebPages.InsertNewestFeatures.value + document.frmWebPages.InsertNewestNum.value;")
        projBlock.Send("oEdit1.insertHTML(text);")
        projBlock.Send("}")
        projBlock.Send("function InsertFunctions()")
        projBlock.Send("{")
        projBlock.Send("var text = document.frmWebPages.dInsertFunctions.value;")
        projBlock.Send("oEdit1.insertHTML(text);")
        projBlock.Send("}")
        projBlock.Send("</script>")

        ' These three calls pass START first and END last; together they produce the Verify()
        ' function the Save button calls, checking that the content and link text are filled in
        ' before submitting frmWebPages.
        projBlock.Send(component.Verify_Form("frmWebPages", "txtContent", "Page Content", "WYSIWYG", "START", "", "", "Verify", False, "1"))
        projBlock.Send(component.Verify_Form("frmWebPages", "LinkText", "Link Text", "String", "", "", "", "Verify", False, "1"))

        ' The END call names SelPortals and GatherIDs, tying the check to the portal list drawn
        ' below for portal 0.
        projBlock.Send(component.Verify_Form("frmWebPages", "PortalIDs", "", "", "END", "SelPortals", "GatherIDs", "Verify", False, "1"))

        projBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
        ' The two functions switch between the Main and SEO tabs by toggling display. The editor
        ' span is hidden as well, because it sits inside the main block.
        projBlock.Send("function showPageMain()")
        projBlock.Send("{")
        projBlock.Send("document.getElementById('idEditor').style.display='';")
        projBlock.Send("document.getElementById('idPageMain').style.display='';")
        projBlock.Send("document.getElementById('idPageSEO').style.display='none';")
        projBlock.Send("}")
        projBlock.Send("function showPageSEO()")
        projBlock.Send("{")
        projBlock.Send("document.getElementById('idEditor').style.display='none';")
        projBlock.Send("document.getElementById('idPageMain').style.display='none';")
        projBlock.Send("document.getElementById('idPageSEO').style.display='';")
        projBlock.Send("}")
        projBlock.Send("</script>")

        ' The form name WebPages and the field names below must match what the save branch reads
        ' through Request, such as ID, MenuID and txtContent.
        projBlock.Send(component.startFieldset("/cwadmin/admportals.aspx?DoAction=SaveWPage", strTitle, "WebPages", True))
        projBlock.Send("| " & component.insHref("javascript:showPageMain()", "Main", "", True) & " | " & component.insHref("javascript:showPageSEO()", "SEO", "", True) & " |<br/><br/>")
        ' The request's ID travels back as a hidden field so the save updates the same row; on Add
        ' it is whatever ID was requested, possibly empty.
        projBlock.Send(component.insHidden("ID", component.Request("ID", True)))
        projBlock.Send(component.insHidden("PortalID", CStr(component.intPortalID)))

        projBlock.Send("<div id=""idPageSEO"" style=""display:none;"">")
        projBlock.Send(component.makeLabel("Page Title"))
        projBlock.Send(component.insTextbox("PageTitle", 300, 150, strPageTitle) & "<br/>")
        ' The rewrite URL field appears only when CompareKeys("2") holds and the portal ID is
        ' above 0.
        If component.CompareKeys("2") And component.intPortalID > 0 Then
            projBlock.Send(component.makeLabel("URL Rewrite"))
            projBlock.Send(component.insTextbox("ISAPIURL", 300, 100, strRewriteURL) & "<br/>")
        End If
        projBlock.Send(component.makeLabel("Description"))
        projBlock.Send(component.insTextarea("Description", 300, 40, strDescription) & "<br/>")
        projBlock.Send(component.makeLabel("Keywords"))
        projBlock.Send(component.insTextarea("Keywords", 300, 40, strKeywords) & "<br/>")
        projBlock.Send("</div>")

        projBlock.Send("<div id=""idPageMain"">")
        projBlock.Send(component.makeLabel("Link Text", True))
        projBlock.Send(component.insTextbox("LinkText", 300, 100, strLinkText) & "<br/>")

        ' These five PageIDs get a fixed menu of 0 and Enable of 1 as hidden fields, so they
        ' cannot be moved or disabled here. The listing shows them as always Yes with no toggle. A
        ' stored PageID of "33" gives Val 33 and takes this branch.
        If Val(strPageID) = 33 Or Val(strPageID) = 11 Or Val(strPageID) = 21 Or Val(strPageID) = 29 Or Val(strPageID) = 34 Then
            projBlock.Send(component.makeLabel("Menu", True))
            projBlock.Send(component.insHidden("MenuID", "0"))
            projBlock.Send(component.LangText("Not on a Menu", True) & "<br/>")
            projBlock.Send(component.makeLabel("Enabled", True))
            projBlock.Send(component.insHidden("Enable", "1"))
            projBlock.Send(component.LangText("Yes", True) & "<br/>")
        Else
            projBlock.Send(component.makeLabel("Menu", True))
            projBlock.Send("<select name=""MenuID"" class=""Dropdown"">")
            ' Each label uses the portal's SiteMenuN setting, the SiteMenu1 to SiteMenu7 answers
            ' in the setup form, and falls back to the translated "Site Menu N" when that setting
            ' is empty.
            projBlock.Send("<option value=""1""" & IIf(lngMenuID = 1, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu1") <> "", component.PortalSetup("SiteMenu1"), component.LangText("Site Menu ~~1~~", True)) & "</option>")
            projBlock.Send("<option value=""2""" & IIf(lngMenuID = 2, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu2") <> "", component.PortalSetup("SiteMenu2"), component.LangText("Site Menu ~~2~~", True)) & "</option>")
            projBlock.Send("<option value=""3""" & IIf(lngMenuID = 3, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu3") <> "", component.PortalSetup("SiteMenu3"), component.LangText("Site Menu ~~3~~", True)) & "</option>")
            projBlock.Send("<option value=""4""" & IIf(lngMenuID = 4, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu4") <> "", component.PortalSetup("SiteMenu4"), component.LangText("Site Menu ~~4~~", True)) & "</option>")
            projBlock.Send("<option value=""5""" & IIf(lngMenuID = 5, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu5") <> "", component.PortalSetup("SiteMenu5"), component.LangText("Site Menu ~~5~~", True)) & "</option>")
            projBlock.Send("<option value=""6""" & IIf(lngMenuID = 6, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu6") <> "", component.PortalSetup("SiteMenu6"), component.LangText("Site Menu ~~6~~", True)) & "</option>")
            projBlock.Send("<option value=""7""" & IIf(lngMenuID = 7, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu7") <> "", component.PortalSetup("SiteMenu7"), component.LangText("Site Menu ~~7~~", True)) & "</option>")
            ' Values 8 and 9 are fixed account menus with no configurable label, and 0 removes the
            ' page from every menu.
            projBlock.Send("<option value=""8""" & IIf(lngMenuID = 8, " selected=""selected""", "") & ">" & component.LangText("Account Info Top Menu", True) & "</option>")
            projBlock.Send("<option value=""9""" & IIf(lngMenuID = 9, " selected=""selected""", "") & ">" & component.LangText("Account Info Main Menu", True) & "</option>")
            projBlock.Send("<option value=""0""" & IIf(lngMenuID = 0, " selected=""selected""", "") & ">" & component.LangText("Not on a Menu", True) & "</option>")
            projBlock.Send("</select><br/>")

            projBlock.Send(component.makeLabel("Enabled", True))
            projBlock.Send("<select name=""Enable"" class=""Dropdown"">")
            ' The stored Enable flag picks which option is preselected; a new page arrives here
            ' with blnEnabled already True.
            If blnEnabled = True Then
                projBlock.Send("<option value=""1"" selected=""selected"">" & component.LangText("Yes", True) & "</option>")
                projBlock.Send("<option value=""0"">" & component.LangText("No", True) & "</option>")
            Else
                projBlock.Send("<option value=""1"">" & component.LangText("Yes", True) & "</option>")
                projBlock.Send("<option value=""0"" selected=""selected"">" & component.LangText("No", True) & "</option>")
            End If
            projBlock.Send("</select><br/>")
        End If

        ' The portal checklist appears only on portal 0, and its selection is what the END check
        ' gathers into PortalIDs on submit.
        If component.intPortalID = 0 Then
            projBlock.Send("<br/>" & component.makeLabel("List web pages in the following portals", False, True, True, True))
            projBlock.Send(component.GetPortalList(strPortalIDs, "frmWebPages") & "<br/>")
        End If

        ' The editor's field name txtContent is what the save branch stores as PageText.
        projBlock.Send("<span id=""idEditor"">" & component.insWYSIWYG("txtContent", 540, 350, "WebPages", strContent) & "</span><br/>")
        projBlock.Send("</div>")

        projBlock.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        projBlock.Send(component.endFieldset)
        ' The markup is handed back to the caller rather than written to the response.
        ADM_Portals_Web_Page_Modify = projBlock.HTMLsource
    End Function

#End Region

End Class
