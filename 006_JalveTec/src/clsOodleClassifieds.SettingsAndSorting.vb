Imports System.Data
Imports System.Web
Imports System.Drawing.Color
Imports System.Web.HttpContext
Imports System.Web.UI.Page
Imports MediaHandler
Imports Facebook


Partial Public Class clsOodleClassifieds

    ''' <summary>
    ''' Shows and saves the member's choice of categories for new-listing emails. A SaveSettings
    ''' post stores the ticked IDs as &lt;CATn&gt;1&lt;/CATn&gt; tags in one Scripts row, which
    ''' PUB_Classifieds_Save reads to pick recipients. Any other request lists up to four levels of
    ''' categories as checkboxes, ticked from that stored row, inside a form that posts back to this
    ''' method.
    ''' </summary>
    Public Function USR_Classifieds_Settings() As String
        Dim sCatID As String = ""
        Dim sChecked As String = ""
        Dim CatIDs() As String
        Dim rstData, rstSettings, rstCategory, rstSettingsChild, rstSettingsChild2 As DataSet
        Dim sb As New StringBlock()
        Dim li As Integer

        sCatID = ""
        sChecked = ""
        CatIDs = Nothing

        With component
            .RequireLogin("2", False)
            If component.Request("DoAction", True) = "SaveSettings" Then
                ' With nothing ticked, no CatID is posted, so the member's row is deleted
                ' instead of saving an empty tag list.
                If component.Request("CatID", True) <> "" Then
                    ' Reset so that only the boxes ticked in this post are stored, replacing the
                    ' whole earlier list.
                    sCatID = ""
                    ' All checkboxes share the name CatID, so the posted value arrives as one
                    ' comma-joined string, e.g. "3,17,42".
                    CatIDs = Split(component.Request("CatID", True), ",")
                    ' UBound is at least 0 here, because Split on a non-empty string always
                    ' returns at least one element.
                    For li = 0 To UBound(CatIDs)
                        ' IDs containing the listed characters are skipped without any message. An
                        ' empty piece, such as the middle one in "3,,17", passes the check and is
                        ' stored as <CAT>1</CAT>.
                        If IsStorableCatID(CatIDs(li)) Then
                            ' Ticking 3 and 17 builds <CAT3>1</CAT3><CAT17>1</CAT17>. Later reads
                            ' look up each tag by its name through ParseXML.
                            sCatID &= "<CAT" & CatIDs(li) & ">1</CAT" & CatIDs(li) & ">"
                        End If
                    Next
                    ' ModuleIDs and PortalIDs are stored wrapped in pipes, such as |44| and |7|.
                    ' That way the LIKE '%|44|%' filters used when reading match exactly that ID
                    ' and not one such as 144. The row is located by UserID and ScriptType, whose
                    ' two values are passed joined by a comma.
                    component.UpdateRecord("DatePosted", "Scripts", "UserID,ScriptType", component.Session_User_ID() & ",CLASSIFIED", "ScriptText|%|ModuleIDs|%|PortalIDs|$$|" & sCatID & "|%||44||%||" & component.intPortalID & "|", "Description|%|UserID|%|ScriptType|$$|Member classified settings|%|" & component.Session_User_ID() & "|%|CLASSIFIED")
                Else
                    ' There is no portal filter, so clearing the list removes the member's
                    ' CLASSIFIED rows on every portal.
                    control.ExecuteSQL(0, "DELETE FROM Scripts WHERE UserID='" & component.FixWord(component.Session_User_ID()) & "' AND ScriptType='CLASSIFIED'")
                End If
                ' Redirecting after the save means a browser refresh does not post the form
                ' again.
                component.Redirect("classifieds.aspx?DoAction=Settings")
            End If

            rstSettings = New DataSet()
            ' Uses the same filters that PUB_Classifieds_Save applies when picking recipients, so
            ' the ticked boxes match the categories that will actually trigger mails.
            rstSettings = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE UserID='" & component.FixWord(component.Session_User_ID()) & "' AND ScriptType='CLASSIFIED' AND ModuleIDs LIKE '%|44|%' AND PortalIDs LIKE '%|" & component.intPortalID & "|%'")
            ' With no stored row, sCatID stays empty and every box renders unchecked.
            If rstSettings.Tables(0).Rows.Count > 0 Then
                ' Only the first matching row is used.
                sCatID = component.openNull(rstSettings.Tables(0).Rows(0)("ScriptText"))
            End If
            rstSettings.Dispose()

            sb.Send("<p>" & .LangText("Select categories that you would like to receive an email with new listings.") & "</p>")

            rstCategory = New DataSet()
            rstSettingsChild = New DataSet()
            rstSettingsChild2 = New DataSet()

            ' Posting to DoAction=SaveSettings brings the browser back into this method's save
            ' branch above.
            sb.Send(.startForm("classifieds.aspx?DoAction=SaveSettings", "frmSettings", "post"))
            sb.Send("<table>")
            sb.Send("<tr>")
            ' This box is named checkall rather than CatID, so its value never enters the
            ' saved list.
            sb.Send("<td><input type=""checkbox"" name=""checkall"" value=""1"" onclick=""checkAll(this.form);""/></td>")
            sb.Send("<td colspan=""4"">" & .LangText("Check/Uncheck All") & "</td>")
            sb.Send("</tr>")

            ' Only categories linked to module 44 are listed. Rows with PortalID -1 are
            ' included on every portal.
            rstData = control.ExecuteSQL(1, "SELECT CAT.CatID,CAT.CategoryName FROM Categories AS CAT WHERE CAT.CatID IN (SELECT CatID FROM CategoriesModules WHERE ModuleID='44' AND CatID=CAT.CatID) AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID) ORDER BY CategoryName")
            ' The top level has no ListUnder filter, so every category linked to 44 on this portal
            ' is listed here. A child category therefore also appears again, nested under its
            ' parent.
            For Each rowi As DataRow In rstData.Tables(0).Rows
                ' ParseXML looks up the tag CAT plus this ID in the stored text. Only a value of
                ' exactly 1 ticks the box, and any other or missing value leaves it clear.
                If .ParseXML("CAT" & .openNull(rowi("CatID")), sCatID) = "1" Then
                    sChecked = " checked=""checked"""
                Else
                    sChecked = ""
                End If
                ' Every row spans five columns. Depth d puts d empty cells before the
                ' checkbox, and the name gets colspan 4 - d. Depth 0 has colspan 4, depth 3
                ' has colspan 1.
                sb.Send("<tr>")
                ' The raw CatID is the box value. On submit, the browser joins the ticked values
                ' into the list that the save branch splits.
                sb.Send("<td><input type=""checkbox"" name=""CatID"" value=""" & .openNull(rowi("CatID")) & """" & sChecked & "/></td>")
                sb.Send("<td colspan=""4"">" & .openNull(rowi("CategoryName")) & "</td>")
                sb.Send("</tr>")
                ' Each category runs its own query for its children. Nesting stops at four
                ' levels, and deeper categories are not shown.
                rstCategory = control.ExecuteSQL(1, "SELECT CAT.CatID,CAT.CategoryName FROM Categories AS CAT WHERE CAT.ListUnder='" & .openNull(rowi("CatID")) & "' AND CAT.CatID IN (SELECT CatID FROM CategoriesModules WHERE ModuleID='44' AND CatID=CAT.CatID) AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID) ORDER BY CategoryName")
                For Each rowj As DataRow In rstCategory.Tables(0).Rows
                    If .ParseXML("CAT" & .openNull(rowj("CatID")), sCatID) = "1" Then
                        sChecked = " checked=""checked"""
                    Else
                        sChecked = ""
                    End If
                    sb.Send("<tr>")
                    sb.Send("<td></td>")
                    sb.Send("<td><input type=""checkbox"" name=""CatID"" value=""" & .openNull(rowj("CatID")) & """" & sChecked & "/></td>")
                    sb.Send("<td colspan=""3"">" & .openNull(rowj("CategoryName")) & "</td>")
                    sb.Send("</tr>")
                    ' Third level: the same module and portal filters, with the parent ID taken
                    ' from rowj.
                    rstSettingsChild = control.ExecuteSQL(1, "SELECT CAT.CatID,CAT.CategoryName FROM Categories AS CAT WHERE CAT.ListUnder='" & .openNull(rowj("CatID")) & "' AND CAT.CatID IN (SELECT CatID FROM CategoriesModules WHERE ModuleID='44' AND CatID=CAT.CatID) AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID) ORDER BY CategoryName")
                    For Each rowk As DataRow In rstSettingsChild.Tables(0).Rows
                        If .ParseXML("CAT" & .openNull(rowk("CatID")), sCatID) = "1" Then
                            sChecked = " checked=""checked"""
                        Else
                            sChecked = ""
                        End If
                        sb.Send("<tr>")
                        sb.Send("<td></td>")
                        sb.Send("<td></td>")
                        sb.Send("<td><input type=""checkbox"" name=""CatID"" value=""" & .openNull(rowk("CatID")) & """" & sChecked & "/></td>")
                        sb.Send("<td colspan=""2"">" & .openNull(rowk("CategoryName")) & "</td>")
                        sb.Send("</tr>")
                        ' Fourth and last level. No query is run for the children of rowl.
                        rstSettingsChild2 = control.ExecuteSQL(1, "SELECT CAT.CatID,CAT.CategoryName FROM Categories AS CAT WHERE CAT.ListUnder='" & .openNull(rowk("CatID")) & "' AND CAT.CatID IN (SELECT CatID FROM CategoriesModules WHERE ModuleID='44' AND CatID=CAT.CatID) AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID) ORDER BY CategoryName")
                        For Each rowl As DataRow In rstSettingsChild2.Tables(0).Rows
                            If .ParseXML("CAT" & .openNull(rowl("CatID")), sCatID) = "1" Then
                                sChecked = " checked=""checked"""
                            Else
                                sChecked = ""
                            End If
                            sb.Send("<tr>")
                            sb.Send("<td></td>")
                            sb.Send("<td></td>")
                            sb.Send("<td></td>")
                            sb.Send("<td><input type=""checkbox"" name=""CatID"" value=""" & .openNull(rowl("CatID")) & """" & sChecked & "/></td>")
                            sb.Send("<td>" & .openNull(rowl("CategoryName")) & "</td>")
                            sb.Send("</tr>")
                        Next
                        ' The variable is reassigned on every pass of the outer loop, so each
                        ' result is disposed once its rows have been written.
                        rstSettingsChild2.Dispose()
                    Next
                    ' Disposed after each second-level category, once all of its children have
                    ' been written.
                    rstSettingsChild.Dispose()
                Next
                rstCategory.Dispose()
            Next
            rstData.Dispose()

            sb.Send("</table><br/>")
            sb.Send(.endForm())
            ' The button sits after endForm and submits by the form name frmSettings, so that name
            ' must stay the same as the one given to startForm above.
            sb.Send(.InsButton("Save Changes", "javascript:document.frmSettings.submit()", "", ""))

        End With

        ' Returns the finished markup for the caller to place on the page.
        USR_Classifieds_Settings = sb.HTMLsource

    End Function

    ''' <summary>
    ''' Returns False for Nothing and for any ID containing |, &lt;, &gt;, &amp;, ' or ". The
    ''' empty string returns True.
    ''' </summary>
    Private Shared Function IsStorableCatID(ByVal sID As String) As Boolean
        If sID Is Nothing Then Return False
        ' A | would collide with the |%| and |$$| separators in the UpdateRecord value list, and <
        ' or > would break the surrounding <CATn> tags.
        Return sID.IndexOfAny(New Char() {"|"c, "<"c, ">"c, "&"c, "'"c, """"c}) < 0
    End Function

    ''' <summary>
    ''' Builds the sort and view bar for a listing page. Each link rebuilds the current DoAction,
    ''' UserID, CatID and ListUnder from the request, URL-encoded, and adds its own OrderBy or View.
    ''' sView only decides which view icon is highlighted.
    ''' </summary>
    Public Function USR_Classifieds_Sorting(ByVal sView As Object) As String
        Dim sTemp As String
        ' An outer one-row table puts the sort links in the left cell and the view icons in the
        ' right cell.
        sTemp = "<table border=""0"" cellspacing=""0"" cellpadding=""0"" width=""100%""><tr><td>"
        With component
            sTemp &= .LangText("Sort By:") & " "
            ' If the current OrderBy contains "CA.DatePosted ASC" (case-insensitive), the link
            ' offers DESC, otherwise ASC. The first click from any other order therefore sorts
            ' oldest first.
            sTemp &= .insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(.Request("ListUnder", True)) & "&OrderBy=" & CStr(IIf(InStr(.Request("OrderBy", True), "CA.DatePosted ASC", CompareMethod.Text) > 0, "CA.DatePosted DESC", "CA.DatePosted ASC")) & "&View=" & clsEncoding.UrlEncode(.Request("View", True)), "Most Recent") & " | "
            ' The price links always request a fixed direction, unlike the date link above, which
            ' toggles.
            sTemp &= .insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(.Request("ListUnder", True)) & "&OrderBy=CA.Price ASC&View=" & clsEncoding.UrlEncode(.Request("View", True)), "Lowest Price") & " | "
            sTemp &= .insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(.Request("ListUnder", True)) & "&OrderBy=CA.Price DESC&View=" & clsEncoding.UrlEncode(.Request("View", True)), "Highest Price")
            sTemp &= "</td><td align=""right"">"
            ' The "-focus" image marks the active view. For any value other than "Gallery" or
            ' "Grid", both icons render plain.
            If sView = "Gallery" Then
                ' The view links carry no OrderBy, so switching view drops the chosen sort.
                sTemp &= .insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(.Request("ListUnder", True)) & "&View=Gallery", .insImage(.GetDirValue("ImageDir", True) & "admin/gallery-focus.png", "Gallery View"), "", False) & " "
            Else
                sTemp &= .insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(.Request("ListUnder", True)) & "&View=Gallery", .insImage(.GetDirValue("ImageDir", True) & "admin/gallery.png", "Gallery View"), "", False) & " "
            End If
            ' This is a separate If, not an ElseIf, so the Grid icon is chosen no matter how the
            ' Gallery check came out.
            If sView = "Grid" Then
                sTemp &= .insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(.Request("ListUnder", True)) & "&View=Grid", .insImage(.GetDirValue("ImageDir", True) & "admin/grid-focus.png", "Grid View"), "", False)
            Else
                sTemp &= .insHref("classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(.Request("UserID", True)) & "&CatID=" & clsEncoding.UrlEncode(.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(.Request("ListUnder", True)) & "&View=Grid", .insImage(.GetDirValue("ImageDir", True) & "admin/grid.png", "Grid View"), "", False)
            End If
        End With
        sTemp &= "</td>"
        sTemp &= "</tr></table>"
        ' Returns the bar as a single HTML string.
        USR_Classifieds_Sorting = sTemp
    End Function

End Class
