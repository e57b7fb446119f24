''' <summary>
''' Rewrites a domain name inside stored page text, or shows the form that asks for it. When
''' DoAction is SaveDomain, it searches the PageText of ModulesNPages, then PortalPages, for rows
''' containing the old domain. It replaces the old domain with the new one in each matching row and
''' returns a success message. Otherwise it returns a form with OldDomain and NewDomain textboxes
''' that posts back to the same page with DoAction=SaveDomain, which triggers the save branch on the
''' next request.
''' </summary>
Public Class clsChangeDomain

    Private control As New clsDBOpen
    Private component As New clsFunctions

#Region "Change Domain"
    Function ADM_Change_Domain() As String

        Dim blockSource As New StringBlock
        Dim TempDS As New DataSet
        Dim TempDR1 As DataRow
        Dim TempDR2 As DataRow

        ' Any DoAction value other than SaveDomain, including none, falls through to rendering the
        ' form.
        If component.Request("DoAction", True) = "SaveDomain" Then


            ' The LIKE pattern with a wildcard on both sides matches rows that contain the old
            ' domain anywhere in their text.
            TempDS = control.ExecuteSQL(1, "SELECT ID,PageText FROM ModulesNPages WHERE PageText LIKE '%" & component.FixWord(component.Request("OldDomain", True)) & "%'")

            For Each TempDR1 In TempDS.Tables(0).Rows
                ' Replace swaps every occurrence in the row's text, so with old a.com and new
                ' b.com the text "a.com/x a.com" becomes "b.com/x b.com".
                control.ExecuteSQL(0, "UPDATE ModulesNPages SET PageText='" & component.FixWord(Replace(component.openNull(TempDR1.Item("PageText"), False), component.Request("OldDomain", True), component.Request("NewDomain", True))) & "' WHERE ID='" & component.openNull(TempDR1.Item("ID"), True) & "'")
            Next

            TempDS.Dispose()

            ' TempDS is reused for the second table after the first result set is disposed.
            TempDS = control.ExecuteSQL(1, "SELECT ID,PageText FROM PortalPages WHERE PageText LIKE '%" & component.FixWord(component.Request("OldDomain", True)) & "%'")

            For Each TempDR2 In TempDS.Tables(0).Rows
                control.ExecuteSQL(0, "UPDATE PortalPages SET PageText='" & component.FixWord(Replace(component.openNull(TempDR2.Item("PageText"), False), component.Request("OldDomain", True), component.Request("NewDomain", True))) & "' WHERE ID='" & component.openNull(TempDR2.Item("ID"), True) & "'")
            Next

            TempDS.Dispose()

            blockSource.Send("<p class=""successMsg"">" & component.LangText("Domain Successfully Changed", True) & "</p>")

            Return blockSource.HTMLsource

        Else

            ' These two Verify_Form calls are marked START and END and name the two textboxes
            ' defined below.
            blockSource.Send(component.Verify_Form("frmDomain", "OldDomain", "Old Domain", "Domain", "START", "", "", "Verify", False, "1", False, True))
            blockSource.Send(component.Verify_Form("frmDomain", "NewDomain", "New Domain", "Domain", "END", "", "", "Verify", False, "1", False, True))

            ' The action URL carries DoAction=SaveDomain and the current portal ID, so submitting
            ' the form runs the save branch.
            blockSource.Send(component.startFieldset("/cwadmin/admchangedomain.aspx?DoAction=SaveDomain&PortalID=" & CStr(component.intPortalID), "Change Domain Name", "Domain", True, False, "", True, ""))

            blockSource.Send(component.makeLabel("Old Domain", True, True, False, False, "", "", ""))
            blockSource.Send(component.insTextbox("OldDomain", "200", "100", "", "Textbox", "", "", "", "", "") & "<br/>")

            blockSource.Send(component.makeLabel("New Domain", True, True, False, False, "", "", ""))
            blockSource.Send(component.insTextbox("NewDomain", "200", "100", "", "Textbox", "", "", "", "", "") & "<br/>")

            ' The Save button calls the script function Verify() instead of submitting the form
            ' directly.
            blockSource.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
            blockSource.Send(component.endFieldset())

            Return blockSource.HTMLsource

        End If

    End Function
#End Region

End Class
