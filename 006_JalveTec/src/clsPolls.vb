Imports System.Web

''' <summary>
''' Builds the HTML for the admin and public poll pages and applies their database writes. Each
''' method reads request values through component, runs SQL through control, and either returns
''' markup collected in a StringBlock or performs deletes, inserts and updates. Poll questions live
''' in PNQQuestions and their choices in PNQOptions, both keyed by PollID. Which portals show a poll
''' is held in Associations rows tagged with GetModuleID.
''' </summary>
Public Class clsPolls

    ''' <summary>
    ''' ExecuteSQL with 1 as its first argument is used for SELECTs and returns a DataSet; with 0 it
    ''' runs a statement whose result is ignored here.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Provides request access, HTML builders, language text, date formatting, security and rating
    ''' checks for every method.
    ''' </summary>
    Dim component As New clsFunctions

    ''' <summary>
    ''' Tags this module's rows in Associations and is passed to table styling, ratings, points and
    ''' activity calls. Changing it detaches existing poll associations and recorded votes.
    ''' </summary>
    Const GetModuleID As Long = 25

#Region " Module Properties "

#End Region


#Region " ADMIN - Polls (modPolls-A) "

    ''' <summary>
    ''' Lists polls in the current portal or in all portals (PortalID -1), newest start date first,
    ''' inside a form. Each row has a checkbox, so the filter table's DeletePolls action can post
    ''' the selected PollIDs back to the same page.
    ''' </summary>
    Public Function ADM_Polls_Manage() As String
        Dim sSend As New StringBlock
        Dim sHREF As String = ""
        Dim iIterator As Integer = 0
        Dim aRowNames As New ArrayList
        Dim aRowValues As New ArrayList
        Dim sStatus As String = ""
        Dim myData As New DataSet
        ' The subquery limits associations to this module and correlates UniqueID with each
        ' question's PollID.
        myData = control.ExecuteSQL(1, "SELECT * FROM PNQQuestions WHERE PollID IN (SELECT UniqueID FROM Associations WHERE ModuleID='" & GetModuleID & "' AND (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND UniqueID=PollID) ORDER BY StartDate DESC")
        If myData.Tables(0).Rows.Count = 0 Then
            sSend.Send("<p class=""errorMsg"">" & component.LangText("No polls have been added.") & "</p>")
        Else
            sSend.Send(component.startForm("/cwadmin/admpolls.aspx?PortalID=" & component.intPortalID, "frmPolls"))
            sSend.Send(component.insHidden("Page", component.Request("Page")))
            aRowNames.Add("Delete polls")
            aRowValues.Add("DeletePolls")
            sSend.Send(component.drawFilterTable(aRowNames, aRowValues, "frmPolls"))
            sSend.Send(component.startTable(GetModuleID))
            sSend.Send(component.drawTitleBar("Manage Polls", "6"))
            sSend.Send(component.startRow())
            ' The header checkbox passes its checked state to the client-side boxcheck function
            ' for the whole form.
            sSend.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            sSend.Send(component.drawColumn(2, 0, "Status"))
            sSend.Send(component.drawColumn(3, 0, "Question"))
            sSend.Send(component.drawColumn(4, 0, "Start Date"))
            sSend.Send(component.drawColumn(5, 0, "End Date"))
            sSend.Send(component.drawColumn(6, 0, "View"))
            sSend.Send(component.endRow())
            For Each objRow As DataRow In myData.Tables(0).Rows
                ' Data rows are numbered from 1, and the header row is drawn with 0.
                iIterator += 1
                ' Every cell except the checkbox links to the edit page. Page is carried along so
                ' the admin returns to the same list position.
                sHREF = "/cwadmin/admpolls.aspx?DoAction=ModifyPoll&PollID=" & component.openNull(objRow("PollID")) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page")) & "&PortalID=" & component.intPortalID
                ' DateDiff("d", x, Today) is zero or more when x is today or earlier. Start 3 days
                ' ago and end in 2 days gives 3 >= 0 and -2 <= 0, so the poll is Active. A poll
                ' ending today (0) is still Active. One ending yesterday (1) falls to Ended, and a
                ' future start is Not Started.
                If DateDiff("d", component.openNull(objRow("StartDate")), Today) >= 0 And DateDiff("d", component.openNull(objRow("EndDate")), Today) <= 0 Then
                    sStatus = component.LangText("Active")
                ElseIf DateDiff("d", component.openNull(objRow("StartDate")), Today) >= 0 And DateDiff("d", component.openNull(objRow("EndDate")), Today) >= 0 Then
                    sStatus = component.LangText("Ended")
                Else
                    sStatus = component.LangText("Not Started")
                End If
                sSend.Send(component.startRow(iIterator))
                ' Each checkbox is named PollID, and ADM_Polls_Delete splits the posted PollID
                ' value on commas.
                sSend.Send(component.drawColumn(1, iIterator, component.insCheckbox("PollID", component.openNull(objRow("PollID")), "", "", ""), False))
                sSend.Send(component.drawColumn(2, iIterator, sStatus, False, , , sHREF))
                sSend.Send(component.drawColumn(3, iIterator, component.openNull(objRow("Question")), False, , , sHREF))
                sSend.Send(component.drawColumn(4, iIterator, component.openNull(objRow("StartDate")), False, , , sHREF))
                sSend.Send(component.drawColumn(5, iIterator, component.openNull(objRow("EndDate")), False, , , sHREF))
                sSend.Send(component.drawColumn(6, iIterator, component.insHref("/cwadmin/admpolls.aspx?DoAction=ViewPoll&PollID=" & component.openNull(objRow("PollID")), "View"), False, , , sHREF))
                sSend.Send(component.endRow())
            Next
            sSend.Send(component.endTable)
            sSend.Send(component.endForm)
        End If
        myData.Dispose()
        myData = Nothing
        Return sSend.HTMLsource
    End Function

    ''' <summary>
    ''' Removes one option by the OptionID in the request, together with the votes counted in it.
    ''' This runs from the Delete buttons that ADM_Polls_Modify renders with DoAction=DeleteOption.
    ''' </summary>
    Public Sub ADM_Polls_Options_Delete()
        control.ExecuteSQL(0, "DELETE FROM PNQOptions WHERE OptionID='" & component.FixWord(component.Request("OptionID")) & "'")
    End Sub

    ''' <summary>
    ''' Handles both saving and showing the add/edit form. When DoAction is SavePoll, it writes the
    ''' question, new options and portal associations, then redirects. Otherwise it loads the poll
    ''' named by PollID, or defaults for a new one, and renders the form.
    ''' </summary>
    Public Function ADM_Polls_Modify() As String
        Dim sSend As New StringBlock
        Dim sAddEdit As String = ""
        Dim sQuestion As String = ""
        Dim sStartDate As String = ""
        Dim sEndDate As String = ""
        Dim sPAction As String = ""
        Dim aParts() As String = Nothing
        Dim lCount As Long = 0
        Dim sPollID As String = ""
        If component.Request("DoAction") = "SavePoll" Then
            Dim sFields As String = "Question,StartDate,EndDate"
            ' A blank PollID means a new poll, which takes its ID from GetIdentity.
            If component.Request("PollID") <> "" Then
                sPollID = component.Request("PollID")
            Else
                sPollID = GetIdentity()
            End If
            ' In the trailing arguments, field names come before |$$| and values after it, with
            ' multiple entries separated by |%|.
            component.UpdateRecord(sFields, "PNQQuestions", "PollID", sPollID, "", "PollID|$$|" & sPollID)
            ' Reads up to ten OptionN fields and skips blank ones. Each non-blank field becomes a
            ' new option with its own identity and SelectedCount 0. Existing options are never
            ' edited here.
            For i As Integer = 1 To 10
                If component.Request("Option" & i) <> "" Then
                    component.UpdateRecord("", "PNQOptions", "OptionID", "0", "PollID|%|PollOption|%|SelectedCount|$$|" & sPollID & "|%|" & component.Request("Option" & i) & "|%|0", "OptionID|$$|" & GetIdentity)
                End If
            Next
            ' Associations are replaced, not merged: all rows for this poll are deleted and then
            ' rebuilt, so portals left unselected disappear.
            control.ExecuteSQL(0, "DELETE FROM Associations WHERE ModuleID='" & GetModuleID & "' AND UniqueID='" & component.FixWord(sPollID) & "'")
            ' PortalIDs is a comma list of pipe-wrapped IDs such as "|3|,|5|". If it contains
            ' |-1|, only one all-portals row is written and the other selections are ignored.
            If InStr(component.Request("PortalIDs"), "|-1|", CompareMethod.Text) > 0 Then
                control.ExecuteSQL(0, "INSERT INTO Associations (AssociationID,UniqueID,ModuleID,PortalID) VALUES('" & GetIdentity() & "','" & component.FixWord(sPollID) & "','" & GetModuleID & "','-1')")
            Else
                ' Stripping the pipes and splitting on commas turns "|3|,|5|" into "3" and "5",
                ' giving one association row each. With portals disabled, the hidden field's "|0|"
                ' gives a single row for portal 0.
                aParts = Split(Replace(component.Request("PortalIDs"), "|", ""), ",")
                For i As Integer = 0 To UBound(aParts)
                    control.ExecuteSQL(0, "INSERT INTO Associations (AssociationID,UniqueID,ModuleID,PortalID) VALUES('" & GetIdentity() & "','" & component.FixWord(sPollID) & "','" & GetModuleID & "','" & component.FixWord(aParts(i)) & "')")
                Next
            End If
            ' After saving, the browser is sent to the edit page for the saved poll, so a newly
            ' created poll reopens with its ID.
            component.Redirect("/cwadmin/admpolls.aspx?DoAction=ModifyPoll&PollID=" & clsEncoding.UrlEncode(sPollID) & "&PortalID=" & component.intPortalID)
        End If

        Dim myData As New DataSet
        Dim myData1 As New DataSet
        ' No row, either for a new poll or an unknown ID, selects the Add defaults below.
        myData = control.ExecuteSQL(1, "SELECT * FROM PNQQuestions WHERE PollID='" & component.FixWord(component.Request("PollID")) & "'")
        If myData.Tables(0).Rows.Count = 0 Then
            sAddEdit = "Add Poll"
            sStartDate = component.Format_Date(Today, 1, 1)
            ' A new poll runs from today to 30 days later.
            sEndDate = component.Format_Date(DateAdd("d", 30, Today), 1, 1)
            ' Preselects the current portal in the same pipe-wrapped form that GetPortalList
            ' receives and the save path parses.
            sPAction = "|" & component.intPortalID & "|"
        Else
            sAddEdit = "Edit Poll"
            sQuestion = component.openNull(myData.Tables(0).Rows(0).Item("Question"))
            sStartDate = component.Format_Date(component.openNull(myData.Tables(0).Rows(0).Item("StartDate")), 1, 1)
            sEndDate = component.Format_Date(component.openNull(myData.Tables(0).Rows(0).Item("EndDate")), 1, 1)
            ' Rebuilds the saved portals into the comma list, so association rows for portals 3
            ' and 5 give "|3|,|5|".
            myData1 = control.ExecuteSQL(1, "SELECT PortalID FROM Associations WHERE UniqueID='" & component.openNull(myData.Tables(0).Rows(0).Item("PollID")) & "' AND ModuleID='" & GetModuleID & "'")
            For Each objRow As DataRow In myData1.Tables(0).Rows
                lCount += 1
                If lCount > 1 Then sPAction &= ","
                sPAction &= "|" & component.openNull(objRow("PortalID")) & "|"
            Next
            myData1.Dispose()
            myData1 = Nothing
        End If
        myData.Dispose()
        myData = Nothing
        ' The first Verify_Form call passes START and the last passes END. Any field check added,
        ' like the portal check, must stay between them.
        sSend.Send(component.Verify_Form("frmPolls", "Question", "Question", "String", "START", "", "", "Verify", False, "1"))
        sSend.Send(component.Verify_Form("frmPolls", "StartDate", "Start Date", "Date", "", "", "", "Verify", False, "1"))
        ' Portal selection appears only when setup option 60 PortalsEnable is "Enable". Otherwise
        ' a hidden PortalIDs of "|0|" is sent.
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            sSend.Send(component.Verify_Form("frmPolls", "PortalIDs", "", "", "", "SelPortals", "GatherIDs", "Verify", False, "1"))
        End If
        sSend.Send(component.Verify_Form("frmPolls", "EndDate", "End Date", "Date", "END", "", "", "Verify", False, "1"))
        ' On window load, the client-side Calendar attaches a date picker to each date box and its
        ' icon, using the site's date format.
        sSend.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sSend.Send("function setupCalendars()")
        sSend.Send("{")
        sSend.Send("Calendar.setup({dateField: 'StartDate',triggerElement: 'StartDate',dateFormat: '" & component.GetDateFormat & "'})")
        sSend.Send("Calendar.setup({dateField: 'StartDate',triggerElement: 'imgStartDate',dateFormat: '" & component.GetDateFormat & "'})")
        sSend.Send("Calendar.setup({dateField: 'EndDate',triggerElement: 'EndDate',dateFormat: '" & component.GetDateFormat & "'})")
        sSend.Send("Calendar.setup({dateField: 'EndDate',triggerElement: 'imgEndDate',dateFormat: '" & component.GetDateFormat & "'})")
        sSend.Send("}")
        sSend.Send("Event.observe(window, 'load', function() { setupCalendars() })")
        sSend.Send("</script>")
        sSend.Send(component.startForm("/cwadmin/admpolls.aspx?DoAction=SavePoll", "frmPolls"))
        sSend.Send(component.insHidden("PortalID", component.intPortalID))
        ' Echoes the request's PollID, which is blank for a new poll, so the save path knows
        ' whether to create one.
        sSend.Send(component.insHidden("PollID", component.Request("PollID")))
        sSend.Send(component.insHidden("Page", component.Request("Page")))
        sSend.Send("<table align=""center"" class=""Table"">")
        sSend.Send("<tr class=""TableTitle"">")
        sSend.Send("<td colspan=""2"" align=""center""><b>" & component.LangText(sAddEdit) & "</b></td>")
        sSend.Send("</tr><tr class=""TableBody1"">")
        sSend.Send("<td width=""100""><b>" & component.LangText("Poll Question") & "</b></td>")
        sSend.Send("<td>" & component.insTextbox("Question", "250", "255", sQuestion) & "</td>")
        sSend.Send("</tr>")
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            sSend.Send("<tr class=""TableBody1"">")
            sSend.Send("<td colspan=""2""><b>" & component.LangText("List this poll in the following selected Portals") & "</b></td>")
            sSend.Send("</tr><tr>")
            sSend.Send("<td colspan=""2"">" & component.GetPortalList(sPAction, "frmPolls", True) & "</td>")
            sSend.Send("</tr>")
        Else
            sSend.Send(component.insHidden("PortalIDs", "|0|"))
        End If
        sSend.Send("<tr class=""TableBody1"">")
        sSend.Send("<td width=""100""><b>" & component.LangText("Start Date") & "</b></td>")
        sSend.Send("<td>" & component.insTextbox("StartDate", "100", "10", sStartDate))
        sSend.Send(component.insImage("/images/admin/calendar.gif", "Select Date", "", "", True, "imgStartDate"))
        sSend.Send("</td>")
        sSend.Send("</tr><tr class=""TableBody1"">")
        sSend.Send("<td width=""100""><b>" & component.LangText("End Date") & "</b></td>")
        sSend.Send("<td>" & component.insTextbox("EndDate", "100", "10", sEndDate))
        sSend.Send(component.insImage("/images/admin/calendar.gif", "Select Date", "", "", True, "imgEndDate"))
        sSend.Send("</td>")
        sSend.Send("</tr>")
        ' A new poll has no options, so ten blank boxes are shown, matching the ten fields the
        ' save loop reads.
        myData1 = control.ExecuteSQL(1, "SELECT * FROM PNQOptions WHERE PollID='" & component.FixWord(component.Request("PollID")) & "'")
        If myData1.Tables(0).Rows.Count = 0 Then
            sSend.Send("<tr class=""TableHeader"">")
            sSend.Send("<td colspan=""2""><b>" & component.LangText("Option Selection") & "</b></td>")
            sSend.Send("</tr>")
            For i As Integer = 1 To 10
                sSend.Send("<tr class=""TableBody1"">")
                sSend.Send("<td width=""100""><b>" & component.LangText("Option " & i) & "</b></td>")
                sSend.Send("<td>" & component.insTextbox("Option" & i, "250", "50", "") & "</td>")
                sSend.Send("</tr>")
            Next
        Else
            sSend.Send("<tr class=""TableHeader"">")
            sSend.Send("<td colspan=""2""><b>" & component.LangText("Option Selection") & "</b></td>")
            sSend.Send("</tr>")
            ' Existing options are shown as plain text with a Delete button. Their wording cannot
            ' be changed from this form.
            For Each objRow As DataRow In myData1.Tables(0).Rows
                sSend.Send("<tr class=""TableBody1"">")
                sSend.Send("<td width=""100"">" & component.insButton("Delete", "/cwadmin/admpolls.aspx?OptionID=" & component.openNull(objRow("OptionID")) & "&PollID=" & clsEncoding.UrlEncode(component.Request("PollID")) & "&DoAction=DeleteOption&PortalID=" & component.intPortalID) & "</td>")
                sSend.Send("<td>" & component.openNull(objRow("PollOption")) & "</td>")
                sSend.Send("</tr>")
            Next
            ' Five extra boxes named Option1 to Option5 let options be appended. The save loop
            ' reads these names like any others up to Option10.
            For i As Integer = 1 To 5
                sSend.Send("<tr class=""TableBody1"">")
                sSend.Send("<td width=""100""><b>" & component.LangText("Option " & i) & "</b></td>")
                sSend.Send("<td>" & component.insTextbox("Option" & i, "250", "50", "") & "</td>")
                sSend.Send("</tr>")
            Next
        End If
        myData1.Dispose()
        myData1 = Nothing
        sSend.Send("<tr class=""TableBody1"">")
        sSend.Send("<td colspan=""2"" align=""center"">")
        sSend.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " ")
        ' Save calls the client-side Verify function assembled by the Verify_Form calls above.
        sSend.Send(component.InsButton("Save", "javascript:Verify()") & "</td>")
        sSend.Send("</tr></table>")
        sSend.Send(component.EndForm)
        Return sSend.HTMLsource
    End Function


    ''' <summary>
    ''' Deletes every poll in the comma-separated PollID list from the manage form's checkboxes. For
    ''' example, "7,9" makes two passes. Each pass removes the question, its options and this
    ''' module's associations for that ID.
    ''' </summary>
    Public Sub ADM_Polls_Delete()
        Dim aPollID() As String = Nothing
        aPollID = Split(component.Request("PollID"), ",")
        For i As Integer = 0 To UBound(aPollID)
            control.ExecuteSQL(0, "DELETE FROM PNQQuestions WHERE PollID='" & component.FixWord(aPollID(i)) & "'")
            control.ExecuteSQL(0, "DELETE FROM PNQOptions WHERE PollID='" & component.FixWord(aPollID(i)) & "'")
            control.ExecuteSQL(0, "DELETE FROM Associations WHERE UniqueID='" & component.FixWord(aPollID(i)) & "' AND ModuleID='" & GetModuleID & "'")
        Next
    End Sub

    ''' <summary>
    ''' Shows an admin summary of a poll: the question, its total votes and each option's share. The
    ''' total is summed in a first pass over the options so that the second pass can compute
    ''' percentages.
    ''' </summary>
    Public Function ADM_Polls_View() As String
        Dim sSend As New StringBlock
        Dim sPollID As String = ""
        Dim lTotalVotes As Long = 0
        Dim lPercent As Long = 0
        sPollID = component.Request("PollID")
        sSend.Send("<br/>")

        Dim myData As New DataSet
        Dim myData1 As New DataSet
        myData = control.ExecuteSQL(1, "SELECT * FROM PNQQuestions WHERE PollID='" & component.FixWord(sPollID) & "'")
        If myData.Tables(0).Rows.Count = 0 Then
            sSend.Send("<b>" & component.LangText("No Such Poll") & "</b>")
        Else
            sSend.Send("<b>" & component.openNull(myData.Tables(0).Rows(0).Item("Question")) & "</b><br/>")
            myData1 = control.ExecuteSQL(1, "SELECT * FROM PNQOptions WHERE PollID='" & component.FixWord(sPollID) & "'")
            ' With no options, no vote total or rows are written.
            If myData1.Tables(0).Rows.Count > 0 Then
                For Each objRow As DataRow In myData1.Tables(0).Rows
                    lTotalVotes += CLng(component.openNull(objRow("SelectedCount")))
                Next
                sSend.Send("<b>" & component.LangText("Number of votes:") & "</b> " & lTotalVotes)
                sSend.Send("<table>")
                For Each objRow As DataRow In myData1.Tables(0).Rows
                    ' The zero-total guard shows every option at 0% before anyone has voted.
                    ' Otherwise counts of 3, 1 and 0 out of 4 give 75, 25 and 0.
                    If lTotalVotes > 0 Then
                        ' Math.Round rounds halves to the even number, so 1 of 8 (12.5) shows as
                        ' 12 and 3 of 8 (37.5) as 38.
                        lPercent = Math.Round(CLng(component.openNull(objRow("SelectedCount"))) / lTotalVotes * 100)
                    Else
                        lPercent = 0
                    End If
                    sSend.Send("<tr>")
                    sSend.Send("<td>" & component.openNull(objRow("PollOption")) & "</td>")
                    sSend.Send("<td>" & lPercent & "%</td>")
                    sSend.Send("</tr>")
                Next
            End If
            sSend.Send("</table>")
            myData1.Dispose()
            myData1 = Nothing
        End If
        myData.Dispose()
        myData = Nothing
        sSend.Send("<p align=""center"">" & component.InsHref("javascript:history.back(1)", "Go Back") & "</p>")
        Return sSend.HTMLsource
    End Function

