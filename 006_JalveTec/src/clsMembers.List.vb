Imports System.Web
Imports System.Data
Imports System.Net.Mail
Imports System.Collections.Generic
Imports System.Drawing.Imaging
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Facebook

Partial Public Class clsMembers

    Public Function ADM_Members_Main(ByVal strPageName As String, Optional ByVal strPortalID As String = "") As String
        '********************************************************************************
        '*   Procedure Name    :	ADM_Members_Main
        '*   Procedure Multiple:	Yes
        '*   Module Name       :	*** Admin Module ***
        '********************************************************************************
        '*   Procedure Overview:
        '*      Display Members
        '********************************************************************************
        '*   Passed parameters
        '*                     :	Name and basic function
        '*                     :	
        '*                     :	
        '*                     :	N/A if none
        '********************************************************************************
        '*   Parameter Overview/Business Rules:
        '*    <name1> The name of the page being used to call this function  0
        '*
        '********************************************************************************
        Dim strTemp As String
        Dim objSectionData As DataSet = New DataSet
        Dim aryListA As ArrayList
        Dim aryListB As ArrayList
        Dim sWordList As String
        Dim OpenConn As SqlConnection
        Dim intRowCount As Integer
        Dim strLetter As String
        Dim StringBlock As New StringBlock
        Dim strSQL As String = ""
        Dim lngUserID As Long
        Dim strLink As String
        Dim strPaging As String
        Dim strSQL2 As String = ""
        Dim strBankSQL As String = ""
        Dim strOrderBy As String = ""
        Dim lngMembersAct As Long = 0
        Dim lngMembersNot As Long = 0
        Dim intMem As Integer
        Dim intPage As Integer = 0
        Dim intRecPerPage As Integer = 0
        Dim intTotalRec As Integer = 0
        Dim intPageCount As Integer = 0
        Dim intStart As Integer = 0
        Dim intEnd As Integer = 0
        Dim strURL As String = ""
        Dim bolAdmin As Boolean
        '*******************************
        '*******************************

        aryListA = New ArrayList()
        aryListB = New ArrayList()

        ' strSQL first holds only the first-letter filter, with no leading AND, and is later
        ' reused for the finished queries. "any" or an empty letter both become a placeholder that
        ' matches every row that has a username.
        If component.Request("letter", True) = "any" Then
            strSQL = strSQL & " Username is not null"
        ElseIf component.Request("letter", True) = "num" Then
            ' "num" builds ten OR tests, one per digit, so this fragment has to be wrapped in
            ' parentheses further down before any AND clause is added.
            strSQL = strSQL & " Left(Username,1) = '1' or Left(Username,1) = '2' or Left(Username,1) = '3' or Left(Username,1) = '4' or Left(Username,1) = '5' or"
            strSQL = strSQL & " Left(Username,1) = '6' or Left(Username,1) = '7' or Left(Username,1) = '8' or Left(Username,1) = '9' or Left(Username,1) = '0'"
        ElseIf component.Request("letter", True) <> "" Then
            ' Any other letter value goes through component.FixWord and is quoted as a
            ' one-character match on the start of Username.
            strSQL = strSQL & " Left(Username,1) = '" & component.FixWord(component.Request("letter", True)) & "'"
        Else
            strSQL = strSQL & " Username is not null"
        End If

        ' Each strBankSQL clause begins with " AND", so the clauses can be appended straight after
        ' the letter fragment. Every filter left unset adds an "is not null" placeholder in place
        ' of being left out.
        If component.Request("GoToUsername", True) <> "" Then
            strBankSQL = strBankSQL & " AND Username = '" & component.FixWord(component.Request("GoToUsername", True)) & "'"
        Else
            strBankSQL = strBankSQL & " AND Username is not null"
        End If

        If component.Request("SearchFor", True) <> "" Then
            If component.Request("SearchIn", True) = "All" Then
                ' SearchIn "All" looks for SearchFor as a substring in any of four columns, with
                ' the OR group kept in parentheses.
                strBankSQL = strBankSQL & " AND (Username LIKE '%" & component.FixWord(component.Request("SearchFor", True)) & "%' OR EmailAddress LIKE '%" & component.FixWord(component.Request("SearchFor", True)) & "%' OR FirstName LIKE '%" & component.FixWord(component.Request("SearchFor", True)) & "%' OR LastName LIKE '%" & component.FixWord(component.Request("SearchFor", True)) & "%')"
            ElseIf Regex.IsMatch(component.Request("SearchIn", True) & "", "^\w+$") Then
                strBankSQL = strBankSQL & " AND " & component.Request("SearchIn", True) & " LIKE '%" & component.FixWord(component.Request("SearchFor", True)) & "%'"
            Else
                strBankSQL = strBankSQL & " AND Username is not null"
            End If
        Else
            strBankSQL = strBankSQL & " AND Username is not null"
        End If

        ' An empty Class or the value "Any" leaves the class unfiltered.
        If component.Request("Class", True) = "" Or component.Request("Class", True) = "Any" Then
            strBankSQL = strBankSQL & " AND AccessClass is not null"
        Else
            strBankSQL = strBankSQL & " AND AccessClass = '" & component.FixWord(component.Request("Class", True)) & "'"
        End If

        If component.Request("Key", True) = "" Or component.Request("Key", True) = "Any" Then
            strBankSQL = strBankSQL & " AND AccessKeys is not null"
        Else
            ' Matching "|key|" inside AccessKeys means the stored value is a pipe-delimited list,
            ' so key "5" matches "|3|5|" but not "|15|".
            strBankSQL = strBankSQL & " AND AccessKeys LIKE '%|" & component.FixWord(component.Request("Key", True)) & "|%'"
        End If

        ' The portal filter comes from the strPortalID argument, not from the request, so the
        ' caller decides how far the list is scoped.
        If strPortalID = "" Or strPortalID = "Any" Then
            strBankSQL = strBankSQL & " AND PortalID is not null"
        Else
            strBankSQL = strBankSQL & " AND PortalID = '" & component.FixWord(strPortalID) & "'"
        End If

        ' Both count queries below depend on the exact text of the Active clause built here, so it
        ' must keep this spacing and quoting.
        If component.Request("Active", True) = "" Or component.Request("Active", True) = "Any" Then
            strBankSQL = strBankSQL & " AND Active is not null"
        Else
            strBankSQL = strBankSQL & " AND Active = '" & component.FixWord(component.Request("Active", True)) & "'"
        End If


        ' Wrapping is needed only for the digit case. Without it, "a or b AND x" would apply the
        ' AND clauses to the last digit test alone.
        If InStr(strSQL, " or ") <> 0 Then
            strSQL2 = " (" & strSQL & ")" & strBankSQL
        Else
            strSQL2 = strSQL & strBankSQL
        End If

        ' The sort column must be a single word and the direction must be empty, ASC or DESC in
        ' any case. If either fails, the sort falls back to Username ascending.
        If component.Request("Order", True) <> "" And Regex.IsMatch(component.Request("Order", True) & "", "^\w+$") And Regex.IsMatch(component.Request("OrderBy", True) & "", "^(ASC|DESC)?$", RegexOptions.IgnoreCase) Then
            strOrderBy = component.Request("Order", True) & " " & component.Request("OrderBy", True)
        Else
            strOrderBy = "Username ASC"
        End If

        ' Counts the active members under the current filters. The Active clause is rewritten to
        ' "Active = 1" by matching either the placeholder or " AND Active = 'n'", where n is Val
        ' of the request. For example, Active="" runs both counts, Active="1" runs only this one,
        ' and a skipped count stays 0.
        If component.Request("Active", True) <> "0" Then
            strSQL = "SELECT UserID FROM Members WHERE Deleted='0' AND" & Replace(Replace(strSQL2, " AND Active = '" & Val(component.Request("Active", True)) & "'", " AND Active = 1"), " AND Active is not null", " AND Active = 1")
            objSectionData = control.ExecuteSQL(1, strSQL)
            If objSectionData.Tables(0).Rows.Count > 0 Then
                lngMembersAct = objSectionData.Tables(0).Rows.Count
            End If
            objSectionData.Dispose()
        End If
        ' Same approach as the active count, with the clause forced to "Active = 0". It is skipped
        ' when the filter asks for active members only.
        If component.Request("Active", True) <> "1" Then
            strSQL = "SELECT UserID FROM Members WHERE Deleted='0' AND" & Replace(Replace(strSQL2, " AND Active = '" & Val(component.Request("Active", True)) & "'", " AND Active = 0"), " AND Active is not null", " AND Active = 0")
            objSectionData = control.ExecuteSQL(1, strSQL)
            If objSectionData.Tables(0).Rows.Count > 0 Then
                lngMembersNot = objSectionData.Tables(0).Rows.Count
            End If
            objSectionData.Dispose()
        End If

        ' The full list uses the unmodified filters and sort. Every matching row is loaded, and
        ' paging happens in memory below.
        strSQL = "SELECT * FROM Members WHERE Deleted='0' AND" & strSQL2 & " ORDER BY " & strOrderBy
        objSectionData = control.ExecuteSQL(1, strSQL)
        If objSectionData.Tables(0).Rows.Count = 0 Then
            StringBlock.Send("<p class=""errorMsg"">" & component.LangText("Sorry no usernames with the option you selected exists in your database.", True) & "</p>")
        Else
            ' The Export flag only adds a success banner above the list.
            If component.Request("Export", True) = "Successful" Then
                StringBlock.Send("<p class=""successMsg"">" & component.LangText("Users have been successfully exported.", True) & "</p>")
            End If

            ' Hidden fields repeat the current filter, sort and page, so a bulk action posted from
            ' this form returns to the same view.
            StringBlock.Send(component.startForm("/cwadmin/" & strPageName, "UserList"))
            StringBlock.Send(component.insHidden("Page", component.Request("Page", True)))
            StringBlock.Send(component.insHidden("Letter", component.Request("Letter", True)))
            StringBlock.Send(component.insHidden("Class", component.Request("Class", True)))
            StringBlock.Send(component.insHidden("Key", component.Request("Key", True)))
            StringBlock.Send(component.insHidden("Portal", component.Request("Portal", True)))
            StringBlock.Send(component.insHidden("PortalID", CStr(component.intPortalID)))
            StringBlock.Send(component.insHidden("Active", component.Request("Active", True)))
            StringBlock.Send(component.insHidden("Order", component.Request("Order", True)))
            StringBlock.Send(component.insHidden("OrderBy", component.Request("OrderBy", True)))
            StringBlock.Send(component.insHidden("GoToUsername", component.Request("GoToUsername", True)))
            StringBlock.Send(component.insHidden("SearchFor", component.Request("SearchFor", True)))
            StringBlock.Send(component.insHidden("SearchIn", component.Request("SearchIn", True)))


            ' aryListA holds the visible labels and aryListB holds the action values. They are
            ' paired by index, so an entry added to one list must also be added to the other in
            ' the same position.
            aryListA.Add("Delete users")
            aryListB.Add("ConfirmDeleteUsers")
            aryListA.Add("Mark as active")
            aryListB.Add("MarkActive")
            aryListA.Add("Mark as not active")
            aryListB.Add("MarkNotActive")


            ' Pages whose names begin with "admportals" offer only the three basic actions above.
            If Left(strPageName, 10) <> "admportals" Then
                ' The class and access-key actions are offered only when component.CompareKeys
                ' accepts the AdminSecurity setting.
                If component.CompareKeys(component.Security("AdminSecurity"), True) Then
                    aryListA.Add("Move to a Class")
                    aryListB.Add("MoveClass")
                    aryListA.Add("Add Access Key")
                    aryListB.Add("AddKey")
                    aryListA.Add("Remove Access Key")
                    aryListB.Add("RemoveKey")
                End If

                If component.CompareKeys(component.Security("GroupLists"), True) Then
                    aryListA.Add("Add to Group List")
                    aryListB.Add("AddGroupList")
                End If

                ' Each CRM export appears only when its setup section enables it. SugarCRM and
                ' vTiger also need a non-empty admin name and password.
                If component.Setup(58, "PCREnable") = "Enable" Then
                    aryListA.Add("Export to PC Recruiter")
                    aryListB.Add("ExportPCR")
                End If

                If component.Setup(59, "SugarCRMEnable") = "Enable" And component.Setup(59, "SugarCRMAdmin") <> "" And component.Setup(59, "SugarCRMPass") <> "" Then
                    aryListA.Add("Export to SugarCRM")
                    aryListB.Add("ExportSugarCRM")
                End If

                If component.Setup(53, "vTigerEnable") = "Enable" And component.Setup(53, "vTigerAdmin") <> "" And component.Setup(53, "vTigerPass") <> "" Then
                    aryListA.Add("Export to vTiger CRM")
                    aryListB.Add("ExportVTiger")
                End If
            End If




            ' The paired lists become the bulk-action control for the UserList form, keyed by the
            ' "DoAction" name.
            StringBlock.Send(component.drawFilterTable(aryListA, aryListB, "UserList", False, "DoAction"))

            StringBlock.Send(component.startTable())
            StringBlock.Send(component.drawTitleBar("Manage Members", "7", , True))
            'STRING INCLUDES WHAT CAN BE DISPLAYED
            'PassField,PassTitle,PassOrder,OrderSort,RowSpan,ColSpan,PassWidth,Tool Tip
            StringBlock.Send(component.startRow())
            ' The header checkbox calls the page-side boxcheck function to tick or clear every row
            ' checkbox in the form.
            StringBlock.Send(component.drawColumn(1, , component.insCheckbox("checkall", "1", , , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            ' Each sortable header passes its database field name and the page name to
            ' ADM_Members_Order_Arrows.
            StringBlock.Send(component.drawColumn(2, , "User Name", True, ADM_Members_Order_Arrows("Username", strPageName), , , , , , True, , , " nowrap=""nowrap"""))
            StringBlock.Send(component.drawColumn(3, , "Full Name", True, ADM_Members_Order_Arrows("FirstName", strPageName), , , , , , True, , , " nowrap=""nowrap"""))
            StringBlock.Send(component.drawColumn(4, , "Email Address", True, ADM_Members_Order_Arrows("EmailAddress", strPageName), , , , , , True, , , " nowrap=""nowrap"""))
            StringBlock.Send(component.drawColumn(5, , "Active", True, ADM_Members_Order_Arrows("Active", strPageName), , , , , , True, , , " nowrap=""nowrap"""))
            StringBlock.Send(component.drawColumn(6, , "Last Login", True, ADM_Members_Order_Arrows("LastLogin", strPageName), , , , , , True, , , " nowrap=""nowrap"""))
            StringBlock.Send(component.drawColumn(7, , "Date Created", True, ADM_Members_Order_Arrows("CreateDate", strPageName), , , , , , True, , , " nowrap=""nowrap"""))
            StringBlock.Send(component.endRow())
            If objSectionData.Tables(0).Rows.Count > 0 Then

                ' A missing or non-numeric Page gives 0, which the branch below treats as page 1.
                intPage = Val(component.Request("Page", True))
                ' intRecPerPage holds the setting minus one, so intStart..intEnd is an inclusive
                ' range of exactly the configured size.
                intRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
                intTotalRec = objSectionData.Tables(0).Rows.Count
                If intRecPerPage <> 0 Then intPageCount = intTotalRec / intRecPerPage
                If (intTotalRec) Mod 20 <> 0 Then
                    intPageCount = intPageCount
                End If
                ' With a setting of 20, intRecPerPage is 19. Page 2 gives intStart = 38 - 19 + 2 -
                ' 1 = 20 and intEnd = 39, and page 3 starts at 40.
                If intPage <= 1 Then
                    intStart = 0
                    intPage = 1
                Else
                    intStart = (intPage * intRecPerPage) - intRecPerPage + intPage - 1
                End If
                intEnd = intStart + intRecPerPage

                ' Clamps the range on the last page. When intEnd equals the row count exactly, the
                ' check inside the loop stops it instead.
                If intTotalRec < intEnd Then
                    intEnd = intTotalRec - 1
                End If
                ' The header row is not counted, so the first data row is passed row number 2.
                intRowCount = 1
                For intMem = intStart To intEnd
                    If objSectionData.Tables(0).Rows.Count = intMem Then
                        Exit For
                    End If
                    intRowCount = intRowCount + 1
                    ' The edit link carries the user's ID, the current page and the portal.
                    ' DoAction is appended straight after strPageName with no separator added
                    ' here.
                    strURL = "/cwadmin/" & strPageName & "DoAction=ModifyMember&UserID=" & component.openNull(objSectionData.Tables(0).Rows(intMem).Item("UserID")) & "&Page=" & component.Request("Page", True) & "&PortalID=" & component.intPortalID

                    StringBlock.Send(component.startRow(intRowCount))
                    ' Rows with AccessClass 2 get an empty first cell, so they cannot be selected
                    ' for bulk actions.
                    If Val(component.openNull(objSectionData.Tables(0).Rows(intMem).Item("AccessClass"))) = 2 Then
                        StringBlock.Send(component.drawColumn(1, intRowCount, ""))
                    Else
                        StringBlock.Send(component.drawColumn(1, intRowCount, component.insCheckbox("UserID", component.openNull(objSectionData.Tables(0).Rows(intMem).Item("UserID")))))
                    End If
                    ' Each data cell links to the same edit URL for that member.
                    StringBlock.Send(component.drawColumn(2, intRowCount, component.openNull(objSectionData.Tables(0).Rows(intMem).Item("UserName")), , , , strURL, , , , True))
                    StringBlock.Send(component.drawColumn(3, intRowCount, component.openNull(objSectionData.Tables(0).Rows(intMem).Item("FirstName")) & " " & component.openNull(objSectionData.Tables(0).Rows(intMem).Item("LastName")), , , , strURL, , , , True))
                    StringBlock.Send(component.drawColumn(4, intRowCount, component.openNull(objSectionData.Tables(0).Rows(intMem).Item("EmailAddress")), , , , strURL, , , , True))
                    StringBlock.Send(component.drawColumn(5, intRowCount, component.openNull(objSectionData.Tables(0).Rows(intMem).Item("Active")), , , , strURL, , , , True))
                    ' Dates pass through component.openNull and then Format_Date with both format
                    ' arguments set to 1.
                    StringBlock.Send(component.drawColumn(6, intRowCount, component.Format_Date(component.openNull(objSectionData.Tables(0).Rows(intMem).Item("LastLogin")), 1, 1), , , , strURL, , , , True))
                    StringBlock.Send(component.drawColumn(7, intRowCount, component.Format_Date(component.openNull(objSectionData.Tables(0).Rows(intMem).Item("CreateDate")), 1, 1), , , , strURL, , , , True))
                    StringBlock.Send(component.endRow())

                Next
            End If
            StringBlock.Send(component.endTable())
            StringBlock.Send(component.endForm())
            ' The totals reflect the filtered result. intTotalRec counts every matching row, not
            ' only the rows on this page.
            StringBlock.Send("<p align=""center"">" & component.LangText("Active Members", True) & " " & lngMembersAct & " : " & component.LangText("Non-Active Members", True) & " " & lngMembersNot & " : " & component.LangText("Total Members", True) & " " & intTotalRec & "</p>")
            ' The pager URL rebuilds the filter and sort as query parameters, so moving between
            ' pages keeps the same selection.
            StringBlock.Send(component.PageList(intTotalRec, intRecPerPage, intPage, "/cwadmin/" & strPageName & "DoAction=Members&class=" & component.Request("Class", True) & "&Key=" & component.Request("Key", True) & "&Portal=" & component.Request("Portal", True) & "&Active=" & component.Request("Active", True) & "&Order=" & component.Request("Order", True) & "&OrderBy=" & component.Request("OrderBy", True) & "&Letter=" & component.Request("Letter", True) & "&SearchFor=" & component.Request("SearchFor", True) & "&SearchIn=" & component.Request("SearchIn", True) & "&GoToUsername=" & component.Request("GoToUsername", True) & "&PortalID=" & component.intPortalID & "&"))

        End If


        ' Disposes of the dataset from the last query. The count datasets were already disposed
        ' after use.
        objSectionData.Dispose()

        ' Everything written to StringBlock in this method is returned as one HTML string.
        ADM_Members_Main = StringBlock.HTMLsource()
    End Function

End Class
