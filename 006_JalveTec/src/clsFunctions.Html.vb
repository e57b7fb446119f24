''' <summary>
''' HTML builders every module page is drawn with: tables (class Table, title row TableTitle, header
''' cells TableHeader, body rows TableBody1/TableBody2 alternating, TableBodyHighlight), forms and
''' fieldsets (divFieldset, clsForm, fieldsetButton, requiredIcon), inputs (Textbox, Dropdown),
''' paging (PageList) and images. The skins' stylesheets style these class names.
''' </summary>
Partial Public Class clsFunctions

#Region " Helpers"

    Private Function Html_Attr(ByVal strName As String, ByVal objValue As Object) As String
        Dim strValue As String = openNull(objValue, False)
        If strValue = "" Then Return ""
        Return " " & strName & "=""" & HttpUtility.HtmlAttributeEncode(strValue) & """"
    End Function

    ' Sizes given as bare numbers are pixels; "100%" or "20em" stay as written.
    Private Function Html_Size(ByVal objValue As Object) As String
        Dim strValue As String = Trim(openNull(objValue, False))
        If strValue <> "" AndAlso IsNumeric(strValue) Then strValue &= "px"
        Return strValue
    End Function

    Private Function Html_Bool(ByVal objValue As Object, ByVal bDefault As Boolean) As Boolean
        If objValue Is Nothing OrElse IsDBNull(objValue) Then Return bDefault
        If TypeOf objValue Is Boolean Then Return CBool(objValue)
        Select Case LCase(Trim(CStr(objValue)))
            Case "" : Return bDefault
            Case "1", "true", "yes", "-1", "enabled" : Return True
            Case Else : Return False
        End Select
    End Function

    ' Callers pass "checked", " checked=""checked""", True, or any attribute text of their own.
    Private Function Html_Checked(ByVal objValue As Object) As String
        If objValue Is Nothing OrElse IsDBNull(objValue) Then Return ""
        If TypeOf objValue Is Boolean Then Return IIf(CBool(objValue), " checked=""checked""", "")
        Dim strValue As String = Trim(CStr(objValue))
        Select Case LCase(strValue)
            Case "" : Return ""
            Case "checked", "true", "1" : Return " checked=""checked"""
            Case Else : Return " " & strValue
        End Select
    End Function

    Private Function Html_Option(ByVal strValue As String, ByVal strText As String, ByVal bSelected As Boolean) As String
        Return "<option value=""" & HttpUtility.HtmlAttributeEncode(strValue) & """" & IIf(bSelected, " selected=""selected""", "") & ">" & strText & "</option>"
    End Function

#End Region

