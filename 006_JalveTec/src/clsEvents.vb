
''' <summary>
''' Renders and maintains an event calendar for the current portal: month grids, event lists,
''' single-event pages, a post/edit form, keyword search, newest-event blocks and admin screens for
''' events and event types. Every output is an HTML string built in a StringBlock. Reads go through
''' control.ExecuteSQL(1, ...) and use the first table of the returned DataSet, while writes use
''' ExecuteSQL(0, ...); request values, access-key checks, text and markup helpers come from the
''' shared component instance. A recurring event is stored as one row per occurrence, and all of
''' them share the LinkID of the first occurrence, so edit, delete, admin and search code treat the
''' row where EventID equals LinkID as the series head. The list, calendar, view and search queries
''' show approved rows that are shared or owned by the session user.
''' </summary>
Public Class clsEvents

    ''' <summary>
    ''' Database access object for the class; every query and update below goes through its
    ''' ExecuteSQL, with 1 where the returned DataSet is read and 0 where the result is ignored.
    ''' </summary>
    Private control As clsDBOpen
    ''' <summary>
    ''' Helper instance used throughout for request values, the session user, access-key checks,
    ''' language text, date formatting and HTML builders; both fields are created once per clsEvents
    ''' instance in New.
    ''' </summary>
    Private component As clsFunctions
    ''' <summary>
    ''' Module id passed to Setup, Activity_Write, points, upload, filter and table helpers so they
    ''' act on this module's settings and records.
    ''' </summary>
    Private Const GetModuleID As Long = 46

    Sub New()
        control = New clsDBOpen
        component = New clsFunctions
    End Sub

    ''' <summary>
    ''' Builds the public events page. Setup(GetModuleID, "EventsSide") chooses the layout: "Yes"
    ''' stacks two 280px calendars in a narrow left cell and puts the event list beside them; any
    ''' other value draws a 350px calendar with two 140px calendars to its right, then the event
    ''' list below the table.
    ''' </summary>
    Public Function USR_Events_Main() As String
        Dim strStatus As String
        Dim sbMain As New StringBlock

        strStatus = component.Setup(GetModuleID, "EventsSide")

        If strStatus = "Yes" Then
            sbMain.Send("<table width=""100%"">")
            sbMain.Send("<tr><td valign=""top"" align=""center"">")
            ' The first calendar uses the requested or current month; intAddMonth 1 draws the
            ' month after it.
            sbMain.Send(USR_Draw_Calendar(280) & "<br/>")
            sbMain.Send(USR_Draw_Calendar(280, 1))
            sbMain.Send("</td><td width=""100%"" valign=""top"">")
            sbMain.Send(USR_Events_Table())
            sbMain.Send("</td></tr>")
            sbMain.Send("</table>")
        Else
            'Display the calendar
            sbMain.Send("<table width=""490"">")
            sbMain.Send("<tr><td valign=""top"" width=""350"">")
            sbMain.Send(USR_Draw_Calendar(350))
            sbMain.Send("</td><td valign=""top"" width=""140"">")
            ' The two narrow calendars show the next month and the month after that.
            sbMain.Send(USR_Draw_Calendar(140, 1))
            sbMain.Send("<br/>")
            sbMain.Send(USR_Draw_Calendar(140, 2))
            sbMain.Send("</td></tr>")
            sbMain.Send("</table>")
        End If

        ' Only the non-side layout appends the list here, because the side layout already placed
        ' it inside its table cell.
        If strStatus <> "Yes" Then
            'Display events list
            sbMain.Send(USR_Events_Table())
        End If

        USR_Events_Main = sbMain.HTMLsource
    End Function

    ''' <summary>
    ''' Builds the event list for the selected period. dateSession and the month and year are
    ''' derived from the Date, Month and Year request values, in the same way USR_Draw_Calendar does
    ''' it. Each pass queries visible approved events of this portal and writes a table with a type
    ''' dropdown, paged rows, and Edit/Del buttons for owners and EventsAdmin holders. Each row's
    ''' type is checked again against AccessKeys, so events of types the viewer may not see are left
    ''' out.
    ''' </summary>
    Public Function USR_Events_Table() As String
        Dim sbEventsList As New StringBlock
        Dim blnValid As Boolean
        Dim intEventsCounter, intPage, intBeg, intEnd, intTotalRecs, intTotalPages, intIterator, intChangeType, intPerPage As Integer
        Dim strSQL, strEventType, strWhere, strQueryString22 As String
        Dim dateSession As Date
        Dim intCurrentMonth, intCurrentYear As Integer
        Dim intLoops As Integer

        intLoops = 0
        intPage = 0
        intBeg = 0
        intEventsCounter = 0
        intPerPage = 0
        intTotalRecs = 0
        intTotalPages = 0
        intEnd = 0
        strSQL = ""
        strWhere = ""
        dateSession = Today
        intCurrentMonth = 0
        intCurrentYear = 0
        intChangeType = 0
        strQueryString22 = ""
        blnValid = False
        strEventType = ""

        'Get type of site
        Dim strSiteType As String = component.GetSiteLanguage()
        ' blnEuro switches the month/year fallback below to a day-first string; for NL-NL sites
        ' the session locale id is also changed before any date string is converted.
        Dim blnEuro As Boolean = False
        If strSiteType = "NL-NL" Then
            blnEuro = True
            System.Web.HttpContext.Current.Session.LCID = 1043
        End If

        'Get Date if it's passed in the querystring
        If IsDate(component.Request("Date", True)) Then
            ' A parseable Date value wins. Otherwise a positive Month and Year build the first day
            ' of that month, e.g. Month=3 gives "1-3-<year>" on NL-NL sites and "3/1/<year>"
            ' elsewhere. With neither, dateSession stays Today.
            dateSession = component.Request("Date", True)
            'Parse and load Month
        ElseIf Val(component.Request("Month", True)) > 0 And Val(component.Request("Year", True)) > 0 Then
            If blnEuro Then
                dateSession = "1" & "-" & Val(component.Request("Month", True)) & "-" & Val(component.Request("Year", True))
            Else
                dateSession = Val(component.Request("Month", True)) & "/" & "1" & "/" & Val(component.Request("Year", True))
            End If

        End If

        If Not IsDate(dateSession) Then
            dateSession = Today.Date
        End If

        'Get Month
        If Val(component.Request("Month", True)) > 0 Then
            ' A requested Month sets intChangeType to 1, which makes the loop below run a second
            ' pass for the following month, and starts the query string that the page links keep.
            intCurrentMonth = CInt(Val(component.Request("Month", True)))
            intChangeType = 1
            strQueryString22 = "Month=" & intCurrentMonth & "&Year=" & Microsoft.VisualBasic.DateAndTime.Year(dateSession) & "&"
        Else
            ' Without a Month value the month comes from dateSession, and intChangeType stays 0
            ' unless Year is given.
            intCurrentMonth = Val(Microsoft.VisualBasic.DateAndTime.Month(dateSession))
        End If

        'Get Year
        If Val(component.Request("Year", True)) > 0 Then
            intCurrentYear = CInt(Val(component.Request("Year", True)))
            intChangeType = 1
            ' Rebuilt so the page links carry the requested year instead of the year of
            ' dateSession.
            strQueryString22 = "Month=" & intCurrentMonth & "&Year=" & intCurrentYear & "&"
        Else
            intCurrentYear = Val(Microsoft.VisualBasic.DateAndTime.Year(dateSession))
        End If

        Dim dsTable As New DataSet
        Dim dsEventTypes As New DataSet

        ' Pass 0 lists the month of dateSession. Pass 1 runs only when Month or Year was requested
        ' and lists the next month. The record total and the shown-event counter carry over from
        ' one pass to the next.
        For intLoops = 0 To intChangeType
            ' Reset on each pass so the filters of the previous month are not kept.
            strWhere = ""
            If component.Request("EventType", True) <> "" Then strWhere = strWhere + " AND TypeID='" & component.FixWord(component.Request("EventType", True)) & "'"
            ' The month and year filters come from dateSession shifted by intLoops months, so a
            ' second pass starting from December queries January of the next year; intCurrentMonth
            ' and intCurrentYear only decide whether each filter is added.
            If Val(intCurrentMonth) > 0 Then strWhere = strWhere + " AND Month(E.EventDate)='" & Val(Microsoft.VisualBasic.DateAndTime.Month(DateAdd(DateInterval.Month, intLoops, dateSession))) & "'"
            ' A positive Day value narrows both passes to that day number.
            If Val(component.Request("Day", True)) > 0 Then strWhere = strWhere + " AND Day(E.EventDate)='" & Val(component.Request("Day", True)) & "'"
            If Val(intCurrentYear) > 0 Then strWhere = strWhere + " AND Year(E.EventDate)='" & Val(Microsoft.VisualBasic.DateAndTime.Year(DateAdd(DateInterval.Month, intLoops, dateSession))) & "'"
            ' AND binds tighter than OR in the shared clause, so a row passes when it is shared,
            ' or when it is unshared and owned by the session user. The inner join to Members
            ' supplies Username and leaves out events whose UserID has no member row; results are
            ' ordered by date.
            strSQL = "SELECT E.*,M.Username FROM EventCalendar AS E,Members AS M WHERE E.UserID=M.UserID AND E.Approved='1' AND E.PortalID='" & component.intPortalID & "'" & strWhere & " AND (E.Shared='1' OR E.Shared='0' AND E.UserID='" & component.FixWord(component.Session_User_ID()) & "') ORDER BY E.EventDate"
            dsTable = control.ExecuteSQL(1, strSQL)

            ' Pass 0 always opens the table and title bar, so the type dropdown appears even with
            ' no events; pass 1 opens it only when the next month has rows. The closing tag is
            ' written under the same test further down.
            If dsTable.Tables(0).Rows.Count > 0 Or intLoops = 0 Then
                sbEventsList.Send("<table class=""Table"" width=""100%"">")
                sbEventsList.Send("<tr class=""TableTitle"">")
                ' The title spans 6 columns when a user is signed in, because Edit and Del are
                ' added; otherwise it spans 4.
                sbEventsList.Send("<td colspan=""" & IIf(component.Session_User_ID() <> "", "6", "4") & """>")

                ' The pass number in the form name keeps form names distinct when two passes
                ' render; the dropdown's onchange script refers to the form by that name.
                sbEventsList.Send(component.startForm("events.aspx", "frmEventType" & intLoops, "get", False, "", ""))
                ' Carries View forward so the chosen view survives the dropdown submit.
                If component.Request("View", True) <> "" Then sbEventsList.Send(component.insHidden("View", component.Request("View", True), ""))

                sbEventsList.Send("<table width=""100%"" cellpadding=""0"" cellspacing=""0""><tr>")
                sbEventsList.Send("<td><b>" & component.LangText("Events for", True) & " " & MonthName(Microsoft.VisualBasic.DateAndTime.Month(DateAdd(DateInterval.Month, intLoops, dateSession)), False) & ", " & Microsoft.VisualBasic.DateAndTime.Year(DateAdd(DateInterval.Month, intLoops, dateSession)) & "</b></td>")

                If intLoops = 0 Then
                    ' The type dropdown is built only on pass 0.
                    dsEventTypes = control.ExecuteSQL(1, "SELECT * FROM EventTypes WHERE PortalID='" & component.intPortalID & "' ORDER BY TypeName")
                    If dsEventTypes.Tables(0).Rows.Count > 0 Then
                        ' Hidden Date, Month and Year keep the selected period when the dropdown
                        ' submits this GET form.
                        sbEventsList.Send(component.insHidden("Date", component.Request("Date", True), ""))
                        sbEventsList.Send(component.insHidden("Month", component.Request("Month", True), ""))
                        sbEventsList.Send(component.insHidden("Year", component.Request("Year", True), ""))

                        ' Choosing an option submits the form at once, reloading the list with
                        ' EventType set; the "All Event Types" option sends an empty value, which
                        ' drops the type filter from the query.
                        sbEventsList.Send("<td align=""right""><select name=""EventType"" onchange=""document.frmEventType" & intLoops & ".submit()"" class=""Dropdown"">")

                        sbEventsList.Send("<option value="""">" & component.LangText("All Event Types", True) & "</option>")

                        For Each objType As DataRow In dsEventTypes.Tables(0).Rows
                            ' Only types whose AccessKeys pass CompareKeys for the viewer are
                            ' offered.
                            If component.CompareKeys(component.openNull(objType.Item("AccessKeys"), False), True, "") Then
                                ' The option whose TypeID equals the requested EventType is
                                ' preselected.
                                sbEventsList.Send("<option value=""" & component.openNull(objType.Item("TypeID"), False) & """" & IIf(component.Request("EventType", True) = component.openNull(objType.Item("TypeID"), False), " selected=""selected""", "") & ">" & component.openNull(objType.Item("TypeName"), False) & "</option>")
                            End If
                        Next

                        sbEventsList.Send("</select></td>")
                    Else
                        sbEventsList.Send("<td></td>")
                    End If

                    dsEventTypes.Dispose()
                End If

                sbEventsList.Send("</tr>")
                sbEventsList.Send("</table>")
                sbEventsList.Send(component.endForm())
                sbEventsList.Send("</td>")
                sbEventsList.Send("</tr>")
            End If


            'Display Events
            intPage = Val(component.Request("Page", True))
            ' intPerPage is one less than the configured page size, which makes it the offset from
            ' a page's first row index to its last; with 20 per page it is 19.
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            ' The total is cumulative across both passes.
            intTotalRecs = intTotalRecs + dsTable.Tables(0).Rows.Count
            If intPerPage <> 0 Then intTotalPages = intTotalRecs / intPerPage
            If intTotalRecs Mod 20 <> 0 Then intTotalPages = intTotalPages
            ' Page numbers below 2 start at row 0. Page p starts at p*intPerPage - intPerPage + p
            ' - 1; with intPerPage 19, page 2 covers indexes 20 to 39.
            If intPage <= 1 Then
                intBeg = 0
                intPage = 1
            Else
                intBeg = (intPage * intPerPage) - intPerPage + intPage - 1
            End If
            intEnd = intBeg + intPerPage
            ' Clamps the last index when there are fewer rows, e.g. 25 rows on page 2 gives intEnd
            ' 24. When the total equals intEnd no clamp happens, and the Exit For in the loop
            ' stops before a row past the table is read.
            If intTotalRecs < intEnd Then intEnd = intTotalRecs - 1

            If dsTable.Tables(0).Rows.Count > 0 Then

                ' Runs when the first row's month differs from intCurrentMonth, as on the second
                ' pass, where the query targets the following month. In that case the column
                ' header row is written and paging for this pass restarts at row 0, page 1.
                If Month(component.openNull(dsTable.Tables(0).Rows(0).Item("EventDate"), False)) <> intCurrentMonth Then

                    sbEventsList.Send("<tr class=""TableHeader"">")
                    sbEventsList.Send("<td valign=""top""><b>" & component.LangText("Date", True) & "</b></td>")
                    sbEventsList.Send("<td valign=""top""><b>" & component.LangText("Type", True) & "</b></td>")
                    sbEventsList.Send("<td valign=""top""><b>" & component.LangText("Subject", True) & "</b></td>")
                    sbEventsList.Send("<td valign=""top""><b>" & component.LangText("Posted By", True) & "</b></td>")
                    ' The Edit and Del headings match the two extra cells written for signed-in
                    ' users.
                    If component.Session_User_ID() <> "" Then
                        sbEventsList.Send("<td valign=""top"" width=""30""><b>" & component.LangText("Edit", True) & "</b></td>")
                        sbEventsList.Send("<td valign=""top"" width=""30""><b>" & component.LangText("Del", True) & "</b></td>")
                    End If
                    sbEventsList.Send("</tr>")
                    intBeg = 0
                    intPage = 1
                End If

                For intIterator = intBeg To intEnd
                    ' Stops the loop once the index reaches the row count, which happens when
                    ' intEnd was left unclamped.
                    If dsTable.Tables(0).Rows.Count = intIterator Then Exit For
                    ' Repeats the query's visibility rule in code: a row is written only when it
                    ' is shared or owned by the session user.
                    If component.openBoolean(dsTable.Tables(0).Rows(intIterator).Item("Shared")) = True Or component.openNull(dsTable.Tables(0).Rows(intIterator).Item("UserID"), False) = component.Session_User_ID() Then
                        ' Set for each visible row; the type check below may clear it.
                        blnValid = True

                        ' Looks up the event's type in this portal. An unknown type is shown as
                        ' the translated "N/A", while a type whose AccessKeys fail CompareKeys
                        ' hides the event by clearing blnValid.
                        dsEventTypes = control.ExecuteSQL(1, "SELECT * FROM EventTypes WHERE TypeID='" & component.openNull(dsTable.Tables(0).Rows(intIterator).Item("TypeID"), True) & "' AND PortalID='" & component.intPortalID & "'")
                        If dsEventTypes.Tables(0).Rows.Count = 0 Then
                            strEventType = component.LangText("N/A", True)
                        Else
                            If component.CompareKeys(component.openNull(dsEventTypes.Tables(0).Rows(0).Item("AccessKeys"), False), True, "") Then
                                strEventType = component.openNull(dsEventTypes.Tables(0).Rows(0).Item("TypeName"), False)
                            Else
                                blnValid = False
                            End If
                        End If
                        dsEventTypes.Dispose()

                        If blnValid Then
                            ' intEventsCounter counts rows actually written across both passes; it
                            ' feeds OffSetRows for the row class, the page list test and the
                            ' empty-list message.
                            intEventsCounter = intEventsCounter + 1
                            If component.OffSetRows(intEventsCounter) Then
                                sbEventsList.Send("<tr class=""TableBody1"">")
                            Else
                                sbEventsList.Send("<tr class=""TableBody2"">")
                            End If
                            sbEventsList.Send("<td valign=""top"">" & component.Format_Date(component.openNull(dsTable.Tables(0).Rows(intIterator).Item("EventDate"), False), 1, 1) & "</td>")
                            sbEventsList.Send("<td valign=""top"">" & strEventType & "</td>")
                            sbEventsList.Send("<td valign=""top"">" & component.insHref("events.aspx?DoAction=ViewEvent&EventID=" & component.openNull(dsTable.Tables(0).Rows(intIterator).Item("EventID"), False), component.openNull(dsTable.Tables(0).Rows(intIterator).Item("Subject"), False), "", False, "", "", "", "", "", True, "") & "</td>")
                            ' Username comes from the Members join in the query.
                            sbEventsList.Send("<td valign=""top"">" & component.openNull(dsTable.Tables(0).Rows(intIterator).Item("Username"), False) & "</td>")
                            If component.Session_User_ID() <> "" Then
                                ' Edit and Del buttons appear for the event's owner or a holder of
                                ' the EventsAdmin key; other signed-in users see "N/A" in both
                                ' cells.
                                If component.openNull(dsTable.Tables(0).Rows(intIterator).Item("UserID"), False) = component.Session_User_ID() Or component.CompareKeys(component.Security("EventsAdmin"), True, "") Then
                                    ' Both buttons pass LinkID as EventID, so they act on the
                                    ' series head of a recurring event. Del also carries Month,
                                    ' Year and Date back so the list can reopen on the same
                                    ' period.
                                    sbEventsList.Send("<td valign=""top"" width=""30"" align=""center"">" & component.InsButton("Edit", "events.aspx?DoAction=ModifyEvent&EventID=" & component.openNull(dsTable.Tables(0).Rows(intIterator).Item("LinkID"), False) & "&Date=" & clsEncoding.UrlEncode(component.openNull(dsTable.Tables(0).Rows(intIterator).Item("EventDate"), False)), "", "", "", "", "") & "</td>")
                                    sbEventsList.Send("<td valign=""top"" width=""30"" align=""center"">" & component.InsButton("Del", "events.aspx?DoAction=DeleteEvent&EventID=" & component.openNull(dsTable.Tables(0).Rows(intIterator).Item("LinkID"), False) & "&Action=ConfirmDelete&&Month=" & clsEncoding.UrlEncode(component.Request("Month", True)) & "&Year=" & clsEncoding.UrlEncode(component.Request("Year", True)) & "&Date=" & clsEncoding.UrlEncode(component.Request("Date", True)), "", "", "", "", "") & "</td>")
                                Else
                                    sbEventsList.Send("<td valign=""top"">" & component.LangText("N/A", True) & "</td>")
                                    sbEventsList.Send("<td valign=""top"">" & component.LangText("N/A", True) & "</td>")
                                End If
                            End If
                            sbEventsList.Send("</tr>")
                        End If
                    End If
                Next
            End If

            ' Closes the table opened under the same condition above.
            If dsTable.Tables(0).Rows.Count > 0 Or intLoops = 0 Then
                sbEventsList.Send("</table>")
            End If

            dsTable.Dispose()

            ' Because the counter is cumulative, the page list is also written after pass 1
            ' whenever pass 0 wrote events.
            If intEventsCounter > 0 Then
                ' Page links keep the EventType filter and, when Month or Year was requested, the
                ' Month/Year part built above.
                sbEventsList.Send(component.PageList(intTotalRecs, intPerPage, intPage, "events.aspx?EventType=" & clsEncoding.UrlEncode(component.Request("EventType", True)) & "&" & strQueryString22, ""))
            End If
        Next

        ' Written once, after all passes, and only when no row was written.
        If intEventsCounter = 0 Then
            sbEventsList.Send("<p class=""errorMsg"">" & component.LangText("There currently are not any events to display.", True) & "</p>")
        End If

        Return sbEventsList.HTMLsource
    End Function

    ''' <summary>
    ''' Returns one month grid intWidth pixels wide. intAddMonth moves forward from the requested or
    ''' current date: 0 is the main calendar with previous and next links, and larger values give a
    ''' calendar titled with a single month link. Days are placed into a 49-cell array, seven rows
    ''' of seven. Each day is marked for today or for having visible events, and the rows are then
    ''' written out, leaving out trailing empty rows.
    ''' </summary>
    Public Function USR_Draw_Calendar(ByVal intWidth As Long, Optional ByVal intAddMonth As Long = 0) As String
        Dim sbCalendar As New StringBlock
        Dim objRow As System.Data.DataRow
        ' arrDays and arrFieldColor use indexes 1 to 49 as grid cells; arrEventDates is indexed by
        ' day of month and holds "Yes" for days with events.
        Dim arrDays(50), arrFieldColor(50), arrEventDates(49), strDate, strMonthTitle As String
        Dim datInput As Date = Date.Today.Date
        Dim dateForward As Date
        Dim intLastMonth, intNextMonth, intLastYear, intNextYear, intMonth, intYear As Integer
        Dim intIterator, intStartDay, intDay As Integer
        Dim intMonthDays As Integer

        'Get type of site
        Dim strSiteType As String = component.GetSiteLanguage()
        Dim blnEuro As Boolean = False
        If strSiteType = "NL-NL" Then
            blnEuro = True
            System.Web.HttpContext.Current.Session.LCID = 1043
        End If

        'Get Date if it's passed in the querystring
        If IsDate(component.Request("Date", True)) Then
            ' Same date selection as USR_Events_Table: Date first, then a positive Month and Year,
            ' otherwise today.
            datInput = component.Request("Date", True)
            'Parse and load Month
        ElseIf Val(component.Request("Month", True)) > 0 And Val(component.Request("Year", True)) > 0 Then
            If blnEuro Then
                datInput = "1" & "-" & Val(component.Request("Month", True)) & "-" & Val(component.Request("Year", True))
            Else
                datInput = Val(component.Request("Month", True)) & "/" & "1" & "/" & Val(component.Request("Year", True))
            End If
        End If

        If Not IsDate(datInput) Then
            datInput = Date.Today.Date
        End If

        If intAddMonth > 0 Then
            ' DateAdd with "m" moves the month and keeps the day where that day exists, so a shift
            ' of one month from the 31st lands on the last day of the next month.
            datInput = DateAdd("m", intAddMonth, datInput)
        End If

        'Get Month
        If Val(component.Request("Month", True)) > 0 And intAddMonth = 0 Then
            ' Requested Month and Year apply only to the main calendar; shifted calendars take
            ' both from the shifted datInput.
            intMonth = Val(component.Request("Month", True))
        Else
            intMonth = Val(Microsoft.VisualBasic.DateAndTime.Month(datInput))
        End If

        'Get Year
        If Val(component.Request("Year", True)) > 0 And intAddMonth = 0 Then
            intYear = Val(component.Request("Year", True))
        Else
            intYear = Val(Microsoft.VisualBasic.DateAndTime.Year(datInput))
        End If

        'Get Last month number
        intLastMonth = Microsoft.VisualBasic.DateAndTime.Month(DateAdd("m", -1, datInput))
        'Get Next month number
        intNextMonth = Microsoft.VisualBasic.DateAndTime.Month(DateAdd("m", 1, datInput))
        'Get Last monthYear
        intLastYear = Microsoft.VisualBasic.DateAndTime.Year(DateAdd("m", -1, datInput))
        ' The previous and next month and year are taken from datInput one month back and forward,
        ' so the year changes when the month wraps, e.g. going back from January gives December of
        ' the previous year; they feed the main calendar's arrow links.
        intNextYear = Microsoft.VisualBasic.DateAndTime.Year(DateAdd("m", 1, datInput))
        'Get date for next month
        dateForward = DateAdd("m", 1, datInput)
        'Get number of days in the current month
        intMonthDays = Date.DaysInMonth(Microsoft.VisualBasic.DateAndTime.Year(datInput), Microsoft.VisualBasic.DateAndTime.Month(datInput))
        'Get the day of the week the month starts on
        intStartDay = Weekday(DateAdd(DateInterval.Day, (-Microsoft.VisualBasic.DateAndTime.Day(datInput) + 1), datInput)) - 1
        'Adust start day for non-US sites (Sunday first or not)
        If blnEuro Then intStartDay = (intStartDay + 6) Mod 7

        Dim datRecords As New DataSet
        ' DISTINCT returns each event date once, under the same approved, portal and visibility
        ' rules as the event list; intMonth and intYear select the month, so the main calendar
        ' follows a requested Month and Year.
        datRecords = control.ExecuteSQL(1, "SELECT DISTINCT EventDate FROM EventCalendar WHERE (Month(EventDate)='" & intMonth & "' AND Year(EventDate)='" & intYear & "' AND PortalID='" & component.intPortalID & "' AND Approved='1') AND (Shared='1' OR Shared='0' AND UserID='" & component.FixWord(component.Session_User_ID()) & "')")

        For Each objRow In datRecords.Tables(0).Rows
            ' Flags the day of month of each event date; several events on one day set the same
            ' slot.
            arrEventDates(Microsoft.VisualBasic.DateAndTime.Day(component.openNull(objRow.Item("EventDate"), False))) = "Yes"
        Next

        datRecords.Dispose()

        ' Every cell starts as the blank EventBlank cell, and day d is then written over cell d +
        ' intStartDay. intStartDay is Weekday of the 1st minus 1, with Sunday giving 0, and on
        ' NL-NL sites (x+6) mod 7 moves the start to Monday. A month that starts on a Wednesday
        ' puts day 1 in cell 4, or in cell 3 on NL-NL sites. A 31-day month starting in the last
        ' column ends in cell 37.
        For intIterator = 1 To 49
            arrFieldColor(intIterator) = "EventBlank"
            arrDays(intIterator) = component.drawColumn(0, 0, "", False, "", 0, "", "", "", "", True, "EventBlank", "", "")
        Next

        'Build Month
        For intIterator = 1 To intMonthDays
            'Get the string to comapre to what's in the array
            strDate = CStr(intMonth) & "/" & CStr(intIterator) & "/" & CStr(intYear)
            'Days
            arrFieldColor(intIterator) = "EventBlank"
            'Check if today's date is equal to the current loop
            'and highlight the box if so
            If strDate = component.Format_Date(Microsoft.VisualBasic.DateAndTime.Today, 1, 0) Then
                ' Today is highlighted only when this month/day/year string equals Format_Date's
                ' output for today; other days get EventDays.
                arrFieldColor(intIterator) = "EventToday"
            Else
                arrFieldColor(intIterator) = "EventDays"
            End If
            'If the date has an event on it highlight the box
            If arrEventDates(intIterator) = "Yes" Then
                ' An event day's EventOnDays class overrides the today class.
                arrFieldColor(intIterator) = "EventOnDays"
            End If
            'Draw the actual calendar grid and modify for browser and flavor
            arrDays(intIterator + intStartDay) = component.drawColumn(0, 0, "<div class=""caldiv"">" & CStr(intIterator) & "</div>", False, "", 0, "events.aspx?Month=" & clsEncoding.UrlEncode(CStr(intMonth)) & "&Day=" & CStr(intIterator) & "&Year=" & clsEncoding.UrlEncode(intYear) & "&EventType=" & clsEncoding.UrlEncode(component.Request("EventType", True)), "", CStr(intWidth / 7), "", True, arrFieldColor(intIterator), CStr(intWidth / 7), "")
        Next

        'Start the Calendar table
        sbCalendar.Send(component.startTable2(GetModuleID, "EventTable", CStr(intWidth) & "px", "left", "", " style=""float:left;""", "EventHeader1" & CStr(intAddMonth), "divEventHeader1" & CStr(intAddMonth)))

        ' The main calendar gets a nested title table: three-letter previous-month and next-month
        ' links around a full month-and-year link, each cell intWidth/7 wide at the sides. Every
        ' title link keeps the EventType filter.
        If intAddMonth = 0 Then


            'Make the forward/backward/month/year arrows
            strMonthTitle = vbCrLf & component.startTable2(GetModuleID, "Table", "100%", "center", "", "", "EventBody2" & intAddMonth, "") & vbCrLf
            strMonthTitle = strMonthTitle & component.startRow(0, "", "") & vbCrLf
            strMonthTitle = strMonthTitle & component.drawColumn(0, 0, component.insHref("events.aspx?Month=" & clsEncoding.UrlEncode(intLastMonth) & "&Year=" & clsEncoding.UrlEncode(intLastYear) & "&EventType=" & clsEncoding.UrlEncode(component.Request("EventType", True)), Microsoft.VisualBasic.Left(MonthName(intLastMonth, False), 3), "", False, "TopMenu", "", "", "", "", True, ""), False, "", 0, "", "", CStr(intWidth / 7), "left", True, "EventTitle", "", "") & vbCrLf
            strMonthTitle = strMonthTitle & component.drawColumn(0, 0, component.insHref("events.aspx?Month=" & clsEncoding.UrlEncode(intMonth) & "&Year=" & clsEncoding.UrlEncode(intYear) & "&EventType=" & clsEncoding.UrlEncode(component.Request("EventType", True)), MonthName(intMonth, False) & " " & CStr(intYear), "", False, "TopMenu", "", "", "", "", True, ""), False, "", 0, "", "", "", "center", True, "EventTitle", "", "") & vbCrLf
            strMonthTitle = strMonthTitle & component.drawColumn(0, 0, component.insHref("events.aspx?Month=" & clsEncoding.UrlEncode(intNextMonth) & "&Year=" & clsEncoding.UrlEncode(intNextYear) & "&EventType=" & clsEncoding.UrlEncode(component.Request("EventType", True)), Microsoft.VisualBasic.Left(MonthName(intNextMonth, False), 3), "", False, "TopMenu", "", "", "", "", True, ""), False, "", 0, "", "", CStr(intWidth / 7), "right", True, "EventTitle", "", "") & vbCrLf

            strMonthTitle = strMonthTitle & component.endRow() & vbCrLf
            strMonthTitle = strMonthTitle & component.endTable() & vbCrLf
        Else
            ' Offset calendars get only a link to their own month.
            strMonthTitle = component.insHref("events.aspx?Month=" & clsEncoding.UrlEncode(intMonth) & "&Year=" & clsEncoding.UrlEncode(intYear) & "&EventType=" & clsEncoding.UrlEncode(component.Request("EventType", True)), MonthName(intMonth, False) & " " & CStr(intYear), "", False, "TopMenu", "", "", "", "", True, "")
        End If

        ' The title bar spans the grid's seven columns.
        sbCalendar.Send(component.drawTitleBar(strMonthTitle, "7", "", False, "EventTitle", False))

        'Make the days display row
        sbCalendar.Send(component.startRow(0, "", ""))
        For intDay = 1 To 7
            ' Weekday headings use the abbreviated WeekdayName when intWidth is over 210,
            ' otherwise the first letter. The 280px and 350px calendars therefore show
            ' abbreviations, and the 140px ones single letters; each column is intWidth/7 wide,
            ' e.g. 40 for 280.
            sbCalendar.Send(component.drawColumn(0, 1, IIf(intWidth > 210, WeekdayName(intDay, True), Microsoft.VisualBasic.Left(WeekdayName(intDay, False), 1)), False, "", 0, "", "", CStr(intWidth / 7), "center", True, "EventDays", "", ""))
        Next
        sbCalendar.Send(component.endRow())

        ' The first four rows are written unconditionally; in any month of 28 or more days each of
        ' them holds at least one day, whatever intStartDay is.
        sbCalendar.Send(component.startRow(0, "", "") & arrDays(1) & arrDays(2) & arrDays(3) & arrDays(4) & arrDays(5) & arrDays(6) & arrDays(7) & component.endRow() & vbCrLf)
        sbCalendar.Send(component.startRow(0, "", "") & arrDays(8) & arrDays(9) & arrDays(10) & arrDays(11) & arrDays(12) & arrDays(13) & arrDays(14) & component.endRow() & vbCrLf)
        sbCalendar.Send(component.startRow(0, "", "") & arrDays(15) & arrDays(16) & arrDays(17) & arrDays(18) & arrDays(19) & arrDays(20) & arrDays(21) & component.endRow() & vbCrLf)
        sbCalendar.Send(component.startRow(0, "", "") & arrDays(22) & arrDays(23) & arrDays(24) & arrDays(25) & arrDays(26) & arrDays(27) & arrDays(28) & component.endRow() & vbCrLf)
        ' Rows five to seven are written only when their first cell differs from the blank-cell
        ' markup. Days fill consecutive cells, so a blank first cell means the row is empty: a
        ' 28-day month starting in the first column ends at cell 28 and gets no fifth row.
        If arrDays(29) <> component.drawColumn(0, 0, "", False, "", 0, "", "", "", "", True, "EventBlank", "", "") Then
            sbCalendar.Send(component.startRow(0, "", "") & arrDays(29) & arrDays(30) & arrDays(31) & arrDays(32) & arrDays(33) & arrDays(34) & arrDays(35) & component.endRow() & vbCrLf)
        End If
        If arrDays(36) <> component.drawColumn(0, 0, "", False, "", 0, "", "", "", "", True, "EventBlank", "", "") Then
            sbCalendar.Send(component.startRow(0, "", "") & arrDays(36) & arrDays(37) & arrDays(38) & arrDays(39) & arrDays(40) & arrDays(41) & arrDays(42) & component.endRow() & vbCrLf)
        End If
        If arrDays(43) <> component.drawColumn(0, 0, "", False, "", 0, "", "", "", "", True, "EventBlank", "", "") Then
            sbCalendar.Send(component.startRow(0, "", "") & arrDays(43) & arrDays(44) & arrDays(45) & arrDays(46) & arrDays(47) & arrDays(48) & arrDays(49) & component.endRow() & vbCrLf)
        End If

        sbCalendar.Send(component.endTable())


        Return sbCalendar.HTMLsource
    End Function
    ''' <summary>
    ''' Builds the post/edit form for one event. When no row matches EventID the form is for a new
    ''' event with a fresh id and defaults; an existing row fills the fields after an ownership
    ''' check. fromAdmin makes the form post to the admin page, skips the points check and the
    ''' ownership test, and adds the owner id and filter inputs as hidden fields. The form submits
    ''' to a DoAction=SaveEvent address.
    ''' </summary>
    Public Function PUB_Events_Modify(ByVal fromAdmin As Boolean) As String
        Dim sbEvents As New StringBlock
        Dim strDate, strEventID, strTypeID, strSubject, strNotes, strSelected, strBeg, strEnd, strUserID, strRecurringCycle, strDuration, strRecurring As String
        Dim strArrTemp() As String = Nothing
        Dim strArrTemp2() As String = Nothing
        Dim intFileCounter As Long
        Dim dsEvents As System.Data.DataSet
        Dim objRow As System.Data.DataRow

        Dim strTitle As String = ""
        Dim strNewRec As String = ""
        Dim strEndTime As String = ""
        Dim [datE] As Date = Date.Today
        strEventID = ""
        strTypeID = ""
        strSubject = ""
        strNotes = ""
        strSelected = ""
        strBeg = ""
        strEnd = ""
        strUserID = ""
        strRecurringCycle = ""
        strDuration = ""
        intFileCounter = 0
        strDate = ""
        strRecurring = ""

        ' Login is requested first, then the EventsPost key is checked; without the key the method
        ' returns error 300 and builds no form.
        component.RequireLogin(component.Security("EventsPost"), False, "", False)

        If Not component.CompareKeys(component.Security("EventsPost"), True, "") Then
            Return component.Error_Show(300)
        End If

        dsEvents = New DataSet
        ' Upload_Sql_Select_Count adds a column that is read back as FileCount for the upload
        ' control.
        dsEvents = control.ExecuteSQL(1, "SELECT EC.*," & component.Upload_SQL_Select_Count("EC.EventID", GetModuleID, "") & " FROM EventCalendar AS EC WHERE EC.EventID='" & component.FixWord(component.Request("EventID", True)) & "' AND EC.PortalID='" & component.intPortalID & "'")

        If dsEvents.Tables(0).Rows.Count = 0 Then
            strTitle = "Post an Event"
            If fromAdmin = False Then
                ' The points check runs only for new posts from the public page.
                component.Points_Check_Redirect(GetModuleID, "PostPostEvent")
            End If
            ' The date box starts at the requested Date when it parses, otherwise at today, both
            ' passed through Format_Date.
            If IsDate(component.Request("Date", True)) Then
                [datE] = component.Format_Date(component.Request("Date", True), 1, 1)
            Else
                [datE] = component.Format_Date(Date.Today, 1, 1)
            End If

            ' The new id is generated here and sent as hidden EventID, so the save receives a
            ' non-empty EventID for a new event as well; NewRec "Y" marks it as new. strEndTime
            ' holds the checked attribute of the Shared checkbox, so new events start shared, with
            ' Recurring 0, Duration 0 and a weekly cycle.
            strEventID = GetIdentity()
            strNewRec = "Y"
            strEndTime = " checked=""checked"""
            strRecurring = "0"
            strDuration = "0"
            strRecurringCycle = "W"
        Else
            strTitle = "Edit an Event"
            ' Public callers who neither own the event nor hold EventsAdmin get error 300.
            If fromAdmin = False AndAlso component.openNull(dsEvents.Tables(0).Rows(0).Item("UserID"), False) <> component.Session_User_ID() AndAlso Not component.CompareKeys(component.Security("EventsAdmin"), True, "") Then
                dsEvents.Dispose()
                Return component.Error_Show(300)
            End If
            strEventID = component.openNull(dsEvents.Tables(0).Rows(0).Item("EventID"), False)
            strTypeID = component.openNull(dsEvents.Tables(0).Rows(0).Item("TypeID"), False)
            [datE] = component.Format_Date(component.openNull(dsEvents.Tables(0).Rows(0).Item("EventDate"), False), 1, 1)
            strBeg = component.openNull(dsEvents.Tables(0).Rows(0).Item("BegTime"), False)
            strEnd = component.openNull(dsEvents.Tables(0).Rows(0).Item("EndTime"), False)
            strSubject = component.openNull(dsEvents.Tables(0).Rows(0).Item("Subject"), False)
            strNotes = component.openNull(dsEvents.Tables(0).Rows(0).Item("Notes"), False)
            strRecurring = component.openNull(dsEvents.Tables(0).Rows(0).Item("Recurring"), False)
            strDuration = component.openNull(dsEvents.Tables(0).Rows(0).Item("Duration"), False)
            strUserID = component.openNull(dsEvents.Tables(0).Rows(0).Item("UserID"), False)
            strRecurringCycle = component.openNull(dsEvents.Tables(0).Rows(0).Item("RecurringCycle"), False)
            ' The Shared checkbox is prechecked only when the stored row is shared.
            If component.openBoolean(dsEvents.Tables(0).Rows(0).Item("Shared")) Then strEndTime = " checked=""checked"""
            intFileCounter = component.openNull(dsEvents.Tables(0).Rows(0).Item("FileCount"), False)
        End If
        dsEvents.Dispose()

        ' The Verify_Form calls from START to END build the Verify() script that the Save button
        ' calls.
        sbEvents.Send(component.Verify_Form("frmEvent", "EventDate", "Date", "Date", "START", "", "", "Verify", False, "1", False, True))
        sbEvents.Send(component.Verify_Form("frmEvent", "BegTime", "Begin Time", "String", "", "", "", "Verify", False, "1", False, True))
        sbEvents.Send(component.Verify_Form("frmEvent", "EndTime", "End Time", "String", "", "", "", "Verify", False, "1", False, True))
        sbEvents.Send(component.Verify_Form("frmEvent", "Recurring", "Recurring", "String", "", "", "", "Verify", False, "1", False, True))
        sbEvents.Send(component.Verify_Form("frmEvent", "Subject", "Subject", "String", "", "", "", "Verify", False, "1", False, True))
        sbEvents.Send(component.Verify_Form("frmEvent", "Notes", "Notes", "WYSIWYG", "END", "", "", "Verify", False, "1", False, True))
        sbEvents.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sbEvents.Send("function setupCalendars()")
        sbEvents.Send("{")
        ' Attaches the date picker both to the EventDate box and to the imgEventDate icon drawn
        ' below, in the site's date format.
        sbEvents.Send("Calendar.setup({dateField: 'EventDate',triggerElement: 'EventDate',dateFormat: '" & component.GetDateFormat & "'})")
        sbEvents.Send("Calendar.setup({dateField: 'EventDate',triggerElement: 'imgEventDate',dateFormat: '" & component.GetDateFormat & "'})")
        sbEvents.Send("}")
        sbEvents.Send("Event.observe(window, 'load', function() { setupCalendars() })")
        sbEvents.Send("</script>")

        If fromAdmin Then
            sbEvents.Send(component.startFieldset("/cwadmin/admevents.aspx?DoAction=SaveEvent&PortalID=" & component.intPortalID, component.LangText(strTitle, True), "Event", True, False, "", True, ""))
        Else
            sbEvents.Send(component.startFieldset("events.aspx?DoAction=SaveEvent", strTitle, "Event", True, False, "", True, ""))
        End If

        ' EventID and NewRec are read back by PUB_Events_Save to find the series and choose the
        ' activity entry.
        sbEvents.Send(component.insHidden("EventID", strEventID, ""))
        sbEvents.Send(component.insHidden("NewRec", strNewRec, ""))
        If fromAdmin = True Then
            ' Admin edits keep the original owner: PUB_Events_Save uses this UserID when fromAdmin
            ' is set, and falls back to the session user when it is empty, as it is for new
            ' events.
            sbEvents.Send(component.insHidden("UserID", strUserID, ""))
            sbEvents.Send(component.Filter_Inputs(GetModuleID))
        End If

        dsEvents = control.ExecuteSQL(1, "SELECT * FROM EventTypes WHERE PortalID='" & component.intPortalID & "' ORDER BY TypeName")

        If dsEvents.Tables(0).Rows.Count = 0 Then
            ' With no types defined, the event is saved with TypeID 0.
            sbEvents.Send(component.insHidden("TypeID", "0", ""))
        Else
            sbEvents.Send(component.makeLabel("Event Type", True, True, False, False, "", "", ""))
            sbEvents.Send("<select name=""TypeID"" class=""Dropdown"">")

            For Each objRow In dsEvents.Tables(0).Rows
                ' Only types whose WriteKeys pass CompareKeys are offered.
                If component.CompareKeys(component.openNull(objRow.Item("WriteKeys"), False), True, "") Then

                    If strTypeID = component.openNull(objRow.Item("TypeID"), False) Then
                        strSelected = " selected=""selected"""
                    Else
                        strSelected = ""
                    End If

                    sbEvents.Send("<option value=""" & component.openNull(objRow.Item("TypeID"), False) & """" & strSelected & ">" & component.openNull(objRow.Item("TypeName"), False) & "</option>")
                End If
            Next

            sbEvents.Send("</select><br/>")
        End If

        dsEvents.Dispose()

        sbEvents.Send(component.makeLabel("Date", True, True, False, False, "", "", ""))
        sbEvents.Send(component.insTextbox("EventDate", "120", "15", CStr([datE]), "Textbox", "", "", "", "", "") & " ")
        sbEvents.Send(component.insImage("/images/admin/calendar.gif", "Select Date", "", "", True, "imgEventDate", ""))
        sbEvents.Send("<br/>")

        sbEvents.Send(component.makeLabel("Begin Time", True, True, False, False, "", "", ""))
        ' BegTime is stored as hour, minute and AM/PM joined by commas, the same layout the three
        ' same-named selects below use. ReDim Preserve pads to three entries so the missing parts
        ' can be indexed. For a new event the empty string matches no hour or minute, and because
        ' the third part is not "AM", PM is preselected.
        strArrTemp = Split(strBeg, ",")
        ReDim Preserve strArrTemp(2)
        sbEvents.Send("<select name=""BegTime"">")
        sbEvents.Send("<option value=""1""" & IIf(Val(strArrTemp(0)) = 1, " selected=""selected""", "") & ">1</option>")
        sbEvents.Send("<option value=""2""" & IIf(Val(strArrTemp(0)) = 2, " selected=""selected""", "") & ">2</option>")
        sbEvents.Send("<option value=""3""" & IIf(Val(strArrTemp(0)) = 3, " selected=""selected""", "") & ">3</option>")
        sbEvents.Send("<option value=""4""" & IIf(Val(strArrTemp(0)) = 4, " selected=""selected""", "") & ">4</option>")
        sbEvents.Send("<option value=""5""" & IIf(Val(strArrTemp(0)) = 5, " selected=""selected""", "") & ">5</option>")
        sbEvents.Send("<option value=""6""" & IIf(Val(strArrTemp(0)) = 6, " selected=""selected""", "") & ">6</option>")
        sbEvents.Send("<option value=""7""" & IIf(Val(strArrTemp(0)) = 7, " selected=""selected""", "") & ">7</option>")
        sbEvents.Send("<option value=""8""" & IIf(Val(strArrTemp(0)) = 8, " selected=""selected""", "") & ">8</option>")
        sbEvents.Send("<option value=""9""" & IIf(Val(strArrTemp(0)) = 9, " selected=""selected""", "") & ">9</option>")
        sbEvents.Send("<option value=""10""" & IIf(Val(strArrTemp(0)) = 10, " selected=""selected""", "") & ">10</option>")
        sbEvents.Send("<option value=""11""" & IIf(Val(strArrTemp(0)) = 11, " selected=""selected""", "") & ">11</option>")
        sbEvents.Send("<option value=""12""" & IIf(Val(strArrTemp(0)) = 12, " selected=""selected""", "") & ">12</option>")
        ' Minutes are matched as strings, so only the two-digit values listed here are
        ' preselected.
        sbEvents.Send("</select>:<select name=""BegTime"">")
        sbEvents.Send("<option value=""00""" & IIf(strArrTemp(1) = "00", " selected=""selected""", "") & ">00</option>")
        sbEvents.Send("<option value=""05""" & IIf(strArrTemp(1) = "05", " selected=""selected""", "") & ">05</option>")
        sbEvents.Send("<option value=""10""" & IIf(strArrTemp(1) = "10", " selected=""selected""", "") & ">10</option>")
        sbEvents.Send("<option value=""15""" & IIf(strArrTemp(1) = "15", " selected=""selected""", "") & ">15</option>")
        sbEvents.Send("<option value=""20""" & IIf(strArrTemp(1) = "20", " selected=""selected""", "") & ">20</option>")
        sbEvents.Send("<option value=""25""" & IIf(strArrTemp(1) = "25", " selected=""selected""", "") & ">25</option>")
        sbEvents.Send("<option value=""30""" & IIf(strArrTemp(1) = "30", " selected=""selected""", "") & ">30</option>")
        sbEvents.Send("<option value=""35""" & IIf(strArrTemp(1) = "35", " selected=""selected""", "") & ">35</option>")
        sbEvents.Send("<option value=""40""" & IIf(strArrTemp(1) = "40", " selected=""selected""", "") & ">40</option>")
        sbEvents.Send("<option value=""45""" & IIf(strArrTemp(1) = "45", " selected=""selected""", "") & ">45</option>")
        sbEvents.Send("<option value=""50""" & IIf(strArrTemp(1) = "50", " selected=""selected""", "") & ">50</option>")
        sbEvents.Send("<option value=""55""" & IIf(strArrTemp(1) = "55", " selected=""selected""", "") & ">55</option>")
        sbEvents.Send("</select> <select name=""BegTime"">")
        sbEvents.Send("<option value=""AM""" & IIf(strArrTemp(2) = "AM", " selected=""selected""", "") & ">AM</option>")
        sbEvents.Send("<option value=""PM""" & IIf(strArrTemp(2) <> "AM", " selected=""selected""", "") & ">PM</option>")
        sbEvents.Send("</select><br/>")

        sbEvents.Send(component.makeLabel("End Time", True, True, False, False, "", "", ""))
        ' Same split, padding and defaults as the begin time.
        strArrTemp2 = Split(strEnd, ",")
        ReDim Preserve strArrTemp2(2)
        sbEvents.Send("<select name=""EndTime"">")
        sbEvents.Send("<option value=""1""" & IIf(Val(strArrTemp2(0)) = 1, " selected=""selected""", "") & ">1</option>")
        sbEvents.Send("<option value=""2""" & IIf(Val(strArrTemp2(0)) = 2, " selected=""selected""", "") & ">2</option>")
        sbEvents.Send("<option value=""3""" & IIf(Val(strArrTemp2(0)) = 3, " selected=""selected""", "") & ">3</option>")
        sbEvents.Send("<option value=""4""" & IIf(Val(strArrTemp2(0)) = 4, " selected=""selected""", "") & ">4</option>")
        sbEvents.Send("<option value=""5""" & IIf(Val(strArrTemp2(0)) = 5, " selected=""selected""", "") & ">5</option>")
        sbEvents.Send("<option value=""6""" & IIf(Val(strArrTemp2(0)) = 6, " selected=""selected""", "") & ">6</option>")
        sbEvents.Send("<option value=""7""" & IIf(Val(strArrTemp2(0)) = 7, " selected=""selected""", "") & ">7</option>")
        sbEvents.Send("<option value=""8""" & IIf(Val(strArrTemp2(0)) = 8, " selected=""selected""", "") & ">8</option>")
        sbEvents.Send("<option value=""9""" & IIf(Val(strArrTemp2(0)) = 9, " selected=""selected""", "") & ">9</option>")
        sbEvents.Send("<option value=""10""" & IIf(Val(strArrTemp2(0)) = 10, " selected=""selected""", "") & ">10</option>")
        sbEvents.Send("<option value=""11""" & IIf(Val(strArrTemp2(0)) = 11, " selected=""selected""", "") & ">11</option>")
        sbEvents.Send("<option value=""12""" & IIf(Val(strArrTemp2(0)) = 12, " selected=""selected""", "") & ">12</option>")
        sbEvents.Send("</select>:<select name=""EndTime"">")
        sbEvents.Send("<option value=""00""" & IIf(strArrTemp2(1) = "00", " selected=""selected""", "") & ">00</option>")
        sbEvents.Send("<option value=""05""" & IIf(strArrTemp2(1) = "05", " selected=""selected""", "") & ">05</option>")
        sbEvents.Send("<option value=""10""" & IIf(strArrTemp2(1) = "10", " selected=""selected""", "") & ">10</option>")
        sbEvents.Send("<option value=""15""" & IIf(strArrTemp2(1) = "15", " selected=""selected""", "") & ">15</option>")
        sbEvents.Send("<option value=""20""" & IIf(strArrTemp2(1) = "20", " selected=""selected""", "") & ">20</option>")
        sbEvents.Send("<option value=""25""" & IIf(strArrTemp2(1) = "25", " selected=""selected""", "") & ">25</option>")
        sbEvents.Send("<option value=""30""" & IIf(strArrTemp2(1) = "30", " selected=""selected""", "") & ">30</option>")
        sbEvents.Send("<option value=""35""" & IIf(strArrTemp2(1) = "35", " selected=""selected""", "") & ">35</option>")
        sbEvents.Send("<option value=""40""" & IIf(strArrTemp2(1) = "40", " selected=""selected""", "") & ">40</option>")
        sbEvents.Send("<option value=""45""" & IIf(strArrTemp2(1) = "45", " selected=""selected""", "") & ">45</option>")
        sbEvents.Send("<option value=""50""" & IIf(strArrTemp2(1) = "50", " selected=""selected""", "") & ">50</option>")
        sbEvents.Send("<option value=""55""" & IIf(strArrTemp2(1) = "55", " selected=""selected""", "") & ">55</option>")
        sbEvents.Send("</select> <select name=""EndTime"">")
        sbEvents.Send("<option value=""AM""" & IIf(strArrTemp2(2) = "AM", " selected=""selected""", "") & ">AM</option>")
        sbEvents.Send("<option value=""PM""" & IIf(strArrTemp2(2) <> "AM", " selected=""selected""", "") & ">PM</option>")
        sbEvents.Send("</select><br/>")

        sbEvents.Send(component.makeLabel("Recurring every", True, True, False, False, "", "", ""))
        ' Recurring is the interval count, RecurringCycle its unit (D, W, M or Y), and Duration is
        ' how many occurrences the save creates.
        sbEvents.Send(component.insTextbox("Recurring", "45", "10", strRecurring, "Textbox", "", "", "", "", "") & " ")

        sbEvents.Send("<select name=""RecurringCycle"" class=""Dropdown"">")
        sbEvents.Send("<option value=""D""" & IIf(strRecurringCycle = "D", " selected=""selected""", "") & ">" & component.LangText("Days", True) & "</option>")
        sbEvents.Send("<option value=""W""" & IIf(strRecurringCycle = "W", " selected=""selected""", "") & ">" & component.LangText("Weeks", True) & "</option>")
        sbEvents.Send("<option value=""M""" & IIf(strRecurringCycle = "M", " selected=""selected""", "") & ">" & component.LangText("Months", True) & "</option>")
        sbEvents.Send("<option value=""Y""" & IIf(strRecurringCycle = "Y", " selected=""selected""", "") & ">" & component.LangText("Years", True) & "</option>")
        sbEvents.Send("</select> " & component.LangText("for", True) & " ")
        sbEvents.Send(component.insTextbox("Duration", "45", "10", strDuration, "Textbox", "", "", "", "", "") & " " & component.LangText("times.", True) & "<br/>")

        'File Upload
        sbEvents.Send(component.Upload_Select_Files(intFileCounter, GetModuleID, strEventID, ""))

        sbEvents.Send(component.makeLabel("Subject", True, True, False, False, "", "", ""))
        sbEvents.Send(component.insTextbox("Subject", "220", "100", strSubject, "Textbox", "", "", "", "", "") & "<br/>")

        sbEvents.Send(component.insWYSIWYG("Notes", "540", "300", "Event", strNotes, fromAdmin, "", "1", False, False, False) & "<br/>")

        ' Without the EventsShared key the event is posted unshared through a hidden field.
        If component.CompareKeys(component.Security("EventsShared"), True, "") Then
            sbEvents.Send(component.makeLabel("Share Event", False, True, False, False, "", "", ""))
            sbEvents.Send(component.insCheckbox("Shared", "1", strEndTime, "", "") & "<br/>")
        Else
            sbEvents.Send(component.insHidden("Shared", "0", ""))
        End If

        ' The Save button calls the Verify() script built at the top of the form.
        sbEvents.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        sbEvents.Send(component.endFieldset())

        Return sbEvents.HTMLsource
    End Function
    ''' <summary>
    ''' Shows one event when it is approved, in this portal and visible to the session user;
    ''' otherwise it shows error 102. A view writes an activity entry and adds one hit, then renders
    ''' the type, times, date, subject, hit count, notes and uploaded image.
    ''' </summary>
    Public Function USR_Events_View() As String
        Dim sbEventsView As New StringBlock
        Dim strResults As String
        Dim strBeg() As String = Nothing, strEn() As String = Nothing
        Dim dsEvents, dsEventType As System.Data.DataSet
        strResults = ""
        dsEvents = New DataSet
        dsEvents = control.ExecuteSQL(1, "SELECT EC.* FROM EventCalendar AS EC WHERE EC.EventID='" & component.FixWord(component.Request("EventID", True)) & "' AND EC.PortalID='" & component.intPortalID & "' AND EC.Approved='1' AND (EC.Shared='1' OR EC.Shared='0' AND EC.UserID='" & component.FixWord(component.Session_User_ID()) & "')")
        If dsEvents.Tables(0).Rows.Count = 0 Then
            sbEventsView.Send(component.Error_Show(102))
        Else
            ' Posted=Y skips the points check.
            If component.Request("Posted", True) <> "Y" Then
                component.Points_Check_Redirect(GetModuleID, "PostViewEvent")
            End If
            dsEventType = New DataSet

            strResults = component.LangText("[[Username]] has viewed an event", True) & vbCrLf
            component.Activity_Write("VIEWEVENT", strResults, GetModuleID, component.Request("EventID", True), "", "")
            'Update Hits
            control.ExecuteSQL(0, "UPDATE EventCalendar SET Hits=Hits+1 WHERE EventID='" & component.FixWord(component.Request("EventID", True)) & "' AND PortalID='" & component.intPortalID & "' AND Approved='1'")

            sbEventsView.Send(component.drawHeading("View an Event", True))
            sbEventsView.Send("<table align=""center"" width=""95%"">")

            ' The type row is written only when TypeID matches a type of this portal.
            dsEventType = control.ExecuteSQL(1, "SELECT * FROM EventTypes WHERE TypeID='" & component.openNull(dsEvents.Tables(0).Rows(0).Item("TypeID"), True) & "' AND PortalID='" & component.intPortalID & "'")
            If dsEventType.Tables(0).Rows.Count > 0 Then
                sbEventsView.Send("<tr>")
                sbEventsView.Send("<td width=""100""><b>" & component.LangText("Event Type", True) & "</b></td>")
                sbEventsView.Send("<td>" & component.openNull(dsEventType.Tables(0).Rows(0).Item("TypeName"), False) & "</td>")
                sbEventsView.Send("</tr>")
            End If
            dsEventType.Dispose()

            ' The begin-time row is left out when the stored value is empty.
            If component.openNull(dsEvents.Tables(0).Rows(0).Item("BegTime"), False) <> "" Then
                sbEventsView.Send("<tr>")
                sbEventsView.Send("<td width=""100""><b>" & component.LangText("Begin Time", True) & "</b></td>")
                ' Comma-separated times are shown as h:mm AM/PM, e.g. "9,30,AM" becomes "9:30 AM",
                ' and other values are shown as stored; ReDim Preserve pads short values to three
                ' parts.
                If InStr(component.openNull(dsEvents.Tables(0).Rows(0).Item("BegTime"), False), ",", CompareMethod.Text) > 0 Then
                    strBeg = Split(component.openNull(dsEvents.Tables(0).Rows(0).Item("BegTime"), False), ",")
                    ReDim Preserve strBeg(2)
                    sbEventsView.Send("<td>" & strBeg(0) & ":" & strBeg(1) & " " & strBeg(2) & "</td>")
                Else
                    sbEventsView.Send("<td>" & component.openNull(dsEvents.Tables(0).Rows(0).Item("BegTime"), False) & "</td>")

                End If
                sbEventsView.Send("</tr>")
            End If

            If component.openNull(dsEvents.Tables(0).Rows(0).Item("EndTime"), False) <> "" Then
                sbEventsView.Send("<tr>")
                sbEventsView.Send("<td width=""100""><b>" & component.LangText("End Time", True) & "</b></td>")

                If InStr(component.openNull(dsEvents.Tables(0).Rows(0).Item("EndTime"), False), ",", CompareMethod.Text) > 0 Then
                    strEn = Split(component.openNull(dsEvents.Tables(0).Rows(0).Item("EndTime"), False), ",")
                    ReDim Preserve strEn(2)
                    sbEventsView.Send("<td>" & strEn(0) & ":" & strEn(1) & " " & strEn(2) & "</td>")
                Else
                    sbEventsView.Send("<td>" & component.openNull(dsEvents.Tables(0).Rows(0).Item("EndTime"), False) & "</td>")
                End If
                sbEventsView.Send("</tr>")
            End If

            sbEventsView.Send("<tr>")
            sbEventsView.Send("<td width=""100""><b>" & component.LangText("Date", True) & "</b></td>")
            sbEventsView.Send("<td>" & component.Format_Date(component.openNull(dsEvents.Tables(0).Rows(0).Item("EventDate"), False), 1, 1) & "</td>")
            sbEventsView.Send("</tr><tr>")
            sbEventsView.Send("<td width=""100""><b>" & component.LangText("Subject", True) & "</b></td>")
            sbEventsView.Send("<td>" & component.openNull(dsEvents.Tables(0).Rows(0).Item("Subject"), False) & "</td>")
            sbEventsView.Send("</tr><tr>")
            ' Hits comes from the row read before the UPDATE, so the count shown does not include
            ' this view.
            sbEventsView.Send("<td colspan=""2"">" & component.LangText("This event has been viewed ~~" & component.openNull(dsEvents.Tables(0).Rows(0).Item("Hits"), False) & "~~ times.", True) & "</td>")
            sbEventsView.Send("</tr><tr>")
            sbEventsView.Send("<td colspan=""2"">" & component.openNull(dsEvents.Tables(0).Rows(0).Item("Notes"), False) & "<br/><br/>")
            sbEventsView.Send("<center>")
            'Display Image
            sbEventsView.Send(component.Upload_Image_Display(component.openNull(dsEvents.Tables(0).Rows(0).Item("LinkID"), False), GetModuleID, "", False, False))
            sbEventsView.Send("</center>")
            sbEventsView.Send("</td>")
            sbEventsView.Send("</tr></table>")
        End If
        dsEvents.Dispose()

        Return sbEventsView.HTMLsource
    End Function
    ''' <summary>
    ''' Draws the keyword form unless TopMenu is "False", then appends PUB_Events_Search results,
    ''' which stay empty until Keywords or UserID is given.
    ''' </summary>
    Public Function USR_Events_Search() As String
        Dim sbEvents As New StringBlock

        If component.Request("TopMenu", True) <> "False" Then
            sbEvents.Send(component.startForm("events.aspx", "frmSearchEvents", "get", False, "", ""))
            ' Hidden DoAction=Search sends the GET submit back to the search action.
            sbEvents.Send(component.insHidden("DoAction", "Search", ""))
            sbEvents.Send(component.LangText("Search", True) & " ")
            sbEvents.Send(component.insTextbox("Keywords", "150", "200", component.Request("Keywords", True), "Textbox", "", "", "", "", "") & " ")
            sbEvents.Send(component.InsButton("Go", "javascript:document.frmSearchEvents.submit()", "", "", "", "", ""))
            sbEvents.Send(component.endForm())
        End If

        sbEvents.Send(PUB_Events_Search("events.aspx?DoAction=Search&"))

        Return sbEvents.HTMLsource
    End Function
    ''' <summary>
    ''' Saves an event from the posted form by deleting the existing series and inserting one row
    ''' per occurrence. The first occurrence keeps the posted EventID, and that id becomes the
    ''' LinkID of every row. Later rows get new ids, with dates stepped by Recurring units of
    ''' RecurringCycle. The old row's hit count is copied to each new row, and uploaded temp files
    ''' are attached to the LinkID.
    ''' </summary>
    Public Sub PUB_Events_Save(ByVal fromAdmin As Boolean)
        Dim strDate As String = CStr(Date.Today.Date)
        Dim intDuration As Integer = 0
        Dim strEventID As String = ""
        Dim strLinkID As String = ""
        Dim intIterator As Integer
        Dim dsEvents As System.Data.DataSet
        Dim strUserID As String = ""
        Dim strActivity As String = ""
        Dim intHits As Long = 0

        ' Only admin saves may take the owner from the form; otherwise the session user owns the
        ' event.
        If component.Request("UserID", True) <> "" And fromAdmin = True Then
            strUserID = component.Request("UserID", True)
        Else
            strUserID = component.Session_User_ID()
        End If

        ' The activity entry is written before the existing row is loaded and checked.
        If component.Request("NewRec", True) <> "Y" Then
            strActivity = component.LangText("Event successfully edited", True) & vbCrLf
            component.Activity_Write("EDITEVENT", strActivity, GetModuleID, "", strUserID, "")
        Else
            strActivity = component.LangText("Event successfully added", True) & vbCrLf
            component.Activity_Write("ADDEVENT", strActivity, GetModuleID, "", strUserID, "")
        End If

        dsEvents = New DataSet
        ' Looks up the posted EventID across all portals; the portal test below rejects rows that
        ' belong to another portal.
        dsEvents = control.ExecuteSQL(1, "SELECT LinkID,Hits,UserID,PortalID FROM EventCalendar WHERE EventID='" & component.FixWord(component.Request("EventID", True)) & "'")

        If dsEvents.Tables(0).Rows.Count > 0 Then
            ' A row from another portal, or one that a public caller neither owns nor may
            ' administer, ends the method with nothing deleted, inserted or attached.
            If component.openNull(dsEvents.Tables(0).Rows(0).Item("PortalID"), False) <> CStr(component.intPortalID) OrElse (fromAdmin = False AndAlso component.openNull(dsEvents.Tables(0).Rows(0).Item("UserID"), False) <> component.Session_User_ID() AndAlso Not component.CompareKeys(component.Security("EventsAdmin"), True, "")) Then
                dsEvents.Dispose()
                Exit Sub
            End If
            intHits = Val(component.openNull(dsEvents.Tables(0).Rows(0).Item("Hits"), False))
            ' Deletes the row itself and then every row that shares its LinkID, so saving any
            ' occurrence replaces the whole series.
            control.ExecuteSQL(0, "DELETE FROM EventCalendar WHERE EventID='" & component.FixWord(component.Request("EventID", True)) & "'")
            control.ExecuteSQL(0, "DELETE FROM EventCalendar WHERE LinkID='" & component.openNull(dsEvents.Tables(0).Rows(0).Item("LinkID"), True) & "'")
        End If

        dsEvents.Dispose()

        ' US sites keep the posted date string. Other sites rebuild it as day-month-year from its
        ' parsed parts. A value that does not parse falls back to today.
        If component.isUSDate Then
            If IsDate(component.Request("EventDate", True)) Then
                strDate = component.Request("EventDate", True)
            Else
                strDate = CStr(Date.Today.Date)
            End If
        Else
            If IsDate(component.Request("EventDate", True)) AndAlso IsDate(Microsoft.VisualBasic.DateAndTime.Day(component.Request("EventDate", True)) & "-" & Microsoft.VisualBasic.DateAndTime.Month(component.Request("EventDate", True)) & "-" & Microsoft.VisualBasic.DateAndTime.Year(component.Request("EventDate", True))) Then
                strDate = Microsoft.VisualBasic.DateAndTime.Day(component.Request("EventDate", True)) & "-" & Microsoft.VisualBasic.DateAndTime.Month(component.Request("EventDate", True)) & "-" & Microsoft.VisualBasic.DateAndTime.Year(component.Request("EventDate", True))
            Else
                strDate = CStr(Date.Today.Date)
            End If
        End If

        If Val(component.Request("Duration", True)) > 0 Then
            ' Duration N gives loop bounds 0 to N-1 and so N rows; 0, blank or non-numeric input
            ' gives one row.
            intDuration = CInt(Val(component.Request("Duration", True))) - 1
        Else
            intDuration = 0
        End If

        For intIterator = 0 To intDuration
            ' Only the first occurrence reuses the posted EventID; every later one gets a fresh
            ' identity.
            If component.Request("EventID", True) <> "" And intIterator = 0 Then
                strEventID = component.Request("EventID", True)
            Else
                strEventID = GetIdentity()
            End If
            If intIterator = 0 Then
                strLinkID = strEventID
            End If

            ' Each pass adds Recurring units to the previous pass's date, the first pass adding 0.
            ' With W, Recurring 2 and Duration 3 from the 1st of a month, rows fall on the 1st,
            ' 15th and 29th. A cycle other than D, W, M or Y leaves every row on the start date.
            Select Case component.Request("RecurringCycle", True)
                Case "D"
                    strDate = CStr(DateAdd(DateInterval.Day, CInt(IIf(intIterator = 0, 0, Val(component.Request("Recurring", True)))), component.Format_Date(strDate, 1, 1)))
                Case "W"
                    strDate = CStr(DateAdd(DateInterval.WeekOfYear, CInt(IIf(intIterator = 0, 0, Val(component.Request("Recurring", True)))), component.Format_Date(strDate, 1, 1)))
                Case "M"
                    strDate = CStr(DateAdd(DateInterval.Month, CInt(IIf(intIterator = 0, 0, Val(component.Request("Recurring", True)))), component.Format_Date(strDate, 1, 1)))
                Case "Y"
                    strDate = CStr(DateAdd(DateInterval.Year, CInt(IIf(intIterator = 0, 0, Val(component.Request("Recurring", True)))), component.Format_Date(strDate, 1, 1)))
            End Select

            ' Format_Date mode 2 converts the running date for the insert. Subject passes through
            ' RemoveHTML, Recurring and Shared through Val, Duration is stored as posted, and
            ' Approved is set to 1.
            control.ExecuteSQL(0, "INSERT INTO EventCalendar (EventID,LinkID,TypeID,UserID,EventDate,BegTime,EndTime,Subject,Notes,Shared,PortalID,Recurring,Duration,RecurringCycle,Hits,Approved) VALUES('" & component.FixWord(strEventID) & "','" & component.FixWord(strLinkID) & "','" & component.FixWord(component.Request("TypeID", True)) & "','" & component.FixWord(strUserID) & "','" & component.Format_Date(strDate, 2, 0) & "','" & component.FixWord(component.Request("BegTime", True)) & "','" & component.FixWord(component.Request("EndTime", True)) & "','" & component.FixWord(component.RemoveHTML(component.Request("Subject", True))) & "','" & component.FixWord(component.Request("Notes", True)) & "','" & Val(component.Request("Shared", True)) & "','" & component.intPortalID & "','" & Val(component.Request("Recurring", True)) & "','" & component.FixWord(component.Request("Duration", True)) & "','" & component.FixWord(component.Request("RecurringCycle", True)) & "','" & Val(intHits) & "','1')")
        Next

        ' Uploads are attached to the LinkID, the id that the view page uses to display images.
        component.Upload_Save_Temp(GetModuleID, strLinkID, "")
    End Sub
