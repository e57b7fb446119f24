' Builds the admin HTML for email templates stored in the EmailTemplates table: a paged list with
' checkboxes, an add or edit form, and a popup listing merge fields for the editor. It also holds
' the delete and save actions behind those pages. Each Function collects markup in a StringBlock
' using the shared clsFunctions helper, while the Subs only run SQL through clsDBOpen. The list
' links each template to the edit form and posts the checked IDs for deletion. The edit form posts
' to the save action with TemplateID and Page in hidden fields, and save inserts or updates
' depending on whether that ID already exists.
Imports System.Web
Public Class clsEmailTemplates

    ''' <summary>
    ''' control runs the SQL. The first argument is 1 where a DataSet is read back and 0 for the
    ''' DELETE, INSERT and UPDATE statements.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' component supplies request values, the portal ID, text escaping and the HTML building
    ''' helpers used throughout.
    ''' </summary>
    Dim component As New clsFunctions
    Const GetModuleID As Long = 0

    'Admin section
    Public Function ADM_Templates_Manage()
        Dim strRecords As New StringBlock
        Dim strDBName As String
        Dim alSubmitNames As ArrayList
        Dim alSubmitAction As ArrayList
        Dim intPerPage, intLoop, intCurrent, intNoItems As Integer
        Dim NoOfPages As Integer
        Dim first As Integer
        Dim last As Integer
        Dim intCount As Integer
        Dim strURL As String
        Dim rsCommon As System.Data.DataSet

        intCurrent = 0
        intLoop = 0
        intPerPage = 0
        intNoItems = 0
        last = 0
        NoOfPages = 0
        first = 0
        strDBName = ""

        'Arraylists to hold values for Filter Functions
        alSubmitNames = New ArrayList()
        alSubmitAction = New ArrayList()

        rsCommon = New System.Data.DataSet

        'Get a list of Templates
        rsCommon = control.ExecuteSQL(1, "SELECT * FROM EmailTemplates ORDER BY EmailSubject")

        ' With an empty table only a message is returned, and no form, table or page list is
        ' drawn.
        If rsCommon.Tables(0).Rows.Count = 0 Then
            strRecords.Send("<p class=""errorMsg"">" & component.LangText("No email templates have been added.", True) & "</p>")
        Else

            'draw form
            strRecords.Send(component.startForm("/cwadmin/admemailtemp.aspx?PortalID=" & CStr(component.intPortalID), "EmailTemp", "post", False, "", ""))

            'pass page that called us, we'll return to it once completed
            strRecords.Send(component.insHidden("Page", component.Request("Page", True), ""))

            ' The button label and its action value are added at the same index of the two lists
            ' so they stay paired.
            alSubmitNames.Add("Delete Templates")
            alSubmitAction.Add("Delete")
            strRecords.Send(component.drawFilterTable(alSubmitNames, alSubmitAction, "EmailTemp", False, "DoAction"))

            'start a new table
            strRecords.Send(component.startTable(0))

            'draw title bar
            strRecords.Send(component.drawTitleBar("Manage Email Templates", "4", "", True, "", True))

            strRecords.Send(component.startRow(0, "", ""))
            ' The header checkbox runs checkAll(this.form) on click, for ticking the TemplateID
            ' boxes of every row at once.
            strRecords.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            strRecords.Send(component.drawColumn(2, 0, "Template Name", True, "", 0, "", "", "", "", True, "", "", ""))
            strRecords.Send(component.drawColumn(3, 0, "Email Subject", True, "", 0, "", "", "", "", True, "", "", ""))
            strRecords.Send(component.drawColumn(4, 0, "Date Added", True, "", 0, "", "", "", "", True, "", "", ""))
            strRecords.Send(component.endRow())

            ' Val turns a missing or non-numeric Page into 0, which the check below treats as page
            ' 1.
            intCurrent = Val(component.Request("Page", True))
            ' intPerPage is one less than the configured records per page and is the offset of the
            ' last row within a page, so each page shows intPerPage + 1 rows. For example, RecPerAPage
            ' 10 gives intPerPage 9.
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intNoItems = rsCommon.Tables(0).Rows.Count
            If intPerPage <> 0 Then NoOfPages = intNoItems / intPerPage
            If intNoItems Mod 20 Then
                NoOfPages = NoOfPages
            End If
            If intCurrent <= 1 Then
                intLoop = 0
                intCurrent = 1
            Else
                ' This works out to (intCurrent - 1) * (intPerPage + 1). With intPerPage 9, page 3 starts
                ' at 27 - 9 + 2 = 20 and page 2 starts at 10.
                intLoop = (intCurrent * intPerPage) - intPerPage + (intCurrent - 1)
            End If
            ' Make sure last do not not go over limit
            last = intLoop + intPerPage
            ' Check to see if it goes over the limit
            If intNoItems < last Then
                ' Past the end, last is pulled back to the final row index. For example, 25 rows
                ' with intPerPage 9 on page 3 gives rows 20 to 24.
                last = intNoItems - 1
            End If
            intCount = 1

            For intLoop = intLoop To last
                ' When intNoItems equals last, the cap above is skipped and last equals the row
                ' count, so this exit stops before reading a row that does not exist. For example,
                ' 19 rows on page 2 show rows 10 to 18 and stop at 19.
                If rsCommon.Tables(0).Rows.Count = intLoop Then Exit For

                ' intCount starts at 1 and rises before each row, so data rows pass 2, 3 and so on
                ' to startRow and drawColumn, while the header row passes 0.
                intCount = intCount + 1
                ' The edit link carries the current Page so the edit form can keep it in a hidden
                ' field and lead back to the same list page.
                strURL = "/cwadmin/admemailtemp.aspx?DoAction=Modify&TemplateID=" & component.openNull(rsCommon.Tables(0).Rows(intLoop)("TemplateID"), False) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & CStr(component.intPortalID)

                strRecords.Send(component.startRow(intCount, "", ""))
                ' Every checkbox is named TemplateID with the row's ID as value, which is the list
                ' that ADM_Templates_Delete splits on commas.
                strRecords.Send(component.drawColumn(1, intCount, component.insCheckbox("TemplateID", component.openNull(rsCommon.Tables(0).Rows(intLoop)("TemplateID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                strRecords.Send(component.drawColumn(3, intCount, component.openNull(rsCommon.Tables(0).Rows(intLoop)("TemplateName"), False), False, "", 0, strURL, "", "", "", True, "", "", ""))
                strRecords.Send(component.drawColumn(3, intCount, component.openNull(rsCommon.Tables(0).Rows(intLoop)("EmailSubject"), False), False, "", 0, strURL, "", "", "", True, "", "", ""))
                strRecords.Send(component.drawColumn(4, intCount, component.openNull(rsCommon.Tables(0).Rows(intLoop)("DatePosted"), False), False, "", 0, strURL, "", "", "", True, "", "", ""))
                strRecords.Send(component.endRow())
            Next
            strRecords.Send(component.endTable())
            strRecords.Send(component.endForm())
            ' PageList gets the same intPerPage, one less than the rows per page, that the slicing
            ' above uses.
            strRecords.Send(component.PageList(intNoItems, intPerPage, intCurrent, "/cwadmin/admemailtemp.aspx?DoAction=DisplayTemplates&PortalID=" & CStr(component.intPortalID) & "&", ""))
        End If
        rsCommon.Dispose()
        rsCommon = Nothing
        Return strRecords.HTMLsource
    End Function

    ''' <summary>
    ''' Builds the add or edit form. A TemplateID with no matching row gives an empty Add Template
    ''' form, and a match fills the three fields from the first row found.
    ''' </summary>
    Public Function ADM_Templates_Modify()
        Dim TitleText As String = ""
        Dim TemplateName As String = ""
        Dim EmailSubject As String = ""
        Dim EmailBody As String = ""
        Dim strRecords As New StringBlock
        Dim rsCommon As New System.Data.DataSet

        rsCommon = control.ExecuteSQL(1, "SELECT * FROM EmailTemplates WHERE TemplateID='" & component.FixWord(component.Request("TemplateID", True)) & "'")


        If rsCommon.Tables(0).Rows.Count = 0 Then
            TitleText = "Add Template"
        Else
            TitleText = "Edit Template"
            TemplateName = component.openNull(rsCommon.Tables(0).Rows(0)("TemplateName"), False)
            EmailSubject = component.openNull(rsCommon.Tables(0).Rows(0)("EmailSubject"), False)
            EmailBody = component.openNull(rsCommon.Tables(0).Rows(0)("EmailBody"), False)

        End If
        rsCommon.Dispose()
        rsCommon = Nothing

        ' The three checks name the same fields as the inputs below. The first passes START and
        ' the last passes END, and the Save button runs the Verify script named in each.
        strRecords.Send(component.Verify_Form("frmEmailTemp", "TemplateName", "Template Name", "String", "START", "", "", "Verify", False, "1", False, True))
        strRecords.Send(component.Verify_Form("frmEmailTemp", "EmailSubject", "Email Subject", "String", "", "", "", "Verify", False, "1", False, True))
        strRecords.Send(component.Verify_Form("frmEmailTemp", "EmailBody", "Email Body", "WYSIWYG", "END", "", "", "Verify", False, "1", False, True))

        strRecords.Send(component.startFieldset("/cwadmin/admemailtemp.aspx?DoAction=Save&PortalID=" & CStr(component.intPortalID), TitleText, "EmailTemp", True, False, "", True, ""))

        ' TemplateID is passed through unchanged, so saving an existing ID updates that row, and a
        ' blank or unknown one leads ADM_Templates_Save to insert a new row.
        strRecords.Send(component.insHidden("TemplateID", component.Request("TemplateID", True), ""))
        strRecords.Send(component.insHidden("Page", component.Request("Page", True), ""))

        strRecords.Send(component.makeLabel("Template Name", True, True, False, False, "", "", ""))
        strRecords.Send(component.insTextbox("TemplateName", "200", "100", TemplateName, "Textbox", "", "", "", "", "") & "<br/>")
        strRecords.Send(component.makeLabel("Email Subject", True, True, False, False, "", "", ""))
        strRecords.Send(component.insTextbox("EmailSubject", "200", "100", EmailSubject, "Textbox", "", "", "", "", "") & "<br/>")
        strRecords.Send(component.insWYSIWYG("EmailBody", "540", "300", "EmailTemp", EmailBody, True, "", "1", False, True, False) & "<br/>")
        strRecords.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))

        strRecords.Send(component.endFieldset())

        Return strRecords.HTMLsource
    End Function

    ''' <summary>
    ''' Deletes one row per ID in the comma-separated TemplateID value posted by the list's
    ''' checkboxes. An empty value still splits into one empty element, so one DELETE matching
    ''' TemplateID '' runs.
    ''' </summary>
    Public Sub ADM_Templates_Delete()
        Dim TemplateID() As String
        TemplateID = Split(component.Request("TemplateID", True), ",")
        Dim count As Integer = 0
        For count = 0 To UBound(TemplateID, 1)

            control.ExecuteSQL(0, "DELETE FROM EmailTemplates WHERE TemplateID='" & component.FixWord(TemplateID(count)) & "'")
        Next

    End Sub

    ''' <summary>
    ''' Looks up the posted TemplateID first. No row means an INSERT under a new ID from
    ''' modIdentity.GetIdentity, and the posted ID is not used. A matching row means an UPDATE of
    ''' the name, subject and body only.
    ''' </summary>
    Public Sub ADM_Templates_Save()
        Dim rsCommon As New System.Data.DataSet
        rsCommon = control.ExecuteSQL(1, "SELECT TemplateID FROM EmailTemplates WHERE TemplateID='" & component.FixWord(component.Request("TemplateID", True)) & "'")
        If rsCommon.Tables(0).Rows.Count = 0 Then
            ' On insert the row also gets the current portal and the current time as text. The
            ' update leaves PortalID and DatePosted as they were.
            control.ExecuteSQL(0, "INSERT INTO EmailTemplates (TemplateID,TemplateName,EmailSubject,EmailBody,PortalID,DatePosted) VALUES('" & modIdentity.GetIdentity() & "','" & component.FixWord(component.Request("TemplateName", True)) & "','" & component.FixWord(component.Request("EmailSubject", True)) & "','" & component.FixWord(component.Request("EmailBody", True)) & "','" & CStr(component.intPortalID) & "','" & CStr(System.DateTime.Now) & "')")
        Else
            control.ExecuteSQL(0, "UPDATE EmailTemplates SET TemplateName='" & component.FixWord(component.Request("TemplateName", True)) & "',EmailSubject='" & component.FixWord(component.Request("EmailSubject", True)) & "',EmailBody='" & component.FixWord(component.Request("EmailBody", True)) & "' WHERE TemplateID='" & component.FixWord(component.Request("TemplateID", True)) & "'")
        End If
        rsCommon.Dispose()
        rsCommon = Nothing
    End Sub

    ''' <summary>
    ''' Returns the content of an editor popup listing merge fields. It shows one clickable row per
    ''' column of the Members table as [[Members.ColumnName]], then a last row for
    ''' [[Invoices.Display_Invoice]]. Clicking a row inserts that placeholder into the parent
    ''' window's editor and closes the popup.
    ''' </summary>
    Function ADM_Insert_Fields() As String
        Dim strBlock As New StringBlock
        Dim rsCommon As New System.Data.DataSet
        Dim blockID As Long = 0
        Dim count As Integer

        strBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
        strBlock.Send("function insertHTML(htmlCode)")
        strBlock.Send("{")
        ' insertHTML focuses the editor held in parent.oUtil.obj and returns early if it still
        ' lacks focus. In that case nothing is inserted and the popup stays open.
        strBlock.Send("parent.oUtil.obj.setFocus();")
        strBlock.Send("if(!parent.oUtil.obj.checkFocus()){return;}")
        strBlock.Send("var oEdit=parent.oUtil.obj;")
        strBlock.Send("oEdit.insertHTML(htmlCode);")
        strBlock.Send("windowClose();")
        strBlock.Send("}")
        strBlock.Send("function windowClose() {")
        ' The selection handler on parent.oUtil is cleared before the popup closes.
        strBlock.Send("parent.oUtil.onSelectionChanged=null;")
        strBlock.Send("self.closeWin();")
        strBlock.Send("};")
        strBlock.Send("</script>")
        strBlock.Send("<table width=""100%"" cellpadding=""0"" cellspacing=""0"">")
        strBlock.Send("<tr class=""TableTitle"">")
        strBlock.Send("<td>" & component.LangText("Insert Fields", True) & "</td>")
        strBlock.Send("<td align=""right""><img align=""absmiddle"" style=""cursor:Pointer"" src=""/images/admin/close.gif"" onclick=""window.close()""></td>")
        strBlock.Send("</tr>")

        ' Only the column names of this result are used, and its rows are never read.
        rsCommon = control.ExecuteSQL(1, "SELECT * FROM Members")

        For count = 0 To rsCommon.Tables(0).Columns.Count - 1
            ' OffSetRows on the loop index chooses between the TableBody1 and TableBody2 classes
            ' for each row.
            If component.OffSetRows(count) Then
                strBlock.Send("<tr class=""TableBody1"">")
            Else
                strBlock.Send("<tr class=""TableBody2"">")
            End If
            ' The placeholder goes through EscQuotes because it sits inside a quoted JavaScript
            ' string within the onclick attribute.
            strBlock.Send("<td colspan=""2"" style=""cursor:pointer"" onclick=""insertHTML(unescape('" & clsEncoding.EscQuotes("[[Members." & component.openNull(rsCommon.Tables(0).Columns(count).ColumnName, False) & "]]") & "'))"">Members." & component.openNull(rsCommon.Tables(0).Columns(count).ColumnName, False) & "</td>")
            strBlock.Send("</tr>")
            blockID = blockID + 1
        Next
        rsCommon.Dispose()
        ' blockID equals the column count after the loop and is raised once more, so the last
        ' row's class comes from column count plus 1. With 5 columns that is 6.
        blockID = blockID + 1
        If component.OffSetRows(blockID) Then
            strBlock.Send("<tr class=""TableBody1"">")
        Else
            strBlock.Send("<tr class=""TableBody2"">")
        End If
        strBlock.Send("<td colspan=""2"" style=""cursor:pointer"" onclick=""insertHTML(unescape('" & clsEncoding.EscQuotes("[[Invoices.Display_Invoice]]") & "'))"">Invoices.Display_Invoice</td>")
        strBlock.Send("</tr>")

        strBlock.Send("</table>")
        ADM_Insert_Fields = strBlock.HTMLsource

    End Function

End Class
