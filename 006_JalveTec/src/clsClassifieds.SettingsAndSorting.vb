' Renders the classifieds settings page and the listing toolbar for sorting and switching views.
' When settings are saved, the ticked category IDs are packed into tags such as <CAT7>1</CAT7> and
' stored in the member's CLASSIFIED row in Scripts; if none are ticked, that row is deleted, and
' the browser is sent back to the settings view. On display, the stored text is read once and used
' to pre-check a category tree up to four levels deep. Each level is queried per parent row
' through ListUnder. The sorting method builds its links from the current request values, so the
' active filter and view carry over between clicks.
Imports System
Imports System.Data
Imports System.Net.Mail
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.XPath
Imports Facebook.Web

Partial Public Class clsClassifieds

#Region "Member Functions"

    ''' <summary>
    ''' Returns the HTML of the settings form. Saving and displaying go through the same method: a
    ''' post with DoAction=SaveSettings is stored first, and then the saved state is read back to
    ''' draw the form.
    ''' </summary>
    Public Function USR_Classifieds_Settings() As [String]
        Dim objStringBlock As New StringBlock
        Dim strScriptText As [String] = ""
        Dim strSelected As [String] = ""
        Dim arrCategories() As String = Nothing
        ' Each nesting level has its own DataSet and row variable, so an inner query never
        ' overwrites the result set that the outer loop is still walking.
        Dim result0, result1, result2, result3 As DataSet
        Dim dtRow0, dtRow1, dtRow2, dtRow3 As DataRow
        Dim intCount As Integer
        Dim strReturn As [String]

        'Check for required user login
        component.RequireLogin("2", False, "", False)

        'Check Request.Form
        If component.Request("DoAction", True) = "SaveSettings" Then
            ' An empty CatID means no box was ticked. That case deletes the stored row instead of
            ' saving an empty tag list.
            If Not component.Request("CatID", True) = "" Then

                'Compile categories
                strScriptText = ""
                ' The posted CatID checkboxes arrive here as one comma-separated string. For
                ' example, "3,7" splits into two entries and builds
                ' "<CAT3>1</CAT3><CAT7>1</CAT7>".
                arrCategories = Split(component.Request("CatID", True), ",")

                ' UBound of the split array is the last index, so the loop runs once for each
                ' posted ID.
                For intCount = 0 To UBound(arrCategories)
                    'Create script text
                    strScriptText &= "<CAT" & arrCategories(intCount) & ">1</CAT" & arrCategories(intCount) & ">"
                Next

                'Update info
                component.UpdateRecord("DatePosted", "Scripts", "UserID,ScriptType", component.Session_User_ID() & ",CLASSIFIED", "ScriptText|%|ModuleIDs|%|PortalIDs|$$|" & strScriptText & "|%||44||%||" & component.intPortalID & "|", "Description|%|UserID|%|ScriptType|$$|Member classified settings|%|" & component.Session_User_ID() & "|%|CLASSIFIED")
            Else
                ' Removes every CLASSIFIED row for this user, whatever their ModuleIDs and
                ' PortalIDs hold. The user ID passes through FixWord before it goes into the SQL
                ' text.
                control.ExecuteSQL(0, "DELETE FROM Scripts WHERE UserID='" & component.FixWord(component.Session_User_ID()) & "' AND ScriptType='CLASSIFIED'")
            End If
            'Redirect on success
            component.Redirect("classifieds.aspx?DoAction=Settings")
        End If

        'Get the current settings first
        result0 = New DataSet
        ' The LIKE patterns match the pipe-wrapped "|44|" and "|portal|" values written by the
        ' save branch. Only a row saved in that format for the current portal is read back.
        result0 = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE UserID='" & component.FixWord(component.Session_User_ID()) & "' AND ScriptType='CLASSIFIED' AND ModuleIDs LIKE '%|44|%' AND PortalIDs LIKE '%|" & component.intPortalID & "|%'")
        If result0.Tables(0).Rows.Count > 0 Then
            ' If no row matches, strScriptText keeps its initial empty value, so every checkbox
            ' below renders unticked.
            strScriptText = component.openNull(result0.Tables(0).Rows(0)("ScriptText"), False)
        End If
        result0.Dispose()

        ' The prompt is written before the form opens, so it sits outside the posted form.
        objStringBlock.Send("<p>" & component.LangText("Select categories that you would like to receive an email with new listings.", True) & "</p>")

        result1 = New DataSet
        result2 = New DataSet
        result3 = New DataSet

        ' The form posts to DoAction=SaveSettings, which sends the submission back into the save
        ' branch at the top of this method.
        objStringBlock.Send(component.startForm("classifieds.aspx?DoAction=SaveSettings", "frmSettings", "post", False, "", ""))
        objStringBlock.Send("<table>")
        objStringBlock.Send("<tr>")
        ' The master checkbox is named checkall, not CatID, so the save branch never sees it as a
        ' category.
        objStringBlock.Send("<td><input type=""checkbox"" name=""checkall"" value=""1"" onclick=""checkAll(this.form);""/></td>")
        objStringBlock.Send("<td colspan=""4"">" & component.LangText("Check/Uncheck All", True) & "</td>")
        objStringBlock.Send("</tr>")
        ' Selects the top-level categories, sorted by name, that are linked to module 44 and to
        ' the current portal or to portal -1. Each level below repeats the same two filters,
        ' adding only a ListUnder condition.
        result0 = control.ExecuteSQL(1, "SELECT CAT.CatID,CAT.CategoryName FROM Categories AS CAT " & _
                "WHERE CAT.CatID IN (" & _
                    "SELECT CatID FROM CategoriesModules WHERE ModuleID='44' " & _
                    "AND CatID=CAT.CatID" & _
                ") AND CAT.CatID IN (" & _
                    "SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') " & _
                    "AND CatID=CAT.CatID" & _
                ") ORDER BY CategoryName")

        ' The outer loop draws one level-zero row per category and, after each one, its children.
        ' The result is a depth-first listing in which each child follows its parent.
        For Each dtRow0 In result0.Tables(0).Rows
            ' ParseXML looks up the CAT-prefixed tag for this ID in the saved text. A value of "1"
            ' means the category was saved as selected. For example, the text "<CAT7>1</CAT7>"
            ' checks only category 7.
            If component.ParseXML("CAT" & component.openNull(dtRow0("CatID"), False), strScriptText) = "1" Then
                strSelected = " checked=""checked"""
            Else
                strSelected = ""
            End If
            objStringBlock.Send("<tr>")
            ' Every level uses the same input name, CatID. A single post therefore collects the
            ' ticked boxes from all depths into one comma-separated value.
            objStringBlock.Send("<td><input type=""checkbox"" name=""CatID"" value=""" & component.openNull(dtRow0("CatID"), False) & """" & strSelected & "/></td>")
            objStringBlock.Send("<td colspan=""4"">" & component.openNull(dtRow0("CategoryName"), False) & "</td>")
            objStringBlock.Send("</tr>")

            ' Children are found by matching ListUnder to the parent's CatID. A category whose
            ' parent fails the module or portal filter never appears, because the walk only
            ' descends from rows already shown.
            result1 = control.ExecuteSQL(1, "SELECT CAT.CatID,CAT.CategoryName FROM Categories AS CAT " & _
                    "WHERE CAT.ListUnder='" & component.openNull(dtRow0("CatID"), False) & "' AND CAT.CatID IN (" & _
                        "SELECT CatID FROM CategoriesModules WHERE ModuleID='44' " & _
                        "AND CatID=CAT.CatID" & _
                    ") AND CAT.CatID IN (" & _
                        "SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') " & _
                        "AND CatID=CAT.CatID" & _
                    ") ORDER BY CategoryName")

            ' The second level is indented by one empty cell. The name cell's colspan shrinks from
            ' 4 to 3 so each row still spans five columns.
            For Each dtRow1 In result1.Tables(0).Rows
                If component.ParseXML("CAT" & component.openNull(dtRow1("CatID"), False), strScriptText) = "1" Then
                    strSelected = " checked=""checked"""
                Else
                    strSelected = ""
                End If
                objStringBlock.Send("<tr>")
                ' The empty leading cell is what makes the second level appear indented.
                objStringBlock.Send("<td></td>")
                objStringBlock.Send("<td><input type=""checkbox"" name=""CatID"" value=""" & component.openNull(dtRow1("CatID"), False) & """" & strSelected & "/></td>")
                objStringBlock.Send("<td colspan=""3"">" & component.openNull(dtRow1("CategoryName"), False) & "</td>")
                objStringBlock.Send("</tr>")

                ' The third-level query is run once for every second-level row. The number of
                ' queries therefore grows with the number of categories shown.
                result2 = control.ExecuteSQL(1, "SELECT CAT.CatID,CAT.CategoryName FROM Categories AS CAT " & _
                        "WHERE CAT.ListUnder='" & component.openNull(dtRow1("CatID"), False) & "' AND CAT.CatID IN (" & _
                            "SELECT CatID FROM CategoriesModules WHERE ModuleID='44' " & _
                            "AND CatID=CAT.CatID" & _
                        ") AND CAT.CatID IN (" & _
                            "SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') " & _
                            "AND CatID=CAT.CatID" & _
                        ") ORDER BY CategoryName")

                For Each dtRow2 In result2.Tables(0).Rows
                    If component.ParseXML("CAT" & component.openNull(dtRow2("CatID"), False), strScriptText) = "1" Then
                        strSelected = " checked=""checked"""
                    Else
                        strSelected = ""
                    End If
                    objStringBlock.Send("<tr>")
                    objStringBlock.Send("<td></td>")
                    objStringBlock.Send("<td></td>")
                    objStringBlock.Send("<td><input type=""checkbox"" name=""CatID"" value=""" & component.openNull(dtRow2("CatID"), False) & """" & strSelected & "/></td>")
                    objStringBlock.Send("<td colspan=""2"">" & component.openNull(dtRow2("CategoryName"), False) & "</td>")
                    objStringBlock.Send("</tr>")

                    ' The fourth level is the deepest the page draws. Categories listed under a
                    ' fourth-level row are never queried or shown.
                    result3 = control.ExecuteSQL(1, "SELECT CAT.CatID,CAT.CategoryName FROM Categories AS CAT " & _
                            "WHERE CAT.ListUnder='" & component.openNull(dtRow2("CatID"), False) & "' AND CAT.CatID IN (" & _
                                "SELECT CatID FROM CategoriesModules WHERE ModuleID='44' " & _
                                "AND CatID=CAT.CatID" & _
                            ") AND CAT.CatID IN (" & _
                                "SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') " & _
                                "AND CatID=CAT.CatID" & _
                            ") ORDER BY CategoryName")

                    ' The deepest rows have three empty cells and a name cell without colspan,
                    ' which still totals five columns.
                    For Each dtRow3 In result3.Tables(0).Rows
                        If component.ParseXML("CAT" & component.openNull(dtRow3("CatID"), False), strScriptText) = "1" Then
                            strSelected = " checked=""checked"""
                        Else
                            strSelected = ""
                        End If
                        objStringBlock.Send("<tr>")
                        objStringBlock.Send("<td></td>")
                        objStringBlock.Send("<td></td>")
                        objStringBlock.Send("<td></td>")
                        objStringBlock.Send("<td><input type=""checkbox"" name=""CatID"" value=""" & component.openNull(dtRow3("CatID"), False) & """" & strSelected & "/></td>")
                        objStringBlock.Send("<td>" & component.openNull(dtRow3("CategoryName"), False) & "</td>")
                        objStringBlock.Send("</tr>")
                    Next
                    ' Each inner DataSet is disposed once its loop ends, before the outer loop
                    ' assigns the next query result to the same variable.
                    result3.Dispose()

                Next
                result2.Dispose()

            Next
            result1.Dispose()

        Next
        result0.Dispose()


        objStringBlock.Send("</table><br/>")

        objStringBlock.Send(component.endForm)

        ' The Save button submits the form through frmSettings, the form name passed to startForm
        ' above.
        objStringBlock.Send(component.InsButton("Save Changes", "javascript:document.frmSettings.submit()", "", "", "", "", ""))

        strReturn = objStringBlock.HTMLsource
        Return strReturn
    End Function

    ''' <summary>
    ''' Returns a one-row table with sort links on the left and Gallery and Grid view icons on the
    ''' right. sView selects which icon uses its -focus image.
    ''' </summary>
    Public Function USR_Classifieds_Sorting(ByVal sView) As [String]
        Dim strReturn As String = "<table border=""0"" cellspacing=""0"" cellpadding=""0"" width=""100%""><tr><td>"

        strReturn &= component.LangText("Sort By:", True) & " "
        ' The Most Recent link toggles direction. If the current OrderBy contains "CA.DatePosted
        ' ASC" (case-insensitive), the link asks for DESC; otherwise it asks for ASC. For example,
        ' an empty OrderBy yields a link that asks for ASC. DoAction, UserID, CatID, ListUnder and
        ' View are URL-encoded and passed through unchanged.
        strReturn &= component.insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(component.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&OrderBy=" & IIf(InStr(component.Request("OrderBy", True), "CA.DatePosted ASC", vbTextCompare) > 0, "CA.DatePosted DESC", "CA.DatePosted ASC") & "&View=" & clsEncoding.UrlEncode(component.Request("View", True)), "Most Recent", "", True, "", "", "", "", "", True, "") & " | "
        ' The price links always request a fixed direction, Lowest Price ASC and Highest Price
        ' DESC, rather than toggling the way Most Recent does.
        strReturn &= component.insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(component.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&OrderBy=CA.Price ASC&View=" & clsEncoding.UrlEncode(component.Request("View", True)), "Lowest Price", "", True, "", "", "", "", "", True, "") & " | "
        strReturn &= component.insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(component.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&OrderBy=CA.Price DESC&View=" & clsEncoding.UrlEncode(component.Request("View", True)), "Highest Price", "", True, "", "", "", "", "", True, "")

        strReturn &= "</td><td align=""right"">"
        ' Both branches link to View=Gallery. Only the icon differs, so the current view shows its
        ' focus image. The view links carry no OrderBy, so the chosen sort is not passed into the
        ' new view.
        If sView = "Gallery" Then
            strReturn &= component.insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(component.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&View=Gallery", component.insImage(component.GetDirValue("ImageDir", True) & "admin/gallery-focus.png", "Gallery View", "", "", True, "", ""), "", False, "", "", "", "", "", True, "") & " "
        Else
            strReturn &= component.insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(component.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&View=Gallery", component.insImage(component.GetDirValue("ImageDir", True) & "admin/gallery.png", "Gallery View", "", "", True, "", ""), "", False, "", "", "", "", "", True, "") & " "
        End If
        ' This mirrors the Gallery case for Grid. Any sView other than these two values shows both
        ' icons in their unfocused form.
        If sView = "Grid" Then
            strReturn &= component.insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(component.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&View=Grid", component.insImage(component.GetDirValue("ImageDir", True) & "admin/grid-focus.png", "Grid View", "", "", True, "", ""), "", False, "", "", "", "", "", True, "")
        Else
            strReturn &= component.insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(component.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&View=Grid", component.insImage(component.GetDirValue("ImageDir", True) & "admin/grid.png", "Grid View", "", "", True, "", ""), "", False, "", "", "", "", "", True, "")
        End If
        strReturn &= "</td>"

        strReturn &= "</tr></table>"

        Return strReturn
    End Function


#End Region

End Class
