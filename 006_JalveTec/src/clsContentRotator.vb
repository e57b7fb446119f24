' Builds the admin pages for rotating HTML content: a listing of entries with bulk-delete
' checkboxes, an add/edit form, and the routine that stores a posted entry. ADM_CR_Manage reads
' ContentRotator under the current module filters and links each row to the ModifyCR action with
' ContentID. ADM_CR_Modify loads that record, or defaults for a new one, and renders a form
' posting to the SaveCR action. ADM_CR_Save writes the posted fields through UpdateRecord,
' creating a new ID when none was posted. All three share the database and helper objects held by
' the instance and the fixed module ID.
#Region "Namespaces"

Imports System.Web

#End Region

Public Class clsContentRotator
#Region "ADM Content Rotator"
    ''' <summary>
    ''' Each ExecuteSQL call returns a DataSet whose first table holds the query rows, and every
    ''' query passes the module ID.
    ''' </summary>
    Private control As New clsDBOpen
    Private component As New clsFunctions
    ''' <summary>
    ''' Module ID 1 is passed to every query, to the filter helpers, and into the edit links and the
    ''' zone lookup.
    ''' </summary>
    Private Const GetModuleID As Long = 1
    
    Public Function ADM_CR_Manage() As String
        Dim results As New StringBlock
        Dim PageCounter As Integer = 0
        Dim strContentURL As String = ""
        Dim sql As String = ""
        Dim strZone As String = ""
        ' The returned fragment is joined straight after the table name and before ORDER BY, so an
        ' empty fragment leaves the listing unfiltered.
        sql = component.Filter_Where_Clause(GetModuleID, True, "")
        results.Send(component.Filter_Effect(GetModuleID))
        Dim rstContent As New DataSet
        rstContent = control.ExecuteSQL(GetModuleID, "SELECT * FROM ContentRotator" & sql & " ORDER BY DatePosted DESC")
        ' With no rows only the message is output, so no form, filter inputs or delete action are
        ' drawn.
        If rstContent.Tables(0).Rows.Count = 0 Then
            results.Send("<p class=""errorMsg"">" & component.LangText("No content have been added.", True) & "</p>")
        Else
            results.Send(component.startForm("/cwadmin/admcrotator.aspx?PortalID=" & component.intPortalID, "frmContent", "post", False, "", ""))
            results.Send(component.Filter_Inputs(GetModuleID))
            Dim ActionList As New ArrayList
            Dim ActionValues As New ArrayList
            ActionList.Add("Delete Content")
            ActionValues.Add("DeleteCR")
            ' Offers one bulk action, whose value DeleteCR is tied to the form field name DoAction
            ' and acts on the ContentID checkboxes ticked below.
            results.Send(component.drawFilterTable(ActionList, ActionValues, "frmContent", True, "DoAction"))
            results.Send(component.startTable(GetModuleID))
            results.Send(component.drawTitleBar("Manage Content", "4", "", True, "", True))
            results.Send(component.startRow(0, "", ""))
            ' The header checkbox passes its checked state to boxcheck to tick or clear every box
            ' in the form.
            results.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            results.Send(component.drawColumn(2, 0, "Zone", True, "", 0, "", "", "", "", True, "", "", ""))
            results.Send(component.drawColumn(3, 0, "Content", True, "", 0, "", "", "", "", True, "", "", ""))
            results.Send(component.drawColumn(4, 0, "Date Added", True, "", 0, "", "", "", "", True, "", "", ""))
            results.Send(component.endRow())
            Dim rstZone As New DataSet
            For Each rowContent As DataRow In rstContent.Tables(0).Rows
                ' The link keeps ContentID, module ID, the active filter query string and portal
                ' ID, so the edit page opens with the same filter.
                strContentURL = "/cwadmin/admcrotator.aspx?DoAction=ModifyCR&ContentID=" & component.openNull(rowContent("ContentID"), False) & "&ModuleID=" & GetModuleID & component.Filter_QueryString(GetModuleID, False) & "&PortalID=" & component.intPortalID
                ' The header row uses counter 0, so data rows are numbered 1, 2, 3 and so on.
                PageCounter = PageCounter + 1
                results.Send(component.startRow(PageCounter, "", ""))
                results.Send(component.drawColumn(1, PageCounter, component.insCheckbox("ContentID", component.openNull(rowContent("ContentID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                strZone = ""
                ' One zone lookup runs per content row, and rstZone is disposed each pass before
                ' the next query replaces it.
                rstZone = control.ExecuteSQL(GetModuleID, "SELECT ZoneName FROM TargetZones WHERE ZoneID='" & component.openNull(rowContent("ZoneID"), True) & "'")
                ' A missing zone leaves the Zone cell blank rather than failing.
                If rstZone.Tables(0).Rows.Count > 0 Then strZone = component.openNull(rstZone.Tables(0).Rows(0)("ZoneName"), False)
                rstZone.Dispose()
                results.Send(component.drawColumn(2, PageCounter, strZone, False, "", 0, strContentURL, "", "", "", True, "", "", ""))
                ' Tags are stripped before truncating, so at most 500 characters of plain text
                ' appear; shorter text is shown whole.
                results.Send(component.drawColumn(3, PageCounter, Left(component.RemoveHTML(component.openNull(rowContent("HTMLContent"), False)), 500), False, "", 0, strContentURL, "", "", "", True, "", "", ""))
                results.Send(component.drawColumn(4, PageCounter, component.openNull(rowContent("DatePosted"), False), False, "", 0, strContentURL, "", "", "", True, "", "", ""))
                results.Send(component.endRow())
            Next
            results.Send(component.endTable())
            results.Send(component.endForm())
        End If
        rstContent.Dispose()
        Return results.HTMLsource
    End Function
    ''' <summary>
    ''' Updates the record named by a posted ContentID, or makes a new ID from GetIdentity when the
    ''' field is empty.
    ''' </summary>
    Public Sub ADM_CR_Save()
        Dim ContentID As String = ""
        Dim CatIDs As String = ""
        If component.Request("ContentID", True) <> "" Then
            ContentID = component.Request("ContentID", True)
        Else
            ContentID = modIdentity.GetIdentity()
        End If
        If component.Request("CatIDs", True) <> "" Then
            CatIDs = component.Request("CatIDs", True)
        Else
            ' With no category chosen the stored value is |0|, the same default ADM_CR_Modify
            ' shows for a new entry.
            CatIDs = "|0|"
        End If
        ' The extra-fields argument puts the names, then |$$|, then the values, with |%| between
        ' items; for SelPageIDs |3| it reads PageIDs|%|CatIDs|$$||3||%||0|.
        component.UpdateRecord("ZoneID,PortalIDs,HTMLContent,DatePosted", "ContentRotator", "ContentID", ContentID, "PageIDs|%|CatIDs|$$|" & component.Request("SelPageIDs", True) & "|%|" & CatIDs, "ContentID|$$|" + ContentID)
    End Sub
    Public Function ADM_CR_Modify() As String
        Dim results As New StringBlock
        Dim TopLevel As Boolean = False
        Dim strFormTitle As String = ""
        Dim strZoneID As String = ""
        Dim strHTMLContent As String = ""
        Dim strCatIDs As String = ""
        Dim strPageIDs As String = ""
        Dim strPortalIDs As String = ""
        Dim strSelected As String = ""
        Dim rstContent As New DataSet
        ' The requested ContentID goes through FixWord before being quoted into the query; no
        ' match means a new entry.
        rstContent = control.ExecuteSQL(GetModuleID, "SELECT * FROM ContentRotator WHERE ContentID='" & component.FixWord(component.Request("ContentID", True)) & "'")
        If rstContent.Tables(0).Rows.Count > 0 Then
            strFormTitle = "Edit Content"
            strZoneID = component.openNull(rstContent.Tables(0).Rows(0)("ZoneID"), False)
            strCatIDs = component.openNull(rstContent.Tables(0).Rows(0)("CatIDs"), False)
            strPageIDs = component.openNull(rstContent.Tables(0).Rows(0)("PageIDs"), False)
            strPortalIDs = component.openNull(rstContent.Tables(0).Rows(0)("PortalIDs"), False)
            strHTMLContent = component.openNull(rstContent.Tables(0).Rows(0)("HTMLContent"), False)
        Else
            strFormTitle = "Add Content"
            ' A new entry starts targeted at |0| for both categories and portals.
            strCatIDs = "|0|"
            strPortalIDs = "|0|"
        End If
        rstContent.Dispose()
        results.Send(component.GetCategoryJavascript())
        ' START on the first call and END on the last bracket the three field checks, so their
        ' order matters; the Save button calls Verify.
        results.Send(component.Verify_Form("frmContentRotator", "SelPageIDs", "", "", "START", "SelPages", "GatherIDs", "Verify", False, "1", False, True))
        results.Send(component.Verify_Form("frmContentRotator", "PortalIDs", "", "", "", "SelPortals", "GatherIDs", "Verify", False, "1", False, True))
        results.Send(component.Verify_Form("frmContentRotator", "HTMLContent", "Content", "WYSIWYG", "END", "", "", "Verify", False, "1", False, True))
        results.Send(component.startFieldset("/cwadmin/admcrotator.aspx?DoAction=SaveCR&PortalID=" & component.intPortalID, strFormTitle, "ContentRotator", True, False, "", True, ""))
        ' Echoes the requested ContentID, which is empty for a new entry, so saving then creates a
        ' new record.
        results.Send(component.insHidden("ContentID", component.Request("ContentID", True), ""))
        results.Send(component.Filter_Inputs(GetModuleID))
        results.Send(component.makeLabel("Zone", False, True, False, False, "", "", ""))
        results.Send("<select name=""ZoneID"" class=""Dropdown"">")
        rstContent = control.ExecuteSQL(GetModuleID, "SELECT * FROM TargetZones WHERE ModuleID='" & GetModuleID & "' ORDER BY ZoneName")
        ' With no zones the form is still built, but it is discarded at the end in favour of an
        ' error.
        If rstContent.Tables(0).Rows.Count = 0 Then TopLevel = True
        For Each rowZone As DataRow In rstContent.Tables(0).Rows
            ' Comparing the stored zone ID as text preselects the current zone; a new entry has
            ' none selected.
            If strZoneID = component.openNull(rowZone("ZoneID"), False) Then
                strSelected = " selected=""selected"""
            Else
                strSelected = ""
            End If
            results.Send("<option value=""" & component.openNull(rowZone("ZoneID"), False) & """" & strSelected & ">" & component.openNull(rowZone("ZoneName"), False) & "</option>")
        Next
        rstContent.Dispose()
        results.Send("</select><br/>")
        results.Send(component.makeLabel("Target Ad to Category", False, True, False, False, "", "", ""))
        results.Send(component.GetCategoryList(strCatIDs) & "<br/>")
        results.Send(component.makeLabel("Target Ad to Pages", False, True, False, False, "", "", ""))
        results.Send(component.GetPagesList(strPageIDs, "frmContentRotator", False, True) & "<br/>")
        ' Portal targeting appears only when the setup value is exactly Enable and at least one
        ' portal exists; otherwise a hidden |0| ensures PortalIDs is still posted.
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            Dim rstPortals As New DataSet
            rstPortals = control.ExecuteSQL(GetModuleID, "SELECT * FROM Portals ORDER BY PortalTitle")
            If rstPortals.Tables(0).Rows.Count > 0 Then
                results.Send(component.makeLabel("Target Ad to Portals", False, True, False, False, "", "", ""))
                results.Send(component.GetPortalList(strPortalIDs, "frmContentRotator", True) & "<br/>")
            Else
                results.Send(component.insHidden("PortalIDs", "|0|", ""))
            End If
            rstPortals.Dispose()
        Else
            results.Send(component.insHidden("PortalIDs", "|0|", ""))
        End If
        results.Send(component.insWYSIWYG("HTMLContent", "540", "300", "ContentRotator", strHTMLContent, True, "", "1", True, False, False) & "<br/>")
        results.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        results.Send(component.endFieldset())
        ' Returns only the error message, replacing the whole built form, when no zones exist for
        ' this module.
        If TopLevel = True Then
            Return "<p class=""errorMsg"">" & component.LangText("You must add a zone before adding content.", True) & "</p>"
        Else
            Return results.HTMLsource
        End If
    End Function
#End Region
End Class
