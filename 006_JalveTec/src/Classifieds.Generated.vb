Option Strict Off
Option Explicit On

Imports System.Web

Partial Public Class clsOodleClassifieds

    ''' <summary>
    ''' Handles both steps of buying an ad. Without DoAction=Proceed it shows the total price and a
    ''' Proceed link carrying the same AdID, Quantity and CatID. With Proceed it marks Quantity
    ''' unsold rows as sold to the current user, rolls those rows back if it runs out, logs the
    ''' purchase and redirects to the Ordered page.
    ''' </summary>
    Public Function USR_Classifieds_Order() As String
        Dim ds As DataSet
        Dim ds2 As DataSet
        Dim ds3 As DataSet
        Dim output As New StringBlock
        Dim TotalPrice As Double = 0
        Dim CurrentQuanitity As Long = 0
        Dim RemovedProductAds As Long = 0
        Dim Counter As Long = 0

        Dim strContent As String = ""
        Dim intCounter As Int32
        Dim SoldAds As New ArrayList
        Dim PriorUsers As New ArrayList

        ' An anonymous visitor is sent to login with ComeBackTo set to this ad's Display page. The
        ' whole inner URL is encoded as one value, so its own query string survives the round
        ' trip.
        If component.Session_User_Name = "" Then
            component.Redirect("login.aspx?ComeBackTo=" & clsEncoding.UrlEncode("classifieds.aspx?DoAction=Display&CatID=" & component.Request("CatID", True) & "&AdID=" & component.Request("AdID", True) & "&ListUnder=" & component.Request("ListUnder", True)))
        End If

        component.Points_Check_Redirect(GetModuleID, "PostPurchaseItem")

        ds = New DataSet()
        ds2 = New DataSet()
        ds3 = New DataSet()

        ' Available stock is the number of unsold rows whose LinkID equals the requested AdID.
        ' Because the admin list treats an ad with LinkID=AdID as the main ad, the main ad's own
        ' row is counted too.
        ds = control.ExecuteSQL(1, "SELECT Count(AdID) AS Quantity FROM ClassifiedsAds WHERE LinkID='" & component.FixWord(component.Request("AdID", True)) & "' AND SoldOut='0'")
        CurrentQuanitity = component.openNull(ds.Tables(0).Rows(0).Item("Quantity"))

        ' Val turns a missing or non-numeric Quantity into 0, so it is rejected along with any
        ' quantity above stock. For example, with stock 3, Quantity 5 or "abc" redirects back with
        ' Error=Qty, while Quantity 2 passes.
        If Val(component.Request("Quantity", True)) > CurrentQuanitity Or Val(component.Request("Quantity", True)) = 0 Then
            component.Redirect("classifieds.aspx?DoAction=Display&AdID=" & clsEncoding.UrlEncode(component.Request("AdID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&Error=Qty")
        End If

        ds.Dispose()

        ds = control.ExecuteSQL(1, "SELECT Price FROM ClassifiedsAds WHERE AdID=@p0", component.Request("AdID", True))
        ' The price is taken from the main ad only and multiplied by the requested quantity. For
        ' example, a price of 12.5 with Quantity 3 gives 37.5, which is shown, logged and passed
        ' on as GrandTotal.
        TotalPrice = Val(component.openNull(ds.Tables(0).Rows(0).Item("Price"))) * Val(component.Request("Quantity", True))
        ds.Dispose()

        If component.Request("DoAction", True) = "Proceed" Then
            ' Each pass sells one row and queries again. The previous pass's UPDATE set
            ' SoldOut='1', so the next query no longer returns that row and picks another.
            For intCounter = 1 To Val(component.Request("Quantity", True))
                ' Linked copies other than the main ad are preferred. The main ad row is only
                ' taken once no unsold copy is left, so it is the last unit sold.
                ds2 = control.ExecuteSQL(1, "SELECT AdID,SoldUserID FROM ClassifiedsAds WHERE LinkID='" & component.FixWord(component.Request("AdID", True)) & "' AND AdID <> '" & component.FixWord(component.Request("AdID", True)) & "' AND SoldOut='0'")

                If ds2.Tables(0).Rows.Count = 0 Then
                    ds3 = control.ExecuteSQL(1, "SELECT AdID,SoldUserID FROM ClassifiedsAds WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "' AND SoldOut='0'")

                    If ds3.Tables(0).Rows.Count = 0 Then
                        ' Reaching here means an earlier pass may already have sold rows. Those
                        ' rows are restored before the error is returned, so a partial order
                        ' leaves no units marked sold.
                        Classifieds_Order_Undo(SoldAds, PriorUsers)
                        Return "<p class=""errorMsg"">" & component.LangText("This Item has been sold.", True) & "</p>"
                    Else
                        ' CurrentQuanitity is the count taken before the loop and is not lowered
                        ' as units are sold. This test therefore only catches stock that was
                        ' already empty when the order started.
                        If CurrentQuanitity > 0 Then
                            ' AdID and the previous SoldUserID are appended at the same index of
                            ' the two lists. Classifieds_Order_Undo relies on this pairing to put
                            ' each row back as it was.
                            SoldAds.Add(component.openNull(ds3.Tables(0).Rows(0).Item("AdID"), False))
                            PriorUsers.Add(component.openNull(ds3.Tables(0).Rows(0).Item("SoldUserID"), False))
                            control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET SoldUserID='" & component.Session_User_ID & "',SoldOut='1' WHERE AdID='" & component.openNull(ds3.Tables(0).Rows(0).Item("AdID"), True) & "'")
                        Else
                            Classifieds_Order_Undo(SoldAds, PriorUsers)
                            Return "<p class=""errorMsg"">" & component.LangText("This Item has been sold.", True) & "</p>"
                        End If
                    End If

                    ds3.Dispose()
                Else
                    If CurrentQuanitity > 0 Then
                        SoldAds.Add(component.openNull(ds2.Tables(0).Rows(0).Item("AdID"), False))
                        PriorUsers.Add(component.openNull(ds2.Tables(0).Rows(0).Item("SoldUserID"), False))
                        control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET SoldUserID='" & component.Session_User_ID & "',SoldOut='1' WHERE AdID='" & component.openNull(ds2.Tables(0).Rows(0).Item("AdID"), True) & "'")
                    Else
                        Classifieds_Order_Undo(SoldAds, PriorUsers)
                        Return "<p class=""errorMsg"">" & component.LangText("This Item has been sold.", True) & "</p>"
                    End If
                End If

                ds2.Dispose()
            Next
            ' The activity entry is written once, after every unit has been sold. It records the
            ' total price rather than one entry per unit.
            strContent = component.LangText("[[Username]] has bought a classified ad") & vbNewLine
            strContent &= component.LangText("Price: ~~" & component.Format_Currency(TotalPrice) & "~~") & vbNewLine
            component.Activity_Write("BUYCLASSAD", strContent, GetModuleID, component.Request("AdID", True), "", "")
            ' The Ordered page receives the same Quantity and the computed GrandTotal.
            component.Redirect("classifieds.aspx?DoAction=Ordered&AdID=" & clsEncoding.UrlEncode(component.Request("AdID", True)) & "&Quantity=" & clsEncoding.UrlEncode(component.Request("Quantity", True)) & "&GrandTotal=" & clsEncoding.UrlEncode(TotalPrice) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)))
        End If

        ' Reached only when DoAction is not Proceed. The Proceed link repeats AdID, Quantity and
        ' CatID, so the next request passes the same stock and quantity checks before anything is
        ' sold.
        output.Send("<b>" & component.LangText("Total Price", True) & "</b> " & component.Format_Currency(TotalPrice) & "<br/>")
        output.Send("<b>" & component.LangText("Note", True) & "</b> " & component.LangText("Shipping charges may apply depending on the seller and item you are ordering") & "<br/><br/>")
        output.Send(component.insHref("classifieds.aspx?DoAction=Proceed&AdID=" & clsEncoding.UrlEncode(component.Request("AdID", True)) & "&Quantity=" & clsEncoding.UrlEncode(component.Request("Quantity", True)) & "&GrandTotal=" & clsEncoding.UrlEncode(TotalPrice) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)), "Proceed with the order"))

        Return output.HTMLsource
    End Function

    ''' <summary>
    ''' Reverses the sales made so far in one order. Entry i of PriorUsers is the buyer recorded for
    ''' SoldAds(i) before this order, so each row gets back that value and SoldOut='0'. Empty lists
    ''' make this a no-op.
    ''' </summary>
    Private Sub Classifieds_Order_Undo(ByVal SoldAds As ArrayList, ByVal PriorUsers As ArrayList)
        For Counter As Int32 = 0 To SoldAds.Count - 1
            control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET SoldUserID=@p0,SoldOut='0' WHERE AdID=@p1", PriorUsers(Counter), SoldAds(Counter))
        Next
    End Sub

    ''' <summary>
    ''' Confirms a purchase to the buyer and notifies the seller. The ad is only found when its
    ''' SoldUserID is the current user. The seller's email and PayPal address come from Members, and
    ''' the seller is mailed the item, quantity, total and the buyer's email. The page always shows
    ''' the success text, even when no matching sale is found.
    ''' </summary>
    Public Function USR_Classifieds_Thanks() As String
        Dim ds As DataSet
        Dim ds2 As DataSet
        Dim output As New StringBlock
        Dim mailSubject As String = ""
        Dim mailContent As String = ""
        Dim PayPalAddress As String = ""
        Dim ItemName As String = ""
        Dim ToUserID As String = ""
        Dim GrandTotal As Double = 0


        ds = New DataSet()
        ' Matching on SoldUserID limits this to an ad sold to the signed-in user. Any other AdID
        ' yields no row, so no email is sent and no PayPal link is shown.
        ds = control.ExecuteSQL(1, "SELECT * FROM ClassifiedsAds WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "' AND SoldUserID='" & component.Session_User_ID & "'")

        If ds.Tables(0).Rows.Count > 0 Then
            ds2 = New DataSet()

            ToUserID = component.openNull(ds.Tables(0).Rows(0).Item("UserID"))

            ds2 = control.ExecuteSQL(1, "SELECT PayPal,EmailAddress FROM Members WHERE UserID='" & component.FixWord(ToUserID) & "'")

            If ds2.Tables(0).Rows.Count > 0 Then
                PayPalAddress = component.openNull(ds2.Tables(0).Rows(0).Item("PayPal"))
                ItemName = component.openNull(ds.Tables(0).Rows(0).Item("Title"))
                ' The total is computed again from the ad price and the Quantity in the request,
                ' the same way USR_Classifieds_Order computes it.
                GrandTotal = Val(component.openNull(ds.Tables(0).Rows(0).Item("Price"))) * Val(component.Request("Quantity", True))
                mailSubject = component.LangText("Someone has bought your product at ~~" & component.GetSiteName & "~~")
                mailContent = component.LangText("The following user has bought your product on our web site.") & "<br/><b>" & component.LangText("Item Name") & "</b> " & ItemName & "<br/>" _
                    & "<b>" & component.LangText("Quantity") & "</b> " & Val(component.Request("Quantity", True)) & "<br/>" _
                    & "<b>" & component.LangText("Grand Total") & "</b> " & component.Format_Currency(GrandTotal) & "<br/><br/>" _
                    & component.LangText("You and the buyer should contact each other within 5 business days from now, the buyers email address is") & " " & component.GetUserInformation("EmailAddress") & "<br/><br/>" _
                    & component.LangText("Thank you for posting your item on ~~" & component.GetSiteName & "~~")

                ' The seller's address is the recipient, and the buyer's own email address is
                ' passed next to it. The module's AdminEmailAddress setting is passed as well.
                component.Send_Email(component.openNull(ds2.Tables(0).Rows(0).Item("EmailAddress")), component.GetUserInformation("EmailAddress"), component.Setup(GetModuleID, "AdminEmailAddress"), mailSubject, mailContent, "")
            End If

            ds2.Dispose()
        End If

        ds.Dispose()

        output.Send("<p align=""center"">" & component.LangText("You have successfully bought an Item from one of our sellers.") & "</p>")
        ' When no sale matched, ToUserID is still empty, but the Contact the Seller link is built
        ' anyway.
        output.Send("<p align=""center""><a href=""messenger.aspx?DoAction=Compose&ToUsername=" & clsEncoding.UrlEncode(component.UserIDRead(ToUserID)) & """>" & component.LangText("Contact the Seller") & "</a></p>")

        ' The PayPal button only appears when the seller has a PayPal address on record.
        If PayPalAddress <> "" Then
            ' The amount is GrandTotal converted with its default string form, not with
            ' Format_Currency.
            output.Send("<p align=""center"">" & component.insHref("https://www.paypal.com/cwadmin/webscr?cmd=_xclick&business=" & clsEncoding.UrlEncode(PayPalAddress) & "&item_name=" & clsEncoding.UrlEncode(ItemName) & "&item_number=" & clsEncoding.UrlEncode(component.Request("AdID", True)) & "&amount=" & GrandTotal & "&no_shipping=0&no_note=1", "Pay seller via PayPal", "_blank") & "</p>")
        End If

        Return output.HTMLsource
    End Function

    ''' <summary>
    ''' Shows a feedback form or saves its result. Saving requires that the current user and
    ''' ToUserID are the seller and buyer of the ad or one of its linked copies, in either
    ''' direction. After a save attempt, the user's ad list is shown whether or not a row was
    ''' inserted.
    ''' </summary>
    Public Function USR_Classifieds_Rate() As String
        Dim output As New StringBlock
        Dim str As String

        If component.Request("DoAction", True) = "SaveRate" Then
            ' @p0 is used for both AdID and LinkID, @p1 is ToUserID and @p2 is the session user.
            ' The two OR branches let either side of the sale rate the other.
            Dim dsRate As DataSet = control.ExecuteSQL(1, "SELECT AdID FROM ClassifiedsAds WHERE (AdID=@p0 OR LinkID=@p0) AND ((UserID=@p1 AND SoldUserID=@p2) OR (UserID=@p2 AND SoldUserID=@p1))", component.Request("AdID", True), component.Request("ToUserID", True), component.Session_User_ID)
            ' The rating must be exactly one of the strings 1 to 5. Values such as "0", "6" or "
            ' 5" are not stored.
            If dsRate.Tables(0).Rows.Count > 0 AndAlso Array.IndexOf(New String() {"1", "2", "3", "4", "5"}, component.Request("Rating", True)) >= 0 Then
                ' FromUserID comes from the session, not from the form. Because of this, the pair
                ' check above cannot be bypassed by posting another sender.
                control.ExecuteSQL(0, "INSERT INTO ClassifiedsFeedback (FeedbackID, Message, AdID, ToUserID, FromUserID, BORS, Rating, DatePosted) VALUES('" & GetIdentity() & "','" & component.FixWord(component.Request("Comments", True)) & "', '" & component.FixWord(component.Request("AdID", True)) & "', '" & component.FixWord(component.Request("ToUserID", True)) & "', '" & component.Session_User_ID & "', '" & component.FixWord(component.Request("BORS", True)) & "', '" & component.FixWord(component.Request("Rating", True)) & "', '" & component.Format_Date(Now, 6) & "')")
            End If
            dsRate.Dispose()
            output.Send(USR_Classifieds_My_Ads())
            str = output.HTMLsource
        Else
            output.Send(component.startForm("classifieds.aspx?DoAction=SaveRate", "frmFeedback"))
            output.Send(component.insHidden("ToUserID", component.Request("ToUserID", True)))
            ' The request's SB value is carried into the form as BORS, which is stored with the
            ' feedback.
            output.Send(component.insHidden("BORS", component.Request("SB", True)))
            output.Send(component.insHidden("AdID", component.Request("AdID", True)))
            output.Send("<table>")
            output.Send("<tr>")
            output.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Rate a User") & "</b><br/><br/></td>")
            output.Send("</tr><tr>")
            output.Send("<td width=""80""><b>" & component.LangText("Rating") & "</b></td>")
            output.Send("<td><select name=""Rating"" class=""Dropdown"">")
            output.Send("<option value=""1"">" & component.LangText("1 - Horrible") & "</option>")
            output.Send("<option value=""2"">" & component.LangText("2 - Poor") & "</option>")
            output.Send("<option value=""3"">" & component.LangText("3 - Fair") & "</option>")
            output.Send("<option value=""4"">" & component.LangText("4 - Good") & "</option>")
            output.Send("<option value=""5"" selected>" & component.LangText("5 - Excellent") & "</option>")
            output.Send("</select></td>")
            output.Send("</tr><tr>")
            output.Send("<td width=""80""><b>" & component.LangText("Comments") & "</b></td>")
            output.Send("<td>" & component.insTextbox("Comments", "200", "255") & "</td>")
            output.Send("</tr><tr>")
            output.Send("<td colspan=""2"" align=""center"">" & component.InsButton("Leave Feedback", "javascript:document.frmFeedback.submit()") & "</td>")
            output.Send("</tr>")
            output.Send("</table>")
            str = output.HTMLsource
        End If

        Return str
    End Function

    ''' <summary>
    ''' Builds the admin list of main ads, meaning rows with LinkID=AdID, filtered by the module
    ''' filter and sorted newest first. It shows one page of rows with checkboxes, and the bulk
    ''' actions post back to the admin page.
    ''' </summary>
    Public Function ADM_Classified_Manage() As String
        Dim rsData As DataSet
        Dim strHTML As String
        Dim objStringBlock As New StringBlock
        Dim listCounter As Int32 = 0
        Dim listTitle As Int32 = 0
        Dim listStart As Int32 = 0
        Dim listPageSize As Int32 = 0
        Dim listRecordCount As Int32 = 0
        Dim listPageCount As Int32 = 0
        Dim listPage As Int32 = 0
        Dim listLink As String = ""
        Dim listDescription As String = ""

        Dim strWhereClause As String = ""

        Dim aryText As New ArrayList
        Dim aryValue As New ArrayList

        ' The Mod. prefix matches the alias given to ClassifiedsAds in the query below.
        strWhereClause = component.Filter_Where_Clause(GetModuleID, False, "Mod.")
        objStringBlock.Send(component.Filter_Effect(GetModuleID))

        rsData = New DataSet()
        rsData = control.ExecuteSQL(1, "SELECT Mod.* FROM ClassifiedsAds AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWhereClause & " AND Mod.LinkID=Mod.AdID") & " ORDER BY Mod.DatePosted DESC")

        If rsData.Tables(0).Rows.Count = 0 Then
            objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("No classified ads have been added.") & "</p>")
        Else
            ' Every row's checkbox is named AdID. ADM_Classified_Approve splits that posted value
            ' on commas.
            objStringBlock.Send(component.startForm("/cwadmin/admclassifieds.aspx?PortalID=" & component.intPortalID, "ClassifiedList", "post"))
            objStringBlock.Send(component.Filter_Inputs(GetModuleID))

            ' aryText and aryValue are paired by index. ApproveClassified and UnapproveClassified
            ' are the action values ADM_Classified_Approve tests.
            aryText.Add("Delete classifieds")
            aryValue.Add("DeleteClassified")
            aryText.Add("Approve classifieds")
            aryValue.Add("ApproveClassified")
            aryText.Add("Unapprove classifieds")
            aryValue.Add("UnapproveClassified")
            aryText.Add("Copy to category")
            aryValue.Add("CopyCategory")
            aryText.Add("Move to category")
            aryValue.Add("MoveCategory")

            objStringBlock.Send(component.drawFilterTable(aryText, aryValue, "ClassifiedList", True))

            objStringBlock.Send(component.startTable(GetModuleID))
            objStringBlock.Send(component.drawTitleBar("Manage Classified Ads", "5"))

            objStringBlock.Send(component.startRow())
            objStringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", , , " onclick=""checkAll(this.form);"""), True))
            objStringBlock.Send(component.drawColumn(2, 0, "Date Posted", True))
            objStringBlock.Send(component.drawColumn(3, 0, "Title", True))
            objStringBlock.Send(component.drawColumn(4, 0, "Description", True))
            objStringBlock.Send(component.drawColumn(5, 0, "Approved", True))
            objStringBlock.Send(component.endRow())

            listPage = Val(component.Request("Page", True))
            ' listPageSize is one less than the configured page size, because the row loop below
            ' includes both listStart and listEnd. For example, a setting of 20 gives listPageSize
            ' 19 and 20 rows per page.
            listPageSize = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1

            listRecordCount = rsData.Tables(0).Rows.Count
            listPageCount = listRecordCount / Math.Max(listPageSize, 1)

            If listRecordCount Mod 20 <> 0 Then
                listPageCount = listPageCount
            End If

            If listPage <= 1 Then
                listStart = 0
                listPage = 1
            Else
                ' This gives the zero-based first row of the page. For example, with listPageSize
                ' 19, page 2 gives 2*19-19+2-1=20 and page 3 gives 40.
                listStart = (listPage * listPageSize) - listPageSize + listPage - 1
            End If

            ' The end index is inclusive. For example, page 2 with listPageSize 19 covers rows 20
            ' to 39.
            Dim listEnd As Int32 = listStart + listPageSize

            ' A short last page is clamped to the final row index. For example, with 25 records,
            ' page 2 ends at 24 instead of 39. When listEnd equals the record count exactly, the
            ' Exit For below stops the loop instead.
            If listRecordCount < listEnd Then
                listEnd = listRecordCount - 1
            End If

            ' listTitle starts at 1 and is raised before each row, so the first data row passes 2
            ' to startRow and drawColumn.
            listTitle = 1

            For listCounter = listStart To listEnd
                If rsData.Tables(0).Rows.Count = listCounter Then
                    Exit For
                End If

                listTitle += 1

                listLink = "/cwadmin/admclassifieds.aspx?DoAction=ModifyAd&AdID=" & component.openNull(rsData.Tables(0).Rows(listCounter).Item("AdID")) & "&CatID=" & component.openNull(rsData.Tables(0).Rows(listCounter).Item("CatID")) & component.Filter_QueryString(GetModuleID, True) & "&PortalID=" & component.intPortalID
                ' HTML is stripped before the length check. Descriptions longer than 255
                ' characters are cut to 255 and " ..." is appended.
                listDescription = component.RemoveHTML(component.openNull(rsData.Tables(0).Rows(listCounter).Item("Description")))

                If Len(listDescription) > 255 Then
                    listDescription = Left(listDescription, 255) & " ..."
                End If

                objStringBlock.Send(component.startRow(listTitle))
                objStringBlock.Send(component.drawColumn(1, listTitle, component.insCheckbox("AdID", component.openNull(rsData.Tables(0).Rows(listCounter).Item("AdID"))), False))
                objStringBlock.Send(component.drawColumn(2, listTitle, component.openNull(rsData.Tables(0).Rows(listCounter).Item("DatePosted")), False, , , listLink))
                objStringBlock.Send(component.drawColumn(3, listTitle, component.openNull(rsData.Tables(0).Rows(listCounter).Item("Title")), False, , , listLink))
                objStringBlock.Send(component.drawColumn(4, listTitle, listDescription, False, , , listLink))
                objStringBlock.Send(component.drawColumn(5, listTitle, IIf(component.openBoolean(rsData.Tables(0).Rows(listCounter).Item("Approved")), component.LangText("Yes", True), component.LangText("No", True)), False, , , listLink))
                objStringBlock.Send(component.endRow())
            Next

            objStringBlock.Send(component.endTable)
            objStringBlock.Send(component.endForm())
            ' PageList receives the reduced listPageSize, the same value used to compute
            ' listStart.
            objStringBlock.Send(component.PageList(listRecordCount, listPageSize, listPage, "/cwadmin/admclassifieds.aspx?DoAction=ManageAds&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & component.Filter_QueryString(GetModuleID, False) & "&PortalID=" & CStr(component.intPortalID) & "&"))
        End If

        strHTML = objStringBlock.HTMLsource

        Return strHTML
    End Function

    ''' <summary>
    ''' Applies an approval state to each AdID in the comma-separated AdID value. Each ID updates
    ''' both the ad itself and every row linked to it, so a main ad and its copies change together.
    ''' Only DoAction=ApproveClassified sets Approved to 1; any other action sets it to 0.
    ''' </summary>
    Public Sub ADM_Classified_Approve()
        Dim Values() As String = Nothing

        Values = Split(component.Request("AdID", True), ",")

        For Counter As Int32 = 0 To UBound(Values)
            If component.Request("DoAction", True) = "ApproveClassified" Then
                control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET Approved='1' WHERE AdID='" & component.FixWord(Values(Counter)) & "'")
                control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET Approved='1' WHERE LinkID='" & component.FixWord(Values(Counter)) & "'")
            Else
                control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET Approved='0' WHERE AdID='" & component.FixWord(Values(Counter)) & "'")
                control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET Approved='0' WHERE LinkID='" & component.FixWord(Values(Counter)) & "'")
            End If
        Next
    End Sub
End Class
