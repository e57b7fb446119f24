''' <summary>
''' Renders an HTML table of members currently shown as online in this portal, paged by a module
''' setting. Access is checked first, and a failed check returns an error page in place of the list.
''' One query joins OnlineUsers with Members, leaving out logged-out and deleted entries. The loop
''' then renders only the slice for the requested page, adding gender and age columns when the
''' module setup enables them, and ends with a page list.
''' </summary>
Public Class clsWhosOnline
    Private control As New clsDBOpen
    Private component As New clsFunctions

    Const GetModuleID As Long = 34

    Public Function USR_Whoson_Main() As String

        Dim iAgeModuleID As Long
        Dim sAskGender As String
        Dim sAskBirthDate As String
        Dim dsList As DataSet
        Dim dsCheck As DataSet
        Dim iPage As Integer
        Dim iStartArr As Integer
        Dim iEndArr As Integer
        Dim iCount As Integer
        Dim iTotalPages As Integer
        Dim iRecCount As Integer
        Dim iRecPerPage As Integer
        Dim SB As New StringBlock

        iAgeModuleID = 0
        iPage = 0
        iStartArr = 0
        iCount = 0
        iRecPerPage = 0
        iRecCount = 0
        iTotalPages = 0
        iEndArr = 0

        ' The optional columns appear only when these setup values equal exactly "Yes".
        sAskGender = component.Setup(GetModuleID, "AskGender")
        sAskBirthDate = component.Setup(GetModuleID, "AskBirthDate")

        ' RequireLogin runs before the key comparison, and a failed comparison returns error 300's
        ' HTML instead of the table.
        component.RequireLogin(component.Security("WhosOnline"), False, "", False)

        If component.CompareKeys(component.Security("WhosOnline"), True, "") = False Then
            Return component.Error_Show(300)
        End If

        dsList = New DataSet
        ' DISTINCT collapses repeated online rows for the same member. Upload_SQL_Select adds the
        ' FileName column that each row later uses for the user's image.
        dsList = control.ExecuteSQL(1, "SELECT DISTINCT M.Username,O.Location,O.UserID," & component.Upload_SQL_Select("", 63, "1", "FileName", "M.UserID") & " FROM OnlineUsers AS O,Members AS M WHERE M.UserID=O.UserID AND O.Location <> 'Logout' AND O.CurrentStatus <> 'DELETED' AND M.PortalID='" & component.intPortalID & "' ORDER BY M.UserName")

        iPage = CInt(Val(component.Request("Page", True)))
        ' One less than the setting, because it serves as the inclusive span from iStartArr to
        ' iEndArr. A setting of 20 gives 19, so one page covers 20 rows.
        iRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        iRecCount = dsList.Tables.Item(0).Rows.Count()
        ' A setting of 1 or less gives 0 here and avoids a division by zero.
        iTotalPages = If(iRecPerPage > 0, CInt(iRecCount / iRecPerPage), 0)
        If iRecCount Mod 20 <> 0 Then
            iTotalPages = iTotalPages
        End If

        ' A missing, zero or first page starts at row 0 and is treated as page 1.
        If iPage <= 1 Then
            iStartArr = 0
            iPage = 1
        Else
            ' Worked example: with a setting of 20 (so 19 here) and page 3, the start is 57 - 19 +
            ' 3 - 1 = 40, covering rows 40 to 59.
            iStartArr = (iPage * iRecPerPage) - iRecPerPage + iPage - 1
        End If
        iEndArr = iStartArr + iRecPerPage

        ' The end is clamped to the last row when fewer rows remain. For example, with 45 rows,
        ' page 3's end of 59 becomes 44.
        If iRecCount < iEndArr Then
            iEndArr = iRecCount - 1
        End If

        If dsList.Tables.Item(0).Rows.Count = 0 Then
            SB.Send("<p align=""center"">" & component.LangText("There currently aren't any users logged on.", True) & "</p>")
        Else
            SB.Send("<table width=""95%"" align=""center"" class=""Table"">")
            SB.Send("<tr class=""TableHeader"">")
            SB.Send("<td><b>" & component.LangText("Username", True) & "</b></td>")
            SB.Send("<td><b>" & component.LangText("Send a Message", True) & "</b></td>")
            SB.Send("<td><b>" & component.LangText("Location", True) & "</b></td>")
            If sAskGender = "Yes" Then
                SB.Send("<td><b>" & component.LangText("Sex", True) & "</b></td>")
            End If
            If sAskBirthDate = "Yes" Then
                SB.Send("<td><b>" & component.LangText("Age", True) & "</b></td>")
            End If
            SB.Send("</tr>")

            dsCheck = New DataSet()
            For i As Integer = iStartArr To iEndArr
                ' Stops once the index reaches the row count, which covers the case where iEndArr
                ' equals the count and was not clamped.
                If dsList.Tables.Item(0).Rows.Count = i Then Exit For
                iCount = iCount + 1
                ' OffSetRows alternates the two body styles based on the running row counter.
                If component.OffSetRows(iCount) = True Then
                    SB.Send("<tr class=""TableBody1"">")
                Else
                    SB.Send("<tr class=""TableBody2"">")
                End If
                SB.Send("<td valign=""top"" NOWRAP>" & component.LoadImage(component.openNull(dsList.Tables.Item(0).Rows(i).Item("FileName"), False), 63, 1, False, "left", "") & " " & component.insHref("userinfo.aspx?UserID=" & component.openNull(dsList.Tables.Item(0).Rows(i).Item("UserID"), False), component.openNull(dsList.Tables.Item(0).Rows(i).Item("UserName"), False), "", False, "", "", "", "", "", True, "") & "</td>")
                SB.Send("<td valign=""top"">" & component.insHref("messenger.aspx?DoAction=Compose&ToUsername=" & component.openNull(dsList.Tables.Item(0).Rows(i).Item("Username"), False), "Send a Message", "", True, "", "", "", "", "", True, "") & "</td>")
                SB.Send("<td valign=""top"">" & component.openNull(dsList.Tables.Item(0).Rows(i).Item("Location"), False) & "</td>")
                If sAskGender = "Yes" Then
                    ' One extra query per displayed row reads the member's Male flag, and any
                    ' value that is not true shows as Female.
                    dsCheck = control.ExecuteSQL(1, "SELECT Male FROM Members WHERE UserID='" & component.openNull(dsList.Tables.Item(0).Rows(i).Item("UserID"), True) & "'")
                    If component.openBoolean(dsCheck.Tables(0).Rows(0).Item("Male")) = True Then
                        SB.Send("<td valign=""top"">" & component.LangText("Male", True) & "</td>")
                    Else
                        SB.Send("<td valign=""top"">" & component.LangText("Female", True) & "</td>")
                    End If
                    dsCheck.Dispose()
                End If
                If sAskBirthDate = "Yes" Then
                    SB.Send("<td valign=""top""> " & component.GetUserAge(component.openNull(dsList.Tables.Item(0).Rows(i).Item("UserID"), False)) & "</td>")
                End If
                SB.Send("</tr>")
            Next

            SB.Send("</table>")
            ' PageList receives the reduced per-page value computed above, together with the full
            ' row count.
            SB.Send(component.PageList(iRecCount, iRecPerPage, iPage, "whoson.aspx?", ""))
        End If

        dsList.Dispose()
        Return SB.HTMLsource
    End Function
End Class
