' clsFunctions: custom fields, list filters, pricing plans, the cart, ratings, the
' activity log and e-mail. Values in the SQL built here go through FixWord (or Val for numbers),
' as in the module classes.
Partial Public Class clsFunctions

    '------------------------------------------------------------
    ' CUSTOM FIELDS (CustomFields, CustomFieldOptions, CustomFieldUsers, CustomSections)
    ' An answer is posted as "Custom" & FieldID and kept in CustomFieldUsers per module, record
    ' (UniqueID) and user; shop options (module 41) are kept per product (UniqueID) and cart
    ' line (UserID = InvoiceProductID).
    '------------------------------------------------------------
    ''' <summary>The name the field form shows for an answer type.</summary>
    Public Function GetAnswerType(ByVal objAnswerType As Object) As Object
        Select Case openNull(objAnswerType, False)
            Case "ShortAnswer" : Return LangText("Short Answer", True)
            Case "LongAnswer" : Return LangText("Long Answer", True)
            Case "DropdownM" : Return LangText("Dropdown", True) & " (" & LangText("Multiple Selection", True) & ")"
            Case "DropdownS" : Return LangText("Dropdown", True) & " (" & LangText("Single Selection", True) & ")"
            Case "Radio" : Return LangText("Radio Buttons", True)
            Case "Checkbox" : Return LangText("Checkboxes", True)
            Case "Date" : Return LangText("Date", True)
            Case "Image" : Return LangText("Image Upload", True)
        End Select
        Return openNull(objAnswerType, False)
    End Function

    ''' <summary>Saves the posted answers of a module's custom fields for a record (the layout class does this work).</summary>
    Public Sub Custom_Fields_Answers_Save(ByVal lngModuleID As Long, ByVal strUniqueID As String, ByVal strUserID As String, Optional ByVal strProductID As String = "")
        Call New clsLayout().modLayout_SaveCustom(lngModuleID, strUniqueID, strUserID)
    End Sub

    ''' <summary>The custom fields of a module as form inputs with the record's answers (the layout class draws them).</summary>
    Public Function Custom_Fields_User_List(ByVal strFormName As String, ByVal lngModuleID As Long, ByVal strUniqueID As String, ByVal strUserID As String, Optional ByVal strListUnder As String = "", Optional ByVal strCycle As String = "1m") As String
        ' The shop lists a product's options inside its own table; other modules use labelled lines.
        Return New clsLayout().modLayout_drawCustom(strFormName, strUniqueID, lngModuleID, IIf(lngModuleID = 41, "Table", ""), strUserID, strCycle)
    End Function

    ''' <summary>One answer as stored ("" when there is none).</summary>
    Public Function Custom_Fields_Read(ByVal strFieldID As String, ByVal strUserID As String, ByVal lngModuleID As Long, ByVal strUniqueID As String) As String
        Dim strValue As String = ""
        Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT FieldValue FROM CustomFieldUsers WHERE FieldID='" & FixWord(strFieldID) & "' AND UserID='" & FixWord(strUserID) & "' AND ModuleID='" & lngModuleID & "' AND UniqueID='" & FixWord(strUniqueID) & "'")
        If objData IsNot Nothing AndAlso objData.Tables(0).Rows.Count > 0 Then strValue = openNull(objData.Tables(0).Rows(0)("FieldValue"), False)
        If objData IsNot Nothing Then objData.Dispose()
        Return strValue
    End Function

    ''' <summary>
    ''' The input of one field, named "Custom" &amp; FieldID, holding the record's answer (or the
    ''' posted one). Options of a priced field (shop) show their price; a recurring price is per strCycle.
    ''' </summary>
    Public Function Custom_Fields_Input(ByVal strFormName As String, ByVal objAnswerType As Object, ByVal objFieldID As Object, ByVal strUserID As String, ByVal lngModuleID As Long, ByVal strUniqueID As String, ByVal strCycle As String) As String
        Dim S As New StringBlock
        Dim strName As String = "Custom" & openNull(objFieldID, False)
        Dim strValue As String = Request(strName, True)
        If strValue = "" Then strValue = Custom_Fields_Read(openNull(objFieldID, False), strUserID, lngModuleID, strUniqueID)
        Dim strChosen As String = "," & Replace(strValue, ", ", ",") & ","

        Select Case openNull(objAnswerType, False)
            Case "LongAnswer"
                S.Send("<textarea name=""" & strName & """ id=""" & strName & """ class=""Textarea"" style=""width:250px;height:100px"">" & clsEncoding.HTMLEncode(strValue) & "</textarea>")
            Case "DropdownM", "DropdownS", "Radio", "Checkbox"
                Dim strType As String = openNull(objAnswerType, False)
                Dim objOptions As DataSet = cDBO.ExecuteSQL(1, "SELECT * FROM CustomFieldOptions WHERE FieldID='" & FixWord(objFieldID) & "' ORDER BY Weight,OptionName")
                If strType = "DropdownM" Or strType = "DropdownS" Then S.Send("<select name=""" & strName & """ id=""" & strName & """ class=""Dropdown""" & IIf(strType = "DropdownM", " multiple=""multiple"" size=""4""", "") & ">")
                If objOptions IsNot Nothing Then
                    For Each objRow As DataRow In objOptions.Tables(0).Rows
                        Dim strOption As String = openNull(objRow("OptionValue"), False)
                        Dim bChosen As Boolean = InStr(strChosen, "," & strOption & ",") > 0
                        Dim strText As String = clsEncoding.HTMLEncode(openNull(objRow("OptionName"), False))
                        If Format_Double(objRow("Price")) <> 0 Then strText &= " (+" & Format_Currency(objRow("Price")) & ")"
                        If Format_Double(objRow("RecurringPrice")) <> 0 Then strText &= " (+" & Pricing_Long_Price(0, Format_Double(objRow("RecurringPrice")), strCycle) & ")"
                        If strType = "DropdownM" Or strType = "DropdownS" Then
                            S.Send("<option value=""" & clsEncoding.HTMLEncode(strOption) & """" & IIf(bChosen, " selected=""selected""", "") & ">" & strText & "</option>")
                        Else
                            S.Send("<input type=""" & IIf(strType = "Radio", "radio", "checkbox") & """ name=""" & strName & """ value=""" & clsEncoding.HTMLEncode(strOption) & """" & IIf(bChosen, " checked=""checked""", "") & "/> " & strText & "<br/>")
                        End If
                    Next
                    objOptions.Dispose()
                End If
                If strType = "DropdownM" Or strType = "DropdownS" Then S.Send("</select>")
            Case "Image"
                If strValue <> "" Then S.Send("<img src=""" & GetDirValue("ImageDir", True) & clsEncoding.HTMLEncode(strValue) & """ border=""0""/><br/>")
                S.Send("<input type=""file"" name=""" & strName & """ id=""" & strName & """ class=""Textbox""/>")
            Case Else
                ' ShortAnswer, and Date with the calendar picker of the page's scripts.
                S.Send("<input type=""text"" name=""" & strName & """ id=""" & strName & """ value=""" & clsEncoding.HTMLEncode(strValue) & """ class=""Textbox"" style=""width:" & IIf(openNull(objAnswerType, False) = "Date", "100", "200") & "px"" maxlength=""255""/>")
                If openNull(objAnswerType, False) = "Date" Then S.Send("<img src=""/images/admin/calendar.gif"" style=""cursor:pointer"" align=""absmiddle"" onclick=""displayDatePicker('" & strName & "', document." & strFormName & "." & strName & ");""/>")
        End Select
        Return S.HTMLsource
    End Function

    ''' <summary>The fields of a module that may be shown on a record, in order (not Write Only or Encrypted).</summary>
    Private Function Custom_Fields_Shown(ByVal lngModuleID As Long, ByVal strExtra As String) As DataSet
        Return cDBO.ExecuteSQL(1, "SELECT * FROM CustomFields WHERE ModuleIDs LIKE '%|" & lngModuleID & "|%' AND (PortalIDs LIKE '%|" & intPortalID & "|%' OR PortalIDs LIKE '%|-1|%') AND FieldType <> 'WO' AND FieldType <> 'HA'" & strExtra & " ORDER BY Weight,FieldName")
    End Function

    ''' <summary>A record's answers as "Field Name: answer" lines, with section headings.</summary>
    Public Function Custom_Fields_Display(ByVal objUserID As Object, ByVal strUniqueID As String, ByVal lngModuleID As Long) As String
        Dim S As New StringBlock
        Dim strSection As String = ""
        Dim objFields As DataSet = Custom_Fields_Shown(lngModuleID, "")
        If objFields Is Nothing Then Return ""
        For Each objRow As DataRow In objFields.Tables(0).Rows
            Dim strValue As String = Custom_Fields_Read(openNull(objRow("FieldID"), False), openNull(objUserID, False), lngModuleID, strUniqueID)
            If strValue = "" Then Continue For
            If openNull(objRow("SectionID"), False) <> strSection AndAlso Val(objRow("SectionID")) <> 0 Then
                strSection = openNull(objRow("SectionID"), False)
                Dim objSection As DataSet = cDBO.ExecuteSQL(1, "SELECT SectionName FROM CustomSections WHERE SectionID='" & FixWord(strSection) & "'")
                If objSection IsNot Nothing AndAlso objSection.Tables(0).Rows.Count > 0 Then S.Send("<div class=""SectionTitle"">" & openNull(objSection.Tables(0).Rows(0)("SectionName"), False) & "</div>")
            End If
            If openNull(objRow("AnswerType"), False) = "Image" Then
                strValue = "<img src=""" & GetDirValue("ImageDir", True) & clsEncoding.HTMLEncode(strValue) & """ border=""0""/>"
            Else
                strValue = Replace(clsEncoding.HTMLEncode(strValue), vbCrLf, "<br/>")
            End If
            S.Send("<b>" & openNull(objRow("FieldName"), False) & ":</b> " & strValue & "<br/>")
        Next
        objFields.Dispose()
        Return S.HTMLsource
    End Function

    ''' <summary>The options chosen for a cart line, one "Field Name: answer" line each.</summary>
    Public Function Custom_Fields_ShopCart(ByVal objInvoiceProductID As Object, ByVal objProductID As Object) As String
        Dim S As New StringBlock
        Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT CF.FieldName,CFU.FieldValue FROM CustomFieldUsers AS CFU,CustomFields AS CF WHERE CF.FieldID=CFU.FieldID AND CFU.ModuleID='41' AND CFU.UniqueID='" & FixWord(objProductID) & "' AND CFU.UserID='" & FixWord(objInvoiceProductID) & "' ORDER BY CF.Weight,CF.FieldName")
        If objData Is Nothing Then Return ""
        For Each objRow As DataRow In objData.Tables(0).Rows
            S.Send("<i>" & openNull(objRow("FieldName"), False) & ": " & clsEncoding.HTMLEncode(openNull(objRow("FieldValue"), False)) & "</i><br/>")
        Next
        objData.Dispose()
        Return S.HTMLsource
    End Function

    ''' <summary>What the options posted for a product add to its price (or, with bRecurring, to its recurring price).</summary>
    Public Function Custom_Fields_Add_Price(ByVal strProductID As String, ByVal bRecurring As Boolean) As Double
        Dim dblTotal As Double = 0
        Dim objFields As DataSet = cDBO.ExecuteSQL(1, "SELECT FieldID FROM CustomFields WHERE ModuleIDs LIKE '%|41|%' AND UniqueIDs LIKE '%|" & FixWord(strProductID) & "|%'")
        If objFields Is Nothing Then Return 0
        For Each objRow As DataRow In objFields.Tables(0).Rows
            Dim strPosted As String = Request("Custom" & openNull(objRow("FieldID"), False), True)
            If strPosted = "" Then Continue For
            For Each strValue As String In Split(strPosted, ",")
                Dim objOption As DataSet = cDBO.ExecuteSQL(1, "SELECT Price,RecurringPrice FROM CustomFieldOptions WHERE FieldID='" & openNull(objRow("FieldID"), True) & "' AND OptionValue='" & FixWord(Trim(strValue)) & "'")
                If objOption IsNot Nothing AndAlso objOption.Tables(0).Rows.Count > 0 Then dblTotal += Format_Double(objOption.Tables(0).Rows(0)(IIf(bRecurring, "RecurringPrice", "Price")))
            Next
        Next
        objFields.Dispose()
        Return dblTotal
    End Function

    ''' <summary>Inputs for the searchable fields of a module, for its search form.</summary>
    Public Function Custom_Fields_Search_Form(ByVal lngModuleID As Long) As String
        Dim S As New StringBlock
        Dim objFields As DataSet = Custom_Fields_Shown(lngModuleID, " AND Searchable='1'")
        If objFields Is Nothing Then Return ""
        If objFields.Tables(0).Rows.Count > 0 Then S.Send("<input type=""hidden"" name=""CustomSrch"" value=""1""/>")
        For Each objRow As DataRow In objFields.Tables(0).Rows
            S.Send("<label>" & openNull(objRow("FieldName"), False) & "</label><br/>")
            ' The search form starts empty: the record and user "0" have no answers.
            S.Send(Custom_Fields_Input("frmSearch", IIf(openNull(objRow("AnswerType"), False) = "Image", "ShortAnswer", objRow("AnswerType")), objRow("FieldID"), "0", lngModuleID, "0", "1m") & "<br/>")
        Next
        objFields.Dispose()
        Return S.HTMLsource
    End Function

    ''' <summary>The searchable fields of a module with a posted search value, as FieldID -> value.</summary>
    Private Function Custom_Fields_Searched(ByVal lngModuleID As Long) As List(Of KeyValuePair(Of String, String))
        Dim objList As New List(Of KeyValuePair(Of String, String))
        Dim objFields As DataSet = cDBO.ExecuteSQL(1, "SELECT FieldID FROM CustomFields WHERE ModuleIDs LIKE '%|" & lngModuleID & "|%' AND Searchable='1' ORDER BY Weight,FieldName")
        If objFields Is Nothing Then Return objList
        For Each objRow As DataRow In objFields.Tables(0).Rows
            Dim strValue As String = Request("Custom" & openNull(objRow("FieldID"), False), True)
            If strValue <> "" Then objList.Add(New KeyValuePair(Of String, String)(openNull(objRow("FieldID"), False), strValue))
        Next
        objFields.Dispose()
        Return objList
    End Function

    ''' <summary>", CustomFieldUsers AS CF" for the caller's FROM list when a custom field is searched, else "".</summary>
    Public Function Custom_Fields_Select_Clause(ByVal lngModuleID As Long) As String
        If Custom_Fields_Searched(lngModuleID).Count = 0 Then Return ""
        Return ",CustomFieldUsers AS CF"
    End Function

    ''' <summary>
    ''' The conditions that tie CF (see Custom_Fields_Select_Clause) to the caller's record column
    ''' (a UserID column: to the user, the record of per-user modules being "0") and match each
    ''' searched field; strExtra is one more condition of the caller's own.
    ''' </summary>
    Public Function Custom_Fields_Where_Clause(ByVal lngModuleID As Long, ByVal strIDColumn As String, Optional ByVal strExtra As String = "") As String
        Dim objSearched As List(Of KeyValuePair(Of String, String)) = Custom_Fields_Searched(lngModuleID)
        If objSearched.Count = 0 Then Return ""
        Dim strWhere As String = " AND CF.ModuleID='" & lngModuleID & "' AND " & IIf(strIDColumn.EndsWith("UserID", StringComparison.OrdinalIgnoreCase), "CF.UserID=", "CF.UniqueID=") & strIDColumn
        For i As Integer = 0 To objSearched.Count - 1
            Dim strMatch As String = ""
            For Each strValue As String In Split(objSearched(i).Value, ",")
                strMatch &= IIf(strMatch = "", "", " OR ") & "{0}FieldValue LIKE '%" & FixWord(Trim(strValue)) & "%'"
            Next
            If i = 0 Then
                strWhere &= " AND CF.FieldID='" & FixWord(objSearched(i).Key) & "' AND (" & String.Format(strMatch, "CF.") & ")"
            Else
                strWhere &= " AND EXISTS (SELECT UniqueID FROM CustomFieldUsers WHERE UniqueID=CF.UniqueID AND UserID=CF.UserID AND ModuleID=CF.ModuleID AND FieldID='" & FixWord(objSearched(i).Key) & "' AND (" & String.Format(strMatch, "") & "))"
            End If
        Next
        If strExtra <> "" Then strWhere &= " AND " & strExtra
        Return strWhere
    End Function

    '------------------------------------------------------------
    ' LIST FILTERS (clsFilters draws the panel; frmApplyFilter carries the values)
    '------------------------------------------------------------
    ''' <summary>The filter fields of an admin list, comma separated, no spaces (clsFilters splits them).</summary>
    Public Function Filter_Module_Array(ByVal lngModuleID As Long) As String
        Select Case lngModuleID
            Case 998 : Return "fActType,fDateRange,fUserID,fIPAddress"
            Case 64 : Return "fOrderStatus,fOrderDate,fUserID,fPortalIDs"
            Case 29, 33, 38 : Return "fUserID,fFirstName,fLastName,fEmailAddress,fCity,fPostalCode"
            Case 1, 2 : Return "fPortalIDs,fDateRange"
            Case 24 : Return "fNewsletName,fPortalIDs"
            Case 990 : Return "fListName,fDateRange,fUserID"
            Case 39 : Return "fUserID,fPayPal,fWebsiteURL"
            Case 41 : Return "fCatID,fProductName,fPortalIDs"
            ' The others give the columns their list's table has of the categorised set below.
            Case 5, 12, 65 : Return "fCatID,fDateRange,fUserID,fPortalIDs"
            Case 9 : Return "fCatID,fDateRange,fPortalIDs"
            Case 13 : Return "fAvailable,fDateRange,fPortalIDs"
            Case 14 : Return "fDateRange,fUserID,fPortalIDs"
            Case 23 : Return "fDateRange,fPortalIDs"
            Case 35 : Return "fCatID,fUserID,fPortalIDs"
            Case 62 : Return "fCatID,fApproved,fUserID,fPortalIDs"
            Case 37 : Return "fCatID,fPortalIDs"
            Case 46 : Return "fApproved,fUserID,fPortalIDs"
            Case 49 : Return "fApproved,fDateRange,fPortalIDs"
            Case 61 : Return "fBlogName,fDateRange,fUserID,fPortalIDs"
            Case 63 : Return "fApproved,fDateRange,fUserID,fPortalIDs"
            Case Else
                ' Modules with categorised, approved records posted by members.
                Return "fCatID,fApproved,fDateRange,fUserID,fPortalIDs"
        End Select
    End Function

    ''' <summary>The admin list page of a module, with its query string begun (clsFilters appends "&amp;PortalID=").</summary>
    Public Function Filter_Module_Page(ByVal lngModuleID As Long) As String
        Dim strPage As String = ""
        Select Case lngModuleID
            Case 998 : Return "/cwadmin/admactivities.aspx?DoAction=Activity"
            Case 64 : Return "/cwadmin/adminvoices.aspx?DoAction=Invoices"
            Case 990 : Return "/cwadmin/admgrouplist.aspx?ModuleID=990"
            Case 24 : Return "/cwadmin/admnewsletters.aspx?ModuleID=24"
            Case 2 : Return "/cwadmin/admadvertising.aspx?DoAction=ManageAds"
            Case 37 : Return "/cwadmin/admelearning.aspx?DoAction=ManageCourses"
            Case 39 : Return "/cwadmin/admaffiliate.aspx?ModuleID=39"
        End Select
        Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT AdminPageName FROM ModulesNPages WHERE ModuleID='" & lngModuleID & "' AND AdminPageName <> ''")
        If objData IsNot Nothing AndAlso objData.Tables(0).Rows.Count > 0 Then strPage = openNull(objData.Tables(0).Rows(0)("AdminPageName"), False)
        If objData IsNot Nothing Then objData.Dispose()
        If strPage = "" Then strPage = "/cwadmin/default.aspx"
        If Not strPage.StartsWith("/") Then strPage = "/cwadmin/" & strPage
        Return strPage & "?ModuleID=" & lngModuleID
    End Function

    ''' <summary>The filter fields of a module that have a value in this request.</summary>
    Private Function Filter_Values(ByVal lngModuleID As Long) As List(Of KeyValuePair(Of String, String))
        Dim objList As New List(Of KeyValuePair(Of String, String))
        For Each strField As String In Split(Filter_Module_Array(lngModuleID), ",")
            If Request(strField, True) <> "" Then objList.Add(New KeyValuePair(Of String, String)(strField, Request(strField, True)))
        Next
        Return objList
    End Function

    ''' <summary>
    ''' The SQL conditions of the filter posted for a module's list: " WHERE ..." with bWhere True,
    ''' else " AND ..." to follow the caller's own; "" when no filter is set. Columns get strPrefix.
    ''' </summary>
    Public Function Filter_Where_Clause(ByVal lngModuleID As Long, Optional ByVal bWhere As Boolean = False, Optional ByVal strPrefix As String = "") As String
        Dim strWhere As String = ""
        For Each objField As KeyValuePair(Of String, String) In Filter_Values(lngModuleID)
            Dim strValue As String = objField.Value
            Dim strColumn As String = strPrefix & Mid(objField.Key, 2)
            Dim strCondition As String
            Select Case objField.Key
                Case "fPortalIDs", "fActType", "fPageIDs"
                    ' GatherIDs lists as |a|,|b|.
                    Dim strList As String = ""
                    Dim strLike As String = ""
                    For Each strID As String In Split(Replace(strValue, ",", "|").Trim("|"c), "|")
                        If strID <> "" Then strList &= IIf(strList = "", "", ",") & "'" & FixWord(strID) & "'"
                        If strID <> "" Then strLike &= IIf(strLike = "", "", " OR ") & strPrefix & "PortalIDs LIKE '%|" & FixWord(strID) & "|%'"
                    Next
                    If strList = "" Then Continue For
                    If objField.Key = "fPortalIDs" AndAlso (lngModuleID = 1 Or lngModuleID = 2 Or lngModuleID = 24) Then
                        ' The content rotator, the ads and the newsletters keep their portals as a |a|b| list.
                        strCondition = "(" & strLike & ")"
                    Else
                        strCondition = IIf(objField.Key = "fPortalIDs", strPrefix & "PortalID", IIf(objField.Key = "fPageIDs", strPrefix & "PageID", strColumn)) & " IN (" & strList & ")"
                    End If
                Case "fDateRange", "fOrderDate"
                    Dim strDates() As String = Split(strValue & "||", "||")
                    Dim strDateColumn As String = IIf(objField.Key = "fOrderDate", strPrefix & "OrderDate", strPrefix & "DatePosted")
                    strCondition = ""
                    If IsDate(strDates(0)) Then strCondition = strDateColumn & " >= '" & Format_Date(strDates(0), 1) & "'"
                    If IsDate(strDates(1)) Then strCondition &= IIf(strCondition = "", "", " AND ") & strDateColumn & " < '" & Format_Date(CDate(strDates(1)).AddDays(1), 1) & "'"
                    If strCondition = "" Then Continue For
                Case "fUserID"
                    strCondition = strColumn & " IN (SELECT UserID FROM Members WHERE Username LIKE '" & FixWord(strValue) & "%')"
                Case "fCatID", "fApproved", "fAvailable", "fOrderStatus", "fTypeID"
                    strCondition = strColumn & "='" & FixWord(strValue) & "'"
                Case Else
                    strCondition = strColumn & " LIKE '%" & FixWord(strValue) & "%'"
            End Select
            strWhere &= IIf(strWhere = "", IIf(bWhere, " WHERE ", " AND "), " AND ") & strCondition
        Next
        Return strWhere
    End Function

    ''' <summary>
    ''' The filter in force as "&amp;fField=value" pairs for the list's links; with bReturnPage True
    ''' (links to a record's edit page) the list page the visitor is on as well.
    ''' </summary>
    Public Function Filter_QueryString(ByVal lngModuleID As Long, Optional ByVal bReturnPage As Boolean = False) As String
        Dim strQuery As String = ""
        For Each objField As KeyValuePair(Of String, String) In Filter_Values(lngModuleID)
            strQuery &= "&" & objField.Key & "=" & clsEncoding.UrlEncode(objField.Value)
        Next
        If bReturnPage AndAlso Val(Request("Page", True)) > 1 Then strQuery &= "&Page=" & Val(Request("Page", True))
        Return strQuery
    End Function

    ''' <summary>Hidden inputs carrying the filter in force through a list's own forms.</summary>
    Public Function Filter_Inputs(ByVal lngModuleID As Long) As String
        Dim S As New StringBlock
        For Each objField As KeyValuePair(Of String, String) In Filter_Values(lngModuleID)
            S.Send("<input type=""hidden"" name=""" & objField.Key & """ value=""" & clsEncoding.HTMLEncode(objField.Value) & """/>")
        Next
        Return S.HTMLsource
    End Function

    ''' <summary>
    ''' What a filtered list needs on its page: the frmApplyFilter form the filter panel fills and
    ''' submits (one hidden field per filter field), the filterDropdown box the panel opens in,
    ''' openFilter() to open it, and a note with a link to clear a filter in force.
    ''' </summary>
    Public Function Filter_Effect(ByVal lngModuleID As Long) As String
        Dim S As New StringBlock
        Dim objValues As List(Of KeyValuePair(Of String, String)) = Filter_Values(lngModuleID)
        S.Send("<form name=""frmApplyFilter"" id=""frmApplyFilter"" method=""post"" action=""" & clsEncoding.HTMLEncode(Filter_Module_Page(lngModuleID) & "&PortalID=" & intPortalID) & """ style=""margin:0"">")
        For Each strField As String In Split(Filter_Module_Array(lngModuleID), ",")
            S.Send("<input type=""hidden"" name=""" & strField & """ value=""" & clsEncoding.HTMLEncode(Request(strField, True)) & """/>")
        Next
        S.Send("</form>")
        S.Send("<div id=""filterDropdown"" style=""position:absolute""></div>")
        S.Send("<script type=""text/javascript"" language=""JavaScript"">")
        S.Send("function openFilter(){")
        S.Send("if (document.getElementById('filterDropdown').innerHTML==''){")
        S.Send("document.getElementById('filterDropdown').innerHTML='<iframe id=""filterframe"" width=""280"" height=""320"" name=""filterframe"" src=""/cwadmin/filter.aspx?ModuleID=" & lngModuleID & "&PortalID=" & intPortalID & """></iframe>';")
        S.Send("} else {document.getElementById('filterDropdown').innerHTML='';}")
        S.Send("}")
        S.Send("</script>")
        If objValues.Count > 0 Then
            S.Send("<p class=""filterMsg"">" & LangText("A filter is applied to this list.", True) & " <a href=""" & clsEncoding.HTMLEncode(Filter_Module_Page(lngModuleID) & "&PortalID=" & intPortalID) & """>" & LangText("Clear Filter", True) & "</a></p>")
        End If
        Return S.HTMLsource
    End Function

    '------------------------------------------------------------
    ' PRICING PLANS AND THE CART (ShopProducts of a module are its plans; a plan's ShortDesc
    ' holds <FEATURED>, <BOLDTITLE>, <HIGHLIGHT> Yes; PricingOptions keeps what a
    ' record has; cart lines are Invoices_Products of the session's open invoice)
    '------------------------------------------------------------
    ''' <summary>The amounts alone on one line, for the caller's own label: a price, a recurring price per cycle, or both.</summary>
    Public Function Pricing_Long_Price(ByVal dblPrice As Double, ByVal dblRecurringPrice As Double, ByVal objCycle As Object) As String
        Dim strPrice As String = IIf(dblPrice <> 0, Format_Currency(dblPrice), "")
        If dblRecurringPrice = 0 Then Return strPrice
        Dim strCycle As String = "/month"
        Select Case openNull(objCycle, False)
            Case "3m" : strCycle = "/3 months"
            Case "6m" : strCycle = "/6 months"
            Case "1y" : strCycle = "/year"
        End Select
        Return IIf(strPrice = "", "", strPrice & " + ") & LangText("~~" & Format_Currency(dblRecurringPrice) & "~~" & strCycle, True)
    End Function

    ''' <summary>A title in bold when the record's plan gives a bold title.</summary>
    Public Function Pricing_Bold_Title(ByVal objTitle As Object, ByVal bBold As Boolean) As Object
        If bBold Then Return "<b>" & openNull(objTitle, False) & "</b>"
        Return openNull(objTitle, False)
    End Function

    ''' <summary>
    ''' Select-list columns Featured, BoldTitle and Highlight of each record (strIDColumn) from PricingOptions;
    ''' with bZero True a record without options gives 0 rather than NULL.
    ''' </summary>
    Public Function Pricing_Select_Tables_SQL(ByVal strIDColumn As String, ByVal lngModuleID As Long, Optional ByVal bZero As Boolean = False) As String
        Dim strSQL As String = ""
        For Each strColumn As String In {"Featured", "BoldTitle", "Highlight"}
            Dim strSelect As String = "(SELECT TOP 1 " & strColumn & " FROM PricingOptions WHERE ModuleID='" & lngModuleID & "' AND UniqueID=" & strIDColumn & ")"
            strSQL &= IIf(strSQL = "", "", ",") & IIf(bZero, "ISNULL(" & strSelect & ",0)", strSelect) & " AS " & strColumn
        Next
        Return strSQL
    End Function

    ''' <summary>The module's active plans as a choice (PlanID) for the record's form; "" when it has none.</summary>
    Public Function Pricing_Show(ByVal lngModuleID As Long, ByVal strRecordID As String) As String
        Dim S As New StringBlock
        Dim objPlans As DataSet = cDBO.ExecuteSQL(1, "SELECT ProductID,ProductName,UnitPrice,RecurringPrice,RecurringCycle,Description FROM ShopProducts WHERE ModuleID='" & lngModuleID & "' AND Active='1' ORDER BY UnitPrice,ProductName")
        If objPlans Is Nothing Then Return ""
        If objPlans.Tables(0).Rows.Count > 0 Then
            S.Send("<label>" & LangText("Listing Options", True) & "</label><br/>")
            S.Send("<input type=""radio"" name=""PlanID"" value="""" checked=""checked""/> " & LangText("Standard Listing", True) & "<br/>")
            For Each objRow As DataRow In objPlans.Tables(0).Rows
                S.Send("<input type=""radio"" name=""PlanID"" value=""" & openNull(objRow("ProductID"), False) & """/> <b>" & openNull(objRow("ProductName"), False) & "</b> " &
                       Pricing_Long_Price(Format_Double(objRow("UnitPrice")), Format_Double(objRow("RecurringPrice")), objRow("RecurringCycle")) & "<br/>")
                If openNull(objRow("Description"), False) <> "" Then S.Send("<span class=""PlanDescription"">" & openNull(objRow("Description"), False) & "</span><br/>")
            Next
        End If
        objPlans.Dispose()
        Return S.HTMLsource
    End Function

    ''' <summary>
    ''' Puts the plan chosen on the record's form (PlanID) in the cart for the record; a free plan's
    ''' options apply at once, a paid plan's once its order is paid.
    ''' </summary>
    Public Sub Pricing_Add_To_Cart(ByVal lngModuleID As Long, ByVal strRecordID As String)
        If Request("PlanID", True) = "" Then Exit Sub
        Dim objPlan As DataSet = cDBO.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ProductID='" & FixWord(Request("PlanID", True)) & "' AND ModuleID='" & lngModuleID & "' AND Active='1'")
        If objPlan Is Nothing OrElse objPlan.Tables(0).Rows.Count = 0 Then Exit Sub
        Dim objRow As DataRow = objPlan.Tables(0).Rows(0)
        If Format_Double(objRow("UnitPrice")) = 0 And Format_Double(objRow("RecurringPrice")) = 0 Then
            Pricing_Apply(lngModuleID, strRecordID, openNull(objRow("ShortDesc"), False))
        Else
            Cart_Add_Line(openNull(objRow("ProductID"), False), lngModuleID, openNull(objRow("ProductName"), False), Format_Double(objRow("UnitPrice")), Format_Double(objRow("RecurringPrice")), openNull(objRow("RecurringCycle"), False), strRecordID)
        End If
        objPlan.Dispose()
    End Sub

    ''' <summary>Gives a record the options of a plan (its ShortDesc settings).</summary>
    Private Sub Pricing_Apply(ByVal lngModuleID As Long, ByVal strRecordID As String, ByVal strPlanXML As String)
        cDBO.ExecuteSQL(0, "DELETE FROM PricingOptions WHERE ModuleID='" & lngModuleID & "' AND UniqueID='" & FixWord(strRecordID) & "'")
        cDBO.ExecuteSQL(0, "INSERT INTO PricingOptions (ModuleID,UniqueID,Featured,BoldTitle,Highlight) VALUES('" & lngModuleID & "','" & FixWord(strRecordID) & "','" & IIf(UCase(ParseXML("FEATURED", strPlanXML)) = "YES", 1, 0) & "','" & IIf(UCase(ParseXML("BOLDTITLE", strPlanXML)) = "YES", 1, 0) & "','" & IIf(UCase(ParseXML("HIGHLIGHT", strPlanXML)) = "YES", 1, 0) & "')")
    End Sub

    ''' <summary>Adds a line to the session's open invoice (opened here when there is none).</summary>
    Private Sub Cart_Add_Line(ByVal strProductID As String, ByVal lngModuleID As Long, ByVal strName As String, ByVal dblPrice As Double, ByVal dblRecurringPrice As Double, ByVal strCycle As String, ByVal strLinkID As String)
        Dim objSession As SessionState.HttpSessionState = HttpContext.Current.Session
        Dim strInvoiceID As String = CStr(objSession("InvoiceID"))
        Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT InvoiceID FROM Invoices WHERE InvoiceID='" & FixWord(strInvoiceID) & "' AND OrderStatus='0'")
        If strInvoiceID = "" OrElse objData Is Nothing OrElse objData.Tables(0).Rows.Count = 0 Then
            strInvoiceID = GetIdentity()
            objSession("InvoiceID") = strInvoiceID
            cDBO.ExecuteSQL(0, "INSERT INTO Invoices (InvoiceID,UserID,OrderDate,OrderStatus,isRecurring,RecurringID,inCart,PortalID) VALUES('" & strInvoiceID & "','" & FixWord(Session_User_ID()) & "','" & Format_Date(Now(), 2, 0) & "','0','" & IIf(dblRecurringPrice > 0, 1, 0) & "','" & GetIdentity() & "','1','" & intPortalID & "')")
        ElseIf dblRecurringPrice > 0 Then
            cDBO.ExecuteSQL(0, "UPDATE Invoices SET isRecurring='1' WHERE InvoiceID='" & FixWord(strInvoiceID) & "'")
        End If
        cDBO.ExecuteSQL(0, "INSERT INTO Invoices_Products (InvoiceProductID,InvoiceID,ProductID,ModuleID,ProductName,UnitPrice,RecurringPrice,RecurringCycle,isRecurring,Handling,Quantity,LinkID,PortalID) VALUES('" & GetIdentity() & "','" & FixWord(strInvoiceID) & "','" & Val(strProductID) & "','" & lngModuleID & "','" & FixWord(strName) & "','" & dblPrice & "','" & dblRecurringPrice & "','" & FixWord(strCycle) & "','" & IIf(dblRecurringPrice > 0, 1, 0) & "','0','1','" & Val(strLinkID) & "','" & intPortalID & "')")
    End Sub

    ''' <summary>The address that puts a shop product or plan in the cart (addcart.aspx), for record strLinkID, coming back here.</summary>
    Public Function Add_Cart(ByVal objProductID As Object, ByVal lngModuleID As Long, Optional ByVal strLinkID As String = "") As String
        Return "addcart.aspx?ProductID=" & clsEncoding.UrlEncode(openNull(objProductID, False)) & "&ModuleID=" & lngModuleID & IIf(strLinkID <> "", "&LinkID=" & clsEncoding.UrlEncode(strLinkID), "") & "&ContinueURL=" & clsEncoding.UrlEncode(HttpContext.Current.Request.RawUrl)
    End Function

    ''' <summary>
    ''' The address that puts an item that is no shop product in the cart: name, quantity, price,
    ''' recurring price and cycle, module, the item's own id (AddProductId) and record (LinkID).
    ''' Handling is charged for shop products only, so dblHandling is not passed on.
    ''' </summary>
    Public Function Add_Cart_Item(ByVal objItem As Object, ByVal intQuantity As Integer, ByVal dblPrice As Double, ByVal dblHandling As Double, ByVal objRecurringPrice As Object, ByVal strCycle As String, ByVal lngModuleID As Long, Optional ByVal objProductID As Object = Nothing, Optional ByVal objLinkID As Object = Nothing) As String
        Return "addcart.aspx?Item=" & clsEncoding.UrlEncode(openNull(objItem, False)) & "&Quantity=" & intQuantity & "&Price=" & dblPrice.ToString(Globalization.CultureInfo.InvariantCulture) &
            "&RecurringPrice=" & Format_Double(objRecurringPrice).ToString(Globalization.CultureInfo.InvariantCulture) & "&RecurringCycle=" & clsEncoding.UrlEncode(strCycle) & "&ModuleID=" & lngModuleID &
            IIf(openNull(objProductID, False) <> "", "&AddProductId=" & clsEncoding.UrlEncode(openNull(objProductID, False)), "") & IIf(openNull(objLinkID, False) <> "", "&LinkID=" & clsEncoding.UrlEncode(openNull(objLinkID, False)), "") &
            "&ContinueURL=" & clsEncoding.UrlEncode(HttpContext.Current.Request.RawUrl)
    End Function

    '------------------------------------------------------------
    ' RATINGS (table Ratings: who rated which module item; Rating 1-5 for star ratings, 0 for
    ' a vote that is only counted once, such as a poll vote or a download)
    '------------------------------------------------------------
    ''' <summary>The current visitor's ratings of an item (by user, or by IP address when not logged in).</summary>
    Private Function Rating_Find(ByVal lngModuleID As Long, ByVal objUniqueID As Object, ByVal strRateUserID As String, ByVal bStars As Boolean) As Boolean
        Dim strUserID As String = Session_User_ID()
        Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT ModuleID FROM Ratings WHERE ModuleID='" & lngModuleID & "' AND UniqueID='" & FixWord(objUniqueID) & "' AND RateUserID='" & FixWord(strRateUserID) & "' AND Rating" & IIf(bStars, ">", "=") & "0 AND " &
            IIf(strUserID <> "", "UserID='" & FixWord(strUserID) & "'", "UserID='' AND IPAddress='" & FixWord(GetUserIP()) & "'"))
        Dim bFound As Boolean = objData IsNot Nothing AndAlso objData.Tables(0).Rows.Count > 0
        If objData IsNot Nothing Then objData.Dispose()
        Return bFound
    End Function

    Private Sub Rating_Insert(ByVal lngModuleID As Long, ByVal objUniqueID As Object, ByVal strRateUserID As String, ByVal intRating As Integer)
        cDBO.ExecuteSQL(0, "INSERT INTO Ratings (UserID,ModuleID,UniqueID,RateUserID,Rating,IPAddress,DatePosted) VALUES('" & FixWord(Session_User_ID()) & "','" & lngModuleID & "','" & FixWord(objUniqueID) & "','" & FixWord(strRateUserID) & "','" & intRating & "','" & FixWord(GetUserIP()) & "','" & Format_Date(Now(), 2, 0) & "')")
    End Sub

    ''' <summary>True when the visitor has already voted for the item (of user strRateUserID, when given); also the session's own mark.</summary>
    Public Function Check_Rating(ByVal lngModuleID As Long, ByVal objUniqueID As Object, Optional ByVal strRateUserID As String = "") As Boolean
        If HttpContext.Current.Session IsNot Nothing AndAlso CStr(HttpContext.Current.Session("RATE" & lngModuleID & openNull(objUniqueID, False) & strRateUserID)) = "Yes" Then Return True
        Return Rating_Find(lngModuleID, objUniqueID, strRateUserID, False)
    End Function

    ''' <summary>Records the visitor's vote for the item, so Check_Rating stops a second one.</summary>
    Public Sub Write_Rating(ByVal lngModuleID As Long, ByVal objUniqueID As Object, Optional ByVal strRateUserID As String = "")
        If Not Rating_Find(lngModuleID, objUniqueID, strRateUserID, False) Then Rating_Insert(lngModuleID, objUniqueID, strRateUserID, 0)
        If HttpContext.Current.Session IsNot Nothing Then HttpContext.Current.Session("RATE" & lngModuleID & openNull(objUniqueID, False) & strRateUserID) = "Yes"
    End Sub

    ''' <summary>True when the visitor has already given the item stars.</summary>
    Public Function Rating_Check(ByVal lngModuleID As Long, ByVal strUniqueID As String) As Boolean
        Return Rating_Find(lngModuleID, strUniqueID, "", True)
    End Function

    ''' <summary>Saves the stars posted as Rating (1 to 5) for the item, once per visitor.</summary>
    Public Sub Rating_Save(ByVal objModuleID As Object, ByVal strUniqueID As String)
        Dim intRating As Integer = CInt(Val(Request("Rating", True)))
        If intRating < 1 Or intRating > 5 Then Exit Sub
        If Rating_Check(CLng(Val(objModuleID)), strUniqueID) Then Exit Sub
        Rating_Insert(CLng(Val(objModuleID)), strUniqueID, "", intRating)
    End Sub

    ''' <summary>Five star images for a rating of 0 to 5 (rounded), linked to strLink when given.</summary>
    Public Function GetRateStars(ByVal objRating As Object, Optional ByVal strLink As String = "") As String
        Dim intStars As Integer = CInt(Math.Round(Val(openNull(objRating, False)), MidpointRounding.AwayFromZero))
        Dim strStars As String = ""
        For i As Integer = 1 To 5
            strStars &= "<img src=""" & GetDirValue("ImageDir", True) & "admin/" & IIf(i <= intStars, "star1.gif", "star2.gif") & """ alt=""Star"" border=""0""/>"
        Next
        If strLink <> "" Then strStars = "<a href=""" & strLink & """>" & strStars & "</a>"
        Return strStars
    End Function

    ''' <summary>The average stars an item has been given, and how many ratings.</summary>
    Public Function Rating_Stars(ByVal objModuleID As Object, ByVal objUniqueID As Object) As String
        Dim dblAverage As Double = 0
        Dim lngCount As Long = 0
        Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT Rating FROM Ratings WHERE ModuleID='" & Val(objModuleID) & "' AND UniqueID='" & FixWord(objUniqueID) & "' AND Rating>0")
        If objData IsNot Nothing Then
            For Each objRow As DataRow In objData.Tables(0).Rows
                dblAverage += Val(openNull(objRow("Rating"), False))
            Next
            lngCount = objData.Tables(0).Rows.Count
            objData.Dispose()
        End If
        If lngCount > 0 Then dblAverage /= lngCount
        Return GetRateStars(dblAverage) & " (" & LangText("~~" & lngCount & "~~ ratings", True) & ")"
    End Function

    Private Function Rating_Options() As String
        Dim strOptions As String = ""
        For i As Integer = 5 To 1 Step -1
            strOptions &= "<option value=""" & i & """>" & LangText(IIf(i = 1, "1 Star", "~~" & i & "~~ Stars"), True) & "</option>"
        Next
        Return strOptions
    End Function

    ''' <summary>A 1 to 5 stars list posted as Rating (or as strName, which is also its id).</summary>
    Public Function Rating_Dropdown(Optional ByVal strName As String = "") As String
        If strName = "" Then strName = "Rating"
        Return "<select name=""" & strName & """ id=""" & strName & """ class=""Dropdown"">" & Rating_Options() & "</select>"
    End Function

    ''' <summary>A stars list (posted as Rating) that runs strOnChange when a rating is picked; strNumber tells the lists of a page apart.</summary>
    Public Function Rating_Stars_Dropdown(ByVal strOnChange As String, ByVal strNumber As String) As String
        Return "<select name=""Rating"" id=""Rating" & strNumber & """ class=""Dropdown"" onchange=""" & strOnChange & """><option value="""">" & LangText("Rate It", True) & "</option>" & Rating_Options() & "</select>"
    End Function

    ''' <summary>A bar per star count (5 to 1) with how many ratings gave it.</summary>
    Public Function Rating_Graph(ByVal lngModuleID As Long, ByVal strUniqueID As String) As String
        Dim S As New StringBlock
        Dim lngCounts(5) As Long
        Dim lngTotal As Long = 0
        Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT Rating FROM Ratings WHERE ModuleID='" & lngModuleID & "' AND UniqueID='" & FixWord(strUniqueID) & "' AND Rating>0")
        If objData IsNot Nothing Then
            For Each objRow As DataRow In objData.Tables(0).Rows
                Dim intRating As Integer = CInt(Val(openNull(objRow("Rating"), False)))
                If intRating >= 1 And intRating <= 5 Then lngCounts(intRating) += 1 : lngTotal += 1
            Next
            objData.Dispose()
        End If
        S.Send("<table class=""RatingGraph"" align=""center"">")
        For i As Integer = 5 To 1 Step -1
            Dim intWidth As Integer = If(lngTotal = 0, 0, CInt(lngCounts(i) * 100 / lngTotal))
            S.Send("<tr><td>" & GetRateStars(i) & "</td><td width=""110""><div style=""background-color:#f0a000;height:10px;width:" & intWidth & "px""></div></td><td>" & lngCounts(i) & "</td></tr>")
        Next
        S.Send("</table>")
        Return S.HTMLsource
    End Function

    '------------------------------------------------------------
    ' ACTIVITY LOG (table Activities, listed by clsActivities)
    '------------------------------------------------------------
    Private Shared ReadOnly ActivityTypes() As String = {"ADDALBUM", "ADDARTICLE", "ADDAUCTION", "ADDBLOG", "ADDBUSINESS", "ADDCAUCTION", "ADDCLASSAD", "ADDCOMMENT", "ADDCOMPANY", "ADDCOUPON", "ADDEVENT", "ADDFILE", "ADDGALLERY", "ADDGROUPLIST", "ADDLINK", "ADDMATCHPROFILE", "ADDPOSITION", "ADDPROFILE", "ADDPROPERTY", "ADDRESUME", "ADDSITE", "ADDTOPIC", "ADDUSERGROUP", "ADDUSERREVIEW", "ADDVOUCHER", "AFFILIATEREFERRAL", "BANNEDIP", "BIDAUCTION", "BUYCLASSAD", "CHANGECLASS", "DOWNLOADFILE", "EDITALBUM", "EDITARTICLE", "EDITAUCTION", "EDITBLOG", "EDITBUSINESS", "EDITCAUCTION", "EDITCLASSAD", "EDITCOMPANY", "EDITCOUPON", "EDITEVENT", "EDITFILE", "EDITGROUPLIST", "EDITLINK", "EDITPOSITION", "EDITPROFILE", "EDITPROPERTY", "EDITTOPIC", "EDITUSER", "EDITVOUCHER", "LOGIN", "PASSWORD", "PAYMENT", "POSTCARDSENT", "RATEHOTORNOT", "REFERAFRIEND", "REPLYTOPIC", "SENDMESSAGE", "SIGNGUESTBOOK", "SIGNUP", "SUBMITFORM", "VIEWARTICLE", "VIEWAUCTION", "VIEWBLOG", "VIEWBUSINESS", "VIEWCLASSAD", "VIEWEVENT", "VIEWLINK", "VIEWPROPERTY", "VIEWUSERPAGE", "VOTEPOLL"}

    ''' <summary>Logs an activity of a user (the visitor when none is given) from an IP address (the visitor's when none is given).</summary>
    Public Sub Activity_Write(ByVal strActType As String, ByVal strDescription As String, ByVal lngModuleID As Long, Optional ByVal strUniqueID As String = "", Optional ByVal objUserID As Object = Nothing, Optional ByVal strIPAddress As String = "")
        Dim strUserID As String = openNull(objUserID, False)
        If strUserID = "" Then strUserID = Session_User_ID()
        If strIPAddress = "" Then strIPAddress = GetUserIP()
        cDBO.ExecuteSQL(0, "INSERT INTO Activities (ActivityID,UserID,ActType,DatePosted,ModuleID,Description,IPAddress,UniqueID) VALUES('" & GetIdentity() & "','" & FixWord(strUserID) & "','" & FixWord(strActType) & "','" & Format_Date(Now(), 2, 0) & "','" & lngModuleID & "','" & FixWord(strDescription) & "','" & FixWord(strIPAddress) & "','" & Val(strUniqueID) & "')")
    End Sub

    ''' <summary>An activity's text with [[Username]] and [[UserID]] filled in for its user.</summary>
    Public Function Activity_Replace(ByVal strDescription As String, ByVal strUserID As String) As String
        Dim strUsername As String = ""
        Dim objData As DataSet = cDBO.ExecuteSQL(1, "SELECT Username FROM Members WHERE UserID='" & FixWord(strUserID) & "'")
        If objData IsNot Nothing AndAlso objData.Tables(0).Rows.Count > 0 Then strUsername = openNull(objData.Tables(0).Rows(0)("Username"), False)
        If objData IsNot Nothing Then objData.Dispose()
        If strUsername = "" Then strUsername = LangText("Guest", True)
        Return Replace(Replace(strDescription, "[[Username]]", clsEncoding.HTMLEncode(strUsername), , , CompareMethod.Text), "[[UserID]]", clsEncoding.HTMLEncode(strUserID), , , CompareMethod.Text)
    End Function

    ''' <summary>The activity types as a list posted as ActType.</summary>
    Public Function Activity_Dropdown(ByVal strSelected As String) As String
        Dim strHTML As String = "<select name=""ActType"" id=""ActType"" class=""Dropdown"">"
        For Each strType As String In ActivityTypes
            strHTML &= "<option value=""" & strType & """" & IIf(strType = strSelected, " selected=""selected""", "") & ">" & strType & "</option>"
        Next
        Return strHTML & "</select>"
    End Function

    ''' <summary>The activity types as a multiple choice (SelActType, gathered by the form's script); strSelected is a |a|b| list.</summary>
    Public Function Activity_List_Selection(ByVal strSelected As String, ByVal strFormName As String) As String
        Dim strHTML As String = "<label>" & LangText("Activity Type", True) & "</label><br/><select name=""SelActType"" id=""SelActType"" multiple=""multiple"" size=""6"" class=""Dropdown"" style=""width:200px"">"
        For Each strType As String In ActivityTypes
            strHTML &= "<option value=""" & strType & """" & IIf(InStr(strSelected, "|" & strType & "|") > 0, " selected=""selected""", "") & ">" & strType & "</option>"
        Next
        Return strHTML & "</select>"
    End Function

    '------------------------------------------------------------
    ' E-MAIL (through the SMTP server of web.config: MailServerIP as host[:port], and
    ' MailServerUser/MailServerPass when it wants a login)
    '------------------------------------------------------------
    ''' <summary>Sends an HTML message; strAttachment is the path of a file to attach.</summary>
    Public Sub Send_Email(ByVal objTo As Object, ByVal strFrom As String, ByVal strReplyTo As String, ByVal strSubject As String, ByVal strBody As String, Optional ByVal strAttachment As String = "")
        Dim strServer As String = System.Configuration.ConfigurationManager.AppSettings("MailServerIP")
        Dim strUser As String = System.Configuration.ConfigurationManager.AppSettings("MailServerUser")
        Dim intPort As Integer = 25
        If InStr(strServer, ":") > 0 Then
            intPort = CInt(Val(Mid(strServer, InStr(strServer, ":") + 1)))
            strServer = Left(strServer, InStr(strServer, ":") - 1)
        End If
        ' A message without a recipient (a member or setting without an address) is not sent.
        If Trim(openNull(objTo, False)) = "" Then Exit Sub
        If strFrom = "" Then strFrom = Setup(991, "AdminEmailAddress")
        Using objMessage As New MailMessage(strFrom, Replace(openNull(objTo, False), ";", ","), strSubject, strBody)
            objMessage.IsBodyHtml = True
            If strReplyTo <> "" Then objMessage.ReplyToList.Add(strReplyTo)
            If strAttachment <> "" AndAlso File.Exists(strAttachment) Then objMessage.Attachments.Add(New Attachment(strAttachment))
            Dim objClient As New SmtpClient(strServer, intPort)
            If strUser <> "" Then objClient.Credentials = New System.Net.NetworkCredential(strUser, System.Configuration.ConfigurationManager.AppSettings("MailServerPass"))
            objClient.Send(objMessage)
        End Using
    End Sub

End Class
