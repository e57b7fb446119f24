''' <summary>
''' Runs a multi-step content approval workflow. USR_Approval_Check either approves a submission at
''' once or, through USR_Approval_Chain_Start, stores its fields as an XML snapshot in ApprovalXML
''' and emails the first approver of the matching chain. Each approver opens USR_Approval_Main,
''' where USR_Approval_Content renders the snapshot as editable fields, and posts a decision to
''' USR_Approval_Save. Save either mails the next approver by weight or, after the last one, applies
''' the posted values to the module's records and deletes the snapshot. The ADM_ methods let
''' administrators list, edit and delete chains and pending items.
''' </summary>
Public Class clsApproval
    ''' <summary>
    ''' Database helper used by the methods here; ExecuteSQL is given 1 where the code reads the
    ''' returned DataSet and 0 where it only writes.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Request, HTML-building, settings, email and redirect helpers used throughout; its
    ''' intPortalID scopes links and chain lookups to the current portal.
    ''' </summary>
    Private component As New clsFunctions
    Const GetModuleID As Long = 0
    ''' <summary>
    ''' Builds the HTML list of pending ApprovalXML items, one row per item with its chain name and
    ''' a resend link. With fromDashboard True the checkbox column and delete filter are left out,
    ''' and the resend and paging links point at dashboard.aspx instead of admapproval.aspx. A
    ''' Resend=Yes request is handled before the list is drawn, so its confirmation appears above
    ''' the table.
    ''' </summary>
    Public Function ADM_Approval_Waiting(ByVal fromDashboard As Boolean) As String
        Dim sb As New StringBlock
        Dim ds As New DataSet
        Dim PageNum As Integer = 0
        Dim RecNum As Integer = 0
        Dim RecCount As Integer = 0
        Dim RecPerPage As Integer = 0
        Dim PageCount As Integer = 0
        Dim LastRec As Integer = 0
        Dim Counter As Integer = 0
        Dim strEditLink As String = ""

        Dim arrFilters As New ArrayList
        Dim arrFilterVals As New ArrayList
        ' Resend trace: USR_Approval_Check gets forceEmail True and passes it to
        ' USR_Approval_Chain_Start, which then skips the ApprovalXML insert and the redirect;
        ' because the resend link also carries XMLID, the email points at the existing pending
        ' item. The mail goes to the first approver of the matching chain by weight, not to
        ' whichever approver the item last reached. If no chain matches the module and portal,
        ' Check instead marks the content approved directly.
        If component.Request("Resend", True) = "Yes" Then
            Me.USR_Approval_Check(Val(component.Request("ModuleID", True)), component.Request("UniqueID", True), True)
            sb.Send("<p align=""center""><b>" & component.LangText("An email has been sent out.", True) & "</b></p>")
        End If
        ' Inner join on ApproveID: a pending item whose chain no longer exists has no Approvals
        ' row and is not listed. Ordering by XMLID gives a fixed row order so the page slices
        ' below line up between requests.
        ds = control.ExecuteSQL(1, "SELECT AX.*,A.ChainName FROM ApprovalXML AS AX,Approvals AS A WHERE A.ApproveID=AX.ApproveID ORDER BY AX.XMLID")
        ' With no pending items only the message is sent: no form, table or pager.
        If ds.Tables(0).Rows.Count = 0 Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("No approval chains have been added.", True) & "</p>")
        Else
            ' The form posts back to admapproval.aspx; the filter table puts its chosen value,
            ' DeleteWaiting here, into the DoAction field, and the checked XMLID boxes go with it.
            sb.Send(component.startForm("/cwadmin/admapproval.aspx?PortalID=" & component.intPortalID, "frmApproval", "post"))

            sb.Send(component.insHidden("Page", component.Request("Page", True)))

            ' The dashboard view offers resending only: no delete filter here and no checkbox
            ' column below.
            If Not fromDashboard Then
                arrFilters.Add("Delete approvals")
                arrFilterVals.Add("DeleteWaiting")
                sb.Send(component.drawFilterTable(arrFilters, arrFilterVals, "frmApproval", False, "DoAction"))
            End If
            sb.Send(component.startTable())
            ' Title bar spans four columns: checkbox, chain name, module and resend link.
            sb.Send(component.drawTitleBar("Manage Waiting for Approvals", "4", "", True))
            sb.Send(component.startRow)

            'start heading
            sb.Send(component.drawColumn(1, , IIf(Not fromDashboard, component.insCheckbox("checkall", "1", , , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), ""), True))
            sb.Send(component.drawColumn(2, , "Chain Name", True))
            ' Labelled Module Name, but each row fills this column with the item's numeric
            ' ModuleID.
            sb.Send(component.drawColumn(3, , "Module Name", True))
            sb.Send(component.drawColumn(4, , "Resend Email", True))
            'end heading
            sb.Send(component.endRow)
            '---- checks for number of records -----

            PageNum = Val(component.Request("Page", True)) 'the page user requests
            ' Subtracting one makes RecPerPage an inclusive offset: with a setting of 20 it
            ' becomes 19 and page 1 shows rows 0 to 19, twenty rows. If the setting is empty or 0,
            ' RecPerPage becomes -1, LastRec on page 1 is -1 and the loop draws no rows.
            RecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1 'records per page.
            RecCount = ds.Tables(0).Rows.Count 'total number of records found
            PageCount = If(RecPerPage > 0, CInt(RecCount / RecPerPage), 0) 'total number of pages

            If RecCount Mod 20 <> 0 Then
                PageCount += 0
            End If

            ' Page 0, negative pages and non-numeric values (Val gives 0) all count as page 1, and
            ' PageNum is reset so the pager below marks page 1.
            If PageNum <= 1 Then 'determine first record to display
                RecNum = 0
                PageNum = 1
            Else
                ' Adding PageNum - 1 puts back the one row per page lost by the minus one above.
                ' Setting 20, page 2: (2*19 - 19) + 1 = 20, so page 2 starts at row 20; page 3:
                ' (57 - 19) + 2 = 40.
                RecNum = ((PageNum * RecPerPage) - RecPerPage) + (PageNum - 1)
            End If

            ' Inclusive end index: page 2 with RecPerPage 19 runs rows 20 to 39, twenty rows.
            LastRec = RecNum + RecPerPage 'determine which is the last record to display
            ' Clamps the end to the last row when fewer rows remain: with 25 rows, page 2 gives
            ' LastRec 39, clamped to 24. When RecCount equals LastRec exactly (say 39 rows) no
            ' clamp happens, and the Exit For below stops at index 39 before it is read.
            If RecCount < LastRec Then
                LastRec = RecCount - 1
            End If
            '---- end check for number of records
            Counter = 1
            For i As Integer = RecNum To LastRec
                '----- start drawing records ------
                If ds.Tables(0).Rows.Count = i Then
                    ' Only the equality case reaches here; a page past the end already has a start
                    ' above the clamped end, so the loop never runs (25 rows, page 3: For 40 To
                    ' 24).
                    Exit For
                End If
                ' Counter is 1 before the loop and is raised first, so the first data row passes 2
                ' to startRow and drawColumn; the heading calls pass no counter at all.
                Counter += 1
                ' The edit link carries ModuleID, read by ADM_Approval_Waiting_Modify to choose
                ' the field set, and XMLID, read by USR_Approval_Content to load the snapshot; the
                ' current page number is URL-encoded into it as well.
                strEditLink = "/cwadmin/admapproval.aspx?DoAction=WaitingModify&ModuleID=" & component.openNull(ds.Tables(0).Rows(i).Item("ModuleID"), False) & "&XMLID=" & component.openNull(ds.Tables(0).Rows(i).Item("XMLID"), False) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID
                sb.Send(component.startRow(Counter))
                ' All checkboxes share the name XMLID, so the checked values arrive as one
                ' comma-separated value that ADM_Approval_Waiting_Delete splits.
                sb.Send(component.drawColumn(1, Counter, IIf(Not fromDashboard, component.insCheckbox("XMLID", component.openNull(ds.Tables(0).Rows(i).Item("XMLID"), False)), ""), False))
                sb.Send(component.drawColumn(2, Counter, component.openNull(ds.Tables(0).Rows(i).Item("ChainName"), False), False, , , strEditLink))
                sb.Send(component.drawColumn(3, Counter, component.openNull(ds.Tables(0).Rows(i).Item("ModuleID"), False), False))
                If fromDashboard Then
                    ' Dashboard resend link: reloads the dashboard with Resend=Yes plus the item's
                    ' ModuleID and UniqueID, read by the resend branch at the top of this method,
                    ' and its XMLID, read later by USR_Approval_Chain_Start.
                    sb.Send(component.drawColumn(4, Counter, component.insHref("/cwadmin/dashboard.aspx?DoAction=WaitingApproval&Resend=Yes&ModuleID=" & component.openNull(ds.Tables(0).Rows(i).Item("ModuleID"), False) & "&UniqueID=" & component.openNull(ds.Tables(0).Rows(i).Item("UniqueID"), False) & "&XMLID=" & component.openNull(ds.Tables(0).Rows(i).Item("XMLID"), False) & "&PortalID=" & component.intPortalID, "Resend Email"), False))
                Else
                    ' Same resend parameters, pointed at the Waiting view of admapproval.aspx.
                    sb.Send(component.drawColumn(4, Counter, component.insHref("/cwadmin/admapproval.aspx?DoAction=Waiting&Resend=Yes&ModuleID=" & component.openNull(ds.Tables(0).Rows(i).Item("ModuleID"), False) & "&UniqueID=" & component.openNull(ds.Tables(0).Rows(i).Item("UniqueID"), False) & "&XMLID=" & component.openNull(ds.Tables(0).Rows(i).Item("XMLID"), False) & "&PortalID=" & component.intPortalID, "Resend Email"), False))
                End If

                sb.Send(component.endRow)
                '----- end drawing records -------
            Next

            sb.Send(component.endTable)
            sb.Send(component.endForm)
            ' The pager receives the reduced RecPerPage, not the raw setting, and a base URL
            ' ending in & so further query parameters can follow.
            sb.Send(component.PageList(RecCount, RecPerPage, PageNum, IIf(fromDashboard, "/cwadmin/dashboard.aspx?DoAction=WaitingApproval", "/cwadmin/admapproval.aspx?DoAction=Waiting") & "&PortalID=" & component.intPortalID & "&"))
        End If
        ds.Dispose()
        ADM_Approval_Waiting = sb.HTMLsource
    End Function
    ''' <summary>
    ''' Lists approval chains by name with checkboxes for bulk delete and an edit link on name and
    ''' date; paging uses the same row arithmetic as ADM_Approval_Waiting.
    ''' </summary>
    Public Function ADM_Approval_Main() As String
        Dim sb As New StringBlock
        Dim ds As New DataSet
        Dim PageNum As Integer = 0
        Dim RecNum As Integer = 0
        Dim RecCount As Integer = 0
        Dim RecPerPage As Integer = 0
        Dim PageCount As Integer = 0
        Dim LastRec As Integer = 0
        Dim Counter As Integer = 0
        Dim strEditLink As String = ""

        Dim arrFilters As New ArrayList
        Dim arrFilterVals As New ArrayList

        ds = control.ExecuteSQL(1, "SELECT * FROM Approvals ORDER BY ChainName")
        ' With no chains only the message is rendered, without form or pager.
        If ds.Tables(0).Rows.Count = 0 Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("No approval chains have been added.", True) & "</p>")
        Else
            sb.Send(component.startForm("/cwadmin/admapproval.aspx?PortalID=" & component.intPortalID, "frmApproval", "post"))

            sb.Send(component.insHidden("Page", component.Request("Page", True)))

            ' DeleteApproval is the value the filter places in DoAction; the checked ApproveID
            ' boxes are posted with it.
            arrFilters.Add("Delete approval chains")
            arrFilterVals.Add("DeleteApproval")
            sb.Send(component.drawFilterTable(arrFilters, arrFilterVals, "frmApproval", False, "DoAction"))
            sb.Send(component.startTable())
            ' Three columns: checkbox, chain name, date posted.
            sb.Send(component.drawTitleBar("Manage Approval Chains", "3", "", True))
            sb.Send(component.startRow)

            'start heading
            sb.Send(component.drawColumn(1, , component.insCheckbox("checkall", "1", , , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            sb.Send(component.drawColumn(2, , "Chain Name", True))
            sb.Send(component.drawColumn(3, , "Date Posted", True))
            'end heading
            sb.Send(component.endRow)
            '---- checks for number of records -----

            PageNum = Val(component.Request("Page", True)) 'the page user requests
            ' Same inclusive offset as in ADM_Approval_Waiting: a setting of 20 gives 19, and
            ' pages then start at rows 0, 20, 40.
            RecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1 'records per page.
            RecCount = ds.Tables(0).Rows.Count 'total number of records found
            PageCount = If(RecPerPage > 0, CInt(RecCount / RecPerPage), 0) 'total number of pages

            If RecCount Mod 20 <> 0 Then
                PageCount += 0
            End If

            If PageNum <= 1 Then 'determine first record to display
                RecNum = 0
                PageNum = 1
            Else
                ' Page 2 with a setting of 20: (38 - 19) + 1 = 20.
                RecNum = ((PageNum * RecPerPage) - RecPerPage) + (PageNum - 1)
            End If

            LastRec = RecNum + RecPerPage 'determine which is the last record to display
            ' With 45 chains and page 3, LastRec 59 becomes 44; the case where RecCount equals
            ' LastRec is left to the Exit For below.
            If RecCount < LastRec Then
                LastRec = RecCount - 1
            End If
            '---- end check for number of records
            Counter = 1
            For i As Integer = RecNum To LastRec
                '----- start drawing records ------
                If ds.Tables(0).Rows.Count = i Then
                    Exit For
                End If
                Counter += 1
                ' ADM_Approval_Modify looks up this ApproveID; an ID with no matching row switches
                ' that page into Add mode.
                strEditLink = "/cwadmin/admapproval.aspx?DoAction=ApprovalModify&ApproveID=" & component.openNull(ds.Tables(0).Rows(i).Item("ApproveID"), False) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID
                sb.Send(component.startRow(Counter))
                ' Checked ApproveID values arrive comma-separated for ADM_Approval_Delete.
                sb.Send(component.drawColumn(1, Counter, component.insCheckbox("ApproveID", component.openNull(ds.Tables(0).Rows(i).Item("ApproveID"), False)), False))
                sb.Send(component.drawColumn(2, Counter, component.openNull(ds.Tables(0).Rows(i).Item("ChainName"), False), False, , , strEditLink))
                ' The date column links to the same edit page as the name.
                sb.Send(component.drawColumn(3, Counter, component.openNull(ds.Tables(0).Rows(i).Item("DatePosted"), False), False, , , strEditLink))
                sb.Send(component.endRow)
                '----- end drawing records -------
            Next

            sb.Send(component.endTable)
            sb.Send(component.endForm)
            ' Paging links return to the Approval view of admapproval.aspx.
            sb.Send(component.PageList(RecCount, RecPerPage, PageNum, "/cwadmin/admapproval.aspx?DoAction=Approval&PortalID=" & component.intPortalID & "&"))
        End If
        ds.Dispose()
        ADM_Approval_Main = sb.HTMLsource
    End Function
    ''' <summary>
    ''' Deletes each chain listed in the comma-separated ApproveID request value together with its
    ''' approver rows. Pending ApprovalXML items of that chain stay in the table; the waiting list's
    ''' join on Approvals stops showing them.
    ''' </summary>
    Public Sub ADM_Approval_Delete()
        Dim arrApproval() As String
        Dim i As Integer
        ' An empty ApproveID still yields a one-element array holding the empty string, so the
        ' loop runs once with ApproveID=''.
        arrApproval = Split(component.Request("ApproveID", True), ",")
        For i = 0 To UBound(arrApproval)
            ' Each ID goes through component.FixWord before being placed between quotes; the chain
            ' row and its ApprovalEmails rows are removed by two separate statements.
            control.ExecuteSQL(0, "DELETE FROM Approvals WHERE ApproveID='" & component.FixWord(arrApproval(i)) & "'")
            control.ExecuteSQL(0, "DELETE FROM ApprovalEmails WHERE ApproveID='" & component.FixWord(arrApproval(i)) & "'")
        Next
    End Sub
    ''' <summary>
    ''' Removes the pending items whose XMLIDs are posted as a comma-separated list; no module table
    ''' is changed here, so the content rows they referred to keep whatever state they had.
    ''' </summary>
    Public Sub ADM_Approval_Waiting_Delete()
        Dim arrApproval() As String
        Dim i As Integer
        ' As in ADM_Approval_Delete, an empty value still runs one delete with XMLID=''.
        arrApproval = Split(component.Request("XMLID", True), ",")
        For i = 0 To UBound(arrApproval)
            control.ExecuteSQL(0, "DELETE FROM ApprovalXML WHERE XMLID='" & component.FixWord(arrApproval(i)) & "'")
        Next
    End Sub
    ''' <summary>
    ''' Admin preview of one pending item: ModuleID chooses the field set and USR_Approval_Content
    ''' loads the item from the XMLID in the request; an unknown module or a missing item renders
    ''' Error_Show(100) instead of fields.
    ''' </summary>
    Public Function ADM_Approval_Waiting_Modify() As String
        Dim sb As New StringBlock
        sb.Send(USR_Approval_Content(Val(component.Request("ModuleID", True))))
        ' FromAdmin=True is the flag USR_Approval_Save checks, together with CompareKeys, to apply
        ' content at once instead of walking the chain.
        sb.Send("<p align=""center""><b>" & component.insHref("/cwadmin/admapproval.aspx?DoAction=ApproveContent&FromAdmin=True&PortalID=" & component.intPortalID, "Approve Content") & "</b></p>")
        ADM_Approval_Waiting_Modify = sb.HTMLsource
    End Function
    ''' <summary>
    ''' Add or edit form for one chain and, on DoAction=ApprovalSave, its save step. The chain's ID
    ''' is fixed when the form is drawn, a new identity in Add mode, and posted back in a hidden
    ''' field, so the save knows which chain and which approver rows to replace.
    ''' </summary>
    Public Function ADM_Approval_Modify() As String
        Dim sb As New StringBlock
        Dim dg As New DataSet
        Dim ds As New DataSet
        Dim strTitle As String = ""
        Dim strModules As String = ""
        Dim strPortals As String = ""
        Dim strID As String = ""
        Dim strName As String = ""
        Dim intNum As Integer = 0
        ' Save path: chain fields go through UpdateRecord keyed on ApproveID, then the approver
        ' list is rebuilt from scratch rather than matched row by row.
        If component.Request("DoAction", True) = "ApprovalSave" Then
            component.UpdateRecord("ApproveID,ChainName,ModuleIDs,PortalIDs,DatePosted", "Approvals", "ApproveID", component.Request("ApproveID", True))
            ' Delete-then-insert means a name cleared on the form drops that approver. Every save
            ' gives all approvers new EmailIDs, so an approval link mailed before the save no
            ' longer finds its ApprovalEmails row in USR_Approval_Main.
            control.ExecuteSQL(0, "DELETE FROM ApprovalEmails WHERE ApproveID='" & component.FixWord(component.Request("ApproveID", True)) & "'")
            ' Reads the ten form rows; a row is stored only when both name and email are filled,
            ' so a row with just one of them is dropped. Only rows 1 to 10 are read, whatever the
            ' form showed.
            For i As Integer = 1 To 10
                If component.Request("ApprovalName" & i, True) <> "" And component.Request("ApprovalEmail" & i, True) <> "" Then
                    ' Weight is stored as typed; USR_Approval_Check takes the lowest Weight as
                    ' first approver and USR_Approval_Save picks the lowest Weight above the
                    ' current one as the next.
                    control.ExecuteSQL(0, "INSERT INTO ApprovalEmails (EmailID,ApproveID,FullName,EmailAddress,Weight) VALUES('" & GetIdentity() & "','" & component.FixWord(component.Request("ApproveID", True)) & "','" & component.FixWord(component.Request("ApprovalName" & i, True)) & "','" & component.FixWord(component.Request("ApprovalEmail" & i, True)) & "','" & component.FixWord(component.Request("Weight" & i, True)) & "')")
                End If
            Next
            component.Redirect("/cwadmin/admapproval.aspx?DoAction=Approval&PortalID=" & component.intPortalID)
        End If
        ' Add versus edit is decided by whether the posted ApproveID matches a row, not by a
        ' separate flag.
        ds = control.ExecuteSQL(1, "SELECT * FROM Approvals WHERE ApproveID='" & component.FixWord(component.Request("ApproveID", True)) & "'")
        If ds.Tables(0).Rows.Count > 0 Then
            strTitle = "Edit Approval Chain"
            strModules = component.openNull(ds.Tables(0).Rows(0).Item("ModuleIDs"), False)
            strPortals = component.openNull(ds.Tables(0).Rows(0).Item("PortalIDs"), False)
            strID = component.openNull(ds.Tables(0).Rows(0).Item("ApproveID"), False)
            strName = component.openNull(ds.Tables(0).Rows(0).Item("ChainName"), False)
        Else
            strTitle = "Add Approval Chain"
            ' New chains default to the portal list |0|. IDs are stored pipe-wrapped so
            ' USR_Approval_Check can match one with LIKE '%|n|%' without |1| matching inside |10|.
            strPortals = "|0|"
            ' The new ID is created now and carried in the hidden ApproveID field, so the
            ' ApprovalSave post passes this same ID to UpdateRecord and to the approver inserts.
            strID = GetIdentity()
        End If
        ds.Dispose()
        ' These four calls build one client-side routine named Verify, opened by START and closed
        ' by END, which the button at the bottom runs; the middle two use GatherIDs on the module
        ' and portal selectors, so START must stay first and END last.
        sb.Send(component.Verify_Form("frmApproval", "ChainName", "Chain Name", "String", "START", , , "Verify", False))
        sb.Send(component.Verify_Form("frmApproval", "ModuleIDs", "", , , "SelModules", "GatherIDs", "Verify", False))
        sb.Send(component.Verify_Form("frmApproval", "PortalIDs", "", , , "SelPortals", "GatherIDs", "Verify", False))
        sb.Send(component.Verify_Form("frmApproval", "", , , "END", "", "", "Verify", False))
        sb.Send(component.startFieldset("/cwadmin/admapproval.aspx?PortalID=" & component.intPortalID & "&DoAction=ApprovalSave", strTitle, "Approval"))
        sb.Send(component.insHidden("ApproveID", strID))
        sb.Send(component.insHidden("Page", component.Request("Page", True)))
        sb.Send(component.makeLabel("Chain Name", True, True))
        sb.Send(component.insTextbox("ChainName", "200", "100", strName) & "<br/>")

        sb.Send(component.LangText("Modules to show approval chain in") & "<br/>")
        ' Module checklist preset from the stored pipe-wrapped ModuleIDs; empty in Add mode.
        sb.Send(component.GetModuleList("Approval", strModules, "frmApproval"))
        ' Portal choice is offered only when portals are enabled and at least one exists;
        ' otherwise a hidden PortalIDs of |0| is posted, and the save writes |0| over any stored
        ' portal list.
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            dg = control.ExecuteSQL(1, "SELECT * FROM Portals ORDER BY PortalTitle")
            If dg.Tables(0).Rows.Count > 0 Then
                sb.Send(component.LangText("Apply approval chains in the following selected Portals") & "<br/>")
                sb.Send(component.GetPortalList(strPortals, "frmApproval", True))
            Else
                sb.Send(component.insHidden("PortalIDs", "|0|"))
            End If
            dg.Dispose()
        Else
            sb.Send(component.insHidden("PortalIDs", "|0|"))
        End If
        ' Approver table: stored approvers first, then blank rows up to ten.
        sb.Send("<br/><table class=""Table"" border=""0"" cellspacing=""0"" cellpadding=""0"" align=""center"">")
        sb.Send(component.drawTitleBar("Add Approval Names / Email Addresses", "3", "", True))
        sb.Send("<tr class=""TableHeader"">")
        sb.Send("<td><b>" & component.LangText("Approval Names", True) & "</b></td>")
        sb.Send("<td><b>" & component.LangText("Approval Emails", True) & "</b></td>")
        sb.Send("<td><b>" & component.LangText("Order", True) & "</b></td>")
        sb.Send("</tr>")

        ' Looked up by the posted ApproveID, so in Add mode no rows come back and all ten rows are
        ' blank. Ordered by Weight then FullName, the same leading keys USR_Approval_Check uses to
        ' find the first approver.
        ds = control.ExecuteSQL(1, "SELECT * FROM ApprovalEmails WHERE ApproveID='" & component.FixWord(component.Request("ApproveID", True)) & "' ORDER BY Weight,FullName")
        For Each dr As DataRow In ds.Tables(0).Rows
            intNum += 1
            sb.Send("<tr class=""TableBody1"">")
            sb.Send("<td>" & component.insTextbox("ApprovalName" & intNum, "160", "100", component.openNull(dr("FullName"), False)) & "</td>")
            sb.Send("<td>" & component.insTextbox("ApprovalEmail" & intNum, "160", "100", component.openNull(dr("EmailAddress"), False)) & "</td>")
            ' The order box shows the row's position, not the stored Weight, so a save renumbers
            ' the chain 1 to n: stored weights 5, 5 and 9 come back as 1, 2 and 3, and two
            ' approvers that shared a weight become separate steps.
            sb.Send("<td>" & component.insTextbox("Weight" & intNum, "50", "2", intNum) & "</td>")
            sb.Send("</tr>")
        Next
        ds.Dispose()
        ' Pads to ten rows and continues the numbering: with 3 stored approvers the blanks are
        ' rows 4 to 10. With ten or more stored, 10 - intNum is zero or less and no blank rows are
        ' added.
        For i As Integer = 1 To 10 - intNum
            sb.Send("<tr class=""TableBody1"">")
            sb.Send("<td>" & component.insTextbox("ApprovalName" & i + intNum, "160", "100", "") & "</td>")
            sb.Send("<td>" & component.insTextbox("ApprovalEmail" & i + intNum, "160", "100", "") & "</td>")
            ' Val on both operands keeps this a numeric sum: after three stored rows the first
            ' blank shows 1 + 3 = 4.
            sb.Send("<td>" & component.insTextbox("Weight" & i + intNum, "50", "2", Val(i) + Val(intNum)) & "</td>")
            sb.Send("</tr>")
        Next
        sb.Send("</table>")
        ' The Save button runs the Verify routine built above instead of submitting the form
        ' directly.
        sb.Send(component.FieldsetButtons("javascript:Verify()", True))
        sb.Send(component.endFieldset)
        ADM_Approval_Modify = sb.HTMLsource
    End Function
    ''' <summary>
    ''' Approver page reached from the emailed link. On DoAction=USRSaveApprove it hands the post to
    ''' USR_Approval_Save and shows a result message; otherwise it checks the EmailID and draws the
    ''' review form whose fields that save step reads back.
    ''' </summary>
    Public Function USR_Approval_Main() As String
        Dim sb As New StringBlock
        Dim ds As DataSet
        Dim dt As DataSet
        If component.Request("DoAction", True) = "USRSaveApprove" Then
            ' ModuleID comes from the hidden field written by the form below; Save reads Approve,
            ' EmailID, XMLID and the content fields from the same post.
            Me.USR_Approval_Save(Val(component.Request("ModuleID", True)))
            ' The message follows only the posted answer; it is shown even when Save found no
            ' matching approver or item and changed nothing.
            If component.Request("Approve", True) = "Yes" Then
                sb.Send("<p class=""successMsg"">" & component.LangText("You have successfully approved this content.", True) & "</p>")
            Else
                sb.Send("<p class=""successMsg"">" & component.LangText("You have not approved this content, however the content is still in your database as unaapproved.", True) & "</p>")
            End If
        Else
            ds = New DataSet
            ' Only the EmailID is looked up here; Save later requires it to belong to the same
            ' chain as the posted XMLID before acting.
            ds = control.ExecuteSQL(1, "SELECT * FROM ApprovalEmails WHERE EmailID='" & component.FixWord(component.Request("EmailID", True)) & "'")
            If ds.Tables(0).Rows.Count = 0 Then
                sb.Send(component.Error_Show(100))
            Else
                ' Posts back here with DoAction=USRSaveApprove; the hidden fields carry the IDs
                ' Save needs, alongside content fields named after the snapshot's XML tags.
                sb.Send(component.startFieldset("/cwadmin/admapproval.aspx?DoAction=USRSaveApprove", "Approve", "Approve"))
                sb.Send(component.insHidden("ApproveID", component.Request("ApproveID", True)))
                sb.Send(component.insHidden("XMLID", component.Request("XMLID", True)))
                sb.Send(component.insHidden("EmailID", component.Request("EmailID", True)))
                sb.Send(component.insHidden("ModuleID", component.Request("ModuleID", True)))
                dt = New DataSet
                ' UniqueID, the key of the content row under review, is copied from the pending
                ' item into the form.
                dt = control.ExecuteSQL(1, "SELECT UniqueID FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                If dt.Tables(0).Rows.Count > 0 Then
                    sb.Send(component.insHidden("UniqueID", component.openNull(dt.Tables(0).Rows(0).Item("UniqueID"), False)))
                End If
                dt.Dispose()
                ' Editable content fields; on the last approval their posted values, including any
                ' changes made here, are what gets written.
                sb.Send(Me.USR_Approval_Content(Val(component.Request("ModuleID", True))))
                sb.Send("<br/><hr width=""100%""/><br/>")
                sb.Send(component.makeLabel("Your Name", False, True))
                sb.Send(component.openNull(ds.Tables(0).Rows(0).Item("FullName"), False) & "<br/>")
                sb.Send(component.makeLabel("Your Email", False, True))
                sb.Send(component.openNull(ds.Tables(0).Rows(0).Item("EmailAddress"), False) & "<br/>")
                sb.Send(component.makeLabel("Approve", False, True))
                ' Save acts only when this select posts Yes; any other answer leaves the item and
                ' content untouched.
                sb.Send(component.insSelect_YN("Approve", True) & "<br/>")
                ' Submits the form by the name frmApprove, the same form name the category and
                ' country controls in the content fields refer to.
                sb.Send(component.FieldsetButtons("javascript:document.frmApprove.submit()", False, "Continue"))
                sb.Send(component.endFieldset)
            End If
            ds.Dispose()
        End If
        USR_Approval_Main = sb.HTMLsource
    End Function
    ''' <summary>
    ''' Sends one approval email for a module's content and, on a first submission, stores it. With
    ''' no XMLID in the request it builds an XML snapshot from the posted fields and inserts it
    ''' under a new XMLID; with an XMLID present, as on a chain step or resend, it reuses that ID
    ''' and stores nothing. The email links to USR_Approval_Main with chain, item, approver and
    ''' module IDs. forceEmail suppresses both insert and redirect; noRedirect suppresses only the
    ''' redirect.
    ''' </summary>
    Public Sub USR_Approval_Chain_Start(ByVal intModuleID As Long, ByVal strApproveID As String, _
    ByVal strEmail As String, ByVal strUniqueID As String, ByVal strEmailID As String, _
    Optional ByVal forceEmail As Boolean = False, Optional ByVal noRedirect As Boolean = False)
        Dim strProcessURL As String = ""
        Dim strFrom As String
        Dim strDate As String
        Dim strXML As String = ""
        Dim strSubject As String = ""
        Dim strMessage As String
        Dim strRedirect As String
        Dim sqlDescription As String = ""
        ' A fresh ID is drawn on every call and replaced by a posted XMLID below, so the emailed
        ' link always names the item the approver has to review.
        Dim strXMLID As String = GetIdentity()
        Dim arrFields() As String = Nothing
        strFrom = component.Setup(991, "AdminEmailAddress")
        ' Timestamp shifted by the TimeOffset setting in hours: with 3, a post at 10:00 server
        ' time is dated 13:00.
        strDate = DateAdd(DateInterval.Hour, Val(component.Setup(992, "TimeOffset")), Date.Now)
        strRedirect = ""

        ' Whether XMLID is posted is the switch for every later step: snapshot building, the
        ' insert and the ID placed in the link.
        If component.Request("XMLID", True) <> "" Then
            strXMLID = component.Request("XMLID", True)
        End If

        ' Each case sets the snapshot tags, the email text and the page to redirect to; the tags
        ' are the names USR_Approval_Content gives its controls and USR_Approval_Save reads back.
        ' A module ID with no case leaves XML, subject and process URL empty, so the item is
        ' stored with empty XMLData, mailed with an empty subject, and no redirect follows.
        Select Case intModuleID
            Case 10 'library
                If component.Request("XMLID", True) = "" Then
                    ' Values are HTML-encoded so a < or & typed by the user stays text inside its
                    ' tag; USR_Approval_Content decodes the HTML-format fields again before
                    ' editing.
                    strXML &= "<CATID>" & clsEncoding.HTMLEncode(component.Request("CatID", True)) & "</CATID>"
                    strXML &= "<CATTYPE>" & clsEncoding.HTMLEncode(component.Request("CatType", True)) & "</CATTYPE>"
                    ' The portal comes from the current request context, not from a form field.
                    strXML &= "<PORTALID>" & clsEncoding.HTMLEncode(CStr(component.intPortalID)) & "</PORTALID>"
                    strXML &= "<FIELD1>" & clsEncoding.HTMLEncode(component.Request("Field1", True)) & "</FIELD1>"
                    strXML &= "<FIELD2>" & clsEncoding.HTMLEncode(component.Request("Field2", True)) & "</FIELD2>"
                    strXML &= "<FIELD3>" & clsEncoding.HTMLEncode(component.Request("Field3", True)) & "</FIELD3>"
                    strXML &= "<FIELD4>" & clsEncoding.HTMLEncode(component.Request("Field4", True)) & "</FIELD4>"
                    strXML &= "<FILENAME>" & clsEncoding.HTMLEncode(component.Request("FileName", True)) & "</FILENAME>"
                    ' USERID is the session user at submission; on apply, Save passes the posted
                    ' USERID through GetUserID before storing it.
                    strXML &= "<USERID>" & clsEncoding.HTMLEncode(component.Session_User_ID()) & "</USERID>"
                    ' New library files enter the snapshot with zero downloads.
                    strXML &= "<DOWNLOADS>0</DOWNLOADS>"
                    strXML &= "<DATEPOSTED>" & clsEncoding.HTMLEncode(strDate) & "</DATEPOSTED>"
                End If
                sqlDescription = component.LangText("There is a file waiting to be added or updated on your web site.", True) & "<br/><br/>"
                strSubject = component.LangText("File Waiting for Approval", True)
                strProcessURL = "library.aspx?DoAction=WaitingApproval"
            ' Matchmaker and profiles (63) build the same five tags; they differ only in email
            ' text, redirect page and, on apply, the target table.
            Case 18 'matchmaker
                If component.Request("XMLID", True) = "" Then
                    strXML &= "<ABOUTME>" & clsEncoding.HTMLEncode(component.Request("AboutMe", True)) & "</ABOUTME>"
                    strXML &= "<ABOUTMYMATCH>" & clsEncoding.HTMLEncode(component.Request("AboutMyMatch", True)) & "</ABOUTMYMATCH>"
                    strXML &= "<DATEPOSTED>" & clsEncoding.HTMLEncode(strDate) & "</DATEPOSTED>"
                    strXML &= "<PORTALID>" & clsEncoding.HTMLEncode(CStr(component.intPortalID)) & "</PORTALID>"
                    strXML &= "<USERID>" & clsEncoding.HTMLEncode(component.Session_User_ID()) & "</USERID>"
                End If
                sqlDescription = component.LangText("There is a profile waiting to be added or updated on your web site.", True) & "<br/><br/>"
                strSubject = component.LangText("Profile Waiting for Approval", True)
                strProcessURL = "matchmaker.aspx?DoAction=WaitingApproval"
            ' Links keep name, URL and description; Save writes them to LinksWebsites keyed by
            ' LinkID.
            Case 19 'links
                If component.Request("XMLID", True) = "" Then
                    strXML &= "<CATID>" & clsEncoding.HTMLEncode(component.Request("CatID", True)) & "</CATID>"
                    strXML &= "<LINKNAME>" & clsEncoding.HTMLEncode(component.Request("LinkName", True)) & "</LINKNAME>"
                    strXML &= "<LINKURL>" & clsEncoding.HTMLEncode(component.Request("LinkURL", True)) & "</LINKURL>"
                    strXML &= "<DESCRIPTION>" & clsEncoding.HTMLEncode(component.Request("Description", True)) & "</DESCRIPTION>"
                    strXML &= "<DATEPOSTED>" & clsEncoding.HTMLEncode(strDate) & "</DATEPOSTED>"
                    strXML &= "<PORTALID>" & clsEncoding.HTMLEncode(CStr(component.intPortalID)) & "</PORTALID>"
                    strXML &= "<USERID>" & clsEncoding.HTMLEncode(component.Session_User_ID()) & "</USERID>"
                End If
                sqlDescription = component.LangText("There is a website waiting to be added or updated on your web site.", True) & "<br/><br/>"
                strSubject = component.LangText("Website Waiting for Approval", True)
                strProcessURL = "links.aspx?DoAction=WaitingApproval"
            Case 20 'local
                Dim intMaxCats As Integer = 0
                Dim intCtr As Integer
                If component.Request("XMLID", True) = "" Then
                    ' Local listings may carry several categories, CatID1 to CatIDn with n from
                    ' BusinessMaxCat; 0 or an empty setting means one. Only filled categories get
                    ' a tag: with n=3 and CatID2 blank, the snapshot has CATID1 and CATID3.
                    intMaxCats = Val(component.Setup(0, "BusinessMaxCat"))
                    If intMaxCats = 0 Then
                        intMaxCats = 1
                    End If
                    For intCtr = 1 To intMaxCats
                        If component.Request("CatID" & intCtr, True) <> "" Then
                            strXML &= "<CATID" & intCtr & ">" & clsEncoding.HTMLEncode(component.Request("CatID" & intCtr, True)) & "</CATID" & intCtr & ">"
                        End If
                    Next
                    strXML &= "<BUSINESSNAME>" & clsEncoding.HTMLEncode(component.Request("BusinessName", True)) & "</BUSINESSNAME>"
                    strXML &= "<CONTACTEMAIL>" & clsEncoding.HTMLEncode(component.Request("ContactEmail", True)) & "</CONTACTEMAIL>"
                    strXML &= "<PHONENUMBER>" & clsEncoding.HTMLEncode(component.Request("PhoneNumber", True)) & "</PHONENUMBER>"
                    strXML &= "<SITEURL>" & clsEncoding.HTMLEncode(component.Request("SiteURL", True)) & "</SITEURL>"
                    strXML &= "<DESCRIPTION>" & clsEncoding.HTMLEncode(component.Request("Description", True)) & "</DESCRIPTION>"
                    strXML &= "<ADDRESS>" & clsEncoding.HTMLEncode(component.Request("Address", True)) & "</ADDRESS>"
                    strXML &= "<CITY>" & clsEncoding.HTMLEncode(component.Request("City", True)) & "</CITY>"
                    strXML &= "<STATE>" & clsEncoding.HTMLEncode(component.Request("State", True)) & "</STATE>"
                    strXML &= "<ZIPCODE>" & clsEncoding.HTMLEncode(component.Request("ZipCode", True)) & "</ZIPCODE>"
                    strXML &= "<COUNTRY>" & clsEncoding.HTMLEncode(component.Request("Country", True)) & "</COUNTRY>"
                    strXML &= "<DATEPOSTED>" & clsEncoding.HTMLEncode(strDate) & "</DATEPOSTED>"
                    strXML &= "<PORTALID>" & clsEncoding.HTMLEncode(CStr(component.intPortalID)) & "</PORTALID>"
                    strXML &= "<USERID>" & clsEncoding.HTMLEncode(component.Session_User_ID()) & "</USERID>"
                    strXML &= "<FULLDESCRIPTION>" & clsEncoding.HTMLEncode(component.Request("FullDescription", True)) & "</FULLDESCRIPTION>"
                    strXML &= "<ALBUMID>" & clsEncoding.HTMLEncode(component.Request("AlbumID", True)) & "</ALBUMID>"
                End If
                sqlDescription = component.LangText("There is a business waiting to be added or updated on your web site.", True) & "<br/><br/>"
                strSubject = component.LangText("Business Waiting for Approval", True)
                strProcessURL = "businesses.aspx?DoAction=WaitingApproval"
            Case 35 'articles
                Dim cArticles As clsLayout
                If component.Request("XMLID", True) = "" Then
                    cArticles = New clsLayout
                    ' Article tags are the module 35 layout field names from clsLayout, so the
                    ' snapshot follows whatever layout is configured; empty entries in the list
                    ' are skipped.
                    arrFields = Split(cArticles.modLayout_Fields(35, "FieldName"), ",")
                    For i As Integer = 0 To UBound(arrFields)
                        If arrFields(i) <> "" Then
                            ' Each tag is named after the field and filled from the request value
                            ' of the same name.
                            strXML &= "<" & arrFields(i) & ">" & clsEncoding.HTMLEncode(component.Request(arrFields(i), True)) & "</" & arrFields(i) & ">"
                        End If
                    Next
                End If
                sqlDescription = component.LangText("There is an article waiting to be added or updated on your web site.", True) & "<br/><br/>"
                strSubject = component.LangText("Article Waiting for Approval", True)
                strProcessURL = "articles.aspx?DoAction=WaitingApproval"
            ' Gallery photos keep category, caption and file name; the file is shown as an image
            ' link in review, not as an input.
            Case 52 'gallery
                If component.Request("XMLID", True) = "" Then
                    strXML &= "<CATID>" & clsEncoding.HTMLEncode(component.Request("CatID", True)) & "</CATID>"
                    strXML &= "<CAPTION>" & clsEncoding.HTMLEncode(component.Request("Caption", True)) & "</CAPTION>"
                    strXML &= "<FILENAME>" & clsEncoding.HTMLEncode(component.Request("FileName", True)) & "</FILENAME>"
                    strXML &= "<DATEPOSTED>" & clsEncoding.HTMLEncode(strDate) & "</DATEPOSTED>"
                    strXML &= "<PORTALID>" & clsEncoding.HTMLEncode(CStr(component.intPortalID)) & "</PORTALID>"
                    strXML &= "<USERID>" & clsEncoding.HTMLEncode(component.Session_User_ID()) & "</USERID>"
                End If
                sqlDescription = component.LangText("There is a photo waiting to be added or updated on your web site.", True) & "<br/><br/>"
                strSubject = component.LangText("Photo Waiting for Approval", True)
                strProcessURL = "gallery.aspx?DoAction=WaitingApproval"
            Case 63 'profiles
                If component.Request("XMLID", True) = "" Then
                    strXML &= "<ABOUTME>" & clsEncoding.HTMLEncode(component.Request("AboutMe", True)) & "</ABOUTME>"
                    strXML &= "<ABOUTMYMATCH>" & clsEncoding.HTMLEncode(component.Request("AboutMyMatch", True)) & "</ABOUTMYMATCH>"
                    strXML &= "<DATEPOSTED>" & clsEncoding.HTMLEncode(strDate) & "</DATEPOSTED>"
                    strXML &= "<PORTALID>" & clsEncoding.HTMLEncode(CStr(component.intPortalID)) & "</PORTALID>"
                    strXML &= "<USERID>" & clsEncoding.HTMLEncode(component.Session_User_ID()) & "</USERID>"
                End If
                sqlDescription = component.LangText("There is a profile waiting to be added or updated on your web site.", True) & "<br/><br/>"
                strSubject = component.LangText("Profile Waiting for Approval", True)
                strProcessURL = "profiles.aspx?DoAction=WaitingApproval"
            ' Vouchers carry the most fields; category, prices, dates and contact data are written
            ' back by Save to the Vouchers row keyed by VoucherID.
            Case 65 'vouchers 
                If component.Request("XMLID", True) = "" Then
                    strXML &= "<CATID>" & clsEncoding.HTMLEncode(component.Request("CatID", True)) & "</CATID>"
                    strXML &= "<BUYTITLE>" & clsEncoding.HTMLEncode(component.Request("BuyTitle", True)) & "</BUYTITLE>"
                    strXML &= "<SHORTDESCRIPTION>" & clsEncoding.HTMLEncode(component.Request("ShortDescription", True)) & "</SHORTDESCRIPTION>"
                    strXML &= "<LONGDESCRIPTION>" & clsEncoding.HTMLEncode(component.Request("LongDescription", True)) & "</LONGDESCRIPTION>"
                    strXML &= "<SALEPRICE>" & clsEncoding.HTMLEncode(component.Request("SalePrice", True)) & "</SALEPRICE>"
                    strXML &= "<REGULARPRICE>" & clsEncoding.HTMLEncode(component.Request("RegularPrice", True)) & "</REGULARPRICE>"
                    strXML &= "<QUANTITY>" & clsEncoding.HTMLEncode(component.Request("Quantity", True)) & "</QUANTITY>"
                    strXML &= "<REDEMPTIONSTART>" & clsEncoding.HTMLEncode(component.Request("RedemptionStart", True)) & "</REDEMPTIONSTART>"
                    strXML &= "<REDEMPTIONEND>" & clsEncoding.HTMLEncode(component.Request("RedemptionEnd", True)) & "</REDEMPTIONEND>"
                    strXML &= "<PURCHASECODE>" & clsEncoding.HTMLEncode(component.Request("PurchaseCode", True)) & "</PURCHASECODE>"
                    strXML &= "<SALESTAX>" & clsEncoding.HTMLEncode(component.Request("SalesTax", True)) & "</SALESTAX>"
                    strXML &= "<BUSINESSNAME>" & clsEncoding.HTMLEncode(component.Request("BusinessName", True)) & "</BUSINESSNAME>"
                    strXML &= "<ADDRESS>" & clsEncoding.HTMLEncode(component.Request("Address", True)) & "</ADDRESS>"
                    strXML &= "<CITY>" & clsEncoding.HTMLEncode(component.Request("City", True)) & "</CITY>"
                    strXML &= "<STATE>" & clsEncoding.HTMLEncode(component.Request("State", True)) & "</STATE>"
                    strXML &= "<ZIPCODE>" & clsEncoding.HTMLEncode(component.Request("ZipCode", True)) & "</ZIPCODE>"
                    strXML &= "<COUNTRY>" & clsEncoding.HTMLEncode(component.Request("Country", True)) & "</COUNTRY>"
                    strXML &= "<CONTACTEMAIL>" & clsEncoding.HTMLEncode(component.Request("ContactEmail", True)) & "</CONTACTEMAIL>"
                    strXML &= "<CONTACTNAME>" & clsEncoding.HTMLEncode(component.Request("ContactName", True)) & "</CONTACTNAME>"
                    strXML &= "<PHONENUMBER>" & clsEncoding.HTMLEncode(component.Request("PhoneNumber", True)) & "</PHONENUMBER>"
                    strXML &= "<DAYSTOEXPIRE>" & clsEncoding.HTMLEncode(component.Request("DaysToExpire", True)) & "</DAYSTOEXPIRE>"
                    ' These three tags are always empty in the snapshot; the approver picks
                    ' templates in the review form and Save reads the chosen values from the post.
                    strXML &= "<FINEPRINT></FINEPRINT>"
                    strXML &= "<SENDEMAILTEMP></SENDEMAILTEMP>"
                    strXML &= "<SENDEMAILTEMPORDER></SENDEMAILTEMPORDER>"
                    strXML &= "<DATEPOSTED>" & clsEncoding.HTMLEncode(strDate) & "</DATEPOSTED>"
                    strXML &= "<PORTALID>" & clsEncoding.HTMLEncode(CStr(component.intPortalID)) & "</PORTALID>"
                    strXML &= "<USERID>" & clsEncoding.HTMLEncode(component.Session_User_ID()) & "</USERID>"
                End If
                sqlDescription = component.LangText("There is a voucher waiting to be added or updated on your web site.", True) & "<br/><br/>"
                strSubject = component.LangText("Voucher Waiting for Approval", True)
                strProcessURL = "vouchers.aspx?DoAction=WaitingApproval"
            ' Web page snapshots have no DATEPOSTED, PORTALID or USERID tags, and the page text is
            ' taken from the txtContent field.
            Case 999 'Web Pages
                If component.Request("XMLID", True) = "" Then
                    strXML &= "<LINKTEXT>" & clsEncoding.HTMLEncode(component.Request("LinkText", True)) & "</LINKTEXT>"
                    strXML &= "<DESCRIPTION>" & clsEncoding.HTMLEncode(component.Request("Description", True)) & "</DESCRIPTION>"
                    strXML &= "<KEYWORDS>" & clsEncoding.HTMLEncode(component.Request("Keywords", True)) & "</KEYWORDS>"
                    strXML &= "<PAGETEXT>" & clsEncoding.HTMLEncode(component.Request("txtContent", True)) & "</PAGETEXT>"
                    strXML &= "<MENUID>" & clsEncoding.HTMLEncode(component.Request("MenuID", True)) & "</MENUID>"
                    strXML &= "<ENABLE>" & clsEncoding.HTMLEncode(component.Request("Enable", True)) & "</ENABLE>"
                End If
                sqlDescription = component.LangText("There is a web page waiting to be added or updated on your web site.", True) & "<br/><br/>"
                strSubject = component.LangText("New Web Page Waiting for Approval", True)
                strProcessURL = "admwpages.aspx?DoAction=WaitingApproval"
        End Select
        ' Only a first submission is stored; resends carry forceEmail and chain steps carry an
        ' XMLID, so both reuse the existing row. XMLData goes through FixWord like the IDs.
        If component.Request("XMLID", True) = "" And Not forceEmail Then
            control.ExecuteSQL(0, "INSERT INTO ApprovalXML (XMLID,ApproveID,ModuleID,UniqueID,XMLData) VALUES('" & strXMLID & "','" & component.FixWord(strApproveID) & "','" & intModuleID & "','" & component.FixWord(strUniqueID) & "','" & component.FixWord(strXML) & "')")
        End If
        ' ApproveID, XMLID and EmailID name chain, item and approver; USR_Approval_Save later
        ' needs EmailID and XMLID together to find this approver's weight.
        strMessage = sqlDescription & component.insHref(component.GetMasterDomain(False) & "/cwadmin/admapproval.aspx?DoAction=USRApproval&ApproveID=" & clsEncoding.UrlEncode(strApproveID) & "&XMLID=" & clsEncoding.UrlEncode(strXMLID) & "&EmailID=" & clsEncoding.UrlEncode(strEmailID) & "&ModuleID=" & intModuleID & "&PortalID=" & component.intPortalID & strRedirect, "Click here to check approval status")
        ' Mail goes out on every call, whether first submission, resend or next chain step, with
        ' the AdminEmailAddress setting as sender.
        component.Send_Email(strEmail, strFrom, strFrom, strSubject, strMessage)
        ' Redirects the submitter to the module's waiting page only on a first submission for a
        ' known module; Save passes noRedirect so the approver stays on the result page, and
        ' resends pass forceEmail.
        If strProcessURL <> "" And Not forceEmail And Not noRedirect Then
            component.Redirect(strProcessURL)
        End If
    End Sub
    ''' <summary>
    ''' Handles an approver's decision on the pending item named by the posted XMLID; only
    ''' Approve=Yes does anything. An administrator post with FromAdmin=True applies the item at
    ''' once. Otherwise the approver's weight is looked up, and either the next approver with a
    ''' higher weight is mailed or, when none remains, the item is applied. Applying writes the
    ''' posted form fields, not the stored XML, into the module's records and then deletes the
    ''' pending item.
    ''' </summary>
    Public Sub USR_Approval_Save(ByVal intModuleID As Long)
        Dim repFields As New clsReplace
        Dim strXML As String = ""
        Dim strTargetID As String = ""
        Dim bolGoAhead As Boolean = False
        If component.Request("Approve", True) = "Yes" Then
            ' Admin shortcut needs both the FromAdmin flag and CompareKeys("2", False); if either
            ' fails, the same post takes the chain path below.
            If component.Request("FromAdmin", True) = "True" And component.CompareKeys("2", False) Then
                Dim dc As New DataSet
                ' Only the pending row's existence and its UniqueID matter for applying; the
                ' target content row is keyed by that UniqueID.
                dc = control.ExecuteSQL(1, "SELECT * FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                If dc.Tables(0).Rows.Count > 0 Then
                    strXML = component.openNull(dc.Tables(0).Rows(0).Item("XMLData"), False)
                    strTargetID = component.openNull(dc.Tables(0).Rows(0).Item("UniqueID"), False)
                    bolGoAhead = True
                End If
                dc.Dispose()
            Else
                Dim ds As New DataSet
                Dim dr As New DataSet
                Dim dt As New DataSet
                ' Finds the approver's Weight and chain, requiring EmailID and XMLID to belong to
                ' the same chain; with no row, nothing is applied, mailed or deleted.
                ds = control.ExecuteSQL(1, "SELECT AE.Weight,AX.ApproveID FROM ApprovalEmails AS AE,ApprovalXML AS AX WHERE AE.ApproveID=AX.ApproveID AND AE.EmailID=@p0 AND AX.XMLID=@p1", component.Request("EmailID", True), component.Request("XMLID", True))
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Next approvers are those of the same chain with Weight strictly greater,
                    ' lowest first. Weights 1, 2, 3: the weight-2 approver's Yes mails the
                    ' weight-3 one. Two approvers both at weight 1: only the first in Weight,
                    ' FullName, EmailAddress order was mailed, and its Yes skips the other and
                    ' goes to weight 2.
                    dr = control.ExecuteSQL(1, "SELECT AX.UniqueID,AE.EmailID,AE.EmailAddress FROM ApprovalEmails AS AE,ApprovalXML AS AX WHERE AE.ApproveID=AX.ApproveID AND AE.Weight > '" & component.openNull(ds.Tables(0).Rows(0).Item("Weight"), False) & "' AND AE.ApproveID=@p0 AND AX.XMLID='" & component.FixWord(component.Request("XMLID", True)) & "' ORDER BY AE.Weight", component.openNull(ds.Tables(0).Rows(0).Item("ApproveID"), False))
                    If dr.Tables(0).Rows.Count > 0 Then
                        ' Chain step: XMLID is still in the request, so Chain_Start reuses the
                        ' pending item without inserting, and noRedirect keeps the approver on the
                        ' result page. The content is not applied yet and the pending item stays.
                        USR_Approval_Chain_Start(intModuleID, component.openNull(ds.Tables(0).Rows(0).Item("ApproveID"), False), component.openNull(dr.Tables(0).Rows(0).Item("EmailAddress"), False), component.openNull(dr.Tables(0).Rows(0).Item("UniqueID"), False), component.openNull(dr.Tables(0).Rows(0).Item("EmailID"), False), False, True)
                    Else
                        ' Last approver: the pending item is loaded to confirm it still exists and
                        ' to get the target row's ID.
                        dt = control.ExecuteSQL(1, "SELECT * FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                        If dt.Tables(0).Rows.Count > 0 Then
                            strXML = component.openNull(dt.Tables(0).Rows(0).Item("XMLData"), False)
                            strTargetID = component.openNull(dt.Tables(0).Rows(0).Item("UniqueID"), False)
                            bolGoAhead = True
                        End If
                        dt.Dispose()
                    End If
                    dr.Dispose()
                End If
                ds.Dispose()
            End If
        End If
        ' Apply step: each case writes values posted from the review form, whose control names are
        ' the XML tags, so the approver's edits are what gets stored.
        If bolGoAhead Then
            Select Case intModuleID
                Case 10 'libraries
                    ' Library file keyed by FileID = UniqueID and marked Approved; the posted
                    ' USERID is converted through GetUserID before storing, and the file name is
                    ' not updated.
                    control.ExecuteSQL(0, "UPDATE LibrariesFiles SET CatID='" & component.FixWord(component.Request("CATID", True)) & "',PortalID='" & component.FixWord(component.Request("PORTALID", True)) & "',Field1='" & component.FixWord(component.Request("FIELD1", True)) & "',Field2='" & component.FixWord(component.Request("FIELD2", True)) & "',Field3='" & component.FixWord(component.Request("FIELD3", True)) & "',Field4='" & component.FixWord(component.Request("FIELD4", True)) & "', UserID='" & component.FixWord(component.GetUserID(component.Request("USERID", True))) & "', Downloads='" & component.FixWord(component.Request("DOWNLOADS", True)) & "', DatePosted='" & component.FixWord(component.Request("DATEPOSTED", True)) & "', Approved='1' WHERE FileID='" & component.FixWord(strTargetID) & "'")
                Case 18 'matchmaker
                    ' Matchmaker profile keyed by ProfileID; the posted USERID is not written for
                    ' this module.
                    control.ExecuteSQL(0, "UPDATE MatchMaker SET AboutMe='" & component.FixWord(component.Request("ABOUTME", True)) & "',AboutMyMatch='" & component.FixWord(component.Request("ABOUTMYMATCH", True)) & "',PortalID='" & component.FixWord(component.Request("PORTALID", True)) & "',DatePosted='" & component.FixWord(component.Request("DATEPOSTED", True)) & "', Approved='1' WHERE ProfileID='" & component.FixWord(strTargetID) & "'")
                Case 19 'links
                    ' Website keyed by LinkID and marked Approved.
                    control.ExecuteSQL(0, "UPDATE LinksWebsites SET CatID='" & component.FixWord(component.Request("CATID", True)) & "',LinkName='" & component.FixWord(component.Request("LINKNAME", True)) & "',LinkURL='" & component.FixWord(component.Request("LINKURL", True)) & "',Description='" & component.FixWord(component.Request("DESCRIPTION", True)) & "',PortalID='" & component.FixWord(component.Request("PORTALID", True)) & "',DatePosted='" & component.FixWord(component.Request("DATEPOSTED", True)) & "', Approved='1' WHERE LinkID='" & component.FixWord(strTargetID) & "'")
                Case 20 'local
                    Dim strCatID As String
                    Dim strUniqueID As String
                    Dim intMaxCats As Integer = 0
                    Dim intCtr As Integer
                    intMaxCats = Val(component.Setup(0, "BusinessMaxCat"))
                    If intMaxCats = 0 Then
                        intMaxCats = 1
                    End If
                    strCatID = component.Request("CATID", True)
                    strUniqueID = strTargetID
                    ' Listings are rebuilt: every row sharing this LinkID is deleted, then one row
                    ' per filled CatIDn is inserted. With CatID1 and CatID3 filled, two rows are
                    ' written, the first with BusinessID equal to the UniqueID and the second with
                    ' a new identity, both with LinkID set to the UniqueID. If CatID1 is blank, no
                    ' row gets the UniqueID as BusinessID.
                    control.ExecuteSQL(0, "DELETE FROM BusinessListings WHERE LinkID='" & component.FixWord(strUniqueID) & "'")
                    For intCtr = 1 To intMaxCats
                        If component.Request("CatID" & intCtr, True) <> "" Then
                            control.ExecuteSQL(0, "INSERT INTO BusinessListings (CatID,BusinessName,ContactEmail,PhoneNumber,SITEURL,Description,Address,City,State, ZipCode, Country, DatePosted, PortalID, UserID, FullDescription,AlbumID,Approved,LinkID,BusinessID) VALUES('" & component.FixWord(component.Request("CatID" & intCtr, True)) & "','" & component.FixWord(component.Request("BUSINESSNAME", True)) & "','" & component.FixWord(component.Request("CONTACTEMAIL", True)) & "','" & component.FixWord(component.Request("PHONENUMBER", True)) & "','" & component.FixWord(component.Request("SITEURL", True)) & "','" & component.FixWord(component.Request("DESCRIPTION", True)) & "','" & component.FixWord(component.Request("ADDRESS", True)) & "','" & component.FixWord(component.Request("CITY", True)) & "','" & component.FixWord(component.Request("STATE", True)) & "','" & component.FixWord(component.Request("ZIPCODE", True)) & "','" & component.FixWord(component.Request("COUNTRY", True)) & "','" & component.FixWord(component.Request("DATEPOSTED", True)) & "','" & component.FixWord(component.Request("PORTALID", True)) & "','" & component.FixWord(component.GetUserID(component.Request("USERID", True))) & "','" & component.FixWord(component.Request("FULLDESCRIPTION", True)) & "','" & component.FixWord(component.Request("ALBUMID", True)) & "','1','" & component.FixWord(strUniqueID) & "','" & IIf(intCtr = 1, strUniqueID, GetIdentity()) & "')")
                        End If
                    Next
                Case 35 'articles
                    Dim cArticles As New clsArticles
                    ' Articles are applied by clsArticles given only the target ID; posted article
                    ' fields are not written here.
                    cArticles.PUB_Articles_Approve(strTargetID)
                Case 52 'gallery
                    ' Gallery photo keyed by PhotoID; only category, caption, portal and date are
                    ' written.
                    control.ExecuteSQL(0, "UPDATE GalleryPhotos SET CatID='" & component.FixWord(component.Request("CATID", True)) & "',Caption='" & component.FixWord(component.Request("CAPTION", True)) & "',PortalID='" & component.FixWord(component.Request("PORTALID", True)) & "',DatePosted='" & component.FixWord(component.Request("DATEPOSTED", True)) & "', Approved='1' WHERE PhotoID='" & component.FixWord(strTargetID) & "'")
                Case 63 'profiles
                    ' Same fields as matchmaker, written to Profiles instead.
                    control.ExecuteSQL(0, "UPDATE Profiles SET AboutMe='" & component.FixWord(component.Request("ABOUTME", True)) & "',AboutMyMatch='" & component.FixWord(component.Request("ABOUTMYMATCH", True)) & "',PortalID='" & component.FixWord(component.Request("PORTALID", True)) & "',DatePosted='" & component.FixWord(component.Request("DATEPOSTED", True)) & "', Approved='1' WHERE ProfileID='" & component.FixWord(strTargetID) & "'")
                Case 65 'vouchers
                    Dim dr As DataSet
                    Dim ds As DataSet
                    Dim strSubject As String
                    Dim strMessage As String
                    Dim expireDays As Long = 0
                    Dim expireDate As String = ""
                    ' Zero, negative or non-numeric DAYSTOEXPIRE leaves expireDays at 0, which
                    ' falls back to 30 days.
                    If Val(component.Request("DAYSTOEXPIRE", True)) > 0 Then
                        expireDays = Val(component.Request("DAYSTOEXPIRE", True))
                    End If
                    If expireDays > 0 Then
                        expireDate = DateAdd(DateInterval.Day, expireDays, Date.Now()) 'assumes expire days from today
                    Else
                        expireDate = DateAdd(DateInterval.Day, 30, Date.Now()) 'assumes 30 days from today
                    End If
                    ' Adds the TimeOffset hours after the day count: DAYSTOEXPIRE 10 with offset
                    ' -5 gives now plus 10 days minus 5 hours, stored in BuyEndDate through
                    ' Format_Date(..., 6).
                    expireDate = DateAdd(DateInterval.Hour, Val(component.Setup(992, "TimeOffset")), CDate(expireDate)) 'adds time offset
                    ' Vouchers are released by Status='1' rather than an Approved flag;
                    ' ApproveEmailID is set from the SENDEMAILTEMP choice in the form just before
                    ' the query below reads it back.
                    control.ExecuteSQL(0, "UPDATE Vouchers SET CatID='" & component.FixWord(component.Request("CATID", True)) & "',BuyTitle='" & component.FixWord(component.Request("BUYTITLE", True)) & "',ShortDescription='" & component.FixWord(component.Request("SHORTDESCRIPTION", True)) & "',LongDescription='" & component.FixWord(component.Request("LONGDESCRIPTION", True)) & "',SalePrice='" & component.FixWord(component.Request("SALEPRICE", True)) & "',RegularPrice='" & component.FixWord(component.Request("REGULARPRICE", True)) & "',Quantity='" & component.FixWord(component.Request("QUANTITY", True)) & "',RedemptionStart='" & component.FixWord(component.Request("REDEMPTIONSTART", True)) & "',RedemptionEnd='" & component.FixWord(component.Request("REDEMPTIONEND", True)) & "',BuyEndDate='" & component.Format_Date(expireDate, 6) & "',PurchaseCode='" & component.FixWord(component.Request("PURCHASECODE", True)) & "',BusinessName='" & component.FixWord(component.Request("BUSINESSNAME", True)) & "',Address='" & component.FixWord(component.Request("ADDRESS", True)) & "',City='" & component.FixWord(component.Request("CITY", True)) & "',State='" & component.FixWord(component.Request("State", True)) & "',ZipCode='" & component.FixWord(component.Request("ZIPCODE", True)) & "',Country='" & component.FixWord(component.Request("COUNTRY", True)) & "',ContactEmail='" & component.FixWord(component.Request("CONTACTEMAIL", True)) & "',ContactName='" & component.FixWord(component.Request("CONTACTNAME", True)) & "',PhoneNumber='" & component.FixWord(component.Request("PHONENUMBER", True)) & "',FinePrint='" & component.FixWord(component.Request("FINEPRINT", True)) & "',BuyEmailID='" & component.FixWord(component.Request("SENDEMAILTEMPORDER", True)) & "',ApproveEmailID='" & component.FixWord(component.Request("SENDEMAILTEMP", True)) & "',AdminEmailID='" & component.FixWord(component.Request("SENDEMAILTEMPADMIN", True)) & "',TwitterHTML='" & component.FixWord(component.Request("TWITTERHTML", True)) & "',CategoryURL='" & component.FixWord(component.Request("CATEGORYURL", True)) & "',PortalID='" & component.FixWord(component.Request("PORTALID", True)) & "',DatePosted='" & component.FixWord(component.Request("DATEPOSTED", True)) & "', Status='1' WHERE VoucherID='" & component.FixWord(strTargetID) & "'")
                    ' Re-reads the voucher for the template just saved and the owner's UserID.
                    ds = control.ExecuteSQL(1, "SELECT ApproveEmailID,UserID FROM Vouchers WHERE VoucherID='" & component.FixWord(strTargetID) & "'")
                    If ds.Tables(0).Rows.Count > 0 Then
                        If component.openNull(ds.Tables(0).Rows(0).Item("ApproveEmailID"), False) <> "" Then
                            ' Runs only when a template was chosen: its subject is used as stored,
                            ' its body goes through Replace_Fields for the voucher owner, and the
                            ' mail goes to that owner's address from the admin address.
                            dr = control.ExecuteSQL(1, "SELECT EmailSubject,EmailBody FROM EmailTemplates WHERE TemplateID='" & component.FixWord(component.openNull(ds.Tables(0).Rows(0).Item("ApproveEmailID"), False)) & "'")
                            If dr.Tables(0).Rows.Count > 0 Then
                                strSubject = ""
                                strMessage = ""
                                strSubject = component.openNull(dr.Tables(0).Rows(0).Item("EmailSubject"), False)
                                strMessage = repFields.Replace_Fields(component.openNull(dr.Tables(0).Rows(0).Item("EmailBody"), False), component.openNull(ds.Tables(0).Rows(0).Item("UserID"), False))
                                component.Send_Email(component.GetUserInformation("EmailAddress", component.openNull(ds.Tables(0).Rows(0).Item("UserID"), False)), component.Setup(991, "AdminEmailAddress"), component.Setup(991, "AdminEmailAddress"), strSubject, strMessage)
                            End If
                            dr.Dispose()
                        End If
                    End If
                    ds.Dispose()
                Case 999
                    ' Web page keyed by ID = UniqueID: PAGETEXT is HTML-decoded before storing,
                    ' and ENABLE Yes becomes 1 while anything else becomes 0.
                    control.ExecuteSQL(0, "UPDATE ModulesNPages SET LinkText='" & component.FixWord(component.Request("LINKTEXT", True)) & "', Description='" & component.FixWord(component.Request("DESCRIPTION", True)) & "', Keywords='" & component.FixWord(component.Request("KEYWORDS", True)) & "', PageText='" & component.FixWord(clsEncoding.HTMLDecode(component.Request("PAGETEXT", True))) & "', MenuID='" & component.FixWord(component.Request("MENUID", True)) & "', Enable='" & component.FixWord(IIf(component.Request("ENABLE", True) = "Yes", "1", "0")) & "' WHERE ID='" & component.FixWord(strTargetID) & "'")
                    ' The only case that clears the cache after applying.
                    component.Cache_Remove()
            End Select
            ' Removes the pending item after any apply, which also drops it from the waiting list;
            ' for a module ID without a case nothing is applied, yet the item is still removed.
            control.ExecuteSQL(0, "DELETE FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
        End If
    End Sub
    ''' <summary>
    ''' Renders a pending item's snapshot as form fields for review. The item comes from the XMLID
    ''' in the request; the module ID selects an ordered list of title, XML tag and format entries
    ''' kept in three parallel arrays, and a second loop draws one control per entry by format.
    ''' Control names equal the tags, which is how USR_Approval_Save reads the reviewed values. A
    ''' missing item or unknown module leaves the arrays Nothing and returns Error_Show(100).
    ''' </summary>
    Public Function USR_Approval_Content(ByVal intModuleID As Long) As String
        Dim sb As New StringBlock
        Dim ds As New DataSet
        Dim strXML As String = ""
        Dim arrFieldLayouts() As String = Nothing
        Dim arrFieldTitles() As String = Nothing
        Dim strTitle As String = ""
        Dim intNum As Long = 0
        Dim intFields As Long = 0
        Dim arrFields() As String = Nothing
        Dim arrFieldNames() As String = Nothing
        Dim arrFieldFormats() As String = Nothing
        Dim strName As String = ""
        Dim Catalog() As String = Nothing
        Dim dt As DataSet
        ' Most cases fill slot intNum and raise intNum before the next ReDim Preserve, so intNum
        ' ends on the last index; the three arrays must keep equal length because the drawing loop
        ' indexes all of them with the same i.
        Select Case intModuleID
            Case 10 'libraries
                ds = control.ExecuteSQL(1, "SELECT * FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                If ds.Tables(0).Rows.Count > 0 Then
                    strXML = component.openNull(ds.Tables(0).Rows(0).Item("XMLData"), False)
                    strTitle = component.LangText("Approve File Library Download", True)
                    ' ReDim Preserve on an array that is still Nothing creates it with one
                    ' element, index 0.
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Category", True)
                    arrFieldNames(intNum) = "CATID"
                    arrFieldFormats(intNum) = "CatID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Portal", True)
                    arrFieldNames(intNum) = "PORTALID"
                    arrFieldFormats(intNum) = "PortalID"

                    ' CATTYPE from the snapshot picks which of FIELD1 to FIELD4 are shown and how
                    ' they are labelled: Audio shows FIELD1 and FIELD2, Document and Video FIELD1
                    ' and FIELD3, Image FIELD1 only, and any other value FIELD1, FIELD2, FIELD4
                    ' and FIELD3 in that order.
                    Select Case component.ParseXML("CATTYPE", strXML)
                        Case "Audio"
                            intNum += 1
                            ReDim Preserve arrFields(intNum) 'field titles
                            ReDim Preserve arrFieldNames(intNum) 'field names
                            ReDim Preserve arrFieldFormats(intNum) 'field formats
                            arrFields(intNum) = component.LangText("Song Title", True)
                            arrFieldNames(intNum) = "FIELD1"
                            arrFieldFormats(intNum) = "Text"
                            intNum += 1
                            ReDim Preserve arrFields(intNum) 'field titles
                            ReDim Preserve arrFieldNames(intNum) 'field names
                            ReDim Preserve arrFieldFormats(intNum) 'field formats
                            arrFields(intNum) = component.LangText("Album", True)
                            arrFieldNames(intNum) = "FIELD2"
                            arrFieldFormats(intNum) = "Text"
                        Case "Document"
                            intNum += 1
                            ReDim Preserve arrFields(intNum) 'field titles
                            ReDim Preserve arrFieldNames(intNum) 'field names
                            ReDim Preserve arrFieldFormats(intNum) 'field formats
                            arrFields(intNum) = component.LangText("Document Title", True)
                            arrFieldNames(intNum) = "FIELD1"
                            arrFieldFormats(intNum) = "Text"
                            intNum += 1
                            ReDim Preserve arrFields(intNum) 'field titles
                            ReDim Preserve arrFieldNames(intNum) 'field names
                            ReDim Preserve arrFieldFormats(intNum) 'field formats
                            arrFields(intNum) = component.LangText("Description", True)
                            arrFieldNames(intNum) = "FIELD3"
                            arrFieldFormats(intNum) = "Textarea"
                        Case "Video"
                            intNum += 1
                            ReDim Preserve arrFields(intNum) 'field titles
                            ReDim Preserve arrFieldNames(intNum) 'field names
                            ReDim Preserve arrFieldFormats(intNum) 'field formats
                            arrFields(intNum) = component.LangText("Video Title", True)
                            arrFieldNames(intNum) = "FIELD1"
                            arrFieldFormats(intNum) = "Text"
                            intNum += 1
                            ReDim Preserve arrFields(intNum) 'field titles
                            ReDim Preserve arrFieldNames(intNum) 'field names
                            ReDim Preserve arrFieldFormats(intNum) 'field formats
                            arrFields(intNum) = component.LangText("Description", True)
                            arrFieldNames(intNum) = "FIELD3"
                            arrFieldFormats(intNum) = "Textarea"
                        Case "Image"
                            intNum += 1
                            ReDim Preserve arrFields(intNum) 'field titles
                            ReDim Preserve arrFieldNames(intNum) 'field names
                            ReDim Preserve arrFieldFormats(intNum) 'field formats
                            arrFields(intNum) = component.LangText("Caption", True)
                            arrFieldNames(intNum) = "FIELD1"
                            arrFieldFormats(intNum) = "Text"
                        Case Else
                            intNum += 1
                            ReDim Preserve arrFields(intNum) 'field titles
                            ReDim Preserve arrFieldNames(intNum) 'field names
                            ReDim Preserve arrFieldFormats(intNum) 'field formats
                            arrFields(intNum) = component.LangText("Program Name", True)
                            arrFieldNames(intNum) = "FIELD1"
                            arrFieldFormats(intNum) = "Text"
                            intNum += 1
                            ReDim Preserve arrFields(intNum) 'field titles
                            ReDim Preserve arrFieldNames(intNum) 'field names
                            ReDim Preserve arrFieldFormats(intNum) 'field formats
                            arrFields(intNum) = component.LangText("Version", True)
                            arrFieldNames(intNum) = "FIELD2"
                            arrFieldFormats(intNum) = "Text"
                            intNum += 1
                            ReDim Preserve arrFields(intNum) 'field titles
                            ReDim Preserve arrFieldNames(intNum) 'field names
                            ReDim Preserve arrFieldFormats(intNum) 'field formats
                            arrFields(intNum) = component.LangText("Price", True)
                            arrFieldNames(intNum) = "FIELD4"
                            arrFieldFormats(intNum) = "Text"
                            intNum += 1
                            ReDim Preserve arrFields(intNum) 'field titles
                            ReDim Preserve arrFieldNames(intNum) 'field names
                            ReDim Preserve arrFieldFormats(intNum) 'field formats
                            arrFields(intNum) = component.LangText("Description", True)
                            arrFieldNames(intNum) = "FIELD3"
                            arrFieldFormats(intNum) = "Textarea"
                    End Select
                    ' Trailing fields shared by every library file type.
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Username", True)
                    arrFieldNames(intNum) = "USERID"
                    arrFieldFormats(intNum) = "UserID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("File Name", True)
                    arrFieldNames(intNum) = "FILENAME"
                    ' File format draws a link into the library directory rather than an input, so
                    ' FILENAME is not posted back.
                    arrFieldFormats(intNum) = "File"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Downloads", True)
                    arrFieldNames(intNum) = "DOWNLOADS"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Date Posted", True)
                    arrFieldNames(intNum) = "DATEPOSTED"
                    arrFieldFormats(intNum) = "Date"
                End If
                ds.Dispose()
            Case 18 'matchmaker
                ds = control.ExecuteSQL(1, "SELECT * FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                If ds.Tables(0).Rows.Count > 0 Then
                    strXML = component.openNull(ds.Tables(0).Rows(0).Item("XMLData"), False)
                    strTitle = component.LangText("Approve Profile", True)
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("About Me", True)
                    arrFieldNames(intNum) = "ABOUTME"
                    ' HTML format gets a WYSIWYG editor and no separate label.
                    arrFieldFormats(intNum) = "HTML"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("About My Match", True)
                    arrFieldNames(intNum) = "ABOUTMYMATCH"
                    arrFieldFormats(intNum) = "HTML"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Date Posted", True)
                    arrFieldNames(intNum) = "DATEPOSTED"
                    arrFieldFormats(intNum) = "Date"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Portal", True)
                    arrFieldNames(intNum) = "PORTALID"
                    arrFieldFormats(intNum) = "PortalID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Username", True)
                    arrFieldNames(intNum) = "USERID"
                    arrFieldFormats(intNum) = "UserID"
                End If
                ds.Dispose()
            ' Links: seven entries, category first and username last.
            Case 19 'links
                ds = control.ExecuteSQL(1, "SELECT * FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                If ds.Tables(0).Rows.Count > 0 Then
                    strXML = component.openNull(ds.Tables(0).Rows(0).Item("XMLData"), False)
                    strTitle = component.LangText("Approve Website", True)
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Category", True)
                    arrFieldNames(intNum) = "CATID"
                    arrFieldFormats(intNum) = "CatID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Site Title", True)
                    arrFieldNames(intNum) = "LINKNAME"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Link URL", True)
                    arrFieldNames(intNum) = "LINKURL"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Description", True)
                    arrFieldNames(intNum) = "DESCRIPTION"
                    arrFieldFormats(intNum) = "Textarea"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Date Posted", True)
                    arrFieldNames(intNum) = "DATEPOSTED"
                    arrFieldFormats(intNum) = "Date"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Portal", True)
                    arrFieldNames(intNum) = "PORTALID"
                    arrFieldFormats(intNum) = "PortalID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Username", True)
                    arrFieldNames(intNum) = "USERID"
                    arrFieldFormats(intNum) = "UserID"
                End If
                ds.Dispose()
            ' Local listings: the single CATID entry here expands into one dropdown per category
            ' slot when drawn.
            Case 20 'local
                ds = control.ExecuteSQL(1, "SELECT * FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                If ds.Tables(0).Rows.Count > 0 Then
                    strXML = component.openNull(ds.Tables(0).Rows(0).Item("XMLData"), False)
                    strTitle = component.LangText("Approve Business", True)
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Category", True)
                    arrFieldNames(intNum) = "CATID"
                    arrFieldFormats(intNum) = "CatID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Portal", True)
                    arrFieldNames(intNum) = "PORTALID"
                    arrFieldFormats(intNum) = "PortalID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Business Name", True)
                    arrFieldNames(intNum) = "BUSINESSNAME"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Contact Email", True)
                    arrFieldNames(intNum) = "CONTACTEMAIL"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Phone Number", True)
                    arrFieldNames(intNum) = "PHONENUMBER"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Site URL", True)
                    arrFieldNames(intNum) = "SITEURL"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Description", True)
                    arrFieldNames(intNum) = "DESCRIPTION"
                    arrFieldFormats(intNum) = "Textarea"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Address", True)
                    arrFieldNames(intNum) = "ADDRESS"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("City/Town", True)
                    arrFieldNames(intNum) = "CITY"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("State/Province", True)
                    arrFieldNames(intNum) = "STATE"
                    arrFieldFormats(intNum) = "State"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Zip Code", True)
                    arrFieldNames(intNum) = "ZIPCODE"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Country", True)
                    arrFieldNames(intNum) = "COUNTRY"
                    arrFieldFormats(intNum) = "Country"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Date Posted", True)
                    arrFieldNames(intNum) = "DATEPOSTED"
                    arrFieldFormats(intNum) = "Date"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Username", True)
                    arrFieldNames(intNum) = "USERID"
                    arrFieldFormats(intNum) = "UserID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Full Description", True)
                    arrFieldNames(intNum) = "FULLDESCRIPTION"
                    arrFieldFormats(intNum) = "HTML"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Album ID", True)
                    arrFieldNames(intNum) = "ALBUMID"
                    arrFieldFormats(intNum) = "AlbumID"
                End If
                ds.Dispose()
            Case 35 'articles
                ds = control.ExecuteSQL(1, "SELECT * FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                If ds.Tables(0).Rows.Count > 0 Then
                    strXML = component.openNull(ds.Tables(0).Rows(0).Item("XMLData"), False)
                    strTitle = component.LangText("Approve Article", True)
                    Dim cArticles As New clsLayout
                    ' Articles take their entries from the module 35 layout: field names are the
                    ' tags Chain_Start wrote and field titles become labels, paired by position in
                    ' the two lists.
                    arrFieldLayouts = Split(cArticles.modLayout_Fields(35, "FieldName"), ",")
                    arrFieldTitles = Split(cArticles.modLayout_Fields(35, "FieldTitle"), ",")
                    Dim strFormat As String
                    For i As Integer = 0 To UBound(arrFieldLayouts)
                        ' A field is shown only if its name is set, its snapshot value is
                        ' non-empty and it is not the sixth layout entry (index 5). If none
                        ' qualify, the arrays stay Nothing and the error is returned.
                        If arrFieldLayouts(i) <> "" And component.ParseXML(arrFieldLayouts(i), strXML) <> "" And i <> 5 Then
                            ReDim Preserve arrFields(intNum) 'field titles
                            ReDim Preserve arrFieldNames(intNum) 'field names
                            ReDim Preserve arrFieldFormats(intNum) 'field formats
                            arrFields(intNum) = arrFieldTitles(i)
                            arrFieldNames(intNum) = arrFieldLayouts(i)
                            ' Format from the lowercased name: catid becomes a category dropdown,
                            ' headline_date a date box, full_article and summary editors, and
                            ' every other name a text box.
                            strFormat = LCase(arrFieldNames(intNum))
                            If strFormat = "catid" Then
                                arrFieldFormats(intNum) = "CatID"
                            ElseIf strFormat = "headline_date" Then
                                arrFieldFormats(intNum) = "Date"
                            ElseIf strFormat = "full_article" OrElse strFormat = "summary" Then
                                arrFieldFormats(intNum) = "HTML"
                            Else
                                arrFieldFormats(intNum) = "Text"
                            End If
                            ' Here intNum is raised after filling, unlike the fixed lists, because
                            ' entries may be skipped.
                            intNum += 1
                        End If
                    Next
                End If
                ds.Dispose()
            Case 52 'gallery
                ds = control.ExecuteSQL(1, "SELECT * FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                If ds.Tables(0).Rows.Count > 0 Then
                    strXML = component.openNull(ds.Tables(0).Rows(0).Item("XMLData"), False)
                    strTitle = component.LangText("Approve Photo", True)
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Category", True)
                    arrFieldNames(intNum) = "CATID"
                    arrFieldFormats(intNum) = "CatID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Caption", True)
                    arrFieldNames(intNum) = "CAPTION"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("File Name", True)
                    arrFieldNames(intNum) = "FILENAME"
                    ' Image format draws a link into ImageDir, not an input.
                    arrFieldFormats(intNum) = "Image"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Date Posted", True)
                    arrFieldNames(intNum) = "DATEPOSTED"
                    arrFieldFormats(intNum) = "Date"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Portal", True)
                    arrFieldNames(intNum) = "PORTALID"
                    arrFieldFormats(intNum) = "PortalID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Username", True)
                    arrFieldNames(intNum) = "USERID"
                    arrFieldFormats(intNum) = "UserID"
                End If
                ds.Dispose()
            Case 63 'profiles
                ds = control.ExecuteSQL(1, "SELECT * FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                If ds.Tables(0).Rows.Count > 0 Then
                    strXML = component.openNull(ds.Tables(0).Rows(0).Item("XMLData"), False)
                    strTitle = component.LangText("Approve Profile", True)
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("About Me", True)
                    arrFieldNames(intNum) = "ABOUTME"
                    arrFieldFormats(intNum) = "HTML"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("About My Match", True)
                    arrFieldNames(intNum) = "ABOUTMYMATCH"
                    arrFieldFormats(intNum) = "HTML"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Date Posted", True)
                    arrFieldNames(intNum) = "DATEPOSTED"
                    arrFieldFormats(intNum) = "Date"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Portal", True)
                    arrFieldNames(intNum) = "PORTALID"
                    arrFieldFormats(intNum) = "PortalID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Username", True)
                    arrFieldNames(intNum) = "USERID"
                    arrFieldFormats(intNum) = "UserID"
                End If
                ds.Dispose()
            ' Vouchers: every field Save writes back appears here, including the three email
            ' template choices.
            Case 65 'vouchers
                ds = control.ExecuteSQL(1, "SELECT * FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                If ds.Tables(0).Rows.Count > 0 Then
                    strXML = component.openNull(ds.Tables(0).Rows(0).Item("XMLData"), False)
                    strTitle = component.LangText("Approve Voucher", True)
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Category", True)
                    arrFieldNames(intNum) = "CATID"
                    arrFieldFormats(intNum) = "CatID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Buy Title", True)
                    arrFieldNames(intNum) = "BUYTITLE"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Short Description", True)
                    arrFieldNames(intNum) = "SHORTDESCRIPTION"
                    arrFieldFormats(intNum) = "Textarea"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Long Description", True)
                    arrFieldNames(intNum) = "LONGDESCRIPTION"
                    arrFieldFormats(intNum) = "Textarea"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Sale Price", True)
                    arrFieldNames(intNum) = "SALEPRICE"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Original Value", True)
                    arrFieldNames(intNum) = "REGULARPRICE"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Quantity", True)
                    arrFieldNames(intNum) = "QUANTITY"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Redemption Start", True)
                    arrFieldNames(intNum) = "REDEMPTIONSTART"
                    arrFieldFormats(intNum) = "Date"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Redemption End", True)
                    arrFieldNames(intNum) = "REDEMPTIONEND"
                    arrFieldFormats(intNum) = "Date"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Purchase Code", True)
                    arrFieldNames(intNum) = "PURCHASECODE"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Business Name", True)
                    arrFieldNames(intNum) = "BUSINESSNAME"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Street Address", True)
                    arrFieldNames(intNum) = "ADDRESS"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("City", True)
                    arrFieldNames(intNum) = "CITY"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("State", True)
                    arrFieldNames(intNum) = "STATE"
                    arrFieldFormats(intNum) = "State"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Postal Code", True)
                    arrFieldNames(intNum) = "ZIPCODE"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Country", True)
                    arrFieldNames(intNum) = "COUNTRY"
                    arrFieldFormats(intNum) = "Country"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Contact Email", True)
                    arrFieldNames(intNum) = "CONTACTEMAIL"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Contact Name", True)
                    arrFieldNames(intNum) = "CONTACTNAME"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Phone Number", True)
                    arrFieldNames(intNum) = "PHONENUMBER"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Days to Run", True)
                    ' Days to Run is the DAYSTOEXPIRE value that Save turns into BuyEndDate.
                    arrFieldNames(intNum) = "DAYSTOEXPIRE"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Fine Print", True)
                    arrFieldNames(intNum) = "FINEPRINT"
                    arrFieldFormats(intNum) = "Textarea"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Auto Responder to Merchant", True)
                    arrFieldNames(intNum) = "SENDEMAILTEMP"
                    ' EmailID format renders a template dropdown; the three selections become the
                    ' voucher's ApproveEmailID, BuyEmailID and AdminEmailID on apply.
                    arrFieldFormats(intNum) = "EmailID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Auto Responder to Purchaser", True)
                    arrFieldNames(intNum) = "SENDEMAILTEMPORDER"
                    arrFieldFormats(intNum) = "EmailID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Auto Responder to Admin When Purchase is Made", True)
                    arrFieldNames(intNum) = "SENDEMAILTEMPADMIN"
                    arrFieldFormats(intNum) = "EmailID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("Twitter HTML", True)
                    arrFieldNames(intNum) = "TWITTERHTML"
                    arrFieldFormats(intNum) = "Textarea"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)
                    ReDim Preserve arrFieldNames(intNum)
                    ReDim Preserve arrFieldFormats(intNum)
                    arrFields(intNum) = component.LangText("About Power Buy URL", True)
                    arrFieldNames(intNum) = "CATEGORYURL"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Date Posted", True)
                    arrFieldNames(intNum) = "DATEPOSTED"
                    arrFieldFormats(intNum) = "Date"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)  'field titles
                    ReDim Preserve arrFieldNames(intNum)  'field names
                    ReDim Preserve arrFieldFormats(intNum)  'field formats
                    arrFields(intNum) = component.LangText("Portal", True)
                    arrFieldNames(intNum) = "PORTALID"
                    arrFieldFormats(intNum) = "PortalID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Username", True)
                    arrFieldNames(intNum) = "USERID"
                    arrFieldFormats(intNum) = "UserID"
                End If
                ds.Dispose()
            ' Web pages: six entries, with page text last as an editor.
            Case 999
                ds = control.ExecuteSQL(1, "SELECT * FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                If ds.Tables(0).Rows.Count > 0 Then
                    strXML = component.openNull(ds.Tables(0).Rows(0).Item("XMLData"), False)
                    strTitle = component.LangText("Approve Web Page", True)
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Link Text", True)
                    arrFieldNames(intNum) = "LINKTEXT"
                    arrFieldFormats(intNum) = "Text"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)  'field titles
                    ReDim Preserve arrFieldNames(intNum)  'field names
                    ReDim Preserve arrFieldFormats(intNum)  'field formats
                    arrFields(intNum) = component.LangText("Menu", True)
                    arrFieldNames(intNum) = "MENUID"
                    ' MenuID format draws a dropdown of menus 0 to 9.
                    arrFieldFormats(intNum) = "MenuID"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)  'field titles
                    ReDim Preserve arrFieldNames(intNum)  'field names
                    ReDim Preserve arrFieldFormats(intNum)  'field formats
                    arrFields(intNum) = component.LangText("Enable", True)
                    arrFieldNames(intNum) = "ENABLE"
                    ' Enable format draws a Yes/No select that Save converts to 1 or 0.
                    arrFieldFormats(intNum) = "Enable"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)  'field titles
                    ReDim Preserve arrFieldNames(intNum)  'field names
                    ReDim Preserve arrFieldFormats(intNum)  'field formats
                    arrFields(intNum) = component.LangText("Meta Description", True)
                    arrFieldNames(intNum) = "DESCRIPTION"
                    arrFieldFormats(intNum) = "Textarea"
                    intNum += 1
                    ReDim Preserve arrFields(intNum)  'field titles
                    ReDim Preserve arrFieldNames(intNum)  'field names
                    ReDim Preserve arrFieldFormats(intNum)  'field formats
                    arrFields(intNum) = component.LangText("Meta Keywords", True)
                    arrFieldNames(intNum) = "KEYWORDS"
                    arrFieldFormats(intNum) = "Textarea"
                    intNum += 1
                    ReDim Preserve arrFields(intNum) 'field titles
                    ReDim Preserve arrFieldNames(intNum) 'field names
                    ReDim Preserve arrFieldFormats(intNum) 'field formats
                    arrFields(intNum) = component.LangText("Page Text", True)
                    arrFieldNames(intNum) = "PAGETEXT"
                    arrFieldFormats(intNum) = "HTML"
                End If
                ds.Dispose()
        End Select
        ' Nothing here means no case matched the module or the pending row was missing.
        If arrFields Is Nothing Then
            USR_Approval_Content = component.Error_Show(100)
        Else
            For i As Integer = 0 To UBound(arrFields)
                ' CatID, HTML and AlbumID entries are drawn without this shared label; AlbumID
                ' writes its own when albums exist.
                If arrFieldFormats(i) <> "CatID" And arrFieldFormats(i) <> "HTML" And arrFieldFormats(i) <> "AlbumID" Then
                    sb.Send(component.makeLabel(arrFields(i), False, False))
                End If
                Select Case arrFieldFormats(i)
                    Case "CatID"
                        Dim intMaxCats As Long = 0
                        Dim intCtr As Long = 0
                        Dim strCatID As String
                        Dim strUniqueID As String
                        ' Slot count as in Chain_Start: BusinessMaxCat, at least one.
                        intMaxCats = CInt(Val(component.Setup(0, "BusinessMaxCat")))
                        If intMaxCats = 0 Then
                            intMaxCats = 1
                        End If
                        dt = New DataSet
                        strCatID = component.ParseXML(arrFieldNames(i), strXML)
                        strUniqueID = component.ParseXML("UNIQUEID", strXML)
                        ' For local listings the CATID entry expands into CatID1 to CatIDn
                        ' dropdowns, each preceded by a hidden field of the same name and filled
                        ' from the CATIDn tags, which Save reads back under the same names.
                        If intModuleID = 20 Then
                            dt = control.ExecuteSQL(1, "SELECT UniqueID FROM ApprovalXML WHERE XMLID='" & component.FixWord(component.Request("XMLID", True)) & "'")
                            If dt.Tables(0).Rows.Count > 0 Then
                                strUniqueID = component.openNull(dt.Tables(0).Rows(0).Item("UniqueID"), False)
                            End If
                            dt.Dispose()
                            For intCtr = 1 To intMaxCats
                                strCatID = component.ParseXML("CATID" & intCtr, strXML)
                                sb.Send(component.insHidden("CatID" & intCtr, strCatID))
                                sb.Send(component.Category_Select_Dropdown(intModuleID, strCatID, "frmApprove", "CatID" & intCtr, 0, intCtr, , , True))
                            Next
                        Else
                            ' Other modules get one CatID dropdown and a hidden CatID field, both
                            ' set from the snapshot's CATID value.
                            sb.Send(component.Category_Select_Dropdown(intModuleID, component.ParseXML(arrFieldNames(i), strXML), "frmApprove", "CatID", , , , , False))
                            sb.Send(component.insHidden("CatID", component.ParseXML(arrFieldNames(i), strXML)))
                        End If
                    Case "PortalID"
                        ' Portal selector named PORTALID, preset from the snapshot.
                        sb.Send(component.insPortalSelect(component.ParseXML(arrFieldNames(i), strXML), arrFieldNames(i), True))
                    Case "Textarea"
                        sb.Send(component.insTextarea(arrFieldNames(i), "200", "80", component.ParseXML(arrFieldNames(i), strXML)))
                    Case "File"
                        ' Library files link to LibraryDir plus the stored file name and open in a
                        ' new window.
                        sb.Send(component.insHref(component.GetDirValue("LibraryDir", True) & component.ParseXML(arrFieldNames(i), strXML), component.ParseXML(arrFieldNames(i), strXML), "_blank", False))
                    Case "Image"
                        sb.Send(component.insHref(component.GetDirValue("ImageDir", True) & component.ParseXML(arrFieldNames(i), strXML), component.ParseXML(arrFieldNames(i), strXML), "_blank", False))
                    Case "Date"
                        sb.Send(component.insTextbox(arrFieldNames(i), "200", "15", component.ParseXML(arrFieldNames(i), strXML)))
                        ' The calendar icon gets an id built from the field name, such as
                        ' imgDATEPOSTED.
                        sb.Send(component.insImage("/images/admin/calendar.gif", arrFields(i), , , True, "img" & arrFieldNames(i)))
                    Case "HTML"
                        ' intFields numbers the editors on the page (1, 2, ...) for insWYSIWYG;
                        ' the stored text was HTML-encoded by Chain_Start, so it is decoded before
                        ' being loaded into the editor.
                        intFields += 1
                        sb.Send(component.insWYSIWYG(arrFieldNames(i), "450", "250", "ApproveContent", clsEncoding.HTMLDecode(component.ParseXML(arrFieldNames(i), strXML)), True, , intFields))
                    Case "State"
                        ' The state list also receives the snapshot's COUNTRY value.
                        sb.Send(component.insStateList(component.ParseXML(arrFieldNames(i), strXML), component.ParseXML("COUNTRY", strXML), "200"))
                    Case "Country"
                        sb.Send(component.insCountryList(component.ParseXML(arrFieldNames(i), strXML), "frmApprove", "200", arrFieldNames(i)))
                    Case "EmailID"
                        ' Reuses ds for all templates ordered by subject; the option whose
                        ' TemplateID equals the snapshot value is selected, and None posts an
                        ' empty value.
                        ds = control.ExecuteSQL(1, "SELECT TemplateID,TemplateName FROM EmailTemplates ORDER BY EmailSubject")
                        sb.Send("<select name=""" & arrFieldNames(i) & """ style=""width:200px"">")
                        sb.Send("<option value="""">" & component.LangText("None", True) & "</option>")
                        For Each dr As DataRow In ds.Tables(0).Rows
                            sb.Send("<option value=""" & component.openNull(dr("TemplateID"), False) & """" & IIf(component.ParseXML(arrFieldNames(i), strXML) = component.openNull(dr("TemplateID"), False), " selected=""selected""", "") & ">" & component.openNull(dr("TemplateName"), False) & "</option>")
                        Next
                        sb.Send("</select>")
                        ds.Dispose()
                    Case "AlbumID"
                        ' Albums belonging to the submitter's USERID from the snapshot; with none,
                        ' an empty hidden AlbumID is posted instead of a dropdown, and the first
                        ' option posts 0.
                        dt = control.ExecuteSQL(1, "SELECT AlbumID,AlbumName FROM PhotoAlbums WHERE UserID='" & component.FixWord(component.ParseXML("USERID", strXML)) & "'")
                        If dt.Tables(0).Rows.Count = 0 Then
                            sb.Send(component.insHidden("AlbumID", ""))
                        Else
                            sb.Send(component.makeLabel("Additional Photo's", False, True))
                            sb.Send("<select name=""AlbumID"" class=""Dropdown"">")
                            sb.Send("<option value=""0"">" & component.LangText("--- Select a Photo Album ---", True) & "</option>")
                            For Each dr As DataRow In dt.Tables(0).Rows
                                sb.Send("<option value=""" & component.openNull(dr("AlbumID"), False) & """" & IIf(component.ParseXML(arrFieldNames(i), strXML) = component.openNull(dr("AlbumID"), False), " selected=""selected""", "") & ">" & component.openNull(dr("AlbumName"), False) & "</option>")
                            Next
                            sb.Send("</select>")
                        End If
                        dt.Dispose()
                    Case "MenuID"
                        ' Val of a missing or non-numeric tag gives 0, so such pages preselect Not
                        ' on a Menu.
                        Dim intMenu As Long = Val(component.ParseXML(arrFieldNames(i), strXML))
                        sb.Send("<select name=""" & arrFieldNames(i) & """ class=""Dropdown"">")
                        sb.Send("<option value=""1""" & IIf(intMenu = 1, " selected=""selected""", "") & ">" & component.Setup(993, "Menu1Text") & "</option>")
                        sb.Send("<option value=""2""" & IIf(intMenu = 2, " selected=""selected""", "") & ">" & component.Setup(993, "Menu2Text") & "</option>")
                        sb.Send("<option value=""3""" & IIf(intMenu = 3, " selected=""selected""", "") & ">" & component.Setup(993, "Menu3Text") & "</option>")
                        sb.Send("<option value=""4""" & IIf(intMenu = 4, " selected=""selected""", "") & ">" & component.Setup(993, "Menu4Text") & "</option>")
                        sb.Send("<option value=""5""" & IIf(intMenu = 5, " selected=""selected""", "") & ">" & component.Setup(993, "Menu5Text") & "</option>")
                        sb.Send("<option value=""6""" & IIf(intMenu = 6, " selected=""selected""", "") & ">" & component.Setup(993, "Menu6Text") & "</option>")
                        sb.Send("<option value=""7""" & IIf(intMenu = 7, " selected=""selected""", "") & ">" & component.Setup(993, "Menu7Text") & "</option>")
                        sb.Send("<option value=""8""" & IIf(intMenu = 8, " selected=""selected""", "") & ">" & component.LangText("Account Info Top Menu", True) & "</option>")
                        sb.Send("<option value=""9""" & IIf(intMenu = 9, " selected=""selected""", "") & ">" & component.LangText("Account Info Main Menu", True) & "</option>")
                        sb.Send("<option value=""0""" & IIf(intMenu = 0, " selected=""selected""", "") & ">" & component.LangText("Not on a Menu", True) & "</option>")
                        sb.Send("</select>")
                    Case "Enable"
                        ' Both the word Enabled and 1 count as on; Chain_Start stored the posted
                        ' Enable value as given, and Save turns a posted Yes into 1.
                        If component.ParseXML(arrFieldNames(i), strXML) = "Enabled" Or Val(component.ParseXML(arrFieldNames(i), strXML)) = 1 Then
                            sb.Send(component.insSelect_YN(arrFieldNames(i), True))
                        Else
                            sb.Send(component.insSelect_YN(arrFieldNames(i), False))
                        End If
                    Case "AccessKeys"
                        sb.Send(component.GetAccessKeyList("1", component.ParseXML(arrFieldNames(i), strXML), "frmApprove"))
                    Case "UserID"
                        ' User IDs are shown through UserIDRead; for libraries and local listings
                        ' Save passes the posted text through GetUserID before storing.
                        sb.Send(component.insTextbox(arrFieldNames(i), "200", "255", component.UserIDRead(component.ParseXML(arrFieldNames(i), strXML))))
                    Case Else
                        ' Text and any other format: a plain textbox holding the snapshot value.
                        sb.Send(component.insTextbox(arrFieldNames(i), "200", "255", component.ParseXML(arrFieldNames(i), strXML)))
                End Select
                sb.Send("<br/>")
            Next
            USR_Approval_Content = sb.HTMLsource
        End If
    End Function
    ''' <summary>
    ''' Called once content is submitted, or on a resend, to choose between starting an approval
    ''' chain and approving directly. Chains match when their ModuleIDs contain |iModuleID| and
    ''' their PortalIDs contain the current portal or -1. Rows from all matching chains come back
    ''' together, ordered by Weight, FullName, EmailAddress, and only the first is used, so with two
    ''' matching chains the one holding the lowest-weight approver wins.
    ''' </summary>
    Public Sub USR_Approval_Check(ByVal iModuleID As Long, ByVal GetUniqueID As String, Optional ByVal forceEmail As Boolean = False)
        ' Default status written for articles and vouchers when no Status is posted.
        Dim strStatus As String = "1"
        Dim ds As New DataSet
        ' Example: a chain with ModuleIDs |10|35| and PortalIDs |-1| matches module 35 on any
        ' portal, while the pattern |3| finds nothing in it.
        ds = control.ExecuteSQL(1, "SELECT AE.EmailID,AE.EmailAddress,AP.ApproveID FROM Approvals AS AP,ApprovalEmails AS AE WHERE AP.ApproveID=AE.ApproveID AND AP.ModuleIDs LIKE '%|" & iModuleID & "|%' AND (AP.PortalIDs LIKE '%|" & component.intPortalID & "|%' OR AP.PortalIDs LIKE '%|-1|%') ORDER BY Weight,FullName,EmailAddress")
        ' A chain starts only when one matches and either CompareKeys("2", True) is false or a
        ' resend forces it; with CompareKeys true and no force, a matching chain is bypassed.
        ' Without any matching chain the content is approved directly either way.
        If ds.Tables(0).Rows.Count > 0 And (Not component.CompareKeys("2", True) Or forceEmail) Then
            ' forceEmail is passed through, so a resend neither inserts nor redirects.
            USR_Approval_Chain_Start(iModuleID, component.openNull(ds.Tables(0).Rows(0).Item("ApproveID"), False), component.openNull(ds.Tables(0).Rows(0).Item("EmailAddress"), False), GetUniqueID, component.openNull(ds.Tables(0).Rows(0).Item("EmailID"), False), forceEmail)
        Else
            ' A posted Status replaces the default, and only the article and voucher cases use it.
            If component.Request("Status", True) <> "" Then
                strStatus = component.Request("Status", True)
            End If
            ' Direct approval sets the module's flag on the row keyed by GetUniqueID; module 999
            ' and any other ID have no case here and are left unchanged.
            Select Case iModuleID
                Case 10
                    control.ExecuteSQL(0, "UPDATE LibrariesFiles SET Approved='1' WHERE FileID='" & component.FixWord(GetUniqueID) & "'")
                Case 18
                    control.ExecuteSQL(0, "UPDATE MatchMaker SET Approved='1' WHERE ProfileID='" & component.FixWord(GetUniqueID) & "'")
                Case 19
                    control.ExecuteSQL(0, "UPDATE LinksWebSites SET Approved='1' WHERE LinkID='" & component.FixWord(GetUniqueID) & "'")
                Case 20
                    control.ExecuteSQL(0, "UPDATE BusinessListings SET Approved='1' WHERE LinkID='" & component.FixWord(GetUniqueID) & "'")
                Case 35
                    control.ExecuteSQL(0, "UPDATE Articles SET Status='" & component.FixWord(strStatus) & "' WHERE ArticleID='" & component.FixWord(GetUniqueID) & "'")
                Case 52
                    control.ExecuteSQL(0, "UPDATE GalleryPhotos SET Approved='1' WHERE PhotoID='" & component.FixWord(GetUniqueID) & "'")
                Case 63
                    control.ExecuteSQL(0, "UPDATE Profiles SET Approved='1' WHERE ProfileID='" & component.FixWord(GetUniqueID) & "'")
                Case 65
                    control.ExecuteSQL(0, "UPDATE Vouchers SET Status='" & component.FixWord(strStatus) & "' WHERE VoucherID='" & component.FixWord(GetUniqueID) & "'")
            End Select
        End If
        ds.Dispose()
    End Sub
End Class
