Imports System.Web
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class clsPortals


    ''' <summary>
    ''' Returns the link editor's HTML. On a save postback it writes the record and redirects
    ''' instead. The caller must pass both the RequireLogin call and the CompareKeys check for the
    ''' AdminEditPage key. If CompareKeys fails, the function returns only the error markup for code
    ''' 300.
    ''' </summary>
    Public Function ADM_Portals_External_Link_Modify() As String

        Dim String1 As String
        Dim Dblock As New StringBlock()
        Dim intPageID As Long = 0
        Dim intMenuID As Long = 0
        Dim blnEnable As Boolean = False
        Dim strLinkText As String = ""
        Dim strTargetWindow As String = ""
        Dim strUserPageName As String = ""
        Dim DoAction As String = ""
        Dim dsData As DataSet
        Dim strSQL As String = ""

        component.RequireLogin(component.Security("AdminEditPage"), True, "", False)
        If component.CompareKeys(component.Security("AdminEditPage"), True, "") = False Then
            ADM_Portals_External_Link_Modify = component.Error_Show(300)
            Exit Function
        End If

        ' The save matches PortalPages on this portal and the posted PageID. The fifth argument
        ' lists extra fields before "$$" and their values after it, in the same order. That sets
        ' PageID 201, Activated 1, Weight 0, Enable 1, and UserPageName to the posted PageName.
        If component.Request("DoAction", True) = "SaveELink" Then
            component.UpdateRecord("PortalID,MenuID,TargetWindow,LinkText", "PortalPages", "PortalID,ID", component.intPortalID & "," & component.Request("PageID", True), "PageID|%|Activated|%|Weight|%|Enable|%|UserPageName|$$|201|%|1|%|0|%|1|%|" & component.Request("PageName", True), "")
            ' Sends the browser back to the WPages listing for the same portal.
            component.Redirect("/cwadmin/admportals.aspx?DoAction=WPages&PortalID=" & component.intPortalID)
        End If

        ' Emits the client validation for LinkText and PageName on frmMenuLinks. "START" and "END"
        ' bracket the two checks. The Save button below calls javascript:Verify(), so the form
        ' name and field names here must match the form and textboxes emitted later.
        Dblock.Send(component.Verify_Form("frmMenuLinks", "LinkText", "Link Text", "String", "START", "", "", "Verify", False, "1", False, True))
        Dblock.Send(component.Verify_Form("frmMenuLinks", "PageName", "Page URL", "String", "END", "", "", "Verify", False, "1", False, True))

        dsData = New DataSet()
        ' Only an activated row of this portal with the posted ID fills the form. With no match,
        ' for example a new link posting PageID 0, the defaults below are used.
        strSQL = "SELECT * FROM PortalPages WHERE PortalID=" & component.intPortalID & " AND ID='" & component.FixWord(component.Request("PageID", True)) & "' AND Activated='1'"
        dsData = control.ExecuteSQL(1, strSQL)
        If dsData.Tables(0).Rows.Count = 0 Then
            ' New link defaults: menu 3 preselected, enabled, and target window "_parent".
            intPageID = 0
            intMenuID = 3
            blnEnable = True
            strLinkText = ""
            strUserPageName = ""
            strTargetWindow = "_parent"
            DoAction = "Add"
        Else
            ' Values are read through openNull with False. ID and MenuID are converted when
            ' assigned to the Long locals.
            intPageID = component.openNull(dsData.Tables(0).Rows(0)("ID"), False)
            intMenuID = component.openNull(dsData.Tables(0).Rows(0)("MenuID"), False)
            blnEnable = component.openBoolean(dsData.Tables(0).Rows(0)("Enable"))
            strLinkText = component.openNull(dsData.Tables(0).Rows(0)("LinkText"), False)
            strUserPageName = component.openNull(dsData.Tables(0).Rows(0)("UserPageName"), False)
            strTargetWindow = component.openNull(dsData.Tables(0).Rows(0)("TargetWindow"), False)
            DoAction = "Edit"
        End If
        ' The DataSet is disposed only after every needed value has been copied into locals.
        dsData.Dispose()

        ' The form posts to the same admin page with DoAction=SaveELink. That is what routes the
        ' next request into the save branch above.
        Dblock.Send(component.startForm("/cwadmin/admportals.aspx?DoAction=SaveELink&PortalID=" & component.intPortalID, "frmMenuLinks", "post", False, "", ""))
        ' The hidden PageID carries 0 for a new link or the row's ID for an edit. The save keys
        ' its match on this value.
        Dblock.Send(component.insHidden("PageID", intPageID, ""))
        Dblock.Send("<table align=""center"" class=""Table"">")
        Dblock.Send("<tr class=""TableTitle"">")
        Dblock.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Create Menu Link", True) & "</b></td>")
        Dblock.Send("</tr><tr class=""TableBody1"">")
        Dblock.Send("<td><b>" & component.LangText("Menu", True) & "</b></td>")
        Dblock.Send("<td><select name=""MenuID"" class=""Dropdown"">")
        ' Options 1 to 7 show the portal's SiteMenuN setup value, or a default label when it is
        ' blank. The option whose value equals intMenuID is marked selected: a new link with
        ' intMenuID 3 preselects the third option. IIf evaluates both branches, so PortalSetup is
        ' read before the choice is made.
        Dblock.Send("<option value=""1""" & IIf(intMenuID = 1, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu1") <> "", component.PortalSetup("SiteMenu1"), "Top Menu 1") & "</option>")
        Dblock.Send("<option value=""2""" & IIf(intMenuID = 2, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu2") <> "", component.PortalSetup("SiteMenu2"), "Top Menu 2") & "</option>")
        Dblock.Send("<option value=""3""" & IIf(intMenuID = 3, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu3") <> "", component.PortalSetup("SiteMenu3"), "Site Menu 1") & "</option>")
        Dblock.Send("<option value=""4""" & IIf(intMenuID = 4, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu4") <> "", component.PortalSetup("SiteMenu4"), "Site Menu 2") & "</option>")
        Dblock.Send("<option value=""5""" & IIf(intMenuID = 5, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu5") <> "", component.PortalSetup("SiteMenu5"), "Site Menu 3") & "</option>")
        Dblock.Send("<option value=""6""" & IIf(intMenuID = 6, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu6") <> "", component.PortalSetup("SiteMenu6"), "Site Menu 4") & "</option>")
        Dblock.Send("<option value=""7""" & IIf(intMenuID = 7, " selected=""selected""", "") & ">" & IIf(component.PortalSetup("SiteMenu7") <> "", component.PortalSetup("SiteMenu7"), "Site Menu 5") & "</option>")
        ' Options 8, 9 and 0 use fixed language text rather than setup values.
        Dblock.Send("<option value=""8""" & IIf(intMenuID = 8, " selected=""selected""", "") & ">" & component.LangText("Account Info Top Menu", True) & "</option>")
        Dblock.Send("<option value=""9""" & IIf(intMenuID = 9, " selected=""selected""", "") & ">" & component.LangText("Account Info Main Menu", True) & "</option>")
        Dblock.Send("<option value=""0""" & IIf(intMenuID = 0, " selected=""selected""", "") & ">" & component.LangText("Not on a Menu", True) & "</option>")
        Dblock.Send("</select></td>")
        Dblock.Send("</tr><tr class=""TableBody1"">")
        Dblock.Send("<td><b>" & component.LangText("Link Text", True) & "</b></td>")
        Dblock.Send("<td>" & component.insTextbox("LinkText", "300", "50", strLinkText, "Textbox", "", "", "", "", "") & "</td>")
        Dblock.Send("</tr><tr class=""TableBody1"">")
        Dblock.Send("<td><b>" & component.LangText("Page URL", True) & "</b></td>")
        Dblock.Send("<td>" & component.insTextbox("PageName", "300", "200", strUserPageName, "Textbox", "", "", "", "", "") & "</td>")
        Dblock.Send("</tr><tr class=""TableBody1"">")
        Dblock.Send("<td><b>" & component.LangText("Target Window", True) & "</b></td>")
        Dblock.Send("<td>" & component.insTextbox("TargetWindow", "300", "50", strTargetWindow, "Textbox", "", "", "", "", "") & "</td>")
        Dblock.Send("</tr><tr class=""TableBody1"">")
        ' Cancel goes back in browser history without posting anything.
        Dblock.Send("<td colspan=""2"" align=""center""><table border=""0""><tr><td>" & component.InsButton("Cancel", "javascript:history.back(1)", "", "", "", "", "") & "</td>")
        Dblock.Send("<td>" & component.InsButton("Save", "javascript:Verify()", "", "", "", "", "") & "</td></tr></table></td>")
        Dblock.Send("</tr></table>")
        Dblock.Send(component.endForm())

        ' HTMLsource returns everything sent to the block, in the order it was sent.
        ADM_Portals_External_Link_Modify = Dblock.HTMLsource
    End Function

    ''' <summary>
    ''' Moves the page named by Request "ID" to Request "NewWeight" within its menu, then renumbers
    ''' the other pages around it in two passes.
    ''' </summary>
    Public Sub ADM_Portals_Web_Pages_Weight()

        Dim dsData As DataSet
        Dim strSQL As String = ""
        Dim intWeight As Long = 0

        dsData = New DataSet()
        ' First pass: the other activated pages in the same menu with a non-empty UserPageName,
        ' ordered by weight then link text, get consecutive weights 1, 2, 3 and so on. This closes
        ' gaps and breaks ties. Val turns a non-numeric MenuID into 0.
        strSQL = "SELECT ID,Weight,UserPageName,MenuID FROM PortalPages WHERE PortalID='" & component.intPortalID & "' AND ID <> '" & component.FixWord(component.Request("ID", True)) & "' AND UserPageName <> '' AND MenuID='" & Val(component.Request("MenuID", True)) & "' AND Activated='1' ORDER BY Weight, LinkText"
        dsData = control.ExecuteSQL(1, strSQL)
        If dsData.Tables(0).Rows.Count > 0 Then
            Dim rowData As DataRow
            For Each rowData In dsData.Tables(0).Rows
                intWeight = intWeight + 1
                control.ExecuteSQL(0, "UPDATE PortalPages SET Weight='" & intWeight & "' WHERE PortalID='" & component.intPortalID & "' AND ID='" & component.openNull(rowData("ID"), True) & "' AND Activated='1'")
            Next
        End If
        dsData.Dispose()

        ' The moved page then takes the requested weight as posted.
        control.ExecuteSQL(0, "UPDATE PortalPages SET Weight='" & component.FixWord(component.Request("NewWeight", True)) & "' WHERE PortalID='" & component.intPortalID & "' AND ID='" & component.FixWord(component.Request("ID", True)) & "' AND Activated='1'")

        ' Second pass: other pages whose renumbered weight is at or above NewWeight are pushed to
        ' NewWeight+1, +2 and so on. Example: A, B and C hold 1, 2 and 3, and D moves to 2. The
        ' first pass keeps A=1, B=2, C=3, then D=2. The second pass picks B and C and sets B=3,
        ' C=4, giving the order A, D, B, C.
        strSQL = "SELECT ID,Weight,UserPageName,MenuID FROM PortalPages WHERE PortalID='" & component.intPortalID & "' AND ID <> '" & component.FixWord(component.Request("ID", True)) & "' AND Weight >= '" & component.FixWord(component.Request("NewWeight", True)) & "' AND UserPageName <> '' AND MenuID='" & Val(component.Request("MenuID", True)) & "' AND Activated='1' ORDER BY Weight, LinkText"
        dsData = control.ExecuteSQL(1, strSQL)
        If dsData.Tables(0).Rows.Count > 0 Then
            ' The counter starts at the numeric value of NewWeight. A non-numeric value makes Val
            ' return 0, so shifted pages start at 1.
            intWeight = CLng(Val(component.Request("NewWeight", True)))
            Dim rowData As DataRow
            For Each rowData In dsData.Tables(0).Rows
                intWeight = intWeight + 1
                control.ExecuteSQL(0, "UPDATE PortalPages SET Weight='" & intWeight & "' WHERE PortalID='" & component.intPortalID & "' AND ID='" & component.openNull(rowData("ID"), True) & "' AND Activated='1'")
            Next
        End If
        dsData.Dispose()
        ' The cache is cleared only after every weight update has run.
        component.Cache_Remove()
    End Sub

    ''' <summary>
    ''' Serializes the setup form into one string of uppercase tags and stores it as this portal's
    ''' SETTINGS script row.
    ''' </summary>
    Public Sub ADM_Setup_Save()
        Dim strSettings As String = ""

        ' Each value is HTML-encoded, so input containing angle brackets cannot open or close a
        ' tag inside the block. Empty fields still produce an empty tag pair.
        strSettings &= "<FULLNAME>" & clsEncoding.HTMLEncode(component.Request("FullName", True)) & "</FULLNAME>"
        strSettings &= "<EMAILADDRESS>" & clsEncoding.HTMLEncode(component.Request("EmailAddress", True)) & "</EMAILADDRESS>"
        strSettings &= "<COMPANYNAME>" & clsEncoding.HTMLEncode(component.Request("CompanyName", True)) & "</COMPANYNAME>"
        strSettings &= "<COMPANYSLOGAN>" & clsEncoding.HTMLEncode(component.Request("CompanySlogan", True)) & "</COMPANYSLOGAN>"
        strSettings &= "<STREET>" & clsEncoding.HTMLEncode(component.Request("Street", True)) & "</STREET>"
        strSettings &= "<CITY>" & clsEncoding.HTMLEncode(component.Request("City", True)) & "</CITY>"
        strSettings &= "<STATE>" & clsEncoding.HTMLEncode(component.Request("State", True)) & "</STATE>"
        strSettings &= "<POSTALCODE>" & clsEncoding.HTMLEncode(component.Request("PostalCode", True)) & "</POSTALCODE>"
        strSettings &= "<SITECOUNTER>" & clsEncoding.HTMLEncode(component.Request("SiteCounter", True)) & "</SITECOUNTER>"
        ' SiteMenu1 to SiteMenu7 are the same names the link editor passes to PortalSetup for its
        ' menu captions.
        strSettings &= "<SITEMENU1>" & clsEncoding.HTMLEncode(component.Request("SiteMenu1", True)) & "</SITEMENU1>"
        strSettings &= "<SITEMENU2>" & clsEncoding.HTMLEncode(component.Request("SiteMenu2", True)) & "</SITEMENU2>"
        strSettings &= "<SITEMENU3>" & clsEncoding.HTMLEncode(component.Request("SiteMenu3", True)) & "</SITEMENU3>"
        strSettings &= "<SITEMENU4>" & clsEncoding.HTMLEncode(component.Request("SiteMenu4", True)) & "</SITEMENU4>"
        strSettings &= "<SITEMENU5>" & clsEncoding.HTMLEncode(component.Request("SiteMenu5", True)) & "</SITEMENU5>"
        strSettings &= "<SITEMENU6>" & clsEncoding.HTMLEncode(component.Request("SiteMenu6", True)) & "</SITEMENU6>"
        strSettings &= "<SITEMENU7>" & clsEncoding.HTMLEncode(component.Request("SiteMenu7", True)) & "</SITEMENU7>"
        strSettings &= "<SITELANG>" & clsEncoding.HTMLEncode(component.Request("SiteLang", True)) & "</SITELANG>"
        strSettings &= "<WEBSITELAYOUT>" & clsEncoding.HTMLEncode(component.Request("WebsiteLayout", True)) & "</WEBSITELAYOUT>"
        strSettings &= "<STARTCLASS>" & clsEncoding.HTMLEncode(component.Request("StartClass", True)) & "</STARTCLASS>"
        ' The row is matched on PortalID and ScriptType SETTINGS. ScriptType, ScriptName and
        ' ScriptText are set to SETTINGS, "Setup Options" and the tag block.
        component.UpdateRecord("PortalID", "PortalScripts", "PortalID,ScriptType", component.intPortalID & ",SETTINGS", "ScriptType|%|ScriptName|%|ScriptText|$$|SETTINGS|%|Setup Options|%|" & strSettings, "")
        ' Clears the cache after the write, as the weight method does.
        component.Cache_Remove()
    End Sub
End Class
