' Builds the HTML for a portal's setup form and returns it as a string. Each call first saves
' posted values when DoAction is SavePortalSetup, then loads the portal's SETTINGS script text and
' renders one table row per question. Current answers come from that text through ParseXML, keyed
' by the upper-cased field name. The form posts back to admportals.aspx with
' DoAction=SavePortalSetup, so a save and the redisplay happen in the same request.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Partial Public Class clsPortals

#Region "Portal Setup"

    'Portal Setup Form
    Public Function ADM_Setup_Menu() As String
        Dim sSource As New StringBlock
        Dim sMeta(17), sRepColumn() As String, sPortalConfig As String = "", lClassID As Long, oData As DataSet
        ' Saving runs before the settings are read, so the redisplayed form already shows the
        ' values just submitted.
        If component.Request("DoAction", True) = "SavePortalSetup" Then
            ADM_Setup_Save()
        End If
        oData = New DataSet
        ' Only the first matching row is used; if the portal has no SETTINGS row, sPortalConfig
        ' keeps its initial value.
        oData = control.ExecuteSQL(1, "SELECT * FROM PortalScripts WHERE PortalID='" & component.intPortalID & "' AND ScriptType='SETTINGS'")
        If oData.Tables(0).Rows.Count > 0 Then sPortalConfig = component.openNull(oData.Tables(0).Rows(0)("ScriptText"))
        oData.Dispose()

        ' Each entry is "prompt||type||field". The type picks the control: TXT for a textbox, YN
        ' for a yes/no select, LANG for the language list and CLASS for the access class list. The
        ' field is the form input name and, upper-cased, the key looked up in the settings. Adding
        ' a question means raising the bound of sMeta: 17 gives 18 slots.
        sMeta(0) = "Full name of the administrator.||TXT||FullName"
        sMeta(1) = "Administrator email address.||TXT||EmailAddress"
        sMeta(2) = "Your company name.||TXT||CompanyName"
        sMeta(3) = "Your company slogan.||TXT||CompanySlogan"
        sMeta(4) = "Your company street address.||TXT||Street"
        sMeta(5) = "City your company is located in.||TXT||City"
        sMeta(6) = "State your company is located in.||TXT||State"
        sMeta(7) = "Your company postal code.||TXT||PostalCode"
        sMeta(8) = "Enable the web page counter on your main page?||YN||SiteCounter"
        sMeta(9) = "Site Menu 1 Text.||TXT||SiteMenu1"
        sMeta(10) = "Site Menu 2 Text.||TXT||SiteMenu2"
        sMeta(11) = "Site Menu 3 Text.||TXT||SiteMenu3"
        sMeta(12) = "Site Menu 4 Text.||TXT||SiteMenu4"
        sMeta(13) = "Site Menu 5 Text.||TXT||SiteMenu5"
        sMeta(14) = "Site Menu 6 Text.||TXT||SiteMenu6"
        sMeta(15) = "Site Menu 7 Text.||TXT||SiteMenu7"
        sMeta(16) = "Select your language.||LANG||SiteLang"
        sMeta(17) = "Class to start new users off in.||CLASS||StartClass"

        sSource.Send(component.startForm("/cwadmin/admportals.aspx?DoAction=SavePortalSetup&PortalID=" & component.intPortalID, "frmSetup"))
        sSource.Send("<table align=""center"" class=""Table"">")
        sSource.Send("<tr class=""TableTitle""><td colspan=""2"" align=""center""><b>" & component.LangText("Setup") & "</b></td></tr>")
        sSource.Send("<tr class=""TableHeader""><td><b>" & component.LangText("Question") & "</b></td>")
        sSource.Send("<td><b>" & component.LangText("Answer") & "</b></td></tr>")
        ' UBound tracks the array's declared bound, so the loop visits indices 0 through 17.
        For lItem As Integer = 0 To UBound(sMeta)
            sRepColumn = Split(sMeta(lItem), "||")
            sSource.Send("<tr class=""TableBody1"">")
            sSource.Send("<td>" & sRepColumn(0) & "</td>")
            If sRepColumn(1) = "YN" Then
                ' The yes/no control is preset to yes only when the stored value is exactly "Yes".
                sSource.Send("<td>" & component.insSelect_YN(sRepColumn(2), IIf(component.ParseXML(UCase(sRepColumn(2)), sPortalConfig) = "Yes", True, False)) & "</td>")
            ElseIf sRepColumn(1) = "LANG" Then
                sSource.Send("<td width=""100"" valign=""top""><select name=""" & sRepColumn(2) & """>")
                ' Each option is marked selected only on an exact, case-sensitive match with its
                ' code. When nothing matches, the browser shows the first option, English.
                sSource.Send("<option value=""EN-US""" & IIf(component.ParseXML(UCase(sRepColumn(2)), sPortalConfig) = "EN-US", " selected=""selected""", "") & ">English (United States)</option>")
                sSource.Send("<option value=""NL-NL""" & IIf(component.ParseXML(UCase(sRepColumn(2)), sPortalConfig) = "NL-NL", " selected=""selected""", "") & ">Dutch (The Netherlands)</option>")
                sSource.Send("<option value=""FR-CA""" & IIf(component.ParseXML(UCase(sRepColumn(2)), sPortalConfig) = "FR-CA", " selected=""selected""", "") & ">French (Canada)</option>")
                sSource.Send("<option value=""FR-FR""" & IIf(component.ParseXML(UCase(sRepColumn(2)), sPortalConfig) = "FR-FR", " selected=""selected""", "") & ">French (France)</option>")
                sSource.Send("<option value=""MS-MY""" & IIf(component.ParseXML(UCase(sRepColumn(2)), sPortalConfig) = "MS-MY", " selected=""selected""", "") & ">Malaya (Malaysia)</option>")
                sSource.Send("<option value=""PT-BR""" & IIf(component.ParseXML(UCase(sRepColumn(2)), sPortalConfig) = "PT-BR", " selected=""selected""", "") & ">Portuguese (Brazil)</option>")
                sSource.Send("<option value=""RU-RU""" & IIf(component.ParseXML(UCase(sRepColumn(2)), sPortalConfig) = "RU-RU", " selected=""selected""", "") & ">Russian (Russia)</option>")
                sSource.Send("<option value=""ES-MX""" & IIf(component.ParseXML(UCase(sRepColumn(2)), sPortalConfig) = "ES-MX", " selected=""selected""", "") & ">Spanish (Mexico)</option>")
                sSource.Send("<option value=""ES-ES""" & IIf(component.ParseXML(UCase(sRepColumn(2)), sPortalConfig) = "ES-ES", " selected=""selected""", "") & ">Spanish (Spain)</option>")
                sSource.Send("</select></td>")
            ElseIf sRepColumn(1) = "CLASS" Then
                oData = New DataSet

                sSource.Send("<td width=""100"" valign=""top""><select name=""" & sRepColumn(2) & """>")

                ' Lists classes whose pipe-delimited PortalIDs contain this portal or -1, leaves
                ' out ID 2, and sorts by name. For example, PortalIDs "|3|7|" matches portal 7
                ' through '%|7|%'.
                oData = control.ExecuteSQL(1, "SELECT ID,ClassName FROM AccessClasses WHERE (PortalIDs LIKE '%|" & component.intPortalID & "|%' OR PortalIDs LIKE '%|-1|%') AND ID <> '2' ORDER BY ClassName")

                ' Val gives 0 for a non-numeric value, such as Val("abc"), and reads leading
                ' digits, so Val("12abc") gives 12. Either way a bad value reaches the fallback
                ' below.
                lClassID = Val(component.ParseXML(UCase(sRepColumn(2)), sPortalConfig))
                'if the class id is zero trigger the fallback
                If lClassID = 0 Then lClassID = Val(component.Setup(997, "StartupClass"))

                For Each orow As DataRow In oData.Tables(0).Rows
                    ' An option is marked selected when its numeric ID equals lClassID. If no row
                    ' matches, no option is marked and the browser shows the first class.
                    sSource.Send("<option value=""" & component.openNull(orow("ID")) & """" & IIf(lClassID = Val(component.openNull(component.openNull(orow("ID")))), " selected=""selected""", "") & ">" & component.openNull(orow("ClassName")) & "</option>")
                Next
                oData.Dispose()

                sSource.Send("</select></td>")
            Else
                ' TXT questions land here, and so does any type not tested above.
                sSource.Send("<td>" & component.insTextbox(sRepColumn(2), "150", "200", component.ParseXML(UCase(sRepColumn(2)), sPortalConfig)) & "</td>")
            End If
            sSource.Send("</tr>")
        Next
        sSource.Send("<tr class=""TableBody1"">")
        ' The button submits the form by the name frmSetup, so it must match the name passed to
        ' startForm.
        sSource.Send("<td colspan=""2"" align=""right"">" & component.InsButton("Save", "javascript:document.frmSetup.submit()") & "</td>")
        sSource.Send("</tr>")
        sSource.Send("</table>")
        sSource.Send(component.endForm)

        Return sSource.HTMLsource
    End Function

#End Region


End Class
