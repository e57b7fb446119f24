Partial Public Class clsOodleClassifieds

#Region "Public Methods"


    ''' <summary>
    ''' Saves the posted ad as one main row plus Quantity minus one linked copies. It then stores
    ''' uploads, custom field answers and a cart entry under the main ID, mails subscribed members
    ''' when the ad is new, and redirects. fromAdmin only chooses where to redirect: the admin ad
    ''' list when True, otherwise the ad's display page with Posted=Y.
    ''' </summary>
    Public Sub PUB_Classifieds_Save(ByVal fromAdmin As Boolean)
        Dim LoopCounter As Integer
        Dim msg As String = ""
        Dim ClassifiedID As String = ""
        Dim ExpiredDate As String
        Dim ExpiredDateText As String
        Dim SoldOut As Long = 0
        Dim LinkID As String = ""
        Dim emailContent As String = ""
        Dim FromEmail As String


        ExpiredDate = ""
        ClassifiedID = ""
        ExpiredDateText = ""
        SoldOut = 0
        LinkID = ""

        ' Read once here and used as both the sender and the reply address of every notification
        ' sent below.
        FromEmail = component.Setup(991, "AdminEmailAddress")

        Dim rs As DataSet = New DataSet
        rs = control.ExecuteSQL(1, "SELECT ManageKeys FROM Categories WHERE CatID='" & component.FixWord(component.Request("CatID", True)) & "'")
        ' When no category matches the posted CatID, msg keeps its empty initial value.
        If rs.Tables(0).Rows.Count > 0 Then
            msg = component.openNull(rs.Tables(0).Rows(0)("ManageKeys"), False)
        End If
        rs.Dispose()
        ' Any NewRec value other than exactly Y, including a missing one, takes the edit path, so
        ' the posted AdID must already name an ad. The activity entry is written before any ad row
        ' is saved.
        If component.Request("NewRec", True) <> "Y" Then
            ClassifiedID = component.Request("AdID", True)
            emailContent = component.LangText("Classified ad successfully edited", True) & vbCrLf
            component.Activity_Write("EDITCLASSAD", emailContent, GetModuleID, ClassifiedID, "", "")
        Else
            ' A new ad can arrive with an AdID already set, and that ID is kept. GetIdentity
            ' supplies a fresh ID only when the field is empty.
            If component.Request("AdID", True) <> "" Then
                ClassifiedID = component.Request("AdID", True)
            Else
                ClassifiedID = GetIdentity()
            End If
            emailContent = component.LangText("Classified ad successfully posted", True) & vbCrLf
            component.Activity_Write("ADDCLASSAD", emailContent, GetModuleID, ClassifiedID, "", "")
        End If

        ' Removes the old unsold copies before the loop writes new ones, so changing Quantity on
        ' an edit does not pile up rows. The main row (AdID equal to LinkID) and any copy whose
        ' SoldOut is not 0 are kept, so sold copies stay next to the newly written ones.
        control.ExecuteSQL(0, "DELETE FROM ClassifiedsAds WHERE SoldOut='0' AND LinkID='" & component.FixWord(ClassifiedID) & "' AND AdID <> '" & component.FixWord(ClassifiedID) & "'")
        ' Val turns an empty or non-numeric Quantity into 0, and then the loop body never runs and
        ' no ad row is written. With Quantity 3, pass 1 writes the main row under ClassifiedID and
        ' passes 2 and 3 write copies with new IDs, all three with LinkID = ClassifiedID.
        For LoopCounter = 1 To Val(component.Request("Quantity", True))
            ' Despite its name, this value goes into the Approved column in the list below, so
            ' every saved row is marked approved. The SoldOut column itself is set to 0 through
            ' the last UpdateRecord argument.
            SoldOut = 1
            ' IIf evaluates both branches, so GetIdentity is called on the first pass as well,
            ' even though ClassifiedID is the value used there.
            LinkID = IIf(LoopCounter = 1, ClassifiedID, GetIdentity())
            ' Edit Them
            ExpiredDateText = "DatePosted|%|EndDate|%|Approved|%|Visits|%|Description|$$|"
            ' Items are separated by |%|, and |$$| separates the name list from the value list.
            ' EndDate is the current time plus ClassifiedDeleteDays days: a setting of 30 ends the
            ' ad 30 days after this save, and an empty setting gives 0, so EndDate equals
            ' DatePosted.
            ExpiredDateText = ExpiredDateText & component.Format_Date(Now, 2) & "|%|" & component.Format_Date(DateAdd("d", Val(component.Setup(GetModuleID, "ClassifiedDeleteDays")), Now()), 2) & "|%|" & SoldOut & "|%|0|%|" & component.Request("ClassifiedDescription", True)
            ' The row is located by AdID = LinkID, so pass 1 targets the main row and each later
            ' pass targets a new copy. The last list gives the row its AdID, its LinkID pointing
            ' at the main ad, an empty SoldUserID and SoldOut 0.
            component.UpdateRecord("UserID,PortalID,CatID,Title,Price", "ClassifiedsAds", "AdID", LinkID, ExpiredDateText, "AdID|%|LinkID|%|SoldUserID|%|SoldOut|$$|" & LinkID & "|%|" & ClassifiedID & "|%||%|0")
        Next

        'Upload
        component.Upload_Save_Temp(GetModuleID, ClassifiedID)
        ' Custom Fields
        component.Custom_Fields_Answers_Save(GetModuleID, ClassifiedID, component.Session_User_ID)
        ' Shopping
        component.Pricing_Add_To_Cart(GetModuleID, ClassifiedID)

        ' Only a first post notifies subscribers. Edits send no mail.
        If component.Request("NewRec", True) = "Y" Then
            ' Send an email to the Poster
            Dim rs1 As DataSet = New DataSet
            ' Finds the members who saved category choices through USR_Classifieds_Settings on
            ' this portal. The pipe-wrapped LIKE patterns match the |44| and |portal| values that
            ' method stores, and each row pairs the member's ScriptText with their email address.
            rs1 = control.ExecuteSQL(1, "SELECT S.ScriptText,M.EmailAddress FROM Scripts AS S,Members AS M WHERE S.UserID=M.UserID AND S.ScriptType='CLASSIFIED' AND S.ModuleIDs LIKE '%|44|%' AND S.PortalIDs LIKE '%|" & component.intPortalID & "|%'")
            If rs1.Tables(0).Rows.Count > 0 Then
                ' Reads the main row back after saving, so the mail shows the stored values and
                ' the poster's Username from Members. If no row was written, for example with
                ' Quantity 0, nobody is mailed.
                rs = control.ExecuteSQL(1, "SELECT CA.*,M.Username FROM ClassifiedsAds AS CA,Members AS M WHERE CA.UserID=M.UserID AND CA.AdID='" & component.FixWord(ClassifiedID) & "'")
                If rs.Tables(0).Rows.Count > 0 Then
                    emailContent = component.LangText("~~" & component.openNull(rs.Tables(0).Rows(0)("Username"), False) & "~~ has posted a new ad.") & "<br/><br>"
                    emailContent = emailContent & component.LangText("Title:") & component.openNull(rs.Tables(0).Rows(0)("Title"), False) & " <br/>"
                    emailContent = emailContent & component.LangText("Price:") & component.Format_Currency(component.openNull(rs.Tables(0).Rows(0)("Price"), False)) & " <br/><br/>"
                    emailContent = emailContent & component.openNull(rs.Tables(0).Rows(0)("Description"), False) & " <br/>"
                    Dim dr As DataRow
                    For Each dr In rs1.Tables(0).Rows
                        ' ScriptText holds tags such as <CAT17>1</CAT17>. A post in category 17
                        ' mails only members whose CAT17 tag reads 1, and a missing tag gives Val
                        ' 0 and is skipped. Only the exact posted CatID is tested, so a member who
                        ' ticked a parent category is not mailed for a post in one of its
                        ' children.
                        If Val(component.ParseXML("CAT" & component.Request("CatID", True), component.openNull(dr("ScriptText"), False))) = 1 Then
                            ' Each matching member gets a separate mail with the same body and
                            ' subject.
                            component.Send_Email(component.openNull(dr("EmailAddress"), False), FromEmail, FromEmail, component.LangText("New classified posted on ~~" & component.GetSiteName & "~~"), emailContent)
                        End If
                    Next
                End If
                rs.Dispose()
            End If
            rs1.Dispose()
        End If

        If fromAdmin = True Then
            component.Redirect("/cwadmin/admclassifieds.aspx?DoAction=ManageAds&PortalID=" & component.intPortalID)
        Else
            ' Each value is URL-encoded so an ID with reserved characters keeps the query string
            ' intact.
            component.Redirect("classifieds.aspx?DoAction=Display&AdID=" & clsEncoding.UrlEncode(ClassifiedID) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&Posted=Y")
        End If
    End Sub

    ''' <summary>
    ''' Builds the member's My Ads page as HTML. The page shows an average of the ratings received
    ''' and the ads still for sale. When ClassifiedBuy is exactly No, it also shows tables of items
    ''' sold and bought, where each sale offers a rating link until that side has rated it.
    ''' </summary>
    Public Function USR_Classifieds_My_Ads() As String
        Dim rstData As DataSet
        Dim dr As DataRow
        Dim LoopCounter As Integer = 0
        Dim sb As New StringBlock
        Dim TotalRate As Long = 0
        Dim OverallRate As String = ""
        Dim TotalCount As Long = 0
        Dim rs As DataSet
        Dim dr1 As DataRow
        Dim dr2 As DataRow

        ' An empty session user name means nobody is logged in. The return address brings the user
        ' back to this page after login.
        If component.Session_User_Name() = "" Then
            component.Redirect("login.aspx?comebackto=" & clsEncoding.UrlEncode("classifieds.aspx?DoAction=MyAds"))
        End If

        ' Runs before any query below, so a deleted ad is already absent from the Selling table in
        ' the same response. The posted AdID is passed for both the AdID and the LinkID columns.
        If component.Request("DoAction", True) = "DeleteAd" Then
            component.Module_Delete_Associated("ClassifiedsAds", "AdID,LinkID", component.Request("AdID", True), GetModuleID)
        End If

        rstData = New DataSet
        sb.Send("<table width=""95%"">")
        sb.Send("<tr>")
        sb.Send("<td><p>" & component.LangText("You can see the ads you are selling / sold or bought up to 30 days after the ad has ended then it is deleted from our database.") & "</p>")
        ' Rating
        rstData = control.ExecuteSQL(1, "SELECT * FROM ClassifiedsFeedback WHERE ToUserID='" & component.Session_User_ID() & "'")
        ' Every feedback row aimed at the member counts once. A null Rating adds 0 to the total
        ' but still adds 1 to the count.
        For Each dr In rstData.Tables(0).Rows
            TotalRate = TotalRate + Val(component.openNull(dr("Rating"), False))
            TotalCount = TotalCount + 1
        Next
        rstData.Dispose()
        If TotalCount = 0 Then
            sb.Send("<p>" & component.LangText("You have not been rated yet") & "<br/>")
        Else
            ' A plain average: ratings 5, 4 and 4 give 13 / 3, which FormatNumber shows with its
            ' default digits, for example 4.33. TotalCount is above 0 on this branch, so the
            ' division is defined.
            OverallRate = FormatNumber(TotalRate / TotalCount)
            sb.Send("<p>" & component.LangText("Your rating is a ~~" & OverallRate & "~~") & "<br/>")
            sb.Send(component.insHref("classifieds.aspx?DoAction=Feedback&UserID=" & component.Session_User_ID() & "&BackPage=FeedbackView", "View your feedback", , True) & "</p>")
        End If
        sb.Send("</td></tr></table><br/>")
        ' What I Sale
        rstData = control.ExecuteSQL(1, "SELECT * FROM ClassifiedsAds WHERE UserID='" & component.Session_User_ID() & "' AND SoldOut='0' AND LinkID=AdID ORDER BY Title")
        If rstData.Tables(0).Rows.Count = 0 Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("You are currently not selling any ads.") & "</p>")
        Else
            sb.Send(component.startTable(GetModuleID))
            sb.Send(component.drawTitleBar("Items I'm Selling", "5", , True))
            sb.Send(component.startRow(0))
            sb.Send(component.drawColumn(1, 0, "Title", True))
            sb.Send(component.drawColumn(2, 0, "Description", True))
            sb.Send(component.drawColumn(3, 0, "Price", True))
            sb.Send(component.drawColumn(4, 0, "Edit", True))
            sb.Send(component.drawColumn(5, 0, "Del", True))
            sb.Send(component.endRow())
            For Each dr In rstData.Tables(0).Rows
                LoopCounter = LoopCounter + 1
                sb.Send(component.startRow(0))
                sb.Send(component.drawColumn(1, LoopCounter, component.insHref("classifieds.aspx?DoAction=Display&AdID=" & component.openNull(dr("AdID"), False) & "&CatID=" & component.openNull(dr("CatID"), False), component.openNull(dr("Title"), False)), False))
                ' Markup is stripped so an ad's HTML description cannot alter the table layout.
                sb.Send(component.drawColumn(2, LoopCounter, component.RemoveHTML(component.openNull(dr("Description"), False))))
                sb.Send(component.drawColumn(3, LoopCounter, component.Format_Currency(component.openNull(dr("Price"), False))))
                sb.Send(component.drawColumn(4, LoopCounter, component.InsButton("Edit", "classifieds.aspx?DoAction=Modify&AdID=" & component.openNull(dr("AdID"), False))))
                sb.Send(component.drawColumn(5, LoopCounter, component.InsButton("Del", "classifieds.aspx?DoAction=DeleteAd&AdID=" & component.openNull(dr("AdID"), False))))
                sb.Send(component.endRow())
            Next
            sb.Send(component.endTable() & "<br/>")
        End If
        rstData.Dispose()

        ' What I Sold
        LoopCounter = 0

        ' The sold and bought tables are built only when ClassifiedBuy is exactly No. Any other
        ' value, including an empty one, skips both tables.
        If component.Setup(GetModuleID, "ClassifiedBuy") = "No" Then
            rs = New DataSet
            ' There is no LinkID filter here, so each sold copy of a multi-quantity ad gets its
            ' own line. The subquery adds the buyer's Username as SoldUsername, and the newest
            ' sale is listed first.
            rstData = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=ClassifiedsAds.SoldUserID) AS SoldUsername FROM ClassifiedsAds WHERE UserID='" & component.Session_User_ID() & "' AND SoldOut='1' ORDER BY SoldDate DESC")
            If rstData.Tables(0).Rows.Count = 0 Then
                sb.Send("<p class=""errorMsg"">" & component.LangText("You have not sold any items in the last ~~" & component.Setup(GetModuleID, "ClassifiedDeleteDays") & "~~ days.") & "</p>")
            Else
                sb.Send(component.startTable(GetModuleID))
                sb.Send(component.drawTitleBar("Items I Sold", "5", , True))
                sb.Send(component.startRow(0))
                sb.Send(component.drawColumn(1, 0, "Title", True))
                sb.Send(component.drawColumn(2, 0, "Buyer", True))
                sb.Send(component.drawColumn(3, 0, "Price", True))
                sb.Send(component.drawColumn(4, 0, "Date Sold", True))
                sb.Send(component.drawColumn(5, 0, "Rate a User", True))
                sb.Send(component.endRow())
                For Each dr In rstData.Tables(0).Rows
                    LoopCounter = LoopCounter + 1
                    sb.Send(component.startRow(0))
                    ' Links through LinkID so that a sold copy opens the main ad it was created
                    ' from.
                    sb.Send(component.drawColumn(1, LoopCounter, component.insHref("classifieds.aspx?DoAction=Display&AdID=" & component.openNull(dr("LinkID"), False) & "&CatID=" & component.openNull(dr("CatID"), False), component.openNull(dr("Title"), False)), False))
                    sb.Send(component.drawColumn(2, LoopCounter, component.insHref("userinfo.aspx?UserID=" & component.openNull(dr("SoldUserID"), False), component.openNull(dr("SoldUsername"), False))))
                    sb.Send(component.drawColumn(3, LoopCounter, component.Format_Currency(component.openNull(dr("Price"), False))))
                    sb.Send(component.drawColumn(4, LoopCounter, component.openNull(dr("SoldDate"), False)))
                    ' Feedback is tracked per ad row and per side. BORS B is the value the Rate
                    ' link below sends as SB when rating the buyer, so once such a row exists the
                    ' link is replaced by Already Rated.
                    rs = control.ExecuteSQL(1, "SELECT * FROM ClassifiedsFeedback WHERE AdID='" & component.openNull(dr("AdID"), True) & "' AND BORS='B'")
                    If rs.Tables(0).Rows.Count = 0 Then
                        sb.Send(component.drawColumn(5, LoopCounter, component.insHref("classifieds.aspx?DoAction=Rate&ToUserID=" & component.openNull(dr("SoldUserID"), False) & "&SB=B&AdID=" & component.openNull(dr("AdID"), False), "Rate User", , True)))
                    Else
                        sb.Send(component.drawColumn(5, LoopCounter, component.LangText("Already Rated")))
                    End If
                    rs.Dispose()
                    sb.Send(component.endRow())
                Next
                sb.Send(component.endTable() & "<br/>")
            End If
            rstData.Dispose()

            ' What I Bought
            LoopCounter = 0

            ' Lists the rows whose SoldUserID is the member, with no SoldOut filter, and adds the
            ' seller's Username from Members.
            rstData = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=ClassifiedsAds.UserID) AS Username FROM ClassifiedsAds WHERE SoldUserID='" & component.Session_User_ID() & "' ORDER BY SoldDate DESC")
            If rstData.Tables(0).Rows.Count = 0 Then
                sb.Send("<p class=""errorMsg"">" & component.LangText("You have not bought any items in the last ~~" & component.Setup(GetModuleID, "ClassifiedDeleteDays") & "~~ days.") & "</p>")
            Else
                sb.Send(component.startTable(GetModuleID))
                sb.Send(component.drawTitleBar("Items I Bought", "5", , True))
                sb.Send(component.startRow(0))
                sb.Send(component.drawColumn(1, 0, "Title", True))
                sb.Send(component.drawColumn(2, 0, "Seller", True))
                sb.Send(component.drawColumn(3, 0, "Price", True))
                sb.Send(component.drawColumn(4, 0, "Date Sold", True))
                sb.Send(component.drawColumn(5, 0, "Rate a User", True))
                sb.Send(component.endRow())
                For Each dr In rstData.Tables(0).Rows
                    LoopCounter = LoopCounter + 1
                    sb.Send(component.startRow(0))
                    sb.Send(component.drawColumn(1, LoopCounter, component.insHref("classifieds.aspx?DoAction=Display&AdID=" & component.openNull(dr("AdID"), False) & "&CatID=" & component.openNull(dr("CatID"), False), component.openNull(dr("Title"), False)), False))
                    sb.Send(component.drawColumn(2, LoopCounter, component.insHref("userinfo.aspx?UserID=" & component.openNull(dr("UserID"), False), component.openNull(dr("Username"), False))))
                    sb.Send(component.drawColumn(3, LoopCounter, component.Format_Currency(component.openNull(dr("Price"), False))))
                    sb.Send(component.drawColumn(4, LoopCounter, component.openNull(dr("SoldDate"), False)))
                    ' Checks side S, the value this row's Rate link sends as SB, so buyer and
                    ' seller can each rate once for every ad row.
                    rs = control.ExecuteSQL(1, "SELECT * FROM ClassifiedsFeedback WHERE AdID='" & component.openNull(dr("AdID"), True) & "' AND BORS='S'")
                    If rs.Tables(0).Rows.Count = 0 Then
                        sb.Send(component.drawColumn(5, LoopCounter, component.insHref("classifieds.aspx?DoAction=Rate&ToUserID=" & component.openNull(dr("UserID"), False) & "&SB=S&AdID=" & component.openNull(dr("AdID"), False), "Rate User", , True)))
                    Else
                        sb.Send(component.drawColumn(5, LoopCounter, component.LangText("Already Rated")))
                    End If
                    rs.Dispose()
                    sb.Send(component.endRow())
                Next
                sb.Send(component.endTable())
            End If
            rstData.Dispose()
        End If

        ' Returns the accumulated markup. Nothing is written to the response here.
        USR_Classifieds_My_Ads = sb.HTMLsource
    End Function

#End Region

End Class