#Region "Admin Events"
#Region "Manage Events"
    ''' <summary>
    ''' Admin list of event series for this portal, newest first, with checkboxes for a bulk
    ''' DeleteEvents action and links to the admin edit form. EventID=LinkID keeps only each series
    ''' head, giving one line per recurring event. The filter helpers add conditions, hidden inputs
    ''' and query-string parts so that paging and edit links keep the current filter.
    ''' </summary>
    Public Function ADM_Events_Manage() As String
        Dim intPage, intIterator, intTotalPages, intTotalRecs, intPerPage, intCounter, intBeg, intEnd As Integer
        Dim sbEvents As New StringBlock
        Dim strResults, strBeg, strEnd, strWhere As String
        Dim strBef() As String = Nothing, strAft() As String = Nothing
        Dim arrNames As New ArrayList
        Dim arrValues As New ArrayList
        Dim dsEvents As System.Data.DataSet

        intPage = 0
        intEnd = 0
        intBeg = 0
        intTotalPages = 0
        intTotalRecs = 0
        intPerPage = 0
        intCounter = 0
        strResults = ""
        strBeg = ""
        strEnd = ""

        strWhere = component.Filter_Where_Clause(GetModuleID, False, "")

        sbEvents.Send(component.Filter_Effect(GetModuleID))
        dsEvents = New DataSet
        dsEvents = control.ExecuteSQL(1, "SELECT * FROM EventCalendar WHERE EventID=LinkID AND PortalID='" & component.intPortalID & "'" & strWhere & " ORDER BY EventDate DESC")

        If dsEvents.Tables(0).Rows.Count = 0 Then
            sbEvents.Send("<p class=""errorMsg"">" & component.LangText("No events have been added.", True) & "</p>")
        Else
            sbEvents.Send(component.startForm("/cwadmin/admevents.aspx?PortalID=" & component.intPortalID, "frmEvents", "post", False, "", ""))

            sbEvents.Send(component.Filter_Inputs(GetModuleID))

            arrNames.Add("Delete events")
            arrValues.Add("DeleteEvents")
            sbEvents.Send(component.drawFilterTable(arrNames, arrValues, "frmEvents", True, "DoAction"))

            sbEvents.Send(component.startTable(GetModuleID))
            sbEvents.Send(component.drawTitleBar("Manage Events", "5", "", True, "", True))

            sbEvents.Send(component.startRow(0, "", ""))
            ' The header checkbox passes its checked state to boxcheck for the whole form.
            sbEvents.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            sbEvents.Send(component.drawColumn(2, 0, "Subject", True, "", 0, "", "", "", "", True, "", "", ""))
            sbEvents.Send(component.drawColumn(3, 0, "Date", True, "", 0, "", "", "", "", True, "", "", ""))
            sbEvents.Send(component.drawColumn(4, 0, "Begin Time", True, "", 0, "", "", "", "", True, "", "", ""))
            sbEvents.Send(component.drawColumn(5, 0, "End Time", True, "", 0, "", "", "", "", True, "", "", ""))
            sbEvents.Send(component.endRow())

            'Page routine
            intPage = Val(component.Request("Page", True))
            ' Same paging arithmetic as the public list: intPerPage is the page size minus one,
            ' and page p starts at index p*intPerPage - intPerPage + p - 1.
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotalRecs = dsEvents.Tables(0).Rows.Count
            If intPerPage <> 0 Then intTotalPages = intTotalRecs / intPerPage
            If intTotalRecs Mod 20 <> 0 Then intTotalPages = intTotalPages
            If intPage <= 1 Then
                intBeg = 0
                intPage = 1
            Else
                intBeg = (intPage * intPerPage) - intPerPage + intPage - 1
            End If
            intEnd = intBeg + intPerPage
            If intTotalRecs < intEnd Then intEnd = intTotalRecs - 1

            ' intCounter is 1 before the loop and is raised before use, so data rows get 2, 3 and
            ' so on while the header row uses 0.
            intCounter = 1
            For intIterator = intBeg To intEnd
                If dsEvents.Tables(0).Rows.Count = intIterator Then Exit For

                intCounter = intCounter + 1
                strResults = "/cwadmin/admevents.aspx?DoAction=ModifyEvent&EventID=" & component.openNull(dsEvents.Tables(0).Rows(intIterator).Item("EventID"), False) & component.Filter_QueryString(GetModuleID, True) & "&PortalID=" & component.intPortalID

                ' Stored comma times are shown as h:mm AM/PM; anything else is shown as stored.
                If InStr(component.openNull(dsEvents.Tables(0).Rows(intIterator).Item("BegTime"), False), ",", CompareMethod.Text) > 0 Then
                    strBef = Split(component.openNull(dsEvents.Tables(0).Rows(intIterator).Item("BegTime"), False), ",")
                    ReDim Preserve strBef(2)
                    strBeg = strBef(0) & ":" & strBef(1) & " " & strBef(2)
                Else
                    strBeg = component.openNull(dsEvents.Tables(0).Rows(intIterator).Item("BegTime"), False)
                End If
                If InStr(component.openNull(dsEvents.Tables(0).Rows(intIterator).Item("EndTime"), False), ",", CompareMethod.Text) > 0 Then
                    strAft = Split(component.openNull(dsEvents.Tables(0).Rows(intIterator).Item("EndTime"), False), ",")
                    ReDim Preserve strAft(2)
                    strEnd = strAft(0) & ":" & strAft(1) & " " & strAft(2)
                Else
                    strEnd = component.openNull(dsEvents.Tables(0).Rows(intIterator).Item("EndTime"), False)
                End If

                sbEvents.Send(component.startRow(intCounter, "", ""))
                ' Checked boxes post their EventID values for the DeleteEvents action.
                sbEvents.Send(component.drawColumn(1, intCounter, component.insCheckbox("EventID", component.openNull(dsEvents.Tables(0).Rows(intIterator).Item("EventID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                sbEvents.Send(component.drawColumn(2, intCounter, component.openNull(dsEvents.Tables(0).Rows(intIterator).Item("Subject"), False), False, "", 0, strResults, "", "", "", True, "", "", ""))
                sbEvents.Send(component.drawColumn(3, intCounter, component.Format_Date(component.openNull(dsEvents.Tables(0).Rows(intIterator).Item("EventDate"), False), 1, 1), False, "", 0, strResults, "", "", "", True, "", "", ""))
                sbEvents.Send(component.drawColumn(4, intCounter, strBeg, False, "", 0, strResults, "", "", "", True, "", "", ""))
                sbEvents.Send(component.drawColumn(5, intCounter, strEnd, False, "", 0, strResults, "", "", "", True, "", "", ""))
                sbEvents.Send(component.endRow())
            Next

            sbEvents.Send(component.endTable())
            sbEvents.Send(component.endForm())

            ' Page links return to ManageEvents with the filter query string.
            sbEvents.Send(component.PageList(intTotalRecs, intPerPage, intPage, "/cwadmin/admevents.aspx?DoAction=ManageEvents&PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&", ""))
        End If

        dsEvents.Dispose()

        Return sbEvents.HTMLsource

    End Function
#End Region
#Region "Manage Types"
    ''' <summary>
    ''' Admin list of this portal's event types ordered by name, with checkboxes for a bulk
    ''' DeleteTypes action and links to the type form; paging works as in the other lists.
    ''' </summary>
    Public Function ADM_Events_Type_Manage() As String
        Dim sbEvents As New StringBlock
        Dim intPage, intBeg, intTotalPages, intTotalRecs, intPerPage, intCounter, intEnd, intIterator As Integer
        Dim strResults As String = ""
        Dim arrNames As New ArrayList
        Dim arrValues As New ArrayList
        Dim dsCategory As System.Data.DataSet

        intPage = 0
        intBeg = 0
        intTotalPages = 0
        intTotalRecs = 0
        intPerPage = 0
        intCounter = 0
        intEnd = 0

        dsCategory = New DataSet
        dsCategory = control.ExecuteSQL(1, "SELECT * FROM EventTypes WHERE PortalID='" & component.intPortalID & "' ORDER BY TypeName")
        If dsCategory.Tables(0).Rows.Count = 0 Then
            sbEvents.Send("<p class=""errorMsg"">" & component.LangText("No event types have been added.", True) & "</p>")
        Else
            sbEvents.Send(component.startForm("/cwadmin/admevents.aspx?PortalID=" & component.intPortalID, "frmEvents", "post", False, "", ""))
            ' Hidden fTypeID, fDate, fSubject and fNotes carry the event filter values through
            ' this form's posts.
            sbEvents.Send(component.insHidden("fTypeID", component.Request("fTypeID", True), ""))
            sbEvents.Send(component.insHidden("fDate", component.Request("fDate", True), ""))
            sbEvents.Send(component.insHidden("fSubject", component.Request("fSubject", True), ""))
            sbEvents.Send(component.insHidden("fNotes", component.Request("fNotes", True), ""))

            arrNames.Add("Delete types")
            arrValues.Add("DeleteTypes")
            sbEvents.Send(component.drawFilterTable(arrNames, arrValues, "frmEvents", False, "DoAction"))

            sbEvents.Send(component.startTable(GetModuleID))
            sbEvents.Send(component.drawTitleBar("Manage Event Types", "2", "", True, "", True))

            sbEvents.Send(component.startRow(0, "", ""))
            sbEvents.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            sbEvents.Send(component.drawColumn(2, 0, "Type Name", True, "", 0, "", "", "", "", True, "", "", ""))
            sbEvents.Send(component.endRow())

            'Page routine
            intPage = Val(component.Request("Page", True))
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotalRecs = dsCategory.Tables(0).Rows.Count
            If intPerPage <> 0 Then intTotalPages = intTotalRecs / intPerPage
            If intTotalRecs Mod 20 <> 0 Then intTotalPages = intTotalPages
            If intPage <= 1 Then
                intBeg = 0
                intPage = 1
            Else
                intBeg = (intPage * intPerPage) - intPerPage + intPage - 1
            End If
            intEnd = intBeg + intPerPage
            If intTotalRecs < intEnd Then intEnd = intTotalRecs - 1

            intCounter = 1
            For intIterator = intBeg To intEnd
                If dsCategory.Tables(0).Rows.Count = intIterator Then Exit For
                intCounter = intCounter + 1
                strResults = "/cwadmin/admevents.aspx?DoAction=ModifyType&TypeID=" & component.openNull(dsCategory.Tables(0).Rows(intIterator).Item("TypeID"), False) & "&PortalID=" & component.intPortalID

                sbEvents.Send(component.startRow(intCounter, "", ""))
                ' Checked boxes post as TypeID, which ADM_Events_Type_Delete splits on commas.
                sbEvents.Send(component.drawColumn(1, intCounter, component.insCheckbox("TypeID", component.openNull(dsCategory.Tables(0).Rows(intIterator).Item("TypeID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                sbEvents.Send(component.drawColumn(2, intCounter, component.openNull(dsCategory.Tables(0).Rows(intIterator).Item("TypeName"), False), False, "", 0, strResults, "", "", "", True, "", "", ""))
                sbEvents.Send(component.endRow())
            Next

            sbEvents.Send(component.endTable())
            sbEvents.Send(component.endForm())

            ' Page links return to ManageTypes for this portal.
            sbEvents.Send(component.PageList(intTotalRecs, intPerPage, intPage, "/cwadmin/admevents.aspx?DoAction=ManageTypes&PortalID=" & component.intPortalID & "&", ""))
        End If

        dsCategory.Dispose()

        Return sbEvents.HTMLsource
    End Function
#End Region
    ''' <summary>
    ''' Deletes each type id in the comma-separated TypeID value, limited to this portal. An empty
    ''' value splits into one empty id and runs a single delete for it. Event rows keep their
    ''' TypeID, and the public list then shows such events with type "N/A".
    ''' </summary>
    Public Sub ADM_Events_Type_Delete()
        Dim strTypes() As String = Nothing
        Dim intIterator As Integer

        strTypes = Split(component.Request("TypeID", True), ",")

        For intIterator = 0 To UBound(strTypes)
            control.ExecuteSQL(0, "DELETE FROM EventTypes WHERE TypeID='" & component.FixWord(strTypes(intIterator)) & "' AND PortalID='" & component.intPortalID & "'")
        Next
    End Sub
    ''' <summary>
    ''' Updates or inserts a type: a posted TypeID reuses that id, otherwise a new identity is
    ''' generated. The strings passed to UpdateRecord list column names, then |$$|, then the values
    ''' in the same order, with |%| between items. AccessKeys and WriteKeys take Sel1 and Sel2, and
    ''' TypeID and PortalID form the second set.
    ''' </summary>
    Public Sub ADM_Events_Type_Save()
        Dim strObjectID As String = ""

        If component.Request("TypeID", True) <> "" Then
            strObjectID = component.Request("TypeID", True)
        Else
            strObjectID = GetIdentity()
        End If

        component.UpdateRecord("TypeName", "EventTypes", "TypeID", component.Request("TypeID", True), "AccessKeys|%|WriteKeys|$$|" & component.Request("Sel1", True) & "|%|" & component.Request("Sel2", True), "TypeID|%|PortalID|$$|" & strObjectID & "|%|" & component.intPortalID)
    End Sub
    ''' <summary>
    ''' Form for adding or editing an event type. A new type defaults both key lists to every ID in
    ''' AccessKeys, while an existing type loads its name and stored lists. Only AdminSecurity
    ''' holders get the key pickers; other users resubmit the current lists as hidden Sel1 and Sel2.
    ''' </summary>
    Public Function ADM_Events_Type_Modify() As String
        Dim sbEvents As New StringBlock
        Dim strTitle, strName, strAccess, strWrite, strAccessKeys As String
        Dim intCounter As Long
        Dim dsCategory, dsAccessKeys As System.Data.DataSet

        strTitle = ""
        strName = ""
        strAccess = ""
        strWrite = ""
        strAccessKeys = ""
        intCounter = 0

        dsCategory = New DataSet
        ' The type is looked up by the requested TypeID within this portal; no row means a new
        ' type.
        dsCategory = control.ExecuteSQL(1, "SELECT * FROM EventTypes WHERE TypeID='" & component.FixWord(component.Request("TypeID", True)) & "' AND PortalID='" & component.intPortalID & "'")

        If dsCategory.Tables(0).Rows.Count = 0 Then
            strTitle = "Add Event Type"

            dsAccessKeys = New DataSet
            dsAccessKeys = control.ExecuteSQL(1, "SELECT * FROM AccessKeys ORDER BY ID")
            For Each objRow As DataRow In dsAccessKeys.Tables(0).Rows
                intCounter = intCounter + 1
                ' The first ID is written without a leading comma, so IDs 1, 2 and 5 give "1,2,5".
                If intCounter = 1 Then
                    strAccessKeys = strAccessKeys & component.openNull(objRow.Item("ID"), False)
                Else
                    strAccessKeys = strAccessKeys & "," & component.openNull(objRow.Item("ID"), False)
                End If
            Next
            dsAccessKeys.Dispose()

            strAccess = strAccessKeys
            strWrite = strAccessKeys
        Else
            strTitle = "Edit Event Type"
            strName = component.openNull(dsCategory.Tables(0).Rows(0).Item("TypeName"), False)
            strAccess = component.openNull(dsCategory.Tables(0).Rows(0).Item("AccessKeys"), False)
            strWrite = component.openNull(dsCategory.Tables(0).Rows(0).Item("WriteKeys"), False)
        End If

        dsCategory.Dispose()

        sbEvents.Send(component.Verify_Form("frmTypes", "TypeName", "Type Name", "String", "START", "", "", "Verify", False, "1", False, True))
        sbEvents.Send(component.Verify_Form("frmTypes", "Sel1", "", "", "", "SelItems1", "GatherIDs", "Verify", False, "1", False, True))
        sbEvents.Send(component.Verify_Form("frmTypes", "Sel2", "", "", "", "SelItems2", "GatherIDs", "Verify", False, "1", False, True))
        sbEvents.Send(component.Verify_Form("frmTypes", "", "", "", "END", "", "", "Verify", False, "1", False, True))

        sbEvents.Send(component.startFieldset("/cwadmin/admevents.aspx?DoAction=SaveType&PortalID=" & component.intPortalID, strTitle, "Types", True, False, "", True, ""))

        ' The requested TypeID, empty for a new type, goes back as a hidden field so the save
        ' either reuses it or generates a new id.
        sbEvents.Send(component.insHidden("TypeID", component.Request("TypeID", True), ""))
        sbEvents.Send(component.makeLabel("Type Name", True, True, False, False, "", "", ""))
        sbEvents.Send(component.insTextbox("TypeName", "200", "50", strName, "Textbox", "", "", "", "", "") & "<br/>")

        ' Sel1 holds the keys allowed to view events of this type and Sel2 the keys allowed to
        ' post to it, matching the AccessKeys and WriteKeys checks in the list and form.
        If component.CompareKeys(component.Security("AdminSecurity"), False, "") Then
            sbEvents.Send(component.LangText("Keys to view events in this event type", True) & "<br/>")
            sbEvents.Send(component.GetAccessKeyList("1", strAccess, "frmTypes", False, ""))
            sbEvents.Send(component.LangText("Keys to post to this event type", True) & "<br/>")
            sbEvents.Send(component.GetAccessKeyList("2", strWrite, "frmTypes", False, ""))
        Else
            sbEvents.Send(component.insHidden("Sel1", strAccess, ""))
            sbEvents.Send(component.insHidden("Sel2", strWrite, ""))
        End If

        sbEvents.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        sbEvents.Send(component.endFieldset())

        Return sbEvents.HTMLsource
    End Function
#End Region
#Region "Public Events"
    ''' <summary>
    ''' When the module's EventsEnable setting is "Enable", lists the events returned by the SQL
    ''' that Data_Table_Reader builds for intTop. Each appears as a subject link with its date and
    ''' begin time, under a title linked to the events RSS action. An empty string comes back when
    ''' the module is disabled or no rows are found.
    ''' </summary>
    Public Function PUB_Events_Newest(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim sbEvents As New StringBlock
        Dim objRows As System.Data.DataRow
        Dim dsEvents As System.Data.DataSet
        Dim intIterator As Integer = 0
        Dim strBef As String = ""
        Dim strArrTemp() As String = Nothing

        If component.Setup(GetModuleID, "EventsEnable") = "Enable" Then
            dsEvents = New DataSet
            ' intTop is passed to Data_Table_Reader to build the query, and the same value appears
            ' in the title.
            dsEvents = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Events, intTop, "", ""))
            If dsEvents.Tables(0).Rows.Count > 0 Then
                sbEvents.Send(component.startTable(GetModuleID))
                sbEvents.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Events", "2", "rss.aspx?DoAction=Events", True, "", True))
                sbEvents.Send(component.startRow(0, "", ""))
                sbEvents.Send(component.drawColumn(1, 0, "Subject", True, "", 0, "", "", "", "", True, "", "", ""))
                sbEvents.Send(component.drawColumn(2, 0, "Date/Time", True, "", 0, "", "", "", "", True, "", "", ""))
                sbEvents.Send(component.endRow())

                For Each objRows In dsEvents.Tables(0).Rows
                    ' Comma-separated begin times become h:mm AM/PM; other values are used as
                    ' stored.
                    If InStr(component.openNull(objRows.Item("BegTime"), False), ",", CompareMethod.Text) > 0 Then
                        strArrTemp = Split(component.openNull(objRows.Item("BegTime"), False), ",")
                        ReDim Preserve strArrTemp(2)
                        strBef = strArrTemp(0) & ":" & strArrTemp(1) & " " & strArrTemp(2)
                    Else
                        strBef = component.openNull(objRows.Item("BegTime"), False)
                    End If
                    intIterator = intIterator + 1
                    sbEvents.Send(component.startRow(0, "", ""))
                    sbEvents.Send(component.drawColumn(1, intIterator, component.insHref("events.aspx?DoAction=ViewEvent&EventID=" & component.openNull(objRows.Item("EventID"), False), component.openNull(objRows.Item("Subject"), False), "", False, "", "", "", "", "", True, ""), False, "", 0, "", "", "", "", True, "", "", ""))
                    ' The begin time is appended after the translated "at" only when it is not
                    ' empty.
                    sbEvents.Send(component.drawColumn(2, intIterator, component.openNull(objRows.Item("EventDate"), False) & IIf(strBef <> "", " " & component.LangText("at", True) & " " & strBef, ""), False, "", 0, "", "", "", "", True, "", "", ""))
                    sbEvents.Send(component.endRow())
                Next
                sbEvents.Send(component.endTable())

                ' fromHome adds a Read More link to the events page.
                If fromHome Then sbEvents.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("events.aspx", "Read More", "", True, "", "", "", "", "", True, "") & "</div>")
            End If
            dsEvents.Dispose()
        End If

        Return sbEvents.HTMLsource
    End Function
    ''' <summary>
    ''' Same enable switch and row source as PUB_Events_Newest, written as plain subject links
    ''' separated by line breaks.
    ''' </summary>
    Public Function PUB_Events_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim sbEvents As New StringBlock
        Dim objRows As System.Data.DataRow
        Dim dsEvents As System.Data.DataSet

        If component.Setup(GetModuleID, "EventsEnable") = "Enable" Then
            dsEvents = New DataSet
            dsEvents = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Events, intTop, "", ""))

            If dsEvents.Tables(0).Rows.Count > 0 Then
                For Each objRows In dsEvents.Tables(0).Rows
                    sbEvents.Send(component.insHref("events.aspx?DoAction=ViewEvent&EventID=" & component.openNull(objRows.Item("EventID"), False), component.openNull(objRows.Item("Subject"), False), "", False, "NewestSimple", "", "", "", "", True, "") & "<br/>")
                Next
                If fromHome Then sbEvents.Send(component.insHref("events.aspx", "Read More", "", True, "topmore", "", "", "", "", True, ""))
            End If
            dsEvents.Dispose()
        End If

        Return sbEvents.HTMLsource
    End Function
    ''' <summary>
    ''' Searches series heads (LinkID=EventID) that are approved, in this portal and visible to the
    ''' session user, newest first. Keywords are matched against Subject or Notes with LIKE; when
    ''' only UserID is set, the second query has no keyword condition. strPageName is the base for
    ''' page links, which keep Keywords and UserID.
    ''' </summary>
    Public Function PUB_Events_Search(ByVal strPageName As String) As String
        Dim sbEvents As New StringBlock
        Dim intIterator1, intIterator, intPage, intBeg, intTotalPages, intTotalRecs, intPerPage, intEnd As Integer
        Dim dsResults As System.Data.DataSet

        intIterator1 = 0
        intPage = 0
        intBeg = 0
        intTotalPages = 0
        intTotalRecs = 0
        intPerPage = 0
        intEnd = 0

        If component.Request("Keywords", True) <> "" Or component.Request("UserID", True) <> "" Then
            dsResults = New DataSet
            If component.Request("Keywords", True) <> "" Then
                ' The keyword is wrapped in % on both sides, so it matches anywhere in Subject or
                ' Notes.
                dsResults = control.ExecuteSQL(1, "SELECT * FROM EventCalendar WHERE (LinkID=EventID AND Approved='1' AND PortalID='" & component.intPortalID & "') AND (Subject LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR Notes LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%') AND (Shared='1' OR Shared='0' AND UserID='" & component.FixWord(component.Session_User_ID()) & "') ORDER BY EventDate DESC")
            Else
                dsResults = control.ExecuteSQL(1, "SELECT * FROM EventCalendar WHERE (LinkID=EventID AND Approved='1' AND PortalID='" & component.intPortalID & "') AND (Shared='1' OR Shared='0' AND UserID='" & component.FixWord(component.Session_User_ID()) & "') ORDER BY EventDate DESC")
            End If

            'Page routine
            intPage = Val(component.Request("Page", True))
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotalRecs = dsResults.Tables(0).Rows.Count
            If intPerPage <> 0 Then intTotalPages = intTotalRecs / intPerPage
            If intTotalRecs Mod 20 <> 0 Then intTotalPages = intTotalPages
            If intPage <= 1 Then
                intBeg = 0
                intPage = 1
            Else
                intBeg = (intPage * intPerPage) - intPerPage + intPage - 1
            End If
            intEnd = intBeg + intPerPage
            If intTotalRecs < intEnd Then intEnd = intTotalRecs - 1

            If dsResults.Tables(0).Rows.Count > 0 Then
                ' The range shows 1-based positions: page 2 with intPerPage 19 and 25 rows reads
                ' 21 - 25.
                sbEvents.Send("<div style=""width:100%"" class=""TableTitle"">" & component.LangText("Search Results", True) & " " & intBeg + 1 & " - " & intEnd + 1 & " " & component.LangText("of about", True) & " " & intTotalRecs & "</div><br/>")

                For intIterator = intBeg To intEnd
                    If dsResults.Tables(0).Rows.Count = intIterator Then Exit For
                    sbEvents.Send("<b>" & component.insHref("events.aspx?DoAction=ViewEvent&EventID=" & component.openNull(dsResults.Tables(0).Rows(intIterator).Item("EventID"), False), component.openNull(dsResults.Tables(0).Rows(intIterator).Item("Subject"), False), "", False, "SearchTitle", "", "", "", "", True, "") & "</b><br/>")
                    If component.openNull(dsResults.Tables(0).Rows(intIterator).Item("Notes"), False) <> "" Then
                        ' Notes are stripped of HTML and cut to 500 characters, and " ..." is
                        ' added when the stripped text is longer.
                        sbEvents.Send(Left(component.RemoveHTML(component.openNull(dsResults.Tables(0).Rows(intIterator).Item("Notes"), False)), 500))
                        If Len(component.RemoveHTML(component.openNull(dsResults.Tables(0).Rows(intIterator).Item("Notes"), False))) > 500 Then
                            sbEvents.Send(" ...")
                        End If
                        sbEvents.Send("<br/>")
                    Else
                        sbEvents.Send(component.LangText("(No Description Available)", True) & "<br/>")
                    End If
                    ' The second link shows the full site address of the event as its text, built
                    ' from GetSiteDomain and FormatHref.
                    sbEvents.Send(component.insHref("events.aspx?DoAction=ViewEvent&EventID=" & component.openNull(dsResults.Tables(0).Rows(intIterator).Item("EventID"), False), component.FormatHref(component.GetSiteDomain() & "events.aspx?DoAction=ViewEvent&EventID=" & component.openNull(dsResults.Tables(0).Rows(intIterator).Item("EventID"), False)), "", False, "SearchURL", "", "", "", "", True, "") & "<br/>")
                    sbEvents.Send("<span class=""SearchVisits"">" & component.LangText("Visits:", True) & " " & Val(component.openNull(dsResults.Tables(0).Rows(intIterator).Item("Hits"), False)) & "</span>")
                    sbEvents.Send("<br/><br/>")
                    intIterator1 = intIterator1 + 1
                Next

                ' Page links start from strPageName and keep Keywords and UserID.
                sbEvents.Send(component.PageList(intTotalRecs, intPerPage, intPage, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&", ""))
            Else
                sbEvents.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.", True) & "</p>")
            End If
            dsResults.Dispose()
        End If

        Return sbEvents.HTMLsource
    End Function

    ''' <summary>
    ''' Stores the posted FileName as ImageFile on the row whose EventID was posted.
    ''' </summary>
    Public Sub PUB_Events_Upload_Image()
        control.ExecuteSQL(0, "UPDATE EventCalendar SET ImageFile='" & component.FixWord(component.Request("FileName", True)) & "' WHERE EventID='" & component.FixWord(component.Request("EventID", True)) & "'")
    End Sub
#End Region
End Class
