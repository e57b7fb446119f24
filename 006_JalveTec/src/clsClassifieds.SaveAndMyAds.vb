Partial Public Class clsClassifieds

#Region "Public Subroutines"

    ''' <summary>
    ''' Saves the posted ad as one or more rows and then attaches uploads, custom-field answers and
    ''' cart pricing to the first row. For a new ad it emails members whose alert settings include
    ''' the ad's category, then redirects. All values come from the current request through
    ''' component.Request, so this needs no arguments apart from whether an admin page called it.
    ''' </summary>
    Public Sub PUB_Classifieds_Save(ByVal fromAdmin As Boolean)
        Dim sCurrentID As String = ""
        Dim sEmailAddress As String
        Dim i As Integer
        Dim iFeatured As Long = 0

        Dim sKeywords As String = ""
        Dim xSql As String

        Dim NewID As String = ""
        Dim ContentData As String = ""
        Dim MessageBody As String = ""
        Dim objDB, objDB2 As DataSet
        Dim objData As DataRow

        ' This address is passed as both the second and the third argument of every alert email
        ' sent below.
        sEmailAddress = component.Setup(991, "AdminEmailAddress")

        objDB = New DataSet
        objDB = control.ExecuteSQL(1, "SELECT ManageKeys FROM Categories WHERE CatID='" & component.FixWord(component.Request("CatID", True)) & "'")
        If objDB.Tables(0).Rows.Count > 0 Then
            sKeywords = component.openNull(objDB.Tables(0).Rows(0).Item("ManageKeys"), False)
        End If
        objDB.Dispose()

        ' Admin saves skip the ownership check. A member saving an ad owned by someone else leaves
        ' here before anything is written, logged or redirected.
        If Not fromAdmin AndAlso component.Record_Owned_By_Other("ClassifiedsAds", "AdID", component.Request("AdID", True)) Then Exit Sub

        ' Any NewRec value other than exactly "Y" is treated as an edit of the posted AdID. The
        ' activity entry is written before the rows are saved.
        If component.Request("NewRec", True) <> "Y" Then
            sCurrentID = component.Request("AdID", True)
            MessageBody = component.LangText("Classified ad successfully edited", True) & vbCrLf
            component.Activity_Write("EDITCLASSAD", MessageBody, GetModuleID, sCurrentID, "", "")
        Else
            ' A new ad may already carry an AdID from the form. Only when that field is blank is a
            ' fresh identity generated.
            If component.Request("AdID", True) <> "" Then
                sCurrentID = component.Request("AdID", True)
            Else
                sCurrentID = GetIdentity()
            End If
            MessageBody = component.LangText("Classified ad successfully posted", True) & vbCrLf
            component.Activity_Write("ADDCLASSAD", MessageBody, GetModuleID, sCurrentID, "", "")
        End If

        ' Extra copies made by the quantity loop share LinkID = sCurrentID. This removes the
        ' unsold copies but keeps the first row, whose AdID equals sCurrentID, so the loop can
        ' recreate them. Rows whose SoldOut is not '0' are kept.
        control.ExecuteSQL(0, "DELETE FROM ClassifiedsAds WHERE SoldOut='0' AND LinkID='" & component.FixWord(sCurrentID) & "' AND AdID <> '" & component.FixWord(sCurrentID) & "'")
        ' Quantity passes through Val, so a blank or non-numeric value gives 0 and the loop writes
        ' no row. For example, Quantity "3" writes the first row under sCurrentID and two more
        ' rows under new IDs.
        For i = 1 To CInt(Val(component.Request("Quantity", True)))
            ' iFeatured is 1 on every pass, so each row is written with Approved = 1.
            iFeatured = 1
            ' IIf evaluates both branches, so GetIdentity runs on every pass, including the first,
            ' where its result is not used.
            NewID = IIf(i = 1, sCurrentID, GetIdentity())

            xSql = "PortalID,CatID,Title,Price"
            ' Field names are joined by |%|, then |$$|, then the values in the same order. The two
            ' lists must stay aligned. For example, with ClassifiedDeleteDays = 30, EndDate is now
            ' plus 30 days. A blank setting gives 0, so EndDate equals DatePosted.
            ContentData = "DatePosted|%|EndDate|%|Approved|%|Visits|%|Description|$$|" & component.Format_Date(CStr(Now), 2) & "|%|" & component.Format_Date(CStr(DateAdd("d", Val(component.Setup(GetModuleID, "ClassifiedDeleteDays")), Now)), 2) & "|%|" & iFeatured & "|%|0|%|" & component.Request("ClassifiedDescription", True)

            ' Each row gets LinkID = sCurrentID, with no buyer and SoldOut 0.
            ' USR_Classifieds_My_Ads relies on LinkID = AdID to list only the first row of each
            ' group.
            component.UpdateRecord(xSql, "ClassifiedsAds", "AdID", NewID, ContentData, "AdID|%|LinkID|%|SoldUserID|%|SoldOut|%|UserID|$$|" & NewID & "|%|" & sCurrentID & "|%||%|0|%|" & component.Session_User_ID)
        Next

        ' Uploads, custom-field answers and pricing are all keyed on sCurrentID, so only the first
        ' row carries them, not the extra copies.
        component.Upload_Save_Temp(GetModuleID, sCurrentID)

        component.Custom_Fields_Answers_Save(GetModuleID, sCurrentID, component.Session_User_ID)
        component.Pricing_Add_To_Cart(GetModuleID, sCurrentID)

        ' Alerts go out only for new ads. Edits send nothing.
        If component.Request("NewRec", True) = "Y" Then
            'Email the members who have set up an alert for this category about the new ad
            objDB2 = New DataSet
            ' These rows are the ones USR_Classifieds_Settings writes, with module and portal IDs
            ' wrapped in pipes. That lets LIKE '%|44|%' match the whole ID. One row comes back per
            ' subscribed member, joined to get the email address.
            objDB2 = control.ExecuteSQL(1, "SELECT S.ScriptText,M.EmailAddress FROM Scripts AS S,Members AS M WHERE S.UserID=M.UserID AND S.ScriptType='CLASSIFIED' AND S.ModuleIDs LIKE '%|44|%' AND S.PortalIDs LIKE '%|" & component.intPortalID & "|%'")
            If objDB2.Tables(0).Rows.Count > 0 Then

                ' The saved first row is read back, joined to Members for the poster's name. If
                ' that member row is missing, the query returns nothing and no alerts are sent.
                objDB = control.ExecuteSQL(1, "SELECT CA.*,M.Username FROM ClassifiedsAds AS CA,Members AS M WHERE CA.UserID=M.UserID AND CA.AdID='" & component.FixWord(sCurrentID) & "'")
                If objDB.Tables(0).Rows.Count > 0 Then
                    MessageBody = component.LangText("~~" & component.openNull(objDB.Tables(0).Rows(0).Item("Username"), False) & "~~ has posted a new ad.", True) & "<br/><br>"
                    MessageBody = MessageBody & component.LangText("Title:", True) & component.openNull(objDB.Tables(0).Rows(0).Item("Title"), False) & " <br/>"
                    MessageBody = MessageBody & component.LangText("Price:", True) & component.Format_Currency(component.openNull(objDB.Tables(0).Rows(0).Item("Price"), False)) & " <br/><br/>"
                    MessageBody = MessageBody & component.openNull(objDB.Tables(0).Rows(0).Item("Description"), False) & " <br/>"

                    ' The message body is built once and reused for every recipient.
                    For Each objData In objDB2.Tables(0).Rows
                        ' Only the tag for the ad's own CatID is checked. A member who ticked a
                        ' parent category gets no mail for an ad in a child category. A missing
                        ' tag gives Val("") = 0, so that member is skipped.
                        If Val(component.ParseXML("CAT" & component.Request("CatID", True), component.openNull(objData("ScriptText"), False))) = 1 Then
                            Me.component.Send_Email(component.openNull(objData("EmailAddress"), False), sEmailAddress, sEmailAddress, component.LangText("New classified posted on ~~" & component.GetSiteName & "~~", True), MessageBody, "")
                        End If
                    Next
                End If
                objDB.Dispose()

            End If
            objDB2.Dispose()
        End If

        ' Admin saves return to the admin ad list for this portal. Members land on the display
        ' page of the first row, with Posted=Y.
        If fromAdmin Then
            component.Redirect("/cwadmin/admclassifieds.aspx?DoAction=ManageAds&PortalID=" & component.intPortalID)
        Else
            component.Redirect("classifieds.aspx?DoAction=Display&AdID=" & clsEncoding.UrlEncode(sCurrentID) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&Posted=Y")
        End If
    End Sub

    ''' <summary>
    ''' Builds the member's dashboard: a rating summary, the ads they are selling and, when the
    ''' ClassifiedBuy setting is exactly "No", tables of items they sold and bought. It returns
    ''' HTML.
    ''' </summary>
    Public Function USR_Classifieds_My_Ads() As String
        Dim objDB As DataSet
        Dim objData As DataRow
        Dim ssSource As New StringBlock
        Dim iTotalPoints As Long = 0
        Dim iTotalVotes As Long = 0
        Dim sAverage As String = ""
        Dim i As Integer = 0

        ' Visitors without a session user name are sent to login, with a return address back to
        ' this page.
        If component.Session_User_Name = "" Then component.Redirect("login.aspx?comebackto=" & clsEncoding.UrlEncode("classifieds.aspx?DoAction=MyAds"))
        ' The Del buttons in the selling table post back here with DoAction=DeleteAd. Deletion
        ' therefore runs before the lists are queried, and the removed ad no longer appears.
        If component.Request("DoAction", True) = "DeleteAd" Then component.Module_Delete_Associated("ClassifiedsAds", "AdID,LinkID", component.Request("AdID", True), GetModuleID)

        objDB = New DataSet

        ssSource.Send("<table width=""95%"">")
        ssSource.Send("<tr>")
        ssSource.Send("<td><p>" & component.LangText("You can see the ads you are selling / sold or bought up to 30 days after the ad has ended then it is deleted from our database.", True) & "</p>")

        ' The average rating is the sum of Rating divided by the number of feedback rows for this
        ' user. For example, ratings 5, 4 and 3 give 12 / 3 = 4, shown through FormatNumber with
        ' regional defaults. A blank rating adds 0 but still counts as a vote.
        objDB = control.ExecuteSQL(1, "SELECT * FROM ClassifiedsFeedback WHERE ToUserID='" & component.Session_User_ID & "'")
        For Each objData In objDB.Tables(0).Rows
            iTotalPoints += Val(component.openNull(objData("Rating"), False))
            iTotalVotes += 1
        Next
        objDB.Dispose()

        ' With no feedback rows the average is not computed, which avoids dividing by zero.
        If iTotalVotes = 0 Then
            ssSource.Send("<p>" & component.LangText("You have not been rated yet", True) & "<br/>")
        Else
            sAverage = FormatNumber(iTotalPoints / iTotalVotes)
            ssSource.Send("<p>" & component.LangText("Your rating is a ~~" & sAverage & "~~", True) & "<br/>")
            ssSource.Send(component.insHref("classifieds.aspx?DoAction=Feedback&UserID=" & component.Session_User_ID & "&BackPage=FeedbackView", "View your feedback", "", True) & "</p>")
        End If

        ssSource.Send("</td></tr></table><br/>")

        ' LinkID = AdID keeps only the first row of each ad, so the extra copies from Quantity do
        ' not appear as separate entries.
        objDB = control.ExecuteSQL(1, "SELECT * FROM ClassifiedsAds WHERE UserID='" & component.Session_User_ID & "' AND SoldOut='0' AND LinkID=AdID ORDER BY Title")
        If objDB.Tables(0).Rows.Count = 0 Then
            ssSource.Send("<p class=""errorMsg"">" & component.LangText("You are currently not selling any ads.", True) & "</p>")
        Else
            ssSource.Send(component.startTable(GetModuleID))
            ssSource.Send(component.drawTitleBar("Items I'm Selling", "5", "", True))
            ssSource.Send(component.startRow())
            ssSource.Send(component.drawColumn(1, 0, "Title", True))
            ssSource.Send(component.drawColumn(2, 0, "Description", True))
            ssSource.Send(component.drawColumn(3, 0, "Price", True))
            ssSource.Send(component.drawColumn(4, 0, "Edit", True))
            ssSource.Send(component.drawColumn(5, 0, "Del", True))
            ssSource.Send(component.endRow)
            For Each objData In objDB.Tables(0).Rows
                ' i is the row index passed to drawColumn. The header row uses 0, and data rows
                ' start at 1.
                i = i + 1
                ssSource.Send(component.startRow())
                ssSource.Send(component.drawColumn(1, i, component.insHref("classifieds.aspx?DoAction=Display&AdID=" & component.openNull(objData("AdID"), False) & "&CatID=" & component.openNull(objData("CatID"), False), component.openNull(objData("Title"), False), "", False)))
                ' HTML is stripped from the description for this table.
                ssSource.Send(component.drawColumn(2, i, component.RemoveHTML(component.openNull(objData("Description"), False))))
                ssSource.Send(component.drawColumn(3, i, component.Format_Currency(component.openNull(objData("Price"), False))))
                ssSource.Send(component.drawColumn(4, i, component.InsButton("Edit", "classifieds.aspx?DoAction=Modify&AdID=" & component.openNull(objData("AdID"), False))))
                ssSource.Send(component.drawColumn(5, i, component.InsButton("Del", "classifieds.aspx?DoAction=DeleteAd&AdID=" & component.openNull(objData("AdID"), False))))
                ssSource.Send(component.endRow)
            Next
            ssSource.Send(component.endTable & "<br/>")
        End If
        objDB.Dispose()

        ' i is reset so the next table's rows count from 1 again.
        i = 0
        Dim objDB2 As DataSet
        ' The sold and bought tables appear only when the ClassifiedBuy setting is exactly "No".
        If component.Setup(GetModuleID, "ClassifiedBuy") = "No" Then
            objDB2 = New DataSet
            ' Sold rows include extra copies. The buyer's name comes from a subquery on
            ' SoldUserID.
            objDB = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=ClassifiedsAds.SoldUserID) AS SoldUsername FROM ClassifiedsAds WHERE UserID='" & component.Session_User_ID & "' AND SoldOut='1' ORDER BY SoldDate DESC")
            If objDB.Tables(0).Rows.Count = 0 Then
                ssSource.Send("<p class=""errorMsg"">" & component.LangText("You have not sold any items in the last ~~" & component.Setup(GetModuleID, "ClassifiedDeleteDays") & "~~ days.", True) & "</p>")
            Else
                ssSource.Send(component.startTable(GetModuleID))
                ssSource.Send(component.drawTitleBar("Items I Sold", "5", "", True))
                ssSource.Send(component.startRow())
                ssSource.Send(component.drawColumn(1, 0, "Title", True))
                ssSource.Send(component.drawColumn(2, 0, "Buyer", True))
                ssSource.Send(component.drawColumn(3, 0, "Price", True))
                ssSource.Send(component.drawColumn(4, 0, "Date Sold", True))
                ssSource.Send(component.drawColumn(5, 0, "Rate a User", True))
                ssSource.Send(component.endRow)
                For Each objData In objDB.Tables(0).Rows
                    i = i + 1
                    ssSource.Send(component.startRow())
                    ' The title links by LinkID, so a sold copy opens its first row's display
                    ' page.
                    ssSource.Send(component.drawColumn(1, i, component.insHref("classifieds.aspx?DoAction=Display&AdID=" & component.openNull(objData("LinkID"), False) & "&CatID=" & component.openNull(objData("CatID"), False), component.openNull(objData("Title"), False), "", False)))
                    ssSource.Send(component.drawColumn(2, i, component.insHref("userinfo.aspx?UserID=" & component.openNull(objData("SoldUserID"), False), component.openNull(objData("SoldUsername"), False), "", False)))
                    ssSource.Send(component.drawColumn(3, i, component.Format_Currency(component.openNull(objData("Price"), False))))
                    ssSource.Send(component.drawColumn(4, i, component.openNull(objData("SoldDate"), False)))
                    ' One query runs per sold row. Feedback with BORS = 'B' for this ad means the
                    ' seller has already rated the buyer; otherwise a Rate link with SB=B is
                    ' offered.
                    objDB2 = control.ExecuteSQL(1, "SELECT * FROM ClassifiedsFeedback WHERE AdID='" & component.openNull(objData("AdID"), True) & "' AND BORS='B'")
                    If objDB2.Tables(0).Rows.Count = 0 Then
                        ssSource.Send(component.drawColumn(5, i, component.insHref("classifieds.aspx?DoAction=Rate&ToUserID=" & component.openNull(objData("SoldUserID"), False) & "&SB=B&AdID=" & component.openNull(objData("AdID"), False), "Rate User", "", True)))
                    Else
                        ssSource.Send(component.drawColumn(5, i, component.LangText("Already Rated", True)))
                    End If
                    objDB2.Dispose()
                    ssSource.Send(component.endRow)
                Next
                ssSource.Send(component.endTable & "<br/>")
            End If
            objDB.Dispose()

            i = 0
            ' Bought rows are matched on SoldUserID alone, with no SoldOut filter. The seller's
            ' name comes from a subquery on UserID.
            objDB = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=ClassifiedsAds.UserID) AS Username FROM ClassifiedsAds WHERE SoldUserID='" & component.Session_User_ID & "' ORDER BY SoldDate DESC")
            If objDB.Tables(0).Rows.Count = 0 Then
                ssSource.Send("<p class=""errorMsg"">" & component.LangText("You have not bought any items in the last ~~" & component.Setup(GetModuleID, "ClassifiedDeleteDays") & "~~ days.", True) & "</p>")
            Else
                ssSource.Send(component.startTable(GetModuleID))
                ssSource.Send(component.drawTitleBar("Items I Bought", "5", "", True))
                ssSource.Send(component.startRow())
                ssSource.Send(component.drawColumn(1, 0, "Title", True))
                ssSource.Send(component.drawColumn(2, 0, "Seller", True))
                ssSource.Send(component.drawColumn(3, 0, "Price", True))
                ssSource.Send(component.drawColumn(4, 0, "Date Sold", True))
                ssSource.Send(component.drawColumn(5, 0, "Rate a User", True))
                ssSource.Send(component.endRow)
                For Each objData In objDB.Tables(0).Rows
                    i = i + 1
                    ssSource.Send(component.startRow())
                    ssSource.Send(component.drawColumn(1, i, component.insHref("classifieds.aspx?DoAction=Display&AdID=" & component.openNull(objData("AdID"), False) & "&CatID=" & component.openNull(objData("CatID"), False), component.openNull(objData("Title"), False), "", False)))
                    ssSource.Send(component.drawColumn(2, i, component.insHref("userinfo.aspx?UserID=" & component.openNull(objData("UserID"), False), component.openNull(objData("Username"), False), "", False)))
                    ssSource.Send(component.drawColumn(3, i, component.Format_Currency(component.openNull(objData("Price"), False))))
                    ssSource.Send(component.drawColumn(4, i, component.openNull(objData("SoldDate"), False)))
                    ' In the bought table the check is for BORS = 'S', and the Rate link carries
                    ' SB=S, targeting the seller in UserID.
                    objDB2 = control.ExecuteSQL(1, "SELECT * FROM ClassifiedsFeedback WHERE AdID='" & component.openNull(objData("AdID"), True) & "' AND BORS='S'")
                    If objDB2.Tables(0).Rows.Count = 0 Then
                        ssSource.Send(component.drawColumn(5, i, component.insHref("classifieds.aspx?DoAction=Rate&ToUserID=" & component.openNull(objData("UserID"), False) & "&SB=S&AdID=" & component.openNull(objData("AdID"), False), "Rate User", "", True)))
                    Else
                        ssSource.Send(component.drawColumn(5, i, component.LangText("Already Rated", True)))
                    End If
                    objDB2.Dispose()
                    ssSource.Send(component.endRow)
                Next
                ssSource.Send(component.endTable)
            End If
            objDB.Dispose()
        End If
        ' The whole page is returned as one HTML string from the accumulated StringBlock.
        USR_Classifieds_My_Ads = ssSource.HTMLsource
    End Function

#End Region

End Class
