' Provides the admin pages for zones stored in the TargetZones table, with each zone scoped to the
' ModuleID read from the request. Zone_Manage lists a module's zones one page at a time, with
' checkboxes and a DeleteZone action, and Zone_Delete removes the checked ZoneID values. Each
' listed name links to Zone_Modify, which renders an add or edit form. That form's hidden ZoneID,
' ModuleID and Page fields post to SaveZone, and Zone_Save reads them back to write the record.
' All four methods read their inputs from the request through the shared helper object.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Web.UI


Public Class clsZones

    ''' <summary>
    ''' Shared database helper. The listing methods read tables from the DataSet that ExecuteSQL(1,
    ''' ...) returns, while Zone_Delete issues its statements through ExecuteSQL(0, ...).
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper for request values, setup values and HTML fragments, used by every method.
    ''' </summary>
    Dim component As New clsFunctions

    Sub Zone_Delete()

        Dim ModuleID As Long = Val(component.Request("ModuleID", True))
        Dim arrZones() As String = Nothing
        Dim R As Integer

        ' The row checkboxes all share the name ZoneID, so several selections arrive as one
        ' comma-separated value. Split on an empty string still yields one empty element, so the
        ' loop body runs at least once.
        arrZones = Split(component.Request("ZoneID", True), ",")

        For R = 0 To UBound(arrZones)
            ' Each delete is also limited to the current ModuleID, so an ID belonging to another
            ' module matches no row. Single quotes in the ID are doubled before it is placed in
            ' the literal.
            control.ExecuteSQL(0, "DELETE FROM TargetZones WHERE ZoneID='" & Replace(arrZones(R), "'", "''") & "' AND ModuleID='" & ModuleID & "'")
        Next
    End Sub

    Function Zone_Manage() As String
        Dim arrForAction As New ArrayList
        Dim arrCodeForAction As New ArrayList
        Dim code As String
        Dim ModuleID As Long = Val(component.Request("ModuleID", True))
        Dim R, I, PagePos, RecsPerPage, startNum, endNum, totalPages As Integer
        Dim Template As New clsTemplate
        Dim dst As New DataSet
        Dim sb As New StringBlock
        Dim query As String = ""

        PagePos = 0
        I = 0
        RecsPerPage = 0
        startNum = 0
        totalPages = 0
        endNum = 0

        'get number of pages first
        code = "SELECT * FROM TargetZones WHERE ModuleID='" & ModuleID & "' ORDER BY ZoneName"

        sb.Send(Template.Menu_Admin_Top_Menu(Val(component.Request("ModuleID", True))))

        ' The whole module list is fetched once, and the paging below only chooses which rows of
        ' this table to draw.
        dst = control.ExecuteSQL(1, code)

        ' With no rows, only the message is output, with no form, table or page list.
        If dst.Tables(0).Rows.Count() = 0 Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("No zones have been added.", True) & "</p>")
        Else

            sb.Send(component.startForm("/cwadmin/admzones.aspx?ModuleID=" & ModuleID & "&PortalID=" & component.intPortalID, "frmZones", "post", False))

            ' Keeps the current page number in the posted form.
            sb.Send(component.insHidden("Page", component.Request("Page", True), ""))

            arrCodeForAction.Add("Delete zones")
            arrForAction.Add("DeleteZone")

            sb.Send(component.drawFilterTable(arrCodeForAction, arrForAction, "frmZones", False, "DoAction"))

            sb.Send(component.startTable(ModuleID))

            sb.Send(component.drawTitleBar("Manage Zones", "2", "", True))

            'column names
            sb.Send(component.startRow())

            ' The header checkbox passes its checked state to boxcheck, which is used to set every
            ' row checkbox in the form.
            sb.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            sb.Send(component.drawColumn(2, 0, "Zone"))
            sb.Send(component.endRow())

            ' A missing or zero page value is treated as page one below.
            PagePos = Val(component.Request("Page", True))

            'Find number of rec per page
            RecsPerPage = Val(component.Setup(992, "RecPerAPage")) - 1

            'Find Record Count
            endNum = dst.Tables(0).Rows.Count

            'Find total number of pages         
            totalPages = If(RecsPerPage > 0, endNum / RecsPerPage, 0)

            If endNum Mod 20 <> 0 Then
                totalPages = totalPages
            End If

            'If on the first page
            If PagePos <= 1 Then
                startNum = 0
                PagePos = 1
            Else
                'calculate the start record
                startNum = (((PagePos * RecsPerPage) - RecsPerPage) + PagePos) - 1
            End If

            'Calculate the end of the page
            endNum = startNum + RecsPerPage

            'If end number is greater than the top record number make the end number the last number
            If endNum > dst.Tables(0).Rows.Count Then
                ' When endNum equals the row count exactly it is not clamped here; instead the
                ' check inside the loop stops at R equal to the count.
                endNum = dst.Tables(0).Rows.Count - 1
            End If


            'Draw Records
            I = 1
            ' With RecPerAPage set to 20, RecsPerPage is 19. Page 1 draws rows 0 to 19, and page 2
            ' starts at ((2*19)-19)+2-1 = 20 and ends at 39, so each page shows RecsPerPage+1 rows
            ' without overlap.
            For R = startNum To endNum
                'If statement to ensure that the end of records has not been reached
                If dst.Tables(0).Rows.Count = R Then
                    Exit For
                Else
                    I = I + 1
                    sb.Send(component.startRow(I))

                    ' Rows whose ZoneID is either of these two fixed values get an empty first
                    ' cell and an empty link. They therefore cannot be checked for deletion or
                    ' opened for editing from this list.
                    If component.openNull(dst.Tables(0).Rows(R).Item("ZoneID"), False) <> "192837456" And component.openNull(dst.Tables(0).Rows(R).Item("ZoneID"), False) <> "746383920" Then
                        ' The edit link carries ZoneID, ModuleID and the URL-encoded current page,
                        ' which Zone_Modify copies into its hidden fields.
                        query = "/cwadmin/admzones.aspx?DoAction=ModifyZone&ZoneID=" & component.openNull(dst.Tables(0).Rows(R).Item("ZoneID"), False) & "&ModuleID=" & ModuleID & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID
                        sb.Send(component.drawColumn(1, I, component.insCheckbox("ZoneID", component.openNull(dst.Tables(0).Rows(R).Item("ZoneID"), False), "", "", ""), False))
                    Else
                        query = ""
                        sb.Send(component.drawColumn(1, I, "", False))
                    End If

                    sb.Send(component.drawColumn(2, I, component.openNull(dst.Tables(0).Rows(R).Item("ZoneName"), False), False, "", 0, query))

                    sb.Send(component.endRow())
                End If
            Next

            sb.Send(component.endTable())

            sb.Send(component.endForm())

            ' The page links are built from the total row count and the same RecsPerPage used to
            ' slice the table.
            sb.Send(component.PageList(dst.Tables(0).Rows.Count, RecsPerPage, PagePos, "/cwadmin/admzones.aspx?DoAction=ManageZones&&ModuleID=" & ModuleID & "&PortalID=" & component.intPortalID & "&"))

        End If

        dst.Dispose()

        Return sb.HTMLsource

    End Function

    Function Zone_Modify() As String
        Dim Action, ZoneName As String
        Dim ModuleID As Long = Val(component.Request("ModuleID", True))
        Dim Template As New clsTemplate
        Dim dst As New DataSet
        Dim sb As New StringBlock

        Action = ""
        ZoneName = ""

        sb.Send(Template.Menu_Admin_Top_Menu(ModuleID))

        ' The lookup matches both ZoneID and ModuleID. An empty or unknown ZoneID returns no row,
        ' which switches the form to add mode with an empty name.
        dst = control.ExecuteSQL(1, "SELECT * FROM TargetZones WHERE ZoneID='" & Replace(component.Request("ZoneID", True), "'", "''") & "' AND ModuleID='" & ModuleID & "'")

        If dst.Tables(0).Rows.Count() = 0 Then
            Action = "Add Zone"

        Else
            Action = "Edit Zone"
            ZoneName = component.openNull(dst.Tables(0).Rows(0).Item("ZoneName"), False)

        End If

        dst.Dispose()

        ' The START and END calls bracket the check on the ZoneName field and produce the Verify
        ' routine that the fieldset button invokes.
        sb.Send(component.Verify_Form("frmZones", "ZoneName", "Zone Name", "String", "START", "", "", "Verify", False, "1"))
        sb.Send(component.Verify_Form("frmZones", "", "", "", "END", "", "", "Verify", False, "1"))

        sb.Send(component.startFieldset("/cwadmin/admzones.aspx?DoAction=SaveZone&PortalID=" & Me.component.intPortalID, Action, "Zones", True))
        ' These hidden fields post the request's ZoneID, ModuleID and Page back unchanged.
        sb.Send(component.insHidden("ZoneID", component.Request("ZoneID", True)))
        sb.Send(component.insHidden("ModuleID", component.Request("ModuleID", True)))
        sb.Send(component.insHidden("Page", component.Request("Page", True)))

        'Zone name
        sb.Send(component.makeLabel("Zone Name", True, True))
        sb.Send(component.insTextbox("ZoneName", "250", "30", ZoneName) & "<br/>")

        sb.Send(Me.component.FieldsetButtons("javascript:Verify()", True))

        sb.Send(component.endFieldset())

        Return sb.HTMLsource

    End Function

    Sub Zone_Save()

        Dim ZoneID As String = ""
        Dim ModuleID As Long = Val(component.Request("ModuleID", True))

        ' A posted ZoneID updates that zone; an empty one means an added zone, which gets a fresh
        ' identity.
        If component.Request("ZoneID", True) <> "" Then
            ZoneID = component.Request("ZoneID", True)
        Else
            ZoneID = modIdentity.GetIdentity
        End If

        ' Writes ZoneName to TargetZones for this ZoneID. The last argument lists the key names,
        ' then after $$ their values in the same order, separated by |%|. For example, ZoneID abc
        ' and ModuleID 5 give ZoneID|%|ModuleID|$$|abc|%|5.
        component.UpdateRecord("ZoneName", "TargetZones", "ZoneID", ZoneID, "ZoneID|%|ModuleID|$$|" & ZoneID & "|%|" & ModuleID)

    End Sub

End Class