#Region " Output"

    ''' <summary>Writes text straight to the response (XML feeds and charts), as 001's clsComponent does.</summary>
    Public Sub send(ByVal strText As String)
        Dim objComponent As New Global.ElnoVik.JalveTec.clsComponent
        objComponent.send(strText)
    End Sub

#End Region

#Region " Tables"

    Public Function startTable(Optional ByVal lngModuleID As Long = 0) As String
        Return "<table class=""Table" & IIf(lngModuleID > 0, " Module" & lngModuleID, "") & """ width=""100%"" border=""0"" cellspacing=""1"" cellpadding=""3"">"
    End Function

    Public Function startTable2(ByVal lngModuleID As Object, ByVal strClass As String, ByVal strWidth As String, ByVal strAlign As String, Optional ByVal strHeight As String = "", Optional ByVal strAttributes As String = "", Optional ByVal strID As String = "", Optional ByVal strName As String = "") As String
        Return "<table" & Html_Attr("class", strClass) & Html_Attr("width", strWidth) & Html_Attr("height", strHeight) & Html_Attr("align", strAlign) & Html_Attr("id", strID) & Html_Attr("name", strName) & " border=""0"" cellspacing=""1"" cellpadding=""3""" & strAttributes & ">"
    End Function

    Public Function endTable() As String
        Return "</table>"
    End Function

    ''' <summary>A row; a row number above 0 gives it the alternating body class.</summary>
    Public Function startRow(Optional ByVal lngRow As Long = 0, Optional ByVal strID As String = "", Optional ByVal strAttributes As String = "") As String
        Return "<tr" & IIf(lngRow > 0, Html_Attr("class", IIf(OffSetRows(lngRow), "TableBody1", "TableBody2")), "") & Html_Attr("id", strID) & strAttributes & ">"
    End Function

    Public Function endRow() As String
        Return "</tr>"
    End Function

    ''' <summary>
    ''' One cell. bHeader omitted: row 0 is the header row. Header text is translated. A link makes
    ''' the whole cell clickable; bStyled False leaves body cells without the row class.
    ''' </summary>
    Public Function drawColumn(ByVal intColumn As Integer, Optional ByVal lngRow As Long = 0, Optional ByVal objContent As Object = Nothing, Optional ByVal bHeader As Object = Nothing, Optional ByVal strAfter As String = "", Optional ByVal intColSpan As Integer = 0, Optional ByVal strLink As String = "", Optional ByVal strClick As String = "", Optional ByVal strWidth As String = "", Optional ByVal strAlign As String = "", Optional ByVal bStyled As Boolean = True, Optional ByVal strClass As String = "", Optional ByVal strHeight As String = "", Optional ByVal strAttributes As String = "", Optional ByVal strID As String = "") As String
        Dim isHeader As Boolean = Html_Bool(bHeader, lngRow = 0)
        Dim strContent As String = openNull(objContent, False)
        Dim strURL As String = IIf(strLink <> "", strLink, strClick)

        If strClass = "" Then
            If isHeader Then
                strClass = "TableHeader"
            ElseIf bStyled Then
                strClass = IIf(OffSetRows(lngRow), "TableBody1", "TableBody2")
            End If
        End If
        If isHeader Then strContent = LangText(strContent, True)

        Return "<td" & Html_Attr("class", strClass) & Html_Attr("id", strID) & Html_Attr("width", strWidth) & Html_Attr("height", strHeight) & Html_Attr("align", strAlign) & _
            IIf(intColSpan > 1, " colspan=""" & intColSpan & """", "") & _
            IIf(strURL <> "", Html_Attr("onclick", "document.location.href='" & HttpUtility.JavaScriptStringEncode(strURL) & "';") & " style=""cursor:pointer""", "") & _
            strAttributes & ">" & strContent & strAfter & "</td>"
    End Function

    ''' <summary>A header cell whose link sorts the list by strField: [[OrderBy]] in strURL takes the order, reversed when the list is already in it.</summary>
    Public Function drawSortColumn(ByVal intColumn As Integer, ByVal lngRow As Integer, ByVal strTitle As String, ByVal strURL As String, ByVal strField As String) As String
        Dim strCurrent As String = Request("OrderBy", True)
        Dim strOrder As String = strField
        Dim strArrow As String = ""

        If strCurrent = strField Or strCurrent = strField & " ASC" Then
            strOrder = strField & " DESC"
            strArrow = " &#9650;"
        ElseIf strCurrent = strField & " DESC" Then
            strArrow = " &#9660;"
        End If
        Return drawColumn(intColumn, lngRow, insHref(Replace(strURL, "[[OrderBy]]", clsEncoding.UrlEncode(strOrder)), LangText(strTitle, True), "", False, "TableHeaderLink") & strArrow, False, "", 0, "", "", "", "", True, "TableHeader")
    End Function

    ''' <summary>The title row of a table; an RSS address puts the feed icon beside the title.</summary>
    Public Function drawTitleBar(ByVal strTitle As String, Optional ByVal objColSpan As Object = Nothing, Optional ByVal strRSS As String = "", Optional ByVal bTranslate As Boolean = True, Optional ByVal strClass As String = "", Optional ByVal bBold As Boolean = True) As String
        Dim intColSpan As Integer = CInt(Val(openNull(objColSpan, False)))
        Dim strText As String = IIf(bTranslate, LangText(strTitle, True), strTitle)

        Return "<tr class=""" & IIf(strClass <> "", strClass, "TableTitle") & """><td width=""100%""" & IIf(intColSpan > 1, " colspan=""" & intColSpan & """", "") & ">" & _
            IIf(strRSS <> "", GetRSSImage(strRSS), "") & IIf(bBold, "<b>" & strText & "</b>", strText) & "</td></tr>"
    End Function

    Public Function drawHeading(ByVal objText As Object, Optional ByVal bTranslate As Boolean = True) As String
        Return "<div class=""SectionTitle"">" & IIf(bTranslate, LangText(openNull(objText, False), True), openNull(objText, False)) & "</div>"
    End Function

    ''' <summary>
    ''' The bar above an admin list: a drop-down of actions (texts and values) under the name
    ''' strField and a Go button that submits form strForm; bFilter adds the Filter button.
    ''' </summary>
    Public Function drawFilterTable(ByVal arrTexts As ArrayList, ByVal arrValues As ArrayList, ByVal strForm As String, Optional ByVal bFilter As Boolean = False, Optional ByVal strField As String = "DoAction") As String
        Dim sb As New StringBlock
        Dim i As Integer

        If strField = "" Then strField = "DoAction"
        sb.Send("<table class=""FilterTable"" width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""2""><tr>")
        sb.Send("<td align=""left"">" & IIf(bFilter, InsButton("Filter", "javascript:try{openFilter();}catch(e){}"), "&nbsp;") & "</td>")
        sb.Send("<td align=""right"">" & LangText("With selected:", True) & " <select name=""" & strField & """ id=""" & strField & """ class=""Dropdown"">")
        sb.Send(Html_Option("", LangText("Choose One...", True), True))
        For i = 0 To arrTexts.Count - 1
            sb.Send(Html_Option(openNull(arrValues(i), False), LangText(openNull(arrTexts(i), False), True), False))
        Next
        sb.Send("</select> " & InsButton("Go", "javascript:if(document." & strForm & "." & strField & ".value != ''){document." & strForm & ".submit();}") & "</td>")
        sb.Send("</tr></table>")
        Return sb.HTMLsource
    End Function

#End Region

#Region " Forms"

    Public Function startForm(ByVal strAction As String, ByVal strName As String, Optional ByVal strMethod As String = "post", Optional ByVal bUpload As Boolean = False, Optional ByVal strTarget As String = "", Optional ByVal strAttributes As String = "") As String
        Return "<form action=""" & HttpUtility.HtmlAttributeEncode(strAction) & """ name=""" & strName & """ id=""" & strName & """ method=""" & IIf(strMethod <> "", LCase(strMethod), "post") & """" & _
            IIf(bUpload, " enctype=""multipart/form-data""", "") & Html_Attr("target", strTarget) & " style=""margin:0px;""" & strAttributes & ">"
    End Function

    Public Function endForm() As String
        Return "</form>"
    End Function

    ''' <summary>
    ''' Opens a form named "frm" &amp; strName and its fieldset with the title as legend (the
    ''' skin's icon for strName beside it when bIcon). Submitting runs the form's check
    ''' (Verify, or strVerify) first, as Verify_Form writes it. endFieldset closes both.
    ''' </summary>
    Public Function startFieldset(ByVal strAction As String, ByVal strTitle As String, ByVal strName As String, Optional ByVal bTranslate As Boolean = True, Optional ByVal bUpload As Boolean = False, Optional ByVal strTarget As String = "", Optional ByVal bIcon As Object = True, Optional ByVal strVerify As String = "") As String
        Dim sb As New StringBlock
        If strVerify = "" Then strVerify = "Verify()"
        sb.Send("<div class=""divFieldset"">")
        sb.Send("<form action=""" & HttpUtility.HtmlAttributeEncode(strAction) & """ name=""frm" & strName & """ id=""id" & strName & """ method=""post""" & _
            IIf(bUpload, " enctype=""multipart/form-data""", "") & Html_Attr("target", strTarget) & " style=""margin:0px;"" class=""clsForm""" & _
            " onsubmit=""try{" & strVerify & ";return false;}catch(e){return true;}"">")
        sb.Send("<fieldset id=""fs" & strName & """>")
        sb.Send("<legend id=""lg" & strName & """>" & IIf(Html_Bool(bIcon, True), "<img src=""/skins/public/icons/" & strName & ".png"" alt="""" align=""left"" class=""LegendImage"" border=""0""/>", "") & _
            IIf(bTranslate, LangText(strTitle, True), strTitle) & "</legend>")
        Return sb.HTMLsource
    End Function

    Public Function endFieldset() As String
        Return "</fieldset>" & vbNewLine & "</form>" & vbNewLine & "</div>"
    End Function

    ''' <summary>The buttons under a fieldset: Cancel (back) when bCancel, then the button that runs strLink.</summary>
    Public Function FieldsetButtons(ByVal strLink As String, Optional ByVal bCancel As Boolean = True, Optional ByVal strLabel As String = "Save") As String
        If strLabel = "" Then strLabel = "Save"
        Return "<br/><div class=""fieldsetButton"">" & IIf(bCancel, InsButton("Cancel", "javascript:history.back(1)") & " ", "") & InsButton(strLabel, strLink) & "</div>"
    End Function

    Public Function makeLabel(ByVal objText As Object, Optional ByVal objRequired As Object = Nothing, Optional ByVal objTranslate As Object = Nothing, Optional ByVal objBold As Object = Nothing, Optional ByVal objBreak As Object = Nothing, Optional ByVal strClass As String = "", Optional ByVal strFor As String = "", Optional ByVal strHelp As String = "") As String
        Dim strText As String = openNull(objText, False)
        If Html_Bool(objTranslate, True) Then strText = LangText(strText, True)
        If Html_Bool(objBold, False) Then strText = "<b>" & strText & "</b>"
        Return "<label class=""" & IIf(strClass <> "", strClass, "formLabel") & """" & Html_Attr("for", strFor) & Html_Attr("title", IIf(strHelp <> "", LangText(strHelp, True), "")) & ">" & _
            IIf(Html_Bool(objRequired, False), "<span class=""requiredIcon"">*</span>", "") & strText & "</label>" & IIf(Html_Bool(objBreak, False), "<br/>", "")
    End Function

    ''' <summary>A hidden field; its id is strID or, as the text boxes', its name (the pages' scripts find it by that).</summary>
    Public Function insHidden(ByVal objName As Object, Optional ByVal objValue As Object = Nothing, Optional ByVal strID As String = "") As String
        Return "<input type=""hidden"" name=""" & openNull(objName, False) & """ value=""" & HttpUtility.HtmlAttributeEncode(openNull(objValue, False)) & """" & Html_Attr("id", IIf(strID <> "", strID, openNull(objName, False))) & "/>"
    End Function

    Public Function insTextbox(ByVal objName As Object, ByVal objWidth As Object, ByVal objMaxLength As Object, Optional ByVal objValue As Object = Nothing, Optional ByVal strClass As String = "", Optional ByVal strChange As String = "", Optional ByVal strStyle As String = "", Optional ByVal strKeyUp As String = "", Optional ByVal strAttributes As String = "", Optional ByVal strID As String = "") As String
        Return "<input type=""text"" name=""" & openNull(objName, False) & """ id=""" & IIf(strID <> "", strID, openNull(objName, False)) & """ value=""" & HttpUtility.HtmlAttributeEncode(openNull(objValue, False)) & """" & _
            Html_Attr("maxlength", objMaxLength) & " class=""" & IIf(strClass <> "", strClass, "Textbox") & """ style=""width:" & Html_Size(objWidth) & ";" & strStyle & """" & _
            Html_Attr("onchange", strChange) & Html_Attr("onkeyup", strKeyUp) & IIf(strAttributes <> "", " " & Trim(strAttributes), "") & "/>"
    End Function

    Public Function insPassword(ByVal strName As String, ByVal strWidth As String, ByVal strMaxLength As String, Optional ByVal strValue As String = "", Optional ByVal strClass As String = "", Optional ByVal strAttributes As String = "") As String
        Return "<input type=""password"" name=""" & strName & """ id=""" & strName & """ value=""" & HttpUtility.HtmlAttributeEncode(strValue) & """" & Html_Attr("maxlength", strMaxLength) & _
            " class=""" & IIf(strClass <> "", strClass, "Textbox") & """ style=""width:" & Html_Size(strWidth) & ";""" & strAttributes & "/>"
    End Function

    Public Function insTextarea(ByVal strName As String, ByVal objWidth As Object, ByVal objHeight As Object, Optional ByVal objValue As Object = Nothing, Optional ByVal strChange As String = "") As String
        Return "<textarea name=""" & strName & """ id=""" & strName & """ class=""Textbox"" rows=""4"" cols=""40"" style=""width:" & Html_Size(objWidth) & ";height:" & Html_Size(objHeight) & ";""" & _
            Html_Attr("onchange", strChange) & ">" & HttpUtility.HtmlEncode(openNull(objValue, False)) & "</textarea>"
    End Function

    ''' <summary>
    ''' The rich-text editor: a textarea that posts the HTML (and works without script) plus the
    ''' call that turns it into the editor (loadWYSIWYG in the skin's scripts) with the toolbar set
    ''' strToolbar, the asset manager page for images, the editor's number on the page and options.
    ''' </summary>
    Public Function insWYSIWYG(ByVal strName As String, ByVal objWidth As Object, ByVal objHeight As Object, Optional ByVal strToolbar As String = "", Optional ByVal strValue As String = "", Optional ByVal bAdmin As Boolean = False, Optional ByVal strAssets As String = "", Optional ByVal objEditor As Object = Nothing, Optional ByVal bFullPage As Boolean = False, Optional ByVal bSource As Boolean = False, Optional ByVal objPayPal As Object = Nothing) As String
        Dim strEditor As String = IIf(openNull(objEditor, False) <> "", openNull(objEditor, False), "1")
        Return "<textarea name=""" & strName & """ id=""" & strName & """ class=""WYSIWYG"" rows=""10"" cols=""60"" style=""width:" & Html_Size(objWidth) & ";height:" & Html_Size(objHeight) & ";"">" & _
            HttpUtility.HtmlEncode(strValue) & "</textarea>" & vbNewLine & _
            "<script type=""text/javascript"" language=""JavaScript"">try{loadWYSIWYG('" & HttpUtility.JavaScriptStringEncode(strName) & "','" & HttpUtility.JavaScriptStringEncode(strToolbar) & "','" & _
            HttpUtility.JavaScriptStringEncode("/cwadmin/assetmanager.aspx" & strAssets) & "','" & HttpUtility.JavaScriptStringEncode(strEditor) & "'," & _
            LCase(CStr(bAdmin)) & "," & LCase(CStr(bFullPage)) & "," & LCase(CStr(bSource)) & "," & LCase(CStr(Html_Bool(objPayPal, False))) & ");}catch(e){}</script>"
    End Function

    Public Function insCheckbox(ByVal objName As Object, ByVal objValue As Object, Optional ByVal objChecked As Object = Nothing, Optional ByVal strID As String = "", Optional ByVal strAttributes As String = "") As String
        Return "<input type=""checkbox"" name=""" & openNull(objName, False) & """ value=""" & HttpUtility.HtmlAttributeEncode(openNull(objValue, False)) & """" & Html_Attr("id", strID) & _
            Html_Checked(objChecked) & IIf(Trim(strAttributes) <> "", " " & Trim(strAttributes), "") & "/>"
    End Function

    Public Function insRadio(ByVal objName As Object, ByVal objValue As Object, Optional ByVal objChecked As Object = Nothing, Optional ByVal strAttributes As String = "") As String
        Return "<input type=""radio"" name=""" & openNull(objName, False) & """ value=""" & HttpUtility.HtmlAttributeEncode(openNull(objValue, False)) & """" & _
            Html_Checked(objChecked) & IIf(Trim(strAttributes) <> "", " " & Trim(strAttributes), "") & "/>"
    End Function

    ''' <summary>A Yes/No drop-down posting "Yes" or "No".</summary>
    Public Function insSelect_YN(ByVal strName As String, ByVal objYes As Object) As String
        Dim bYes As Boolean = Html_Bool(objYes, False)
        Return "<select name=""" & strName & """ id=""" & strName & """ class=""Dropdown"">" & Html_Option("Yes", LangText("Yes", True), bYes) & Html_Option("No", LangText("No", True), Not bYes) & "</select>"
    End Function

    ''' <summary>Birth date drop-downs BirthMonth, BirthDay, BirthYear, in the site's date order, set to strDate.</summary>
    Public Function insAgeSelect(ByVal strDate As String, ByVal intModuleID As Integer) As String
        Dim dtDate As Date = Date.MinValue
        Dim strMonth As String = "", strDay As String = "", strYear As String = ""
        Dim i As Integer

        If IsDate(strDate) Then dtDate = CDate(strDate)
        strMonth = "<select name=""BirthMonth"" id=""BirthMonth"" class=""Dropdown"">"
        For i = 1 To 12
            strMonth &= Html_Option(CStr(i), LangText(MonthName(i, False), True), dtDate <> Date.MinValue AndAlso dtDate.Month = i)
        Next
        strMonth &= "</select>"
        strDay = "<select name=""BirthDay"" id=""BirthDay"" class=""Dropdown"">"
        For i = 1 To 31
            strDay &= Html_Option(CStr(i), CStr(i), dtDate <> Date.MinValue AndAlso dtDate.Day = i)
        Next
        strDay &= "</select>"
        strYear = "<select name=""BirthYear"" id=""BirthYear"" class=""Dropdown"">"
        For i = Year(Today) To 1900 Step -1
            strYear &= Html_Option(CStr(i), CStr(i), dtDate <> Date.MinValue AndAlso dtDate.Year = i)
        Next
        strYear &= "</select>"
        Return IIf(isUSDate, strMonth & " " & strDay, strDay & " " & strMonth) & " " & strYear
    End Function

    ''' <summary>The position drop-down of a sortable list: choosing a place calls strURL with DoAction=strAction and NewWeight.</summary>
    Public Function insWeight(ByVal intTotal As Integer, ByVal intCurrent As Integer, ByVal strURL As String, ByVal strAction As String) As String
        Dim strHTML As String = "<select name=""NewWeight"" class=""Dropdown"" onchange=""" & HttpUtility.HtmlAttributeEncode("document.location.href='" & HttpUtility.JavaScriptStringEncode(strURL & "DoAction=" & strAction & "&NewWeight=") & "'+this.value;") & """>"
        Dim i As Integer
        For i = 1 To Math.Max(intTotal, intCurrent)
            strHTML &= Html_Option(CStr(i), CStr(i), i = intCurrent)
        Next
        Return strHTML & "</select>"
    End Function

    Public Function insFileUpload(ByVal strWidth As String, ByVal strName As String) As String
        Return "<input type=""file"" name=""" & strName & """ id=""" & strName & """ class=""Textbox"" style=""width:" & Html_Size(strWidth) & ";""/>"
    End Function

    Public Function insStateList(ByVal objSelected As Object, ByVal objCountry As Object, Optional ByVal strWidth As String = "") As String
        Dim objComponent As New Global.ElnoVik.JalveTec.clsComponent
        Return objComponent.insStateList(openNull(objSelected, False), openNull(objCountry, False), strWidth)
    End Function

    ''' <summary>The StateBox script and its region lists (the installer's) that the country lists' onchange calls.</summary>
    Public Function CountryJavaScript() As String
        Dim objComponent As New Global.ElnoVik.JalveTec.clsComponent
        Return objComponent.CountryJavaScript()
    End Function

    Public Function insCountryList(ByVal objSelected As Object, ByVal strForm As String, ByVal strWidth As String, Optional ByVal strField As String = "Country") As String
        Dim objComponent As New Global.ElnoVik.JalveTec.clsComponent
        Return objComponent.insCountryList(openNull(objSelected, False), strForm, strWidth, strField)
    End Function

    ''' <summary>
    ''' The portal drop-down: the main site (0) and the portals, active ones only unless bAll;
    ''' bEveryPortal adds the choice "All".
    ''' </summary>
    Public Function insPortalSelect(ByVal objSelected As Object, Optional ByVal strName As String = "", Optional ByVal bAll As Boolean = False, Optional ByVal bEveryPortal As Boolean = False) As String
        Dim control As New clsDBOpen
        Dim rsPortals As DataSet
        Dim strSelected As String = openNull(objSelected, False)
        Dim sb As New StringBlock

        If strName = "" Then strName = "PortalID"
        sb.Send("<select name=""" & strName & """ id=""" & strName & """ class=""Dropdown"">")
        If bEveryPortal Then sb.Send(Html_Option("All", LangText("All Portals", True), strSelected = "All"))
        sb.Send(Html_Option("0", Setup(992, "WebsiteName"), Val(strSelected) = 0 And strSelected <> "All"))
        rsPortals = control.ExecuteSQL(1, "SELECT PortalID,PortalTitle FROM Portals" & IIf(bAll, "", " WHERE Active='1'") & " ORDER BY PortalTitle")
        For Each drPortal As DataRow In rsPortals.Tables(0).Rows
            sb.Send(Html_Option(openNull(drPortal("PortalID"), False), HttpUtility.HtmlEncode(openNull(drPortal("PortalTitle"), False)), openNull(drPortal("PortalID"), False) = strSelected))
        Next
        rsPortals.Dispose()
        sb.Send("</select>")
        Return sb.HTMLsource
    End Function

#End Region

#Region " Links, buttons, images"

    ''' <summary>A link; the text is translated when bTranslate. bActive False gives the text alone.</summary>
    Public Function insHref(ByVal objURL As Object, ByVal objText As Object, Optional ByVal strTarget As String = "", Optional ByVal bTranslate As Boolean = True, Optional ByVal strClass As String = "", Optional ByVal strClick As String = "", Optional ByVal strID As String = "", Optional ByVal objAttributes As Object = Nothing, Optional ByVal strTitle As String = "", Optional ByVal bActive As Boolean = True, Optional ByVal strRel As String = "") As String
        Dim strText As String = IIf(bTranslate, LangText(openNull(objText, False), True), openNull(objText, False))
        If Not bActive Then Return strText
        Return "<a href=""" & HttpUtility.HtmlAttributeEncode(openNull(objURL, False)) & """" & Html_Attr("target", strTarget) & Html_Attr("class", strClass) & Html_Attr("onclick", strClick) & _
            Html_Attr("id", strID) & Html_Attr("title", strTitle) & Html_Attr("rel", strRel) & openNull(objAttributes, False) & ">" & strText & "</a>"
    End Function

    ''' <summary>An address as link text: encoded, long ones shortened.</summary>
    Public Function FormatHref(ByVal objURL As Object) As String
        Dim strURL As String = openNull(objURL, False)
        If Len(strURL) > 80 Then strURL = Left(strURL, 77) & "..."
        Return HttpUtility.HtmlEncode(strURL)
    End Function

    ''' <summary>A button: a link styled by class "button", with the skin's icon strIcon from the images' buttons folder.</summary>
    Public Function InsButton(ByVal strLabel As String, ByVal strLink As String, Optional ByVal strIcon As String = "", Optional ByVal strClick As String = "", Optional ByVal strTarget As String = "", Optional ByVal strStyle As String = "", Optional ByVal strID As String = "") As String
        ' The browser reads a script link as an address: it decodes its %xx before the script runs, and a last
        ' statement giving a string replaces the page. %25 and void(0) keep the script as written.
        ' A script link may end as an onclick does (Order Now, Change): "return false;" outside a function stops the script.
        If LCase(strLink).StartsWith("javascript:") AndAlso strLink.TrimEnd().EndsWith("return false;") Then strLink = strLink.TrimEnd().Substring(0, strLink.TrimEnd().Length - 13)
        If LCase(strLink).StartsWith("javascript:") Then strLink = Replace(strLink, "%", "%25") & IIf(strLink.TrimEnd().EndsWith(")"), "", ";void(0)")
        Return "<a href=""" & HttpUtility.HtmlAttributeEncode(IIf(strLink <> "", strLink, "#")) & """ class=""button""" & Html_Attr("onclick", strClick) & Html_Attr("target", strTarget) & _
            Html_Attr("style", strStyle) & Html_Attr("id", strID) & "><span>" & IIf(strIcon <> "", "<img src=""" & GetDirValue("ImageDir", True) & "buttons/" & strIcon & """ alt="""" border=""0"" align=""absmiddle""/> ", "") & _
            LangText(strLabel, True) & "</span></a>"
    End Function

    Public Function insImage(ByVal strSource As String, ByVal objAlt As Object, Optional ByVal strAlign As String = "", Optional ByVal strClass As String = "", Optional ByVal bTranslate As Boolean = True, Optional ByVal strID As String = "", Optional ByVal strAttributes As String = "") As String
        Dim strAlt As String = IIf(bTranslate, LangText(openNull(objAlt, False), True), openNull(objAlt, False))
        Return "<img src=""" & HttpUtility.HtmlAttributeEncode(strSource) & """ alt=""" & HttpUtility.HtmlAttributeEncode(strAlt) & """ title=""" & HttpUtility.HtmlAttributeEncode(strAlt) & """" & _
            Html_Attr("align", strAlign) & Html_Attr("class", strClass) & Html_Attr("id", strID) & " border=""0""" & strAttributes & "/>"
    End Function

    ''' <summary>
    ''' An uploaded picture of a module from the images folder: size 1 thumb_, 2 large_ (250px),
    ''' 3 slarge_ (550px), else the original (the copies clsUpload makes). bLink links it to the
    ''' original. No file gives the no-photo picture.
    ''' </summary>
    Public Function LoadImage(ByVal objFile As Object, ByVal lngModuleID As Long, ByVal intSize As Integer, Optional ByVal bLink As Boolean = False, Optional ByVal strAlign As String = "", Optional ByVal strAttributes As String = "") As String
        Dim strFile As String = openNull(objFile, False)
        Dim strPrefix As String = ""
        Dim strImage As String

        If strFile = "" Then Return insImage(GetDirValue("ImageDir", True) & "admin/nophoto.gif", "No Photo", strAlign, "ModuleImage", True, "", strAttributes)
        Select Case intSize
            Case 1 : strPrefix = "thumb_"
            Case 2 : strPrefix = "large_"
            Case 3 : strPrefix = "slarge_"
        End Select
        strImage = insImage(GetDirValue("ImageDir", True) & strPrefix & strFile, strFile, strAlign, "ModuleImage", False, "", strAttributes)
        If bLink Then strImage = insHref(GetDirValue("ImageDir", True) & strFile, strImage, "_blank", False, "", "", "", "", "", True, "lightbox")
        Return strImage
    End Function

    ''' <summary>The file-manager icon for a file name by its extension ("dir" for a folder).</summary>
    Public Function ShowImageForType(ByVal strName As String) As String
        Dim strImgTmp As String = strName
        If strImgTmp <> "dir" Then strImgTmp = LCase(Right(strImgTmp, Len(strImgTmp) - InStrRev(strImgTmp, ".", -1, CompareMethod.Text)))
        Select Case strImgTmp
            Case "asp" : strImgTmp = "asp"
            Case "dir" : strImgTmp = "dir"
            Case "htm", "html" : strImgTmp = "htm"
            Case "gif", "jpg", "png", "bmp" : strImgTmp = "img"
            Case "txt", "doc", "pdf", "rtf" : strImgTmp = "txt"
            Case Else : strImgTmp = "misc"
        End Select
        Return "<img src=""" & GetDirValue("ImageDir", True) & "admin/tree/dir_" & strImgTmp & ".gif"" border=""0""/>"
    End Function

    ''' <summary>The feed icon linking to an RSS address, set to the right of a title.</summary>
    Public Function GetRSSImage(ByVal strURL As String) As String
        Return insHref(strURL, insImage(GetDirValue("ImageDir", True) & "admin/rss.gif", "RSS Feed", "right", "RSSImage", True), "_blank", False, "RSSLink")
    End Function

#End Region

#Region " Paging"

    ''' <summary>
    ''' Page links under a list. intLast is the last index within a page (the callers pass
    ''' RecPerAPage - 1, so a page holds intLast + 1 rows); intPage is the current Page. Each link
    ''' is strURL &amp; "Page=n"; with strTarget the page is loaded into that element by
    ''' ajaxLoadPage instead ("parent.idX" loads into the parent window's element idX).
    ''' </summary>
    Public Function PageList(ByVal intTotal As Integer, ByVal intLast As Integer, ByVal intPage As Integer, ByVal strURL As String, Optional ByVal strTarget As String = "") As String
        Dim intPerPage As Integer
        Dim intPages As Integer
        Dim intFirst, intEnd, i As Integer
        Dim strHTML As String

        If intLast <= 0 Then intLast = CInt(Val(Setup(992, "RecPerAPage"))) - 1
        If intPage <= 0 Then intPage = CInt(Val(Request("Page", True)))
        intPerPage = Math.Max(intLast, 0) + 1
        intPages = intTotal \ intPerPage + IIf(intTotal Mod intPerPage > 0, 1, 0)
        If intPages <= 1 Then Return ""
        If intPage < 1 Then intPage = 1
        If intPage > intPages Then intPage = intPages

        intFirst = Math.Max(1, intPage - 5)
        intEnd = Math.Min(intPages, intFirst + 10)
        strHTML = "<div class=""PageList"">" & LangText("Pages:", True) & " "
        If intPage > 1 Then strHTML &= PageList_Link(strURL, intPage - 1, "&laquo; " & LangText("Previous", True), strTarget) & " "
        If intFirst > 1 Then strHTML &= PageList_Link(strURL, 1, "1", strTarget) & " ... "
        For i = intFirst To intEnd
            If i = intPage Then
                strHTML &= "<b class=""PageCurrent"">" & i & "</b> "
            Else
                strHTML &= PageList_Link(strURL, i, CStr(i), strTarget) & " "
            End If
        Next
        If intEnd < intPages Then strHTML &= "... " & PageList_Link(strURL, intPages, CStr(intPages), strTarget) & " "
        If intPage < intPages Then strHTML &= PageList_Link(strURL, intPage + 1, LangText("Next", True) & " &raquo;", strTarget)
        Return strHTML & "</div>"
    End Function

    Private Function PageList_Link(ByVal strURL As String, ByVal intPage As Integer, ByVal strText As String, ByVal strTarget As String) As String
        Dim strWindow As String = ""
        If strTarget = "" Then Return insHref(strURL & "Page=" & intPage, strText, "", False, "PageLink")
        If InStrRev(strTarget, ".") > 0 Then
            strWindow = Left(strTarget, InStrRev(strTarget, "."))
            strTarget = Mid(strTarget, InStrRev(strTarget, ".") + 1)
        End If
        Return insHref("#", strText, "", False, "PageLink", strWindow & "ajaxLoadPage('" & HttpUtility.JavaScriptStringEncode(strURL & "Page=" & intPage) & "','" & HttpUtility.JavaScriptStringEncode(strTarget) & "');return false;")
    End Function

    ''' <summary>True for odd rows: they take class TableBody1, even rows TableBody2.</summary>
    Public Function OffSetRows(ByVal lngRow As Long) As Boolean
        Return (lngRow Mod 2) <> 0
    End Function

#End Region

End Class
