' Builds the HTML for a games module from the Games table: an admin list and edit form, an admin
' save action, a public game list and a page that embeds one game movie. Each rendering method
' collects its markup in a StringBlock, mostly through helpers on the shared clsFunctions
' instance, and returns the block's HTMLsource. Rows come from control.ExecuteSQL as a DataSet,
' which is disposed once read. Admin links and the edit form carry GameID and PortalID in the
' query string to the EditGame and SaveGame actions of admgames.aspx. The public list links to
' games.aspx with a GameID, and USR_Games_Play matches that ID against a fixed set of values.
Imports Microsoft.VisualBasic
Public Class clsGames
    ''' <summary>
    ''' Only used to run the SELECT statements through ExecuteSQL; each instance of the class gets
    ''' its own.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper for table and form markup, request values, settings and language text, and for
    ''' the record update on save.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Passed to startTable and Setup, so both calls use the same module value; changing it changes
    ''' which table layout and which GamesImagesEnable setting this class picks up.
    ''' </summary>
    Const GetModuleID As Long = 47


    '*** Start Admin Code ***
    Public Function ADM_Games_Manage() As String
        ' Returns an admin table of all games sorted by name, with each row linked to its edit
        ' page.
        Dim strHTML As String
        Dim strLink As String = ""
        Dim intCount As Integer = 0
        Dim dsGames As New System.Data.DataSet
        Dim sb As New StringBlock

        ' Every column is fetched, but only GameID, GameName and Description are read below.
        dsGames = control.ExecuteSQL(1, "SELECT * FROM Games ORDER BY GameName")
        ' With no rows, no table markup is sent at all, so the method returns whatever an unused
        ' StringBlock gives rather than an empty table with a title bar.
        If dsGames.Tables(0).Rows.Count > 0 Then
            ' Row 0 is the header row; data rows pass the running count, starting at 1, to
            ' startRow and drawColumn.
            sb.Send(component.startTable(GetModuleID))
            sb.Send(component.drawTitleBar("Manage Games", "2", "", True))
            sb.Send(component.startRow(0))
            sb.Send(component.drawColumn(1, 0, "Game Name", True))
            sb.Send(component.drawColumn(2, 0, "Description", True))
            sb.Send(component.endRow)

            Dim i As System.Data.DataRow
            For Each i In dsGames.Tables(0).Rows
                intCount = intCount + 1
                ' The edit link is built only when intPortalID is 0. For any other portal strLink
                ' keeps its initial empty value for every row. For example, with portal 0 and
                ' GameID 7 the link is
                ' /cwadmin/admgames.aspx?DoAction=EditGame&GameID=7&PortalID=0.
                If component.intPortalID = 0 Then
                    strLink = "/cwadmin/admgames.aspx?DoAction=EditGame&GameID=" & component.openNull(i.Item("GameID")) & "&PortalID=" & component.intPortalID
                End If
                sb.Send(component.startRow(intCount))
                ' Both columns get the same link, so clicking either the name or the description
                ' opens the edit form.
                sb.Send(component.drawColumn(1, intCount, component.openNull(i.Item("GameName")), False, , , strLink, , , , True))
                sb.Send(component.drawColumn(2, intCount, component.openNull(i.Item("Description")), False, , , strLink, , , , True))
                sb.Send(component.endRow)
            Next

            sb.Send(component.endTable)
        End If
        ' The DataSet is released before the HTML is assembled, since nothing below reads it.
        dsGames.Dispose()
        dsGames = Nothing
        strHTML = sb.HTMLsource
        ADM_Games_Manage = strHTML
    End Function

    Public Function ADM_Games_Modify() As String
        ' Returns the edit form for the game named by the GameID request value, or a blank form
        ' when no row matches.
        Dim strHTML As String
        Dim dsGames As New System.Data.DataSet
        Dim sb As New StringBlock
        Dim strGameName As String = ""
        Dim strDescription As String = ""

        ' The requested ID goes through FixWord and into a quoted WHERE clause. If nothing
        ' matches, both fields stay empty and the form opens blank.
        dsGames = control.ExecuteSQL(1, "SELECT * FROM Games WHERE GameID='" & component.FixWord(component.Request("GameID", True)) & "'")
        If dsGames.Tables(0).Rows.Count > 0 Then
            strGameName = component.openNull(dsGames.Tables(0).Rows(0).Item("GameName"))
            strDescription = component.openNull(dsGames.Tables(0).Rows(0).Item("Description"))
        End If
        dsGames.Dispose()

        ' The two calls name the fields GameName and Description for the frmGames form, marked
        ' START and END, so the pair brackets the whole field list.
        sb.Send(component.Verify_Form("frmGames", "GameName", "Game Name", "String", "START"))
        sb.Send(component.Verify_Form("frmGames", "Description", "Description", "String", "END"))

        ' The form posts to the SaveGame action and carries the current PortalID, which leads to
        ' the save routine below.
        sb.Send(component.startForm("/cwadmin/admgames.aspx?DoAction=SaveGame&PortalID=" & component.intPortalID, "frmGames"))
        ' The requested GameID is carried in a hidden field so the save can tell which record it
        ' is meant for. This holds even when the form opened blank.
        sb.Send(component.insHidden("GameID", component.Request("GameID", True)))

        sb.Send("<table align=""center"" class=""Table"">")
        sb.Send("<tr class=""TableTitle"">")
        sb.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Modify Game") & "</b></td>")
        sb.Send("</tr><tr class=""TableBody1"">")
        sb.Send("<td width=""100""><b>" & component.LangText("Game Name") & "</b></td>")
        sb.Send("<td>" & component.insTextbox("GameName", "250", "255", strGameName) & "</td>")
        sb.Send("</tr><tr class=""TableBody1"">")
        sb.Send("<td width=""100""><b>" & component.LangText("Description") & "</b></td>")
        sb.Send("<td>" & component.insTextarea("Description", "250", "60", strDescription) & "</td>")
        sb.Send("</tr><tr class=""TableBody1"">")
        sb.Send("<td colspan=""2"" align=""center"">")
        ' Cancel only steps back in browser history and sends no request.
        sb.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " ")
        ' Save calls the page's Verify() script rather than submitting the form directly.
        sb.Send(component.InsButton("Save", "javascript:Verify()"))
        sb.Send("</td>")
        sb.Send("</tr></table>")

        sb.Send(component.endForm)
        strHTML = sb.HTMLsource
        ADM_Games_Modify = strHTML
    End Function

    Public Sub ADM_Save_Game()
        ' Passes UpdateRecord the posted field names, the Games table, the key column and the
        ' requested GameID, plus a GameID entry built from GetIdentity(). The field list must
        ' match the GameName and Description inputs on the edit form.
        component.UpdateRecord("GameName,Description", "Games", "GameID", component.Request("GameID", True), "", "GameID|$$|" & GetIdentity())
    End Sub
    '*** End Admin Code ***

    Public Function USR_Games_Main() As String
        ' Returns the public list of games sorted by name. Each name links to the play page, and
        ' an image column is added when the module setting allows it.
        Dim strHTML As String
        Dim strLink As String = ""
        Dim intCount As Integer = 0
        Dim dsGames As New System.Data.DataSet
        Dim sb As New StringBlock

        ' The image setting is read once before the loop, so all rows follow the same choice.
        Dim strDisplayImages As String = component.Setup(GetModuleID, "GamesImagesEnable")

        ' Unlike the admin list, there is no row-count check, so the table start and end are
        ' always sent, even when the table is empty.
        dsGames = control.ExecuteSQL(1, "SELECT * FROM Games ORDER BY GameName")

        sb.Send(component.startTable(GetModuleID))

        Dim i As System.Data.DataRow
        For Each i In dsGames.Tables(0).Rows
            intCount = intCount + 1
            ' This GameID is the value USR_Games_Play later compares against its fixed IDs. A game
            ' whose ID is not among them gets a page with only the back link.
            strLink = "games.aspx?GameID=" & component.openNull(i.Item("GameID"))
            ' Every data row passes 0 to startRow, while the columns still get the running count.
            sb.Send(component.startRow(0))
            ' Only the exact text Yes turns the image column on; any other value, including an
            ' empty one, leaves it out and the name column comes first.
            If strDisplayImages = "Yes" Then
                ' The image path joins the ImageDir value, a games/ folder and the row's
                ' ImageFile. For example, an ImageDir of /images/ and an ImageFile of pong.gif
                ' give /images/games/pong.gif. The game name is passed to insImage along with the
                ' path, and the image is wrapped in the same link as the name.
                sb.Send(component.drawColumn(1, intCount, component.insHref(strLink, component.insImage(component.GetDirValue("ImageDir", True) & "games/" & component.openNull(i.Item("ImageFile")), component.openNull(i.Item("GameName")))), False))
            End If
            sb.Send(component.drawColumn(2, intCount, component.insHref(strLink, component.openNull(i.Item("GameName"))), False))
            sb.Send(component.drawColumn(3, intCount, component.openNull(i.Item("Description")), False))
            sb.Send(component.endRow)
        Next

        sb.Send(component.endTable)
        dsGames.Dispose()
        dsGames = Nothing
        strHTML = sb.HTMLsource
        USR_Games_Main = strHTML
    End Function

    ''' <summary>
    ''' Returns a centered block that embeds the movie for the requested game, followed by a link
    ''' back to the game list.
    ''' </summary>
    Public Function USR_Games_Play() As String
        Dim strHTML As String
        Dim sb As New StringBlock
        Dim strGameID As String

        sb.Send("<p align=""center"">")
        strGameID = component.Request("GameID", True)
        ' The match is on the exact request text, so a value such as 06 or one with spaces matches
        ' no branch. IDs 6 to 18 each map to a hard-coded file under /games/, and any other value
        ' produces no embedded movie.
        If strGameID = "6" Then
            ' Each branch sends an OBJECT element with PARAM children and a nested EMBED element
            ' carrying the same movie. The movie path, ID and size must be changed in both places
            ' to stay in step.
            sb.Send("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,0,0"" ID=conejo width=500 height=""400"">")
            sb.Send("<PARAM name=""movie"" value=""/games/conejo.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            sb.Send("<PARAM name=""bgcolor"" value=""#FFFFFF"">")
            sb.Send("<EMBED src=""/games/conejo.swf"" quality=""high"" bgcolor=""#FFFFFF""  width=500 height=""400"" swLiveConnect=true NAME=conejo TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash""></EMBED>")
            sb.Send("</OBJECT>")
        ElseIf strGameID = "7" Then
            sb.Send("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,0,0"" ID=dattack width=500 height=""400"">")
            sb.Send("<PARAM name=""movie"" value=""/games/dattack.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            sb.Send("<PARAM name=""bgcolor"" value=""#FFFFFF"">")
            sb.Send("<EMBED src=""/games/dattack.swf"" quality=""high"" bgcolor=""#FFFFFF""  width=500 height=""400"" swLiveConnect=true NAME=dattack TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash""></EMBED>")
            sb.Send("</OBJECT>")
        ElseIf strGameID = "8" Then
            sb.Send("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,0,0"" ID=detroiter width=500 height=""400"">")
            sb.Send("<PARAM name=""movie"" value=""/games/detroiter.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            sb.Send("<PARAM name=""bgcolor"" value=""#FFFFFF"">")
            sb.Send("<EMBED src=""/games/detroiter.swf"" quality=""high"" bgcolor=""#FFFFFF""  width=500 height=""400"" swLiveConnect=true NAME=detroiter TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash""></EMBED>")
            sb.Send("</OBJECT>")
        ElseIf strGameID = "9" Then
            sb.Send("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,0,0"" ID=jackpot width=500 height=""400"">")
            sb.Send("<PARAM name=""movie"" value=""/games/jackpot.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            ' Here the OBJECT's bgcolor param is #000000 while the EMBED attribute below is
            ' #FFFFFF, so the background depends on which of the two elements the browser uses.
            sb.Send("<PARAM name=""bgcolor"" VALUE=#000000>")
            sb.Send("<EMBED src=""/games/jackpot.swf"" quality=""high"" bgcolor=""#FFFFFF""  width=500 height=""400"" swLiveConnect=true NAME=jackpot TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash""></EMBED>")
            sb.Send("</OBJECT>")
        ElseIf strGameID = "10" Then
            sb.Send("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,0,0"" ID=jewels width=500 height=""400"">")
            sb.Send("<PARAM name=""movie"" value=""/games/jewels.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            sb.Send("<PARAM name=""bgcolor"" value=""#FFFFFF"">")
            sb.Send("<EMBED src=""/games/jewels.swf"" quality=""high"" bgcolor=""#FFFFFF""  width=500 height=""400"" swLiveConnect=true NAME=jewels TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash""></EMBED>")
            sb.Send("</OBJECT>")
        ElseIf strGameID = "11" Then
            ' This game differs from the others: 452 by 312 instead of 500 by 400, a version 6
            ' codebase, and a different plugin page. Its embed element is closed by a separate
            ' tag.
            sb.Send("<object classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=6,0,0,0"" width=""452"" height=""312"" id=""memory"" align="""">")
            sb.Send("<param name=""movie"" value=""/games/memory.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            sb.Send("<param name=""bgcolor"" value=#ffff99>")
            sb.Send("<embed src=""/games/memory.swf"" quality=""high"" bgcolor=#ffff99  width=""452"" height=""312"" name=""memory"" align="""" type=""application/x-shockwave-flash"" pluginspage=""http://www.macromedia.com/go/getflashplayer"">")
            sb.Send("</embed>")
            sb.Send("</object>")
        ElseIf strGameID = "12" Then
            sb.Send("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,0,0"" ID=pacman width=500 height=""400"">")
            sb.Send("<PARAM name=""movie"" value=""/games/pacman.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            ' As with ID 9, the OBJECT's param uses #000000 while the EMBED attribute uses
            ' #FFFFFF.
            sb.Send("<PARAM name=""bgcolor"" VALUE=#000000>")
            sb.Send("<EMBED src=""/games/pacman.swf"" quality=""high"" bgcolor=""#FFFFFF""  width=500 height=""400"" swLiveConnect=true NAME=pacman TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash""></EMBED>")
            sb.Send("</OBJECT>")
        ElseIf strGameID = "13" Then
            sb.Send("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,0,0"" ID=spuzzle width=500 height=""400"">")
            sb.Send("<PARAM name=""movie"" value=""/games/spuzzle.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            sb.Send("<PARAM name=""bgcolor"" value=""#FFFFFF"">")
            sb.Send("<EMBED src=""/games/spuzzle.swf"" quality=""high"" bgcolor=""#FFFFFF""  width=500 height=""400"" swLiveConnect=true NAME=spuzzle TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash""></EMBED>")
            sb.Send("</OBJECT>")
        ElseIf strGameID = "14" Then
            sb.Send("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,0,0"" ID=pong width=500 height=""400"">")
            sb.Send("<PARAM name=""movie"" value=""/games/pong.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            sb.Send("<PARAM name=""bgcolor"" value=""#FFFFFF"">")
            sb.Send("<EMBED src=""/games/pong.swf"" quality=""high"" bgcolor=""#FFFFFF""  width=500 height=""400"" swLiveConnect=true NAME=pong TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash""></EMBED>")
            sb.Send("</OBJECT>")
        ElseIf strGameID = "15" Then
            sb.Send("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,0,0"" ID=rcube width=500 height=""400"">")
            sb.Send("<PARAM name=""movie"" value=""/games/rcube.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            sb.Send("<PARAM name=""bgcolor"" value=""#FFFFFF"">")
            sb.Send("<EMBED src=""/games/rcube.swf"" quality=""high"" bgcolor=""#FFFFFF""  width=500 height=""400"" swLiveConnect=true NAME=rcube TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash""></EMBED>")
            sb.Send("</OBJECT>")
        ElseIf strGameID = "16" Then
            sb.Send("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,0,0"" ID=tetris width=500 height=""400"">")
            sb.Send("<PARAM name=""movie"" value=""/games/tetris.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            sb.Send("<PARAM name=""bgcolor"" value=""#FFFFFF"">")
            sb.Send("<EMBED src=""/games/tetris.swf"" quality=""high"" bgcolor=""#FFFFFF""  width=500 height=""400"" swLiveConnect=true NAME=tetris TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash""></EMBED>")
            sb.Send("</OBJECT>")
        ElseIf strGameID = "17" Then
            sb.Send("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,0,0"" ID=wsearches width=500 height=""400"">")
            sb.Send("<PARAM name=""movie"" value=""/games/wsearches.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            sb.Send("<PARAM name=""bgcolor"" value=""#FFFFFF"">")
            sb.Send("<EMBED src=""/games/wsearches.swf"" quality=""high"" bgcolor=""#FFFFFF""  width=500 height=""400"" swLiveConnect=true NAME=wsearches TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash""></EMBED>")
            sb.Send("</OBJECT>")
        ElseIf strGameID = "18" Then
            sb.Send("<OBJECT classid=""clsid:D27CDB6E-AE6D-11cf-96B8-444553540000"" codebase=""http://download.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=5,0,0,0"" ID=tdrally width=500 height=""400"">")
            sb.Send("<PARAM name=""movie"" value=""/games/tdrally.swf"">")
            sb.Send("<PARAM name=""quality"" value=""high"">")
            sb.Send("<PARAM name=""bgcolor"" value=""#FFFFFF"">")
            sb.Send("<EMBED src=""/games/tdrally.swf"" quality=""high"" bgcolor=""#FFFFFF""  width=500 height=""400"" swLiveConnect=true NAME=tdrally TYPE=""application/x-shockwave-flash"" PLUGINSPAGE=""http://www.macromedia.com/shockwave/download/index.cgi?P1_Prod_Version=ShockwaveFlash""></EMBED>")
            sb.Send("</OBJECT>")
        End If

        ' The back link is always added, whether or not a game matched.
        sb.Send("<br/><br/>")
        sb.Send(component.insHref("games.aspx", "Go Back", , True))
        sb.Send("</p>")
        strHTML = sb.HTMLsource
        USR_Games_Play = strHTML
    End Function

End Class
