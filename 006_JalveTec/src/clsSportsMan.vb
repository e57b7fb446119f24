Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
Imports System.Security.Cryptography
Imports System.Data
Imports System.Web.Mail

''' <summary>
''' Generates the HTML for a sports section of a portal. The admin pages list, create, edit and
''' delete sports, coaches, games and players; the public pages show the weekly and extended
''' schedules, a team page, player bios, game highlights and a sport picker. Each method builds its
''' markup in a StringBlock and returns its HTMLsource. Each method reads rows through the shared
''' clsDBOpen field and draws forms, tables, paging and translated text through the shared
''' clsFunctions field. Every query run through ExecuteSQL filters by component.intPortalID. On a
''' save action, each admin modify method writes its record and then returns the matching manager
''' listing, so a post lands back on the list.
''' </summary>
Public Class clsSportsMan
    ''' <summary>
    ''' Runs every SELECT in this class through ExecuteSQL, always with 1 as the first argument;
    ''' each caller reads the result from Tables(0) of the returned DataSet.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper for request values, the current portal id, settings, translated text, row
    ''' value readers (openNull, openBoolean) and the HTML form, table and paging builders used by
    ''' every method.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Module identifier passed to table styling, Setup lookups, upload handling and associated
    ''' deletes; changing it changes which settings and uploaded files these pages read and write.
    ''' </summary>
    Const GetModuleID As Long = 45

#Region "Admin"
    'Coaches Manager
    Public Function ADM_Sports_Coach_Manager() As String
        ' Lists the portal's coaches, sorted by FullName, in one paged form with a delete checkbox
        ' per row. Each row links to the ModifyCoach action and shows the coach's sport name,
        ' which is looked up row by row. With no coaches only an error message is returned.
        Dim strOutput As String
        Dim strSQL As String
        Dim strFilter As String
        Dim arrFilterText, arrFilterValue As ArrayList
        Dim strFilterText As String

        ' Output accumulates here and is returned through HTMLsource at the end of the method,
        ' whichever branch runs.
        Dim HTML As New StringBlock
        Dim CurrentPage, StartPos, RecPerAPage, RS, PageCount, Dacount, EndPos, i As Integer

        CurrentPage = 0
        StartPos = 0
        Dacount = 0
        RecPerAPage = 0
        i = 0
        RS = 0
        PageCount = 0
        strFilter = ""

        arrFilterValue = New ArrayList
        arrFilterText = New ArrayList

        Dim FoundBoards As New DataSet
        strSQL = "SELECT * FROM SportsCoaches " _
        & "WHERE PortalID='" & component.intPortalID & "' " _
        & "ORDER BY FullName"

        FoundBoards = control.ExecuteSQL(1, strSQL)

        ' Empty result: no form, table or page list is emitted, only the translated message.
        If FoundBoards.Tables(0).Rows.Count = 0 Then
            HTML.Send("<p class=""errorMsg"">" & component.LangText("There haven't been any coaches created.") & "</p>")
        Else

            ' The form posts back to admsports.aspx for this portal, and the current Page request
            ' value is kept in a hidden field so it travels with the post.
            HTML.Send(component.startForm("/cwadmin/admsports.aspx?PortalID=" & component.intPortalID, "frmCoach", "post"))
            HTML.Send(component.insHidden("Page", component.Request("Page", True)))
            ' The filter table receives one label/value pair, so its only action for frmCoach is
            ' DeleteCoach; it works on the CoachID checkboxes drawn in the rows below.
            arrFilterText.Add("Delete coaches")
            arrFilterValue.Add("DeleteCoach")
            HTML.Send(component.drawFilterTable(arrFilterText, arrFilterValue, "frmCoach"))
            HTML.Send(component.startTable(GetModuleID))
            HTML.Send(component.drawTitleBar("Manage Coaches", "3", "", True))
            HTML.Send(component.startRow(0))
            ' The header checkbox passes its own checked state to boxcheck together with its form,
            ' so one click ticks or clears the row boxes of this form only.
            HTML.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            HTML.Send(component.drawColumn(2, 0, "Full Name", True))
            HTML.Send(component.drawColumn(3, 0, "Sport Name", True))
            HTML.Send(component.endRow)

            ' Val turns a missing or non-numeric Page into 0, which the test below treats as page
            ' 1.
            CurrentPage = Val(component.Request("Page", True))
            ' RecPerAPage holds the configured rows per page minus one, so it is the offset from
            ' the first row to the last row of a page rather than a count.
            RecPerAPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            RS = FoundBoards.Tables(0).Rows.Count
            PageCount = If(RecPerAPage > 0, RS / RecPerAPage, 0)
            If RS Mod 20 = 0 Then

            Else
                PageCount = PageCount
            End If

            ' Worked example with a setting of 20, so RecPerAPage is 19. Page 1 starts at row 0.
            ' Page 2 starts at 2*19 - 19 + 1 = 20 and page 3 at 3*19 - 19 + 2 = 40, so pages begin
            ' twenty rows apart.
            If CurrentPage <= 1 Then
                StartPos = 0
                CurrentPage = 1
            Else
                StartPos = (CurrentPage) * RecPerAPage - RecPerAPage + (CurrentPage - 1)
            End If

            ' EndPos is inclusive, so page 1 covers rows 0 to 19. If fewer rows remain it is
            ' clamped to the last index; for example, 25 rows on page 2 gives rows 20 to 24.
            EndPos = StartPos + RecPerAPage
            If RS < EndPos Then
                EndPos = RS - 1
            End If

            Dacount = 1

            Dim FetchCheck As New DataSet
            ' Rows are read by index from the already loaded DataSet, so only the current page's
            ' rows produce markup, and only they trigger a sport lookup.
            For i = StartPos To EndPos
                ' Guards the case where RS equals EndPos exactly. For example, with 39 rows on
                ' page 2, EndPos stays 39 while the last index is 38, and the loop ends here
                ' instead of reading past the table.
                If FoundBoards.Tables(0).Rows.Count = i Then Exit For
                ' Dacount starts at 1 and is incremented before use, so data rows are numbered
                ' from 2 while the header row uses 0; startRow and drawColumn receive this number.
                Dacount += 1
                ' Edit link for the name and sport cells. It carries the URL-encoded current Page,
                ' which the modify form writes back into a hidden field, and the portal id.
                strOutput = "/cwadmin/admsports.aspx?DoAction=ModifyCoach&CoachID=" & component.openNull(FoundBoards.Tables(0).Rows(i)("CoachID")) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID
                HTML.Send(component.startRow(Dacount, ""))
                HTML.Send(component.drawColumn(1, Dacount, component.insCheckbox("CoachID", component.openNull(FoundBoards.Tables(0).Rows(i)("CoachID")), "", "", ""), False))
                HTML.Send(component.drawColumn(2, Dacount, component.openNull(FoundBoards.Tables(0).Rows(i)("FullName")), False, "", 0, strOutput))

                ' One Sports query runs per displayed coach. A SportID with no matching sport in
                ' this portal shows N/A instead of a name.
                FetchCheck = control.ExecuteSQL(1, "SELECT * FROM Sports WHERE SportID='" & component.openNull(FoundBoards.Tables(0).Rows(i)("SportID"), True) & "' AND PortalID='" & component.intPortalID & "'")
                If FetchCheck.Tables(0).Rows.Count = 0 Then
                    HTML.Send(component.drawColumn(3, Dacount, component.LangText("N/A"), False, "", 0, strOutput))
                Else
                    HTML.Send(component.drawColumn(3, Dacount, component.openNull(FetchCheck.Tables(0).Rows(0)("SportName")), False, "", 0, strOutput))
                End If
                ' The lookup DataSet is disposed each pass because the next row assigns a new
                ' result to the same variable.
                FetchCheck.Dispose()

                HTML.Send(component.endRow)
            Next i

            HTML.Send(component.endTable)
            HTML.Send(component.endForm)
            ' The page list gets the total row count, the adjusted per-page value and the current
            ' page. Its base URL targets ManageCoach and ends with & so the page list can extend
            ' it.
            HTML.Send(component.PageList(RS, RecPerAPage, CurrentPage, "/cwadmin/admsports.aspx?DoAction=ManageCoach&PortalID=" & component.intPortalID & "&", ""))
        End If

        FoundBoards.Dispose()
        ADM_Sports_Coach_Manager = HTML.HTMLsource
    End Function

    'Games Manager
    Public Function ADM_Sports_Game_Manager() As String
        ' Lists games grouped by sport. For each of the portal's sports, in name order, it queries
        ' that sport's games with the newest PlayDate first. When a sport has games it emits a
        ' separate form, filter table, table and page list for them; sports without games emit
        ' nothing. If the portal has no sports at all, only the error message is returned.
        Dim strOutput, TitleText, strSQL, strFilter As String
        Dim arrFilterText, arrFilterValue As ArrayList
        Dim strFilterText As String

        Dim HTML As New StringBlock
        Dim CurrentPage, StartPos, RecPerAPage, RS, PageCount, Dacount, EndPos, i As Integer
        CurrentPage = 0
        StartPos = 0
        Dacount = 0
        RecPerAPage = 0
        i = 0
        RS = 0
        PageCount = 0
        strFilter = ""
        TitleText = ""

        arrFilterValue = New ArrayList
        arrFilterText = New ArrayList

        Dim FoundBoards As DataSet
        Dim FoundSports As New DataSet
        Dim rsList As DataRow
        ' The Sports list drives the outer loop, so the groups follow SportName order and every
        ' game table is headed by its sport.
        FoundSports = control.ExecuteSQL(1, "SELECT * FROM Sports WHERE PortalID='" & component.intPortalID & "' ORDER BY SportName")
        If FoundSports.Tables(0).Rows.Count = 0 Then
            HTML.Send("<p class=""errorMsg"">" & component.LangText("You must create a sport before you can add a game.") & "</p>")
        Else
            FoundBoards = New DataSet
            For Each rsList In FoundSports.Tables(0).Rows
                i += 1

                strSQL = "SELECT * FROM SportsGames " _
                & "WHERE SportID='" & component.openNull(rsList("SportID"), True) & "' " _
                & "AND PortalID='" & component.intPortalID & "' " _
                & "ORDER BY PlayDate DESC"
                ' Each sport assigns a fresh result to FoundBoards, which is disposed at the end
                ' of the same pass.
                FoundBoards = control.ExecuteSQL(1, strSQL)

                If FoundBoards.Tables(0).Rows.Count > 0 Then
                    'Show this sports form
                    HTML.Send(component.startForm("/cwadmin/admsports.aspx?PortalID=" & component.intPortalID, "frmGame" & i, "post"))
                    HTML.Send(component.insHidden("Page", component.Request("Page", True)))

                    ' The two lists are shared across sports, so they are cleared before each
                    ' form; otherwise the DeleteGame entry would be repeated once for each earlier
                    ' sport.
                    arrFilterText.Clear()
                    arrFilterValue.Clear()
                    arrFilterText.Add("Delete games")
                    arrFilterValue.Add("DeleteGame")
                    HTML.Send(component.drawFilterTable(arrFilterText, arrFilterValue, "frmGame" & i))

                    ' Example title: a row with MenSport true and SportName Soccer gives the
                    ' translated men's schedule heading followed by Soccer; any other MenSport
                    ' value uses the women's heading.
                    If component.openBoolean(rsList("MenSport")) = True Then
                        TitleText = component.LangText("Game Schedules / Scores - Men") & " " & component.openNull(rsList("SportName"))
                    Else
                        TitleText = component.LangText("Game Schedules / Scores - Women") & " " & component.openNull(rsList("SportName"))
                    End If


                    HTML.Send(component.startTable(GetModuleID))
                    ' The title spans 4 columns to match the checkbox, Opponent, Location and Play
                    ' Date columns below.
                    HTML.Send(component.drawTitleBar(TitleText, "4"))
                    HTML.Send(component.startRow(0))
                    HTML.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
                    HTML.Send(component.drawColumn(2, 0, "Opponent", True))
                    HTML.Send(component.drawColumn(3, 0, "Location", True))
                    HTML.Send(component.drawColumn(4, 0, "Play Date", True))
                    HTML.Send(component.endRow)

                    ' Paging is recomputed for each sport from the same Page request value, so one
                    ' Page number applies to every sport's table at once. The row range follows
                    ' the same arithmetic as the coach manager.
                    CurrentPage = Val(component.Request("Page", True))
                    RecPerAPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
                    RS = FoundBoards.Tables(0).Rows.Count
                    PageCount = If(RecPerAPage > 0, RS / RecPerAPage, 0)
                    If RS Mod 20 = 0 Then

                    Else
                        PageCount = PageCount
                    End If

                    If CurrentPage <= 1 Then
                        StartPos = 0
                        CurrentPage = 1
                    Else
                        StartPos = (CurrentPage) * RecPerAPage - RecPerAPage + (CurrentPage - 1)
                    End If

                    EndPos = StartPos + RecPerAPage
                    If RS < EndPos Then
                        EndPos = RS - 1
                    End If

                    Dacount = 1

                    For i = StartPos To EndPos
                        If FoundBoards.Tables(0).Rows.Count = i Then Exit For
                        Dacount += 1
                        ' Edit link sends GameID, the encoded current Page and the portal to the
                        ' ModifyGame action.
                        strOutput = "/cwadmin/admsports.aspx?DoAction=ModifyGame&GameID=" & component.openNull(FoundBoards.Tables(0).Rows(i)("GameID")) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID
                        HTML.Send(component.startRow(Dacount, ""))
                        HTML.Send(component.drawColumn(1, Dacount, component.insCheckbox("GameID", component.openNull(FoundBoards.Tables(0).Rows(i)("GameID")), "", "", ""), False))
                        HTML.Send(component.drawColumn(2, Dacount, component.openNull(FoundBoards.Tables(0).Rows(i)("Opponent")), False, "", 0, strOutput))
                        HTML.Send(component.drawColumn(3, Dacount, component.openNull(FoundBoards.Tables(0).Rows(i)("Location")), False, "", 0, strOutput))
                        ' PlayDate is shown as stored, without any date formatting.
                        HTML.Send(component.drawColumn(4, Dacount, component.openNull(FoundBoards.Tables(0).Rows(i)("PlayDate")), False, "", 0, strOutput))
                        HTML.Send(component.endRow)
                    Next i

                    HTML.Send(component.endTable)
                    HTML.Send(component.endForm)

                    ' Each sport gets its own page list, built from that sport's row count and
                    ' linking to ManageGame.
                    HTML.Send(component.PageList(RS, RecPerAPage, CurrentPage, "/cwadmin/admsports.aspx?DoAction=ManageGame&PortalID=" & component.intPortalID & "&", ""))
                End If
                FoundBoards.Dispose()
            Next
        End If
        ' The outer sports DataSet is disposed only after all per-sport tables have been drawn
        ' from it.
        FoundSports.Dispose()
        ADM_Sports_Game_Manager = HTML.HTMLsource

    End Function

    'Sport Manager
    Public Function ADM_Sports_Sport_Manager() As String
        ' Lists every sport of the portal, sorted by name, in one paged form with delete
        ' checkboxes. The name cell gets a translated Men's or Women's prefix taken from MenSport
        ' and links to the ModifySport action; the second column shows TeamYear.
        Dim strOutput, strMenSport, strSQL, strFilter As String
        Dim arrFilterText, arrFilterValue As ArrayList
        Dim strFilterText As String

        Dim HTML As New StringBlock
        Dim CurrentPage, StartPos, RecPerAPage, RS, PageCount, Dacount, EndPos, i As Integer
        strMenSport = ""
        CurrentPage = 0
        StartPos = 0
        Dacount = 0
        RecPerAPage = 0
        i = 0
        RS = 0
        PageCount = 0
        strFilter = ""

        arrFilterValue = New ArrayList
        arrFilterText = New ArrayList

        Dim FoundBoards As DataSet
        strSQL = "SELECT * FROM Sports " _
        & "WHERE PortalID='" & component.intPortalID & "' " _
        & "ORDER BY SportName"

        ' Unlike the game and player managers there is no grouping here: a single query feeds one
        ' table and one page list.
        FoundBoards = control.ExecuteSQL(1, strSQL)

        If FoundBoards.Tables(0).Rows.Count = 0 Then
            HTML.Send("<p class=""errorMsg"">" & component.LangText("There haven't been any sports created.") & "</p>")
        Else

            HTML.Send(component.startForm("/cwadmin/admsports.aspx?PortalID=" & component.intPortalID, "frmSport", "post"))
            HTML.Send(component.insHidden("Page", component.Request("Page", True)))
            ' The only filter action offered for frmSport is DeleteSport.
            arrFilterText.Add("Delete sports")
            arrFilterValue.Add("DeleteSport")
            HTML.Send(component.drawFilterTable(arrFilterText, arrFilterValue, "frmSport"))
            HTML.Send(component.startTable(GetModuleID))
            HTML.Send(component.drawTitleBar("Manage Sports", "3", "", True))
            HTML.Send(component.startRow(0))
            HTML.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            HTML.Send(component.drawColumn(2, 0, "Sport Name", True))
            HTML.Send(component.drawColumn(3, 0, "Team Year", True))
            HTML.Send(component.endRow)

            ' Same paging as the coach manager; with a configured 20 rows, page 1 shows rows 0 to
            ' 19 and page 2 rows 20 to 39.
            CurrentPage = Val(component.Request("Page", True))
            RecPerAPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            RS = FoundBoards.Tables(0).Rows.Count
            PageCount = If(RecPerAPage > 0, RS / RecPerAPage, 0)
            If RS Mod 20 = 0 Then

            Else
                PageCount = PageCount
            End If

            If CurrentPage <= 1 Then
                StartPos = 0
                CurrentPage = 1
            Else
                StartPos = (CurrentPage) * RecPerAPage - RecPerAPage + (CurrentPage - 1)
            End If

            EndPos = StartPos + RecPerAPage
            If RS < EndPos Then
                EndPos = RS - 1
            End If

            Dacount = 1
            For i = StartPos To EndPos
                If FoundBoards.Tables(0).Rows.Count = i Then Exit For
                Dacount += 1
                strOutput = "/cwadmin/admsports.aspx?DoAction=ModifySport&SportID=" & component.openNull(FoundBoards.Tables(0).Rows(i)("SportID")) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID
                ' Any MenSport value that openBoolean does not report as True is labelled Women's.
                If component.openBoolean(FoundBoards.Tables(0).Rows(i)("MenSport")) = True Then
                    strMenSport = "Men's"
                Else
                    strMenSport = "Women's"
                End If
                HTML.Send(component.startRow(Dacount, ""))
                HTML.Send(component.drawColumn(1, Dacount, component.insCheckbox("SportID", component.openNull(FoundBoards.Tables(0).Rows(i)("SportID")), "", "", ""), False))
                ' The prefix passes through LangText before the sport name is appended, so only
                ' the prefix is translated.
                HTML.Send(component.drawColumn(2, Dacount, component.LangText(strMenSport) & " " & component.openNull(FoundBoards.Tables(0).Rows(i)("SportName")), False, "", 0, strOutput))
                HTML.Send(component.drawColumn(3, Dacount, component.openNull(FoundBoards.Tables(0).Rows(i)("TeamYear")), False, "", 0, strOutput))
                HTML.Send(component.endRow)
            Next i

            HTML.Send(component.endTable)
            HTML.Send(component.endForm)
            HTML.Send(component.PageList(RS, RecPerAPage, CurrentPage, "/cwadmin/admsports.aspx?DoAction=ManageSport&PortalID=" & component.intPortalID & "&", ""))
        End If
        FoundBoards.Dispose()
        ADM_Sports_Sport_Manager = HTML.HTMLsource

    End Function

    'Sport Delete
    Public Function ADM_Sports_Sport_Delete() As String
        ' Deletes the sport named by the SportID request value together with its coaches, games
        ' and players, each through Module_Delete_Associated with this module id. Nothing is sent
        ' to the builder, so the returned markup has no content of its own.
        Dim HTML As New StringBlock

        ' The same SportID request value is used for all four tables: the Sports row goes first,
        ' then the coach, game and player rows that reference it by SportID.
        component.Module_Delete_Associated("Sports", "SportID", component.Request("SportID", True), GetModuleID)
        component.Module_Delete_Associated("SportsCoaches", "SportID", component.Request("SportID", True), GetModuleID)
        component.Module_Delete_Associated("SportsGames", "SportID", component.Request("SportID", True), GetModuleID)
        component.Module_Delete_Associated("SportsPlayers", "SportID", component.Request("SportID", True), GetModuleID)

        ADM_Sports_Sport_Delete = HTML.HTMLsource

    End Function

    'Players Manager
    Public Function ADM_Sports_Player_Manager() As String
        ' Works like the game manager but for players. For each sport a separate form, named
        ' frmPlayer plus the value of i, lists that sport's players ordered by PlayerNumber in
        ' five columns. The no-sport message is the same text the game pages use.
        Dim strOutput, TitleText, strSQL, strFilter As String
        Dim arrFilterText, arrFilterValue As ArrayList
        Dim strFilterText As String

        Dim HTML As New StringBlock
        Dim CurrentPage, StartPos, RecPerAPage, RS, PageCount, Dacount, EndPos, i As Integer
        CurrentPage = 0
        StartPos = 0
        Dacount = 0
        RecPerAPage = 0
        i = 0
        RS = 0
        PageCount = 0
        strFilter = ""
        TitleText = ""

        arrFilterValue = New ArrayList
        arrFilterText = New ArrayList

        Dim FoundBoards As DataSet
        Dim FoundSports As New DataSet
        Dim rsList As DataRow
        ' Sports in name order drive the grouping; a portal with no sports gets only the message
        ' and no tables.
        FoundSports = control.ExecuteSQL(1, "SELECT * FROM Sports WHERE PortalID='" & component.intPortalID & "' ORDER BY SportName")
        If FoundSports.Tables(0).Rows.Count = 0 Then
            HTML.Send("<p class=""errorMsg"">" & component.LangText("You must create a sport before you can add a game.") & "</p>")
        Else
            FoundBoards = New DataSet
            For Each rsList In FoundSports.Tables(0).Rows
                i += 1

                strSQL = "SELECT * FROM SportsPlayers " _
                & "WHERE SportID='" & component.openNull(rsList("SportID"), True) & "' " _
                & "AND PortalID='" & component.intPortalID & "' " _
                & "ORDER BY PlayerNumber"
                ' Players of one sport only, ordered by PlayerNumber as stored.
                FoundBoards = control.ExecuteSQL(1, strSQL)

                ' A sport without players produces no form at all, so the page can hold fewer
                ' forms than there are sports.
                If FoundBoards.Tables(0).Rows.Count > 0 Then
                    'Show this sports form
                    HTML.Send(component.startForm("/cwadmin/admsports.aspx?PortalID=" & component.intPortalID, "frmPlayer" & i, "post"))
                    HTML.Send(component.insHidden("Page", component.Request("Page", True)))

                    ' Clearing keeps the shared filter lists at exactly one DeletePlayer entry for
                    ' each form.
                    arrFilterText.Clear()
                    arrFilterValue.Clear()
                    arrFilterText.Add("Delete players")
                    arrFilterValue.Add("DeletePlayer")
                    HTML.Send(component.drawFilterTable(arrFilterText, arrFilterValue, "frmPlayer" & i))

                    ' Example title: a women's sport named Volleyball gives the translated women's
                    ' players heading followed by Volleyball.
                    If component.openBoolean(rsList("MenSport")) = True Then
                        TitleText = component.LangText("Manage Players - Men") & " " & component.openNull(rsList("SportName"))
                    Else
                        TitleText = component.LangText("Manage Players - Women") & " " & component.openNull(rsList("SportName"))
                    End If


                    HTML.Send(component.startTable(GetModuleID))
                    ' The title spans 5 columns to match the checkbox, name, number, position and
                    ' player-of-the-week columns.
                    HTML.Send(component.drawTitleBar(TitleText, "5"))
                    HTML.Send(component.startRow(0))
                    HTML.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
                    HTML.Send(component.drawColumn(2, 0, "Full Name", True))
                    HTML.Send(component.drawColumn(3, 0, "#", True))
                    HTML.Send(component.drawColumn(4, 0, "Position", True))
                    HTML.Send(component.drawColumn(5, 0, "Player of the Week", True))
                    HTML.Send(component.endRow)

                    ' Same row-range arithmetic as the coach manager, applied separately to each
                    ' sport's player list with the shared Page value.
                    CurrentPage = Val(component.Request("Page", True))
                    RecPerAPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
                    RS = FoundBoards.Tables(0).Rows.Count
                    PageCount = If(RecPerAPage > 0, RS / RecPerAPage, 0)
                    If RS Mod 20 = 0 Then

                    Else
                        PageCount = PageCount
                    End If

                    If CurrentPage <= 1 Then
                        StartPos = 0
                        CurrentPage = 1
                    Else
                        StartPos = (CurrentPage) * RecPerAPage - RecPerAPage + (CurrentPage - 1)
                    End If

                    EndPos = StartPos + RecPerAPage
                    If RS < EndPos Then
                        EndPos = RS - 1
                    End If

                    Dacount = 1

                    For i = StartPos To EndPos
                        If FoundBoards.Tables(0).Rows.Count = i Then Exit For
                        Dacount += 1
                        ' Edit links carry AthleteID, the key that the player modify page reads.
                        strOutput = "/cwadmin/admsports.aspx?DoAction=ModifyPlayer&AthleteID=" & component.openNull(FoundBoards.Tables(0).Rows(i)("AthleteID")) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID
                        HTML.Send(component.startRow(Dacount, ""))
                        HTML.Send(component.drawColumn(1, Dacount, component.insCheckbox("AthleteID", component.openNull(FoundBoards.Tables(0).Rows(i)("AthleteID")), "", "", ""), False))
                        HTML.Send(component.drawColumn(2, Dacount, component.openNull(FoundBoards.Tables(0).Rows(i)("FullName")), False, "", 0, strOutput))
                        HTML.Send(component.drawColumn(3, Dacount, component.openNull(FoundBoards.Tables(0).Rows(i)("PlayerNumber")), False, "", 0, strOutput))
                        HTML.Send(component.drawColumn(4, Dacount, component.openNull(FoundBoards.Tables(0).Rows(i)("PlayerPosition")), False, "", 0, strOutput))
                        ' PlayerOfTheWeek is printed as stored, without boolean conversion, unlike
                        ' the public pages, which test it with openBoolean.
                        HTML.Send(component.drawColumn(5, Dacount, component.openNull(FoundBoards.Tables(0).Rows(i)("PlayerOfTheWeek")), False, "", 0, strOutput))
                        HTML.Send(component.endRow)
                    Next i

                    HTML.Send(component.endTable)
                    HTML.Send(component.endForm)

                    HTML.Send(component.PageList(RS, RecPerAPage, CurrentPage, "/cwadmin/admsports.aspx?DoAction=ManagePlayer&PortalID=" & component.intPortalID & "&", ""))
                End If
                ' Disposed each pass because the next sport assigns a new player result to
                ' FoundBoards.
                FoundBoards.Dispose()
            Next
        End If
        FoundSports.Dispose()
        ADM_Sports_Player_Manager = HTML.HTMLsource

    End Function

    'Player Modify
    Public Function ADM_Sports_Player_Modify() As String
        ' Serves both the add/edit player form and its save. On DoAction SavePlayer it writes the
        ' SportsPlayers row and returns the player manager. Otherwise it loads the row for the
        ' AthleteID request value and draws the form, titled Add Player when no row matches and
        ' Edit Player when one does.
        Dim FoundBoards As DataSet
        Dim strResults As String
        Dim strTitle, strAthleteID, strSportID, strFullName, strBios As String
        Dim strFN, strSO, strJR, strSR As String
        Dim strFileName, strPlayerHeight, strPlayerPosition, strHomeTown, strHighSchool, strPlayerNumber, strPlayerYear As String
        strTitle = ""
        strAthleteID = ""
        ' Starts from the SportID request value so a new player's dropdown can preselect a sport
        ' passed in the URL; the edit branch replaces it with the stored sport.
        strSportID = component.Request("SportID", True)
        strFullName = ""
        strBios = ""
        strPlayerHeight = ""
        strPlayerPosition = ""
        strHomeTown = ""
        strHighSchool = ""
        strPlayerNumber = ""
        strFN = ""
        strSO = ""
        strJR = ""
        strSR = ""
        strFileName = ""

        Dim HTML As New StringBlock
        If component.Request("DoAction") = "SavePlayer" Then
            ' An empty AthleteID means a new player, so a fresh id comes from
            ' modIdentity.GetIdentity; the same id then keys both the record and any uploaded
            ' picture.
            If component.Request("AthleteID", True) <> "" Then
                strAthleteID = component.Request("AthleteID", True)
            Else
                strAthleteID = modIdentity.GetIdentity
            End If

            Dim strFields As String
            ' Column list handed to UpdateRecord. The last argument adds AthleteID in names, |$$|,
            ' values form, so the chosen id is written even for a new row.
            strFields = "SportID,FullName,Bios,PlayerHeight,PlayerPosition,HomeTown,HighSchool,PlayerNumber,PlayerYear,PortalID"
            component.UpdateRecord(strFields, "SportsPlayers", "AthleteID", strAthleteID, "", "AthleteID|$$|" & strAthleteID)

            ' Runs after UpdateRecord so the upload is stored against the same id that was just
            ' saved, whether existing or new.
            component.Upload_Save_Record(GetModuleID, strAthleteID)


            'Send it away to the player manager
            ADM_Sports_Player_Modify = ADM_Sports_Player_Manager()

        Else

            FoundBoards = New DataSet
            ' Upload_SQL_Select adds a FileName column for the player's uploaded picture beside
            ' SP.*. An empty FileName later decides whether the form offers a new upload or shows
            ' the stored picture.
            FoundBoards = control.ExecuteSQL(1, "SELECT SP.*," & component.Upload_SQL_Select("SP.AthleteID", GetModuleID, "1", "FileName") & " FROM SportsPlayers AS SP WHERE SP.AthleteID='" & component.FixWord(component.Request("AthleteID", True)) & "' AND SP.PortalID='" & component.intPortalID & "'")
            If FoundBoards.Tables(0).Rows.Count = 0 Then
                strTitle = "Add Player"
            Else
                strTitle = "Edit Player"
                ' The edit case overwrites the requested SportID with the stored one so the sport
                ' dropdown preselects the player's current sport.
                strSportID = component.openNull(FoundBoards.Tables(0).Rows(0)("SportID"))
                strFullName = component.openNull(FoundBoards.Tables(0).Rows(0)("FullName"))
                strBios = component.openNull(FoundBoards.Tables(0).Rows(0)("Bios"))
                strPlayerHeight = component.openNull(FoundBoards.Tables(0).Rows(0)("PlayerHeight"))
                strPlayerPosition = component.openNull(FoundBoards.Tables(0).Rows(0)("PlayerPosition"))
                strHomeTown = component.openNull(FoundBoards.Tables(0).Rows(0)("HomeTown"))
                strHighSchool = component.openNull(FoundBoards.Tables(0).Rows(0)("HighSchool"))
                strPlayerNumber = component.openNull(FoundBoards.Tables(0).Rows(0)("PlayerNumber"))
                ' Each of the four checks sets one flag, which is written into the matching year
                ' option. A stored value other than FR, SO, JR or SR leaves all four flags empty.
                If component.openNull(FoundBoards.Tables(0).Rows(0)("PlayerYear")) = "FR" Then
                    strFN = "selected"
                End If
                If component.openNull(FoundBoards.Tables(0).Rows(0)("PlayerYear")) = "SO" Then
                    strSO = "selected"
                End If
                If component.openNull(FoundBoards.Tables(0).Rows(0)("PlayerYear")) = "JR" Then
                    strJR = "selected"
                End If
                If component.openNull(FoundBoards.Tables(0).Rows(0)("PlayerYear")) = "SR" Then
                    strSR = "selected"
                End If
                strFileName = component.openNull(FoundBoards.Tables(0).Rows(0)("FileName"))
            End If


            ' The row values have been copied into strings, so the DataSet is released before the
            ' markup is built.
            FoundBoards.Dispose() 'Dispose of the object

            ' START and END mark the first and last of the calls that build the client-side Verify
            ' routine for frmPlayer, which FieldsetButtons later calls; new checks go between
            ' them.
            HTML.Send(component.Verify_Form("frmPlayer", "FullName", "Full Name", "String", "START", "", "", "Verify", False))
            HTML.Send(component.Verify_Form("frmPlayer", "PlayerPosition", "Position", "String", "", "", "", "Verify", False))
            HTML.Send(component.Verify_Form("frmPlayer", "HomeTown", "Home Town", "String", "END", "", "", "Verify", False))

            ' Without a stored picture, the form posts to upload.aspx with hidden UploadDirectory,
            ' PageName, UploadVar and ModuleID values and includes a file input. With a picture,
            ' it posts straight to admsports.aspx and shows the image with a delete link instead.
            If strFileName = "" Then
                HTML.Send(component.startFieldset("/cwadmin/upload.aspx?DoAction=SavePlayer&PortalID=" & component.intPortalID, strTitle, "Player", True, True))
                HTML.Send(component.insHidden("UploadDirectory", "ImageDir"))
                HTML.Send(component.insHidden("PageName", "/cwadmin/admsports.aspx"))
                HTML.Send(component.insHidden("UploadVar", "PLAYER"))
                HTML.Send(component.insHidden("ModuleID", GetModuleID))
            Else
                ' With a picture already stored, the save skips upload.aspx and goes directly to
                ' the SavePlayer action of the admin page.
                HTML.Send(component.startFieldset("/cwadmin/admsports.aspx?DoAction=SavePlayer&PortalID=" & component.intPortalID, strTitle, "Player"))
            End If

            ' AthleteID is echoed from the request, so it is empty when adding, and the save
            ' branch then creates a new id.
            HTML.Send(component.insHidden("AthleteID", component.Request("AthleteID", True)))
            HTML.Send(component.insHidden("Page", component.Request("Page", True)))
            HTML.Send(component.makeLabel("Sport", True))
            ' The sport dropdown lists all of the portal's sports in name order, each labelled
            ' with a translated Men's or Women's prefix.
            HTML.Send("<select name=""SportID"" class=""Dropdown"">")
            Dim FoundSports As DataSet
            FoundSports = control.ExecuteSQL(1, "SELECT * FROM Sports WHERE PortalID='" & component.intPortalID & "' ORDER BY SportName")
            Dim rsList As DataRow
            For Each rsList In FoundSports.Tables(0).Rows
                If component.openBoolean(rsList("MenSport")) = True Then
                    ' Marks as selected the option whose SportID equals strSportID: the stored
                    ' sport when editing, or the SportID request value when adding.
                    If strSportID = component.openNull(rsList("SportID")) Then
                        HTML.Send("<option value=""" & component.openNull(rsList("SportID")) & """ selected=""selected"">" & component.LangText("Men's") & " " & component.openNull(rsList("SportName")) & "</option>")
                    Else
                        HTML.Send("<option value=""" & component.openNull(rsList("SportID")) & """>" & component.LangText("Men's") & " " & component.openNull(rsList("SportName")) & "</option>")
                    End If
                Else
                    If strSportID = component.openNull(rsList("SportID")) Then
                        HTML.Send("<option value=""" & component.openNull(rsList("SportID")) & """ selected=""selected"">" & component.LangText("Women's") & " " & component.openNull(rsList("SportName")) & "</option>")
                    Else
                        HTML.Send("<option value=""" & component.openNull(rsList("SportID")) & """>" & component.LangText("Women's") & " " & component.openNull(rsList("SportName")) & "</option>")
                    End If
                End If
            Next
            FoundSports.Dispose()
            HTML.Send("</select><br/>")
            HTML.Send(component.makeLabel("Full Name", True))
            HTML.Send(component.insTextbox("FullName", "200", "100", strFullName) & "<br/>")
            ' The file input appears only when no picture is stored, which matches the upload.aspx
            ' form target chosen above.
            If strFileName = "" Then
                HTML.Send(component.makeLabel("Picture"))
                HTML.Send(component.insFileUpload("200", "FileName") & "<br/>")
            End If
            HTML.Send(component.makeLabel("Bios"))
            HTML.Send(component.insTextarea("Bios", "200", "60", strBios) & "<br/>")
            HTML.Send(component.makeLabel("Year"))
            HTML.Send("<select name=""PlayerYear"" class=""Dropdown"">")
            ' PlayerYear posts one of the codes FR, SO, JR or SR, the same codes the edit branch
            ' tests and USR_Sports_Players translates.
            HTML.Send("<option value=""FR""" & strFN & ">" & component.LangText("Freshman") & "</option>")
            HTML.Send("<option value=""SO""" & strSO & ">" & component.LangText("Sophomore") & "</option>")
            HTML.Send("<option value=""JR""" & strJR & ">" & component.LangText("Junior") & "</option>")
            HTML.Send("<option value=""SR""" & strSR & ">" & component.LangText("Senior") & "</option>")
            HTML.Send("</select><br/>")
            HTML.Send(component.makeLabel("Height"))
            HTML.Send(component.insTextbox("PlayerHeight", "80", "10", strPlayerHeight) & "<br/>")
            HTML.Send(component.makeLabel("Position", True))
            HTML.Send(component.insTextbox("PlayerPosition", "200", "50", strPlayerPosition) & "<br/>")
            HTML.Send(component.makeLabel("Home Town", True))
            HTML.Send(component.insTextbox("HomeTown", "200", "100", strHomeTown) & "<br/>")
            HTML.Send(component.makeLabel("High School"))
            HTML.Send(component.insTextbox("HighSchool", "200", "100", strHighSchool) & "<br/>")
            HTML.Send(component.makeLabel("Player Number"))
            HTML.Send(component.insTextbox("PlayerNumber", "50", "4", strPlayerNumber) & "<br/>")
            ' The save button runs the Verify routine built at the top of this form.
            HTML.Send(component.FieldsetButtons("javascript:Verify()"))
            HTML.Send(component.endFieldset)
            ' The delete link for the existing picture goes to DeletePlayerPic with the
            ' URL-encoded AthleteID and the portal.
            If strFileName <> "" Then
                HTML.Send("<p align=""center"">" & component.insImage(component.GetDirValue("ImageDir") & strFileName, "Player Photo", ""))
                HTML.Send("<br/>" & component.insHref("/cwadmin/admsports.aspx?DoAction=DeletePlayerPic&AthleteID=" & clsEncoding.UrlEncode(component.Request("AthleteID", True)) & "&PortalID=" & component.intPortalID, "Delete") & "</p>")
            End If

            ADM_Sports_Player_Modify = HTML.HTMLsource
        End If
    End Function

    'Sports Modify / Create
    Public Function ADM_Sports_Sport_Modify() As String
        ' Add/edit form and save for a sport. Saving writes SportName, TeamYear and MenSport to
        ' Sports, adds SportID and PortalID through the extra-values argument, stores any upload
        ' under the sport id and returns the sport manager.
        Dim FoundBoards As DataSet
        Dim strResults As String
        Dim strTitle, strSportID, strSportName, strTeamYear, strMenTitle, strWomenTitle, strMenSelected, strWomenSelected, strFileName As String
        strTitle = ""
        strSportID = ""
        strSportName = ""
        strTeamYear = ""
        strFileName = ""
        strMenSelected = ""
        strWomenSelected = ""

        Dim HTML As New StringBlock
        If component.Request("DoAction") = "SaveSport" Then
            If component.Request("SportID", True) <> "" Then
                strSportID = component.Request("SportID", True)
            Else
                ' A missing SportID means a new sport, so GetIdentity supplies its key before
                ' anything is written.
                strSportID = modIdentity.GetIdentity
            End If

            Dim strFields As String
            strFields = "SportName,TeamYear,MenSport"
            ' Example of the extra-values string: an id X in portal 3 gives
            ' SportID|%|PortalID|$$|X|%|3, with names before |$$| and values after it in the same
            ' order.
            component.UpdateRecord(strFields, "Sports", "SportID", strSportID, "", "SportID|%|PortalID|$$|" & strSportID & "|%|" & component.intPortalID)

            ' Links any uploaded team picture to the sport id chosen above, after the Sports row
            ' is written.
            component.Upload_Save_Record(GetModuleID, strSportID)


            'Send it away to the sport manager
            ADM_Sports_Sport_Modify = ADM_Sports_Sport_Manager()

        Else

            FoundBoards = New DataSet
            ' Loads the sport together with its uploaded FileName, using the same
            ' Upload_SQL_Select helper as the player and coach forms.
            FoundBoards = control.ExecuteSQL(1, "SELECT SP.*," & component.Upload_SQL_Select("SP.SportID", GetModuleID, "1", "FileName") & " FROM Sports AS SP WHERE SP.SportID='" & component.FixWord(component.Request("SportID", True)) & "' AND SP.PortalID='" & component.intPortalID & "'")
            If FoundBoards.Tables(0).Rows.Count = 0 Then
                strTitle = "Add Sport"
            Else
                strTitle = "Edit Sport"
                strSportName = component.openNull(FoundBoards.Tables(0).Rows(0)("SportName"))
                strTeamYear = component.openNull(FoundBoards.Tables(0).Rows(0)("TeamYear"))
                ' Only one of the two option flags is set, so when editing exactly one of Men and
                ' Women is preselected; when adding, neither flag is set.
                If component.openBoolean(FoundBoards.Tables(0).Rows(0)("MenSport")) = True Then
                    strMenSelected = " selected=""selected"""
                Else
                    strWomenSelected = " selected=""selected"""
                End If

                strFileName = component.openNull(FoundBoards.Tables(0).Rows(0)("FileName"))
            End If

            FoundBoards.Dispose() 'Dispose of the object

            HTML.Send(component.Verify_Form("frmSport", "SportName", "Sport Name", "String", "START", "", "", "Verify", False))
            ' TeamYear is checked as Integer and SportName as String; the START/END pair brackets
            ' the Verify routine.
            HTML.Send(component.Verify_Form("frmSport", "TeamYear", "Team Year", "Integer", "END", "", "", "Verify", False))
            If strFileName = "" Then
                HTML.Send(component.startFieldset("/cwadmin/upload.aspx?DoAction=SaveSport&PortalID=" & component.intPortalID, strTitle, "Sport", True, True))
                HTML.Send(component.insHidden("UploadDirectory", "ImageDir"))
                HTML.Send(component.insHidden("PageName", "/cwadmin/admsports.aspx"))
                ' UploadVar is TEAM here, while the player and coach forms send PLAYER and COACH
                ' to the same upload page.
                HTML.Send(component.insHidden("UploadVar", "TEAM"))
                HTML.Send(component.insHidden("ModuleID", GetModuleID))
            Else
                HTML.Send(component.startFieldset("/cwadmin/admsports.aspx?DoAction=SaveSport&PortalID=" & component.intPortalID, strTitle, "Sport"))
            End If

            ' The SportID request value is echoed back, so it is empty when adding and the save
            ' branch then generates the id.
            HTML.Send(component.insHidden("SportID", component.Request("SportID", True)))
            HTML.Send(component.insHidden("Page", component.Request("Page", True)))
            HTML.Send(component.makeLabel("Sport Name", True))
            HTML.Send(component.insTextbox("SportName", "200", "50", strSportName) & "<br/>")
            If strFileName = "" Then
                HTML.Send(component.makeLabel("Team Picture"))
                HTML.Send(component.insFileUpload("200", "FileName") & "<br/>")
            End If
            HTML.Send(component.makeLabel("Team Year", True))
            HTML.Send(component.insTextbox("TeamYear", "60", "10", strTeamYear) & "<br/>")
            HTML.Send(component.makeLabel("Men / Women Sport", False))
            HTML.Send("<select name=""MenSport"" class=""Dropdown"">")
            ' Men posts 1 and Women posts 0 as MenSport, the column that every other method reads
            ' with openBoolean.
            HTML.Send("<option value=""1""" & strMenSelected & ">" & component.LangText("Men") & "</option>")
            HTML.Send("<option value=""0""" & strWomenSelected & ">" & component.LangText("Women") & "</option>")
            HTML.Send("</select><br/>")
            HTML.Send(component.FieldsetButtons("javascript:Verify()"))
            HTML.Send(component.endFieldset)
            ' The stored team photo is shown under the form with a link to DeleteSportPic for the
            ' same SportID.
            If strFileName <> "" Then
                HTML.Send("<p align=""center"">" & component.insImage(component.GetDirValue("ImageDir") & strFileName, "Team Photo", ""))
                HTML.Send("<br/>" & component.insHref("/cwadmin/admsports.aspx?DoAction=DeleteSportPic&SportID=" & clsEncoding.UrlEncode(component.Request("SportID", True)) & "&PortalID=" & component.intPortalID, "Delete") & "</p>")
            End If
            ADM_Sports_Sport_Modify = HTML.HTMLsource
        End If
    End Function

    'Coaches Modify / Create
    Public Function ADM_Sports_Coach_Modify() As String
        ' Add/edit form and save for a coach, mirroring the player form. Saving writes SportID,
        ' CoachTitle, FullName, Bios and PortalID to SportsCoaches under an existing or new
        ' CoachID, stores any upload under that id and returns the coach manager.
        Dim FoundBoards As DataSet
        Dim strResults As String
        Dim strTitle, strCoachID, strTitleText, strSportID, strCoachTitle, strSportName, strFullName, strBios, strFileName As String
        strTitle = ""
        strCoachID = ""
        strSportID = ""
        strFullName = ""
        strCoachTitle = ""
        strBios = ""
        strFileName = ""

        Dim HTML As New StringBlock
        If component.Request("DoAction") = "SaveCoach" Then
            If component.Request("CoachID", True) <> "" Then
                strCoachID = component.Request("CoachID", True)
            Else
                strCoachID = modIdentity.GetIdentity
            End If

            Dim strFields As String
            strFields = "SportID,CoachTitle,FullName,Bios,PortalID"
            ' CoachID goes through the extra-values argument, so a new row receives the id
            ' generated just above.
            component.UpdateRecord(strFields, "SportsCoaches", "CoachID", strCoachID, "", "CoachID|$$|" & strCoachID)

            component.Upload_Save_Record(GetModuleID, strCoachID)


            'Send it away to the coach manager
            ADM_Sports_Coach_Modify = ADM_Sports_Coach_Manager()

        Else

            FoundBoards = New DataSet
            ' Loads the coach and its uploaded FileName for the CoachID request value; no row
            ' means the Add Coach title and empty fields.
            FoundBoards = control.ExecuteSQL(1, "SELECT SC.*," & component.Upload_SQL_Select("SC.CoachID", GetModuleID, "1", "FileName") & " FROM SportsCoaches AS SC WHERE SC.CoachID='" & component.FixWord(component.Request("CoachID", True)) & "' AND SC.PortalID='" & component.intPortalID & "'")
            If FoundBoards.Tables(0).Rows.Count = 0 Then
                strTitle = "Add Coach"
            Else
                strTitle = "Edit Coach"
                strSportID = component.openNull(FoundBoards.Tables(0).Rows(0)("SportID"))
                strCoachTitle = component.openNull(FoundBoards.Tables(0).Rows(0)("CoachTitle"))
                strFullName = component.openNull(FoundBoards.Tables(0).Rows(0)("FullName"))
                strBios = component.openNull(FoundBoards.Tables(0).Rows(0)("Bios"))
                strFileName = component.openNull(FoundBoards.Tables(0).Rows(0)("FileName"))
            End If

            FoundBoards.Dispose() 'Dispose of the object


            ' Only FullName is checked. The second call, with empty field arguments, just supplies
            ' the END marker that closes the Verify routine.
            HTML.Send(component.Verify_Form("frmCoach", "FullName", "Full Name", "String", "START", "", "", "Verify", False))
            HTML.Send(component.Verify_Form("frmCoach", "", "", "", "END", "", "", "Verify", False))
            If strFileName = "" Then
                HTML.Send(component.startFieldset("/cwadmin/upload.aspx?DoAction=SaveCoach&PortalID=" & component.intPortalID, strTitle, "Coach", True, True))
                HTML.Send(component.insHidden("UploadDirectory", "ImageDir"))
                HTML.Send(component.insHidden("PageName", "/cwadmin/admsports.aspx"))
                ' UploadVar COACH tags this upload; the hidden PageName is the admin page the
                ' upload form targets.
                HTML.Send(component.insHidden("UploadVar", "COACH"))
                HTML.Send(component.insHidden("ModuleID", GetModuleID))
            Else
                HTML.Send(component.startFieldset("/cwadmin/admsports.aspx?DoAction=SaveCoach&PortalID=" & component.intPortalID, strTitle, "Coach"))
            End If

            ' An empty CoachID posted back makes the save branch create a new coach id.
            HTML.Send(component.insHidden("CoachID", component.Request("CoachID", True)))
            HTML.Send(component.insHidden("Page", component.Request("Page", True)))
            HTML.Send(component.makeLabel("Sport"))
            HTML.Send("<select name=""SportID"" class=""Dropdown"">")

            Dim FoundSports As DataSet
            FoundSports = control.ExecuteSQL(1, "SELECT * FROM Sports WHERE PortalID='" & component.intPortalID & "' ORDER BY SportName")

            Dim rsList As DataRow
            For Each rsList In FoundSports.Tables(0).Rows
                If component.openBoolean(rsList("MenSport")) = True Then
                    ' IIf appends the selected attribute to the option whose SportID matches
                    ' strSportID, which holds the stored sport when editing.
                    HTML.Send("<option value=""" & component.openNull(rsList("SportID")) & """" & IIf(strSportID = component.openNull(rsList("SportID")), " selected=""selected""", "") & ">" & component.LangText("Men's") & " " & component.openNull(rsList("SportName")) & "</option>")
                Else
                    HTML.Send("<option value=""" & component.openNull(rsList("SportID")) & """" & IIf(strSportID = component.openNull(rsList("SportID")), " selected=""selected""", "") & ">" & component.LangText("Women's") & " " & component.openNull(rsList("SportName")) & "</option>")
                End If
            Next
            FoundSports.Dispose()

            HTML.Send("</select><br/>")
            HTML.Send(component.makeLabel("Full Name"))
            HTML.Send(component.insTextbox("FullName", "200", "100", strFullName) & "<br/>")
            HTML.Send(component.makeLabel("Title"))
            HTML.Send(component.insTextbox("CoachTitle", "200", "50", strCoachTitle) & "<br/>")
            If strFileName = "" Then
                HTML.Send(component.makeLabel("Picture"))
                HTML.Send(component.insFileUpload("200", "FileName") & "<br/>")
            End If
            HTML.Send(component.makeLabel("Bios"))
            HTML.Send(component.insTextarea("Bios", "200", "60", strBios) & "<br/>")
            HTML.Send(component.FieldsetButtons("javascript:Verify()"))
            HTML.Send(component.endFieldset)
            ' The existing coach photo is shown after the form with a delete link to
            ' DeleteCoachPic carrying the encoded CoachID.
            If strFileName <> "" Then
                HTML.Send("<p align=""center"">" & component.insImage(component.GetDirValue("ImageDir") & strFileName, "Coach Photo", ""))
                HTML.Send("<br/>" & component.insHref("/cwadmin/admsports.aspx?DoAction=DeleteCoachPic&CoachID=" & clsEncoding.UrlEncode(component.Request("CoachID", True)) & "&PortalID=" & component.intPortalID, "Delete") & "</p>")
            End If
            ADM_Sports_Coach_Modify = HTML.HTMLsource
        End If
    End Function

    'Game Modify
    Public Function ADM_Sports_Game_Modify() As String
        ' Add/edit form and save for a game. The save branch sets Conference to 1 or 0 from the
        ' posted checkbox, formats PlayDate with Format_Date style 2, writes the row and returns
        ' the game manager. The form branch needs at least one sport, because each game is tied to
        ' a sport chosen from the dropdown.
        Dim FoundBoards As DataSet
        Dim TitleText, strSportID, strHomeScore, strOpponentScore, strHighlights, strPlayDate, strPlayTime, strOpponent, strLocation, strConference As String
        TitleText = ""
        strSportID = ""
        strHomeScore = ""
        strOpponentScore = ""
        strHighlights = ""
        strPlayDate = ""
        strPlayTime = ""
        strOpponent = ""
        strLocation = ""
        strConference = ""
        Dim IsConference As Long
        IsConference = 0

        Dim HTML As New StringBlock
        If component.Request("DoAction") = "SaveGame" Then
            ' IsConference becomes 1 only when openBoolean reports the posted Conference value as
            ' true; the checkbox posts True when ticked.
            If component.openBoolean(component.Request("Conference", True)) Then
                IsConference = 1
            Else
                IsConference = 0
            End If

            Dim strFields As String
            strFields = "SportID,HomeScore,OpponentScore,Highlights,PlayTime,Opponent,Location"
            ' Conference and PlayDate are passed as extra name/value pairs because both are
            ' transformed before storing. The record key is the GameID request value, and the
            ' extra GameID/PortalID pair carries a fresh identity and the portal.
            component.UpdateRecord(strFields, "SportsGames", "GameID", component.Request("GameID", True), "Conference|%|PlayDate|$$|" & IsConference & "|%|" & component.Format_Date(component.Request("PlayDate", True), 2), "GameID|%|PortalID|$$|" & modIdentity.GetIdentity & "|%|" & component.intPortalID)

            'Send it away to the game manager
            ADM_Sports_Game_Modify = ADM_Sports_Game_Manager()
        Else


            FoundBoards = New DataSet
            FoundBoards = control.ExecuteSQL(1, "SELECT * FROM SportsGames WHERE GameID='" & component.FixWord(component.Request("GameID", True)) & "' AND PortalID='" & component.intPortalID & "'")
            ' A new game starts with both scores at 0, which already satisfies the Integer
            ' validation on the score fields.
            If FoundBoards.Tables(0).Rows.Count = 0 Then
                TitleText = "Add Game"
                strHomeScore = "0"
                strOpponentScore = "0"
            Else
                TitleText = "Edit Game"
                strSportID = component.openNull(FoundBoards.Tables(0).Rows(0)("SportID"))
                strHomeScore = component.openNull(FoundBoards.Tables(0).Rows(0)("HomeScore"))
                strOpponentScore = component.openNull(FoundBoards.Tables(0).Rows(0)("OpponentScore"))
                strHighlights = component.openNull(FoundBoards.Tables(0).Rows(0)("Highlights"))
                strPlayDate = component.openNull(FoundBoards.Tables(0).Rows(0)("PlayDate"))
                strPlayTime = component.openNull(FoundBoards.Tables(0).Rows(0)("PlayTime"))
                strOpponent = component.openNull(FoundBoards.Tables(0).Rows(0)("Opponent"))
                strLocation = component.openNull(FoundBoards.Tables(0).Rows(0)("Location"))
                ' Stores the checked attribute for the Conference checkbox, which only appears
                ' when the SportsConference setting is non-empty.
                If component.openBoolean(FoundBoards.Tables(0).Rows(0)("Conference")) = True Then
                    strConference = " checked=""checked"""
                End If
            End If
            FoundBoards.Dispose() 'Dispose of the object

            'Pull up the list of Sports
            Dim rsList As DataRow
            ' FoundBoards is reused for the sports list after the game row was disposed; with no
            ' sports, only the error message is returned and no form is drawn.
            FoundBoards = control.ExecuteSQL(1, "SELECT * FROM Sports WHERE PortalID='" & component.intPortalID & "' ORDER BY SportName")
            If FoundBoards.Tables(0).Rows.Count = 0 Then
                HTML.Send("<p class=""errorMsg"">" & component.LangText("You must create a sport before you can add a game.") & "</p>")
            Else
                ' Five validations between START and END: both scores as Integer, Opponent and
                ' Location as String, and PlayDate as Date.
                HTML.Send(component.Verify_Form("frmGame", "HomeScore", "Home Score", "Integer", "START", "", "", "Verify", False))
                HTML.Send(component.Verify_Form("frmGame", "OpponentScore", "Opponent Score", "Integer", "", "", "", "Verify", False))
                HTML.Send(component.Verify_Form("frmGame", "Opponent", "Opponent", "String", "", "", "", "Verify", False))
                HTML.Send(component.Verify_Form("frmGame", "PlayDate", "Play Date", "Date", "", "", "", "Verify", False))
                HTML.Send(component.Verify_Form("frmGame", "Location", "Location", "String", "END", "", "", "Verify", False))

                ' The game form has no upload, so it always posts directly to the SaveGame action.
                HTML.Send(component.startFieldset("/cwadmin/admsports.aspx?DoAction=SaveGame&PortalID=" & component.intPortalID, TitleText, "Game", True))
                ' Echoing GameID keeps an edit pointed at the same row when the form is saved.
                HTML.Send(component.insHidden("GameID", component.Request("GameID", True)))
                HTML.Send(component.insHidden("Page", component.Request("Page", True)))
                HTML.Send(component.makeLabel("Sport Name"))
                HTML.Send("<select name=""SportID"" class=""Dropdown"">")
                For Each rsList In FoundBoards.Tables(0).Rows
                    If component.openBoolean(rsList("MenSport")) = True Then
                        If strSportID = component.openNull(rsList("SportID")) Then
                            HTML.Send("<option value=""" & component.openNull(rsList("SportID")) & """ selected=""selected"">" & component.LangText("Men's") & " " & component.openNull(rsList("SportName")) & "</option>")
                        Else
                            HTML.Send("<option value=""" & component.openNull(rsList("SportID")) & """>" & component.LangText("Men's") & " " & component.openNull(rsList("SportName")) & "</option>")
                        End If
                    Else
                        If strSportID = component.openNull(rsList("SportID")) Then
                            HTML.Send("<option value=""" & component.openNull(rsList("SportID")) & """ selected=""selected"">" & component.LangText("Women's") & " " & component.openNull(rsList("SportName")) & "</option>")
                        Else
                            HTML.Send("<option value=""" & component.openNull(rsList("SportID")) & """>" & component.LangText("Women's") & " " & component.openNull(rsList("SportName")) & "</option>")
                        End If
                    End If
                Next
                HTML.Send("</select><br/>")
                HTML.Send(component.makeLabel("Score"))
                HTML.Send(component.LangText("Home") & " " &
                component.insTextbox("HomeScore", "50", "4", strHomeScore) & " " & _
                component.LangText("Opponent") & " " & _
                component.insTextbox("OpponentScore", "50", "4", strOpponentScore) & "<br/>")

                HTML.Send(component.makeLabel("Highlights"))
                HTML.Send(component.insTextarea("Highlights", "200", "60", strHighlights) & "<br/>")
                HTML.Send(component.makeLabel("Date / Time"))
                ' Date and time are separate text boxes. Only PlayDate is reformatted on save;
                ' PlayTime is written as typed.
                HTML.Send(component.insTextbox("PlayDate", "90", "10", strPlayDate) & " " & component.insTextbox("PlayTime", "90", "10", strPlayTime) & "<br/>")
                HTML.Send(component.makeLabel("Opponent Name"))
                HTML.Send(component.insTextbox("Opponent", "200", "50", strOpponent) & "<br/>")
                HTML.Send(component.makeLabel("Location"))
                HTML.Send(component.insTextbox("Location", "200", "50", strLocation) & "<br/>")

                'Adds the Conference checkbox if the Sports Conference option is Enabled
                If component.Setup(GetModuleID, "SportsConference") <> "" Then
                    ' The label text comes from the ConferenceName setting, while the test above
                    ' uses SportsConference; both are read from this module's setup.
                    HTML.Send(component.makeLabel(component.Setup(GetModuleID, "ConferenceName") & " " & component.LangText("Game"), False, False))
                    HTML.Send(component.insCheckbox("Conference", "True", strConference, "", "") & "<br/>")
                End If

                HTML.Send(component.FieldsetButtons("javascript:Verify()"))
                HTML.Send(component.endFieldset)
            End If

            FoundBoards.Dispose()
            ADM_Sports_Game_Modify = HTML.HTMLsource
        End If
    End Function
#End Region

#Region "User"
    Public Function USR_Sports_Main() As String
        ' Public weekly schedule. It reads every game of the portal in PlayDate order and shows
        ' those dated from today through seven days ahead, each with its sport's gender-prefixed
        ' name and a * for conference games. Games whose sport row is missing are skipped. The
        ' table header is drawn whenever the portal has any game, even if none falls in the
        ' window.
        Dim count As Integer
        Dim HTML As New StringBlock
        count = 0
        Dim TempCheck As Long = 0
        Dim rsList As DataRow
        Dim FetchBoards, FetchCheck As DataSet
        Dim strHold As String
        ' Starts at today; a row whose PlayDate is not a valid date keeps the value from the
        ' previous row, or today for the first row.
        Dim dtPlayDate As Date = Today.Date

        FetchBoards = New DataSet
        FetchBoards = control.ExecuteSQL(1, "SELECT * FROM SportsGames WHERE PortalID='" & component.intPortalID & "' ORDER BY PlayDate")
        If FetchBoards.Tables(0).Rows.Count > 0 Then
            HTML.Send("<table width=""98%"" border=""0"" align=""center"">")
            HTML.Send("<tr>")
            HTML.Send("<td><table width=""96%"" align=""center"" class=""Table"">")
            HTML.Send("<tr class=""TableTitle"">")
            HTML.Send("<td colspan=""5"" align=""center""><b>" & component.LangText("This Weeks Game Schedule") & "</b></td>")
            HTML.Send("</tr><tr class=""TableHeader"">")
            HTML.Send("<td><b>" & component.LangText("Sport Name") & "</b></td>")
            HTML.Send("<td><b>" & component.LangText("Opponent") & "</b></td>")
            HTML.Send("<td><b>" & component.LangText("Location") & "</b></td>")
            HTML.Send("<td><b>" & component.LangText("Date") & "</b></td>")
            HTML.Send("<td><b>" & component.LangText("Time") & "</b></td>")
            HTML.Send("</tr>")

            FetchCheck = New DataSet
            For Each rsList In FetchBoards.Tables(0).Rows
                ' One Sports query per game, scoped to the portal; its first row supplies the
                ' sport name and MenSport for this game.
                FetchCheck = control.ExecuteSQL(1, "SELECT * FROM Sports WHERE SportID='" & component.openNull(rsList("SportID"), True) & "' AND PortalID='" & component.intPortalID & "'")
                If FetchCheck.Tables(0).Rows.Count > 0 Then
                    'Determine if this game date is within the next 7 days
                    If IsDate(component.openNull(rsList("PlayDate"))) Then
                        dtPlayDate = component.openNull(rsList("PlayDate"))
                    End If
                    ' The window covers eight calendar days inclusive: adding n to the OLE
                    ' Automation day number moves n days, so if today is Monday it matches Monday
                    ' through the following Monday. Each test compares with a midnight date for
                    ' equality.
                    If dtPlayDate = Today.Date Or dtPlayDate = Date.FromOADate(Today.ToOADate + 1) Or dtPlayDate = Date.FromOADate(Today.ToOADate + 2) Or dtPlayDate = Date.FromOADate(Today.ToOADate + 3) Or dtPlayDate = Date.FromOADate(Today.ToOADate + 4) Or dtPlayDate = Date.FromOADate(Today.ToOADate + 5) Or dtPlayDate = Date.FromOADate(Today.ToOADate + 6) Or dtPlayDate = Date.FromOADate(Today.ToOADate + 7) Then
                        ' count only advances for games that are shown, so the alternating row
                        ' classes follow the visible rows.
                        count += 1

                        'offsetrows routine
                        If component.OffSetRows(count) = True Then
                            HTML.Send("<tr class=""TableBody1"">")
                        Else
                            HTML.Send("<tr class=""TableHeader"">")
                        End If

                        'sport team
                        If component.openBoolean(rsList("Conference")) = True Then
                            If component.openBoolean(FetchCheck.Tables(0).Rows(0)("MenSport")) = True Then
                                HTML.Send("<td>" & "Mens " & component.openNull(FetchCheck.Tables(0).Rows(0)("SportName")) & " *</td>")
                            Else
                                HTML.Send("<td>" & "Womens " & component.openNull(FetchCheck.Tables(0).Rows(0)("SportName")) & " *</td>")
                            End If
                        Else
                            If component.openBoolean(FetchCheck.Tables(0).Rows(0)("MenSport")) = True Then
                                HTML.Send("<td>" & "Mens " & component.openNull(FetchCheck.Tables(0).Rows(0)("SportName")) & "</td>")
                            Else
                                HTML.Send("<td>" & "Womens " & component.openNull(FetchCheck.Tables(0).Rows(0)("SportName")) & "</td>")
                            End If
                        End If

                        'Opponent
                        HTML.Send("<td>" & component.openNull(rsList("Opponent")) & "</td>")

                        'Location
                        HTML.Send("<td>" & component.openNull(rsList("Location")) & "</td>")

                        'Date
                        HTML.Send("<td>" & component.openNull(rsList("PlayDate")) & "</td>")

                        'Time
                        HTML.Send("<td>" & component.openNull(rsList("PlayTime")) & "</td>")

                        HTML.Send("</tr>")
                    End If
                End If
                ' The per-game sport result is disposed each pass, whether or not the game was
                ' shown.
                FetchCheck.Dispose()
            Next
            HTML.Send("</table>")
            HTML.Send("</tr><tr>")
            HTML.Send("<td><table width=""96%"" align=""center""><tr><td>")
            ' The legend appears only when the SportsConference setting is non-empty, and its text
            ' is that setting's value.
            If component.Setup(GetModuleID, "SportsConference") <> "" Then
                HTML.Send("<b>" & component.Setup(GetModuleID, "SportsConference") & " " & component.LangText("Games Denoted with") & " *</b>")
            End If
            HTML.Send("</td>")
            ' Links to the extended schedule, which USR_Sports_Schedule renders without the
            ' seven-day limit.
            HTML.Send("<td align=""right"">" & component.insHref("sportsman.aspx?DoAction=Schedule", "Extended Game Schedule") & "</td></tr></table></td>")
            HTML.Send("</tr></table><br/>")
        End If

        FetchBoards.Dispose()
        USR_Sports_Main = HTML.HTMLsource

    End Function

    Public Function USR_Sports_Highlights() As String
        ' Shows the stored Highlights of the game named by GameID exactly as saved, followed by a
        ' Go Back link that uses browser history. An unknown GameID yields only the link. The
        ' results table of USR_Sports_Sports links here by GameID.
        Dim strHighlights As String
        Dim HTML As New StringBlock
        Dim FetchBoards As New DataSet
        FetchBoards = control.ExecuteSQL(1, "SELECT * FROM SportsGames WHERE GameID='" & component.FixWord(component.Request("GameID", True)) & "' AND PortalID='" & component.intPortalID & "'")
        If FetchBoards.Tables(0).Rows.Count > 0 Then
            HTML.Send(component.openNull(FetchBoards.Tables(0).Rows(0)("Highlights")))
        End If
        FetchBoards.Dispose()
        HTML.Send("<p align=""center"">" & component.insHref("javascript:history.back(1)", "Go Back") & "</p>")

        USR_Sports_Highlights = HTML.HTMLsource

    End Function

    Public Function USR_Sports_Schedule() As String
        ' Extended schedule: every portal game dated today or later, in PlayDate order, in a
        ' five-column table. The sport is looked up for each game, and games without a sport row
        ' are left out.
        Dim OpponentSportName, OpponentConference As String
        Dim HTML As New StringBlock
        Dim count, RowsChecked, TempCheck As Integer
        count = 0
        OpponentSportName = ""
        OpponentConference = ""
        Dim ActiveDate As Date = Today.Date

        Dim FetchBoards As New DataSet
        Dim FetchCheck As DataSet
        ' All of the portal's games are loaded; the date filter is applied row by row below, not
        ' in SQL.
        FetchBoards = control.ExecuteSQL(1, "SELECT * FROM SportsGames WHERE PortalID='" & component.intPortalID & "' ORDER BY PlayDate")

        If FetchBoards.Tables(0).Rows.Count > 0 Then
            HTML.Send(component.startTable(GetModuleID))
            'Drawing the title bar
            HTML.Send(component.drawTitleBar("Extended Game Schedule", "5", "", True))

            'Drawing the columns' headings
            HTML.Send(component.startRow(0))
            HTML.Send(component.drawColumn(1, 0, "Sport Name", True))
            HTML.Send(component.drawColumn(2, 0, "Opponent", True))
            HTML.Send(component.drawColumn(3, 0, "Location", True))
            HTML.Send(component.drawColumn(4, 0, "Date", True))
            HTML.Send(component.drawColumn(5, 0, "Time", True))
            HTML.Send(component.endRow)

            Dim rsList As DataRow
            FetchCheck = New DataSet
            For Each rsList In FetchBoards.Tables(0).Rows
                ' A non-date PlayDate leaves ActiveDate at the previous row's value, or today for
                ' the first row, so such a row is shown or hidden like the row before it.
                If IsDate(component.openNull(rsList("PlayDate"))) Then
                    ActiveDate = component.openNull(rsList("PlayDate"))
                End If
                ' Date.Today is midnight, so every game dated today qualifies.
                If ActiveDate >= Date.Today Then
                    ' The sport lookup and its disposal happen only for games that pass the date
                    ' test.
                    FetchCheck = control.ExecuteSQL(1, "SELECT * FROM Sports WHERE SportID='" & component.openNull(rsList("SportID"), True) & "' AND PortalID='" & component.intPortalID & "'")
                    If FetchCheck.Tables(0).Rows.Count > 0 Then
                        'Adds 1 to the row count for the table format
                        count += 1

                        If component.openBoolean(FetchCheck.Tables(0).Rows(0)("MenSport")) = True Then
                            OpponentSportName = component.LangText("Mens")
                        Else
                            OpponentSportName = component.LangText("Womens")
                        End If
                        ' The * marker goes at the end of the sport cell, matching the legend
                        ' printed after the table.
                        If component.openBoolean(rsList("Conference")) = True Then
                            OpponentConference = "*"
                        Else
                            OpponentConference = ""
                        End If

                        'Starting this rows display
                        HTML.Send(component.startRow(0))

                        'Drawing the Sport Team Name
                        HTML.Send(component.drawColumn(1, count, OpponentSportName & " " & component.openNull(FetchCheck.Tables(0).Rows(0)("SportName")) & " " & OpponentConference, False))

                        'Drawing the opponent
                        HTML.Send(component.drawColumn(2, count, component.openNull(rsList("Opponent")), False))

                        'Drawing the location
                        HTML.Send(component.drawColumn(3, count, component.openNull(rsList("Location")), False))

                        'Drawing the date
                        HTML.Send(component.drawColumn(4, count, component.openNull(rsList("PlayDate")), False))

                        'Drawing the time
                        HTML.Send(component.drawColumn(5, count, component.openNull(rsList("PlayTime")), False))

                        'Ending the row
                        HTML.Send(component.endRow)

                    End If
                    FetchCheck.Dispose()
                End If
            Next

            HTML.Send(component.endTable)
            ' The legend depends on the same SportsConference setting as the weekly schedule and
            ' the team page.
            If component.Setup(GetModuleID, "SportsConference") <> "" Then
                HTML.Send("<p align=""center""><b>" & component.Setup(GetModuleID, "SportsConference") & " " & component.LangText("Games Denoted with") & " *</b></p>")
            End If
        End If

        FetchBoards.Dispose()
        USR_Sports_Schedule = HTML.HTMLsource

    End Function

    Public Function USR_Sports_Sports() As String
        ' Team page for one sport selected by SportID: team photo, players of the week, season
        ' outlook and recap, roster, full schedule, and a results table with overall and
        ' conference records. Without a SportID only an error message is returned. Each section
        ' runs its own query and is skipped when that query finds no rows.
        Dim HTML As New StringBlock
        ' Win, loss and tie counters for all past games and, separately, for past conference
        ' games; they are filled in the results loop and printed in the footer row.
        Dim WinCount, LossCount, TieCount, ConfWin, ConfLoss, ConfTie As Long
        WinCount = 0
        LossCount = 0
        TieCount = 0
        ConfWin = 0
        ConfLoss = 0
        ConfTie = 0
        If component.Request("SportID", True) <> "" Then


            Dim FetchBoards As New DataSet
            Dim FetchAD As New DataSet
            ' The first query only supplies the team photo through Upload_SQL_Select; the sport's
            ' text fields are read by a second query further down.
            FetchBoards = control.ExecuteSQL(1, "SELECT SP.*," & component.Upload_SQL_Select("SP.SportID", GetModuleID, "1", "FileName") & " FROM Sports AS SP WHERE SP.SportID='" & component.FixWord(component.Request("SportID", True)) & "' AND SP.PortalID='" & component.intPortalID & "'")
            If FetchBoards.Tables(0).Rows.Count > 0 Then
                If component.openNull(FetchBoards.Tables(0).Rows(0)("FileName")) <> "" Then
                    HTML.Send("<p align=""center"">" & component.insImage(component.GetDirValue("ImageDir") & component.openNull(FetchBoards.Tables(0).Rows(0)("FileName")), "Team Photo", "") & "</p>")
                    HTML.Send("<br/>")
                End If


                Dim rsList As DataRow
                'Extract all the players of the week
                FetchAD = control.ExecuteSQL(1, "SELECT * FROM SportsPlayers WHERE PlayerOfTheWeek='1' AND SportID='" & component.FixWord(component.Request("SportID", True)) & "' AND PortalID='" & component.intPortalID & "'")
                If FetchAD.Tables(0).Rows.Count > 0 Then
                    HTML.Send("<p align=""center""><b>" & component.LangText("Players of the Week") & "</b><br/>")
                    'Draw this player
                    For Each rsList In FetchAD.Tables(0).Rows
                        HTML.Send(component.openNull(rsList("FullName")) & "<br/>")
                    Next
                    HTML.Send("</p>")
                End If
                FetchAD.Dispose()
            End If

            FetchBoards.Dispose()

            'Pulls the Sport Outlook from Database
            FetchBoards = control.ExecuteSQL(1, "SELECT * FROM Sports WHERE SportID='" & component.FixWord(component.Request("SportID", True)) & "' AND PortalID='" & component.intPortalID & "'")
            If FetchBoards.Tables(0).Rows.Count > 0 Then
                ' Each text section appears only when its column is non-empty; stored line feeds
                ' become <br/> so the line breaks survive in HTML.
                If component.openNull(FetchBoards.Tables(0).Rows(0)("SeasonOutlook")) <> "" Then
                    HTML.Send("<A name=""#Outlook"">")
                    HTML.Send(component.drawHeading(component.openNull(FetchBoards.Tables(0).Rows(0)("TeamYear")) & " " & component.LangText("Season Outlook"), False))
                    HTML.Send("<br/>")
                    HTML.Send(Replace(component.openNull(FetchBoards.Tables(0).Rows(0)("SeasonOutlook")), vbLf, "<br/>"))
                    HTML.Send("<br/>")
                End If
                'Pulls the Sport's Season Recap from database
                If component.openNull(FetchBoards.Tables(0).Rows(0)("Recap")) <> "" Then
                    HTML.Send("<A name=""#Recap"">")
                    ' The recap heading takes a translated Mens or Womens prefix, then the sport
                    ' name and team year.
                    If component.openBoolean(FetchBoards.Tables(0).Rows(0)("MenSport")) Then
                        HTML.Send(component.drawHeading(component.LangText("Recap: Mens") & " " & component.openNull(FetchBoards.Tables(0).Rows(0)("SportName")) & " " & component.openNull(FetchBoards.Tables(0).Rows(0)("TeamYear")), False))
                    Else
                        HTML.Send(component.drawHeading(component.LangText("Recap: Womens") & " " & component.openNull(FetchBoards.Tables(0).Rows(0)("SportName")) & " " & component.openNull(FetchBoards.Tables(0).Rows(0)("TeamYear")), False))
                    End If
                    HTML.Send("<br/>")
                    HTML.Send(Replace(component.openNull(FetchBoards.Tables(0).Rows(0)("Recap")), vbLf, "<br/>"))
                    HTML.Send("<br/>")
                End If

                'Pulls the sport's Current Players Listing
                FetchAD = control.ExecuteSQL(1, "SELECT * FROM SportsPlayers WHERE SportID='" & component.FixWord(component.Request("SportID", True)) & "' AND PortalID='" & component.intPortalID & "' ORDER BY PlayerNumber")
                If FetchAD.Tables(0).Rows.Count > 0 Then
                    HTML.Send("<br/><table width=""100%"" align=""center"" class=""Table"">")
                    HTML.Send("<tr class=""TableHeader"">")
                    HTML.Send("<td width=""30"" align=""center""><b>#</b></td>")
                    HTML.Send("<td><b>" & component.LangText("Name") & "</b></td>")
                    HTML.Send("<td width=""50""><b>" & component.LangText("Year") & "</b></td>")
                    HTML.Send("<td width=""50""><b>" & component.LangText("Height") & "</b></td>")
                    HTML.Send("<td><b>" & component.LangText("Position") & "</b></td>")
                    HTML.Send("<td><b>" & component.LangText("High School") & "</b></td>")
                    HTML.Send("</tr>")
                    Dim rsList As DataRow
                    For Each rsList In FetchAD.Tables(0).Rows
                        HTML.Send("<tr class=""TableBody1"">")
                        HTML.Send("<td width=""30"" align=""center"" valign=""top"">" & component.openNull(rsList("PlayerNumber")) & "</td>")
                        ' Player-of-the-week rows add an italic note after the linked name;
                        ' otherwise the cell is the same.
                        If component.openBoolean(rsList("PlayerOfTheWeek")) = True Then
                            HTML.Send("<td valign=""top"">" & component.insHref("sportsman.aspx?DoAction=Players&SportID=" & clsEncoding.UrlEncode(component.Request("SportID", True)) & "#" & component.openNull(rsList("FullName")), component.openNull(rsList("FullName")), "", False) & " - <i>" & component.LangText("Player of the Week") & "</i></td>")
                        Else
                            HTML.Send("<td valign=""top"">" & component.insHref("sportsman.aspx?DoAction=Players&SportID=" & clsEncoding.UrlEncode(component.Request("SportID", True)) & "#" & component.openNull(rsList("FullName")), component.openNull(rsList("FullName")), "", False) & "</td>")
                        End If
                        HTML.Send("<td width=""50"" valign=""top"">" & component.openNull(rsList("PlayerYear")) & "</td>")
                        HTML.Send("<td width=""50"" valign=""top"">" & component.openNull(rsList("PlayerHeight")) & "</td>")
                        HTML.Send("<td valign=""top"">" & component.openNull(rsList("PlayerPosition")) & "</td>")
                        HTML.Send("<td valign=""top"">" & component.openNull(rsList("HighSchool")) & "</td>")
                        HTML.Send("</tr>")
                    Next
                    HTML.Send("</table><br/>")
                End If
                FetchAD.Dispose()
            End If
            FetchBoards.Dispose()


            'Pull the sport's schedule from Database
            FetchBoards = control.ExecuteSQL(1, "SELECT * FROM SportsGames WHERE SportID='" & component.FixWord(component.Request("SportID", True)) & "' AND PortalID='" & component.intPortalID & "' ORDER BY PlayDate, PlayTime")
            If FetchBoards.Tables(0).Rows.Count > 0 Then
                HTML.Send("<table width=""100%"" align=""center"" class=""Table"">")
                HTML.Send("<tr class=""TableTitle"">")
                HTML.Send("<td colspan=""4"" align=""center""><b>" & component.LangText("Game Schedule") & "</b></td>")
                HTML.Send("</tr><tr class=""TableHeader"">")
                HTML.Send("<td width=""70""><b>" & component.LangText("Date") & "</b></td>")
                HTML.Send("<td><b>" & component.LangText("Opponent") & "</b></td>")
                HTML.Send("<td><b>" & component.LangText("Location") & "</b></td>")
                HTML.Send("<td width=""50""><b>" & component.LangText("Time") & "</b></td>")
                HTML.Send("</tr>")

                Dim rsList As DataRow
                For Each rsList In FetchBoards.Tables(0).Rows
                    HTML.Send("<tr class=""TableBody1"">")
                    HTML.Send("<td width=""70"">" & component.openNull(rsList("PlayDate")) & "</td>")
                    If component.openBoolean(rsList("Conference")) = True Then
                        HTML.Send("<td>" & component.openNull(rsList("Opponent")) & " *</td>")
                    Else
                        HTML.Send("<td>" & component.openNull(rsList("Opponent")) & "</td>")
                    End If
                    HTML.Send("<td>" & component.openNull(rsList("Location")) & "</td>")
                    HTML.Send("<td width=""50"">" & component.openNull(rsList("PlayTime")) & "</td>")
                    HTML.Send("</tr>")
                Next
                HTML.Send("</table>")
            End If

            FetchBoards.Dispose()

            ' Pulls the Team's record from Database
            FetchBoards = control.ExecuteSQL(1, "SELECT * FROM Sports WHERE SportID='" & component.FixWord(component.Request("SportID", True)) & "' AND PortalID='" & component.intPortalID & "' ORDER BY SportName")
            If FetchBoards.Tables(0).Rows.Count > 0 Then
                HTML.Send("<br/>")

                If component.Setup(GetModuleID, "SportsConference") <> "" Then
                    HTML.Send("<center><b>" & component.Setup(GetModuleID, "SportsConference") & " " & component.LangText("Games Denoted with") & " *</b></center><br/>")
                End If

                HTML.Send("<table width=""100%"" align=""center"" class=""Table"">")

                HTML.Send("<tr class=""TableTitle"">")
                HTML.Send("<td colspan=""3"" align=""center""><b>" & component.LangText("Game Results") & "</b></td>")
                HTML.Send("</tr><tr class=""TableHeader"">")
                HTML.Send("<td><b>" & component.LangText("Opponent") & "</b></td>")
                HTML.Send("<td width=""120""><b>" & component.LangText("Win / Loss") & "</b></td>")
                HTML.Send("<td width=""70""><b>" & component.LangText("Score") & "</b></td>")
                HTML.Send("</tr>")

                'Draws entry if there are stats posted
                FetchAD = control.ExecuteSQL(1, "SELECT * FROM SportsGames WHERE SportID='" & component.FixWord(component.Request("SportID", True)) & "' AND PortalID='" & component.intPortalID & "' ORDER BY PlayDate, PlayTime")
                Dim rsList As DataRow
                For Each rsList In FetchAD.Tables(0).Rows
                    ' CDate and CInt need a date and numeric scores in each row and raise an
                    ' exception otherwise.
                    If CDate(component.openNull(rsList("PlayDate"))) < Date.Today Then
                        ' Example: 3 to 1 is a win, 2 to 2 a tie and 1 to 4 a loss. Conference
                        ' games are then counted a second time in the Conf totals below.
                        If CInt(component.openNull(rsList("HomeScore"))) > CInt(component.openNull(rsList("OpponentScore"))) Then
                            WinCount += 1
                        ElseIf CInt(component.openNull(rsList("HomeScore"))) = CInt(component.openNull(rsList("OpponentScore"))) Then
                            TieCount += 1
                        Else
                            LossCount += 1
                        End If
                        If component.openBoolean(rsList("Conference")) Then
                            If CInt(component.openNull(rsList("HomeScore"))) > CInt(component.openNull(rsList("OpponentScore"))) Then
                                ConfWin += 1
                            ElseIf CInt(component.openNull(rsList("HomeScore"))) = CInt(component.openNull(rsList("OpponentScore"))) Then
                                ConfTie += 1
                            Else
                                ConfLoss += 1
                            End If
                        End If

                        'Drawing the resulting scores!
                        HTML.Send("<tr class=""TableBody1"">")
                        If component.openBoolean(rsList("Conference")) Then
                            ' The opponent links to the highlights page by GameID only when
                            ' highlights text is stored; conference games keep their * either way.
                            If component.openNull(rsList("Highlights")) <> "" Then
                                HTML.Send("<td>" & component.insHref("sportsman.aspx?DoAction=Highlights&GameID=" & component.openNull(rsList("GameID")), component.openNull(rsList("Opponent")), "", False) & " *</td>")
                            Else
                                HTML.Send("<td>" & component.openNull(rsList("Opponent")) & " *</td>")
                            End If
                        Else
                            If component.openNull(rsList("Highlights")) <> "" Then
                                HTML.Send("<td>" & component.insHref("sportsman.aspx?DoAction=Highlights&GameID=" & component.openNull(rsList("GameID")), component.openNull(rsList("Opponent")), "", False) & "</td>")
                            Else
                                HTML.Send("<td>" & component.openNull(rsList("Opponent")) & "</td>")
                            End If
                        End If

                        ' The result column repeats the score comparison used for the tallies, so
                        ' a row's label always agrees with the counters.
                        If CInt(component.openNull(rsList("HomeScore"))) > CInt(component.openNull(rsList("OpponentScore"))) Then
                            HTML.Send("<td width=""120"">" & component.LangText("Won") & "</td>")
                        ElseIf CInt(component.openNull(rsList("HomeScore"))) = CInt(component.openNull(rsList("OpponentScore"))) Then
                            HTML.Send("<td width=""120"">" & component.LangText("Tie") & "</td>")
                        Else
                            HTML.Send("<td width=""120"">" & component.LangText("Loss") & "</td>")
                        End If

                        ' The score is shown home first, for example 3 - 1.
                        HTML.Send("<td width=""70"">" & CInt(component.openNull(rsList("HomeScore"))) & " - " & CInt(component.openNull(rsList("OpponentScore"))) & "</td>")
                        HTML.Send("</tr>")
                    End If

                Next

                FetchAD.Dispose()
                Dim GameOverall, ConfOverall As String

                HTML.Send("<tr class=""TableHeader"">")
                ' Footer example: 5 wins and 2 losses with no ties prints 5-2 Overall, and with 1
                ' tie it prints 5-2-1. The conference total follows the same rule.
                HTML.Send("<td align=""left""><b>" & WinCount & "-" & LossCount)
                If TieCount > 0 Then
                    HTML.Send("-" & TieCount)
                End If
                HTML.Send(" Overall</b></td>")

                HTML.Send("<td colspan=""2"" align=""right""><b>" & ConfWin & "-" & ConfLoss)
                If ConfTie > 0 Then
                    HTML.Send("-" & ConfTie)
                End If
                HTML.Send(" " & component.LangText("Conference Overall") & "</b></td></tr>")
                HTML.Send("</table><br/>")

            End If

            FetchBoards.Dispose()

        Else
            ' Reached only when no SportID is supplied; an id that matches nothing instead
            ' produces empty sections.
            HTML.Send("<p class=""errorMsg"">" & component.LangText("You must select a specific men's or women's sport.") & "</p>")
        End If

        USR_Sports_Sports = HTML.HTMLsource
    End Function


    Public Function USR_Sports_Players() As String
        ' Player bio page for the SportID request value, in PlayerNumber order. Each row shows a
        ' photo (an empty cell when there is none), an anchor named after the full name, class
        ' year, height, position, home town, high school, a player-of-the-week note and the stored
        ' bio.
        Dim HTML As New StringBlock
        Dim FetchBoards As New DataSet
        FetchBoards = control.ExecuteSQL(1, "SELECT SP.*," & component.Upload_SQL_Select("SP.AthleteID", GetModuleID, "1", "FileName") & " FROM SportsPlayers AS SP WHERE SP.SportID='" & component.FixWord(component.Request("SportID", True)) & "' AND SP.PortalID='" & component.intPortalID & "' ORDER BY SP.PlayerNumber")
        If FetchBoards.Tables(0).Rows.Count > 0 Then
            HTML.Send("<table width=""98%"" border=""0"" align=""center"">")

            Dim rsList As DataRow
            For Each rsList In FetchBoards.Tables(0).Rows
                HTML.Send("<tr>")
                ' A player without an uploaded file still gets an empty cell, so the text column
                ' stays aligned.
                If component.openNull(rsList("FileName")) <> "" Then
                    HTML.Send("<td valign=""top"">" & component.insImage(component.GetDirValue("ImageDir") & component.openNull(rsList("FileName")), "Player Photo", "") & "</td>")
                Else
                    HTML.Send("<td></td>")
                End If
                ' The anchor name is the raw FullName, the same text that the roster links in
                ' USR_Sports_Sports use as their fragment, so the two must stay in step.
                HTML.Send("<td width=""100%"" valign=""top""><A name=""" & component.openNull(rsList("FullName")) & """></a><b>" & component.openNull(rsList("FullName")) & " #" & component.openNull(rsList("PlayerNumber")) & "</b><br/>")
                ' Year codes FR, SO and JR map to their translated names; any other value is shown
                ' as Senior.
                If component.openNull(rsList("PlayerYear")) = "SO" Then
                    HTML.Send("<b>" & component.LangText("Sophomore") & ", ")
                ElseIf component.openNull(rsList("PlayerYear")) = "JR" Then
                    HTML.Send("<b>" & component.LangText("Junior") & ", ")
                ElseIf component.openNull(rsList("PlayerYear")) = "FR" Then
                    HTML.Send("<b>" & component.LangText("Freshman") & ", ")
                Else
                    HTML.Send("<b>" & component.LangText("Senior") & ", ")
                End If
                HTML.Send(component.openNull(rsList("PlayerHeight")) & ", " & component.openNull(rsList("PlayerPosition")) & "</b><br/>")
                HTML.Send("<b>" & component.openNull(rsList("HomeTown")) & "</b><br/>")
                HTML.Send("<b>" & component.openNull(rsList("HighSchool")) & "</b><br/><br/>")
                ' Uses openBoolean here, while the team page's players-of-the-week query matches
                ' the text '1'.
                If component.openBoolean(rsList("PlayerOfTheWeek")) = True Then
                    HTML.Send("<b><i>" & component.LangText("Player of the Week") & "</i></b><br/>")
                End If

                ' The bio is written as stored, with no line-feed conversion, unlike the outlook
                ' and recap sections.
                HTML.Send(component.openNull(rsList("Bios")) & "</td>")
                HTML.Send("</tr>")
            Next
            HTML.Send("</table>")
            HTML.Send("<br/>")
        End If

        FetchBoards.Dispose()
        USR_Sports_Players = HTML.HTMLsource
    End Function
#End Region

#Region "Controls"

    Public Function USR_Main_Top() As String
        ' Sport picker: a dropdown of the portal's sports ordered by MenSport, then by name.
        ' Choosing a sport navigates to the Sports action with its id, and the option matching the
        ' SportID request value is preselected. Nothing is drawn when the portal has no sports.
        Dim HTML As New StringBlock
        Dim FetchBoards As New DataSet
        FetchBoards = control.ExecuteSQL(1, "SELECT * FROM Sports WHERE PortalID='" & component.intPortalID & "' ORDER BY MenSport, SportName")
        If FetchBoards.Tables(0).Rows.Count > 0 Then
            HTML.Send(component.startForm("sportsman.aspx?DoAction=Sports", "Sports", "post"))
            ' The onchange handler navigates by itself, using the selected value as sportid, so
            ' the wrapping form is never submitted to pick a sport.
            HTML.Send("<p align=""center""><select name=""SportID"" onchange=""document.location='sportsman.aspx?DoAction=Sports&sportid='+this.value"" class=""Dropdown"">")
            ' The placeholder option carries 0 as its value, so choosing it navigates with sportid
            ' 0.
            HTML.Send("<option value=""0"">------ " & component.LangText("Select a Sport") & " ------</option>")

            Dim rsList As DataRow
            For Each rsList In FetchBoards.Tables(0).Rows
                ' Compares the SportID converted with CStr to the request value as a string;
                ' exactly one option can match when the ids are distinct.
                If CStr(rsList("SportID")) = component.Request("SportID", True) Then
                    HTML.Send("<OPTION selected value=""" & component.openNull(rsList("SportID")) & """>-- " & component.LangText(CStr(IIf(component.openBoolean(rsList("MenSport")), "Men's ", "Women's ")) & "~~" & component.openNull(rsList("SportName")) & "~~") & "</option>")
                Else
                    HTML.Send("<option value=""" & component.openNull(rsList("SportID")) & """>-- " & component.LangText(CStr(IIf(component.openBoolean(rsList("MenSport")), "Men's ", "Women's ")) & "~~" & component.openNull(rsList("SportName")) & "~~") & "</option>")
                End If
            Next
            HTML.Send("</select></p>")
            HTML.Send(component.endForm)
        End If

        FetchBoards.Dispose()
        USR_Main_Top = HTML.HTMLsource
    End Function
#End Region
End Class
