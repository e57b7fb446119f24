Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.HttpServerUtility
Partial Public Class clsClassifieds
#Region "USER Functions"
#Region "Order"

    ''' <summary>
    ''' clsClassifieds.USR_Classifieds_Order()
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function USR_Classifieds_Order() As String
        ' Prices an order of Quantity units of an ad. When DoAction is Proceed, it marks that many
        ' unsold ads in the linked group as sold to the current user. Otherwise it renders the
        ' total and a Proceed link that calls this method again.
        Dim strHTML As New StringBlock
        Dim strResult As String
        Dim strBody As String
        Dim Quantity As Long
        Dim Items As Long
        Dim ItemsSold As Long
        Dim Price As Double
        '
        Price = 0
        ItemsSold = 0
        Items = 0
        Quantity = 0
        strBody = ""
        '
        If component.Session_User_Name = "" Then
            ' Anonymous users are sent to the login page, with ComeBackTo pointing back at the
            ' ad's display page.
            component.Redirect("login.aspx?ComeBackTo=" & clsEncoding.UrlEncode("classifieds.aspx?DoAction=Display&CatID=" & component.Request("CatID", True) & "&AdID=" & component.Request("AdID", True) & "&ListUnder=" & component.Request("ListUnder", True)))
        End If
        '
        'Check Users Points / Check Users Date Joined
        component.Points_Check_Redirect(GetModuleID, "PostPurchaseItem")
        '
        Dim rstRead As New DataSet
        Dim rstRead2 As New DataSet
        Dim rstRead3 As New DataSet
        Dim SoldAds As New ArrayList
        Dim PriorUsers As New ArrayList
        ' Counts the unsold rows that share this ad as LinkID, which gives the quantity still
        ' available. The primary ad is included when its LinkID equals its own AdID.
        rstRead = control.ExecuteSQL(1, "SELECT Count(AdID) AS Quantity FROM ClassifiedsAds WHERE LinkID='" & component.FixWord(component.Request("AdID", True)) & "' AND SoldOut='0'")
        ItemsSold = component.openNull(rstRead.Tables(0).Rows(0).Item("Quantity"), False)
        '
        If Val(component.Request("Quantity", True)) > ItemsSold Or Val(component.Request("Quantity", True)) = 0 Then
            component.Redirect("classifieds.aspx?DoAction=Display&AdID=" & clsEncoding.UrlEncode(component.Request("AdID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&Error=Qty")
        End If
        '
        rstRead.Dispose()
        rstRead = control.ExecuteSQL(1, "SELECT Price FROM ClassifiedsAds WHERE AdID=@p0", component.Request("AdID", True))
        ' The total is the primary ad's unit price times the requested quantity, for example 12.50
        ' x 2 = 25. This figure goes into the activity log, the redirect and the Proceed link as
        ' GrandTotal.
        Price = Val(component.openNull(rstRead.Tables(0).Rows(0).Item("Price"), False)) * Val(component.Request("Quantity", True))
        rstRead.Dispose()
        '
        If component.Request("DoAction", True) = "Proceed" Then
            ' Each pass claims one unit. A linked copy other than the primary ad is taken first,
            ' and the primary ad itself only when no copy is left.
            For loop1 = 1 To Val(component.Request("Quantity", True))
                ' Queried again on each pass, because the previous pass has already marked its row
                ' sold and the next unsold copy must come back.
                rstRead2 = control.ExecuteSQL(1, "SELECT AdID,SoldUserID FROM ClassifiedsAds WHERE LinkID='" & component.FixWord(component.Request("AdID", True)) & "' AND AdID <> '" & component.FixWord(component.Request("AdID", True)) & "' AND SoldOut='0'")
                If rstRead2.Tables(0).Rows.Count = 0 Then
                    rstRead3 = control.ExecuteSQL(1, "SELECT AdID,SoldUserID FROM ClassifiedsAds WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "' AND SoldOut='0'")
                    If rstRead3.Tables(0).Rows.Count = 0 Then
                        ' Nothing is left to sell, so every unit claimed earlier in this loop is
                        ' released before the error is returned.
                        Classifieds_Order_Undo(SoldAds, PriorUsers)
                        Return "<p class=""errorMsg"">" & component.LangText("This Item has been sold.", True) & "</p>"
                    Else
                        'This is the main classified ad 
                        If ItemsSold > 0 Then
                            ' The ad and its previous SoldUserID are recorded before the update so
                            ' Classifieds_Order_Undo can restore them. The two lists must stay in
                            ' step, one entry each per claimed ad.
                            SoldAds.Add(component.openNull(rstRead3.Tables(0).Rows(0).Item("AdID"), False))
                            PriorUsers.Add(component.openNull(rstRead3.Tables(0).Rows(0).Item("SoldUserID"), False))
                            ' Marks the row sold and stores the buyer in SoldUserID.
                            control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET SoldUserID='" & component.Session_User_ID() & "',SoldOut='1' WHERE AdID='" & component.openNull(rstRead3.Tables(0).Rows(0).Item("AdID"), True) & "'")
                        Else
                            Classifieds_Order_Undo(SoldAds, PriorUsers)
                            Return "<p class=""errorMsg"">" & component.LangText("This Item has been sold.", True) & "</p>"
                        End If
                    End If
                    '
                    rstRead3.Dispose()
                Else
                    ' ItemsSold is the count taken before the loop, so this check rejects only
                    ' when nothing was available at the start.
                    If ItemsSold > 0 Then
                        SoldAds.Add(component.openNull(rstRead2.Tables(0).Rows(0).Item("AdID"), False))
                        PriorUsers.Add(component.openNull(rstRead2.Tables(0).Rows(0).Item("SoldUserID"), False))
                        control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET SoldUserID='" & component.Session_User_ID() & "',SoldOut='1' WHERE AdID='" & component.openNull(rstRead2.Tables(0).Rows(0).Item("AdID"), True) & "'")
                    Else
                        Classifieds_Order_Undo(SoldAds, PriorUsers)
                        Return "<p class=""errorMsg"">" & component.LangText("This Item has been sold.", True) & "</p>"
                    End If
                    '
                End If
                rstRead2.Dispose()
            Next
            ' Runs after all units are claimed. The purchase and its price go to the activity log,
            ' then the user is redirected to the Ordered page with the same AdID, Quantity,
            ' GrandTotal and CatID.
            strResult = component.LangText("[[Username]] has bought a classified ad", True) & vbCrLf
            strBody = strResult
            strBody = strBody & component.LangText("Price: ~~" & component.Format_Currency(Price) & "~~", True) & vbCrLf
            '
            component.Activity_Write("BUYCLASSAD", strBody, GetModuleID, component.Request("AdID", True), "", "")
            component.Redirect("classifieds.aspx?DoAction=Ordered&AdID=" & clsEncoding.UrlEncode(component.Request("AdID", True)) & "&Quantity=" & clsEncoding.UrlEncode(component.Request("Quantity", True)) & "&GrandTotal=" & clsEncoding.UrlEncode(Price) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)))
        End If
        '
        strHTML.Send("<b>" & component.LangText("Total Price", True) & "</b> " & component.Format_Currency(Price) & "<br/>")
        strHTML.Send("<b>" & component.LangText("Note", True) & "</b> " & component.LangText("Shipping charges may apply depending on the seller and item you are ordering", True) & "<br/><br/>")
        ' The confirmation link re-enters with DoAction=Proceed and the same parameters.
        ' GrandTotal is passed along, but the Proceed pass recomputes the price from the database.
        strHTML.Send(component.insHref("classifieds.aspx?DoAction=Proceed&AdID=" & clsEncoding.UrlEncode(component.Request("AdID", True)) & "&Quantity=" & clsEncoding.UrlEncode(component.Request("Quantity", True)) & "&GrandTotal=" & clsEncoding.UrlEncode(Price) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)), "Proceed with the order", "", True, "", "", "", "", "", True, ""))
        '
        Return strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Reverses a partial order. For each index, SoldAds(i) gets PriorUsers(i) back as SoldUserID
    ''' and SoldOut='0'. Entries are applied in the order they were added, and empty lists change
    ''' nothing.
    ''' </summary>
    Private Sub Classifieds_Order_Undo(ByVal SoldAds As ArrayList, ByVal PriorUsers As ArrayList)
        For loop2 As Integer = 0 To SoldAds.Count - 1
            control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET SoldUserID=@p0,SoldOut='0' WHERE AdID=@p1", PriorUsers(loop2), SoldAds(loop2))
        Next
    End Sub

#End Region
#Region "Thanks"

    ''' <summary>
    ''' clsClassifieds.USR_Classifieds_Thanks()
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function USR_Classifieds_Thanks() As String
        ' Looks up rows in this ad's group that were sold to the current user and emails the
        ' seller the item, quantity, total and the buyer's address. It then shows a contact link
        ' and, when the seller has a PayPal value, a PayPal payment link.
        Dim strHTML As New StringBlock
        Dim rstRead As New DataSet
        Dim rstRead2 As New DataSet
        Dim strBody As String
        Dim strBody2 As String
        Dim strPayPal As String
        Dim strItemName As String
        Dim strUserID As String
        Dim dblTotal As Double = 0
        strBody = ""
        strBody2 = ""
        strPayPal = ""
        strItemName = ""
        strUserID = ""
        '
        rstRead = New DataSet
        ' Matches on LinkID, so any unit of the group sold to this user qualifies. The first row
        ' supplies the seller's UserID, the title and the price.
        rstRead = control.ExecuteSQL(1, "SELECT * FROM ClassifiedsAds WHERE LinkID='" & component.FixWord(component.Request("AdID", True)) & "' AND SoldUserID='" & component.Session_User_ID() & "'")
        If rstRead.Tables(0).Rows.Count > 0 Then
            rstRead2 = New DataSet
            strUserID = component.openNull(rstRead.Tables(0).Rows(0).Item("UserID"), False)
            rstRead2 = control.ExecuteSQL(1, "SELECT PayPal,EmailAddress FROM Members WHERE UserID='" & component.FixWord(strUserID) & "'")
            If rstRead2.Tables(0).Rows.Count > 0 Then
                strPayPal = component.openNull(rstRead2.Tables(0).Rows(0).Item("PayPal"), False)
                strItemName = component.openNull(rstRead.Tables(0).Rows(0).Item("Title"), False)
                ' The first matching row's price times the requested Quantity, for example 8 x 3 =
                ' 24.
                dblTotal = Val(component.openNull(rstRead.Tables(0).Rows(0).Item("Price"), False)) * Val(component.Request("Quantity", True))
                '
                strBody = component.LangText("Someone has bought your product at ~~" & component.GetSiteName & "~~", True)
                '
                strBody2 = component.LangText("The following user has bought your product on our web site.", True)
                strBody2 = strBody2 & "<br/><b>" & component.LangText("Item Name", True) & "</b> " & strItemName
                strBody2 = strBody2 & "<br/><b>" & component.LangText("Quantity", True) & "</b> " & Val(component.Request("Quantity", True))
                strBody2 = strBody2 & "<br/><b>" & component.LangText("Grand Total", True) & "</b> " & component.Format_Currency(dblTotal)
                ' The buyer's address comes from the current user's profile through
                ' GetUserInformation.
                strBody2 = strBody2 & "<br/><br/>" & component.LangText("You and the buyer should contact each other within 5 business days from now, the buyers email address is", True) & " " & component.GetUserInformation("EmailAddress", "")
                strBody2 = strBody2 & "<br/><br/>" & component.LangText("Thank you for posting your item on ~~" & component.GetSiteName & "~~", True)
                '
                component.Send_Email(component.openNull(rstRead2.Tables(0).Rows(0).Item("EmailAddress"), False), component.GetUserInformation("EmailAddress", ""), component.Setup(GetModuleID, "AdminEmailAddress"), strBody, strBody2, "")
            End If
            rstRead2.Dispose()
        End If
        rstRead.Dispose()
        strHTML.Send("<p align=""center"">" & component.LangText("You have successfully bought an Item from one of our sellers.", True) & "</p>")
        ' strUserID stays empty when no matching sale was found, and the contact link is built
        ' from it either way.
        strHTML.Send("<p align=""center""><a href=""messenger.aspx?DoAction=Compose&ToUsername=" & clsEncoding.UrlEncode(component.UserIDRead(strUserID)) & """>" & component.LangText("Contact the Seller", True) & "</a></p>")
        '
        If strPayPal <> "" Then
            ' The PayPal link passes the seller's PayPal value as business, the URL-encoded title
            ' and AdID, and dblTotal as the amount, and opens in a new window.
            strHTML.Send("<p align=""center"">" & component.insHref("https://www.paypal.com/cgi-bin/webscr?cmd=_xclick&business=" & strPayPal & "&item_name=" & clsEncoding.UrlEncode(strItemName) & "&item_number=" & clsEncoding.UrlEncode(component.Request("AdID", True)) & "&amount=" & dblTotal & "&no_shipping=0&no_note=1", "Pay seller via PayPal", "_blank", True, "", "", "", "", "", True, "") & "</p>")
        End If
        '
        Return strHTML.HTMLsource
    End Function
#End Region
#Region "Rate Item"

    ''' <summary>
    ''' clsClassifieds.USR_Classifieds_Rate()
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function USR_Classifieds_Rate() As String
        ' With DoAction=SaveRate, stores one feedback row and then shows the user's ad list.
        ' Otherwise it renders the feedback form, which posts back with SaveRate.
        Dim strHTML As New StringBlock
        Dim strResult As String
        If component.Request("DoAction", True) = "SaveRate" Then
            ' Checks that the current user and ToUserID are seller and buyer of this ad or one of
            ' its linked copies, in either role.
            Dim rstRate As DataSet = control.ExecuteSQL(1, "SELECT AdID FROM ClassifiedsAds WHERE (AdID=@p0 OR LinkID=@p0) AND ((UserID=@p1 AND SoldUserID=@p2) OR (UserID=@p2 AND SoldUserID=@p1))", component.Request("AdID", True), component.Request("ToUserID", True), component.Session_User_ID())
            ' The insert runs only when that check finds a row and Rating is exactly one of "1" to
            ' "5". Otherwise nothing is stored, but the ad list is still shown.
            If rstRate.Tables(0).Rows.Count > 0 AndAlso Array.IndexOf(New String() {"1", "2", "3", "4", "5"}, component.Request("Rating", True)) >= 0 Then control.ExecuteSQL(0, "INSERT INTO ClassifiedsFeedback (FeedbackID, Message, AdID, ToUserID, FromUserID, BORS, Rating, DatePosted) VALUES('" & _
                GetIdentity() & _
                "','" & component.FixWord(component.Request("Comments", True)) & _
                "', '" & component.FixWord(component.Request("AdID", True)) & _
                "', '" & component.FixWord(component.Request("ToUserID", True)) & _
                "', '" & component.Session_User_ID() & _
                "', '" & component.FixWord(component.Request("BORS", True)) & _
                "', '" & component.FixWord(component.Request("Rating", True)) & _
                "', '" & component.Format_Date(Now(), 6, 0) & _
            "')")
            ' After the save attempt, the page shows the user's ads through
            ' USR_Classifieds_My_Ads.
            strHTML.Send(USR_Classifieds_My_Ads)
            strResult = strHTML.HTMLsource
        Else
            strHTML.Send(component.startForm("classifieds.aspx?DoAction=SaveRate", "frmFeedback", "post", False, "", ""))
            strHTML.Send(component.insHidden("ToUserID", component.Request("ToUserID", True), ""))
            ' BORS in the saved row comes from the SB request value of the page that opened this
            ' form.
            strHTML.Send(component.insHidden("BORS", component.Request("SB", True), ""))
            strHTML.Send(component.insHidden("AdID", component.Request("AdID", True), ""))
            strHTML.Send("<table>")
            strHTML.Send("<tr>")
            strHTML.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Rate a User", True) & "</b><br/><br/></td>")
            strHTML.Send("</tr><tr>")
            strHTML.Send("<td width=""80""><b>" & component.LangText("Rating", True) & "</b></td>")
            strHTML.Send("<td><select name=""Rating"" class=""Dropdown"">")
            strHTML.Send("<option value=""1"">" & component.LangText("1 - Horrible", True) & "</option>")
            strHTML.Send("<option value=""2"">" & component.LangText("2 - Poor", True) & "</option>")
            strHTML.Send("<option value=""3"">" & component.LangText("3 - Fair", True) & "</option>")
            strHTML.Send("<option value=""4"">" & component.LangText("4 - Good", True) & "</option>")
            ' "5 - Excellent" is the preselected rating.
            strHTML.Send("<option value=""5"" selected>" & component.LangText("5 - Excellent", True) & "</option>")
            strHTML.Send("</select></td>")
            strHTML.Send("</tr><tr>")
            strHTML.Send("<td width=""80""><b>" & component.LangText("Comments", True) & "</b></td>")
            strHTML.Send("<td>" & component.insTextbox("Comments", "200", "255", "", "Textbox", "", "", "", "", "") & "</td>")
            strHTML.Send("</tr><tr>")
            strHTML.Send("<td colspan=""2"" align=""center"">" & component.InsButton("Leave Feedback", "javascript:document.frmFeedback.submit()", "", "", "", "", "") & "</td>")
            strHTML.Send("</tr>")
            strHTML.Send("</table>")
            Return strHTML.HTMLsource
        End If

        Return strResult
    End Function
#End Region
#End Region
#Region "ADMIN Module Functions"
#Region "Manage"

    ''' <summary>
    ''' clsClassifieds.ADM_Classified_Manage()
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function ADM_Classified_Manage() As String
        ' Lists the primary ads allowed by the module filter, newest first, one page per request.
        ' Each row has a checkbox, and a bulk-action bar posts the selected AdIDs with the chosen
        ' DoAction.
        Dim CatIDs As ArrayList
        Dim CatNames As ArrayList
        Dim strHTML As New StringBlock
        '
        CatIDs = New ArrayList
        CatNames = New ArrayList
        Dim Items As Integer
        Dim Pages As Integer
        Dim Count As Integer
        Dim CurrentPage As Integer
        Dim StartAt As Integer
        Dim PerPage As Integer
        Dim EndAt As Integer
        Dim ItemLink As String
        Dim strResult As String
        Dim strDescription As String
        Dim strWhere As String
        Dim rstRead As DataSet
        Pages = 0
        Items = 0
        CurrentPage = 0
        EndAt = 0
        ItemLink = ""
        strResult = ""
        strDescription = ""
        strWhere = ""
        '
        'Add in the module based filter
        strWhere = component.Filter_Where_Clause(GetModuleID, False, "Mod.")
        '
        strHTML.Send(component.Filter_Effect(GetModuleID))
        '
        rstRead = New DataSet
        ' The module filter uses the Mod. alias and gets "AND Mod.LinkID=Mod.AdID" appended, so
        ' linked copies are hidden and only primary ads are listed.
        rstRead = control.ExecuteSQL(1, "SELECT Mod.* FROM ClassifiedsAds AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWhere & " AND Mod.LinkID=Mod.AdID") & " ORDER BY Mod.DatePosted DESC")
        If rstRead.Tables(0).Rows.Count = 0 Then
            strHTML.Send("<p class=""errorMsg"">" & component.LangText("No classified ads have been added.", True) & "</p>")
        Else
            strHTML.Send(component.startForm("/cwadmin/admclassifieds.aspx?PortalID=" & component.intPortalID, "ClassifiedList", "post", False, "", ""))
            strHTML.Send(component.Filter_Inputs(GetModuleID))
            'Start the ActionBar
            CatNames.Add("Delete classifieds")
            ' CatNames holds the labels and CatIDs the matching DoAction values, paired by index.
            ' ApproveClassified is the value that ADM_Classified_Approve checks for.
            CatIDs.Add("DeleteClassified")
            CatNames.Add("Approve classifieds")
            CatIDs.Add("ApproveClassified")
            CatNames.Add("Unapprove classifieds")
            CatIDs.Add("UnapproveClassified")
            CatNames.Add("Copy to category")
            CatIDs.Add("CopyCategory")
            CatNames.Add("Move to category")
            CatIDs.Add("MoveCategory")
            strHTML.Send(component.drawFilterTable(CatNames, CatIDs, "ClassifiedList", True, "DoAction"))
            'End Action Bar
            strHTML.Send(component.startTable(GetModuleID))
            strHTML.Send(component.drawTitleBar("Manage Classified Ads", "5", "", True, "", True))
            strHTML.Send(component.startRow(0, "", ""))
            ' The header checkbox calls checkAll on the form to toggle the row checkboxes.
            strHTML.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(2, 0, "Date Posted", True, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(3, 0, "Title", True, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(4, 0, "Description", True, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(5, 0, "Approved", True, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.endRow())
            CurrentPage = Val(component.Request("Page", True))
            ' Uses the same paging arithmetic as the search: PerPage is RecPerAPage minus one and
            ' the end index is inclusive. With RecPerAPage=10, page 1 shows indices 0-9 and page 2
            ' shows 10-19.
            PerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            Items = rstRead.Tables(0).Rows.Count
            Pages = Items / Math.Max(PerPage, 1)
            If Items Mod 20 <> 0 Then Pages = Pages
            If CurrentPage <= 1 Then
                StartAt = 0
                CurrentPage = 1
            Else
                StartAt = ((CurrentPage * PerPage) - PerPage) + CurrentPage - 1
            End If
            EndAt = StartAt + PerPage
            ' Clamps the end when fewer rows remain; for example, 15 items on page 2 turn 19 into
            ' 14. When Items equals EndAt, the row-count check inside the loop stops at the last
            ' row instead.
            If Items < EndAt Then
                EndAt = Items - 1
            End If
            ' Count is incremented before each row, so the first data row gets index 2, while the
            ' header uses 0.
            Count = 1
            For loop1 = StartAt To EndAt
                If rstRead.Tables(0).Rows.Count = loop1 Then
                    Exit For
                End If
                Count = Count + 1
                ' Every cell of the row links to the ModifyAd page, carrying the filter query
                ' string and PortalID.
                ItemLink = "/cwadmin/admclassifieds.aspx?DoAction=ModifyAd&AdID=" & component.openNull(rstRead.Tables(0).Rows(loop1).Item("AdID"), False) & "&CatID=" & component.openNull(rstRead.Tables(0).Rows(loop1).Item("CatID"), False) & component.Filter_QueryString(GetModuleID, True) & "&PortalID=" & component.intPortalID
                strDescription = component.RemoveHTML(component.openNull(rstRead.Tables(0).Rows(loop1).Item("Description"), False))
                ' Long descriptions are cut to 255 characters after HTML removal and marked with "
                ' ...".
                If Len(strDescription) > 255 Then
                    strDescription = Left(strDescription, 255) & " ..."
                End If
                strHTML.Send(component.startRow(Count, "", ""))
                strHTML.Send(component.drawColumn(1, Count, component.insCheckbox("AdID", component.openNull(rstRead.Tables(0).Rows(loop1).Item("AdID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                strHTML.Send(component.drawColumn(2, Count, component.openNull(rstRead.Tables(0).Rows(loop1).Item("DatePosted"), False), False, "", 0, ItemLink, "", "", "", True, "", "", ""))
                strHTML.Send(component.drawColumn(3, Count, component.openNull(rstRead.Tables(0).Rows(loop1).Item("Title"), False), False, "", 0, ItemLink, "", "", "", True, "", "", ""))
                strHTML.Send(component.drawColumn(4, Count, strDescription, False, "", 0, ItemLink, "", "", "", True, "", "", ""))
                strHTML.Send(component.drawColumn(5, Count, IIf(component.openBoolean(rstRead.Tables(0).Rows(loop1).Item("Approved")), component.LangText("Yes", True), component.LangText("No", True)), False, "", 0, ItemLink, "", "", "", True, "", "", ""))
                strHTML.Send(component.endRow())
            Next
            strHTML.Send(component.endTable())
            strHTML.Send(component.endForm())
            ' Page links repeat CatID, the filter query string and PortalID, so other pages keep
            ' the same filter.
            strHTML.Send(component.PageList(Items, PerPage, CurrentPage, "/cwadmin/admclassifieds.aspx?DoAction=ManageAds&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & component.Filter_QueryString(GetModuleID, False) & "&PortalID=" & component.intPortalID & "&", ""))
        End If
        strResult = strHTML.HTMLsource

        Return strResult
    End Function
#End Region
    ''' <summary>
    ''' Applies a bulk approval change to a comma-separated AdID list. For each value, both the ad
    ''' and every ad whose LinkID points to it are updated. DoAction "ApproveClassified" sets
    ''' Approved='1', and any other DoAction sets '0'.
    ''' </summary>
    Public Sub ADM_Classified_Approve()
        '
        'Processes the approval of Classified Ad's 
        '
        Dim strReg() As String
        Dim loop1 As Integer
        '
        strReg = Split(component.Request("AdID", True), ",")
        '
        For loop1 = 0 To UBound(strReg)
            If component.Request("DoAction", True) = "ApproveClassified" Then
                control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET Approved='1' WHERE AdID='" & component.FixWord(strReg(loop1)) & "'")
                ' Linked copies are updated as well, so every unit of the group ends with the same
                ' approval state as its primary ad.
                control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET Approved='1' WHERE LinkID='" & component.FixWord(strReg(loop1)) & "'")
            Else
                control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET Approved='0' WHERE AdID='" & component.FixWord(strReg(loop1)) & "'")
                control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET Approved='0' WHERE LinkID='" & component.FixWord(strReg(loop1)) & "'")
            End If
        Next loop1
    End Sub
#End Region
End Class
