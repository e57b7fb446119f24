Partial Public Class clsClassifieds

#Region "Global Variables"

#End Region

#Region "Display Functions"
    Public Function USR_Classifieds_Display() As String
        Dim Block As New StringBlock
        Dim sbRating As Long = 0
        Dim ratingCount As Long = 0
        Dim ratingValue As String = ""
        Dim sellerLocation As String = ""
        Dim sellerUserID As String = ""
        Dim qtyCount As Long = 0
        Dim rsRecord As DataSet
        Dim rsPages As DataSet
        Dim FeedbackActivity As String
        Dim PriceDisplay As Boolean = True
        Dim QuantityDisplay As Boolean = True

        FeedbackActivity = ""

        ' A request carrying Error=Qty gets a script alert before anything else is drawn, telling
        ' the buyer the order asked for more items than are available.
        If component.Request("Error", True) = "Qty" Then
            Block.Send("<script type=""text/javascript"" language=""JavaScript"">alert('" & component.LangText("You can not order more items then what is available.", True) & "')</Script>")
        End If

        rsRecord = New DataSet
        ' Prices and quantities are shown by default. They are hidden only for a category whose
        ' PRICE or QUANTITY key, followed by the CatID, holds exactly "No" in the first
        ' CUSTOMCLASS script row. Without a CatID, both stay visible.
        If component.Request("CatID", True) <> "" Then
            'only check ScriptText when CatID is supplied
            rsRecord = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='CUSTOMCLASS'")
            If rsRecord.Tables(0).Rows.Count > 0 Then
                If component.ParseXML("PRICE" & component.Request("CatID", True), component.openNull(rsRecord.Tables(0).Rows(0).Item("ScriptText"), False)) = "No" Then
                    PriceDisplay = False
                End If
                If component.ParseXML("QUANTITY" & component.Request("CatID", True), component.openNull(rsRecord.Tables(0).Rows(0).Item("ScriptText"), False)) = "No" Then
                    QuantityDisplay = False
                End If
            End If
            rsRecord.Dispose()
        End If

        ' The available quantity is the number of unsold ClassifiedsAds rows whose LinkID equals
        ' this AdID. COUNT always returns one row, so Rows(0) below exists even when nothing
        ' matches, and qtyCount is then 0.
        rsRecord = control.ExecuteSQL(1, "SELECT Count(AdID) AS Quantity FROM ClassifiedsAds WHERE LinkID='" & component.FixWord(component.Request("AdID", True)) & "' AND SoldOut='0'")
        qtyCount = component.openNull(rsRecord.Tables(0).Rows(0).Item("Quantity"), False)
        rsRecord.Dispose()

        ' The ad is joined to Members through UserID. An unknown AdID, or an ad whose seller has
        ' no member row, returns no rows and falls into the error branch.
        rsRecord = control.ExecuteSQL(1, "SELECT CA.*,M.Username FROM ClassifiedsAds AS CA,Members AS M WHERE CA.UserID=M.UserID AND CA.AdID='" & component.FixWord(component.Request("AdID", True)) & "'")
        If rsRecord.Tables(0).Rows.Count = 0 Then
            Block.Send(component.Error_Show(102))
        Else
            ' The points check runs on an ordinary view but not on the Posted=Y page that follows
            ' posting, which instead shows the success message below.
            If component.Request("Posted", True) <> "Y" Then
                component.Points_Check_Redirect(GetModuleID, "PostViewAd")
            End If
            ' The visit counter is raised after rsRecord was already read. The count shown further
            ' down is therefore the value before this view. For example, if Visits was 10, the
            ' page shows 10 while the table now holds 11.
            control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET Visits=Visits+1 WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "'")
            FeedbackActivity = component.LangText("[[Username]] has viewed a classified ad", True) & vbNewLine
            ' The title is placed between ~~ markers inside the text passed to LangText, as other
            ' values are passed to LangText throughout this method.
            FeedbackActivity = FeedbackActivity & component.LangText("Title: ~~" & component.openNull(rsRecord.Tables(0).Rows(0).Item("Title"), False) & "~~", True) & vbNewLine

            'inserts feed back into activity
            component.Activity_Write("VIEWCLASSAD", FeedbackActivity, GetModuleID, component.Request("AdID", True), "", "")

            If component.Request("Posted", True) = "Y" Then
                Block.Send("<p class=""successMsg"">" & component.LangText("You have successfully posted an ad on our website.", True) & "</p>")
            End If

            ' The seller's ID is kept so the custom-field display can be given the ad owner's ID.
            sellerUserID = component.openNull(rsRecord.Tables(0).Rows(0).Item("UserID"), False)

            Block.Send("<table width=""95%"" class=""Table"">")
            Block.Send(component.drawTitleBar(component.openNull(rsRecord.Tables(0).Rows(0).Item("Title"), False), "1", "", False, "", True))
            Block.Send("<tr class=""TableHeader""><td align=""center""><b>" & component.LangText("Item #", True) & " " & component.openNull(rsRecord.Tables(0).Rows(0).Item("AdID"), False) & "</b></td></tr></table><br/>")
            Block.Send("<table width=""95%"">")
            Block.Send("</tr><tr><td valign=""top"">")
            Block.Send("<table width=""100%"">")
            If PriceDisplay Then
                Block.Send("<tr>")
                Block.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Unit Price", True) & "</b></td>")
                Block.Send("<td>" & component.Format_Currency(component.openNull(rsRecord.Tables(0).Rows(0).Item("Price"), False)) & "</td>")
                Block.Send("</tr>")
            End If
            If QuantityDisplay Then
                Block.Send("<tr>")
                Block.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Quantity", True) & "</b></td>")
                Block.Send("<td>" & qtyCount & "</td>")
                Block.Send("</tr>")
            End If

            ' The Contact Member row appears only when the module's ClassifiedNoUser setting is
            ' not "Yes" and the viewer passes the ClassifiedContact security key. The username is
            ' URL-encoded in the messenger link but shown as the link text as read.
            If component.Setup(GetModuleID, "ClassifiedNoUser") <> "Yes" And component.CompareKeys(component.Security("ClassifiedContact"), True, "") Then
                Block.Send("<tr>")
                Block.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Contact Member", True) & "</b></td>")
                Block.Send("<td>" & component.insHref("messenger.aspx?DoAction=Compose&ToUsername=" & clsEncoding.UrlEncode(component.openNull(rsRecord.Tables(0).Rows(0).Item("Username"), False)), component.openNull(rsRecord.Tables(0).Rows(0).Item("Username"), False), "", False, "", "", "", "", "", True, "") & "</td>")
                Block.Send("</tr>")
            End If
            'call the custom field display
            Block.Send("<tr><td colspan=""2"">")
            Block.Send(component.Custom_Fields_Display(sellerUserID, component.Request("AdID", True), GetModuleID))
            Block.Send("</td></tr>")

            'seller feedback
            Block.Send("<tr>")
            rsPages = New DataSet
            ' Each feedback row addressed to the seller adds its Rating to sbRating and one to
            ' ratingCount, so the pair gives a plain average.
            rsPages = control.ExecuteSQL(1, "SELECT * FROM ClassifiedsFeedback WHERE ToUserID='" & component.openNull(rsRecord.Tables(0).Rows(0).Item("UserID"), True) & "'")
            If rsPages.Tables(0).Rows.Count > 0 Then
                For Each dbRow As DataRow In rsPages.Tables(0).Rows
                    sbRating = sbRating + CLng(component.openNull(dbRow.Item("Rating"), False))
                    ratingCount = ratingCount + 1
                Next
            End If
            rsPages.Dispose()
            ' A ratingCount of zero takes this branch, so the division below never divides by
            ' zero.
            If ratingCount = 0 Then
                Block.Send("<td colspan=""2"" valign=""top""><b>" & component.LangText("This user has not been rated yet.", True) & "</b></td>")
            Else
                ' Both operands are Long, but / in VB yields a Double. For example, ratings 5, 4
                ' and 4 give 13 / 3, about 4.33, shown with FormatNumber's default number of
                ' decimals.
                ratingValue = FormatNumber(sbRating / ratingCount)
                ' The rating links to the feedback page and carries the seller, the ad, and the
                ' current CatID and BackPage. This lets the feedback page lead back to this view.
                Block.Send("<td colspan=""2"" valign=""top"">" & component.insHref("classifieds.aspx?DoAction=Feedback&UserID=" & component.openNull(rsRecord.Tables(0).Rows(0).Item("UserID"), False) & "&AdID=" & component.openNull(rsRecord.Tables(0).Rows(0).Item("AdID"), False) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&BackPage=" & clsEncoding.UrlEncode(component.Request("BackPage", True)), component.LangText("Seller rating is a ~~" & ratingValue & "~~", True), "", False, "", "", "", "", "", True, "") & "</td>")
            End If
            Block.Send("</tr></table></td>")

            Block.Send("<td valign=""top"">")
            Block.Send("<table width=""100%"">")
            rsPages = control.ExecuteSQL(1, "SELECT * FROM Members WHERE UserID='" & component.openNull(rsRecord.Tables(0).Rows(0).Item("UserID"), True) & "'")
            If rsPages.Tables(0).Rows.Count = 0 Then
                sellerLocation = ""
            Else
                ' Location is built from the member's City and State. Both present gives "City,
                ' State", only one gives that one alone, and neither, or no member row, leaves it
                ' empty.
                If component.openNull(rsPages.Tables(0).Rows(0).Item("City"), False) <> "" And component.openNull(rsPages.Tables(0).Rows(0).Item("State"), False) <> "" Then
                    sellerLocation = component.openNull(rsPages.Tables(0).Rows(0).Item("City"), False) & ", " & component.openNull(rsPages.Tables(0).Rows(0).Item("State"), False)
                ElseIf component.openNull(rsPages.Tables(0).Rows(0).Item("City"), False) <> "" And component.openNull(rsPages.Tables(0).Rows(0).Item("State"), False) = "" Then
                    sellerLocation = component.openNull(rsPages.Tables(0).Rows(0).Item("City"), False)
                ElseIf component.openNull(rsPages.Tables(0).Rows(0).Item("City"), False) = "" And component.openNull(rsPages.Tables(0).Rows(0).Item("State"), False) <> "" Then
                    sellerLocation = component.openNull(rsPages.Tables(0).Rows(0).Item("State"), False)
                Else
                    sellerLocation = ""
                End If
            End If
            rsPages.Dispose()
            Block.Send("<tr>")
            Block.Send("<td width=""100"" valign=""top""><b>" & component.LangText("Location", True) & "</b></td>")
            ' Only the location is HTML-encoded here. The other values in this table are written
            ' as returned by openNull.
            Block.Send("<td>" & System.Web.HttpUtility.HtmlEncode(sellerLocation) & "</td>")
            Block.Send("</tr><tr>")
            Block.Send("<td width=""100"" valign=""top""><b>" & component.LangText("Date Posted", True) & "</b></td>")
            Block.Send("<td>" & component.openNull(rsRecord.Tables(0).Rows(0).Item("DatePosted"), False) & "</td>")
            Block.Send("</tr>")
            Block.Send("</table></td>")

            Block.Send("</tr><tr>")
            Block.Send("<td align=""center"" colspan=""2""><br/>" & component.LangText("This ad has been viewed ~~" & component.openNull(rsRecord.Tables(0).Rows(0).Item("Visits"), False) & "~~ times", True) & "</td>")
            Block.Send("</tr>")
            Block.Send("</table>")

            Block.Send("<br/>")
            Block.Send("<table class=""Table"" width=""95%"">")
            Block.Send("<tr class=""TableHeader"">")
            Block.Send("<td align=""center""><b>" & component.LangText("Description", True) & "</b></td>")
            Block.Send("</tr>")
            Block.Send("</table>")

            Block.Send("<br/>")
            Block.Send("<table class=""Table"" width=""95%"">")
            Block.Send("<tr>")
            Block.Send("<td valign=""top"">" & component.openNull(rsRecord.Tables(0).Rows(0).Item("Description"), False) & "</td>")
            Block.Send("</tr>")
            Block.Send("</table>")
            Block.Send("<br/><br/>")
            ' The buy form is drawn only when the module's ClassifiedBuy setting equals "No". The
            ' hidden Price, AdID, CatID and ListUnder fields are posted with it to the BuyNow
            ' action.
            If component.Setup(GetModuleID, "ClassifiedBuy") = "No" Then
                Block.Send("<table class=""Table"" width=""95%"">")
                Block.Send(component.startForm("classifieds.aspx?DoAction=BuyNow", "frmBuy", "post", False, "", ""))
                Block.Send(component.insHidden("Price", component.openNull(rsRecord.Tables(0).Rows(0).Item("Price"), False), ""))
                Block.Send(component.insHidden("AdID", component.openNull(rsRecord.Tables(0).Rows(0).Item("AdID"), False), ""))
                Block.Send(component.insHidden("CatID", component.Request("CatID", True), ""))
                Block.Send(component.insHidden("ListUnder", component.Request("ListUnder", True), ""))

                ' With two or more units available and quantities shown, the buyer gets a Quantity
                ' textbox that defaults to 1. Otherwise the form posts a hidden Quantity of 1.
                If qtyCount >= 2 And QuantityDisplay Then
                    Block.Send("<tr>")
                    If qtyCount > 0 And QuantityDisplay Then
                        Block.Send("<td valign=""top"" align=""right""><b>" & component.LangText("Quantity to Order", True) & "</b> " & component.insTextbox("Quantity", "40", "2", "1", "Textbox", "", "", "", "", "") & IIf(PriceDisplay = True, "<br/>" & component.Format_Currency(component.openNull(rsRecord.Tables(0).Rows(0).Item("Price"), False)) & " " & component.LangText("for 1", True), "") & "<br/><br/>" & component.InsButton("Buy Now", "javascript:document.frmBuy.submit()", "", "", "", "", "") & "</td>")
                    End If
                    Block.Send("</tr>")
                Else
                    Block.Send("<tr>")
                    ' When qtyCount is 0, the row is left empty, so no Buy Now button appears for
                    ' a sold-out ad. The price is included only when PriceDisplay is set.
                    If qtyCount > 0 Then
                        Block.Send("<td valign=""top"" align=""right"">" & IIf(PriceDisplay = True, "<b>" & component.Format_Currency(component.openNull(rsRecord.Tables(0).Rows(0).Item("Price"), False)) & "</b>", "") & "" & component.insHidden("Quantity", "1", "") & "<br/><br/>" & component.InsButton("Buy Now", "javascript:document.frmBuy.submit()", "", "", "", "", "") & "</td>")
                    End If
                    Block.Send("</tr>")

                End If
                Block.Send("</table>")
                Block.Send(component.endForm())
            End If

            ' The ad's uploaded images are added after the buy form and outside every table above,
            ' in both the buy and no-buy cases.
            Block.Send(component.Upload_Image_Display(component.openNull(rsRecord.Tables(0).Rows(0).Item("AdID"), False), GetModuleID, "", False, False))
        End If

        ' rsRecord is disposed on both paths, whether the ad was found or not, before the
        ' assembled HTML is returned.
        rsRecord.Dispose()

        Return Block.HTMLsource

    End Function
#End Region

End Class
