Imports System.Web
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports System.Web.UI


Partial Public Class clsOodleClassifieds

#Region "Variable Declaration"
#End Region

#Region "End User Functions"

    ''' <summary>
    ''' Renders one ad's detail page from the AdID request value. It counts the unsold linked units,
    ''' loads the ad with its seller's username, then counts the view and logs activity. It then
    ''' emits price, quantity, contact, custom fields, seller rating, location, description, an
    ''' optional buy form and the ad's images. An AdID with no matching ad yields only error 102.
    ''' </summary>
    Function USR_Classifieds_Display() As String
        'Variable Declaration
        Dim mySB As New StringBlock
        ' Total and RatingCount hold the sum and the number of the seller's feedback ratings, from
        ' which the average is formed.
        Dim Total As Long = 0
        Dim RatingCount As Long = 0
        Dim AverageFull As String = ""
        Dim MemberLocation As String = ""
        Dim UserID As String = ""
        ' Quantity is the number of unsold ads whose LinkID is this AdID. Each such row counts as
        ' one available unit.
        Dim Quantity As Long = 0
        Dim ActivityLog As String = ""
        Dim ShowPrice As Boolean = True
        Dim ShowQuantity As Boolean = True
        Dim scripts As DataSet
        Dim lookupData As DataSet

        'Alert no more than the quantity conditions
        If component.Request("Error", True) = "Qty" Then mySB.Send("<script type=""text/javascript"" language=""JavaScript"">alert('" & component.LangText("You can not order more items then what is available.", True) & "')</Script>")

        'Check for cat custom conditions 
        scripts = New DataSet
        ' This is the same per-category rule as the listing, checked for two keys. PRICE or
        ' QUANTITY followed by the CatID, read from the first CUSTOMCLASS script, hides the price
        ' or quantity row when its value is "No".
        If component.Request("CatID", True) <> "" Then
            scripts = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='CUSTOMCLASS'")
            If scripts.Tables(0).Rows.Count > 0 Then
                If component.ParseXML("PRICE" & component.Request("CatID", True), component.openNull(scripts.Tables(0).Rows(0).Item("ScriptText"), False)) = "No" Then ShowPrice = False
                If component.ParseXML("QUANTITY" & component.Request("CatID", True), component.openNull(scripts.Tables(0).Rows(0).Item("ScriptText"), False)) = "No" Then ShowQuantity = False
            End If
            scripts.Dispose()
        End If

        'Check Quantity
        scripts = control.ExecuteSQL(1, "SELECT Count(AdID) AS Quantity FROM ClassifiedsAds WHERE LinkID='" & component.FixWord(component.Request("AdID", True)) & "' AND SoldOut='0'")
        ' COUNT returns one row even when nothing matches, so Quantity becomes 0 rather than the
        ' read failing.
        Quantity = component.openNull(scripts.Tables(0).Rows(0).Item("Quantity"), False)
        scripts.Dispose()

        'Get the ad
        scripts = control.ExecuteSQL(1, "SELECT CA.*,M.Username FROM ClassifiedsAds AS CA,Members AS M WHERE CA.UserID=M.UserID AND CA.AdID='" & component.FixWord(component.Request("AdID", True)) & "'")

        'Check to see if post exists
        If scripts.Tables(0).Rows.Count = 0 Then
            ' Only the error is shown. The permission check, view counter, activity log and all ad
            ' markup are skipped.
            mySB.Send(component.Error_Show(102))
        Else

            'Check Permissions
            If component.Request("Posted", True) <> "Y" Then Call component.Points_Check_Redirect(GetModuleID, "PostViewAd")

            'Updating views
            control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET Visits=Visits+1 WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "'")

            'Log Activity
            ActivityLog = component.LangText("[[Username]] has viewed a classified ad", True) & vbCrLf
            ' The activity text has a line with the viewer placeholder and a line with the ad
            ' title. It is written under VIEWCLASSAD keyed by the AdID.
            ActivityLog = ActivityLog & component.LangText("Title: ~~" & component.openNull(scripts.Tables(0).Rows(0).Item("Title"), False) & "~~", True) & vbCrLf
            Call component.Activity_Write("VIEWCLASSAD", ActivityLog, GetModuleID, component.Request("AdID", True), "", "")

            'Show success message
            If component.Request("Posted", True) = "Y" Then mySB.Send("<p class=""successMsg"">" & component.LangText("You have successfully posted an ad on our website.", True) & "</p>")

            'Getting UserID
            UserID = component.openNull(scripts.Tables(0).Rows(0).Item("UserID"), False)

            ' The layout is a title table with the item number, then a two-cell table with details
            ' on the left and location on the right. Description, buy form and images follow.
            mySB.Send("<table width=""95%"" class=""Table"">")

            'Draws the header for Ads Name 
            mySB.Send(component.drawTitleBar(component.openNull(scripts.Tables(0).Rows(0).Item("Title"), False), "1", "", False, "", True))

            mySB.Send("<tr class=""TableHeader"">")
            mySB.Send("<td align=""center""><b>" & component.LangText("Item #", True) & " " & component.openNull(scripts.Tables(0).Rows(0).Item("AdID"), False) & "</b></td>")
            mySB.Send("</tr></table><br/>")

            mySB.Send("<table width=""95%"">")
            mySB.Send("</tr><tr>")

            'Left cell
            mySB.Send("<td valign=""top"">")

            mySB.Send("<table width=""100%"">")


            'Show price
            If ShowPrice = True Then
                mySB.Send("<tr>")
                mySB.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Unit Price", True) & "</b></td>")
                mySB.Send("<td>" & component.Format_Currency(component.openNull(scripts.Tables(0).Rows(0).Item("Price"), False)) & "</td>")
                mySB.Send("</tr>")
            End If

            ' The quantity shown is the count of unsold linked units, not a stored field.
            If ShowQuantity = True Then
                mySB.Send("<tr>")
                mySB.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Quantity", True) & "</b></td>")
                mySB.Send("<td>" & Quantity & "</td>")
                mySB.Send("</tr>")
            End If

            'Contact member
            If component.Setup(GetModuleID, "ClassifiedNoUser") <> "Yes" And component.CompareKeys(component.Security("ClassifiedContact"), True, "") = True Then
                ' This row appears only when seller names are enabled (ClassifiedNoUser is not
                ' "Yes") and the viewer passes the ClassifiedContact security check. It links to
                ' the messenger compose page addressed to the seller's username.
                mySB.Send("<tr>")
                mySB.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Contact Member", True) & "</b></td>")
                mySB.Send("<td>" & component.insHref("messenger.aspx?DoAction=Compose&ToUsername=" & clsEncoding.UrlEncode(component.openNull(scripts.Tables(0).Rows(0).Item("Username"), False)), component.openNull(scripts.Tables(0).Rows(0).Item("Username"), False), "", False, "", "", "", "", "", True, "") & "</td>")
                mySB.Send("</tr>")
            End If

            mySB.Send("<tr><td colspan=""2"">")
            ' Custom field values for this ad and its owner go in a full-width row.
            mySB.Send(component.Custom_Fields_Display(UserID, component.Request("AdID", True), GetModuleID))
            mySB.Send("</td></tr>")
            mySB.Send("<tr>")

            lookupData = New DataSet
            ' Every feedback row addressed to the seller is counted, and each Rating is converted
            ' with CLng before it is summed.
            lookupData = control.ExecuteSQL(1, "SELECT * FROM ClassifiedsFeedback WHERE ToUserID='" & component.openNull(scripts.Tables(0).Rows(0).Item("UserID"), True) & "'")
            If lookupData.Tables(0).Rows.Count > 0 Then
                For Each feedback As DataRow In lookupData.Tables(0).Rows
                    Total = Total + CLng(component.openNull(feedback.Item("Rating"), False))
                    RatingCount = RatingCount + 1
                Next
            End If
            lookupData.Dispose()
            ' With no feedback rows RatingCount stays 0, which keeps the division below from
            ' running.
            If RatingCount = 0 Then
                mySB.Send("<td colspan=""2"" valign=""top""><b>" & component.LangText("This user has not been rated yet.", True) & "</b></td>")
            Else
                ' For example, ratings 5, 4 and 4 give 13 / 3, which FormatNumber prints rounded
                ' as 4.33.
                AverageFull = FormatNumber(Total / RatingCount)

                ' The rating text links to the seller's feedback page, passing the seller, the ad,
                ' the CatID and the BackPage along.
                mySB.Send("<td colspan=""2"" valign=""top"">" & component.insHref("classifieds.aspx?DoAction=Feedback&UserID=" & component.openNull(scripts.Tables(0).Rows(0).Item("UserID"), False) & "&AdID=" & component.openNull(scripts.Tables(0).Rows(0).Item("AdID"), False) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&BackPage=" & clsEncoding.UrlEncode(component.Request("BackPage", True)), component.LangText("Seller rating is a ~~" & AverageFull & "~~", True), "", False, "", "", "", "", "", True, "") & "</td>")

            End If
            mySB.Send("</tr></table></td>")
            'Right cell
            mySB.Send("<td valign=""top"">")

            mySB.Send("<table width=""100%"">")

            lookupData = control.ExecuteSQL(1, "SELECT * FROM Members WHERE UserID='" & component.openNull(scripts.Tables(0).Rows(0).Item("UserID"), True) & "'")
            If lookupData.Tables(0).Rows.Count = 0 Then
                MemberLocation = ""
            Else
                ' Location is "City, State" when both are set, otherwise whichever one is set,
                ' otherwise empty. It is HTML-encoded before output.
                If component.openNull(lookupData.Tables(0).Rows(0).Item("City"), False) <> "" And component.openNull(lookupData.Tables(0).Rows(0).Item("State"), False) <> "" Then
                    MemberLocation = component.openNull(lookupData.Tables(0).Rows(0).Item("City"), False) & ", " & component.openNull(lookupData.Tables(0).Rows(0).Item("State"), False)
                ElseIf component.openNull(lookupData.Tables(0).Rows(0).Item("City"), False) <> "" And component.openNull(lookupData.Tables(0).Rows(0).Item("State"), False) = "" Then
                    MemberLocation = component.openNull(lookupData.Tables(0).Rows(0).Item("City"), False)
                ElseIf component.openNull(lookupData.Tables(0).Rows(0).Item("City"), False) = "" And component.openNull(lookupData.Tables(0).Rows(0).Item("State"), False) <> "" Then
                    MemberLocation = component.openNull(lookupData.Tables(0).Rows(0).Item("State"), False)
                Else
                    MemberLocation = ""
                End If

            End If
            lookupData.Dispose()

            mySB.Send("<tr>")
            mySB.Send("<td width=""100"" valign=""top""><b>" & component.LangText("Location", True) & "</b></td>")
            mySB.Send("<td>" & HttpUtility.HtmlEncode(MemberLocation) & "</td>")
            mySB.Send("</tr><tr>")
            mySB.Send("<td width=""100"" valign=""top""><b>" & component.LangText("Date Posted", True) & "</b></td>")
            mySB.Send("<td>" & component.openNull(scripts.Tables(0).Rows(0).Item("DatePosted"), False) & "</td>")
            mySB.Send("</tr>")
            mySB.Send("</table></td>")
            mySB.Send("</tr><tr>")
            ' Visits comes from the row read before the UPDATE, so the count shown leaves out this
            ' view. An ad read with 41 visits shows 41 while the stored value becomes 42.
            mySB.Send("<td align=""center"" colspan=""2""><br/>" & component.LangText("This ad has been viewed ~~" & component.openNull(scripts.Tables(0).Rows(0).Item("Visits"), False) & "~~ times", True) & "</td>")
            mySB.Send("</tr>")
            mySB.Send("</table>")

            mySB.Send("<br/>")

            'Item Description 
            mySB.Send("<table class=""Table"" width=""95%"">")
            mySB.Send("<tr class=""TableHeader"">")
            mySB.Send("<td align=""center""><b>" & component.LangText("Description", True) & "</b></td>")
            mySB.Send("</tr>")
            mySB.Send("</table>")

            mySB.Send("<br/>")

            mySB.Send("<table class=""Table"" width=""95%"">")
            mySB.Send("<tr>")
            mySB.Send("<td valign=""top"">" & component.openNull(scripts.Tables(0).Rows(0).Item("Description"), False) & "</td>")
            mySB.Send("</tr>")
            mySB.Send("</table>")

            mySB.Send("<br/><br/>")
            ' The buy form is drawn only when the ClassifiedBuy setup value is "No". It posts
            ' Price, AdID, CatID, ListUnder and a Quantity to the BuyNow action.
            If component.Setup(GetModuleID, "ClassifiedBuy") = "No" Then
                mySB.Send("<table class=""Table"" width=""95%"">")
                mySB.Send(component.startForm("classifieds.aspx?DoAction=BuyNow", "frmBuy", "post", False, "", ""))
                mySB.Send(component.insHidden("Price", component.openNull(scripts.Tables(0).Rows(0).Item("Price"), False), ""))
                mySB.Send(component.insHidden("AdID", component.openNull(scripts.Tables(0).Rows(0).Item("AdID"), False), ""))
                mySB.Send(component.insHidden("CatID", component.Request("CatID", True), ""))
                mySB.Send(component.insHidden("ListUnder", component.Request("ListUnder", True), ""))
                ' With two or more units and quantity shown, the buyer types a quantity starting
                ' at 1. Otherwise a hidden Quantity of 1 is posted, and with no units left the row
                ' stays empty and no Buy Now button appears.
                If Quantity >= 2 And ShowQuantity = True Then
                    mySB.Send("<tr>")
                    If Quantity > 0 And ShowQuantity = True Then
                        mySB.Send("<td valign=""top"" align=""right""><b>" & component.LangText("Quantity to Order", True) & "</b> " & component.insTextbox("Quantity", "40", "2", "1", "Textbox", "", "", "", "", "") & CStr(IIf(ShowPrice = True, "<br/>" & component.Format_Currency(component.openNull(scripts.Tables(0).Rows(0).Item("Price"), False)) & " " & component.LangText("for 1", True), "")) & "<br/><br/>")
                        ' The button submits the form by its name, so it relies on the frmBuy name
                        ' given to startForm.
                        mySB.Send(component.InsButton("Buy Now", "javascript:document.frmBuy.submit()", "", "", "", "", "") & "</td>")
                    End If
                    mySB.Send("</tr>")
                Else
                    mySB.Send("<tr>")
                    If Quantity > 0 Then
                        mySB.Send("<td valign=""top"" align=""right"">" & CStr(IIf(ShowPrice = True, "<b>" & component.Format_Currency(component.openNull(scripts.Tables(0).Rows(0).Item("Price"), False)) & "</b>", "")))
                        mySB.Send(component.insHidden("Quantity", "1", ""))
                        mySB.Send("<br/><br/>")
                        mySB.Send(component.InsButton("Buy Now", "javascript:document.frmBuy.submit()", "", "", "", "", "") & "</td>")
                    End If
                    mySB.Send("</tr>")
                End If
                mySB.Send("</table>")
                mySB.Send(component.endForm())
            End If

            ' The ad's images are appended last, outside the tables above.
            mySB.Send(component.Upload_Image_Display(component.openNull(scripts.Tables(0).Rows(0).Item("AdID"), False), GetModuleID, "", False, False))

        End If
        ' The ad dataset is disposed on both paths, whether or not the ad was found.
        scripts.Dispose()

        USR_Classifieds_Display = mySB.HTMLsource
    End Function

#End Region

End Class