#End Region

#Region " USER (modPolls-U) "

    ''' <summary>
    ''' Lists polls whose run includes the current time and that are visible in this portal or all
    ''' portals, newest first. Each question links to the public view page.
    ''' </summary>
    Public Function USR_Polls_Main() As String
        Dim sSend As New StringBlock
        Dim iIterator As Integer = 0
        Dim objRow As DataRow
        Dim myData As New DataSet
        ' The date window is applied in SQL by comparing StartDate and EndDate to Now formatted by
        ' Format_Date style 6. This differs from the day-based status test in ADM_Polls_Manage.
        myData = control.ExecuteSQL(1, "SELECT * FROM PNQQuestions WHERE StartDate <= '" & component.Format_Date(Now, 6) & "' AND EndDate >= '" & component.Format_Date(Now, 6) & "' AND PollID IN (SELECT UniqueID FROM Associations WHERE ModuleID='" & GetModuleID & "' AND (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND UniqueID=PollID) ORDER BY StartDate DESC")
        If myData.Tables(0).Rows.Count = 0 Then
            sSend.Send("<p class=""errorMsg"">" & component.LangText("Sorry no polls to list.") & "</p>")
        Else
            sSend.Send(component.startTable(GetModuleID))
            sSend.Send(component.startRow())
            sSend.Send(component.drawColumn(1, 0, "Poll Question"))
            sSend.Send(component.drawColumn(2, 0, "Date Started"))
            sSend.Send(component.endRow())
            For Each objRow In myData.Tables(0).Rows
                iIterator += 1
                sSend.Send(component.startRow())
                sSend.Send(component.drawColumn(1, iIterator, component.insHref("polls.aspx?DoAction=ViewPoll&PollID=" & component.openNull(objRow("PollID")), component.openNull(objRow("Question")), "", False), False))
                sSend.Send(component.drawColumn(2, iIterator, component.openNull(objRow("StartDate")), False))
                sSend.Send(component.endRow())
            Next
            sSend.Send(component.endTable)
        End If
        myData.Dispose()
        myData = Nothing
        Return sSend.HTMLsource
    End Function

    ''' <summary>
    ''' Renders one poll for visitors: the question, each option with a percentage bar, and the
    ''' total. A Vote link appears only while no rating is recorded for this poll and the PollsVote
    ''' security key passes.
    ''' </summary>
    Public Function USR_Polls_View() As String
        Dim sSend As New StringBlock
        Dim sPollID As String = ""
        Dim sCheck As String = ""
        Dim dVotes As Double = 0
        Dim iPercent As Integer = 0
        Dim objRow As DataRow
        Dim objRow1 As DataRow
        sPollID = component.Request("PollID")
        ' USR_Polls_Vote redirects here with Posted=Y after a non-AJAX vote.
        If component.Request("Posted") = "Y" Then
            sSend.Send("<p class=""successMsg"">" & component.LangText("Thank you for voting.") & "</p>")
        End If
        Dim myData As New DataSet
        myData = control.ExecuteSQL(1, "SELECT * FROM PNQQuestions WHERE PollID='" & component.FixWord(sPollID) & "'")
        If myData.Tables(0).Rows.Count = 0 Then
            sSend.Send("<p class=""errorMsg"">" & component.LangText("No Such Poll") & "</p>")
        Else
            Dim myData1 As New DataSet
            If component.Check_Rating(GetModuleID, sPollID) Then
                sCheck = "False"
            Else
                sCheck = "True"
            End If
            myData1 = control.ExecuteSQL(1, "SELECT * FROM PNQOptions WHERE PollID='" & component.FixWord(sPollID) & "'")
            ' A poll with a question but no options shows a message instead of an empty block.
            If myData1.Tables(0).Rows.Count = 0 Then
                sSend.Send("<p class=""errorMsg"">" & component.LangText("There are no polls to display at this time.") & "</p>")
            Else
                sSend.Send("<div id=""randompoll"">")
                sSend.Send(component.openNull(myData.Tables(0).Rows(0).Item("Question")) & "<br/><br/>")
                For Each objRow In myData1.Tables(0).Rows
                    ' The total is kept as a Double, so the division below yields a fraction
                    ' before rounding. For example, 2 of 3 votes gives 66.67, shown as 67.
                    dVotes += CInt(component.openNull(objRow("SelectedCount")))
                Next
                For Each objRow1 In myData1.Tables(0).Rows
                    If dVotes > 0 Then
                        iPercent = Math.Round(CInt(component.openNull(objRow1("SelectedCount"))) / dVotes * 100)
                    Else
                        iPercent = 0
                    End If
                    sSend.Send(component.openNull(objRow1("PollOption")))
                    ' Check_Rating returning False means no vote is recorded yet for this poll,
                    ' the same test USR_Polls_Vote uses before counting.
                    If component.Check_Rating(GetModuleID, sPollID) = False And component.CompareKeys(component.Security("PollsVote"), True) = True Then
                        sSend.Send(" : " & component.insHref("polls.aspx?DoAction=Vote&PollID=" & clsEncoding.UrlEncode(sPollID) & "&OptionID=" & component.openNull(objRow1("OptionID")), "Vote"))
                    End If
                    ' Each option's rounded percentage is passed to USR_Poll_Result_Graph to draw
                    ' its bar.
                    sSend.Send("<br/>" & USR_Poll_Result_Graph(iPercent))
                Next
                sSend.Send("<br/><br/>" & component.LangText("Total Votes") & " " & dVotes)
                sSend.Send("</div>")
            End If
            myData1.Dispose()
            myData1 = Nothing
        End If
        myData.Dispose()
        myData = Nothing
        Return sSend.HTMLsource
    End Function

    ''' <summary>
    ''' Records one vote, then marks the poll as rated for this visitor. Work happens only when
    ''' Check_Rating finds no earlier rating. The session flag is set on every call, and non-AJAX
    ''' requests are redirected to the view page.
    ''' </summary>
    Public Sub USR_Polls_Vote()
        Dim lTotalVotes As Long = 0
        Dim sActivity As String = ""

        If Not component.Check_Rating(GetModuleID, component.Request("PollID")) Then
            Dim myData As New DataSet
            ' The option must match both OptionID and PollID, so an option from another poll finds
            ' no row and nothing is counted.
            myData = control.ExecuteSQL(1, "SELECT * FROM PNQOptions WHERE OptionID='" & component.FixWord(component.Request("OptionID")) & "' AND PollID='" & component.FixWord(component.Request("PollID")) & "'")
            If myData.Tables(0).Rows.Count > 0 Then
                ' Points_Check_Redirect is called before the activity entry or the count update is
                ' written.
                component.Points_Check_Redirect(GetModuleID, "PostVotePoll")
                lTotalVotes = component.openNull(myData.Tables(0).Rows(0).Item("SelectedCount"))
                ' The activity text keeps the [[Username]] placeholder and wraps the chosen option
                ' in ~~ markers, with CRLF between lines.
                sActivity = component.LangText("[[Username]] has voted for a poll") & Chr(13) & Chr(10)
                sActivity &= component.LangText("Voted For: ~~" & component.openNull(myData.Tables(0).Rows(0).Item("PollOption")) & "~~") & Chr(13) & Chr(10)
                component.Activity_Write("VOTEPOLL", sActivity, GetModuleID, component.Request("PollID"))
                ' The database adds one to the stored SelectedCount rather than writing back the
                ' value read above.
                control.ExecuteSQL(0, "UPDATE PNQOptions SET SelectedCount = SelectedCount + 1 WHERE OptionID='" & component.FixWord(component.Request("OptionID")) & "' AND PollID='" & component.FixWord(component.Request("PollID")) & "'")
            End If
            myData.Dispose()
            myData = Nothing
            ' Write_Rating runs even when no option matched, so an invalid OptionID still marks
            ' the poll as rated.
            component.Write_Rating(GetModuleID, component.Request("PollID"))
        End If
        ' The session key joins "RATE", the module ID and the PollID. For poll 7 it is "RATE257".
        HttpContext.Current.Session("RATE" & GetModuleID & component.Request("PollID")) = "Yes"

        ' AJAX callers get no redirect. Other callers go back to the view page with Posted=Y,
        ' which shows the thank-you message.
        If component.Request("ajax", True) <> "true" Then
            component.Redirect("polls.aspx?DoAction=ViewPoll&PollID=" & clsEncoding.UrlEncode(component.Request("PollID")) & "&Posted=Y")
        End If

    End Sub

    ''' <summary>
    ''' Draws a bar as an outer background div and an inner div whose width is iResult percent,
    ''' followed by the number. For example, 40 gives a 40% wide fill and "40%". Callers pass
    ''' rounded percentages from 0 to 100.
    ''' </summary>
    Public Function USR_Poll_Result_Graph(ByVal iResult As Integer) As String
        Return "<div class=""PollGraphBG""><div class=""PollGraphResults"" style=""width:" & iResult & "%;""></div></div><div class=""PollGraphPercent"">" & iResult & "%</div>"
    End Function


#End Region


End Class
