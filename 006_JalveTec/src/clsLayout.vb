Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web

''' <summary>
''' Builds and saves a module's configurable add/edit form from an XML layout file.
''' modLayout_Configure_Form writes that file, modLayout_drawForm reads it to emit the HTML form and
''' its checks, and modLayout_saveForm reads it again to turn the posted fields into one INSERT or
''' UPDATE. Records in the file are named Record1, Record2 and so on, and every pass walks them by
''' number.
''' </summary>
Public Class clsLayout

    ''' <summary>
    ''' Database helper shared by every method. ExecuteSQL(1, ...) is used wherever a DataSet is
    ''' read back, and ExecuteSQL(0, ...) is used for INSERT and UPDATE statements whose result is
    ''' ignored.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Shared helper for request values, XML parsing, text cleaning and HTML widgets; every method
    ''' reads and builds through it.
    ''' </summary>
    Private component As New clsFunctions

    ''' <summary>
    ''' Builds the page shown inside the iframe that dropKeys in modLayout_Configure_Form opens: a
    ''' list of all access keys where a click calls assignKey in the parent page. The returned
    ''' script expects the parent to hold the AccessKeysN, KeyListN and filterDropdown elements that
    ''' the configure screen renders.
    ''' </summary>
    Public Function modLayout_Key_Dropdown(ByVal iModuleID As Long) As String
        Dim result As New StringBlock
        Dim xCount As Long = 0
        Dim dsKeys As New DataSet
        Dim drKeys As DataRow
        ' Offset is the layout row number that dropKeys put in the iframe URL, and it picks which
        ' row's AccessKeys and KeyList elements get updated. It is JavaScript-encoded because it
        ' lands inside quoted script strings.
        Dim xOffset As String = HttpUtility.JavaScriptStringEncode(component.Request("Offset", True))
        result.Send("<script type=""text/javascript"" language=""JavaScript"">")
        result.Send("function assignKey(keyname,keyid)")
        result.Send("{")
        result.Send("var sfield = parent.document.getElementById('AccessKeys" & xOffset & "');")
        ' Key IDs are kept as a comma list: choosing key 7 and then key 9 gives 7,9, which
        ' modLayout_Configure_Form splits on commas to show the names. Choosing the same key again
        ' appends it again, since nothing here checks for repeats.
        result.Send("if(sfield.value == '')")
        result.Send("{")
        result.Send("sfield.value = keyid;")
        result.Send("}else{")
        result.Send("sfield.value = sfield.value + ',' + keyid;")
        result.Send("}")
        ' The chosen name is also appended to the visible list, so the admin sees it before
        ' saving.
        result.Send("parent.document.getElementById('KeyList" & xOffset & "').innerHTML = parent.document.getElementById('KeyList" & xOffset & "').innerHTML + keyname + '<br/>';")
        ' Emptying filterDropdown removes the iframe itself and closes the picker after each
        ' choice, so picking several keys means reopening it each time.
        result.Send("parent.document.getElementById('filterDropdown').innerHTML='';")
        result.Send("}")
        result.Send("</script>")
        result.Send("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
        result.Send("<tr class=""TableTitle"">")
        result.Send("<td>" & component.LangText("Select Access Key", True) & "</td>")
        result.Send("<td align=""right""><img align=""absmiddle"" style=""cursor:Pointer"" src=""" & _
          component.GetDirValue("ImageDir", True) & "admin/close.gif""" & _
          " onclick=""parent.document.getElementById('filterDropdown').innerHTML=''""></td>")
        result.Send("</tr>")
        result.Send("</table>")
        result.Send("<br/>")
        result.Send(component.startTable(iModuleID))
        ' Every key is listed, sorted by name; xCount numbers the rows for the startRow and
        ' drawColumn helpers.
        dsKeys = control.ExecuteSQL(1, "SELECT * FROM AccessKeys ORDER BY KeyName")
        For Each drKeys In dsKeys.Tables(0).Rows
            xCount = xCount + 1
            result.Send(component.startRow(xCount))
            ' The cell's link runs assignKey with the key's name and ID as quoted script
            ' arguments.
            result.Send(component.drawColumn(1, xCount, _
              component.openNull(drKeys.Item("KeyName")), False, "", 0, _
              "javascript:assignKey('" & component.openNull(drKeys.Item("KeyName")) & "','" & _
              component.openNull(drKeys.Item("ID")) & "')"))
            result.Send(component.endRow)
        Next drKeys
        dsKeys.Dispose()
        result.Send(component.endTable)
        modLayout_Key_Dropdown = result.HTMLsource
    End Function

    ''' <summary>
    ''' Returns the raw text of the module's XML layout file. Only module 35 has a path, and it is
    ''' the same file modLayout_Configure_Form writes, so a saved layout is what the next call
    ''' reads. modLayout_drawForm, modLayout_saveForm and modLayout_Configure_Form all start from
    ''' this text.
    ''' </summary>
    Public Function modLayout_Load_Config(ByVal iModuleID As Long) As String
        Dim fsoDefault As New FSOScript.FileSystemObject
        Dim objFile As FSOScript.TextStream
        Dim xPath As String = ""
        Dim xHTML As String = ""
        Select Case iModuleID
            Case 35
                xPath = component.GetDirValue("SkinsDir", False) & "public\xml\modify_article.xml"
        End Select
        ' The file is opened for reading with the create flag False, so it must already exist. The
        ' whole text is returned unparsed, and callers pull the Root element out of it.
        objFile = FSOScript.FileSystemObject.OpenTextFile(xPath, FSOScript.IOMode.ForReading, False, _
          TriState.False)
        xHTML = objFile.ReadAll
        objFile.Close()
        objFile = Nothing
        fsoDefault = Nothing
        modLayout_Load_Config = xHTML
    End Function

    Public Function modLayout_drawForm(ByVal fAction As String, _
      ByVal iModuleID As Long, ByVal sUniqueID As String, _
      ByVal fromAdmin As Boolean) As String
        Dim result As New StringBlock
        Dim xConfig As String, xNewRecord As String, xList As String, xSector As String, _
          xFormType As String, xLayout As String, xFormName As String, xDefault As String, _
          xFieldName As String, xRecName As String
        Dim xAdminOnly As Boolean, xValue As String, dsForm As DataSet, xSearchString As String, _
          xRecordFound As Long, xUnique_Id As String, xwFiles As Integer
        'If modLayout is running from Admin, always set fromAdmin boolean to "True".
        'Login & Modify should always be set to "False"
        'xConfig contains the xml for this form
        'xNewRecord contains "Y" when a new record is added
        'xList contains an array of all the records in the xml
        'xSector contains either Table or Fieldset
        'xFormType contains the Form Header
        'xLayout contains the legend icon name
        'xFormName should be unique, and should be the default page for this layout
        'xDefault contains the fields default values
        'xFieldName contains the current field name
        'xRecName contains the current record name
        'xAdminOnly contains pass/fail if text is to be shown only when admin
        'xValue contains the contents of the field
        'dsForm is used as the primary dataset for ExecuteSQL statements
        'xSearchString is used as temporary strings
        'xRecordFound is a pass/fail indicator if the record is already in the database
        'xUnique_Id is the ID of the module to change
        'xwFiles contains an incremental integer for WYSIWYG
        xConfig = ""
        xNewRecord = ""
        xList = ""
        xSector = ""
        xFormType = ""
        xLayout = ""
        xFormName = ""
        xDefault = ""
        xFieldName = ""
        xRecName = ""
        xAdminOnly = False
        xValue = ""
        dsForm = New DataSet
        xSearchString = ""
        xRecordFound = 0
        xUnique_Id = ""
        xwFiles = 0

        'Load the form xml, parse the header type, name, and verify the form name
        xConfig = component.ParseXML("Root", modLayout_Load_Config(iModuleID))
        xList = component.ParseXML("Config", xConfig)
        Select Case iModuleID
            Case 35
                result.Send("<script src=""/scripts/other/articles.js"" type=""text/javascript"" language=""JavaScript""></script>")
                ' The article query adds two extra select items built by the helper for the same
                ' key and module, and looks the row up by the requested ID after FixWord. Any
                ' module without a case here leaves xSearchString empty and takes the add path
                ' below.
                xSearchString = "SELECT AR.*," & component.Upload_SQL_Select_Count("AR.ArticleID", iModuleID) & "," & _
                  component.ISAPI_SQL_Select("AR.ArticleID", iModuleID) & _
                  " FROM Articles AS AR WHERE AR.ArticleID='" & _
                  component.FixWord(sUniqueID) & "'"
        End Select

        'Check if this form is to add or edit a record, and draw the header
        If xSearchString <> "" Then
            ' Whether the lookup finds a row decides add versus edit. No row gives the Add header,
            ' a fresh identity for the hidden key field and NewRec Y; a row gives the Edit header
            ' and takes the key from the row. xRecordFound stays 0 either way, and that is what
            ' the upload selector and drawRow receive.
            dsForm = control.ExecuteSQL(1, xSearchString)
            If dsForm.Tables(0).Rows.Count = 0 Then
                xFormType = component.ParseXML("Header_Add", xList)
                Select Case iModuleID
                    Case 35
                        xLayout = "Post_Article"
                End Select
                xUnique_Id = modIdentity.GetIdentity
                xNewRecord = "Y"
            Else
                xFormType = component.ParseXML("Header_Edit", xList)
                xRecordFound = 0
                Select Case iModuleID
                    Case 35
                        xUnique_Id = component.openNull(dsForm.Tables(0).Rows(0).Item("ArticleID"))
                        xLayout = "Edit_Article"
                End Select
            End If
        Else
            ' Without a query there is no existing row, so the form is in add mode with a new
            ' identity, and xNewRecord stays empty here.
            xFormType = component.ParseXML("Header_Add", xList)
            xUnique_Id = modIdentity.GetIdentity
        End If

        'Get the form type (either fieldset or table), create the Verify_Form,
        'loop through each Record looking for fields
        xSector = component.ParseXML("Form_Type", xList)
        xFormName = component.ParseXML("Form_Name", xList)
        ' Verify_Form is called once with just the form name, then once per field that needs
        ' checking, then once with END. All of that output is sent ahead of the form tag.
        result.Send(component.Verify_Form("frm" & xFormName))
        ' Records are read by number from Record1 to Record30. The configure screen only renders
        ' rows 1 to 30, so a layout saved through it holds no higher record.
        For iLoopCount As Integer = 1 To 30
            xRecName = component.ParseXML("Record" & iLoopCount, xConfig)
            ' A record is checked when it is Required True, is of type CatID or WYSIWYG, or is
            ' named CatID, unless it is named Status, Pictures or Related_Articles. For example, a
            ' WYSIWYG Summary with Required False is still checked, while a required Status select
            ' is not.
            If (component.ParseXML("Required", xRecName) = "True" Or _
                component.ParseXML("Type", xRecName) = "CatID" Or _
                component.ParseXML("Type", xRecName) = "WYSIWYG" Or _
                component.ParseXML("FieldName", xRecName) = "CatID") And _
                (component.ParseXML("FieldName", xRecName) <> "Status" And _
                component.ParseXML("FieldName", xRecName) <> "Pictures" And _
                component.ParseXML("FieldName", xRecName) <> "Related_Articles") Then
                Select Case component.ParseXML("Type", xRecName)
                    Case "WYSIWYG"
                        ' Each checked WYSIWYG field gets the next number (1, 2 and so on), passed
                        ' as the last Verify_Form argument.
                        xwFiles = xwFiles + 1
                        result.Send(component.Verify_Form("frm" & xFormName _
                          , component.ParseXML("FieldName", xRecName), _
                          component.ParseXML("Title", xRecName), "WYSIWYG", , , , , , _
                          xwFiles))
                    Case "Date"
                        result.Send(component.Verify_Form("frm" & xFormName, _
                          component.ParseXML("FieldName", xRecName), _
                          component.ParseXML("Title", xRecName), "Date"))
                    Case "Integer"
                        result.Send(component.Verify_Form("frm" & xFormName, _
                          component.ParseXML("FieldName", xRecName), _
                          component.ParseXML("Title", xRecName), "Integer"))
                    Case Else
                        result.Send(component.Verify_Form("frm" & xFormName, _
                          component.ParseXML("FieldName", xRecName), _
                          component.ParseXML("Title", xRecName), "String"))
                End Select
            End If
        Next iLoopCount
        result.Send(component.Verify_Form("frm" & xFormName, , , , "END"))
        ' The counter is reset so the drawing pass below numbers WYSIWYG editors from 1 again, in
        ' the same record order.
        xwFiles = 0

        'Start drawing the fields for the layout
        result.Send("<div class=""divFieldset"">")
        ' Submitting calls Verify() and cancels the normal post, so the post happens only if
        ' Verify submits. If Verify is missing or throws, the catch returns true and the browser
        ' posts the form directly.
        result.Send("<form action=""" & fAction & """" & " name=""frm" & xFormName & """" & " id=""id" & _
          xFormName & """" & " method=""post""" & " style=""margin:0px;width:500px;"" class=""clsForm""" & _
          " onsubmit=""try{Verify();return false;}catch(e){return true;}"">")
        ' The hidden key field is named after Config's Unique_Id (for example ArticleID), and
        ' modLayout_saveForm reads that same name from the request when no ID is passed to it.
        ' Edits post the row's stored key; adds post the identity made above.
        If dsForm.Tables(0).Rows.Count > 0 Then
            result.Send(component.insHidden(component.ParseXML("Unique_Id", xList), _
              component.openNull(dsForm.Tables(0).Rows(0).Item(component.ParseXML("Unique_Id", xList)))))
        Else
            result.Send(component.insHidden(component.ParseXML("Unique_Id", xList), _
              xUnique_Id))
        End If
        ' The extra filter inputs are only written for the admin screen.
        If fromAdmin Then
            result.Send(component.Filter_Inputs(iModuleID))
        End If
        ' NewRec carries Y only when the lookup found no row; in edit mode it is empty.
        result.Send(component.insHidden("NewRec", xNewRecord))
        If xSector = "Fieldset" Then
            result.Send("<fieldset id=""fs" & xFormName & """>")
            result.Send("<legend id=""lg" & xFormName & """>")
            ' The legend icon name comes from xLayout, which is set only for module 35 (to
            ' Post_Article or Edit_Article). The header text doubles as the image's alt text.
            result.Send("<img src=""/skins/public/icons/" & xLayout & ".png"" " & _
              "alt=""" & xFormType & """" & " align=""left"" class=""LegendImage"" border=""0""/>" & xFormType)
            result.Send("</legend>")
        Else
            result.Send("<table class=""formTable"">")
            result.Send("<tr class=""TableTitle"">")
            result.Send("<td colspan=""2"">" & xFormType & "</td>")
            result.Send("</tr>")
        End If
        ' This is the second pass over the same 30 records, now drawing each one that has a
        ' FieldName.
        For iLoopCount2 As Integer = 1 To 30
            xRecName = component.ParseXML("Record" & iLoopCount2, xConfig)
            xFieldName = component.ParseXML("FieldName", xRecName)
            If xFieldName <> "" Then
                If dsForm.Tables(0).Rows.Count > 0 Then
                    ' In edit mode the value comes from the row column named like the field; the
                    ' names Pictures and AJAX are not read from the row.
                    If xFieldName <> "Pictures" And xFieldName <> "AJAX" Then
                        xValue = component.openNull(dsForm.Tables(0).Rows(0).Item(xFieldName))
                    End If
                Else
                    ' In add mode the value is the record's Default with [[NOW]] replaced by
                    ' today's short date.
                    xValue = modLayout_Replace_Default(component.ParseXML("Default", xRecName))
                End If
                ' Visibility rule: AdminOnly False always shows the field. AdminOnly True shows it
                ' only on the admin screen and only if it has a Title. Any other AdminOnly value
                ' hides it.
                If component.ParseXML("AdminOnly", xRecName) = "False" Then
                    xAdminOnly = True
                Else
                    If component.ParseXML("AdminOnly", xRecName) = "True" And fromAdmin = True _
                        And component.ParseXML("Title", xRecName) <> "" Then
                        xAdminOnly = True
                    Else
                        xAdminOnly = False
                    End If
                End If
                If xAdminOnly = True Then
                    ' Image records draw the upload file selector in place of a normal row, using
                    ' the key chosen above.
                    If component.ParseXML("Type", xRecName) = "Image" Then
                        result.Send(component.Upload_Select_Files(xRecordFound, iModuleID, xUnique_Id))
                    Else
                        If component.ParseXML("Type", xRecName) = "WYSIWYG" Then
                            ' In this pass the WYSIWYG counter only advances for editors actually
                            ' drawn, and drawRow hands it to insWYSIWYG as the editor's offset.
                            xwFiles = xwFiles + 1
                        End If
                        ' drawRow can still return nothing when the record's AccessKeys do not
                        ' match the current user.
                        result.Send(modLayout_drawRow(iModuleID, xFormName, xRecordFound, xUnique_Id, _
                          xSector, component.ParseXML("Title", xRecName), _
                          component.ParseXML("FieldName", xRecName), component.ParseXML("Type", xRecName), _
                          component.ParseXML("Required", xRecName), component.ParseXML("AdminOnly", xRecName), _
                          component.ParseXML("AccessKeys", xRecName), component.ParseXML("Size", xRecName), _
                          component.ParseXML("Height", xRecName), component.ParseXML("MaxLength", xRecName), _
                          xValue, component.ParseXML("Default", xRecName), component.ParseXML("PAGEURL", xRecName), _
                          component.ParseXML("ID", xRecName), fromAdmin, xwFiles))
                    End If
                End If
            End If
        Next iLoopCount2
        'Custom Fields
        If InStr(xConfig, "Custom:", CompareMethod.Text) = 0 Then
            ' Custom fields are appended from the CustomFields table only when the layout text
            ' contains no Custom: anywhere (compared case-insensitively). Once any Custom: field
            ' has been placed in the layout, this step is skipped. The Form_Type string decides
            ' whether drawCustom writes table rows or label pairs.
            result.Send(modLayout_drawCustom("frm" & xFormName, xUnique_Id, iModuleID, component.ParseXML("Form_Type", xList), component.Session_User_ID))
        End If
        'Close the form tags
        If xSector = "Fieldset" Then
            'Start definitions for fieldset type form
            If dsForm.Tables(0).Rows.Count > 0 Then
                ' The ISAPIURL column of the edited row fills the URL rewrite value; new records
                ' start empty.
                xValue = component.openNull(dsForm.Tables(0).Rows(0).Item("ISAPIURL"))
            Else
                xValue = ""
            End If
            ' Admins get an editable URL rewrite box; everyone else posts the value back unchanged
            ' in a hidden field.
            If fromAdmin = True Then
                result.Send(component.makeLabel("URL Rewrite", False, True))
                result.Send(component.insTextbox("ISAPIURL", "250", "100", xValue) & "<br/>")
            Else
                result.Send(component.insHidden("ISAPIURL", xValue))
            End If
            result.Send("<br/><div class=""fieldsetButton"">")
            ' Cancel steps back in browser history, and Save runs the same Verify() as the submit
            ' handler. Only the fieldset layout gets these buttons.
            result.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " " & _
              component.InsButton("Save", "javascript:Verify()"))
            result.Send("</div>")
            result.Send("</fieldset>")
        Else
            result.Send("</table>")
        End If
        result.Send("</form>")
        result.Send("</div>")
        dsForm.Dispose()
        modLayout_drawForm = result.HTMLsource
    End Function

    ''' <summary>
    ''' Expands placeholders in a configured default. Every [[NOW]] becomes today's date in short
    ''' format for the current culture, and any other text is returned as is.
    ''' </summary>
    Public Function modLayout_Replace_Default(ByVal str As String) As String
        Dim result As String
        result = Replace(str, "[[NOW]]", FormatDateTime(Now, DateFormat.ShortDate))
        modLayout_Replace_Default = result
    End Function

    ''' <summary>
    ''' Renders one form field with its label in either layout. CatID and WYSIWYG take the whole
    ''' width. Every other type gets a label (with a * when Required is True) plus the input from
    ''' modLayout_drawField.
    ''' </summary>
    Public Function modLayout_drawRow(ByVal iModuleID As Long, ByVal sFormName As String, _
      ByVal GetFileCount As Long, ByVal GetUniqueID As String, ByVal sFormType As String, _
      ByVal sTitle As String, ByVal sFieldName As String, ByVal sType As String, _
      ByVal sRequired As String, ByVal sAdminOnly As String, ByVal sAccessKeys As String, _
      ByVal sSize As String, ByVal sHeight As String, ByVal sMaxLength As String, _
      ByVal sValue As String, ByVal sDefault As String, ByVal sURL As String, _
      ByVal sID As String, ByVal fromAdmin As Boolean, ByVal iOffset As Integer) As String
        Dim result As New StringBlock
        ' If the record lists access keys and CompareKeys returns False, the field is left out
        ' entirely and an empty string comes back. An empty key list is always drawn.
        If component.CompareKeys(sAccessKeys) = False And sAccessKeys <> "" Then
            modLayout_drawRow = ""
        Else
            If sFormType = "Fieldset" Then
                Select Case sType
                    Case "CatID"
                        ' CatID posts through a hidden CatID input placed next to the category
                        ' dropdown; the dropdown receives the form name and the current category.
                        result.Send(component.insHidden("CatID", sValue))
                        result.Send(component.Category_Select_Dropdown(iModuleID, sValue, "frm" & sFormName))
                    Case "WYSIWYG"
                        ' In the fieldset layout the editor also receives fromAdmin and iOffset,
                        ' which is the running WYSIWYG number from modLayout_drawForm.
                        result.Send(component.insWYSIWYG(sFieldName, sSize, sHeight, _
                          "frm" & sFormName, sValue, fromAdmin, , iOffset) & "<br/>")
                    Case Else
                        result.Send("<label class=""formLabel"">")
                        If sRequired = "True" Then
                            result.Send("<span class=""requiredIcon"">*</span>")
                        End If
                        result.Send(sTitle & "</label>")
                        result.Send(modLayout_drawField(iModuleID, sFormName, sType, _
                          sFieldName, sSize, sHeight, sMaxLength, sValue, sDefault, sURL, sID))
                        result.Send("<br/>")
                End Select
            Else
                ' Table layout: each field is one row, with label and input in two cells, or a
                ' single cell spanning both for CatID and WYSIWYG.
                result.Send("<tr>")
                Select Case sType
                    Case "CatID"
                        result.Send("<td class=""formTableRow"" colspan=""2"">")
                        result.Send(component.Category_Select_Dropdown(iModuleID, sValue, "frm" & sFormName))
                        result.Send(component.insHidden("CatID", sValue))
                        result.Send("</td>")
                    Case "WYSIWYG"
                        result.Send("<td class=""formTableRow"" colspan=""2"">")
                        result.Send(component.insWYSIWYG(sFieldName, sSize, sHeight, _
                        "frm" & sFormName, sValue))
                        result.Send("</td>")
                    Case Else
                        result.Send("<td class=""formTableLeft"">")
                        If sRequired = "True" Then
                            result.Send("<span class=""requiredIcon"">*</span>")
                        End If
                        result.Send(sTitle & "</td>")
                        result.Send("<td class=""formTableRight"">")
                        result.Send(modLayout_drawField(iModuleID, sFormName, sType, _
                          sFieldName, sSize, sHeight, sMaxLength, sValue, sDefault, sURL, sID))
                        result.Send("</td>")
                End Select
                result.Send("</tr>")
            End If
            modLayout_drawRow = result.HTMLsource
        End If
    End Function

    ''' <summary>
    ''' Appends the module's custom fields as extra inputs. CustomFields rows list their modules,
    ''' portals and unique IDs as pipe-delimited strings, so a match is a LIKE on |value|. For
    ''' example, ModuleIDs |35|41| matches modules 35 and 41 but not 3. Rows come ordered by Weight,
    ''' then FieldName.
    ''' </summary>
    Public Function modLayout_drawCustom(ByVal frmName As String, ByVal sUniqueID As String, _
      ByVal iModuleID As Long, ByVal sFormType As String, ByVal intUserID As String, Optional ByVal GetCycle As String = "1m") As String
        Dim result As New StringBlock
        Dim dsCustom As New DataSet, dsSections As New DataSet
        Dim drCustom As DataRow
        Dim xSearchCustom As String = ""

        ' Module 41 with a unique ID narrows the fields to those tagged with that ID.
        If iModuleID = 41 And sUniqueID <> "" Then
            xSearchCustom = xSearchCustom & " AND UniqueIDs LIKE '%|" & component.FixWord(sUniqueID) & "|%'"
        End If
        ' Every other module keeps fields tagged for the current portal or for -1, and module 41
        ' gets no portal filter at all.
        If iModuleID <> 41 Then
            xSearchCustom = xSearchCustom & " AND (PortalIDs LIKE '%|" & component.intPortalID & "|%' OR PortalIDs LIKE '%|-1|%')"
        End If
        dsCustom = control.ExecuteSQL(1, "SELECT * FROM CustomFields WHERE ModuleIDs LIKE '%|" & iModuleID & "|%'" & xSearchCustom & " ORDER BY Weight,FieldName")

        If dsCustom.Tables(0).Rows.Count > 0 Then
            dsSections = New DataSet
            For Each drCustom In dsCustom.Tables(0).Rows
                ' Table forms get each field as a table row; any other form type gets
                ' label-and-input pairs with line breaks, matching the two layouts of
                ' modLayout_drawForm.
                If sFormType = "Table" Then
                    If component.openNull(drCustom.Item("SectionID")) <> "" Then
                        ' A field that names a section is preceded by that section's title and
                        ' text. The section is looked up for each field, so two fields in the same
                        ' section each print the header.
                        dsSections = control.ExecuteSQL(1, "SELECT * FROM CustomSections WHERE SectionID='" & component.FixWord(component.openNull(drCustom.Item("SectionID"))) & "'")
                        If dsSections.Tables(0).Rows.Count > 0 Then
                            result.Send("<tr><td colspan=""2"">")
                            result.Send("<div class=""SectionTitle"">" & component.openNull(dsSections.Tables(0).Rows(0).Item("SectionName")) & "</div><br/>")
                            result.Send("<div class=""SectionText"">" & component.openNull(dsSections.Tables(0).Rows(0).Item("SectionText")) & "</div><br/>")
                            result.Send("</td></tr>")
                        End If
                        dsSections.Dispose()
                    End If
                    result.Send("<tr>")
                    result.Send("<td class=""formTableLeft"">" & _
                      IIf(component.openBoolean(drCustom.Item("Required")), _
                      "<span class=""requiredIcon"">*</span>", "") & _
                      component.openNull(drCustom.Item("FieldName")) & "</td>")
                    ' Custom_Fields_Input draws the answer box for the field's AnswerType, given
                    ' the user, module, unique ID and GetCycle, which defaults to 1m.
                    result.Send("<td class=""formTableRight"">" & component.Custom_Fields_Input(frmName, component.openNull(drCustom.Item("AnswerType")), component.openNull(drCustom.Item("FieldID")), intUserID, iModuleID, sUniqueID, GetCycle) & "</td>")
                    result.Send("</tr>")
                Else
                    If component.openNull(drCustom.Item("SectionID")) <> "" Then
                        dsSections = control.ExecuteSQL(1, "SELECT * FROM CustomSections WHERE SectionID='" & component.FixWord(component.openNull(drCustom.Item("SectionID"))) & "'")
                        If dsSections.Tables(0).Rows.Count > 0 Then
                            result.Send("<div class=""SectionTitle"">" & component.openNull(dsSections.Tables(0).Rows(0).Item("SectionName")) & "</div><br/>")
                            ' Unlike the table branch, the fieldset branch leaves out an empty
                            ' section text.
                            If component.openNull(dsSections.Tables(0).Rows(0).Item("SectionText")) <> "" Then
                                result.Send("<div class=""SectionText"">" & component.openNull(dsSections.Tables(0).Rows(0).Item("SectionText")) & "</div><br/>")
                            End If
                        End If
                        dsSections.Dispose()
                    End If
                    result.Send(component.makeLabel(component.openNull(drCustom.Item("FieldName")), IIf(component.openBoolean(drCustom.Item("Required")), True, False), False))
                    result.Send(component.Custom_Fields_Input(frmName, component.openNull(drCustom.Item("AnswerType")), component.openNull(drCustom.Item("FieldID")), intUserID, iModuleID, sUniqueID, GetCycle) & "<br/>")
                End If
            Next drCustom
        End If
        dsCustom.Dispose()
        modLayout_drawCustom = result.HTMLsource
    End Function

    ''' <summary>
    ''' Draws only the input for one field, by type: Text, Date, TextArea, Select or AJAX. Any other
    ''' type, including CatID, WYSIWYG and Image, which the callers handle themselves, yields an
    ''' empty string.
    ''' </summary>
    Public Function modLayout_drawField(ByVal iModuleID As Long, ByVal sFormName As String, _
        ByVal sType As String, ByVal sFieldName As String, _
        ByVal sSize As String, ByVal sHeight As String, _
        ByVal sMaxLength As String, ByVal sValue As String, _
        ByVal sDefault As String, ByVal sURL As String, _
        ByVal sID As String) As String
        Dim result As New StringBlock
        Dim xOptions() As String = Nothing
        Select Case sType
            Case "Text"
                ' sSize and sMaxLength come straight from the record's Size and MaxLength
                ' settings.
                result.Send(component.insTextbox(sFieldName, sSize, sMaxLength, sValue))
            Case "Date"
                ' Each date field emits its own script that, on window load, attaches a calendar
                ' to the textbox and to the icon whose id is img plus the field name, using the
                ' site's date format.
                result.Send("<script type=""text/javascript"" language=""JavaScript"">")
                result.Send("function setupCalendars()")
                result.Send("{")
                result.Send("Calendar.setup({dateField: '" & sFieldName & "',triggerElement: '" & sFieldName & "',dateFormat: '" & component.GetDateFormat & "'})")
                result.Send("Calendar.setup({dateField: '" & sFieldName & "',triggerElement: 'img" & sFieldName & "',dateFormat: '" & component.GetDateFormat & "'})")
                result.Send("}")
                result.Send("Event.observe(window, 'load', function() { setupCalendars() })")
                result.Send("</script>")
                ' Date boxes use a fixed width of 80 and a max length of 10 regardless of the
                ' record's Size, and the icon id matches the trigger named in the script above.
                result.Send(component.insTextbox(sFieldName, "80", "10", sValue) & " " & component.insImage("/images/admin/calendar.gif", "Select Date", "", "", True, "img" & sFieldName))
            Case "TextArea"
                result.Send(component.insTextarea(sFieldName, sSize, "100", sValue))
            Case "Select"
                ' Options come from the record's Default split on commas, and an option is
                ' preselected when its value equals the stored value.
                xOptions = Split(sDefault, ",")
                result.Send("<select name=""" & sFieldName & """ style=""width:" & sSize & "px"">")
                For i As Integer = 0 To UBound(xOptions)
                    If sFieldName = "Status" Then
                        ' Status options post numbers instead of their labels, via
                        ' modLayout_Status_Values. With Published,Pending,Expired,Archived the
                        ' values are 1, 0, 3 and 2, so a stored Status of 2 preselects Archived.
                        result.Send("<option value=""" & modLayout_Status_Values(xOptions(i)) & """" & IIf(sValue = modLayout_Status_Values(xOptions(i)), " selected=""selected""", "") & ">" & xOptions(i) & "</option>")
                    Else
                        result.Send("<option value=""" & xOptions(i) & """" & IIf(sValue = xOptions(i), " selected=""selected""", "") & ">" & xOptions(i) & "</option>")
                    End If
                Next i
                result.Send("</select>")
            Case "AJAX"
                ' AJAX fields keep their value in a hidden input and load the record's PageURL,
                ' with placeholders expanded, into the div named by the record's ID.
                result.Send(component.insHidden(sFieldName, sValue))
                result.Send("<div id=""" & sID & """>" & "</div>")
                result.Send("<script type=""text/javascript"" language=""JavaScript"">" & "ajaxLoadPage('" & modLayout_Replace_URL(sURL) & "','" & sID & "','no','no');</script>")
        End Select
        modLayout_drawField = result.HTMLsource
    End Function

    ''' <summary>
    ''' Expands a configured URL. [[PortalID]] becomes the current portal ID, and [[REQUEST||name]]
    ''' becomes the URL-encoded request value of name. The result is HTML-decoded because
    ''' modLayout_Configure_Form stores every setting HTML-encoded, so an &amp;amp; saved there
    ''' becomes &amp; again.
    ''' </summary>
    Public Function modLayout_Replace_URL(ByVal sURL As String) As String
        Dim xFieldName As String, strResult As String
        xFieldName = sURL
        strResult = ""
        If InStr(xFieldName, "[[PortalID]]", CompareMethod.Text) > 0 Then
            xFieldName = Replace(xFieldName, "[[PortalID]]", component.intPortalID)
        End If
        If InStr(xFieldName, "[[REQUEST||", CompareMethod.Text) > 0 Then
            ' The marker [[REQUEST|| is 11 characters long, so this keeps what follows it. For
            ' a=[[REQUEST||ArticleID]]&b (26 chars, marker at position 3), Right takes 26-3-10=13
            ' chars, giving ArticleID]]&b; the next line cuts before ]] to get ArticleID. A
            ' closing ]] must follow the marker, and only the first marker's name is resolved.
            strResult = Right(xFieldName, Len(xFieldName) - InStr(xFieldName, "[[REQUEST||", CompareMethod.Text) - 10)
            strResult = Left(strResult, InStr(strResult, "]]", CompareMethod.Text) - 1)
            xFieldName = Replace(xFieldName, "[[REQUEST||" & strResult & "]]", HttpUtility.UrlEncode(component.Request(strResult, True)))
        End If
        modLayout_Replace_URL = clsEncoding.HTMLDecode(xFieldName)
    End Function

    ''' <summary>
    ''' Saves a posted layout form. The layout supplies the table name and key column. The key comes
    ''' from the argument or, if that is empty, from the request field named by Unique_Id, which
    ''' modLayout_drawForm writes as a hidden input. A lookup on that key picks INSERT or UPDATE;
    ''' afterwards custom answers, temp uploads and the approval check run for the same ID, in that
    ''' order.
    ''' </summary>
    Public Sub modLayout_saveForm(ByVal iModuleID As Long, ByVal strUniqueID As String, _
      ByVal fromAdmin As Boolean)
        Dim dsField As New DataSet, objApproval As New clsApproval
        Dim xConfig As String = "", xList As String = "", xTableName As String = "", _
          xUniqueField As String = ""
        Dim xModSql As String = "", xRecName As String = "", _
          xFieldName As String = "", xFieldType As String = ""
        Dim iCount As Long = 0
        xConfig = component.ParseXML("Root", modLayout_Load_Config(iModuleID))
        xList = component.ParseXML("Config", xConfig)
        xTableName = component.ParseXML("Table_Name", xList)
        xUniqueField = component.ParseXML("Unique_Id", xList)
        If strUniqueID = "" Then strUniqueID = component.Request(xUniqueField, True)
        dsField = control.ExecuteSQL(1, "SELECT " & xUniqueField & " FROM " & xTableName & _
          " WHERE " & xUniqueField & "='" & component.FixWord(strUniqueID) & "'")
        ' No row: insert the key plus every record whose type is not Image and whose name does not
        ' start with Custom:.
        If dsField.Tables(0).Rows.Count = 0 Then
            xModSql = "INSERT INTO " & xTableName & "("
            xModSql = xModSql & xUniqueField
            ' The column loop and the value loop below apply the same filter over the same record
            ' numbers, which keeps columns and values in step; changing one filter without the
            ' other misaligns the INSERT. For records Headline (Text), Pictures (Image) and
            ' Visits, the statement is INSERT INTO T(Key, [Headline], [Visits]) VALUES('id',
            ' '...', '0').
            For iLoopCount As Integer = 1 To 30
                xRecName = component.ParseXML("Record" & iLoopCount, xConfig)
                xFieldName = component.ParseXML("FieldName", xRecName)
                xFieldType = component.ParseXML("Type", xRecName)
                If xFieldType <> "Image" And xFieldName <> "" _
                    And Left(xFieldName, 7) <> "Custom:" Then
                    xModSql = xModSql & ", [" & xFieldName & "]"
                End If
            Next iLoopCount
            iCount = 0
            xModSql = xModSql & ") VALUES("
            xModSql = xModSql & "'" & component.FixWord(strUniqueID) & "'"
            For iLoopCount2 As Integer = 1 To 30
                xRecName = component.ParseXML("Record" & iLoopCount2, xConfig)
                xFieldName = component.ParseXML("FieldName", xRecName)
                xFieldType = component.ParseXML("Type", xRecName)
                If xFieldType <> "Image" And xFieldName <> "" _
                    And Left(xFieldName, 7) <> "Custom:" Then
                    ' Each value is read from the request and shaped for its type by
                    ' modLayout_Format_Request before quoting.
                    xModSql = xModSql & ", '" & modLayout_Format_Request(xFieldName, xFieldType) & "'"
                End If
            Next iLoopCount2
            xModSql = xModSql & ")"
        Else
            ' Updates leave out the same fields as the insert, plus the UserID, PortalID and
            ' Visits types and the DatePosted name, so those keep the values set when the row was
            ' inserted.
            xModSql = "UPDATE " & xTableName & " SET "
            For iLoopCount2 As Integer = 1 To 30
                xRecName = component.ParseXML("Record" & iLoopCount2, xConfig)
                xFieldName = component.ParseXML("FieldName", xRecName)
                xFieldType = component.ParseXML("Type", xRecName)
                If xFieldType <> "Image" And xFieldType <> "UserID" And xFieldType <> "PortalID" _
                    And xFieldType <> "Visits" And xFieldName <> "" _
                    And Left(xFieldName, 7) <> "Custom:" And xFieldName <> "DatePosted" Then
                    iCount = iCount + 1
                    ' iCount puts a comma before every assignment after the first.
                    If iCount > 1 Then xModSql = xModSql & ", "
                    xModSql = xModSql & "[" & xFieldName & "]='" & modLayout_Format_Request(xFieldName, xFieldType) & "'"
                End If
            Next iLoopCount2
            xModSql = xModSql & " WHERE " & xUniqueField & "='" & component.FixWord(strUniqueID) & "'"
        End If
        dsField.Dispose()
        ' The main row is written before custom answers and uploads are saved against the same ID.
        control.ExecuteSQL(0, xModSql)
        modLayout_SaveCustom(iModuleID, strUniqueID, component.Session_User_ID)
        ' Temp uploads are claimed with an empty user ID on the admin screen and with the session
        ' user's ID otherwise.
        component.Upload_Save_Temp(iModuleID, strUniqueID, IIf(fromAdmin = True, "", component.Session_User_ID))
        objApproval.USR_Approval_Check(iModuleID, strUniqueID)
    End Sub

    ''' <summary>
    ''' Stores posted custom field answers for one record, as one CustomFieldUsers row per user,
    ''' unique ID, module, field and portal. The fields are those tagged for the module and for the
    ''' current portal or -1.
    ''' </summary>
    Public Sub modLayout_SaveCustom(ByVal iModuleID As Long, _
      ByVal GetUniqueID As String, ByVal intUserID As String)
        Dim dsCustom As New DataSet, dsFields As New DataSet
        Dim drCustom As DataRow
        Dim xCustomAnswer As String = ""

        dsCustom = control.ExecuteSQL(1, "SELECT FieldID,AnswerType,FieldName FROM CustomFields WHERE ModuleIDs LIKE '%|" & iModuleID & "|%' AND (PortalIDs LIKE '%|" & component.intPortalID & "|%' OR PortalIDs LIKE '%|-1|%')")
        For Each drCustom In dsCustom.Tables(0).Rows
            ' The answer is read from Custom:FieldName first and, if that is empty, from Custom
            ' plus the FieldID, so either input naming is accepted.
            xCustomAnswer = component.Request("Custom:" & component.openNull(drCustom.Item("FieldName")), True)
            If xCustomAnswer = "" Then xCustomAnswer = component.Request("Custom" & component.openNull(drCustom.Item("FieldID")), True)
            ' An empty answer is skipped, so a stored answer is left as it was rather than
            ' cleared.
            If xCustomAnswer <> "" Then
                ' Look for an existing answer with the same five keys. If there is none, insert
                ' one with a new identity; otherwise overwrite its value.
                dsFields = control.ExecuteSQL(1, "SELECT UniqueID FROM CustomFieldUsers WHERE UserID='" & component.FixWord(intUserID) & _
                  "' AND UniqueID='" & component.FixWord(GetUniqueID) & "' AND ModuleID='" & iModuleID & "' AND FieldID='" & component.openNull(drCustom.Item("FieldID"), True) & "' AND PortalID='" & component.intPortalID & "'")
                If dsFields.Tables(0).Rows.Count = 0 Then
                    control.ExecuteSQL(0, "INSERT INTO CustomFieldUsers (UserFieldID,UniqueID,FieldID,UserID,ModuleID,FieldValue,PortalID) VALUES('" & modIdentity.GetIdentity & _
                      "','" & component.FixWord(GetUniqueID) & "','" & component.openNull(drCustom.Item("FieldID"), True) & "','" & component.FixWord(intUserID) & _
                      "','" & iModuleID & "','" & component.FixWord(xCustomAnswer) & "','" & component.intPortalID & "')")
                Else
                    'found it, so UPDATE
                    control.ExecuteSQL(0, "UPDATE CustomFieldUsers SET FieldValue='" & component.FixWord(xCustomAnswer) & "' WHERE UserID='" & component.FixWord(intUserID) & "' AND UniqueID='" & component.FixWord(GetUniqueID) & _
                      "' AND ModuleID='" & iModuleID & "' AND FieldID='" & component.openNull(drCustom.Item("FieldID"), True) & "' AND PortalID='" & component.intPortalID & "'")
                End If
                dsFields.Dispose()
            End If
        Next drCustom
        dsCustom.Dispose()
    End Sub

    ''' <summary>
    ''' Turns one posted field into the text written into the SQL for modLayout_saveForm, chosen by
    ''' field type and, for plain text, by field name.
    ''' </summary>
    Public Function modLayout_Format_Request(ByVal sFieldName As String, _
      ByVal sFieldType As String) As String
        Dim strResult As String
        strResult = component.Request(sFieldName, True)
        Select Case sFieldType
            Case "Date"
                ' An invalid or empty date is replaced by the current time rather than rejected.
                If IsDate(strResult) Then
                    strResult = component.Format_Date(component.FixWord(strResult))
                Else
                    strResult = component.Format_Date(Now)
                End If
                ' A non-zero TimeOffset setting shifts the date by that many hours, so -5 moves it
                ' five hours back. That result is a Date converted to text, not reformatted by
                ' Format_Date.
                If Val(component.Setup(992, "TimeOffset")) <> 0 Then
                    modLayout_Format_Request = DateAdd(DateInterval.Hour, Val(component.Setup(992, "TimeOffset")), CDate(strResult))
                Else
                    modLayout_Format_Request = strResult
                End If
            Case "Integer"
                ' Val keeps only the leading number: 12abc becomes 12, and an empty value becomes
                ' 0.
                modLayout_Format_Request = Val(strResult)
            Case "URL"
                If LCase(Left(strResult, 7)) <> "http://" And LCase(Left(strResult, 8)) <> "https://" Then
                    modLayout_Format_Request = component.FixWord("http://" & strResult)
                Else
                    modLayout_Format_Request = component.FixWord(strResult)
                End If
            Case "UserID"
                ' UserID, PortalID and Visits ignore the request and come from the session, the
                ' current portal and a fixed 0.
                modLayout_Format_Request = component.Session_User_ID
            Case "PortalID"
                modLayout_Format_Request = component.intPortalID
            Case "Visits"
                modLayout_Format_Request = "0"
            Case Else
                Select Case sFieldName
                    ' Summary and Full_Article keep their HTML because they can be WYSIWYG fields;
                    ' every other text field has its HTML removed. Both get bad words replaced
                    ' before FixWord.
                    Case "Summary", "Full_Article"
                        modLayout_Format_Request = component.FixWord(component.Replace_Bad_Words(strResult))
                    Case Else
                        modLayout_Format_Request = component.FixWord(component.RemoveHTML(component.Replace_Bad_Words(strResult)))
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Admin screen that edits module 35's layout file. On a SaveCustomModify post it first
    ''' rebuilds the XML from the posted rows and writes it, then reloads the file so the page shows
    ''' what was just saved. Each row has Title, FieldName, Required and AccessKeys inputs, plus a
    ''' hidden Defaults value carrying nine more settings joined by |$|, which populateField fills
    ''' from the field dropdown.
    ''' </summary>
    Public Function modLayout_Configure_Form(ByVal iModuleID As Long) As String
        Dim result As New StringBlock, header As String = ""
        Dim xLayoutDropdown As String = "", xLoadConfig As String = "", _
          xList As String = "", xRecord As String = ""
        Dim xField As String = "", xTitle As String = "", _
          xRequire As String = "", xType As String = ""
        Dim xRequiredBoolean As Boolean = False
        Dim iCount As Long = 0, dCount As Long = 0, strWrite As System.Text.StringBuilder, _
          strConfig As StringBlock
        strConfig = New StringBlock
        strWrite = New System.Text.StringBuilder
        xLayoutDropdown = modLayout_Field_Dropdown(iModuleID)
        xLoadConfig = ""
        xList = ""
        xRecord = ""
        xField = ""
        xTitle = ""
        xType = ""
        Dim fileSO As New FSOScript.FileSystemObject, objFile As FSOScript.TextStream
        Dim xKeyList As String = ""
        Dim dsKeys As New DataSet
        Dim xDefSplit() As String = Nothing, xKeySplit() As String = Nothing
        If component.Request("DoAction", True) = "SaveCustomModify" Then
            strConfig.Send("<?xml version=""1.0""?>")
            strConfig.Send("<Root>")
            strConfig.Send(vbTab & "<Config>")
            strConfig.Send(vbTab & vbTab & "<Form_Type>" & clsEncoding.HTMLEncode(component.Request("FormType", True)) & "</Form_Type>")
            strConfig.Send(vbTab & vbTab & "<Header_Add>" & clsEncoding.HTMLEncode(component.Request("HeaderAdd", True)) & "</Header_Add>")
            strConfig.Send(vbTab & vbTab & "<Header_Edit>" & clsEncoding.HTMLEncode(component.Request("HeaderEdit", True)) & "</Header_Edit>")
            Select Case iModuleID
                Case 35
                    strConfig.Send(vbTab & vbTab & "<Form_Name>ArticleModify</Form_Name>")
                    strConfig.Send(vbTab & vbTab & "<Unique_Id>ArticleID</Unique_Id>")
                    strConfig.Send(vbTab & vbTab & "<Table_Name>Articles</Table_Name>")
            End Select
            strConfig.Send(vbTab & "</Config>")
            For iLoopCount As Integer = 1 To 35
                ' Defaults holds PageURL, ID, Type, FieldType, AdminOnly, MaxLength, Default, Size
                ' and Height in that order, as built further down. ReDim Preserve pads the array
                ' to nine slots, so a short or missing value still indexes 0 to 8 without error.
                xDefSplit = Split(component.Request("Defaults" & iLoopCount, True), "|$|")
                ReDim Preserve xDefSplit(8)
                ' A row is saved only when its Type part is set, meaning a field was chosen. Empty
                ' rows are dropped and kept records keep their row number, so Record3 can follow
                ' Record1.
                If xDefSplit(2) <> "" Then
                    strConfig.Send(vbTab & "<Record" & iLoopCount & ">")
                    ' Every value is HTML-encoded, so < and & in a title are stored as entities;
                    ' modLayout_Replace_URL decodes such values again.
                    strConfig.Send(vbTab & vbTab & "<Title>" & clsEncoding.HTMLEncode(component.Request("Title" & iLoopCount, True)) & "</Title>")
                    strConfig.Send(vbTab & vbTab & "<FieldName>" & clsEncoding.HTMLEncode(component.Request("FieldName" & iLoopCount, True)) & "</FieldName>")
                    strConfig.Send(vbTab & vbTab & "<Required>" & clsEncoding.HTMLEncode(component.Request("Required" & iLoopCount, True)) & "</Required>")
                    If xDefSplit(2) <> "" Then strConfig.Send(vbTab & vbTab & "<Type>" & clsEncoding.HTMLEncode(xDefSplit(2)) & "</Type>")
                    If xDefSplit(3) <> "" Then strConfig.Send(vbTab & vbTab & "<FieldType>" & clsEncoding.HTMLEncode(xDefSplit(3)) & "</FieldType>")
                    If xDefSplit(4) <> "" Then strConfig.Send(vbTab & vbTab & "<AdminOnly>" & clsEncoding.HTMLEncode(xDefSplit(4)) & "</AdminOnly>")
                    If xDefSplit(0) <> "" Then strConfig.Send(vbTab & vbTab & "<PageURL>" & clsEncoding.HTMLEncode(xDefSplit(0)) & "</PageURL>")
                    If xDefSplit(1) <> "" Then strConfig.Send(vbTab & vbTab & "<ID>" & clsEncoding.HTMLEncode(xDefSplit(1)) & "</ID>")
                    If xDefSplit(5) <> "" Then strConfig.Send(vbTab & vbTab & "<MaxLength>" & clsEncoding.HTMLEncode(xDefSplit(5)) & "</MaxLength>")
                    If xDefSplit(6) <> "" Then strConfig.Send(vbTab & vbTab & "<Default>" & clsEncoding.HTMLEncode(xDefSplit(6)) & "</Default>")
                    If xDefSplit(7) <> "" Then strConfig.Send(vbTab & vbTab & "<Size>" & clsEncoding.HTMLEncode(xDefSplit(7)) & "</Size>")
                    If xDefSplit(8) <> "" Then strConfig.Send(vbTab & vbTab & "<Height>" & clsEncoding.HTMLEncode(xDefSplit(8)) & "</Height>")
                    strConfig.Send(vbTab & vbTab & "<AccessKeys>" & clsEncoding.HTMLEncode(component.Request("AccessKeys" & iLoopCount, True)) & "</AccessKeys>")
                    strConfig.Send(vbTab & "</Record" & iLoopCount & ">")
                End If
            Next iLoopCount
            strConfig.Send("</Root>")
            ' The file is opened for writing with create True, and the previous layout is replaced
            ' entirely; modLayout_Load_Config reads this same path.
            objFile = FSOScript.FileSystemObject.OpenTextFile(component.GetDirValue("SkinsDir", False) & "public\xml\modify_article.xml", FSOScript.IOMode.ForWriting, True, TriState.False)
            objFile.Write(strConfig.HTMLsource)
            objFile.Close()
            objFile = Nothing
            fileSO = Nothing
            result.Send("<p class=""successMsg"">" & component.LangText("Setting Successfully Saved.", True) & "</p>")
        End If
        xLoadConfig = modLayout_Load_Config(iModuleID)
        xList = component.ParseXML("Config", xLoadConfig)
        result.Send("<script type=""text/javascript"" language=""JavaScript"">")
        result.Send("var seid = '';")
        result.Send("function populateTable(sdropid,eid)")
        result.Send("{")
        ' The field dropdown HTML is embedded as a string and placed under the clicked row's
        ' FieldName box, and seid remembers which row to fill.
        result.Send("var sfields = unescape('" & clsEncoding.EscQuotes(xLayoutDropdown) & "');")
        result.Send("seid = eid;")
        result.Send("hideFields()")
        result.Send("document.getElementById(sdropid).style.display='';")
        result.Send("document.getElementById(sdropid).innerHTML=sfields;")
        result.Send("}")
        result.Send("function populateField(svalue)")
        result.Send("{")
        ' The option value from modLayout_Field_Dropdown splits into title, field name and nine
        ' settings. The last nine are rejoined with |$| in the same order the server splits
        ' Defaults.
        result.Send("var arrfield = svalue.value.split('|$|');")
        ' checkDubs returns 1 when any row already has that field name, so a field can appear only
        ' once per layout. Choosing a field also clears the row's access keys.
        result.Send("if (checkDubs(arrfield[1]) == 1)")
        result.Send("{")
        result.Send("alert('" & component.LangText("The field you selected already exists in your layout.", True) & "');")
        result.Send("} else {")
        result.Send("document.getElementById('Title'+seid).value=arrfield[0];")
        result.Send("document.getElementById('FieldName'+seid).value=arrfield[1];")
        result.Send("document.getElementById('Defaults'+seid).value=arrfield[2]+'|$|'+arrfield[3]+'|$|'+arrfield[4]+'|$|'+arrfield[5]+'|$|'+arrfield[6]+'|$|'+arrfield[7]+'|$|'+arrfield[8]+'|$|'+arrfield[9]+'|$|'+arrfield[10];")
        result.Send("document.getElementById('AccessKeys'+seid).value='';")
        result.Send("document.getElementById('KeyList'+seid).innerHTML='';")
        result.Send("hideFields();")
        result.Send("}")
        result.Send("}")
        result.Send("function hideFields()")
        result.Send("{")
        result.Send("var i = 0;")
        ' Rows run from 1 to 35, and the try blocks skip ids that are absent, such as rows that
        ' were never rendered.
        result.Send("for (i=1;i<=35;i++)")
        result.Send("{")
        result.Send("try{document.getElementById('drop'+i).style.display='none';}catch(e){}")
        result.Send("}")
        result.Send("}")
        result.Send("function checkDubs(sField)")
        result.Send("{")
        result.Send("var i = 0;")
        result.Send("for (i=1;i<=35;i++)")
        result.Send("{")
        result.Send("try{")
        result.Send("if(document.getElementById('FieldName'+i).value == sField)")
        result.Send("{")
        result.Send("return 1;")
        result.Send("break;")
        result.Send("}")
        result.Send("}catch(e){}")
        result.Send("}")
        result.Send("}")
        result.Send("function dropKeys(iOffset)")
        result.Send("{")
        result.Send("if (document.getElementById('filterDropdown').innerHTML ==''){")
        ' Opens the access key picker for row iOffset in an iframe, and a second call closes it.
        ' The picked keys are written back by assignKey from modLayout_Key_Dropdown.
        result.Send("document.getElementById('filterDropdown').innerHTML='<iframe id=""detailsframe"" width=""280"" height=""280"" name=""detailsframe"" src=""/cwadmin/admarticles.aspx?DoAction=SelectKeys&Offset='+iOffset+'&TopMenu=False""></iframe>';")
        result.Send("document.getElementById('filterDropdown').style.left=0;")
        result.Send("document.getElementById('filterDropdown').style.zIndex=5;")
        result.Send("document.getElementById('filterDropdown').style.top=document.body.scrollTop+dropoffset();")
        result.Send("}else{")
        result.Send("document.getElementById('filterDropdown').innerHTML='';")
        result.Send("}")
        result.Send("}")
        result.Send("function Verify()")
        result.Send("{")
        Select Case iModuleID
            Case 35
                ' Module 35 saves only when one of rows 1 to 30 has FieldName CatID.
                result.Send("var isubmit = 0;")
                result.Send("var i = 0;")
                result.Send("for (i=1;i<=30;i++)")
                result.Send("{")
                result.Send("if(document.getElementById('FieldName'+i).value == 'CatID')")
                result.Send("{")
                result.Send("isubmit = 1;")
                result.Send("break;")
                result.Send("}")
                result.Send("}")
                result.Send("if(isubmit == 1)")
                result.Send("{")
                result.Send("document.frmCustomize.submit();")
                result.Send("} else {")
                result.Send("alert('" & component.LangText("This module requires the ""CatID"" field to be added to this form.", True) & "');")
                result.Send("}")
            Case Else
                result.Send("document.frmCustomize.submit();")
        End Select
        result.Send("}")
        result.Send("</script>")
        Select Case iModuleID
            Case 35
                ' The post goes back to the articles admin page with DoAction SaveCustomModify,
                ' which triggers the save branch above.
                header = "/cwadmin/admarticles.aspx?DoAction=SaveCustomModify&ModuleID=" & iModuleID & "&PortalID=" & component.intPortalID
        End Select
        result.Send(component.startForm(header, "frmCustomize", "post"))
        ' The box dropKeys opens the access key list in.
        result.Send("<div id=""filterDropdown"" style=""position:absolute""></div>")
        result.Send(component.startTable(iModuleID))
        result.Send(component.drawTitleBar("Customize Layout", "5"))
        result.Send(component.startRow)
        strWrite.Append("<table width=""390"">" & vbNewLine)
        strWrite.Append("<tr>" & vbNewLine)
        strWrite.Append("<td width=""190"" align=""right"">" & component.LangText("Form Type:", True) & "</td>" & vbNewLine)
        strWrite.Append("<td width=""200"">" & component.insTextbox("FormType", "200", "100", _
                  component.ParseXML("Form_Type", xList)) & "</td>" & vbNewLine)
        strWrite.Append("</tr><tr>" & vbNewLine)
        strWrite.Append("<td width=""190"" align=""right"">" & component.LangText("Form Header (Add):", True) & "</td>" & vbNewLine)
        strWrite.Append("<td width=""200"">" & component.insTextbox("HeaderAdd", "200", "100", _
                  component.ParseXML("Header_Add", xList)) & "</td>" & vbNewLine)
        strWrite.Append("</tr><tr>" & vbNewLine)
        strWrite.Append("<td width=""190"" align=""right"">" & component.LangText("Form Header (Edit):", True) & "</td>" & vbNewLine)
        strWrite.Append("<td width=""200"">" & component.insTextbox("HeaderEdit", "200", "100", _
                  component.ParseXML("Header_Edit", xList)) & "</td>" & vbNewLine)
        strWrite.Append("</tr>")
        strWrite.Append("</table>")
        result.Send(component.drawColumn(1, 0, strWrite.ToString, False, "", 5))
        result.Send(component.endRow)
        result.Send(component.startRow)
        result.Send(component.drawColumn(1, 1, "Field #", True))
        result.Send(component.drawColumn(2, 1, "Field Title", True))
        result.Send(component.drawColumn(3, 1, "Field Name", True))
        result.Send(component.drawColumn(4, 1, "Required", True))
        result.Send(component.drawColumn(5, 1, "Access Keys", True))
        result.Send(component.endRow)
        ' Rows are drawn from Record1 onward, and iCount stops the loop after 30 even though the
        ' save and script loops go to 35. dCount only counts rows shown as editable.
        For f As Integer = 1 To 35
            iCount = iCount + 1
            xRecord = component.ParseXML("Record" & f, xLoadConfig)
            xTitle = component.ParseXML("Title", xRecord)
            xField = component.ParseXML("FieldName", xRecord)
            xType = component.ParseXML("Type", xRecord)
            ' Only an explicit False shows No; a missing Required value shows Yes.
            If component.ParseXML("Required", xRecord) = "False" Then
                xRequiredBoolean = False
            Else
                xRequiredBoolean = True
            End If
            ' Rebuilds the nine hidden settings in the order the save branch reads them back.
            xRequire = component.ParseXML("PageURL", xRecord) & "|$|" & _
                    component.ParseXML("ID", xRecord) & "|$|" & _
                    component.ParseXML("Type", xRecord) & "|$|" & _
                    component.ParseXML("FieldType", xRecord) & "|$|" & _
                    component.ParseXML("AdminOnly", xRecord) & "|$|" & _
                    component.ParseXML("MaxLength", xRecord) & "|$|" & _
                    component.ParseXML("Default", xRecord) & "|$|" & _
                    component.ParseXML("Size", xRecord) & "|$|" & _
                    component.ParseXML("Height", xRecord)
            ' UserID, Visits and PortalID fields are not editable. They keep only their FieldName
            ' and Defaults as hidden inputs, so their Title, Required and AccessKeys are not
            ' posted.
            If xType <> "UserID" And xType <> "Visits" And xType <> "PortalID" Then
                dCount = dCount + 1
                xKeyList = ""
                ' Stored access key IDs are comma-separated, and each one is looked up for its
                ' name to list under the row.
                xKeySplit = Split(component.ParseXML("AccessKeys", xRecord), ",")
                For i0 As Integer = 0 To UBound(xKeySplit)
                    dsKeys = control.ExecuteSQL(1, "SELECT KeyName FROM AccessKeys WHERE ID='" & component.FixWord(xKeySplit(i0)) & "'")
                    If dsKeys.Tables(0).Rows.Count > 0 Then
                        xKeyList = xKeyList & component.openNull(dsKeys.Tables(0).Rows(0).Item("KeyName")) & "<br/>"
                    End If
                    dsKeys.Dispose()
                Next i0
                result.Send(component.startRow)
                result.Send(component.drawColumn(1, dCount, component.LangText("Field ~~" & f & "~~", True)))
                result.Send(component.drawColumn(3, dCount, component.insTextbox("Title" & f, "170", "100", xTitle)))
                ' The last argument is the script that opens the field dropdown for this row, and
                ' the empty drop div beside it receives the dropdown.
                result.Send(component.drawColumn(3, dCount, component.insTextbox("FieldName" & f, "170", "100", xField, "Textbox", "", "", "populateTable('drop" & f & "','" & f & "')") & "<div id=""drop" & f & """ style=""display:none""></div>"))
                result.Send(component.drawColumn(4, dCount, "<select name=""Required" & f & """><option value=""True""" & IIf(xRequiredBoolean, " selected=""selected""", "") & ">" & component.LangText("Yes", True) & "</option><option value=""False""" & IIf(Not (xRequiredBoolean), " selected=""selected""", "") & ">" & component.LangText("No", True) & "</option></select>"))
                result.Send(component.drawColumn(5, dCount, "<span id=""KeyList" & f & """>" & xKeyList & "</span><a href=""javascript:dropKeys('" & f & "')"">" & component.LangText("Add Access Key", True) & "</a>"))
                result.Send(component.endRow)
                ' This hidden AccessKeys input is the one assignKey appends new key IDs to.
                result.Send(component.insHidden("AccessKeys" & f, component.ParseXML("AccessKeys", xRecord)))
            Else
                result.Send(component.insHidden("FieldName" & f, xField))
            End If
            result.Send(component.insHidden("Defaults" & f, xRequire))
            If iCount = 30 Then Exit For
        Next f
        result.Send(component.endTable)
        result.Send("<p align=""center"">" & component.InsButton("Save", "javascript:Verify()") & "</p>")
        result.Send(component.endForm)
        modLayout_Configure_Form = result.HTMLsource
    End Function

    ''' <summary>
    ''' Builds the select shown by populateTable. Each attribute list from modLayout_Fields is a
    ''' comma-joined string split back into an array. The option at position i joins element i of
    ''' every array with |$|, in the order populateField expects.
    ''' </summary>
    Public Function modLayout_Field_Dropdown(ByVal iModuleID As Long) As String
        Dim result As New StringBlock
        Dim xFieldTitle() As String = Nothing, xFieldName() As String = Nothing, _
          xPageURL() As String = Nothing, xIDs() As String = Nothing, _
          xTypes() As String = Nothing, xFieldType() As String = Nothing, _
          xAdminOnly() As String = Nothing, xMaxLength() As String = Nothing, _
          xDefaults() As String = Nothing, xSize() As String = Nothing, _
          xHeight() As String = Nothing, xDropName() As String = Nothing
        Dim dsCustom As New DataSet, drCustom As DataRow
        xFieldTitle = Split(modLayout_Fields(iModuleID, "FieldTitle"), ",")
        xFieldName = Split(modLayout_Fields(iModuleID, "FieldName"), ",")
        xPageURL = Split(modLayout_Fields(iModuleID, "PageURL"), ",")
        xIDs = Split(modLayout_Fields(iModuleID, "ID"), ",")
        xTypes = Split(modLayout_Fields(iModuleID, "Type"), ",")
        xFieldType = Split(modLayout_Fields(iModuleID, "FieldType"), ",")
        xAdminOnly = Split(modLayout_Fields(iModuleID, "AdminOnly"), ",")
        xMaxLength = Split(modLayout_Fields(iModuleID, "MaxLength"), ",")
        xDefaults = Split(modLayout_Fields(iModuleID, "Default"), ",")
        xSize = Split(modLayout_Fields(iModuleID, "Size"), ",")
        xHeight = Split(modLayout_Fields(iModuleID, "Height"), ",")
        xDropName = Split(modLayout_Fields(iModuleID, "DropdownName"), ",")
        result.Send("<select name=""Field"" style=""width:170px;"" onchange=""populateField(this)"">")
        result.Send("<option value="""">" & component.LangText("(Select a Field)", True) & "</option>")
        For i As Integer = 0 To UBound(xFieldName)
            ' Entries with no title, such as UserID, PortalID and Visits, are left out of the
            ' list.
            If xFieldTitle(i) <> "" Then
                result.Send("<option value=""" & xFieldTitle(i) & "|$|" & xFieldName(i) & "|$|" & _
                  xPageURL(i) & "|$|" & xIDs(i) & "|$|" & xTypes(i) & "|$|" & xFieldType(i) & "|$|" & _
                  xAdminOnly(i) & "|$|" & xMaxLength(i) & "|$|" & xDefaults(i) & "|$|" & xSize(i) & _
                  "|$|" & xHeight(i) & """>" & IIf(xDropName(i) <> "", xDropName(i), xFieldTitle(i)) & _
                  "</option>")
            End If
        Next i
        dsCustom = control.ExecuteSQL(1, "SELECT FieldName FROM CustomFields WHERE ModuleIDs LIKE '%|" & iModuleID & "|%' ORDER BY Weight,FieldName")
        For Each drCustom In dsCustom.Tables(0).Rows
            If component.openNull(drCustom.Item("FieldName")) <> "" Then
                ' Each custom field is offered as a Text field named Custom: plus its name. For a
                ' field called Color, the value reads Color, Custom:Color, empty PageURL and ID,
                ' Type Text, FieldType String, AdminOnly False, MaxLength 255, no Default, Size
                ' 250 and empty Height.
                result.Send("<option value=""" & component.openNull(drCustom.Item("FieldName")) & "|$|Custom:" & component.openNull(drCustom.Item("FieldName")) & "|$||$||$|Text|$|String|$|False|$|255|$||$|250|$|"">" & "Custom:" & component.openNull(drCustom.Item("FieldName")) & "</option>")
            End If
        Next drCustom
        dsCustom.Dispose()
        result.Send("</select>")
        modLayout_Field_Dropdown = result.HTMLsource
    End Function

    ''' <summary>
    ''' Returns one attribute of the module's built-in field list as a comma-joined string, one
    ''' entry per field slot. Only module 35 has a list, of 19 slots. Slots without a value join as
    ''' empty entries, and a returnType with no case returns the field names.
    ''' </summary>
    Public Function modLayout_Fields(ByVal iModuleID As Long, _
      ByVal returnType As String) As String
        Dim xFieldTitle() As String = Nothing, xFieldName() As String = Nothing, _
          xPageURL() As String = Nothing, xIDs() As String = Nothing, _
          xTypes() As String = Nothing, xFieldType() As String = Nothing, _
          xAdminOnly() As String = Nothing, xMaxLength() As String = Nothing, _
          xDefaults() As String = Nothing, xSize() As String = Nothing, _
          xHeight() As String = Nothing, xDropName() As String = Nothing
        Select Case iModuleID
            Case 35
                ' All twelve arrays get the same 19 slots, so each joined string starts from the
                ' same slot layout.
                ReDim Preserve xFieldTitle(18)
                ReDim Preserve xFieldName(18)
                ReDim Preserve xPageURL(18)
                ReDim Preserve xIDs(18)
                ReDim Preserve xTypes(18)
                ReDim Preserve xFieldType(18)
                ReDim Preserve xAdminOnly(18)
                ReDim Preserve xMaxLength(18)
                ReDim Preserve xDefaults(18)
                ReDim Preserve xSize(18)
                ReDim Preserve xHeight(18)
                ReDim Preserve xDropName(18)
                xFieldTitle(0) = "Category"
                xFieldName(0) = "CatID"
                xTypes(0) = "CatID"
                xFieldType(0) = "String" 'Integer, String, or URL
                xAdminOnly(0) = "False" 'True = Only Show where AdminOnly = "True"
                xFieldTitle(1) = "Headline"
                xFieldName(1) = "Headline"
                xTypes(1) = "Text" 'See accepted types below (Date, Select, WYSIWYG,...)
                xFieldType(1) = "String"
                xAdminOnly(1) = "False"
                xMaxLength(1) = "250"
                xSize(1) = "250"
                xFieldTitle(2) = "Headline Date"
                xFieldName(2) = "Headline_Date"
                xTypes(2) = "Date" 'Format as [[xxxx]] to filter date. (No date formatting is required)
                xFieldType(2) = "Date"
                xAdminOnly(2) = "False"
                xDefaults(2) = "[[NOW]]"
                xFieldTitle(3) = "Author"
                xFieldName(3) = "Author"
                xTypes(3) = "Text"
                xFieldType(3) = "String"
                xAdminOnly(3) = "False"
                xMaxLength(3) = "150"
                xSize(3) = "250"
                xFieldTitle(4) = "Source"
                xFieldName(4) = "Source"
                xTypes(4) = "Text"
                xFieldType(4) = "String"
                xAdminOnly(4) = "False"
                xMaxLength(4) = "250"
                xSize(4) = "250"
                xFieldTitle(5) = "Summary"
                xFieldName(5) = "Summary"
                xTypes(5) = "TextArea"
                xFieldType(5) = "String"
                xAdminOnly(5) = "False"
                xSize(5) = "250"
                xHeight(5) = "50"
                xFieldTitle(6) = "Summary (WYSIWYG)"
                xFieldName(6) = "Summary"
                xTypes(6) = "WYSIWYG"
                xFieldType(6) = "String"
                xAdminOnly(6) = "False"
                xSize(6) = "480"
                xHeight(6) = "300"
                xDropName(6) = "Summary (WYSIWYG)"
                xFieldTitle(7) = "Start Date"
                xFieldName(7) = "Start_Date"
                xTypes(7) = "Date"
                xFieldType(7) = "Date"
                xAdminOnly(7) = "True"
                xDefaults(7) = "[[NOW]]"
                xFieldTitle(8) = "End Date"
                xFieldName(8) = "End_Date"
                xTypes(8) = "Date"
                xFieldType(8) = "Date"
                xAdminOnly(8) = "True"
                xDefaults(8) = "[[NOW]]"
                xFieldTitle(9) = "Status"
                xFieldName(9) = "Status"
                xTypes(9) = "Select"
                xFieldType(9) = "Integer"
                xAdminOnly(9) = "True"
                ' These labels become numbers in the Status select through
                ' modLayout_Status_Values.
                xDefaults(9) = "Published,Pending,Expired,Archived"
                xSize(9) = "250"
                xFieldTitle(10) = "Article URL"
                xFieldName(10) = "Article_URL"
                xTypes(10) = "Text"
                xFieldType(10) = "URL"
                xAdminOnly(10) = "False"
                xMaxLength(10) = "250"
                xSize(10) = "250"
                xFieldTitle(11) = "Full Article"
                xFieldName(11) = "Full_Article"
                xTypes(11) = "WYSIWYG"
                xFieldType(11) = "String"
                xAdminOnly(11) = "False"
                xSize(11) = "480"
                xHeight(11) = "300"
                xFieldTitle(12) = "Attach Pictures"
                xFieldName(12) = "Pictures"
                xTypes(12) = "Image"
                xFieldType(12) = "String"
                xAdminOnly(12) = "False"
                xFieldTitle(13) = "META Keywords"
                xFieldName(13) = "Meta_Keywords"
                xTypes(13) = "Text"
                xFieldType(13) = "String"
                xAdminOnly(13) = "False"
                xMaxLength(13) = "250"
                xSize(13) = "250"
                xFieldTitle(14) = "META Description"
                xFieldName(14) = "Meta_Description"
                xTypes(14) = "TextArea"
                xFieldType(14) = "String"
                xAdminOnly(14) = "False"
                xSize(14) = "250"
                xHeight(14) = "50"
                xFieldTitle(15) = "Related Articles"
                xFieldName(15) = "Related_Articles"
                ' modLayout_Replace_URL expands this into the current portal ID and the requested
                ' ArticleID.
                xPageURL(15) = "/articles.aspx?DoAction=SelectRalated&PortalID=[[PortalID]]&ArticleID=[[REQUEST||ArticleID]]"
                xIDs(15) = "idRelated"
                xTypes(15) = "AJAX"
                xFieldType(15) = "String"
                xAdminOnly(15) = "False"
                xFieldTitle(16) = ""
                xFieldName(16) = "UserID"
                xFieldType(16) = "String"
                xAdminOnly(16) = "False"
                xFieldTitle(17) = ""
                xFieldName(17) = "PortalID"
                xFieldType(17) = "Integer"
                xAdminOnly(17) = "False"
                xFieldTitle(18) = ""
                xFieldName(18) = "Visits"
                xFieldType(18) = "Integer"
                xAdminOnly(18) = "False"
        End Select
        Select Case returnType
            Case "FieldTitle"
                modLayout_Fields = Join(xFieldTitle, ",")
            Case "PageURL"
                modLayout_Fields = Join(xPageURL, ",")
            Case "ID"
                modLayout_Fields = Join(xIDs, ",")
            Case "Type"
                modLayout_Fields = Join(xTypes, ",")
            Case "FieldType"
                modLayout_Fields = Join(xFieldType, ",")
            Case "AdminOnly"
                modLayout_Fields = Join(xAdminOnly, ",")
            Case "MaxLength"
                modLayout_Fields = Join(xMaxLength, ",")
            Case "Default"
                modLayout_Fields = Join(xDefaults, ",")
            Case "Size"
                modLayout_Fields = Join(xSize, ",")
            Case "Height"
                modLayout_Fields = Join(xHeight, ",")
            Case "DropdownName"
                modLayout_Fields = Join(xDropName, ",")
            Case Else
                modLayout_Fields = Join(xFieldName, ",")
        End Select
    End Function

    ''' <summary>
    ''' Maps a Status label to the stored value: Pending is 0, Archived 2, Expired 3, and anything
    ''' else, Published included, 1.
    ''' </summary>
    Public Function modLayout_Status_Values(ByVal sDefaults As String) As String
        Select Case sDefaults
            Case "Pending"
                modLayout_Status_Values = "0"
            Case "Archived"
                modLayout_Status_Values = "2"
            Case "Expired"
                modLayout_Status_Values = "3"
            Case Else
                modLayout_Status_Values = "1"
        End Select
    End Function

End Class
