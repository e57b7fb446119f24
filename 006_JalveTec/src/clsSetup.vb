Imports System.Web

''' <summary>
''' Builds and saves the site-wide setup form. Settings_Array is the one hard-coded table of
''' question texts, setting names and input types for each module ID. Settings_Main renders that
''' table against the stored settings XML. Settings_Save turns the posted form back into XML and
''' replaces the stored row. ADM_Setup_Main chooses between showing and saving based on DoAction,
''' and ADM_Show_Contents supplies the clickable module list used in one of the two layouts.
''' </summary>
Public Class clsSetup
    ''' <summary>
    ''' Database helper shared by every method. ExecuteSQL is called with 1 where a DataSet is read
    ''' back and with 0 where the result is ignored, as in the UPDATE, DELETE and INSERT statements
    ''' of Settings_Save.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper used throughout. It supplies request values, HTML builders, LangText
    ''' translation, ParseXML lookups, the default settings XML, security and serial checks, and
    ''' redirects.
    ''' </summary>
    Dim component As New clsFunctions
    Const GetModuleID As Long = 0
    
    ''' <summary>
    ''' Page entry point. When DoAction is SaveSetup, it stores the posted settings and redirects,
    ''' and the returned block is empty because nothing was sent to it. Otherwise it returns the
    ''' setup page markup in one of two layouts, both built around Settings_Main.
    ''' </summary>
    Public Function ADM_Setup_Main() As String
        Dim S As New StringBlock
        Dim strDoAction As String = component.Request("DoAction", True)

        ' SaveSetup is the action that Settings_Main's form posts to. Settings_Save may already
        ' redirect to the posted ReturnPage. The redirect here then targets the Main view for the
        ' same ModuleID, URL-encoded because it comes straight from the request.
        If strDoAction = "SaveSetup" Then
            Settings_Save()
            Call component.Redirect("/cwadmin/admsetup.aspx?DoAction=Main&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID", True)) & "&PortalID=" & component.intPortalID)
        Else
            HttpContext.Current.Response.Expires = 0
            HttpContext.Current.Response.AddHeader("pragma", "no-cache")
            HttpContext.Current.Response.AddHeader("cache-control", "private")
            HttpContext.Current.Response.CacheControl = "no-cache"

            ' Anchor at the top of the output. showHelp scrolls the window back to 0,0 after
            ' switching module panels, so the newly shown panel starts in view.
            S.Send("<a id=""formtop""></a>")

            ' Chooses between two layouts. With a ModuleID other than 33, the admin top menu for
            ' that module heads the page and only that module's panel starts visible. With no
            ' ModuleID, or with 33, a two-column table puts the module list on the left. With an
            ' empty ModuleID, Val gives 0, no panel matches, and every panel starts hidden until a
            ' name is clicked.
            If Not component.Request("ModuleID", True) = "" And Not component.Request("ModuleID", True) = "33" Then
                Dim Temp As New clsTemplate

                ' Val turns the request string into a number for the menu builder, so a
                ' non-numeric ModuleID reaches it as 0.
                S.Send(Temp.Menu_Admin_Top_Menu(Val(component.Request("ModuleID", True)), ""))
                S.Send(Settings_Main())
            Else
                S.Send("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
                S.Send("<tr>")
                ' Fixed 180-pixel cell for the module list from ADM_Show_Contents. The next cell
                ' holds Settings_Main's Module<ID> tables, which the list's showHelp links hide
                ' and reveal.
                S.Send("<td width=""180"" valign=""top"">" & ADM_Show_Contents() & "</td>")
                S.Send("<td valign=""top"">")
                S.Send(Settings_Main())
                S.Send("</td>")
                S.Send("</tr>")
                S.Send("</table>")
            End If
        End If

        Return S.HTMLsource
    End Function

    ''' <summary>
    ''' Renders one form that holds a table per activated module, each row being one setting from
    ''' Settings_Array with its current value filled in. Values come from the stored XML and fall
    ''' back to Settings_Default_XML when blank, except for TXT settings. Only the requested
    ''' module's table starts visible. The form posts to SaveSetup for Settings_Save, and the field
    ''' names it uses are the setting names that Settings_Save reads back.
    ''' </summary>
    Public Function Settings_Main() As String
        Dim S As New StringBlock
        Dim objSQLData As New DataSet
        Dim objScripts As New DataSet

        Dim strText As String = ""
        Dim strValue As String
        Dim strTemp As String = ""
        Dim strString As String = ""
        Dim strOnChange As String
        Dim strField As String

        Dim strArray() As String = Nothing
        Dim strArray2() As String = Nothing
        Dim strArray3() As String = Nothing

        Dim intNumber As Integer = 0
        Dim strTempURL As String

        Dim objInfo As DataRow
        Dim objAdmin As DataRow
        Dim objUserPages As DataRow

        Dim intCount As Integer

        ' Login is demanded first, then the AdminSetup key comparison runs. If the comparison
        ' fails, error 300's markup is returned in place of the whole page body, so none of the
        ' form or its scripts is produced.
        component.RequireLogin(component.Security("AdminSetup"), False, "", False)

        If Not component.CompareKeys(component.Security("AdminSetup"), True, "") Then
            Return component.Error_Show(300)
        End If

        ' Loads the stored settings XML. The '|0|' patterns match exactly what Settings_Save
        ' writes into ModuleIDs, CatIDs and PortalIDs, so this finds the row it last inserted.
        ' Only the first returned row is used.
        objSQLData = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='SETUP' AND ModuleIDs LIKE '%|0|%' AND PortalIDs LIKE '%|0|%' AND UserID='0' AND CatIDs LIKE '%|0|%'")

        ' With no stored row, as before the first save, strTemp becomes the default XML. Every
        ' ParseXML lookup below then reads defaults directly.
        If objSQLData.Tables(0).Rows.Count = 0 Then
            strTemp = component.Settings_Default_XML
        Else
            strTemp = component.openNull(objSQLData.Tables(0).Rows(0)("ScriptText"), False)
        End If

        ' strTemp already holds the XML text, so the DataSet can be released here and objSQLData
        ' reused for the module query.
        objSQLData.Dispose()

        ' Client script for the shipping settings. It first hides all seven carrier credential
        ' rows, then shows only the rows for the carrier currently selected in ShipMethod. A blank
        ' choice leaves all seven hidden. The row ids are "tr" plus the setting name, assigned
        ' through startRow below, so renaming those settings in Settings_Array would break these
        ' lookups.
        S.Send("<script type=""text/javascript"" language=""JavaScript"">")
        S.Send("function changeShipMethod()")
        S.Send("{")
        S.Send("document.getElementById('trUSPSUser').style.display='none';")
        S.Send("document.getElementById('trUSPSPass').style.display='none';")
        S.Send("document.getElementById('trUPSUser').style.display='none';")
        S.Send("document.getElementById('trUPSPass').style.display='none';")
        S.Send("document.getElementById('trUPSAccessNum').style.display='none';")
        S.Send("document.getElementById('trFedExAccountNum').style.display='none';")
        S.Send("document.getElementById('trFedExMeterNum').style.display='none';")
        S.Send("if(document.SetupForm.ShipMethod.value == 'FedEx')")
        S.Send("{")
        S.Send("document.getElementById('trFedExAccountNum').style.display='';")
        S.Send("document.getElementById('trFedExMeterNum').style.display='';")
        S.Send("}")
        S.Send("if(document.SetupForm.ShipMethod.value == 'UPS')")
        S.Send("{")
        S.Send("document.getElementById('trUPSUser').style.display='';")
        S.Send("document.getElementById('trUPSPass').style.display='';")
        S.Send("document.getElementById('trUPSAccessNum').style.display='';")
        S.Send("}")
        S.Send("if(document.SetupForm.ShipMethod.value == 'USPS')")
        S.Send("{")
        S.Send("document.getElementById('trUSPSUser').style.display='';")
        S.Send("document.getElementById('trUSPSPass').style.display='';")
        S.Send("}")
        S.Send("}")
        S.Send("</script>")

        ' Country script emitted once, before the form and ahead of any insCountryList output for
        ' COUNTRY-type settings.
        S.Send(component.CountryJavaScript())

        ' Only activated modules get a panel. IDs 0, 996 and 34 are excluded here, in
        ' Settings_Save and in ADM_Show_Contents. The filter here and the one in ADM_Show_Contents
        ' must stay in step, because showHelp hides each listed Module<ID> element by id. Ordering
        ' by LinkText matches the side list.
        objSQLData = control.ExecuteSQL(1, "SELECT ModuleID,LinkText,Enable FROM ModulesNPages WHERE Activated='1' AND ModuleID <> '0' AND ModuleID <> '996' AND ModuleID <> '34' ORDER BY LinkText")

        ' If no module is activated, no form is produced. Error 100 is returned without the Save
        ' button or the closing script.
        If objSQLData.Tables(0).Rows.Count = 0 Then
            S.Send(component.Error_Show(100))
            Return S.HTMLsource
        End If

        ' Every setting posts to SaveSetup. The form name SetupForm is what changeShipMethod, the
        ' Save button and insCountryList refer to, so it must not change on its own.
        S.Send(component.startForm("/cwadmin/admsetup.aspx?DoAction=SaveSetup", "SetupForm", "post", False, "", ""))

        ' ReturnPage is only added when a ModuleID was requested. A save made from the side-list
        ' layout with no ModuleID therefore skips Settings_Save's own redirect and relies on
        ' ADM_Setup_Main's redirect.
        If Not component.Request("ModuleID", True) = "" Then
            S.Send(component.insHidden("ReturnPage", "admsetup.aspx?DoAction=Settings&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID", True)) & "&PortalID=" & component.intPortalID, ""))
        End If

        ' One panel per activated module. Each pass reads that module's three lists from
        ' Settings_Array and writes one row per setting.
        For Each objInfo In objSQLData.Tables(0).Rows
            strText = component.openNull(objInfo("LinkText"), False)

            ' Every panel adds a hidden field named ModuleID, so the post carries several values
            ' under the same name. Settings_Save does not read this field and works from its own
            ' module query instead.
            S.Send(component.insHidden("ModuleID", component.openNull(objInfo("ModuleID"), False), ""))

            ' Any change to an input in this panel bolds the module's name in the side list, which
            ' is the span CModule<ID> from ADM_Show_Contents. This shows which modules were
            ' edited. The try/catch covers the top-menu layout, where that list and its spans are
            ' not on the page.
            strOnChange = "try{document.getElementById('CModule" & component.openNull(objInfo("ModuleID"), False) & "').style.fontWeight='bold';}catch(e){};"

            ' Only the requested module's table is visible on load. All others get display:none
            ' and are revealed by showHelp through the id Module<ID>. For example, ModuleID=12
            ' shows only Module12 until another name is clicked.
            If Val(component.Request("ModuleID", True)) = Val(component.openNull(objInfo("ModuleID"), False)) Then
                S.Send(component.startTable2(Val(component.openNull(objInfo("ModuleID"), False)), "Table", "100%", "center", "", "", "Module" & component.openNull(objInfo("ModuleID"), False), ""))
            Else
                S.Send(component.startTable2(Val(component.openNull(objInfo("ModuleID"), False)), "Table", "100%", "center", "", " style=""Display:none""", "Module" & component.openNull(objInfo("ModuleID"), False), ""))
            End If

            S.Send(component.drawTitleBar("Setup ~~" & strText & "~~", "2", "", True, "", True))

            ' Three calls with the same ID return the types, names and question texts as
            ' "||"-joined lists. After splitting, index i in each array describes the same
            ' setting. Settings_Array must keep the three lists the same length, or the loop below
            ' reads past the end of strArray2 or strArray3.
            strArray = Split(Settings_Array(component.openNull(objInfo("ModuleID"), False), "ValueType"), "||")
            strArray2 = Split(Settings_Array(component.openNull(objInfo("ModuleID"), False), "Variable"), "||")
            strArray3 = Split(Settings_Array(component.openNull(objInfo("ModuleID"), False), "Question"), "||")
            
            ' Loops over the type list. intNumber is not reset per module, so the row numbers
            ' passed to startRow keep counting through the whole form rather than restarting in
            ' each panel.
            For intCount = 0 To UBound(strArray)
                ' A module without settings gives one empty name (Split of ""): no input for it.
                If strArray2(intCount) = "" Then Continue For
                intNumber = intNumber + 1

                ' strString collects the single input control for this setting. It is cleared for
                ' every setting and placed in the row's right-hand cell after the Select Case.
                strString = ""
                strField = strArray2(intCount)
                ' The current value is looked up in the stored XML by setting name, the same
                ' element name Settings_Save writes. A renamed setting therefore finds nothing and
                ' shows its default.
                strValue = component.ParseXML(strArray2(intCount), strTemp)

                ' The row id is "tr" plus the setting name. changeShipMethod shows and hides the
                ' shipping credential rows through these ids.
                S.Send(component.startRow(intNumber, "tr" & strArray2(intCount), ""))
                S.Send(component.drawColumn(1, 2, component.LangText(strArray3(intCount), True), False, "", 0, "", "", "100%", "", True, "", "", ""))

                ' A blank stored value falls back to the default XML for every type except TXT. A
                ' TXT setting saved blank therefore shows blank, while a YN or NUM setting saved
                ' blank shows the default instead. If the default is also blank, the type's own
                ' empty-value handling below applies.
                If strValue = "" And Not strArray(intCount) = "TXT" Then
                    strValue = component.ParseXML(strArray2(intCount), component.Settings_Default_XML)
                End If

                ' Each type builds one control named after the setting, so the posted field name
                ' matches Request(strVariable(i)) in Settings_Save. An option is marked selected
                ' only when its value equals strValue exactly, including case. If none matches,
                ' the browser shows the first option.
                Select Case strArray(intCount)
                    ' Choices 1 to 3, used by the TempCols setting of module 993.
                    Case "COLS"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"

                        strString = strString & "<option value=""1""" & IIf(strValue = "1", " selected=""selected""", "") & ">" & component.LangText("1", True) & "</option>"
                        strString = strString & "<option value=""2""" & IIf(strValue = "2", " selected=""selected""", "") & ">" & component.LangText("2", True) & "</option>"
                        strString = strString & "<option value=""3""" & IIf(strValue = "3", " selected=""selected""", "") & ">" & component.LangText("3", True) & "</option>"
                        strString = strString & "</select>"
                    ' Stores "Yes" or "No". An empty value also selects No, so a setting with no
                    ' stored value and no default shows as No.
                    Case "YN"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"
                        strString = strString & "<option value=""Yes""" & IIf(strValue = "Yes", " selected=""selected""", "") & ">" & component.LangText("Yes", True) & "</option>"
                        strString = strString & "<option value=""No""" & IIf(strValue = "No" Or strValue = "", " selected=""selected""", "") & ">" & component.LangText("No", True) & "</option>"
                        strString = strString & "</select>"
                    ' An Enable-type value also reflects the module's Enable column. If the XML
                    ' says Enable but the column is false, the control shows Disable. For example,
                    ' AdsEnable=Enable in the XML with Enable=0 in ModulesNPages renders as
                    ' Disable. Settings_Save writes the column from this same field, so the two
                    ' agree again after the next save. An empty value selects Disable.
                    Case "Enable"
                        If strValue = "Enable" AndAlso Not component.openBoolean(objInfo("Enable")) Then
                            strValue = "Disable"
                        End If

                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"
                        strString = strString & "<option value=""Enable""" & IIf(strValue = "Enable", " selected=""selected""", "") & ">" & component.LangText("Enabled", True) & "</option>"
                        strString = strString & "<option value=""Disable""" & IIf(strValue = "Disable" Or strValue = "", " selected=""selected""", "") & ">" & component.LangText("Disabled", True) & "</option>"
                        strString = strString & "</select>"
                    ' Stores three-letter day codes from SUN to SAT. Only the labels go through
                    ' LangText, so the stored codes stay the same in every language.
                    Case "DAY"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"
                        strString = strString & "<option value=""SUN""" & IIf(strValue = "SUN", " selected=""selected""", "") & ">" & component.LangText("Sunday", True) & "</option>"
                        strString = strString & "<option value=""MON""" & IIf(strValue = "MON", " selected=""selected""", "") & ">" & component.LangText("Monday", True) & "</option>"
                        strString = strString & "<option value=""TUE""" & IIf(strValue = "TUE", " selected=""selected""", "") & ">" & component.LangText("Tuesday", True) & "</option>"
                        strString = strString & "<option value=""WED""" & IIf(strValue = "WED", " selected=""selected""", "") & ">" & component.LangText("Wednesday", True) & "</option>"
                        strString = strString & "<option value=""THU""" & IIf(strValue = "THU", " selected=""selected""", "") & ">" & component.LangText("Thursday", True) & "</option>"
                        strString = strString & "<option value=""FRI""" & IIf(strValue = "FRI", " selected=""selected""", "") & ">" & component.LangText("Friday", True) & "</option>"
                        strString = strString & "<option value=""SAT""" & IIf(strValue = "SAT", " selected=""selected""", "") & ">" & component.LangText("Saturday", True) & "</option>"
                        strString = strString & "</select>"
                    ' Hourly values from "12:00 am" to "11:00 pm" are stored exactly as written,
                    ' while the labels use dotted a.m./p.m. Any other stored time, such as "12:30
                    ' am", matches no option, so the first one shows.
                    Case "TIME"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"
                        strString = strString & "<option value=""12:00 am""" & IIf(strValue = "12:00 am", " selected=""selected""", "") & ">12:00 a.m.</option>"
                        strString = strString & "<option value=""1:00 am""" & IIf(strValue = "1:00 am", " selected=""selected""", "") & ">1:00 a.m.</option>"
                        strString = strString & "<option value=""2:00 am""" & IIf(strValue = "2:00 am", " selected=""selected""", "") & ">2:00 a.m.</option>"
                        strString = strString & "<option value=""3:00 am""" & IIf(strValue = "3:00 am", " selected=""selected""", "") & ">3:00 a.m.</option>"
                        strString = strString & "<option value=""4:00 am""" & IIf(strValue = "4:00 am", " selected=""selected""", "") & ">4:00 a.m.</option>"
                        strString = strString & "<option value=""5:00 am""" & IIf(strValue = "5:00 am", " selected=""selected""", "") & ">5:00 a.m.</option>"
                        strString = strString & "<option value=""6:00 am""" & IIf(strValue = "6:00 am", " selected=""selected""", "") & ">6:00 a.m.</option>"
                        strString = strString & "<option value=""7:00 am""" & IIf(strValue = "7:00 am", " selected=""selected""", "") & ">7:00 a.m.</option>"
                        strString = strString & "<option value=""8:00 am""" & IIf(strValue = "8:00 am", " selected=""selected""", "") & ">8:00 a.m.</option>"
                        strString = strString & "<option value=""9:00 am""" & IIf(strValue = "9:00 am", " selected=""selected""", "") & ">9:00 a.m.</option>"
                        strString = strString & "<option value=""10:00 am""" & IIf(strValue = "10:00 am", " selected=""selected""", "") & ">10:00 a.m.</option>"
                        strString = strString & "<option value=""11:00 am""" & IIf(strValue = "11:00 am", " selected=""selected""", "") & ">11:00 a.m.</option>"
                        strString = strString & "<option value=""12:00 pm""" & IIf(strValue = "12:00 pm", " selected=""selected""", "") & ">12:00 p.m.</option>"
                        strString = strString & "<option value=""1:00 pm""" & IIf(strValue = "1:00 pm", " selected=""selected""", "") & ">1:00 p.m.</option>"
                        strString = strString & "<option value=""2:00 pm""" & IIf(strValue = "2:00 pm", " selected=""selected""", "") & ">2:00 p.m.</option>"
                        strString = strString & "<option value=""3:00 pm""" & IIf(strValue = "3:00 pm", " selected=""selected""", "") & ">3:00 p.m.</option>"
                        strString = strString & "<option value=""4:00 pm""" & IIf(strValue = "4:00 pm", " selected=""selected""", "") & ">4:00 p.m.</option>"
                        strString = strString & "<option value=""5:00 pm""" & IIf(strValue = "5:00 pm", " selected=""selected""", "") & ">5:00 p.m.</option>"
                        strString = strString & "<option value=""6:00 pm""" & IIf(strValue = "6:00 pm", " selected=""selected""", "") & ">6:00 p.m.</option>"
                        strString = strString & "<option value=""7:00 pm""" & IIf(strValue = "7:00 pm", " selected=""selected""", "") & ">7:00 p.m.</option>"
                        strString = strString & "<option value=""8:00 pm""" & IIf(strValue = "8:00 pm", " selected=""selected""", "") & ">8:00 p.m.</option>"
                        strString = strString & "<option value=""9:00 pm""" & IIf(strValue = "9:00 pm", " selected=""selected""", "") & ">9:00 p.m.</option>"
                        strString = strString & "<option value=""10:00 pm""" & IIf(strValue = "10:00 pm", " selected=""selected""", "") & ">10:00 p.m.</option>"
                        strString = strString & "<option value=""11:00 pm""" & IIf(strValue = "11:00 pm", " selected=""selected""", "") & ">11:00 p.m.</option>"
                        strString = strString & "</select>"
                    ' Two layout choices, stored as "1" or "2".
                    Case "BIZLAYOUT"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"

                        strString = strString & "<option value=""1""" & IIf(strValue = "1", " selected=""selected""", "") & ">" & component.LangText("Layout 1", True) & "</option>"
                        strString = strString & "<option value=""2""" & IIf(strValue = "2", " selected=""selected""", "") & ">" & component.LangText("Layout 2", True) & "</option>"

                        strString = strString & "</select>"
                    ' Options come from AccessClasses, excluding ID 2. Selection compares with Val
                    ' rather than as strings, so a stored "05" still selects ID 5. An empty or
                    ' non-numeric stored value gives 0 and selects only a class whose ID is 0.
                    Case "CLASS"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"

                        objScripts = control.ExecuteSQL(1, "SELECT ID,ClassName FROM AccessClasses WHERE ID <> '2' ORDER BY ClassName")

                        For Each objAdmin In objScripts.Tables(0).Rows
                            strString = strString & "<option value=""" & component.openNull(objAdmin("ID"), False) & """" & IIf(Val(strValue) = Val(component.openNull(component.openNull(objAdmin("ID"), False), False)), " selected=""selected""", "") & ">" & component.openNull(objAdmin("ClassName"), False) & "</option>"
                        Next

                        objScripts.Dispose()

                        strString = strString & "</select>"
                    ' Default listing view, stored as Grid or Gallery.
                    Case "DEFVIEW"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"

                        strString = strString & "<option value=""Grid""" & IIf(strValue = "Grid", " selected=""selected""", "") & ">" & component.LangText("Grid", True) & "</option>"
                        strString = strString & "<option value=""Gallery""" & IIf(strValue = "Gallery", " selected=""selected""", "") & ">" & component.LangText("Gallery", True) & "</option>"

                        strString = strString & "</select>"
                    ' Stores one of five currency codes. The comparison is exact and
                    ' case-sensitive, so a stored "usd" selects nothing and CAD shows first.
                    Case "Currency"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"

                        strString = strString & "<option value=""CAD""" & IIf(strValue = "CAD", " selected=""selected""", "") & ">CAD</option>"
                        strString = strString & "<option value=""EUR""" & IIf(strValue = "EUR", " selected=""selected""", "") & ">EUR</option>"
                        strString = strString & "<option value=""GBP""" & IIf(strValue = "GBP", " selected=""selected""", "") & ">GBP</option>"
                        strString = strString & "<option value=""RM""" & IIf(strValue = "RM", " selected=""selected""", "") & ">RM</option>"
                        strString = strString & "<option value=""USD""" & IIf(strValue = "USD", " selected=""selected""", "") & ">USD</option>"

                        strString = strString & "</select>"
                    ' Stores culture names such as "fr-CA". The labels are literal text and are
                    ' not passed through LangText.
                    Case "LANG"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"

                        strString = strString & "<option value=""en-US""" & IIf(strValue = "en-US", " selected=""selected""", "") & ">English (United States)</option>"
                        strString = strString & "<option value=""nl-NL""" & IIf(strValue = "nl-NL", " selected=""selected""", "") & ">Dutch (The Netherlands)</option>"
                        strString = strString & "<option value=""fr-CA""" & IIf(strValue = "fr-CA", " selected=""selected""", "") & ">French (Canada)</option>"
                        strString = strString & "<option value=""fr-FR""" & IIf(strValue = "fr-FR", " selected=""selected""", "") & ">French (France)</option>"
                        strString = strString & "<option value=""ms-MY""" & IIf(strValue = "ms-MY", " selected=""selected""", "") & ">Malaya (Malaysia)</option>"
                        strString = strString & "<option value=""pt-BR""" & IIf(strValue = "pt-BR", " selected=""selected""", "") & ">Portuguese (Brazil)</option>"
                        strString = strString & "<option value=""ru-RU""" & IIf(strValue = "ru-RU", " selected=""selected""", "") & ">Russian (Russia)</option>"
                        strString = strString & "<option value=""es-MX""" & IIf(strValue = "es-MX", " selected=""selected""", "") & ">Spanish (Mexico)</option>"
                        strString = strString & "<option value=""es-ES""" & IIf(strValue = "es-ES", " selected=""selected""", "") & ">Spanish (Spain)</option>"

                        strString = strString & "</select>"
                    ' Twenty-three radio buttons named after the setting, with values 1 to 23,
                    ' each beside its image counterNN.gif from the admin image folder. A stored
                    ' value outside 1 to 23, including blank, leaves none checked. The post then
                    ' carries no value for this field unless the admin picks one.
                    Case "WSCNTR"
                        strString = strString & component.insRadio(strField, "1", IIf(strValue = "1", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter01.gif", "Counter ~~1~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "2", IIf(strValue = "2", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter02.gif", "Counter ~~2~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "3", IIf(strValue = "3", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter03.gif", "Counter ~~3~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "4", IIf(strValue = "4", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter04.gif", "Counter ~~4~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "5", IIf(strValue = "5", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter05.gif", "Counter ~~5~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "6", IIf(strValue = "6", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter06.gif", "Counter ~~6~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "7", IIf(strValue = "7", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter07.gif", "Counter ~~7~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "8", IIf(strValue = "8", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter08.gif", "Counter ~~8~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "9", IIf(strValue = "9", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter09.gif", "Counter ~~9~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "10", IIf(strValue = "10", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter10.gif", "Counter ~~10~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "11", IIf(strValue = "11", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter11.gif", "Counter ~~11~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "12", IIf(strValue = "12", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter12.gif", "Counter ~~12~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "13", IIf(strValue = "13", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter13.gif", "Counter ~~13~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "14", IIf(strValue = "14", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter14.gif", "Counter ~~14~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "15", IIf(strValue = "15", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter15.gif", "Counter ~~15~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "16", IIf(strValue = "16", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter16.gif", "Counter ~~16~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "17", IIf(strValue = "17", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter17.gif", "Counter ~~17~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "18", IIf(strValue = "18", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter18.gif", "Counter ~~18~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "19", IIf(strValue = "19", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter19.gif", "Counter ~~19~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "20", IIf(strValue = "20", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter20.gif", "Counter ~~20~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "21", IIf(strValue = "21", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter21.gif", "Counter ~~21~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "22", IIf(strValue = "22", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter22.gif", "Counter ~~22~~", "", "", True, "", "") & "<br/>"
                        strString = strString & component.insRadio(strField, "23", IIf(strValue = "23", " checked=""checked""", ""), " onchange=""" & strOnChange & """") & " " & component.insImage(component.GetDirValue("ImageDir", True) & "admin/counter23.gif", "Counter ~~23~~", "", "", True, "", "") & "<br/>"

                    ' Numeric settings get a short textbox. HTMLDecode undoes the HTMLEncode
                    ' applied in Settings_Save, so a value saved as "&amp;" appears as "&" again
                    ' before insTextbox handles it.
                    Case "NUM"
                        strString = strString & component.insTextbox(strField, "60", "4", clsEncoding.HTMLDecode(strValue), "Textbox", strOnChange, "", "", "", "")
                    ' Multi-line text settings get a textarea, decoded the same way so the
                    ' encoding added on save does not pile up across repeated saves.
                    Case "TXTBX"
                        strString = strString & component.insTextarea(strField, "260", "100", clsEncoding.HTMLDecode(strValue), strOnChange)
                    ' Lists forms marked Available. The first option has an empty value, labelled
                    ' None, and selection compares FormID as a string.
                    Case "FORM"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"
                        strString = strString & "<option value="""">" & component.LangText("-= None =-", True) & "</option>"

                        objScripts = control.ExecuteSQL(1, "SELECT FormID,Title FROM Forms WHERE Available='1' ORDER BY Title")

                        For Each objAdmin In objScripts.Tables(0).Rows
                            strString = strString & "<option value=""" & component.openNull(objAdmin("FormID"), False) & """" & IIf(strValue = component.openNull(component.openNull(objAdmin("FormID"), False), False), " selected=""selected""", "") & ">" & component.openNull(objAdmin("Title"), False) & "</option>"
                        Next

                        objScripts.Dispose()

                        strString = strString & "</select>"
                    ' Fixed page keys are stored, such as PageText or Messenger. Some labels
                    ' differ from their keys; for example, PageText shows as Main Page.
                    Case "PPAGE"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"
                        strString = strString & "<option value=""Account""" & IIf(strValue = "Account", " selected=""selected""", "") & ">" & component.LangText("Account", True) & "</option>"
                        strString = strString & "<option value=""PageText""" & IIf(strValue = "PageText", " selected=""selected""", "") & ">" & component.LangText("Main Page", True) & "</option>"
                        strString = strString & "<option value=""Memberships""" & IIf(strValue = "Memberships", " selected=""selected""", "") & ">" & component.LangText("Memberships", True) & "</option>"
                        strString = strString & "<option value=""Orders""" & IIf(strValue = "Orders", " selected=""selected""", "") & ">" & component.LangText("Orders", True) & "</option>"
                        strString = strString & "<option value=""AdStats""" & IIf(strValue = "AdStats", " selected=""selected""", "") & ">" & component.LangText("AdStats", True) & "</option>"
                        strString = strString & "<option value=""Friends""" & IIf(strValue = "Friends", " selected=""selected""", "") & ">" & component.LangText("Friends", True) & "</option>"
                        strString = strString & "<option value=""Favorites""" & IIf(strValue = "Favorites", " selected=""selected""", "") & ">" & component.LangText("Favorites", True) & "</option>"
                        strString = strString & "<option value=""Affiliate""" & IIf(strValue = "Affiliate", " selected=""selected""", "") & ">" & component.LangText("Affiliate", True) & "</option>"
                        strString = strString & "<option value=""Messenger""" & IIf(strValue = "Messenger", " selected=""selected""", "") & ">" & component.LangText("Messenger", True) & "</option>"
                        strString = strString & "<option value=""Profile""" & IIf(strValue = "Profile", " selected=""selected""", "") & ">" & component.LangText("Profile", True) & "</option>"
                        strString = strString & "<option value=""Blogs""" & IIf(strValue = "Blogs", " selected=""selected""", "") & ">" & component.LangText("Blogs", True) & "</option>"
                        strString = strString & "<option value=""Forums""" & IIf(strValue = "Forums", " selected=""selected""", "") & ">" & component.LangText("Forums", True) & "</option>"
                        strString = strString & "</select>"
                    ' Lists enabled, activated pages that have a UserPageName. The stored value is
                    ' a URL: PageID 200 gives viewpage.aspx?ID= plus the row ID, and every other
                    ' PageID, 201 included, gives UserPageName. For example, row ID 7 with PageID
                    ' 200 stores viewpage.aspx?ID=7. The blank first option is labelled Disabled.
                    Case "WPAGES"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"
                        strString = strString & "<option value="""">" & component.LangText("Disabled", True) & "</option>"

                        objScripts = control.ExecuteSQL(1, "SELECT ID,PageID,UserPageName,LinkText FROM ModulesNPages WHERE UserPageName <> '' AND Enable='1' AND Activated='1' ORDER BY LinkText")

                        For Each objUserPages In objScripts.Tables(0).Rows
                            If Val(component.openNull(objUserPages("PageID"), False)) = 200 Then
                                strTempURL = "viewpage.aspx?ID=" & component.openNull(objUserPages("ID"), False)
                            ElseIf Val(component.openNull(objUserPages("PageID"), False)) = 201 Then
                                strTempURL = component.openNull(objUserPages("UserPageName"), False)
                            Else
                                strTempURL = component.openNull(objUserPages("UserPageName"), False)
                            End If

                            strString = strString & "<option value=""" & strTempURL & """" & IIf(strValue = strTempURL, " selected=""selected""", "") & ">" & component.openNull(objUserPages("LinkText"), False) & "</option>"
                        Next

                        objScripts.Dispose()

                        strString = strString & "</select>"
                    ' Like WPAGES but limited to pages with PageID below 200, excluding 16. The
                    ' blank option is labelled Home Page, and signup.aspx is always appended last.
                    ' The PageID<200 test inside the loop repeats the SQL filter.
                    Case "WPAGES2"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"
                        strString = strString & "<option value="""">" & component.LangText("Home Page", True) & "</option>"

                        objScripts = control.ExecuteSQL(1, "SELECT ID,PageID,UserPageName,LinkText FROM ModulesNPages WHERE UserPageName <> '' AND PageID < 200 AND PageID <> '16' AND Enable='1' AND Activated='1' ORDER BY LinkText")

                        For Each objUserPages In objScripts.Tables(0).Rows
                            If Val(component.openNull(objUserPages("PageID"), False)) < 200 Then
                                strTempURL = component.openNull(objUserPages("UserPageName"), False)

                                strString = strString & "<option value=""" & strTempURL & """" & IIf(strValue = strTempURL, " selected=""selected""", "") & ">" & component.openNull(objUserPages("LinkText"), False) & "</option>"
                            End If
                        Next

                        objScripts.Dispose()

                        strString = strString & "<option value=""signup.aspx""" & IIf(strValue = "signup.aspx", " selected=""selected""", "") & ">" & component.LangText("Signup", True) & "</option>"

                        strString = strString & "</select>"
                    ' Adds a changeShipMethod call to the usual onchange script, so the carrier
                    ' credential rows follow the selection at once. The blank option, labelled
                    ' Disabled, hides all of them.
                    Case "SHIPMETHOD"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & "changeShipMethod();"">"
                        strString = strString & "<option value="""">" & component.LangText("Disabled", True) & "</option>"

                        strString = strString & "<option value=""FedEx""" & IIf(strValue = "FedEx", " selected=""selected""", "") & ">" & component.LangText("FedEx", True) & "</option>"
                        strString = strString & "<option value=""UPS""" & IIf(strValue = "UPS", " selected=""selected""", "") & ">" & component.LangText("UPS", True) & "</option>"
                        strString = strString & "<option value=""USPS""" & IIf(strValue = "USPS", " selected=""selected""", "") & ">" & component.LangText("USPS", True) & "</option>"

                        strString = strString & "</select>"
                    ' insCountryList builds this control from the value, the form name and the
                    ' setting name. No strOnChange is passed, so changing the country does not
                    ' bold the module's name in the side list.
                    Case "COUNTRY"
                        strString = strString & component.insCountryList(strValue, "SetupForm", "", strField)
                    ' Templates are listed by TemplateName but ordered by EmailSubject. The blank
                    ' option stores no template, and selection compares TemplateID as a string.
                    Case "EMAILTEMP"
                        strString = strString & "<select name=""" & strField & """ onchange=""" & strOnChange & """>"
                        strString = strString & "<option value="""">" & component.LangText("None", True) & "</option>"

                        objScripts = control.ExecuteSQL(1, "SELECT TemplateID,TemplateName FROM EmailTemplates ORDER BY EmailSubject")

                        For Each objAdmin In objScripts.Tables(0).Rows
                            strString = strString & "<option value=""" & component.openNull(objAdmin("TemplateID"), False) & """" & IIf(strValue = component.openNull(objAdmin("TemplateID"), False), " selected=""selected""", "") & ">" & component.openNull(objAdmin("TemplateName"), False) & "</option>"
                        Next

                        objScripts.Dispose()

                        strString = strString & "</select>"
                    ' TXT and any type not named above fall through to a plain textbox, so a
                    ' misspelt type in Settings_Array still renders as editable text.
                    Case Else
                        Select Case strField
                            Case "AdminEmailAddress", "AdminFullName"
                                ' The administrator name and email fields get an extra script
                                ' argument. It shows a translated warning that changing them
                                ' affects a site with a valid serial number.
                                strString = strString & component.insTextbox(strField, "260", "255", clsEncoding.HTMLDecode(strValue), "Textbox", strOnChange, "", ";alert('" & component.LangText("WARNING!!!", True) & "\n" & component.LangText("If you have a valid serial number then changing this option will affect your website.", True) & "')", "", "")
                            Case Else
                                strString = strString & component.insTextbox(strField, "260", "255", clsEncoding.HTMLDecode(strValue), "Textbox", strOnChange, "", "", "", "")
                        End Select
                End Select

                ' Right-hand cell holding the control built above. endRow closes the row opened
                ' with the tr id.
                S.Send(component.drawColumn(1, 2, strString, False, "", 0, "", "", "", "right", True, "", "", ""))
                S.Send(component.endRow)
            Next

            ' Closes this module's table. The next module starts its own table, visible or hidden
            ' by the same ModuleID test.
            S.Send(component.endTable)
        Next

        ' The Save button submits SetupForm through script to the SaveSetup action.
        S.Send("<p align=""center"">" & component.InsButton("Save", "javascript:SetupForm.submit()", "", "", "", "", "") & "</p>")

        S.Send(component.endForm)

        ' Runs once the form exists, so the carrier rows match the saved ShipMethod when the page
        ' loads. The try/catch covers pages without that field, such as when the module holding
        ' ShipMethod (ID 995) is not activated or the page failed before the form.
        S.Send("<script type=""text/javascript"" language=""JavaScript"">")
        S.Send("try{changeShipMethod()}catch(e){}")
        S.Send("</script>")

        Return S.HTMLsource
    End Function

    ''' <summary>
    ''' Rebuilds the whole settings XML from the post and replaces the stored row. Every module
    ''' except 0, 996 and 34 gets a MODULE&lt;ID&gt; section, whether activated or not. Activated
    ''' modules store the posted values, and the others store default values. Along the way it
    ''' updates the Activated column from the serial key and the Enable column from Enable-type
    ''' fields.
    ''' </summary>
    Public Sub Settings_Save()
        Dim objSQLData As New DataSet
        Dim strVariable() As String = Nothing
        Dim strX() As String = Nothing
        Dim strDFault As String = ""
        Dim lngModuleID As Long = 0
        ' The key comes from the posted SerialNum field, a module 992 setting in the same form. It
        ' is used below for the activation checks of modules 1 to 99.
        Dim strKey As String = component.Request("SerialNum", True)
        Dim objAdmin As DataRow
        Dim i As Integer

        ' Unlike Settings_Main, this query has no Activated filter, so inactive modules are also
        ' written. For example, the polls module alone would produce the lines <ROOTLEVEL>,
        ' <MODULE25>, <PollsEnable>Enable</PollsEnable>, </MODULE25> and </ROOTLEVEL>, each ending
        ' in vbCrLf.
        objSQLData = control.ExecuteSQL(1, "SELECT Activated,ModuleID FROM ModulesNPages WHERE ModuleID <> '0' AND ModuleID <> '996' AND ModuleID <> '34' ORDER BY LinkText")

        For Each objAdmin In objSQLData.Tables(0).Rows
            ' Val of the stored ID, so a null or non-numeric ID becomes 0. Settings_Array has no
            ' case for 0 and fills nothing.
            lngModuleID = Val(component.openNull(objAdmin("ModuleID"), False))
            ' The same names and types Settings_Main used, so each index i refers to the field
            ' posted under strVariable(i).
            strVariable = Split(Settings_Array(lngModuleID, "Variable"), "||")
            strX = Split(Settings_Array(lngModuleID, "ValueType"), "||")


            ' Opens the root element once, on the first module row. With no rows, strDFault stays
            ' empty and only the closing </ROOTLEVEL> tag is stored.
            If strDFault = "" Then strDFault = "<ROOTLEVEL>" & vbCrLf

            ' The section tag uses the numeric ID, for example <MODULE12>. The matching closing
            ' tag is added after the settings loop.
            strDFault = strDFault & "<MODULE" & lngModuleID & ">" & vbCrLf
            For i = 0 To UBound(strVariable)


                ' For IDs 1 to 99 for which Serial_Check_Module returns "True", the Activated
                ' column is set from Serial_Information with the posted key. This check sits
                ' inside the per-setting loop, so it repeats once per setting of the module with
                ' the same result. Other IDs are never activated or deactivated by this method.
                If Val(lngModuleID) > 0 And Val(lngModuleID) < 100 And component.Serial_Check_Module(lngModuleID) = "True" Then
                    If component.Serial_Information(lngModuleID, clsFunctions.enSerialReturn.checkModule, strKey) = "True" Then
                        control.ExecuteSQL(0, "UPDATE ModulesNPages SET Activated='1' WHERE ModuleID='" & lngModuleID & "'")
                    Else
                        control.ExecuteSQL(0, "UPDATE ModulesNPages SET Activated='0' WHERE ModuleID='" & lngModuleID & "'")
                    End If
                End If


                ' A setting whose type is Enable, compared in upper case, writes the module's
                ' Enable column. The column becomes 1 only when the posted value is exactly
                ' "Enable". Inactive modules have no panel in the form, so nothing is posted for
                ' them and their Enable column is set to 0.
                If UCase(strX(i)) = "ENABLE" Then
                    If HttpContext.Current.Request(strVariable(i)) = "Enable" Then
                        control.ExecuteSQL(0, "UPDATE ModulesNPages SET Enable='1' WHERE ModuleID='" & lngModuleID & "'")
                    Else
                        control.ExecuteSQL(0, "UPDATE ModulesNPages SET Enable='0' WHERE ModuleID='" & lngModuleID & "'")
                    End If
                End If

                ' A module without settings gives one empty name (Split of ""), which holds no value.
                If strVariable(i) = "" Then Continue For
                ' Activated is read from the row loaded at the start, before the serial updates
                ' above. A module whose activation changes in this save keeps its old treatment
                ' until the next save. Activated modules store the posted value, and others store
                ' the value from Settings_Default_XML. Both are HTML-encoded, which Settings_Main
                ' reverses for text inputs.
                If component.openBoolean(objAdmin("Activated")) Then
                    strDFault = strDFault & "<" & strVariable(i) & ">" & clsEncoding.HTMLEncode(HttpContext.Current.Request(strVariable(i))) & "</" & strVariable(i) & ">" & vbCrLf
                Else
                    strDFault = strDFault & "<" & strVariable(i) & ">" & clsEncoding.HTMLEncode(component.ParseXML(strVariable(i), component.Settings_Default_XML)) & "</" & strVariable(i) & ">" & vbCrLf
                End If
            Next
            ' Closes the section even when the module had no settings, leaving an empty MODULE<ID>
            ' pair in the XML.
            strDFault = strDFault & "</MODULE" & lngModuleID & ">" & vbCrLf

        Next

        objSQLData.Dispose()

        ' Closes the root element after the last module section.
        strDFault = strDFault & "</ROOTLEVEL>" & vbCrLf

        ' Delete first, then insert, so the newly inserted row is the only SETUP row for UserID 0,
        ' carrying the '|0|' patterns Settings_Main searches for. The XML is placed in a quoted
        ' SQL literal after FixWord. The posting date comes from Format_Date with style 6.
        control.ExecuteSQL(0, "DELETE FROM Scripts WHERE ScriptType='SETUP' AND UserID='0'")
        control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,ScriptText,DatePosted,Description) VALUES('|0|','|0|','0','|0|','SETUP','" & component.FixWord(strDFault) & "','" & component.Format_Date(Now(), 6, 0) & "','Website Setup Options')")


        ' Called only after both SQL statements have run, so the cache is cleared once the new row
        ' is stored.
        component.Cache_Remove()

        ' This field is posted only when the form was opened with a ModuleID, and points back to
        ' that module's view. Without it, ADM_Setup_Main's own redirect is the only one.
        If Not component.Request("ReturnPage", True) = "" Then
            Call component.Redirect(component.Request("ReturnPage", True))
        End If
    End Sub

    ''' <summary>
    ''' Builds the left-hand module list and the showHelp script that switches the visible panel.
    ''' Both use the same module filter as Settings_Main, so every id the script touches exists in
    ''' the form.
    ''' </summary>
    Public Function ADM_Show_Contents() As String
        Dim S As New StringBlock
        Dim objSQLData As New DataSet

        Dim objModule As DataRow
        Dim intCount As Integer = 0
        Dim strCode As String = ""
        Dim strSQL As String = ""

        ' showHelp hides every Module<ID> table, listed by name when the page is rendered, then
        ' shows the one passed in and scrolls to the top. If the module list here ever differed
        ' from Settings_Main's, getElementById would return null and the script would stop with an
        ' error.
        S.Send("<script type=""text/javascript"" language=""JavaScript"">")
        S.Send("function showHelp(modid)")
        S.Send("{")

        ' Activated is compared to the number 1 here and to '1' in Settings_Main. The rest of the
        ' WHERE clause and the ordering are the same in both.
        strSQL = "SELECT ModuleID FROM ModulesNPages WHERE Activated=1 AND ModuleID <> '0' AND ModuleID <> '996' AND ModuleID <> '34' ORDER BY LinkText"

        objSQLData = control.ExecuteSQL(1, strSQL)

        For Each objModule In objSQLData.Tables(0).Rows
            S.Send("document.getElementById('Module" & component.openNull(objModule("ModuleID"), False) & "').style.display='none';")
        Next

        objSQLData.Dispose()


        S.Send("document.getElementById(modid).style.display='';")
        S.Send("window.scrollTo(0,0);")
        S.Send("}")
        S.Send("</script>")

        S.Send(component.startTable(0))

        ' Second query over the same modules in the same order, adding LinkText and Enable for the
        ' visible list.
        strSQL = "SELECT ModuleID,LinkText,Enable FROM ModulesNPages WHERE Activated=1 AND ModuleID <> '0' AND ModuleID <> '996' AND ModuleID <> '34' ORDER BY LinkText"

        objSQLData = control.ExecuteSQL(1, strSQL)

        For Each objModule In objSQLData.Tables(0).Rows
            ' intCount numbers the rows and is also passed to drawColumn for each module's cell.
            intCount = intCount + 1
            S.Send(component.startRow(intCount, "", ""))

            strCode = "/cwadmin/admsetup.aspx?DoAction=Main&ModuleID=" & component.openNull(objModule("ModuleID"), False) & "&PortalID=" & component.intPortalID

            ' Modules below 500 and module 995 show a translated Disabled marker when their Enable
            ' column is false. Other IDs, such as 991 to 994 and 997, show only their name. Each
            ' name sits in a span CModule<ID> that the form's onchange handlers bold, and clicking
            ' it calls showHelp for Module<ID>.
            If Val(component.openNull(objModule("ModuleID"), False)) < 500 Then
                S.Send(component.drawColumn(0, intCount, "<span id=""CModule" & component.openNull(objModule("ModuleID"), False) & """>" & component.openNull(objModule("LinkText"), False) & "</span>" & IIf(component.openBoolean(objModule("Enable")), "", " - <b>" & component.LangText("Disabled", True) & "</b>"), False, "", 0, "javascript:showHelp('Module" & component.openNull(objModule("ModuleID"), False) & "')", "", "", "", True, "", "", ""))
            ElseIf Val(component.openNull(objModule("ModuleID"), False)) = 995 Then
                S.Send(component.drawColumn(0, intCount, "<span id=""CModule" & component.openNull(objModule("ModuleID"), False) & """>" & component.openNull(objModule("LinkText"), False) & "</span>" & IIf(component.openBoolean(objModule("Enable")), "", " - <b>" & component.LangText("Disabled", True) & "</b>"), False, "", 0, "javascript:showHelp('Module" & component.openNull(objModule("ModuleID"), False) & "')", "", "", "", True, "", "", ""))
            Else
                S.Send(component.drawColumn(0, intCount, "<span id=""CModule" & component.openNull(objModule("ModuleID"), False) & """>" & component.openNull(objModule("LinkText"), False) & "</span>", False, "", 0, "javascript:showHelp('Module" & component.openNull(objModule("ModuleID"), False) & "')", "", "", "", True, "", "", ""))
            End If

            S.Send(component.endRow)
        Next
        objSQLData.Dispose()

        S.Send(component.endTable)

        Return S.HTMLsource
    End Function

    ''' <summary>
    ''' Hard-coded catalogue of settings for each module ID. Each case fills three parallel arrays
    ''' of equal length: question text, setting name and input type. ReturnValue picks which array
    ''' comes back joined with "||": "Question", "Variable", or anything else for the types. For
    ''' module 25 these give "Enable the polls.", "PollsEnable" and "Enable". IDs without a case
    ''' leave all three arrays unset.
    ''' </summary>
    Public Function Settings_Array(ByVal intModuleID As Long, ByVal ReturnValue As String) As String
        Dim strDescript() As String = Nothing
        Dim strVariable() As String = Nothing
        Dim strX() As String = Nothing
        Dim strReturn As String

        ' Setting names serve as form field names, XML element names and row ids ("tr" plus the
        ' name). Renaming one leaves its old stored value unread, because ParseXML looks values up
        ' by name. Types must match a Case in Settings_Main, or they render as plain textboxes.
        Select Case intModuleID
            Case 1
                ' ReDim Preserve on an array that is still unset simply allocates it. An upper
                ' bound of 0 means one setting. Each case sizes all three arrays to the same
                ' bound.
                ReDim preserve strDescript(0)
                ReDim preserve strVariable(0)
                ReDim preserve strX(0)

                strDescript(0) = "Enable the content rotator."
                strVariable(0) = "CREnable"
                ' This module has no Enable-type setting, so Settings_Save never changes its
                ' Enable column. The YN value stores only Yes or No in the XML.
                strX(0) = "YN"
            Case 2
                ReDim preserve strDescript(2)
                ReDim preserve strVariable(2)
                ReDim preserve strX(2)

                strDescript(0) = "Enable the banner advertisements."
                strDescript(1) = "Enable the statistics so advertisers can lookup their statistics."
                strDescript(2) = "Target window to open the sponsors website in."
                strVariable(0) = "AdsEnable"
                strVariable(1) = "AdsStatsEnable"
                strVariable(2) = "SponsorsTarget"
                ' The Enable type ties this value to the module's Enable column through
                ' Settings_Save. Index 2 is TXT, so a blank target is stored and shown as blank
                ' rather than replaced by the default.
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "TXT"
            Case 3
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Allow searching through individual modules."
                strDescript(1) = "Enable the radius searching."
                strVariable(0) = "SearchModules"
                strVariable(1) = "SearchRadius"
                strX(0) = "YN"
                strX(1) = "YN"
            Case 4
                ReDim preserve strDescript(7)
                ReDim preserve strVariable(7)
                ReDim preserve strX(7)

                strDescript(0) = "Enable the contact page."
                ' Index 1 is TXT, so a blank address is kept blank instead of being replaced by
                ' the default on display, as the question text expects.
                strDescript(1) = "Email address to send the contact form. (Leave blank to use the admin email address)"
                strDescript(2) = "Subject of the message that is sent to the user when they submit your contact form."
                strDescript(3) = "Body of the message that is sent to the user when they submit your form."
                strDescript(4) = "Ask users for their street address."
                strDescript(5) = "Ask users for their city, state, and zipcode."
                strDescript(6) = "Ask users for their phone number."
                strDescript(7) = "Ask users for their fax number."
                strVariable(0) = "ContactEnable"
                strVariable(1) = "ContactEmail"
                strVariable(2) = "ContactEmailSubject"
                strVariable(3) = "ContactEmailBody"
                strVariable(4) = "ContactStreetAddress"
                strVariable(5) = "ContactAddress"
                strVariable(6) = "ContactPhoneNumber"
                strVariable(7) = "ContactFaxNumber"
                strX(0) = "Enable"
                strX(1) = "TXT"
                strX(2) = "TXT"
                ' TXTBX renders as a textarea. The value is HTML-encoded on save and decoded on
                ' display.
                strX(3) = "TXTBX"
                strX(4) = "YN"
                strX(5) = "YN"
                strX(6) = "YN"
                strX(7) = "YN"
            Case 5
                ReDim preserve strDescript(5)
                ReDim preserve strVariable(5)
                ReDim preserve strX(5)

                strDescript(0) = "Enable the discount system."
                strDescript(1) = "Display the top 10 newest coupons."
                strDescript(2) = "Enable discount code in the shopping cart."
                strDescript(3) = "Show a default bar code image if one isn't uploaded."
                strDescript(4) = "Show the State/Province dropdown."
                strDescript(5) = "Show the Country dropdown."
                strVariable(0) = "DiscountsEnable"
                strVariable(1) = "DiscountsDisplayNewest"
                strVariable(2) = "DiscountsEnableCode"
                strVariable(3) = "DiscountsDefaultBar"
                strVariable(4) = "DiscountsStateDrop"
                strVariable(5) = "DiscountsCountryDrop"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "YN"
                strX(3) = "YN"
                strX(4) = "YN"
                strX(5) = "YN"
            Case 6
                ReDim preserve strDescript(4)
                ReDim preserve strVariable(4)
                ReDim preserve strX(4)

                strDescript(0) = "Enable the portal software reseller module."
                strDescript(1) = "Enter baseline ASP price. (Enter ""0"" to disable)"
                strDescript(2) = "Enter the baseline ASP setup price. (Enter ""0"" to disable)"
                strDescript(3) = "Enter self installed price. (Enter ""0"" to disable)"
                strDescript(4) = "Do you offer the individual modules."
                strVariable(0) = "VAREnable"
                strVariable(1) = "VARASPPrice"
                strVariable(2) = "VARASPSETUP"
                strVariable(3) = "VARSIPrice"
                strVariable(4) = "VARIndMods"
                strX(0) = "Enable"
                ' Indexes 1 to 3 are NUM and render as short textboxes. Per the question texts,
                ' "0" turns each price off.
                strX(1) = "NUM"
                strX(2) = "NUM"
                strX(3) = "NUM"
                strX(4) = "YN"
            Case 7
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the user pages."
                strDescript(1) = "Allow users to have a template for each page they create."
                strVariable(0) = "UPagesEnable"
                strVariable(1) = "UPagesTemplate"
                strX(0) = "Enable"
                strX(1) = "YN"
            Case 8
                ReDim preserve strDescript(3)
                ReDim preserve strVariable(3)
                ReDim preserve strX(3)

                strDescript(0) = "Enable the user comments."
                strDescript(1) = "Enable the user rating system."
                strDescript(2) = "Show the rating graph when viewing a listing."
                strDescript(3) = "Enable the Facebook Like button."
                strVariable(0) = "CNRCEnable"
                strVariable(1) = "CNRREnable"
                strVariable(2) = "RGraphEnable"
                strVariable(3) = "FacebookLike"
                strX(0) = "YN"
                strX(1) = "YN"
                strX(2) = "YN"
                strX(3) = "YN"
            Case 9
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the frequency asked questions."
                strDescript(1) = "Show 10 newest FAQ's."
                strVariable(0) = "FAQEnable"
                strVariable(1) = "FAQNewest"
                strX(0) = "Enable"
                strX(1) = "YN"
            Case 10
                ReDim preserve strDescript(5)
                ReDim preserve strVariable(5)
                ReDim preserve strX(5)

                strDescript(0) = "Enable the file libraries."
                strDescript(1) = "Display the 10 newest file uploads on your main file library page."
                strDescript(2) = "Display the most popular file downloads on your main file library page."
                strDescript(3) = "Maximum upload size in the file libraries. (MB)"
                strDescript(4) = "Force users to download audio/video files?"
                strDescript(5) = "Allow users to add audio to their profile?"
                strVariable(0) = "LibraryEnable"
                strVariable(1) = "LibraryDisplayNewest"
                strVariable(2) = "LibraryDisplayPopular"
                strVariable(3) = "LibraryMaxUpload"
                strVariable(4) = "LibraryDownload"
                strVariable(5) = "LibraryAudioPro"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "YN"
                strX(3) = "NUM"
                strX(4) = "YN"
                strX(5) = "YN"
            Case 12
                ReDim preserve strDescript(4)
                ReDim preserve strVariable(4)
                ReDim preserve strX(4)

                strDescript(0) = "Enable the forums."
                strDescript(1) = "Days till old messages get deleted."
                strDescript(2) = "Display the 10 newest forum postings on the main forums page."
                strDescript(3) = "Enable your users to edit their posts."
                strDescript(4) = "Allow users to upload an attachment in their topic."
                strVariable(0) = "ForumsEnable"
                strVariable(1) = "ForumsDeleteDays"
                strVariable(2) = "ForumsDisplayNewest"
                strVariable(3) = "ForumsUsersEdit"
                strVariable(4) = "ForumsAttachment"
                strX(0) = "Enable"
                strX(1) = "NUM"
                strX(2) = "YN"
                strX(3) = "YN"
                strX(4) = "YN"
            Case 13
                ReDim preserve strDescript(2)
                ReDim preserve strVariable(2)
                ReDim preserve strX(2)

                strDescript(0) = "Enable the forms module."
                strDescript(1) = "Form for users to fill out when signing up."
                strDescript(2) = "Form for users to fill out when logging in."
                strVariable(0) = "FormsEnable"
                strVariable(1) = "FormsSignup"
                strVariable(2) = "FormsLogin"
                strX(0) = "Enable"
                ' FORM type lists available forms. The blank option stores no form for signup or
                ' login.
                strX(1) = "FORM"
                strX(2) = "FORM"
            Case 14
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the guestbook."
                strDescript(1) = "Days till old messages get deleted."
                strVariable(0) = "GuestbookEnable"
                strVariable(1) = "GuestbookDeleteDays"
                strX(0) = "Enable"
                strX(1) = "NUM"
            Case 15
                ReDim preserve strDescript(0)
                ReDim preserve strVariable(0)
                ReDim preserve strX(0)

                strDescript(0) = "Symbols to display. (Separate the symbols by commas)"
                strVariable(0) = "StocksSymbols"
                strX(0) = "TXT"
            Case 17
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the messenger."
                strDescript(1) = "Days till old messages gets deleted."
                strVariable(0) = "MessengerEnable"
                strVariable(1) = "MessengerDeleteDays"
                strX(0) = "Enable"
                strX(1) = "NUM"
            Case 18
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the match maker."
                strDescript(1) = "Number of pictures a user can upload."
                strVariable(0) = "MatchEnable"
                strVariable(1) = "MatchPicNo"
                strX(0) = "Enable"
                strX(1) = "NUM"
            Case 19
                ReDim preserve strDescript(2)
                ReDim preserve strVariable(2)
                ReDim preserve strX(2)

                strDescript(0) = "Enable the links page."
                strDescript(1) = "Display the 10 newest links on your links page."
                strDescript(2) = "Display the most popular links on your links page."
                strVariable(0) = "LinksEnable"
                strVariable(1) = "LinksDisplayNewest"
                strVariable(2) = "LinksDisplayPopular"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "YN"
            Case 20
                ReDim preserve strDescript(10)
                ReDim preserve strVariable(10)
                ReDim preserve strX(10)

                strDescript(0) = "Enable the business directory."
                strDescript(1) = "Display the 10 newest business on the main page."
                strDescript(2) = "Allow businesses to use a photo album for additional images if the photo album module is enabled."
                strDescript(3) = "Maximum number of categories a listing can choose when posting a business."
                strDescript(4) = "Show business contact name when displaying a business."
                strDescript(5) = "Show email address when displaying a business."
                strDescript(6) = "Show 2 columns when listing businesses."
                strDescript(7) = "Select a business listing layout."
                strDescript(8) = "Allow users to claim listings. (Members must verify the contact email assigned to the business)"
                strDescript(9) = "Show user photo albums when displaying a business."
                strDescript(10) = "Get address information from the user instead of allowing a user to enter a business address."
                strVariable(0) = "BusinessEnable"
                strVariable(1) = "BusinessDisplayNewest"
                strVariable(2) = "BusinessPhotos"
                strVariable(3) = "BusinessMaxCat"
                strVariable(4) = "BusinessContact"
                strVariable(5) = "BusinessEmail"
                strVariable(6) = "Business2Col"
                strVariable(7) = "BusinessLayout"
                strVariable(8) = "BusinessClaim"
                strVariable(9) = "BusinessPhotoAlbum"
                strVariable(10) = "BusinessUserAddress"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "YN"
                strX(3) = "NUM"
                strX(4) = "YN"
                strX(5) = "YN"
                strX(6) = "YN"
                ' BIZLAYOUT offers only layouts 1 and 2.
                strX(7) = "BIZLAYOUT"
                strX(8) = "YN"
                strX(9) = "YN"
                strX(10) = "YN"
            Case 23
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the news."
                strDescript(1) = "Days till old news gets deleted."
                strVariable(0) = "NewsEnable"
                strVariable(1) = "NewsDeleteDays"
                strX(0) = "Enable"
                strX(1) = "NUM"
            Case 24
                ReDim preserve strDescript(2)
                ReDim preserve strVariable(2)
                ReDim preserve strX(2)

                strDescript(0) = "Enable the newsletters."
                strDescript(1) = "Removal text to display on the bottom of your newsletters."
                strDescript(2) = "Email to send newsletters from. (One email per a line)"
                strVariable(0) = "NewsLetEnable"
                strVariable(1) = "NewsletRemoveText"
                strVariable(2) = "NewsletFromEmail"
                strX(0) = "Enable"
                strX(1) = "TXT"
                strX(2) = "TXTBX"
            Case 25
                ReDim preserve strDescript(0)
                ReDim preserve strVariable(0)
                ReDim preserve strX(0)

                strDescript(0) = "Enable the polls."
                strVariable(0) = "PollsEnable"
                strX(0) = "Enable"
            Case 26
                ReDim preserve strDescript(3)
                ReDim preserve strVariable(3)
                ReDim preserve strX(3)

                strDescript(0) = "Enable the web page counter on your main page."
                strDescript(1) = "Image of your counter text."
                strDescript(2) = "Text before your counter image."
                strDescript(3) = "Text after your counter image."
                strVariable(0) = "StatsEnableCounter"
                strVariable(1) = "StatsCounterImage"
                strVariable(2) = "StatsBeforeText"
                strVariable(3) = "StatsAfterText"
                strX(0) = "YN"
                ' WSCNTR renders the 23 counter images as radio buttons. The stored value is the
                ' image number.
                strX(1) = "WSCNTR"
                strX(2) = "TXT"
                strX(3) = "TXT"
            Case 27
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the live support."
                strDescript(1) = "Email to send contact form to if no one is online."
                strVariable(0) = "LSupportEnable"
                strVariable(1) = "LSupportEmail"
                strX(0) = "Enable"
                strX(1) = "TXT"
            Case 28
                ReDim preserve strDescript(0)
                ReDim preserve strVariable(0)
                ReDim preserve strX(0)

                strDescript(0) = "Enable the photo albums."
                strVariable(0) = "PhotosEnable"
                strX(0) = "Enable"
            Case 31
                ReDim preserve strDescript(5)
                ReDim preserve strVariable(5)
                ReDim preserve strX(5)

                strDescript(0) = "Enable the auction."
                strDescript(1) = "Display the 10 newest ad postings."
                strDescript(2) = "Enter the days till an ad gets deleted."
                strDescript(3) = "Subject of the email when someone posts a new ad."
                strDescript(4) = "Body of the email message when someone posts a new ad."
                strDescript(5) = "Maximum quantity a user can sell at a time."
                strVariable(0) = "AuctionEnable"
                strVariable(1) = "AuctionDisplayNewest"
                strVariable(2) = "AuctionDeleteDays"
                strVariable(3) = "AuctionEmailSubject"
                strVariable(4) = "AuctionEmailBody"
                strVariable(5) = "AuctionQuantity"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "NUM"
                strX(3) = "TXT"
                strX(4) = "TXTBX"
                strX(5) = "NUM"
            Case 32
                ReDim preserve strDescript(5)
                ReDim preserve strVariable(5)
                ReDim preserve strX(5)

                strDescript(0) = "Enable the real estate module."
                strDescript(1) = "Display the 10 newest properties."
                strDescript(2) = "Display the 10 newest properties for rent."
                strDescript(3) = "Display the 10 newest properties for sale."
                strDescript(4) = "Show the State/Province dropdown."
                strDescript(5) = "Show the Country dropdown."
                strVariable(0) = "RStateEnable"
                strVariable(1) = "RStateDisplayNewest"
                strVariable(2) = "RStateNewestRent"
                strVariable(3) = "RStateNewestSale"
                strVariable(4) = "RStateStateDrop"
                strVariable(5) = "RStateCountryDrop"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "YN"
                strX(3) = "YN"
                strX(4) = "YN"
                strX(5) = "YN"
            Case 33
                ReDim preserve strDescript(16)
                ReDim preserve strVariable(16)
                ReDim preserve strX(16)

                strDescript(0) = "Go to this page when a user logs into the web site."
                strDescript(1) = "Show the memberships tab by default."
                strDescript(2) = "Show the order status tab by default."
                strDescript(3) = "Show the ad stats tab by default."
                strDescript(4) = "Show the friends tab by default."
                strDescript(5) = "Show the favorites tab by default."
                strDescript(6) = "Show the affiliate tabs by default."
                strDescript(7) = "Show the messenger tab by default."
                strDescript(8) = "Show the profile tab by default."
                strDescript(9) = "Show the blogs tab by default."
                strDescript(10) = "Show the forums tab by default."
                strDescript(11) = "Show the main page tab by default."
                strDescript(12) = "Allow users to customize their personal page."
                strDescript(13) = "Default page a user will go to when entering their account."
                strDescript(14) = "Enable the friends list."
                strDescript(15) = "Overwrite default login page with URL. (Leave blank to disable)"
                strDescript(16) = "Show points that a user has in the account info page."
                strVariable(0) = "PersonalLogin"
                strVariable(1) = "PPShowMemberships"
                strVariable(2) = "PPShowOrders"
                strVariable(3) = "PPShowAdStats"
                strVariable(4) = "PPShowFriends"
                strVariable(5) = "PPShowFavorites"
                strVariable(6) = "PPShowAffiliate"
                strVariable(7) = "PPShowMessenger"
                strVariable(8) = "PPShowProfile"
                strVariable(9) = "PPShowBlogs"
                strVariable(10) = "PPShowForums"
                strVariable(11) = "PPShowMain"
                strVariable(12) = "PPAllowCustom"
                strVariable(13) = "PPDefaultPage"
                strVariable(14) = "FriendsEnable"
                strVariable(15) = "LoginURL"
                strVariable(16) = "ShowPoints"
                strX(0) = "YN"
                strX(1) = "YN"
                strX(2) = "YN"
                strX(3) = "YN"
                strX(4) = "YN"
                strX(5) = "YN"
                strX(6) = "YN"
                strX(7) = "YN"
                strX(8) = "YN"
                strX(9) = "YN"
                strX(10) = "YN"
                strX(11) = "YN"
                strX(12) = "YN"
                ' PPAGE at index 13 stores one of the fixed page keys. Module 33 is also the ID
                ' that makes ADM_Setup_Main use the side-list layout.
                strX(13) = "PPAGE"
                strX(14) = "YN"
                strX(15) = "TXT"
                strX(16) = "YN"
            Case 35
                ReDim preserve strDescript(4)
                ReDim preserve strVariable(4)
                ReDim preserve strX(4)

                strDescript(0) = "Enable the articles module."
                strDescript(1) = "Display the 10 newest articles."
                strDescript(2) = "Show dates when displaying articles."
                strDescript(3) = "Sort articles by title."
                strDescript(4) = "Show profile picture when displaying an article."
                strVariable(0) = "ArticlesEnable"
                strVariable(1) = "Articles10Newest"
                strVariable(2) = "ArticleShowDate"
                strVariable(3) = "ArticleSortTitle"
                strVariable(4) = "ArticleShowPic"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "YN"
                strX(3) = "YN"
                strX(4) = "YN"
            Case 36
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the user reviews."
                strDescript(1) = "Number of reviews to show per a page."
                strVariable(0) = "ReviewsEnable"
                strVariable(1) = "ReviewsPerPage"
                strX(0) = "Enable"
                strX(1) = "NUM"
            Case 37
                ReDim preserve strDescript(0)
                ReDim preserve strVariable(0)
                ReDim preserve strX(0)

                strDescript(0) = "Enable the E-Learning."
                strVariable(0) = "ELearningEnable"
                strX(0) = "Enable"
            Case 39
                ReDim preserve strDescript(9)
                ReDim preserve strVariable(9)
                ReDim preserve strX(9)

                strDescript(0) = "Enable the affiliate module."
                strDescript(1) = "Level 1 Percentage"
                strDescript(2) = "Level 2 Percentage"
                strDescript(3) = "Level 3 Percentage"
                strDescript(4) = "Level 4 Percentage"
                strDescript(5) = "Level 5 Percentage"
                strDescript(6) = "Allow users to enter affiliate in signup form."
                strDescript(7) = "Require affiliate to be entered on signup form"
                strDescript(8) = "Text to show on the affiliate image page. (HTML is supported)"
                strDescript(9) = "Page to return users to when they click the affiliate image."
                strVariable(0) = "AffiliateEnable"
                strVariable(1) = "AffiliateLVL1"
                strVariable(2) = "AffiliateLVL2"
                strVariable(3) = "AffiliateLVL3"
                strVariable(4) = "AffiliateLVL4"
                strVariable(5) = "AffiliateLVL5"
                strVariable(6) = "AffiliateSignup"
                strVariable(7) = "AffiliateIDReq"
                strVariable(8) = "AffiliateImageText"
                strVariable(9) = "AffiliateReturnPage"
                strX(0) = "Enable"
                strX(1) = "NUM"
                strX(2) = "NUM"
                strX(3) = "NUM"
                strX(4) = "NUM"
                strX(5) = "NUM"
                strX(6) = "YN"
                strX(7) = "YN"
                strX(8) = "TXTBX"
                ' WPAGES2 at index 9 stores a built-in page URL, signup.aspx, or blank for the
                ' home page.
                strX(9) = "WPAGES2"
            Case 40
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the hot or not."
                strDescript(1) = "Allow pictures from the user profiles."
                strVariable(0) = "HotNotEnable"
                strVariable(1) = "HotNotProfiles"
                strX(0) = "Enable"
                strX(1) = "YN"
            Case 41
                ReDim preserve strDescript(5)
                ReDim preserve strVariable(5)
                ReDim preserve strX(5)

                strDescript(0) = "Enable the shopping mall."
                strDescript(1) = "Enable the wish list."
                strDescript(2) = "Enable current sales page."
                strDescript(3) = "Show the sale image if an item is on sale on the detail page."
                strDescript(4) = "Electronic email header."
                strDescript(5) = "Display the 10 newest products on your main shopping mall page."
                strVariable(0) = "ShopMallEnable"
                strVariable(1) = "ShopMallWishList"
                strVariable(2) = "ShopMallSalesPage"
                strVariable(3) = "ShopMallSaleImage"
                strVariable(4) = "ShopMallElectronic"
                strVariable(5) = "ShopMallDisplayNewest"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "YN"
                strX(3) = "YN"
                strX(4) = "TXT"
                strX(5) = "YN"
            Case 42
                ReDim preserve strDescript(0)
                ReDim preserve strVariable(0)
                ReDim preserve strX(0)

                strDescript(0) = "Enable the teleconference."
                strVariable(0) = "TeleEnable"
                strX(0) = "Enable"
            Case 43
                ReDim preserve strDescript(4)
                ReDim preserve strVariable(4)
                ReDim preserve strX(4)

                strDescript(0) = "Enable the refer a friend module."
                strDescript(1) = "Display the top 10 referrals on your refer a friend page."
                strDescript(2) = "Allow your users to lookup statistics."
                strDescript(3) = "Subject of the email a user will see when they have been referred to your site."
                strDescript(4) = "Body of the email message that a user will see when they have been referred to your site."
                strVariable(0) = "ReferEnable"
                strVariable(1) = "ReferDisplayTop"
                strVariable(2) = "ReferDisplayStats"
                strVariable(3) = "ReferEmailSubject"
                strVariable(4) = "ReferEmailBody"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "YN"
                strX(3) = "TXT"
                strX(4) = "TXTBX"
            Case 44
                ReDim preserve strDescript(8)
                ReDim preserve strVariable(8)
                ReDim preserve strX(8)

                strDescript(0) = "Enable the classified ads."
                strDescript(1) = "Display the 10 newest ad postings."
                strDescript(2) = "Enter the days till an ad gets deleted."
                strDescript(3) = "Subject of the email when someone posts a new ad."
                strDescript(4) = "Body of the email message when someone posts a new ad."
                strDescript(5) = "Disable the buy now button."
                strDescript(6) = "Do not show username."
                strDescript(7) = "Allow users to receive new postings via email."
                strDescript(8) = "Default view when listing the ads."
                strVariable(0) = "ClassifiedEnable"
                strVariable(1) = "ClassifiedDisplayNewest"
                strVariable(2) = "ClassifiedDeleteDays"
                strVariable(3) = "ClassifiedEmailSubject"
                strVariable(4) = "ClassifiedEmailBody"
                strVariable(5) = "ClassifiedBuy"
                strVariable(6) = "ClassifiedNoUser"
                strVariable(7) = "ClassifiedNewPostings"
                strVariable(8) = "ClassifiedDefView"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "NUM"
                strX(3) = "TXT"
                strX(4) = "TXTBX"
                strX(5) = "YN"
                strX(6) = "YN"
                strX(7) = "YN"
                ' DEFVIEW stores Grid or Gallery as the default listing view.
                strX(8) = "DEFVIEW"
            Case 45
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the sports manager."
                strDescript(1) = "The name of your conference."
                strVariable(0) = "SportsEnable"
                strVariable(1) = "SportsConference"
                strX(0) = "Enable"
                strX(1) = "TXT"
            Case 46
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the event calendar."
                strDescript(1) = "Show events to the right side of the calendar view."
                strVariable(0) = "EventsEnable"
                strVariable(1) = "EventsSide"
                strX(0) = "Enable"
                strX(1) = "YN"
            Case 47
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the online games."
                strDescript(1) = "Enable the game images."
                strVariable(0) = "GamesEnable"
                strVariable(1) = "GamesImagesEnable"
                strX(0) = "Enable"
                strX(1) = "YN"
            Case 48
                ReDim preserve strDescript(3)
                ReDim preserve strVariable(3)
                ReDim preserve strX(3)

                strDescript(0) = "Enable the job listings."
                strDescript(1) = "Display the 10 newest job postings."
                strDescript(2) = "Do not show username."
                strDescript(3) = "Days to keep job listings."
                strVariable(0) = "JobListEnable"
                strVariable(1) = "JobListDisplayNewest"
                strVariable(2) = "JobListNoUser"
                strVariable(3) = "JobListExpire"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "YN"
                strX(3) = "NUM"
            Case 49
                ReDim preserve strDescript(2)
                ReDim preserve strVariable(2)
                ReDim preserve strX(2)

                strDescript(0) = "Enable the alumni relations."
                strDescript(1) = "Show the State/Province dropdown."
                strDescript(2) = "Show the County dropdown."
                strVariable(0) = "AlumniEnable"
                strVariable(1) = "AlumniState"
                strVariable(2) = "AlumniCounty"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "YN"
            Case 50
                ReDim preserve strDescript(0)
                ReDim preserve strVariable(0)
                ReDim preserve strX(0)

                strDescript(0) = "Enable the speakers bureau."
                strVariable(0) = "SpeakerEnable"
                strX(0) = "Enable"
            Case 51
                ReDim preserve strDescript(2)
                ReDim preserve strVariable(2)
                ReDim preserve strX(2)

                strDescript(0) = "Enable the postcards."
                strDescript(1) = "Header for the postcards when they are sent. (Can use HTML)"
                strDescript(2) = "Footer for the postcards when they are sent. (Can use HTML)"
                strVariable(0) = "PostcardsEnable"
                strVariable(1) = "PostcardsHeader"
                strVariable(2) = "PostcardsFooter"
                strX(0) = "Enable"
                strX(1) = "TXTBX"
                strX(2) = "TXTBX"
            Case 52
                ReDim preserve strDescript(1)
                ReDim preserve strVariable(1)
                ReDim preserve strX(1)

                strDescript(0) = "Enable the photo gallery."
                strDescript(1) = "Enable the photo gallery ratings."
                strVariable(0) = "GalleryEnable"
                strVariable(1) = "GalleryRating"
                strX(0) = "Enable"
                strX(1) = "YN"
            Case 53
                ReDim preserve strDescript(8)
                ReDim preserve strVariable(8)
                ReDim preserve strX(8)

                strDescript(0) = "Enable the vTiger integration."
                strDescript(1) = "vTiger website URL."
                strDescript(2) = "vTiger default administrator username."
                strDescript(3) = "vTiger default administrator encrypted password."
                strDescript(4) = "Automatically add new signup's as leads."
                strDescript(5) = "Automatically add new products in the shopping mall to vTiger."
                strDescript(6) = "Automatically add new orders as vTiger accounts/contacts."
                strDescript(7) = "Automatically add invoices to new orders."
                strDescript(8) = "Allow logged in users to submit support tickets."
                strVariable(0) = "vTigerEnable"
                strVariable(1) = "vTigerURL"
                strVariable(2) = "vTigerAdmin"
                strVariable(3) = "vTigerPass"
                strVariable(4) = "vTigerSignup"
                strVariable(5) = "vTigerProducts"
                strVariable(6) = "vTigerContacts"
                strVariable(7) = "vTigerInvoices"
                strVariable(8) = "vTigerTickets"
                strX(0) = "Enable"
                ' Indexes 1 to 3 are TXT, so blank values stay blank on display instead of falling
                ' back to defaults.
                strX(1) = "TXT"
                strX(2) = "TXT"
                strX(3) = "TXT"
                strX(4) = "YN"
                strX(5) = "YN"
                strX(6) = "YN"
                strX(7) = "YN"
                strX(8) = "YN"
            Case 54
                ReDim preserve strDescript(5)
                ReDim preserve strVariable(5)
                ReDim preserve strX(5)

                strDescript(0) = "Enable the Asterisk integration."
                strDescript(1) = "Asterisk Address."
                strDescript(2) = "Asterisk Port Number"
                strDescript(3) = "Asterisk Admin Username."
                strDescript(4) = "Asterisk Admin Password."
                strDescript(5) = "Click to call extension (Leave blank to disable)"
                strVariable(0) = "AsteriskEnable"
                strVariable(1) = "AsteriskAddress"
                strVariable(2) = "AsteriskPort"
                strVariable(3) = "AsteriskUser"
                strVariable(4) = "AsteriskPass"
                strVariable(5) = "AsteriskC2C"
                strX(0) = "Enable"
                strX(1) = "TXT"
                strX(2) = "TXT"
                strX(3) = "TXT"
                strX(4) = "TXT"
                strX(5) = "TXT"
            Case 55
                ReDim preserve strDescript(0)
                ReDim preserve strVariable(0)
                ReDim preserve strX(0)

                strDescript(0) = "Enable the weather forecast."
                strVariable(0) = "WeatherEnable"
                strX(0) = "Enable"
            Case 56
                ReDim preserve strDescript(0)
                ReDim preserve strVariable(0)
                ReDim preserve strX(0)

                strDescript(0) = "Enable the international news."
                strVariable(0) = "INewsEnable"
                strX(0) = "Enable"
            Case 57
                ReDim preserve strDescript(0)
                ReDim preserve strVariable(0)
                ReDim preserve strX(0)

                strDescript(0) = "Enable the horoscopes."
                strVariable(0) = "HoroscopesEnable"
                strX(0) = "Enable"
            Case 58
                ReDim preserve strDescript(4)
                ReDim preserve strVariable(4)
                ReDim preserve strX(4)

                strDescript(0) = "Enable the PC Recruiter integration."
                strDescript(1) = "PC Recruiter domain name. (EX: domain.com)"
                strDescript(2) = "PC Recruiter database ID."
                strDescript(3) = "PC Recruiter admin username."
                strDescript(4) = "PC Recruiter admin password."
                strVariable(0) = "PCREnable"
                strVariable(1) = "PCRDomain"
                strVariable(2) = "PCRDBID"
                strVariable(3) = "PCRUser"
                strVariable(4) = "PCRPass"
                strX(0) = "Enable"
                strX(1) = "TXT"
                strX(2) = "TXT"
                strX(3) = "TXT"
                strX(4) = "TXT"
            Case 59
                ReDim preserve strDescript(3)
                ReDim preserve strVariable(3)
                ReDim preserve strX(3)

                strDescript(0) = "Enable the SugarCRM integration."
                strDescript(1) = "SugarCRM website URL."
                strDescript(2) = "SugarCRM default administrator username."
                strDescript(3) = "SugarCRM default administrator encrypted password."
                strVariable(0) = "SugarCRMEnable"
                strVariable(1) = "SugarCRMURL"
                strVariable(2) = "SugarCRMAdmin"
                strVariable(3) = "SugarCRMPass"
                strX(0) = "Enable"
                strX(1) = "TXT"
                strX(2) = "TXT"
                strX(3) = "TXT"
            Case 60
                ReDim preserve strDescript(3)
                ReDim preserve strVariable(3)
                ReDim preserve strX(3)

                strDescript(0) = "Enable the portals."
                strDescript(1) = "Master site domain name. (EX: domain.com)"
                strDescript(2) = "Share user profiles among all portals."
                strDescript(3) = "Enable the Site Looks to portal administrators."
                strVariable(0) = "PortalsEnable"
                strVariable(1) = "PortalMasterDomain"
                strVariable(2) = "PortalProfiles"
                strVariable(3) = "PortalSiteLooks"
                strX(0) = "Enable"
                strX(1) = "TXT"
                strX(2) = "YN"
                strX(3) = "YN"
            Case 61
                ReDim preserve strDescript(0)
                ReDim preserve strVariable(0)
                ReDim preserve strX(0)

                strDescript(0) = "Enable the blogger."
                strVariable(0) = "BlogsEnable"
                strX(0) = "Enable"
            Case 62
                ReDim preserve strDescript(15)
                ReDim preserve strVariable(15)
                ReDim preserve strX(15)

                strDescript(0) = "Enable the auction."
                strDescript(1) = "Display the latest items that are ending."
                strDescript(2) = "Hours an item will be up for auction."
                strDescript(3) = "Minutes an item will come down from price to meet reserve."
                strDescript(4) = "Seconds that will be added when an item is bidded on."
                strDescript(5) = "Number of bids a user to place on one item."
                strDescript(6) = "Auction Start Day."
                strDescript(7) = "Auction End Day."
                strDescript(8) = "Auction Start Time."
                strDescript(9) = "Auction End Time."
                strDescript(10) = "Auction Start Day 2."
                strDescript(11) = "Auction End Day 2."
                strDescript(12) = "Auction Start Time 2."
                strDescript(13) = "Auction End Time 2."
                strDescript(14) = "Number of items to show on a row."
                strDescript(15) = "Number of rows to show."
                strVariable(0) = "CAuctionEnable"
                strVariable(1) = "CAuctionNewest"
                strVariable(2) = "CAuctionPostHours"
                strVariable(3) = "CAuctionMinutesCountdown"
                strVariable(4) = "CAuctionSecondsBidded"
                strVariable(5) = "CAuctionNumBids"
                strVariable(6) = "CAuctionStartDay"
                strVariable(7) = "CAuctionEndDay"
                strVariable(8) = "CAuctionStartTime"
                strVariable(9) = "CAuctionEndTime"
                strVariable(10) = "CAuctionStartDay2"
                strVariable(11) = "CAuctionEndDay2"
                strVariable(12) = "CAuctionStartTime2"
                strVariable(13) = "CAuctionEndTime2"
                strVariable(14) = "CAuctionNumItems"
                strVariable(15) = "CAuctionNumRows"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "NUM"
                strX(3) = "NUM"
                strX(4) = "NUM"
                strX(5) = "NUM"
                ' Indexes 6 to 13 form two start/end windows made of DAY and TIME pairs. They are
                ' stored as three-letter day codes and hourly times such as "1:00 pm".
                strX(6) = "DAY"
                strX(7) = "DAY"
                strX(8) = "TIME"
                strX(9) = "TIME"
                strX(10) = "DAY"
                strX(11) = "DAY"
                strX(12) = "TIME"
                strX(13) = "TIME"
                strX(14) = "NUM"
                strX(15) = "NUM"
            Case 63
                ReDim preserve strDescript(12)
                ReDim preserve strVariable(12)
                ReDim preserve strX(12)

                strDescript(0) = "Enable the user profiles."
                strDescript(1) = "Ask users when they signup to fill out their profile."
                strDescript(2) = "Number of pictures a user can upload."
                strDescript(3) = "Enable the match maker."
                strDescript(4) = "Require profile after signup."
                strDescript(5) = "Allow HTML code in the user comments."
                strDescript(6) = "Require members to upload a picture when creating a profile."
                strDescript(7) = "Use 2 column profile view."
                strDescript(8) = "Profile Type 1. (Leave blank to disable)"
                strDescript(9) = "Profile Type 2. (Leave blank to disable)"
                strDescript(10) = "Profile Type 3. (Leave blank to disable)"
                strDescript(11) = "Show user's first name instead of their username"
                strDescript(12) = "Show user's last name instead of their username"
                strVariable(0) = "ProfilesEnable"
                strVariable(1) = "ProfilesAskSignup"
                strVariable(2) = "ProfilesPicNo"
                strVariable(3) = "ProfilesMatch"
                strVariable(4) = "ProfileRequired"
                strVariable(5) = "ProfilesHTMLC"
                strVariable(6) = "ProfilesRPic"
                strVariable(7) = "Profiles2Col"
                strVariable(8) = "ProfilesType1"
                strVariable(9) = "ProfilesType2"
                strVariable(10) = "ProfilesType3"
                strVariable(11) = "ProfilesFName"
                strVariable(12) = "ProfilesLName"
                strX(0) = "Enable"
                strX(1) = "YN"
                strX(2) = "NUM"
                strX(3) = "YN"
                strX(4) = "YN"
                strX(5) = "YN"
                strX(6) = "YN"
                strX(7) = "YN"
                ' The three profile type names are TXT, so leaving one blank keeps it blank, which
                ' the question texts describe as disabling it.
                strX(8) = "TXT"
                strX(9) = "TXT"
                strX(10) = "TXT"
                strX(11) = "YN"
                strX(12) = "YN"
            Case 65
                ReDim preserve strDescript(5)
                ReDim preserve strVariable(5)
                ReDim preserve strX(5)

                strDescript(0) = "Enable the vouchers."
                strDescript(1) = "Numbers of days to add to the valid from date when a user purchases a voucher."
                strDescript(2) = "Number of days until a voucher expires"
                strDescript(3) = "Voucher post agreement"
                strDescript(4) = "Voucher buy agreement"
                strDescript(5) = "Display the top 10 newest vouchers"
                strVariable(0) = "VoucherEnable"
                strVariable(1) = "VoucherDaysAdd"
                strVariable(2) = "VoucherExpireDays"
                strVariable(3) = "VoucherAgreement"
                strVariable(4) = "VoucherAgreementBuy"
                strVariable(5) = "VoucherTop10"
                strX(0) = "Enable"
                strX(1) = "NUM"
                strX(2) = "NUM"
                strX(3) = "TXTBX"
                strX(4) = "TXTBX"
                strX(5) = "YN"
            Case 991
                ReDim preserve strDescript(10)
                ReDim preserve strVariable(10)
                ReDim preserve strX(10)

                strDescript(0) = "Full name of the administrator."
                strDescript(1) = "Administrator email address."
                strDescript(2) = "Your company name."
                strDescript(3) = "Your company slogan."
                strDescript(4) = "Your company phone number."
                strDescript(5) = "Your company street address."
                strDescript(6) = "City your company is located in."
                strDescript(7) = "State your company is located in."
                strDescript(8) = "Your company zip code."
                strDescript(9) = "Your company country code."
                strDescript(10) = "Twitter User Name."
                strVariable(0) = "AdminFullName"
                strVariable(1) = "AdminEmailAddress"
                strVariable(2) = "CompanyName"
                strVariable(3) = "CompanySlogan"
                strVariable(4) = "CompanyPhone"
                strVariable(5) = "CompanyAddressLine1"
                strVariable(6) = "CompanyCity"
                strVariable(7) = "CompanyState"
                strVariable(8) = "CompanyZipCode"
                strVariable(9) = "CompanyCountry"
                strVariable(10) = "TwitterUsername"
                strX(0) = "TXT"
                strX(1) = "TXT"
                strX(2) = "TXT"
                strX(3) = "TXT"
                strX(4) = "TXT"
                strX(5) = "TXT"
                strX(6) = "TXT"
                strX(7) = "TXT"
                strX(8) = "TXT"
                ' COUNTRY at index 9 is rendered by insCountryList. The names at indexes 0 and 1
                ' are the two that get the serial-number warning in Settings_Main.
                strX(9) = "COUNTRY"
                strX(10) = "TXT"
            Case 992
                ReDim preserve strDescript(10)
                ReDim preserve strVariable(10)
                ReDim preserve strX(10)

                strDescript(0) = "Name of your website."
                strDescript(1) = "Currency Code."
                strDescript(2) = "Bad words to filter out of your website. (Seperated by Comma's)"
                strDescript(3) = "Records to show per a page."
                strDescript(4) = "Serial Number."
                strDescript(5) = "Maximum image size that can be uploaded. (KB)"
                strDescript(6) = "Select your primary language."
                strDescript(7) = "Format currency to two decimals."
                strDescript(8) = "Show content count when displaying categories."
                strDescript(9) = "Time offset in hours."
                strDescript(10) = "Require the lowest level of category to be selected."
                strVariable(0) = "WebSiteName"
                strVariable(1) = "CurrencyCode"
                strVariable(2) = "BadWordFilter"
                strVariable(3) = "RecPerAPage"
                ' SerialNum is the posted field Settings_Save reads as the key for activation
                ' checks. Its type is TXTBX, so it renders as a textarea.
                strVariable(4) = "SerialNum"
                strVariable(5) = "MaxImageSize"
                strVariable(6) = "SiteLang"
                strVariable(7) = "FCURDEC"
                strVariable(8) = "CatCount"
                strVariable(9) = "TimeOffset"
                strVariable(10) = "CatLowestLvl"
                strX(0) = "TXT"
                ' The type is spelt "Currency" in mixed case. Settings_Main's Select Case compares
                ' exactly, so this spelling must stay as it is.
                strX(1) = "Currency"
                strX(2) = "TXTBX"
                strX(3) = "NUM"
                strX(4) = "TXTBX"
                strX(5) = "NUM"
                strX(6) = "LANG"
                strX(7) = "YN"
                strX(8) = "YN"
                strX(9) = "NUM"
                strX(10) = "YN"
            Case 993
                ReDim preserve strDescript(19)
                ReDim preserve strVariable(19)
                ReDim preserve strX(19)

                strDescript(0) = "Menu 1 Text."
                strDescript(1) = "Menu 2 Text."
                strDescript(2) = "Menu 3 Text."
                strDescript(3) = "Menu 4 Text."
                strDescript(4) = "Menu 5 Text."
                strDescript(5) = "Menu 6 Text."
                strDescript(6) = "Menu 7 Text."
                strDescript(7) = "Show Menu 1 on the sitemap."
                strDescript(8) = "Show Menu 2 on the sitemap."
                strDescript(9) = "Show Menu 3 on the sitemap."
                strDescript(10) = "Show Menu 4 on the sitemap."
                strDescript(11) = "Show Menu 5 on the sitemap."
                strDescript(12) = "Show Menu 6 on the sitemap."
                strDescript(13) = "Show Menu 7 on the sitemap."
                strDescript(14) = "Website Logo URL."
                strDescript(15) = "Enable the RSS Feeds button."
                strDescript(16) = "Enable the Favorites button."
                strDescript(17) = "Enable the Refer a Friend button."
                strDescript(18) = "Enable the Main Page button."
                strDescript(19) = "Number of template columns."
                strVariable(0) = "Menu1Text"
                strVariable(1) = "Menu2Text"
                strVariable(2) = "Menu3Text"
                strVariable(3) = "Menu4Text"
                strVariable(4) = "Menu5Text"
                strVariable(5) = "Menu6Text"
                strVariable(6) = "Menu7Text"
                strVariable(7) = "Menu1Sitemap"
                strVariable(8) = "Menu2Sitemap"
                strVariable(9) = "Menu3Sitemap"
                strVariable(10) = "Menu4Sitemap"
                strVariable(11) = "Menu5Sitemap"
                strVariable(12) = "Menu6Sitemap"
                strVariable(13) = "Menu7Sitemap"
                strVariable(14) = "LogoURL"
                strVariable(15) = "RSSTop"
                strVariable(16) = "FavoritesTop"
                strVariable(17) = "ReferTop"
                strVariable(18) = "MainPageTop"
                strVariable(19) = "TempCols"
                strX(0) = "TXT"
                strX(1) = "TXT"
                strX(2) = "TXT"
                strX(3) = "TXT"
                strX(4) = "TXT"
                strX(5) = "TXT"
                strX(6) = "TXT"
                strX(7) = "YN"
                strX(8) = "YN"
                strX(9) = "YN"
                strX(10) = "YN"
                strX(11) = "YN"
                strX(12) = "YN"
                strX(13) = "YN"
                strX(14) = "TXT"
                strX(15) = "YN"
                strX(16) = "YN"
                strX(17) = "YN"
                strX(18) = "YN"
                ' COLS gives choices 1 to 3 for the template column count.
                strX(19) = "COLS"
            Case 994
                ReDim preserve strDescript(15)
                ReDim preserve strVariable(15)
                ReDim preserve strX(15)

                strDescript(0) = "Ask users their gender when they signup."
                strDescript(1) = "Require gender when users signup."
                strDescript(2) = "Ask users their phone number."
                strDescript(3) = "Require phone number when users signup."
                strDescript(4) = "Ask users their street address."
                strDescript(5) = "Ask users their city."
                strDescript(6) = "Ask users the state they live in."
                strDescript(7) = "Ask users their zip code."
                strDescript(8) = "Ask users their country."
                strDescript(9) = "Require address when users signup."
                strDescript(10) = "Ask users their date of birth."
                strDescript(11) = "Require date of birth when users signup."
                strDescript(12) = "Ask users their PayPal account."
                strDescript(13) = "Require paypal account when users signup."
                strDescript(14) = "Hide post links if user has no access."
                strDescript(15) = "Ask users to approve friends."
                strVariable(0) = "AskGender"
                strVariable(1) = "ReqGender"
                strVariable(2) = "AskPhoneNumber"
                strVariable(3) = "ReqPhoneNumber"
                strVariable(4) = "AskStreetAddress"
                strVariable(5) = "AskCity"
                strVariable(6) = "AskState"
                strVariable(7) = "AskZipCode"
                strVariable(8) = "AskCountry"
                strVariable(9) = "ReqAddress"
                strVariable(10) = "AskBirthDate"
                strVariable(11) = "ReqBirthDate"
                strVariable(12) = "AskPayPal"
                strVariable(13) = "ReqPayPal"
                strVariable(14) = "PostHide"
                strVariable(15) = "AskFriends"
                ' All sixteen settings here are YN. With no Enable type, Settings_Save leaves this
                ' module's Enable column alone.
                strX(0) = "YN"
                strX(1) = "YN"
                strX(2) = "YN"
                strX(3) = "YN"
                strX(4) = "YN"
                strX(5) = "YN"
                strX(6) = "YN"
                strX(7) = "YN"
                strX(8) = "YN"
                strX(9) = "YN"
                strX(10) = "YN"
                strX(11) = "YN"
                strX(12) = "YN"
                strX(13) = "YN"
                strX(14) = "YN"
                strX(15) = "YN"
            Case 995
                ReDim preserve strDescript(11)
                ReDim preserve strVariable(11)
                ReDim preserve strX(11)

                strDescript(0) = "Enable the tax calculator."
                strDescript(1) = "Select the shipping method you want to use."
                strDescript(2) = "USPS User ID. (Required to use USPS)"
                strDescript(3) = "USPS Password. (Required to use USPS)"
                strDescript(4) = "UPS User ID. (Required to use UPS)"
                strDescript(5) = "UPS Password. (Required to use UPS)"
                strDescript(6) = "UPS Access License Number. (Required to use UPS)"
                strDescript(7) = "FedEx Account Number. (Required to use FedEx)"
                strDescript(8) = "FedEx Meter Number. (Required to use FedEx)"
                strDescript(9) = "Text in the shopping cart when an order is being processed. (HTML Supported)"
                strDescript(10) = "Email Template to send the administrator when an order has been successfully processed."
                strDescript(11) = "Email Template to send the customer when an order has been successfully processed."
                strVariable(0) = "TaxCalcEnable"
                strVariable(1) = "ShipMethod"
                strVariable(2) = "USPSUser"
                strVariable(3) = "USPSPass"
                strVariable(4) = "UPSUser"
                strVariable(5) = "UPSPass"
                strVariable(6) = "UPSAccessNum"
                strVariable(7) = "FedExAccountNum"
                strVariable(8) = "FedExMeterNum"
                strVariable(9) = "OrderFinalText"
                strVariable(10) = "EmailTempAdmin"
                strVariable(11) = "EmailTempCust"
                ' TaxCalcEnable is YN, not Enable, so Settings_Save never writes this module's
                ' Enable column. The side list still shows Disabled for 995 when that column is
                ' false.
                strX(0) = "YN"
                ' SHIPMETHOD drives changeShipMethod. The seven credential names at indexes 2 to 8
                ' must keep their exact spelling, because the row ids that script hides are "tr"
                ' plus these names.
                strX(1) = "SHIPMETHOD"
                strX(2) = "TXT"
                strX(3) = "TXT"
                strX(4) = "TXT"
                strX(5) = "TXT"
                strX(6) = "TXT"
                strX(7) = "TXT"
                strX(8) = "TXT"
                strX(9) = "TXTBX"
                ' EMAILTEMP lists email templates by name. Blank means no template is sent.
                strX(10) = "EMAILTEMP"
                strX(11) = "EMAILTEMP"
            Case 997
                ReDim preserve strDescript(19)
                ReDim preserve strVariable(19)
                ReDim preserve strX(19)

                strDescript(0) = "Class to start off new users in."
                strDescript(1) = "Email address to send new signups to. (Leave blank to disable)"
                strDescript(2) = "Send users an email to verify their account."
                strDescript(3) = "Agreement before signup. (Leave blank to disable)"
                strDescript(4) = "Open signup agreement in new window."
                strDescript(5) = "The administrator has to approve accounts."
                strDescript(6) = "Age a new member must be to signup."
                strDescript(7) = "Have users login with their email address instead of their username."
                strDescript(8) = "Email address that the auto respond email comes from."
                strDescript(9) = "Auto respond email subject when someone signs up."
                strDescript(10) = "Auto respond email body when someone signs up."
                strDescript(11) = "Page to return user to after a user signs up successfully."
                strDescript(12) = "Default State/Province selection."
                strDescript(13) = "Auto-Generated Suffix. (Leave blank to allow users to create their own username)"
                strDescript(14) = "Verification Image Forecolor (Name of color only: ex. ""red"")"
                strDescript(15) = "Verification Image Backcolor (Name of color only: ex. ""grey"")"
                strDescript(16) = "Signup section title (Text shows within the signup form above all the fields)"
                strDescript(17) = "Signup section description (Text shows within the signup form above all the fields)"
                strDescript(18) = "Only show free memberships on the signup form."
                strDescript(19) = "Pro6pp API Key (Holland Only)"
                strVariable(0) = "StartupClass"
                strVariable(1) = "EmailAdminNew"
                strVariable(2) = "SignupVerify"
                strVariable(3) = "SignupAgreement"
                strVariable(4) = "SignupAgreeNew"
                strVariable(5) = "SignupAdminApp"
                strVariable(6) = "SignupAge"
                strVariable(7) = "LoginEmail"
                strVariable(8) = "SignupAREmail"
                strVariable(9) = "SignupARSubject"
                strVariable(10) = "SignupARBody"
                strVariable(11) = "SignupPage"
                strVariable(12) = "DefaultState"
                strVariable(13) = "AutoUser"
                strVariable(14) = "VerImgFore"
                strVariable(15) = "VerImgBack"
                strVariable(16) = "SignupSecTitle"
                strVariable(17) = "SignupSecDesc"
                strVariable(18) = "SignupSelMem"
                strVariable(19) = "Pro6ppAPI"
                ' CLASS lists access classes compared numerically. WPAGES at index 11 stores a
                ' page URL or blank.
                strX(0) = "CLASS"
                strX(1) = "TXT"
                strX(2) = "YN"
                strX(3) = "TXTBX"
                strX(4) = "YN"
                strX(5) = "YN"
                strX(6) = "NUM"
                strX(7) = "YN"
                strX(8) = "TXT"
                strX(9) = "TXT"
                strX(10) = "TXTBX"
                strX(11) = "WPAGES"
                strX(12) = "TXT"
                strX(13) = "TXT"
                strX(14) = "TXT"
                strX(15) = "TXT"
                strX(16) = "TXT"
                strX(17) = "TXTBX"
                strX(18) = "YN"
                strX(19) = "TXT"
        End Select

        ' Join puts "||" between items, and callers Split on the same separator. No question text,
        ' name or type may contain "||", or the three lists would fall out of step. For example,
        ' module 3 with "Variable" gives "SearchModules||SearchRadius".
        Select Case ReturnValue
            Case "Question"
                strReturn = Join(strDescript, "||")
            Case "Variable"
                strReturn = Join(strVariable, "||")
            Case Else
                ' Any other ReturnValue, such as the "ValueType" the callers pass, returns the
                ' input types.
                strReturn = Join(strX, "||")
        End Select

        Return strReturn
    End Function
End Class
