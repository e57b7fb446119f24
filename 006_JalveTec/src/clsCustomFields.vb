Imports Microsoft.VisualBasic
Imports System

Public Class clsCustomFields

	''' <summary>
	''' Every query in the class goes through this one instance's ExecuteSQL. Wherever a DataSet is
	''' read back from it, the first argument is 1.
	''' </summary>
	Dim control As New clsDBOpen
	''' <summary>
	''' Shared helper used by every method for request values, FixWord escaping before values are
	''' joined into SQL, openNull reads of columns, the current portal ID and all the admin HTML
	''' widgets.
	''' </summary>
	Dim component As New clsFunctions
    ''' <summary>
    ''' Returns the HTML list of custom fields for the requested module. A DeleteField action is
    ''' handled first, so the list is built after the delete.
    ''' </summary>
    Public Function Custom_Fields(Optional ByVal ShowID As Boolean = False) As String
        Dim strReturn As String
        Dim strSQL As String
        Dim sbSource As New StringBlock

        Dim rs As New DataSet()

        Dim arrColumns, arrValues As ArrayList


        Dim i, u As Integer
        Dim intModuleID As Long

        Dim strLink As String
        Dim rsRow As DataRow

        Dim strPortal As String = ""

        i = 0
        u = 0


        ' Val turns a missing or non-numeric ModuleID into 0, so intModuleID always holds a
        ' number.
        intModuleID = Val(component.Request("ModuleID", True))

        strLink = ""

        arrColumns = New ArrayList
        arrValues = New ArrayList

        'Check if user is trying to delete custom fields
        If component.Request("DoAction", True) = "DeleteField" Then
            ' Runs before the SELECT so the rows just deleted are not listed. Custom_Fields_Delete
            ' reads the checked FieldIDs from the request itself.
            Custom_Fields_Delete()
        End If


        ' Unless CompareKeys accepts "2", the query is narrowed to fields whose pipe-delimited
        ' PortalIDs contain the current portal ID.
        If Not component.CompareKeys("2") Then
            strPortal = " AND PortalIDs LIKE '%|" & component.intPortalID & "|%'"
        End If

        If CStr(intModuleID) <> "" Then
			' Module 7 also picks up fields tagged with module 107. ModuleIDs is a pipe-delimited
			' list, so '%|7|%' matches '|3|7|' but not '|17|', because both surrounding pipes must
			' be present.
			If Val(intModuleID) = 7 Then

				rs = control.ExecuteSQL(1, "SELECT * FROM CustomFields WHERE ModuleIDs LIKE '%|" & component.FixWord(intModuleID) & "|%' OR ModuleIDs LIKE '%|107|%'" & strPortal & " ORDER BY Weight, FieldName")
            Else
                rs = control.ExecuteSQL(1, "SELECT * FROM CustomFields WHERE ModuleIDs LIKE '%|" & component.FixWord(intModuleID) & "|%'" & strPortal & " ORDER BY Weight, FieldName")
            End If
        Else
            rs = control.ExecuteSQL(1, "SELECT * FROM CustomFields" & IIf(strPortal <> "", " WHERE " & strPortal, "") & " ORDER BY Weight, FieldName")
        End If


        ' u is the total row count. Each row's weight control receives it together with that row's
        ' 1-based position.
        u = rs.Tables(0).Rows.Count

        If u = 0 Then
            ' With no matching fields, only this message is returned: no form, table or delete
            ' action is drawn.
            sbSource.Send("<p class=""errorMsg"">" & component.LangText("No custom fields have been added.", True) & "</p>")
        Else
            ' The form posts back to the same admin page. The filter table's only action has the
            ' value DeleteField, which is the DoAction this method checks at its start.
            sbSource.Send(component.startForm("/cwadmin/admcustomfields.aspx", "frmFields"))
            sbSource.Send(component.insHidden("ModuleID", intModuleID))

            arrColumns.Add("Delete fields")
            arrValues.Add("DeleteField")

            sbSource.Send(component.drawFilterTable(arrColumns, arrValues, "frmFields"))

            sbSource.Send(component.startTable())
            ' The title bar width follows the header row: six columns when module 7 adds the
            ' Template Function column, five otherwise.
            sbSource.Send(component.drawTitleBar("Manage Custom Fields", IIf(Val(component.Request("ModuleID", True)) = 7, "6", "5")))
            sbSource.Send(component.startRow(0, "", ""))

            ' The header checkbox passes its own checked state to boxcheck for the whole form, so
            ' ticking it ticks every row's checkbox.
            sbSource.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            sbSource.Send(component.drawColumn(2, 0, "Field Name", True))
            sbSource.Send(component.drawColumn(3, 0, "Answer Type", True))
            sbSource.Send(component.drawColumn(4, 0, "Required", True))
            sbSource.Send(component.drawColumn(5, 0, "Order", True))
			If Val(component.Request("ModuleID", True)) = 7 Then sbSource.Send(component.drawColumn(6, 0, "Template Function", True))
            sbSource.Send(component.endRow())

            For Each rsRow In rs.Tables(0).Rows
                ' i counts body rows from 1 because the header row was drawn as row 0. The same i
                ' goes to startRow and to each drawColumn.
                i = i + 1
                ' The name, type and required cells all link to the edit form for this field.
                ' ModuleID is carried along so the edit stays in the same module.
                strLink = "/cwadmin/admcustomfields.aspx?DoAction=EditField&FieldID=" & component.openNull(rsRow("FieldID")) & "&ModuleID=" & intModuleID

                sbSource.Send(component.startRow(i, "", ""))
                ' Every row checkbox is named FieldID, so the checked boxes post as one
                ' comma-separated FieldID value, which Custom_Fields_Delete splits.
                sbSource.Send(component.drawColumn(1, i, component.insCheckbox("FieldID", component.openNull(rsRow("FieldID")))))
                sbSource.Send(component.drawColumn(2, i, "<img src=""" & component.GetDirValue("ImageDir", True) & "admin/dir_dir.gif"" border=""0""> " & component.openNull(rsRow("FieldName")), , , , strLink))

                sbSource.Send(component.drawColumn(3, i, component.GetAnswerType(component.openNull(rsRow("AnswerType"))), , , , strLink))
                sbSource.Send(component.drawColumn(4, i, component.openNull(rsRow("Required")), , , , strLink))

                ' The reorder URL names this field and module and is left ending in '&', ready for
                ' more query parameters. UpdateWeight is passed as the action.
                sbSource.Send(component.drawColumn(5, i, component.insWeight(u, i, "/cwadmin/admcustomfields.aspx?FieldID=" & component.openNull(rsRow("FieldID")) & "&ModuleID=" & intModuleID & "&", "UpdateWeight")))

                If Val(component.Request("ModuleID", True)) = 7 Then
                    ' For module 7, shows the placeholder token built from the field's ID; for
                    ' example, FieldID 12 gives [[CUSTOM12]].
                    sbSource.Send(component.drawColumn(6, i, "[[CUSTOM" & component.openNull(rsRow("FieldID")) & "]]"))
                End If

                sbSource.Send(component.endRow())
            Next

            sbSource.Send(component.endTable())
            sbSource.Send(component.endForm())
        End If

        rs.Dispose()
        ' The whole page is returned as one string taken from the StringBlock.
        strReturn = sbSource.HTMLsource

        Return strReturn

    End Function

    ''' <summary>
    ''' Moves one option of a field to the posted NewWeight by renumbering the field's other options
    ''' around it. The three steps below must run in this order, because the second pass relies on
    ''' both the first pass's numbering and the moved option's new weight.
    ''' </summary>
    Public Sub Custom_Fields_Options_Weight_Save()

        Dim rsTemp As New DataSet
        Dim i As Long
        Dim z As DataRow
        Dim strSQL As String

        i = 0

        ' The first pass renumbers every other option of the field 1, 2, 3 and so on in its
        ' current order, closing gaps. i keeps its final value for the second pass.
        rsTemp = control.ExecuteSQL(1, "SELECT OptionID,Weight FROM CustomFieldOptions WHERE OptionID <> '" & component.FixWord(component.Request("OptionID", True)) & "' AND FieldID='" & component.FixWord(component.Request("FieldID", True)) & "' ORDER BY Weight, OptionName")
        If rsTemp.Tables(0).Rows.Count > 0 Then
            For Each z In rsTemp.Tables(0).Rows
                i = i + 1
                control.ExecuteSQL(0, "UPDATE CustomFieldOptions SET Weight='" & i & "' WHERE OptionID='" & component.openNull(z("OptionID"), True) & "'")
            Next
        End If
        rsTemp.Dispose()

        ' The moved option takes NewWeight exactly as posted.
        control.ExecuteSQL(0, "UPDATE CustomFieldOptions SET Weight='" & component.FixWord(component.Request("NewWeight", True)) & "' WHERE OptionID='" & component.FixWord(component.Request("OptionID", True)) & "'")

        ' The second pass pushes the options at or above NewWeight past the highest number used so
        ' far. Example: with A1 B2 C3 D4 and D moved to 2, the first pass leaves A1 B2 C3 with
        ' i=3. D becomes 2, then B and C become 4 and 5, giving the order A, D, B, C. Gaps are
        ' left, but the reads sort by Weight, so only the order matters.
        rsTemp = control.ExecuteSQL(1, "SELECT OptionID,Weight FROM CustomFieldOptions WHERE OptionID <> '" & component.FixWord(component.Request("OptionID", True)) & "' AND Weight >= " & Val(component.Request("NewWeight", True)) & " AND FieldID='" & component.FixWord(component.Request("FieldID", True)) & "' ORDER BY Weight, OptionName")
        If rsTemp.Tables(0).Rows.Count > 0 Then
            For Each z In rsTemp.Tables(0).Rows
                i = i + 1
                control.ExecuteSQL(0, "UPDATE CustomFieldOptions SET Weight='" & i & "' WHERE OptionID='" & component.openNull(z("OptionID"), True) & "'")
            Next
        End If
        rsTemp.Dispose()
    End Sub

    ''' <summary>
    ''' Performs the same three-step reorder as Custom_Fields_Options_Weight_Save, applied to fields
    ''' instead of options. Only fields whose ModuleIDs contain the posted ModuleID are renumbered;
    ''' fields of other modules keep their weights.
    ''' </summary>
    Public Sub Custom_Fields_Weight_Save()

        Dim rsTemp As New DataSet
        Dim i As Long
        Dim z As DataRow
        Dim strSQL As String

        i = 0

        ' Uses the same pipe-delimited LIKE match as the field list, so fields shared with the
        ' module are renumbered together with it.
        rsTemp = control.ExecuteSQL(1, "SELECT FieldID,Weight FROM CustomFields WHERE FieldID <> '" & component.FixWord(component.Request("FieldID", True)) & "' AND ModuleIDs LIKE '%|" & component.FixWord(component.Request("ModuleID", True)) & "|%' ORDER BY Weight, FieldName")
        If rsTemp.Tables(0).Rows.Count > 0 Then
            For Each z In rsTemp.Tables(0).Rows
                i = i + 1
                control.ExecuteSQL(0, "UPDATE CustomFields SET Weight='" & i & "' WHERE FieldID='" & component.openNull(z("FieldID"), True) & "'")
            Next
        End If
        rsTemp.Dispose()

        ' The moved field takes NewWeight as posted, between the first pass's renumbering and the
        ' second pass's shift.
        control.ExecuteSQL(0, "UPDATE CustomFields SET Weight='" & component.FixWord(component.Request("NewWeight", True)) & "' WHERE FieldID='" & component.FixWord(component.Request("FieldID", True)) & "'")

        rsTemp = control.ExecuteSQL(1, "SELECT FieldID,Weight FROM CustomFields WHERE FieldID <> '" & component.FixWord(component.Request("FieldID", True)) & "' AND Weight >= '" & component.FixWord(component.Request("NewWeight", True)) & "' AND ModuleIDs LIKE '%|" & component.FixWord(component.Request("ModuleID", True)) & "|%' ORDER BY Weight, FieldName")
        If rsTemp.Tables(0).Rows.Count > 0 Then
            For Each z In rsTemp.Tables(0).Rows
                i = i + 1
                control.ExecuteSQL(0, "UPDATE CustomFields SET Weight='" & i & "' WHERE FieldID='" & component.openNull(z("FieldID"), True) & "'")
            Next
        End If
        rsTemp.Dispose()

    End Sub

    ''' <summary>
    ''' Dispatches on DoAction. The option actions hand off to the option methods, and any other
    ''' action (saving first when it is SaveField) renders the add or edit form for the field named
    ''' by FieldID.
    ''' </summary>
    Public Function Custom_Fields_Modify() As String

        Dim strReturn As String
        Dim strSQL As String = ""
        Dim sbSource As New StringBlock

        Dim rs As New DataSet

        Dim strCheckedSearch As String = ""

        Dim strTitle As String = ""
        Dim strFieldName As String = ""
        Dim strAnswerType As String = ""
        Dim strFieldType As String = ""
        Dim intSectionID As String = ""
        Dim strRequired As Boolean = False
        Dim strListUnder As String = ""
        Dim strModuleIDs As String = ""
        Dim intWeight As Integer = 0

        Dim strFieldID As String = ""

        Dim strDropMultiple As String = ""
        Dim strDropSingle As String = ""
        Dim strProfiles As String = ""
        Dim strMatchMaker As String = ""

        Dim strPortalIDs As String = ""
        Dim strRequired1 As String = ""
        Dim strRequired0 As String = ""
        Dim strDateSel As String = ""

        Dim strImageAnswer As String = ""
        Dim strText As String = ""
        Dim strSearchText As String = ""

        ' Like the other selection strings above, these hold either nothing or the selected
        ' attribute for one dropdown entry. At most one per dropdown is set, so a new field with
        ' no AnswerType shows the browser's first entry.
        Dim strText1, strText2, strText3, strText4, strText5, strText6 As String

		strText1 = ""
		strText2 = ""
		strText3 = ""
		strText4 = ""
		strText5 = ""
		strText6 = ""

		Select Case component.Request("DoAction", True)

			Case "SaveOptions"

				' The save and delete paths return an empty page. Both option methods end by
				' redirecting to the option list.
				Custom_Fields_Options_Save()

				strReturn = ""

			Case "DeleteOption"

				Custom_Fields_Options_Delete()

				strReturn = ""

			Case "ListOptions"

				' Shows the option list for the posted field. ModuleID passes through Val, so a
				' missing value becomes 0.
				strReturn = Custom_Fields_Options(component.Request("FieldID", True), Val(component.Request("ModuleID", True)))

			Case Else

				If component.Request("DoAction", True) = "SaveField" Then

					' A posted FieldID updates that row. An empty FieldID, as on the add form,
					' gets a new ID from GetIdentity.
					If component.Request("FieldID", True) <> "" Then
						strFieldID = component.Request("FieldID", True)
					Else
						strFieldID = GetIdentity()
					End If


					' UpdateRecord receives the posted column names, the table, the key column and
					' the key, plus 'name|$$|value' pairs. Searchable goes through Val, so an
					' unchecked box, which posts nothing, saves 0; the FieldID pair carries the ID
					' chosen above.
					component.UpdateRecord("FieldName,AnswerType,FieldType,SectionID,Required,ModuleIDs,Weight,PortalIDs", "CustomFields", "FieldID", strFieldID, "Searchable|$$|" & Val(component.Request("Searchable", True)), "FieldID|$$|" & strFieldID)

					' For the four option-based answer types, the option list for the saved field
					' is returned at once so options can be added. Every other type redirects back
					' to the field list.
					If component.Request("AnswerType", True) = "DropdownM" Or component.Request("AnswerType", True) = "DropdownS" Or component.Request("AnswerType", True) = "Radio" Or component.Request("AnswerType", True) = "Checkbox" Then
						strReturn = Custom_Fields_Options(strFieldID, Val(component.Request("ModuleID", True)))
						Return strReturn
					Else
						component.Redirect("/cwadmin/admcustomfields.aspx?DoAction=CustomFields&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID", True)))
					End If

				End If

                ' Loads the field being edited. No row, as with an empty FieldID, means the add
                ' form is shown.
                rs = control.ExecuteSQL(1, "SELECT * FROM CustomFields WHERE FieldID='" & component.FixWord(component.Request("FieldID", True)) & "'")


                If rs.Tables(0).Rows.Count = 0 Then

                    strTitle = component.LangText("Add Custom Field", True)
                    strRequired = False
                    strModuleIDs = component.Request("ModuleID", True)

                    ' The weight for a new field is the count of all custom fields in every module
                    ' plus one: with 4 rows it is 5, and it is 1 for an empty table.
                    rs = control.ExecuteSQL(1, "SELECT FieldID FROM CustomFields")
                    If rs.Tables(0).Rows.Count > 0 Then
                        intWeight = rs.Tables(0).Rows.Count + 1
                    Else
                        intWeight = 1
                    End If
                    rs.Dispose()

                    ' A new field is pre-tagged with the current portal in pipe form; portal 3,
                    ' for example, gives '|3|'.
                    strPortalIDs = "|" & component.intPortalID & "|"

                Else
					strTitle = component.LangText("Edit Custom Field", True)

					intSectionID = component.openNull(rs.Tables(0).Rows(0)("SectionID"))
					strFieldName = component.openNull(rs.Tables(0).Rows(0)("FieldName"))
					strAnswerType = component.openNull(rs.Tables(0).Rows(0)("AnswerType"))
					strFieldType = component.openNull(rs.Tables(0).Rows(0)("FieldType"))
					strRequired = component.openBoolean(rs.Tables(0).Rows(0)("Required"))
					strModuleIDs = component.openNull(rs.Tables(0).Rows(0)("ModuleIDs"))
					' openNull's result is assigned to an Integer, so the stored Weight must
					' convert to a number.
					intWeight = component.openNull(rs.Tables(0).Rows(0)("Weight"))
					strListUnder = component.openNull(rs.Tables(0).Rows(0)("ListUnder"))
					strPortalIDs = component.openNull(rs.Tables(0).Rows(0)("PortalIDs"))

					' Only a true Searchable value pre-checks the Searchable box; anything else
					' leaves it clear.
					If component.openBoolean(rs.Tables(0).Rows(0)("Searchable")) = True Then strCheckedSearch = " checked=""checked"""

				End If

				rs.Dispose()

				Select Case strAnswerType
					Case "ShortAnswer"
						strText1 = " selected=""selected"""
					Case "LongAnswer"
						strText2 = " selected=""selected"""
					Case "DropdownM"
						strDropMultiple = " selected=""selected"""
					Case "DropdownS"
						strDropSingle = " selected=""selected"""
					Case "Radio"
						strText6 = " selected=""selected"""
					Case "Checkbox"
						strText3 = " selected=""selected"""

					Case "Date"
						strDateSel = " selected=""selected"""

					Case "Image"
						strImageAnswer = " selected=""selected"""
				End Select

				Select Case strFieldType
					Case "WE"
						strText4 = " selected=""selected"""
					Case "WV"
						strSearchText = " selected=""selected"""
					Case "WO"
						strText5 = " selected=""selected"""
					Case "HA"
						strText = " selected=""selected"""
				End Select

				Select Case strListUnder
					Case "Profiles"
						strProfiles = " selected=""selected"""
					Case "MatchMaker"
						strMatchMaker = " selected=""selected"""
				End Select

				' A new field defaults to Required No, because strRequired starts False.
				If strRequired = True Then
					strRequired1 = " selected=""selected"""
				Else
					strRequired0 = " selected=""selected"""
				End If

				' The three Verify_Form calls are passed START, nothing and END in turn under the
				' function name Verify, which the Save button calls. Keep them in this order and
				' ahead of the fieldset.
				sbSource.Send(component.Verify_Form("frmFields", "ModuleIDs", "", "", "START", "SelModules", "GatherIDs", "Verify"))
				sbSource.Send(component.Verify_Form("frmFields", "PortalIDs", "", "", "", "SelPortals", "GatherIDs", "Verify"))
				sbSource.Send(component.Verify_Form("frmFields", "FieldName", "Field Name", "String", "END", "", "", "Verify"))

				sbSource.Send(component.startFieldset("/cwadmin/admcustomfields.aspx?DoAction=SaveField", strTitle, "Fields", True))
				' FieldID is echoed back as requested, so a new field posts an empty FieldID and
				' the SaveField branch gives it a new ID.
				sbSource.Send(component.insHidden("FieldID", component.Request("FieldID", True)))
				sbSource.Send(component.insHidden("ModuleID", component.Request("ModuleID", True)))
				' Posts the computed or stored weight back, so saving keeps the field's place in
				' the order.
				sbSource.Send(component.insHidden("Weight", intWeight))

				'Sections list
				rs = control.ExecuteSQL(1, "SELECT SectionID,SectionName FROM CustomSections ORDER BY Weight,SectionName")
				' The section dropdown is drawn only when sections exist. Its empty first entry
				' lets a field belong to no section.
				If rs.Tables(0).Rows.Count > 0 Then
					Dim row As DataRow
					sbSource.Send(component.makeLabel("Section Name", True))
					sbSource.Send("<select name=""SectionID"" id=""SectionID"">")
					sbSource.Send("<option value="""">" & component.LangText("---- No Section ----", True) & "</option>")
					For Each row In rs.Tables(0).Rows
						' Marks as selected the entry whose SectionID equals the field's stored
						' SectionID; a new field's empty SectionID matches none.
						sbSource.Send("<option value=""" & component.openNull(row("SectionID")) & """" & IIf(intSectionID = component.openNull(row("SectionID"), False), " selected=""selected""", "") & ">" & component.openNull(row("SectionName")) & "</option>")
					Next
					sbSource.Send("</select><br/>")
				End If
				rs.Dispose()

				'Field Name
				sbSource.Send(component.makeLabel("Field Name", True))
				sbSource.Send(component.insTextbox("FieldName", "200", "100", strFieldName, "Textbox") & "<br/>")

				'Answer Type
				sbSource.Send(component.makeLabel("Answer Type", True))
				sbSource.Send("<select name=""AnswerType"">")
				sbSource.Send("<option value=""ShortAnswer""" & strText1 & ">" & component.LangText("Short Answer", True) & "</option>")
				sbSource.Send("<option value=""LongAnswer""" & strText2 & ">" & component.LangText("Long Answer", True) & "</option>")
				sbSource.Send("<option value=""DropdownM""" & strDropMultiple & ">" & component.LangText("Dropdown", True) & " (" & component.LangText("Multiple Selection", True) & ")</option>")
				sbSource.Send("<option value=""DropdownS""" & strDropSingle & ">" & component.LangText("Dropdown", True) & " (" & component.LangText("Single Selection", True) & ")</option>")
				sbSource.Send("<option value=""Radio""" & strText6 & ">" & component.LangText("Radio Buttons", True) & "</option>")
				sbSource.Send("<option value=""Checkbox""" & strText3 & ">" & component.LangText("Checkboxes", True) & "</option>")
				sbSource.Send("<option value=""Date""" & strDateSel & ">" & component.LangText("Date", True) & "</option>")

				' The Image Upload answer type is offered only for module 7, matching the extra
				' Template Function column in the list.
				If Val(component.Request("ModuleID", True)) = 7 Then
					sbSource.Send("<option value=""Image""" & strImageAnswer & ">" & component.LangText("Image Upload", True) & "</option>")
				End If

				sbSource.Send("</select><br/>")


				'Required
				sbSource.Send(component.makeLabel("Required", True))
				sbSource.Send("<select name=""Required"">")
				sbSource.Send("<option value=""1""" & strRequired1 & ">" & component.LangText("Yes", True) & "</option>")
				sbSource.Send("<option value=""0""" & strRequired0 & ">" & component.LangText("No", True) & "</option>")
				sbSource.Send("</select><br/>")

				'field type
				sbSource.Send(component.makeLabel("Field Type", True))
				sbSource.Send("<select name=""FieldType"">")
				sbSource.Send("<option value=""WE""" & strText4 & ">" & component.LangText("Write/Edit", True) & "</option>")
				sbSource.Send("<option value=""WV""" & strSearchText & ">" & component.LangText("Write/View", True) & "</option>")
				sbSource.Send("<option value=""WO""" & strText5 & ">" & component.LangText("Write Only", True) & "</option>")
				sbSource.Send("<option value=""HA""" & strText & ">" & component.LangText("Encrypt Value", True) & "</option>")
				sbSource.Send("</select><br/>")

				'Searchable
				sbSource.Send("<center>" & component.insCheckbox("Searchable", "1", strCheckedSearch) & " " & component.LangText("Mark field as searchable") & "</center>")

				'Modules
				sbSource.Send(component.makeLabel("Modules to show custom field in.", False, True, True, True))
				' The module picker starts from the stored ModuleIDs, or for a new field from the
				' requested ModuleID.
				sbSource.Send(component.GetModuleList("CustomFields", strModuleIDs, "frmFields") & "<br/>")


				'Portals
				If component.Setup(60, "PortalsEnable") = "Enable" And component.intPortalID = 0 Then
					strSQL = "SELECT * FROM Portals ORDER BY PortalTitle"

					rs = control.ExecuteSQL(1, strSQL)
					If rs.Tables(0).Rows.Count > 0 Then
						sbSource.Send(component.makeLabel("Portals to show custom field in.", False, True, True, True))
						sbSource.Send(component.GetPortalList(strPortalIDs, "frmFields", True) & "<br/>")
					Else
						' When portals are enabled but none exist, '|0|' is posted, just as when
						' portals are off.
						sbSource.Send(component.insHidden("PortalIDs", "|0|"))
					End If
					rs.Dispose()
				Else
					sbSource.Send(component.insHidden("PortalIDs", "|0|"))
				End If

				' Save runs the Verify script built at the top of the form rather than submitting
				' directly.
				sbSource.Send(component.FieldsetButtons("javascript:Verify()"))
				sbSource.Send(component.endFieldset())

                Return sbSource.HTMLsource

        End Select

        Return strReturn

    End Function


    ''' <summary>
    ''' Deletes each field in the comma-separated FieldID value, together with its options and its
    ''' CustomFieldUsers rows. An empty FieldID still makes one pass, with an empty ID.
    ''' </summary>
    Public Sub Custom_Fields_Delete()
        Dim strEntry As String()
        Dim i As Integer
        strEntry = Split(component.Request("FieldID", True), ",")
        ' Split always returns at least one element, so UBound is never below 0 here.
        For i = 0 To UBound(strEntry)
            control.ExecuteSQL(1, "DELETE FROM CustomFields WHERE FieldID='" & component.FixWord(strEntry(i)) & "'")
            control.ExecuteSQL(1, "DELETE FROM CustomFieldOptions WHERE FieldID='" & component.FixWord(strEntry(i)) & "'")
			control.ExecuteSQL(1, "DELETE FROM CustomFieldUsers WHERE FieldID='" & component.FixWord(strEntry(i)) & "'")
		Next

    End Sub

    ''' <summary>
    ''' Returns the option list for one field followed by a five-row form for adding options. When
    ''' the field has no options, the list gives way to a message, but the add form is always shown.
    ''' </summary>
    Public Function Custom_Fields_Options(ByVal intFieldID As String, ByVal intModuleID As Long) As String
        Dim strReturn As String
        Dim strSQL As String
        Dim sbSource As New StringBlock

        Dim rs As New DataSet()

        Dim arrColumns, arrValues As ArrayList

        Dim i, u As Integer
        Dim x As Long
        Dim z As DataRow

        i = 0
        u = 0
        x = 0

        arrColumns = New ArrayList
        arrValues = New ArrayList

        'Check if user is trying to delete custom fields
        If component.Request("DoAction", True) = "DeleteOption" Then
            Custom_Fields_Delete()
        End If


        ' x is the weight for the first new option: with 3 existing options it is 4, and the add
        ' form posts it as Weight.
        rs = control.ExecuteSQL(1, "SELECT FieldID FROM CustomFieldOptions WHERE FieldID='" & component.FixWord(intFieldID) & "'")

        If rs.Tables(0).Rows.Count > 0 Then
            x = rs.Tables(0).Rows.Count + 1
        Else
            x = 1
        End If
        rs.Dispose()

        rs = control.ExecuteSQL(1, "SELECT * FROM CustomFieldOptions WHERE FieldID='" & component.FixWord(intFieldID) & "' ORDER BY Weight, OptionName")

        If rs.Tables(0).Rows.Count = 0 Then
            sbSource.Send("<p class=""errorMsg"">" & component.LangText("No custom options have been added.", True) & "</p>")
        Else

            ' u is the option count, passed with each row's position to the weight control as in
            ' the field list.
            u = rs.Tables(0).Rows.Count

            sbSource.Send(component.startForm("/cwadmin/admcustomfields.aspx", "frmFields"))
            sbSource.Send(component.insHidden("ModuleID", intModuleID))
            sbSource.Send(component.insHidden("FieldID", intFieldID))

            arrColumns.Add("Delete options")
            arrValues.Add("DeleteOption")

            sbSource.Send(component.drawFilterTable(arrColumns, arrValues, "frmFields"))

            sbSource.Send(component.startTable())
            ' The title bar spans the four columns of the header row below.
            sbSource.Send(component.drawTitleBar("Manage Custom Field Options", "4"))
            sbSource.Send(component.startRow(0, "", ""))

            sbSource.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            sbSource.Send(component.drawColumn(2, 0, "Option Name", True))
            sbSource.Send(component.drawColumn(3, 0, "Option Value", True))
            sbSource.Send(component.drawColumn(4, 0, "Order", True))
            sbSource.Send(component.endRow())

            For Each z In rs.Tables(0).Rows
                i = i + 1
                sbSource.Send(component.startRow(i, "", ""))
                ' Every row checkbox is named OptionID, so the checked options post as one
                ' comma-separated value, which Custom_Fields_Options_Delete splits.
                sbSource.Send(component.drawColumn(1, i, component.insCheckbox("OptionID", component.openNull(z("OptionID")))))
                sbSource.Send(component.drawColumn(2, i, component.openNull(z("OptionName"))))
                sbSource.Send(component.drawColumn(3, i, component.openNull(z("OptionValue"))))
                ' The reorder URL names the option and carries the requested FieldID and ModuleID,
                ' URL-encoded, ending in '&' like the field list's.
                sbSource.Send(component.drawColumn(4, i, component.insWeight(u, i, "/cwadmin/admcustomfields.aspx?OptionID=" & component.openNull(z("OptionID")) & "&FieldID=" & clsEncoding.UrlEncode(component.Request("FieldID", True)) & "&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID", True)) & "&", "UpdateWeight")))
                sbSource.Send(component.endRow())
            Next

            sbSource.Send(component.endTable())
            sbSource.Send(component.endForm())
        End If

        rs.Dispose()
        ' The add form posts DoAction=SaveOptions, which Custom_Fields_Modify sends to
        ' Custom_Fields_Options_Save along with the hidden FieldID, ModuleID and starting Weight.
        sbSource.Send(component.startForm("/cwadmin/admcustomfields.aspx?DoAction=SaveOptions", "frmNewOptions"))
        sbSource.Send(component.insHidden("FieldID", intFieldID))
        sbSource.Send(component.insHidden("ModuleID", intModuleID))
        sbSource.Send(component.insHidden("Weight", x))

        sbSource.Send("<table class=""Table"">")
        sbSource.Send("<tr class=""TableTitle"">")
        sbSource.Send("<td colspan=""3"" align=""center""><b>" & component.LangText("Add Options", True) & "</b></td>")
        sbSource.Send("</tr><tr class=""TableHeader"">")
        sbSource.Send("<td width=""100""></td>")
        sbSource.Send("<td><b>" & component.LangText("Option Name", True) & "</b></td>")
        sbSource.Send("<td><b>" & component.LangText("Option Value", True) & "</b></td>")
        sbSource.Send("</tr><tr class=""TableBody1"">")
        ' The five numbered row pairs, OptionName1 to OptionName5 and OptionValue1 to
        ' OptionValue5, are the names Custom_Fields_Options_Save loops over. Adding a row needs
        ' the loop bound changed too.
        sbSource.Send("<td width=""100""><b>" & component.LangText("Option 1", True) & "</b></td>")
        sbSource.Send("<td>" & component.insTextbox("OptionName1", "200", "50", "", "Textbox") & "</td>")
        sbSource.Send("<td>" & component.insTextbox("OptionValue1", "200", "50", "", "Textbox") & "</td>")
        sbSource.Send("</tr><tr class=""TableBody1"">")
        sbSource.Send("<td width=""100""><b>" & component.LangText("Option 2") & "</b></td>")
        sbSource.Send("<td>" & component.insTextbox("OptionName2", "200", "50", "", "Textbox") & "</td>")
        sbSource.Send("<td>" & component.insTextbox("OptionValue2", "200", "50", "", "Textbox") & "</td>")
        sbSource.Send("</tr><tr class=""TableBody1"">")
        sbSource.Send("<td width=""100""><b>" & component.LangText("Option 3") & "</b></td>")
        sbSource.Send("<td>" & component.insTextbox("OptionName3", "200", "50", "", "Textbox") & "</td>")
        sbSource.Send("<td>" & component.insTextbox("OptionValue3", "200", "50", "", "Textbox") & "</td>")
        sbSource.Send("</tr><tr class=""TableBody1"">")
        sbSource.Send("<td width=""100""><b>" & component.LangText("Option 4") & "</b></td>")
        sbSource.Send("<td>" & component.insTextbox("OptionName4", "200", "50", "", "Textbox") & "</td>")
        sbSource.Send("<td>" & component.insTextbox("OptionValue4", "200", "50", "", "Textbox") & "</td>")
        sbSource.Send("</tr><tr class=""TableBody1"">")
        sbSource.Send("<td width=""100""><b>" & component.LangText("Option 5") & "</b></td>")
        sbSource.Send("<td>" & component.insTextbox("OptionName5", "200", "50", "", "Textbox") & "</td>")
        sbSource.Send("<td>" & component.insTextbox("OptionValue5", "200", "50", "", "Textbox") & "</td>")
        sbSource.Send("</tr><tr class=""TableBody1"">")
        sbSource.Send("<td colspan=""3"" align=""center"">")
        ' Cancel returns to the field list for the same module without saving.
        sbSource.Send(component.InsButton("Cancel", "/cwadmin/admcustomfields.aspx?DoAction=CustomFields&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID", True))) & " ")
        sbSource.Send(component.InsButton("Save", "javascript:document.frmNewOptions.submit()") & "</td>")
        sbSource.Send("</tr>")
        sbSource.Send("</table>")
        sbSource.Send(component.endForm())

        strReturn = sbSource.HTMLsource

        Return strReturn


    End Function

    ''' <summary>
    ''' Deletes each option in the comma-separated OptionID value, then redirects to that field's
    ''' option list.
    ''' </summary>
    Public Sub Custom_Fields_Options_Delete()

        Dim strEntry As String()
        Dim i As Integer
        strEntry = Split(component.Request("OptionID", True), ",")
        For i = 0 To UBound(strEntry)
            control.ExecuteSQL(0, "DELETE FROM CustomFieldOptions WHERE OptionID='" & component.FixWord(strEntry(i)) & "'")
        Next

        ' Redirects with FieldID and ModuleID from the request, so the list reopens for the same
        ' field and module.
        component.Redirect("/cwadmin/admcustomfields.aspx?DoAction=ListOptions&FieldID=" & clsEncoding.UrlEncode(component.Request("FieldID", True)) & "&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID", True)))

    End Sub

    ''' <summary>
    ''' Inserts up to five new options for the posted field, each with a new ID from GetIdentity,
    ''' and then redirects to the option list. It does nothing unless DoAction is SaveOptions.
    ''' </summary>
    Public Sub Custom_Fields_Options_Save()

        Dim i As Integer

        If component.Request("DoAction", True) = "SaveOptions" Then

            For i = 1 To 5

                ' A row is saved only when both its name and its value are filled in; half-filled
                ' rows are skipped.
                If component.Request("OptionName" & i, True) <> "" And component.Request("OptionValue" & i, True) <> "" Then
                    ' The weight is the posted Weight plus the row slot minus one. For example,
                    ' with Weight 4 and only rows 1 and 3 filled, the weights are 4 and 6, because
                    ' the offset follows the slot, not the number of rows saved.
                    control.ExecuteSQL(0, "INSERT INTO CustomFieldOptions (OptionID,FieldID,OptionName,OptionValue,Weight) VALUES('" & GetIdentity() & "','" & component.FixWord(component.Request("FieldID", True)) & "', '" & component.FixWord(component.Request("OptionName" & i, True)) & "', '" & component.FixWord(component.Request("OptionValue" & i, True)) & "', '" & Val(Val(component.Request("Weight", True)) + i - 1) & "')")
                End If

            Next

            component.Redirect("/cwadmin/admcustomfields.aspx?DoAction=ListOptions&FieldID=" & clsEncoding.UrlEncode(component.Request("FieldID", True)) & "&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID", True)))

        End If

    End Sub

    ''' <summary>
    ''' Returns the HTML list of all custom sections, independent of module or portal. A
    ''' SectionDelete action is handled before the query so deleted rows are not listed.
    ''' </summary>
    Public Function Custom_Fields_Section_Manage() As String
        Dim strReturn As String
        Dim strSQL As String
        Dim sbSource As New StringBlock

        Dim rs As New DataSet()

        Dim arrColumns, arrValues As ArrayList

        Dim i, u As Long
        Dim r As DataRow
        Dim intModuleID As Long

        Dim strLink As String

        i = 0
        u = 0

        intModuleID = Val(component.Request("ModuleID", True))

        strLink = ""

        arrColumns = New ArrayList
        arrValues = New ArrayList

        'Check if user is trying to delete custom section
        If component.Request("DoAction", True) = "SectionDelete" Then
            Custom_Fields_Section_Delete()
        End If

        rs = control.ExecuteSQL(1, "SELECT * FROM CustomSections ORDER BY Weight, SectionName")

        u = rs.Tables(0).Rows.Count

        If u = 0 Then
            sbSource.Send("<p class=""errorMsg"">" & component.LangText("No custom sections have been added.", True) & "</p>")
        Else
            ' ModuleID is carried in a hidden field so actions from this page keep the current
            ' module.
            sbSource.Send(component.startForm("/cwadmin/admcustomfields.aspx", "frmSections"))
            sbSource.Send(component.insHidden("ModuleID", intModuleID))

            arrColumns.Add("Delete sections")
            arrValues.Add("SectionDelete")

            sbSource.Send(component.drawFilterTable(arrColumns, arrValues, "frmSections"))

            sbSource.Send(component.startTable())
            ' The title bar spans the two columns of the header row below.
            sbSource.Send(component.drawTitleBar("Manage Custom Sections", "2"))
            sbSource.Send(component.startRow(0, "", ""))
            sbSource.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            sbSource.Send(component.drawColumn(2, 0, "Section Name", True))
            sbSource.Send(component.endRow())

            For Each r In rs.Tables(0).Rows
                i = i + 1
                ' Each section name links to its edit form, carrying the module ID.
                strLink = "/cwadmin/admcustomfields.aspx?DoAction=SectionModify&SectionID=" & component.openNull(r("SectionID")) & "&ModuleID=" & intModuleID
                sbSource.Send(component.startRow(i, "", ""))
                ' Every row checkbox is named SectionID, so the checked sections post as one
                ' comma-separated value, which Custom_Fields_Section_Delete splits.
                sbSource.Send(component.drawColumn(1, i, component.insCheckbox("SectionID", component.openNull(r("SectionID")))))
                sbSource.Send(component.drawColumn(2, i, component.openNull(r("SectionName")), , , , strLink))
                sbSource.Send(component.endRow())
            Next

            sbSource.Send(component.endTable())
            sbSource.Send(component.endForm())
        End If

        rs.Dispose()
        strReturn = sbSource.HTMLsource

        Return strReturn

    End Function

    ''' <summary>
    ''' On SectionSave, writes the section and redirects to the section list. Otherwise it renders
    ''' the add or edit form for the requested SectionID.
    ''' </summary>
    Public Function Custom_Fields_Section_Modify() As String
        Dim strReturn As String
        Dim sbSource As New StringBlock
        Dim rs As New DataSet()

        Dim strSectionID As String = ""
        Dim strTitle As String = ""
        Dim intWeight As Long = 0
        Dim strSectionName As String = ""
        Dim strSectionText As String = ""

        If component.Request("DoAction", True) = "SectionSave" Then

            ' A posted SectionID updates that row; an empty one gets a new ID from GetIdentity.
            If component.Request("SectionID", True) <> "" Then
                strSectionID = component.Request("SectionID", True)
            Else
                strSectionID = GetIdentity()
            End If

            ' UpdateRecord receives the three posted column names, table and key, with no extra
            ' value pairs except the SectionID itself.
            component.UpdateRecord("SectionName,SectionText,Weight", "CustomSections", "SectionID", strSectionID, "", "SectionID|$$|" & strSectionID)
            ' Redirects to the section list with the module passed through Val and the current
            ' portal ID.
            component.Redirect("/cwadmin/admcustomfields.aspx?DoAction=SectionManage&ModuleID=" & Val(component.Request("ModuleID", True)) & "&PortalID=" & component.intPortalID)

        End If

        rs = control.ExecuteSQL(1, "SELECT * FROM CustomSections WHERE SectionID='" & component.FixWord(component.Request("SectionID", True)) & "'")

        If rs.Tables(0).Rows.Count = 0 Then

            strTitle = component.LangText("Add Custom Section", True)

            ' The weight for a new section is the section count plus one, or 1 when there are
            ' none.
            rs = control.ExecuteSQL(1, "SELECT SectionID FROM CustomSections")
            If rs.Tables(0).Rows.Count > 0 Then
                intWeight = rs.Tables(0).Rows.Count + 1
            Else
                intWeight = 1
            End If
            rs.Dispose()

        Else
            strTitle = component.LangText("Edit Custom Section", True)

            strSectionName = component.openNull(rs.Tables(0).Rows(0)("SectionName"))
            strSectionText = component.openNull(rs.Tables(0).Rows(0)("SectionText"))
            ' The stored Weight is assigned to a Long, so it must convert to a number.
            intWeight = component.openNull(rs.Tables(0).Rows(0)("Weight"))

        End If

        rs.Dispose()

        ' As in the field form, START and END bracket the Verify_Form calls. SectionText is
        ' checked as WYSIWYG content.
        sbSource.Send(component.Verify_Form("frmSections", "SectionName", "Section Name", "String", "START", "", "", "Verify"))
        sbSource.Send(component.Verify_Form("frmSections", "SectionText", "Section Text", "WYSIWYG", "END", "", "", "Verify"))

        sbSource.Send(component.startFieldset("/cwadmin/admcustomfields.aspx?DoAction=SectionSave", strTitle, "Sections", True))
        sbSource.Send(component.insHidden("SectionID", component.Request("SectionID", True)))
        sbSource.Send(component.insHidden("ModuleID", Val(component.Request("ModuleID", True))))
        ' Posts the computed or stored weight back so saving keeps the section's place in the
        ' order.
        sbSource.Send(component.insHidden("Weight", intWeight))


        'Section Name

        sbSource.Send(component.makeLabel("Section Name", True))
        sbSource.Send(component.insTextbox("SectionName", "200", "100", strSectionName, "Textbox") & "<br/><br/>")

        sbSource.Send(component.LangText("Section Description Text", True) & "<br/>")
        sbSource.Send(component.insWYSIWYG("SectionText", "540", "300", "Sections", strSectionText, False) & "<br/>")

        sbSource.Send(component.FieldsetButtons("javascript:Verify()"))
        sbSource.Send(component.endFieldset())

        strReturn = sbSource.HTMLsource

        Return strReturn

    End Function

    ''' <summary>
    ''' Deletes each section in the comma-separated SectionID value posted by the list's checkboxes.
    ''' Only CustomSections rows are removed here.
    ''' </summary>
    Public Sub Custom_Fields_Section_Delete()
        Dim strEntry As String()
        Dim i As Integer
        strEntry = Split(component.Request("SectionID", True), ",")
        For i = 0 To UBound(strEntry)
            control.ExecuteSQL(0, "DELETE FROM CustomSections WHERE SectionID='" & component.FixWord(strEntry(i)) & "'")
        Next
    End Sub

End Class
