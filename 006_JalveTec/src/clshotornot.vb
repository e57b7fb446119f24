Imports System.Web

Public Class clsHotOrNot
#Region "Declarations"
    Dim control As New clsDBOpen
    Dim component As New clsFunctions
    ''' <summary>
    ''' Module ID of this feature. It tags rating activities, the pictures members upload here, the
    ''' rating checks and image loading, and it is the ID checked alongside upload module 63
    ''' throughout.
    ''' </summary>
    Private Const GetModuleID As Long = 40

#End Region

#Region "Admin Procedures"
    ''' <summary>
    ''' Builds three ranking tables (overall, female, male) into one HTML string. Each table draws
    ''' its header only when its query returns rows. The error paragraph at the end is shown only
    ''' when all three queries come back empty.
    ''' </summary>
    Public Function ADM_Hot_Manage() As String
        Dim TABLE As New StringBlock
        Dim intRecordCounter As Integer = 0
        Dim dblAvg As Double = 0
        Dim blnNoRecords As Boolean = False

        Dim DS As New DataSet
        ' Joins Profiles, Uploads and Members on UserID and keeps approved, non-temporary uploads
        ' of module 63. When Setup(60, "PortalProfiles") returns "Yes" the PortalID filter is left
        ' out, so profiles from every portal are ranked. Results are ordered by vote count, then
        ' by points.
        DS = control.ExecuteSQL(1, "SELECT TOP 10 UL.UserRates,UL.TotalRates,M.Username,M.FirstName,M.LastName,M.City,M.State FROM Profiles AS P,Uploads AS UL,Members AS M WHERE M.UserID=UL.UserID AND P.UserID=UL.UserID" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND P.PortalID='" & component.intPortalID & "'") & " AND UL.isTemp='0' AND UL.Approved='1' AND UL.ModuleID='63' ORDER BY TotalRates DESC,UserRates DESC")
        If DS.Tables(0).Rows.Count = 0 Then
            ' Set only here. The female and male branches below either keep this value or clear
            ' it.
            blnNoRecords = True
        Else
            blnNoRecords = False
            TABLE.Send(component.startTable(GetModuleID))
            TABLE.Send(component.drawTitleBar("Top 10 User Ratings - Overall", "6", "", True, "", True))
            TABLE.Send(component.startRow(0, "", ""))
            TABLE.Send(component.drawColumn(1, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(2, 0, "Full Name", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(3, 0, "City/State", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(4, 0, "Total", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(5, 0, "User", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(6, 0, "Adverage", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.endRow)

            For Each DR As DataRow In DS.Tables(0).Rows
                ' Rows whose points or vote count is zero are skipped, which also keeps the
                ' division below away from zero. A table can therefore show its header with no
                ' data rows.
                If Val(component.openNull(DR.Item("UserRates"), False)) > 0 And Val(component.openNull(DR.Item("TotalRates"), False)) > 0 Then
                    ' Not reset between tables. The female and male rows keep counting on from the
                    ' overall table, and this value is the row index passed to drawColumn.
                    intRecordCounter += 1
                    ' Points divided by votes, times 10. Votes run from 1 to 10, so this gives 10
                    ' to 100. For example, 35 points over 5 votes is 7 * 10 = 70, shown as "70%".
                    dblAvg = Val(Val(component.openNull(DR.Item("UserRates"), False)) / Val(component.openNull(DR.Item("TotalRates"), False)) * 10)
                    TABLE.Send(component.startRow(intRecordCounter, "", ""))
                    TABLE.Send(component.drawColumn(1, intRecordCounter, component.openNull(DR.Item("Username"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(2, intRecordCounter, component.openNull(DR.Item("FirstName"), False) & " " & component.openNull(DR.Item("LastName"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(3, intRecordCounter, component.openNull(DR.Item("City"), False) & "/" & component.openNull(DR.Item("State"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(4, intRecordCounter, component.openNull(DR.Item("TotalRates"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(5, intRecordCounter, component.openNull(DR.Item("UserRates"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(6, intRecordCounter, dblAvg & "%", False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.endRow)
                End If
            Next
            TABLE.Send(component.endTable & "<br/>")
        End If
        DS.Dispose()

        ' Same query as the overall table with M.Male='0' added.
        DS = control.ExecuteSQL(1, "SELECT TOP 10 UL.UserRates,UL.TotalRates,M.Username,M.FirstName,M.LastName,M.City,M.State FROM Profiles AS P,Uploads AS UL,Members AS M WHERE M.UserID=UL.UserID AND M.Male='0' AND P.UserID=UL.UserID" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND P.PortalID='" & component.intPortalID & "'") & " AND UL.isTemp='0' AND UL.Approved='1' AND UL.ModuleID='63' ORDER BY TotalRates DESC,UserRates DESC")
        If DS.Tables(0).Rows.Count = 0 Then
            ' Leaves the flag as it was, so an empty result here neither raises nor clears the
            ' no-records message.
            If blnNoRecords Then blnNoRecords = True
        Else
            blnNoRecords = False
            TABLE.Send(component.startTable(GetModuleID))
            TABLE.Send(component.drawTitleBar("Top 10 User Ratings - Female", "6", "", True, "", True))
            TABLE.Send(component.startRow(0, "", ""))
            TABLE.Send(component.drawColumn(1, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(2, 0, "Full Name", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(3, 0, "City/State", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(4, 0, "Total", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(5, 0, "User", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(6, 0, "Adverage", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.endRow)
            For Each DR As DataRow In DS.Tables(0).Rows
                If Val(component.openNull(DR.Item("UserRates"), False)) > 0 And Val(component.openNull(DR.Item("TotalRates"), False)) > 0 Then
                    intRecordCounter += 1
                    dblAvg = Val(Val(component.openNull(DR.Item("UserRates"), False)) / Val(component.openNull(DR.Item("TotalRates"), False)) * 10)
                    TABLE.Send(component.startRow(0, "", ""))
                    TABLE.Send(component.drawColumn(1, intRecordCounter, component.openNull(DR.Item("Username"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(2, intRecordCounter, component.openNull(DR.Item("FirstName"), False) & " " & component.openNull(DR.Item("LastName"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(3, intRecordCounter, component.openNull(DR.Item("City"), False) & "/" & component.openNull(DR.Item("State"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(4, intRecordCounter, component.openNull(DR.Item("TotalRates"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(5, intRecordCounter, component.openNull(DR.Item("UserRates"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(6, intRecordCounter, dblAvg & "%", False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.endRow)
                End If
            Next
            TABLE.Send(component.endTable & "<br/>")
        End If
        DS.Dispose()

        ' Same query again with M.Male='1'.
        DS = control.ExecuteSQL(1, "SELECT TOP 10 UL.UserRates,UL.TotalRates,M.Username,M.FirstName,M.LastName,M.City,M.State FROM Profiles AS P,Uploads AS UL,Members AS M WHERE M.UserID=UL.UserID AND M.Male='1' AND P.UserID=UL.UserID" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND P.PortalID='" & component.intPortalID & "'") & " AND UL.isTemp='0' AND UL.Approved='1' AND UL.ModuleID='63' ORDER BY TotalRates DESC,UserRates DESC")
        If DS.Tables(0).Rows.Count = 0 Then
            If blnNoRecords Then blnNoRecords = True
        Else
            blnNoRecords = False
            TABLE.Send(component.startTable(GetModuleID))
            TABLE.Send(component.drawTitleBar("Top 10 User Ratings - Male", "6", "", True, "", True))
            TABLE.Send(component.startRow(0, "", ""))
            TABLE.Send(component.drawColumn(1, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(2, 0, "Full Name", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(3, 0, "City/State", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(4, 0, "Total", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(5, 0, "User", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.drawColumn(6, 0, "Adverage", True, "", 0, "", "", "", "", True, "", "", ""))
            TABLE.Send(component.endRow)
            For Each DR As DataRow In DS.Tables(0).Rows
                If Val(component.openNull(DR.Item("UserRates"), False)) > 0 And Val(component.openNull(DR.Item("TotalRates"), False)) > 0 Then
                    intRecordCounter += 1
                    dblAvg = Val(Val(component.openNull(DR.Item("UserRates"), False)) / Val(component.openNull(DR.Item("TotalRates"), False)) * 10)
                    TABLE.Send(component.startRow(0, "", ""))
                    TABLE.Send(component.drawColumn(1, intRecordCounter, component.openNull(DR.Item("Username"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(2, intRecordCounter, component.openNull(DR.Item("FirstName"), False) & " " & component.openNull(DR.Item("LastName"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(3, intRecordCounter, component.openNull(DR.Item("City"), False) & "/" & component.openNull(DR.Item("State"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(4, intRecordCounter, component.openNull(DR.Item("TotalRates"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(5, intRecordCounter, component.openNull(DR.Item("UserRates"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.drawColumn(6, intRecordCounter, dblAvg & "%", False, "", 0, "", "", "", "", True, "", "", ""))
                    TABLE.Send(component.endRow)
                End If
            Next
            ' The last table gets no trailing <br/>, unlike the two above it.
            TABLE.Send(component.endTable)
        End If
        DS.Dispose()

        ' True only when the first query had no rows and neither later query cleared the flag.
        If blnNoRecords = True Then
            TABLE.Send("<p class=""errorMsg"">" & component.LangText("No users have been rated.", True) & "</p>")
        End If

        ADM_Hot_Manage = TABLE.HTMLsource
        Exit Function
    End Function

    Public Sub ADM_Hot_Reset()
        ' Zeroes points and vote counts on every approved, non-temporary upload of both module
        ' IDs, whoever owns it.
        control.ExecuteSQL(0, "UPDATE Uploads SET UserRates='0',TotalRates='0' WHERE (ModuleID='63' OR ModuleID='40') AND Approved='1' AND isTemp='0'")
        ' Removes this module's RATING activity rows alongside the zeroed counts.
        control.ExecuteSQL(0, "DELETE FROM Activities WHERE ModuleID='" & GetModuleID & "' AND ActType='RATING'")
        Exit Sub
    End Sub
#End Region

#Region "User Procedures"
    ''' <summary>
    ''' Handles an incoming rating first, then loads the requested picture's average, then picks a
    ''' random unrated picture to show with ten rating links. The order matters: the average on the
    ''' left includes the vote just cast.
    ''' </summary>
    Public Function USR_Hot_Main() As String
        Dim TABLE As New StringBlock
        Dim strMain As String = ""

        Dim strPicture As String = ""
        Dim strUsername As String = ""
        Dim dblAvgRate As Double = 0
        Dim strUserID As String = ""
        Dim strUploadID As String = ""
        Dim strFileName As String = ""
        Dim strPhotoUsername As String = ""
        Dim strProfileOnly As String = ""
        Dim lngPictures As Long = 0
        Dim intRand As Integer = 0

        Dim strMessage As String = ""

        Dim DS As New DataSet

        ' A rating needs both an UploadID and DoAction=Rate. Without DoAction, an UploadID only
        ' fills the left-hand panel further down.
        If component.Request("UploadID", True) <> "" And component.Request("DoAction", True) = "Rate" Then
            ' When Check_Rating returns True for this module and upload, the vote is refused and
            ' the "already rated" message is shown instead.
            If Not component.Check_Rating(GetModuleID, component.Request("UploadID", True), "") Then
                DS = control.ExecuteSQL(1, "SELECT UserRates,TotalRates FROM Uploads WHERE UploadID='" & component.FixWord(component.Request("UploadID", True)) & "' AND (ModuleID='63' OR ModuleID='40') AND Approved='1' AND isTemp='0'")
                ' The vote counts only if the upload exists, is approved and not temporary under
                ' either module ID, and Rate is between 1 and 10. Val turns a missing or
                ' non-numeric Rate into 0, which fails this test.
                If DS.Tables(0).Rows.Count > 0 AndAlso Val(component.Request("Rate", True)) >= 1 AndAlso Val(component.Request("Rate", True)) <= 10 Then
                    ' Adds the chosen value to the points and one to the vote count in a single
                    ' UPDATE, so the two columns move together.
                    control.ExecuteSQL(0, "UPDATE Uploads SET UserRates=UserRates + " & Val(component.Request("Rate", True)) & ",TotalRates=TotalRates+1 WHERE UploadID='" & component.FixWord(component.Request("UploadID", True)) & "' AND (ModuleID='63' OR ModuleID='40') AND Approved='1' AND isTemp='0'")
                    ' Records the vote so the Check_Rating test above refuses a second one for
                    ' this upload.
                    component.Write_Rating(GetModuleID, component.Request("UploadID", True), "")

                    strMessage = component.LangText("[[Username]] has rated a picture in the hot or not", True) & vbCrLf
                    component.Activity_Write("RATEHOTORNOT", strMessage, GetModuleID, component.Request("UploadID", True), "", "")
                End If
                DS.Dispose()
            Else
                TABLE.Send("<p class=""errorMsg"">" & component.LangText("You have already rated this photo.", True) & "</p>")
            End If
        End If
        If component.Request("UploadID", True) <> "" Then
            ' Reloads the upload named in the request, whether just rated or skipped. It also
            ' requires this portal, so a picture from another portal leaves the left panel empty.
            DS = control.ExecuteSQL(1, "SELECT UL.UserRates,UL.TotalRates,UL.FileName,M.UserName FROM Uploads AS UL,Members AS M WHERE UL.UserID=M.UserID AND UL.UploadID='" & component.FixWord(component.Request("UploadID", True)) & "' AND UL.PortalID='" & component.intPortalID & "' AND (UL.ModuleID='63' OR UL.ModuleID='40') AND UL.isTemp='0' AND UL.Approved='1'")
            If DS.Tables(0).Rows.Count > 0 Then
                strPicture = component.openNull(DS.Tables(0).Rows(0).Item("FileName"), False)
                strUsername = component.openNull(DS.Tables(0).Rows(0).Item("Username"), False)

                ' Average as a percentage, rounded to one decimal place by FormatNumber and
                ' converted back by Val. For example, 23 points over 3 votes is 76.666..., which
                ' becomes 76.7.
                dblAvgRate = Val(FormatNumber(Val(Val(component.openNull(DS.Tables(0).Rows(0).Item("UserRates"), False)) / Val(component.openNull(DS.Tables(0).Rows(0).Item("TotalRates"), False)) * 10), 1))
            End If
            DS.Dispose()
        End If

        ' Show=Male or Show=Female narrows the candidate pictures by gender. Any other value,
        ' including none, leaves strProfileOnly empty and shows both.
        Select Case component.Request("Show", True)
            Case "Male"
                strProfileOnly = " AND M.Male='1'"
            Case "Female"
                strProfileOnly = " AND M.Male='0'"
        End Select

        ' Candidates are approved, non-temporary uploads in this portal. Module 63 uploads qualify
        ' only if their owner's profile has HotOrNot='1'; this module's own uploads qualify
        ' regardless. Uploads whose ID already appears in an Activities row for this visitor's IP
        ' and module are excluded, and UploadID is cast to text to compare with UniqueID.
        DS = control.ExecuteSQL(1, "SELECT UL.UploadID,UL.FileName,M.Username,M.UserID FROM Uploads AS UL,Members AS M WHERE Cast(UL.UploadID AS Varchar) NOT IN (SELECT UniqueID FROM Activities WHERE IPAddress='" & component.FixWord(component.GetUserIP) & "' AND ModuleID='" & GetModuleID & "') AND (UL.ModuleID='63' AND UL.UserID IN (SELECT UserID FROM Profiles WHERE HotOrNot='1' AND UserID=UL.UserID) OR UL.ModuleID='" & GetModuleID & "') AND UL.Approved='1' AND UL.isTemp='0' AND UL.UserID=M.UserID AND UL.PortalID='" & component.intPortalID & "'" & strProfileOnly)
        If DS.Tables(0).Rows.Count > 0 Then
            lngPictures = DS.Tables(0).Rows.Count
            ' Always true here, since the outer test already required at least one row.
            If lngPictures > 0 Then
                If lngPictures = 1 Then
                    intRand = 0
                Else
                    Randomize()
                    ' Rnd lies in [0,1), so lngPictures * Rnd() is below lngPictures and CInt
                    ' rounds it to a value from 0 to lngPictures. Subtracting 1 gives -1 to
                    ' lngPictures - 1. For example, with 4 pictures: Rnd 0.9 gives 3.6, then 4,
                    ' then index 3; Rnd 0.1 gives 0.4, then 0, then -1.
                    intRand = CInt(lngPictures * Rnd()) - 1
                End If
                ' Moves the -1 case to the first row, so the index always stays within the table.
                If intRand = -1 Then intRand = 0
                strUploadID = component.openNull(DS.Tables(0).Rows(intRand).Item("UploadID"), False)
                strFileName = component.openNull(DS.Tables(0).Rows(intRand).Item("FileName"), False)
                strPhotoUsername = component.openNull(DS.Tables(0).Rows(intRand).Item("Username"), False)
                strUserID = component.openNull(DS.Tables(0).Rows(intRand).Item("UserID"), False)
            End If
        End If
        DS.Dispose()

        ' An empty strUploadID means no candidate was found, and the "no photos" message is shown
        ' instead.
        If Not strUploadID = "" Then
            TABLE.Send("<p align=""center"">" & component.LangText("Not so Hot", True) & " ")
            For intCounter As Integer = 1 To 10
                ' Ten links, valued 1 to 10, post back to this page with DoAction=Rate. Each
                ' carries Show so the gender filter survives the round trip.
                TABLE.Send(component.insHref("hotornot.aspx?DoAction=Rate&Rate=" & intCounter & "&UploadID=" & clsEncoding.UrlEncode(strUploadID) & "&Show=" & clsEncoding.UrlEncode(component.Request("Show", True)), intCounter, "", False, "", "", "", "", "", True, "") & " . ")
            Next
            ' The skip link sends the UploadID without DoAction. The next request then shows this
            ' photo's current average on the left without counting a vote.
            TABLE.Send(component.LangText("HOT", True) & " >> " & component.insHref("hotornot.aspx?UploadID=" & clsEncoding.UrlEncode(strUploadID) & "&Show=" & clsEncoding.UrlEncode(component.Request("Show", True)), "Skip Photo", "", True, "", "", "", "", "", True, "") & "</p>")
            TABLE.Send("<table align=""center"" border=""0"" width=""460"" cellpadding=""0"" cellspacing=""0"">")
            TABLE.Send("<tr>")
            TABLE.Send("<td width=""110"" valign=""top"" align=""center"">" & IIf(Not strPicture = "", component.LoadImage(strPicture, 63, 1, False, "", "") & "<br/>" & strUsername & "<br/><br/>" & dblAvgRate & "%", "") & "</td>")
            ' The candidate photo is loaded under this module's ID and linked to its owner's
            ' profile by UserID.
            TABLE.Send("<td width=""350"" valign=""top"" align=""center"">" & component.LoadImage(strFileName, GetModuleID, 2, False, "", "") & "<br/><b>" & component.LangText("Username:", True) & "</b> " & component.insHref("userinfo.aspx?UserID=" & clsEncoding.UrlEncode(strUserID), strPhotoUsername, "", False, "", "", "", "", "", True, "") & "</td>")
            TABLE.Send("</tr>")
            TABLE.Send("</table>")

            ' The Report Listing button, as the business listing shows it; the script below gives it the photo's address.
            TABLE.Send("<p align=""center"">" & component.InsButton("Report Listing", "reportlist.aspx", "", "", "", "", "HotNotReport") & "</p>")
            TABLE.Send("<script type=""text/javascript"">")
            ' The whole ViewPicture address is URL-encoded as one value, so its own ampersand
            ' stays inside the URL parameter. UniqueID and ModuleID identify the upload on the
            ' report page.
            TABLE.Send("document.getElementById('HotNotReport').href='reportlist.aspx?URL=" & clsEncoding.UrlEncode("/hotornot.aspx?DoAction=ViewPicture&UploadID=" & strUploadID) & "&UniqueID=" & clsEncoding.UrlEncode(strUploadID) & "&ModuleID=" & GetModuleID & "';")
            TABLE.Send("</script>")
        Else
            TABLE.Send("<p class=""errorMsg"">" & component.LangText("Sorry, there currently are not any photos to rate.", True) & "</p>")
        End If

        USR_Hot_Main = TABLE.HTMLsource
        Exit Function
    End Function

    ''' <summary>
    ''' Looks up the upload's file name by UploadID alone and shows it from the ImageDir directory.
    ''' When no row matches, Error_Show(100) is sent instead.
    ''' </summary>
    Public Function USR_Hot_View_Picture() As String
        Dim TABLE As New StringBlock
        Dim DS As New DataSet
        DS = control.ExecuteSQL(1, "SELECT FileName FROM Uploads WHERE UploadID='" & component.FixWord(component.Request("UploadID", True)) & "'")
        If DS.Tables(0).Rows.Count = 0 Then
            TABLE.Send(component.Error_Show(100))
        Else
            TABLE.Send(component.insImage(component.GetDirValue("ImageDir", True) & component.openNull(DS.Tables(0).Rows(0).Item("FileName"), False), "Hot or Not Image", "", "", True, "", ""))
        End If
        DS.Dispose()
        USR_Hot_View_Picture = TABLE.HTMLsource
        Exit Function
    End Function

    ''' <summary>
    ''' Lists the current member's approved uploads under this module three to a row, each with a
    ''' delete link. It then appends the upload form that posts to upload.aspx.
    ''' </summary>
    Public Function USR_Hot_My_Pictures() As String
        Dim TABLE As New StringBlock
        Dim intRecordCounter As Integer = 0
        Dim DS As New DataSet


        ' Only this module's uploads are listed, not module 63 pictures. The session user ID is
        ' passed through FixWord like the other request-derived values.
        DS = control.ExecuteSQL(1, "SELECT UploadID,FileName,pType FROM Uploads WHERE ModuleID='" & GetModuleID & "' AND Approved='1' AND UserID='" & component.FixWord(component.Session_User_ID()) & "' AND PortalID='" & component.intPortalID & "'")
        If DS.Tables(0).Rows.Count > 0 Then
            TABLE.Send("<table width=""270"" border=""0"" align=""center"">")
            ' The loop variable is unused. intRecordCounter walks the rows, advancing up to three
            ' times per pass, and the Exit For at the end stops the loop once every row is drawn.
            For intCounter As Integer = 0 To DS.Tables(0).Rows.Count - 1
                TABLE.Send("<tr><td WIDTH=""33%"" align=""center"" valign=""Bottom"">" & component.LoadImage(component.openNull(DS.Tables(0).Rows(intRecordCounter).Item("FileName"), False), GetModuleID, 1, False, "", ""))
                TABLE.Send("<br/>")
                TABLE.Send("<br/>" & component.insHref("hotornot.aspx?DoAction=DeletePic&UploadID=" & component.openNull(DS.Tables(0).Rows(intRecordCounter).Item("UploadID"), False), "Delete", "", True, "", "", "", "", "", True, "") & "</td>")
                intRecordCounter = intRecordCounter + 1
                If DS.Tables(0).Rows.Count = intRecordCounter Then
                    TABLE.Send("<td>&nbsp;</td>")
                Else
                    TABLE.Send("<td WIDTH=""33%"" align=""center"" valign=""Bottom"">" & component.LoadImage(component.openNull(DS.Tables(0).Rows(intRecordCounter).Item("FileName"), False), GetModuleID, 1, False, "", ""))
                    TABLE.Send("<br/>")
                    TABLE.Send("<br/>" & component.insHref("hotornot.aspx?DoAction=DeletePic&UploadID=" & component.openNull(DS.Tables(0).Rows(intRecordCounter).Item("UploadID"), False), "Delete", "", True, "", "", "", "", "", True, "") & "</td>")
                    intRecordCounter = intRecordCounter + 1
                End If
                ' Closes the row with a filler cell when the pictures ran out on the second cell.
                ' Otherwise the third picture closes it.
                If DS.Tables(0).Rows.Count = intRecordCounter Then
                    TABLE.Send("<td>&nbsp;</td></tr>")
                Else
                    TABLE.Send("<td WIDTH=""33%"" align=""center"" valign=""Bottom"">" & component.LoadImage(component.openNull(DS.Tables(0).Rows(intRecordCounter).Item("FileName"), False), GetModuleID, 1, False, "", ""))
                    TABLE.Send("<br/>")
                    TABLE.Send("<br/>" & component.insHref("hotornot.aspx?DoAction=DeletePic&UploadID=" & component.openNull(DS.Tables(0).Rows(intRecordCounter).Item("UploadID"), False), "Delete", "", True, "", "", "", "", "", True, "") & "</td></tr>")
                    intRecordCounter = intRecordCounter + 1
                End If
                ' Stops once all rows are drawn. Without this, the loop would run again and index
                ' past the last row.
                If DS.Tables(0).Rows.Count = intRecordCounter Then Exit For
            Next
            TABLE.Send("</table>")
        End If
        DS.Dispose()

        ' Two Verify_Form calls, START naming the FileName field and END, bracket the client-side
        ' check for the frmUploadFile form.
        TABLE.Send(component.Verify_Form("frmUploadFile", "FileName", "Image", "Image", "START", "", "", "VerifyUpload", False, "1", False, True))
        TABLE.Send(component.Verify_Form("frmUploadFile", "", "", "", "END", "", "", "Verify_Upload", False, "1", False, True))
        TABLE.Send("<div id=""idUPhoto"">")
        ' The upload form posts to upload.aspx. The hidden fields name the target directory, the
        ' page to return to and this module's ID.
        TABLE.Send(component.startForm("upload.aspx?DoAction=UploadImage", "frmUploadFile", "post", True, "", ""))
        TABLE.Send(component.insHidden("UploadDirectory", "ImageDir", ""))
        TABLE.Send(component.insHidden("PageName", "hotornot.aspx", ""))
        TABLE.Send(component.insHidden("ModuleID", GetModuleID, ""))
        TABLE.Send("<p align=""center""><b>" & component.LangText("Upload a Photo", True) & "</b> ")
        TABLE.Send("<input type=""File"" name=""FileName"" size=""23"" maxlength=""60""> ")
        TABLE.Send(component.InsButton("Upload", "javascript:VerifyUpload()", "", "", "", "", ""))
        TABLE.Send("</p>")
        TABLE.Send(component.endForm)
        TABLE.Send("</div>")
        USR_Hot_My_Pictures = TABLE.HTMLsource
        Exit Function
    End Function
    ''' <summary>
    ''' What the My Pictures page's links and upload form ask for (upload.aspx hands the saved picture on
    ''' as FileName): UploadImage adds the picture to the member's hot or not pictures, DeletePic removes
    ''' one of them. The page shows My Pictures after it (pages.tsv).
    ''' </summary>
    Public Sub USR_Hot_Picture_Save()
        ' Demands a login for the HotNotUpload permission. The session check on the next line
        ' still guards both actions if no user ID is set.
        component.RequireLogin(component.Security("HotNotUpload"))
        If component.Session_User_ID() = "" Then Exit Sub
        ' An upload is saved only when CompareKeys accepts the HotNotUpload key. A delete has no
        ' such check.
        If component.Request("DoAction", True) = "UploadImage" And component.CompareKeys(component.Security("HotNotUpload"), True) Then
            component.Upload_Save_Record(GetModuleID, "", "ImageDir", "0")
        ElseIf component.Request("DoAction", True) = "DeletePic" Then
            ' Passes UploadID and the session user ID as paired column and value lists, so only a
            ' row owned by the current member matches.
            component.Upload_Delete_File("UploadID,UserID", component.Request("UploadID", True) & "," & component.Session_User_ID(), GetModuleID)
        End If
    End Sub

#End Region

End Class
