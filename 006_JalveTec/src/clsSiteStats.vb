' Builds an HTML fragment of page-view statistics for the current portal from the PageStats table.
' ADM_Site_Stats runs a series of queries through control and writes three tables into a
' StringBlock: one row per calendar month that has data, one row per day for today and the six
' days before, and portal-wide totals with two averages. It uses component for the portal ID,
' localized labels, date formatting and row striping. One counter, idx, carries the striping
' position from the monthly table into the daily one, and the finished markup is read back from
' the StringBlock and returned as a string.
Imports Microsoft.VisualBasic
Public Class clsSiteStats

#Region "Public Shared Function"

    ''' <summary>
    ''' Per-instance helper shared by every query below; control runs each SQL string and returns a
    ''' DataSet whose first table is read.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Supplies the portal ID that filters every query, plus label lookup, date formatting, the
    ''' image directory and the two-class row striping.
    ''' </summary>
    Dim component As New clsFunctions

    ''' <summary>
    ''' The output is one outer one-row table. The monthly table fills the left cell, and the daily
    ''' and total tables stack in the right cell.
    ''' </summary>
    Function ADM_Site_Stats() As String
        ' Collects every piece of markup in order; HTMLsource at the end yields the whole
        ' fragment.
        Dim SBStats As New StringBlock
        Dim ViewDataSet As New DataSet
        Dim rMonths As Integer
        Dim rDay As Integer
        ' Row counter for striping. It advances per shown month and then per day, so the stripe of
        ' the first daily row depends on how many months were shown.
        Dim idx As Integer = 0
        Dim totalViews As Long = 0
        Dim pageViewTotal As Long = 0
        Dim pageViewCount As Long = 0
        Dim uniqueViewCount As Long = 0
        Dim valueNum As Long = 0
        Dim fileName As String = ""
        Dim pageViews As Long = 0
        Dim uniqueViews As Long = 0
        Dim LowestYear As Long = 0
        Dim thisYear As Long = 0
        Dim thisMonth As Long = 0
        Dim totalUniqueViews As Long = 0
        Dim totalPageViews As Long = 0
        Dim statDays As Long = 0
        Dim avgViews As Long = 0
        Dim avgHits As Long = 0
        Dim sSQL As String = ""

        '**************************************************
        'display the monthly stats
        '**************************************************
        SBStats.Send("<table><tr><td valign=""top"">")
        'get the page views of every month in the latest year with stats for that month
        sSQL = "SELECT PageViews FROM PageStats AS p " _
        & "WHERE p.PortalID='" & component.intPortalID & "' " _
        & "AND Year(p.StatDate)=(SELECT MAX(Year(q.StatDate)) FROM PageStats AS q " _
        & "WHERE q.PortalID=p.PortalID AND Month(q.StatDate)=Month(p.StatDate))"
        ' The sum of PageViews over all shown months is the denominator for every monthly
        ' percentage.
        ViewDataSet = control.ExecuteSQL(1, sSQL)
        For Each ViewRow As DataRow In ViewDataSet.Tables(0).Rows
            ' Val turns the value from openNull into a number before it is added to the running
            ' total.
            pageViewTotal += Val(component.openNull(ViewRow.Item("PageViews"), False))
        Next
        ViewDataSet.Dispose()

        SBStats.Send("<table align=""center"" class=""Table"">")
        SBStats.Send("<tr class=""TableTitle"">")
        SBStats.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Monthly Stats", True) & "</b></td>")
        SBStats.Send("</tr>")

        'display at most 12 months
        For rMonths = 0 To 11
            ' Picks the bar image by position; positions 7 through 11 reuse the colors of
            ' positions 0 through 4.
            Select Case rMonths
                Case 0
                    fileName = "statdarkyellow.gif"
                Case 1
                    fileName = "statlightblue.gif"
                Case 2
                    fileName = "statlightgreen.gif"
                Case 3
                    fileName = "statlightgrey.gif"
                Case 4
                    fileName = "statorange.gif"
                Case 5
                    fileName = "statpurple.gif"
                Case 6
                    fileName = "statred.gif"
                Case 7
                    fileName = "statdarkyellow.gif"
                Case 8
                    fileName = "statlightblue.gif"
                Case 9
                    fileName = "statlightgreen.gif"
                Case 10
                    fileName = "statlightgrey.gif"
                Case 11
                    fileName = "statorange.gif"
            End Select

            ' Builds the first day of month rMonths + 1 in the format isUSDate selects, so CDate
            ' parses it as that month. For rMonths = 2, both branches give month 3.
            If component.isUSDate Then
                thisMonth = Month(CDate((rMonths + 1) & "/1/" & Year(Now)))
            Else
                thisMonth = Month(CDate("1-" & (rMonths + 1) & "-" & Year(Now)))
            End If
            'get the latest year with stats in the given month
            sSQL = "SELECT TOP 1 StatDate FROM PageStats " _
            & "WHERE PortalID='" & component.intPortalID & "' " _
            & "AND Month(StatDate)='" & thisMonth & "' " _
            & "ORDER BY StatDate DESC"
            ViewDataSet = control.ExecuteSQL(1, sSQL)
            ' With no row, thisYear keeps the previous pass's value. The next query then finds
            ' nothing, because the month has no rows in any year, so the month is skipped.
            If ViewDataSet.Tables(0).Rows.Count > 0 Then
                thisYear = Year(CDate(component.openNull(ViewDataSet.Tables(0).Rows(0).Item("StatDate"), False)))
            End If
            ViewDataSet.Dispose()

            sSQL = "SELECT * FROM PageStats " _
                & "WHERE PortalID='" & component.intPortalID & "' " _
                & "AND Month(StatDate)='" & thisMonth & "' " _
                & "AND Year(StatDate)='" & thisYear & "' " _
                & "ORDER BY StatDate"
            ViewDataSet = control.ExecuteSQL(1, sSQL)
            pageViews = 0
            uniqueViews = 0
            valueNum = 0
            ' All rows here share one year, so LowestYear ends as that year, and that is the year
            ' the label shows.
            For Each ViewRow As DataRow In ViewDataSet.Tables(0).Rows
                pageViews += CLng(component.openNull(ViewRow.Item("PageViews"), False))
                uniqueViews += CLng(component.openNull(ViewRow.Item("UniqueViews"), False))
                LowestYear = Year(CDate(component.openNull(ViewRow.Item("StatDate"), False)))
            Next
            ViewDataSet.Dispose()
            ' Months with no page views get no row and do not advance idx.
            If pageViews > 0 Then
                idx += 1
                ' The month's page views are a share of the shown months' total, rounded to a
                ' whole number by CLng. For example, 250 of 1000 gives 25.
                valueNum = CLng((pageViews / pageViewTotal) * 100)
                ' The month matching today's month is highlighted instead of striped, whatever
                ' year its data came from.
                If MonthName(thisMonth, False) = MonthName(Month(Date.Today.Date)) Then
                    SBStats.Send("<tr class=""TableBodyHighlight"" style=""cursor:default"">")
                Else
                    If component.OffSetRows(idx) Then
                        SBStats.Send("<tr class=""TableBody1"">")
                    Else
                        SBStats.Send("<tr class=""TableBody2"">")
                    End If
                End If
                SBStats.Send("<td width=""100"" valign=""top""><b>")
                ' Right on the year keeps only its last two digits, shown after a double quote
                ' mark.
                SBStats.Send(MonthName(thisMonth, False) & " """ & Right(LowestYear, 2))
                SBStats.Send("</b></td>")
                SBStats.Send("<td width=""200""><b>" & component.LangText("Page Views", True) & "</b> " & pageViews & "<br/>")
                SBStats.Send("<b>" & component.LangText("Unique Views", True) & "</b> " & uniqueViews & "<br/>")
                SBStats.Send("<b>" & component.LangText("Percentage", True) & "</b> " & valueNum & "%<br/>")
                ' The bar's width is the percentage itself, so the bar spans that share of its
                ' cell.
                SBStats.Send("<img src=""" & component.GetDirValue("ImageDir", True) & "admin/" & fileName & """ height=""5"" width=""" & valueNum & "%"" alt=""" & component.LangText("Statistic Bar", True) & """/></td>")
                SBStats.Send("</tr>")

            End If
        Next
        SBStats.Send("</table>")
        SBStats.Send("</td><td valign=""top"">")
        '**************************************************
        'display the last 7 days
        '**************************************************
        SBStats.Send("<table align=""center"" class=""Table"">")
        SBStats.Send("<tr class=""TableTitle"">")
        SBStats.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Last 7 Days", True) & "</b></td>")
        SBStats.Send("</tr>")
        'display the past 7 days page views for this year and month(no year no month dates can exist in the db without a year/month)
        For rDay = 0 To 6
            ' The seven days get seven distinct bar colors, in the same order as the first seven
            ' months.
            Select Case rDay
                Case 0
                    fileName = "statdarkyellow.gif"
                Case 1
                    fileName = "statlightblue.gif"
                Case 2
                    fileName = "statlightgreen.gif"
                Case 3
                    fileName = "statlightgrey.gif"
                Case 4
                    fileName = "statorange.gif"
                Case 5
                    fileName = "statpurple.gif"
                Case 6
                    fileName = "statred.gif"
            End Select

            'get the total page views of the past days
            sSQL = "SELECT PageViews FROM PageStats " _
            & "WHERE PortalID='" & component.intPortalID & "' " _
            & "AND (StatDate='" & component.Format_Date(CStr(Date.Today.Date.AddDays(-6)), 1, 0) & "' " _
            & "OR StatDate='" & component.Format_Date(CStr(Date.Today.Date.AddDays(-5)), 1, 0) & "' " _
            & "OR StatDate='" & component.Format_Date(CStr(Date.Today.Date.AddDays(-4)), 1, 0) & "' " _
            & "OR StatDate='" & component.Format_Date(CStr(Date.Today.Date.AddDays(-3)), 1, 0) & "' " _
            & "OR StatDate='" & component.Format_Date(CStr(Date.Today.Date.AddDays(-2)), 1, 0) & "' " _
            & "OR StatDate='" & component.Format_Date(CStr(Date.Today.Date.AddDays(-1)), 1, 0) & "' " _
            & "OR StatDate='" & component.Format_Date(CStr(Date.Today.Date), 1, 0) & "')"
            ' Sums page views across today and the six days before. The window doesn't depend on
            ' rDay, so each pass gets the same total, which is the denominator for each day's
            ' share.
            ViewDataSet = control.ExecuteSQL(1, sSQL)
            totalViews = 0
            valueNum = 0
            For Each ViewRow As DataRow In ViewDataSet.Tables(0).Rows
                totalViews += CLng(component.openNull(ViewRow.Item("PageViews"), False))
            Next
            ViewDataSet.Dispose()

            'get the page views of the given day, today first
            sSQL = "SELECT * FROM PageStats " _
            & "WHERE PortalID='" & component.intPortalID & "' " _
            & "AND StatDate='" & component.Format_Date(CStr(Date.Today.Date.AddDays(-rDay)), 1, 0) & "'"
            ' rDay counts back from today: 0 is today and 6 is six days ago.
            ViewDataSet = control.ExecuteSQL(1, sSQL)
            ' A day without rows still gets a row, with zeros and an empty bar, so the table
            ' always has seven day rows.
            If ViewDataSet.Tables(0).Rows.Count = 0 Then
                If component.OffSetRows(idx) Then
                    SBStats.Send("<tr class=""TableBody1"">")
                Else
                    SBStats.Send("<tr class=""TableBody2"">")
                End If
                SBStats.Send("<td width=""100"" valign=""top""><b>" & WeekdayName(Weekday(DateAdd(DateInterval.Day, -rDay, Date.Today.Date), FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & "</b></td>")
                SBStats.Send("<td width=""200""><b>" & component.LangText("Page Views", True) & "</b> " & "0<br/>")
                SBStats.Send("<b>" & component.LangText("Unique Views", True) & "</b> 0<br/>")
                SBStats.Send("<b>" & component.LangText("Percentage", True) & "</b> 0.00%<br/>")
                SBStats.Send("<img src=""" & component.GetDirValue("ImageDir", True) & "admin/" & fileName & """ height=""5"" width=""0%"" alt=""" & component.LangText("Statistic Bar", True) & """/></td>")
                SBStats.Send("</tr>")

            Else
                pageViewCount = 0
                uniqueViewCount = 0
                For Each ViewRow As DataRow In ViewDataSet.Tables(0).Rows
                    pageViewCount += Val(component.openNull(ViewRow.Item("PageViews"), False))
                    uniqueViewCount += Val(component.openNull(ViewRow.Item("UniqueViews"), False))
                Next
                ' The division yields a Double that is rounded when stored in the Long. For 30 of
                ' 200 views the share is 15, and 1 of 3 gives 33.
                valueNum = (pageViewCount / totalViews * 100)
                valueNum = valueNum

                ' Today is highlighted only when it has data; an empty today falls into the
                ' striped branch above.
                If rDay = 0 Then
                    SBStats.Send("<tr class=""TableBodyHighlight"" style=""cursor:default"">")
                Else
                    If component.OffSetRows(idx) Then
                        SBStats.Send("<tr class=""TableBody1"">")
                    Else
                        SBStats.Send("<tr class=""TableBody2"">")
                    End If
                End If

                ' Weekday and WeekdayName both treat Sunday as the first day, so the number maps
                ' back to the right name for the date rDay days ago.
                SBStats.Send("<td width=""100"" valign=""top""><b>" & WeekdayName(Weekday(DateAdd(DateInterval.Day, -rDay, Date.Today.Date), FirstDayOfWeek.Sunday), False, FirstDayOfWeek.Sunday) & "</b></td>")
                SBStats.Send("<td width=""200""><b>" & component.LangText("Page Views", True) & "</b> " & pageViewCount & "<br/>")
                SBStats.Send("<b>" & component.LangText("Unique Views", True) & "</b> " & uniqueViewCount & "<br/>")
                SBStats.Send("<b>" & component.LangText("Percentage", True) & "</b> " & valueNum & "%<br/>")
                SBStats.Send("<img src=""" & component.GetDirValue("ImageDir", True) & "admin/" & fileName & """ height=""5"" width=""" & valueNum & "%"" alt=""" & component.LangText("Statistic Bar", True) & """/></td>")
                SBStats.Send("</tr>")
            End If
            ViewDataSet.Dispose()
            ' idx advances on every pass, with or without data, so the stripes keep alternating.
            idx += 1
        Next
        SBStats.Send("</table>")

        'display the total page views
        sSQL = "SELECT UniqueViews,PageViews FROM PageStats WHERE PortalID='" & component.intPortalID & "'"
        ViewDataSet = control.ExecuteSQL(1, sSQL)
        For Each ViewRow As DataRow In ViewDataSet.Tables(0).Rows
            ' Each PageStats row of the portal counts as one day for the per-day average.
            statDays += 1
            totalUniqueViews += Val(component.openNull(ViewRow.Item("UniqueViews"), False))
            totalPageViews += Val(component.openNull(ViewRow.Item("PageViews"), False))
        Next
        ViewDataSet.Dispose()
        ' These guards leave an average at 0 when its divisor would be zero.
        If totalUniqueViews > 0 Then
            ' Storing into a Long rounds the quotient to a whole number, half to even. For
            ' example, 1000 page views over 400 unique views gives 2.5, which is stored as 2 and
            ' shown as 2.00.
            avgViews = (totalPageViews / totalUniqueViews)
        End If
        If statDays > 0 Then
            avgHits = (totalPageViews / statDays)
        End If

        SBStats.Send("<table align=""center"" class=""Table"">")
        SBStats.Send("<tr class=""TableTitle"">")
        SBStats.Send("<td colspan=""3"" align=""center""><b>" & component.LangText("Total Page Views / Unique Views", True) & "</b></td>")
        SBStats.Send("</tr><tr class=""TableBody1"">")
        SBStats.Send("<td width=""200""><b>" & component.LangText("Unique Views", True) & "</b></td>")
        SBStats.Send("<td width=""100"">" & totalUniqueViews & "</td>")
        SBStats.Send("</tr><tr class=""TableBody2"">")
        SBStats.Send("<td width=""200""><b>" & component.LangText("Page Views", True) & "</b></td>")
        SBStats.Send("<td width=""100"">" & totalPageViews & "</td>")
        SBStats.Send("</tr><tr class=""TableBody1"">")
        SBStats.Send("<td width=""200""><b>" & component.LangText("Average Pages Per Session", True) & "</b></td>")
        SBStats.Send("<td width=""100"">" & FormatNumber(avgViews, 2) & "</td>")
        SBStats.Send("</tr><tr class=""TableBody2"">")
        SBStats.Send("<td width=""200""><b>" & component.LangText("Average Pages Per Day", True) & "</b></td>")
        SBStats.Send("<td width=""100"">" & FormatNumber(avgHits, 2) & "</td>")
        SBStats.Send("</tr>")
        SBStats.Send("</table>")
        ' Closes the right cell, its row and the outer table opened at the start.
        SBStats.Send("</td></tr>")
        SBStats.Send("</table>")

        Return SBStats.HTMLsource
    End Function
#End Region

End Class
