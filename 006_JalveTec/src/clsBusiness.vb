Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Text.RegularExpressions

Public Class clsBusiness

    ''' <summary>
    ''' Database gateway shared by every method here. ExecuteSQL is called with 1 for SELECT
    ''' statements whose DataSet is read, and with 0 for UPDATE and DELETE statements whose result
    ''' is ignored.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Helper used for almost everything else: request values, settings, security keys, HTML
    ''' builders, redirects, uploads, pricing and activity logging. Most output strings pass through
    ''' it.
    ''' </summary>
    Dim component As New clsFunctions

    ''' <summary>
    ''' Module identifier passed to Setup, uploads, pricing, points, comments and ratings throughout
    ''' the class. PUB_Business_Newest_Featured repeats the same value as the literal '20' inside
    ''' its SQL, so the two must change together.
    ''' </summary>
    Const GetModuleID As Long = 20

    ''' <summary>
    ''' BUSINESS : USER INTERFACE [REDIRECT]>Redirect to the selected business URL.
    ''' </summary>
    ''' <remarks>BusinessID</remarks>   
    Sub USR_Business_Redirect()

        Dim RS As New DataSet
        ' Reads only the SiteURL of the row whose BusinessID matches the request.
        ' PUB_Business_Save writes the same request fields into every category copy of a listing,
        ' so a primary or a copy id gives the same address.
        RS = control.ExecuteSQL(1, "SELECT SiteURL FROM BusinessListings WHERE BusinessID='" & component.FixWord(component.Request("BusinessID", True)) & "'")

        ' When no row matches, nothing happens and the caller carries on rendering its page.
        If RS.Tables(0).Rows.Count > 0 Then

            ' Points are checked under the same PostViewBusiness action that USR_Business_Display
            ' uses, and before the redirect, so leaving through a Visit button is treated like
            ' viewing the listing.
            component.Points_Check_Redirect(GetModuleID, "PostViewBusiness")
            ' Get_URL receives the stored address. Visits is not incremented here; only
            ' USR_Business_Display increments it.
            component.Redirect(component.Get_URL(component.openNull(RS.Tables(0).Rows(0).Item("SiteURL"))))

        End If

        RS.Dispose()

    End Sub

    ''' <summary>
    ''' Landing page for the directory: the module's category layout, then the ten newest listings
    ''' when BusinessDisplayNewest is "Yes". It passes fromHome as False, so no Read More link is
    ''' added.
    ''' </summary>
    Function USR_Business_Main() As String

        Dim sb As New StringBlock
        sb.Send(component.Category_Layout_Load(GetModuleID, "businesses.aspx"))

        If component.Setup(GetModuleID, "BusinessDisplayNewest") = "Yes" Then sb.Send(PUB_Business_Newest(10, False))

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Lists the approved listings of the requested CatID one page at a time, featured listings
    ''' first and then by name. Listings appear one per block, or two per table row when
    ''' Business2Col is "Yes". Page links follow, and they return to the same category.
    ''' </summary>
    Function USR_Business_Category() As String

        Dim sb As New StringBlock
        Dim strHRef As String = ""
        Dim intPage As Integer = 0
        Dim i As Integer = 0
        Dim intRecordCount As Integer = 0
        Dim intPerPage As Integer = 0
        Dim intPageCount As Integer = 0
        Dim intStart As Integer = 0
        Dim intEnd As Integer = 0
        Dim intCount As Integer = 0
        Dim RS As DataSet
        ' "Yes" switches the loop below to the two-column table; any other value writes listings
        ' one after another.
        Dim CurFormat As String = component.Setup(GetModuleID, "Business2Col")

        sb.Send(component.Category_Layout_Load(GetModuleID, "businesses.aspx"))

        RS = New DataSet
        ' Visibility rule: a shared category (Sharing='1') shows listings from every portal, an
        ' unshared one only listings whose PortalID is the current portal. USR_Business_List later
        ' reads Highlight, BoldTitle and FileName, which are not in the explicit column list, so
        ' they must come from the generated Pricing_Select_Tables_SQL and Upload_SQL_Select
        ' fragments.
        RS = control.ExecuteSQL(1, "SELECT " & component.Pricing_Select_Tables_SQL("BL.LinkID", GetModuleID, True) & ",BL.BusinessID,BL.DatePosted,BL.BusinessName,BL.Description,BL.CatID,BL.SiteURL,BL.PhoneNumber,BL.FaxNumber,BL.ContactEmail,BL.Visits,BL.City,BL.State,BL.ZipCode,BL.ContactEmail,BL.Country,BL.Address,CAT.ListUnder,(SELECT TOP 1 Username FROM Members WHERE UserID=BL.UserID)," & component.Upload_SQL_Select("BL.LinkID", GetModuleID, "1", "FileName", "") & " FROM BusinessListings AS BL, Categories AS CAT WHERE BL.CatID=CAT.CatID AND BL.Approved='1' AND (CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1' OR CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='0' AND BL.PortalID='" & component.intPortalID & "') ORDER BY Featured DESC,BL.BusinessName")

        ' Val turns a missing or non-numeric Page into 0, which the check below treats as page 1.
        intPage = Val(component.Request("Page", True))
        ' One less than RecPerAPage, because intStart to intEnd is an inclusive range. A page
        ' therefore spans intPerPage + 1 rows, that is, RecPerAPage rows.
        intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        intRecordCount = RS.Tables(0).Rows.Count
        intPageCount = If(intPerPage > 0, intRecordCount / intPerPage, 0)
        If intRecordCount Mod 20 <> 0 Then
            intPageCount = intPageCount
        End If

        ' Worked example with RecPerAPage 10, so intPerPage is 9. Page 1 starts at 0 and ends at
        ' 9. Page 3 gives 3*9 - 9 + 3 - 1 = 20 and ends at 29: ten rows, the same as (page - 1) *
        ' RecPerAPage.
        If intPage <= 1 Then
            intStart = 0
            intPage = 1
        Else
            intStart = intPage * intPerPage - intPerPage + intPage - 1
        End If

        intEnd = intStart + intPerPage

        ' Clamps the last page. With 25 records on page 3, intEnd 29 becomes 24. When the count
        ' equals intEnd exactly, for example 29 records, there is no clamp, and the Rows.Count = i
        ' check inside the loop stops it at row 29.
        If intRecordCount < intEnd Then
            intEnd = intRecordCount - 1
        End If

        ' An empty category writes only the layout above and the page links below.
        If RS.Tables(0).Rows.Count > 0 Then

            If CurFormat = "Yes" Then sb.Send("<table width=""100%"">")

            For i = intStart To intEnd

                ' Guard for the unclamped case described above; indexing row i at this point would
                ' run past the table.
                If RS.Tables(0).Rows.Count = i Then
                    Exit For
                End If

                ' In two-column mode each pass of the For writes two listings. i moves once inside
                ' the body and once more at Next, so the pairs are rows (0,1), (2,3) and so on.
                ' The pairing relies on intStart being even, which holds while RecPerAPage is
                ' even.
                If CurFormat = "Yes" Then

                    sb.Send("<tr><td valign=""top"">")
                    sb.Send(USR_Business_List(i, RS))
                    sb.Send("</td>")

                    sb.Send("<td valign=""top"">")
                    i = i + 1
                    ' When the first listing of a pair was the last row, the loop ends right after
                    ' the second cell is opened.
                    If RS.Tables(0).Rows.Count = i Then
                        Exit For
                    End If

                    intCount = intCount + 1
                    sb.Send(USR_Business_List(i, RS))
                    sb.Send("</td></tr>")
                    intCount = intCount + 1

                Else
                    sb.Send(USR_Business_List(i, RS))
                    intCount = intCount + 1
                End If

            Next

            If CurFormat = "Yes" Then sb.Send("</table>")

        End If

        RS.Dispose()
        ' PageList receives intPerPage (one less than RecPerAPage), matching the start formula
        ' above. CatID is URL-encoded into the base link so later pages stay in the same category.
        sb.Send(component.PageList(intRecordCount, intPerPage, intPage, "businesses.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&", ""))

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' BUSINESS : VIEW LAYOUT>returns the layout for the business
    ''' </summary>
    ''' <param name="intRow">Loop index</param>
    ''' <param name="RS">the business dataset to use</param>
    ''' <returns>layout for the business</returns>
    Function USR_Business_List(ByVal intRow As Integer, ByVal RS As DataSet) As String

        ' Renders the listing at row intRow of RS's first table. Callers must supply CatID,
        ' ListUnder, BusinessID, BusinessName, BoldTitle and Highlight in every row. The default
        ' layout also reads Visits, FileName, Description and SiteURL, and layout "2" reads the
        ' address, phone, fax and email columns.
        Dim sb As New StringBlock
        Dim strHRef As String = ""
        Dim strDetails As String = ""
        Dim strClass As String = ""
        ' Used only by the default layout, to show the member comment total.
        Dim Comment As New clsComments

        ' Alternates the row style by index through OffSetRows. A listing whose Highlight flag is
        ' set gets PHighlight instead, in both layouts.
        If component.OffSetRows(intRow) Then

            strClass = "TableBody2"

        Else

            strClass = "TableBody1"

        End If

        ' Detail link used by the title and the Details button. USR_Business_Display reads CatID
        ' and ListUnder back only to build its Refer, comment, rating and Like links.
        strHRef = "businesses.aspx?DoAction=Display&CatID=" & component.openNull(RS.Tables(0).Rows(intRow).Item("CatID")) & "&ListUnder=" & component.openNull(RS.Tables(0).Rows(intRow).Item("ListUnder")) & "&BusinessID=" & component.openNull(RS.Tables(0).Rows(intRow).Item("BusinessID"))

        ' BusinessLayout "2" gives a compact text block with contact details. Any other value,
        ' including an empty setting, gives the boxed layout with buttons, image, hit count,
        ' comments and rating.
        Select Case component.Setup(GetModuleID, "BusinessLayout")
            Case "2"

                sb.Send("<table class=""Table"" width=""100%"" cellpadding=""5"">")
                sb.Send("<tr class=""" & IIf(component.openBoolean(RS.Tables(0).Rows(intRow).Item("Highlight")), "PHighlight", strClass) & """>")
                sb.Send("<td>" & component.insHref(strHRef, component.Pricing_Bold_Title(component.openNull(RS.Tables(0).Rows(intRow).Item("BusinessName")), component.openBoolean(RS.Tables(0).Rows(intRow).Item("BoldTitle"))), "", False, "BusinessTitle") & "<br/>")

                ' Address parts are joined with ", " and a space before the postal code, and empty
                ' parts are skipped. For example, Address "1 Elm St", no City, State "OH" and Zip
                ' "44101" give "1 Elm St, OH 44101".
                If (component.openNull(RS.Tables(0).Rows(intRow).Item("Address")) <> "") Then
                    sb.Send(component.openNull(RS.Tables(0).Rows(intRow).Item("Address")) & ", ")
                End If

                If (component.openNull(RS.Tables(0).Rows(intRow).Item("City")) <> "") Then
                    sb.Send(component.openNull(RS.Tables(0).Rows(intRow).Item("City")) & ", ")
                End If

                If (component.openNull(RS.Tables(0).Rows(intRow).Item("State")) <> "") Then
                    sb.Send(component.openNull(RS.Tables(0).Rows(intRow).Item("State")) & " ")
                End If

                sb.Send(component.openNull(RS.Tables(0).Rows(intRow).Item("ZipCode")))

                ' The line break is written only when a phone or fax exists, so a listing without
                ' either gets no blank line.
                If component.openNull(RS.Tables(0).Rows(intRow).Item("PhoneNumber")) <> "" Or component.openNull(RS.Tables(0).Rows(intRow).Item("FaxNumber")) <> "" Then
                    sb.Send("<br/>")
                End If

                If (component.openNull(RS.Tables(0).Rows(intRow).Item("PhoneNumber")) <> "") Then
                    sb.Send(component.LangText("Phone:") & " " & component.openNull(RS.Tables(0).Rows(intRow).Item("PhoneNumber")))
                End If

                If (component.openNull(RS.Tables(0).Rows(intRow).Item("FaxNumber")) <> "") Then
                    sb.Send(" | " & component.LangText("Fax:") & " " & component.openNull(RS.Tables(0).Rows(intRow).Item("FaxNumber")))
                End If

                ' Same rule for the email and website line.
                If component.openNull(RS.Tables(0).Rows(intRow).Item("ContactEmail")) <> "" Or component.openNull(RS.Tables(0).Rows(intRow).Item("SiteURL")) <> "" Then
                    sb.Send("<br/>")
                End If

                If (component.openNull(RS.Tables(0).Rows(intRow).Item("ContactEmail")) <> "") Then
                    sb.Send(component.LangText("Email:") & " <a href=""mailto:" & component.openNull(RS.Tables(0).Rows(intRow).Item("ContactEmail")) & """>" & component.openNull(RS.Tables(0).Rows(intRow).Item("ContactEmail")) & "</a>")
                End If

                If component.openNull(RS.Tables(0).Rows(intRow).Item("SiteURL")) <> "" And component.openNull(RS.Tables(0).Rows(intRow).Item("SiteURL")) <> "http://" Then
                    sb.Send(" | " & component.LangText("Website:") & " <a href=""" & component.openNull(RS.Tables(0).Rows(intRow).Item("SiteURL")) & """ target=""_blank"">" & component.openNull(RS.Tables(0).Rows(intRow).Item("SiteURL")) & "</a>")
                End If

                If component.openNull(RS.Tables(0).Rows(intRow).Item("Description")) <> "" Then sb.Send("<br/>")

                ' Longer descriptions are cut to their first 300 characters plus " ...". A
                ' 301-character text shows 300 characters and the ellipsis; one of exactly 300 is
                ' shown whole.
                If Len(component.openNull(RS.Tables(0).Rows(intRow).Item("Description"))) > 300 Then
                    sb.Send(Left(component.openNull(RS.Tables(0).Rows(intRow).Item("Description")), 300) & " ...")
                Else
                    sb.Send(component.openNull(RS.Tables(0).Rows(intRow).Item("Description")))
                End If

                sb.Send("</td>")
                sb.Send("</tr>")
                sb.Send("</table>")
                sb.Send("<br/>")

            Case Else

                ' Buttons stacked in the right-hand cell, each 90px wide: Details always, Visit
                ' only for a real SiteURL, and Refer always.
                strDetails = component.InsButton("Details", strHRef, "details.png", "", "", "width:90px")

                If component.openNull(RS.Tables(0).Rows(intRow).Item("SiteURL")) <> "" And component.openNull(RS.Tables(0).Rows(intRow).Item("SiteURL")) <> "http://" Then
                    ' Visit opens the Redirect action in a new window rather than the stored
                    ' address, so USR_Business_Redirect's points check and Get_URL apply.
                    strDetails = strDetails & component.InsButton("Visit", "#", "visit.png", "window.open('businesses.aspx?DoAction=Redirect&BusinessID=" & component.openNull(RS.Tables(0).Rows(intRow).Item("BusinessID")) & "')", "", "width:90px")
                End If

                ' The detail path is URL-encoded as a whole so that its own & separators survive
                ' as a single URL parameter of refer.aspx.
                strDetails = strDetails & component.InsButton("Refer", "refer.aspx?URL=" & clsEncoding.UrlEncode("/businesses.aspx?DoAction=Display&CatID=" & component.openNull(RS.Tables(0).Rows(intRow).Item("CatID")) & "&ListUnder=" & component.openNull(RS.Tables(0).Rows(intRow).Item("ListUnder")) & "&BusinessID=" & component.openNull(RS.Tables(0).Rows(intRow).Item("BusinessID"))), "refer.png", "", "", "width:90px")

                sb.Send("<table class=""Table"" width=""100%"">")
                sb.Send("<tr class=""TableHeader"">")
                sb.Send("<td width=""100%"">" & component.insHref(strHRef, component.Pricing_Bold_Title(component.openNull(RS.Tables(0).Rows(intRow).Item("BusinessName")), component.openBoolean(RS.Tables(0).Rows(intRow).Item("BoldTitle"))), "", False, "BusinessTitle") & "</td>")
                ' Val makes a null or non-numeric Visits value show as 0.
                sb.Send("<td align=""right""><span class=""businessHits"">" & component.LangText("Hits:") & " " & Val(component.openNull(RS.Tables(0).Rows(intRow).Item("Visits"))) & "</span></td>")
                sb.Send("</tr><tr class=""" & IIf(component.openBoolean(RS.Tables(0).Rows(intRow).Item("Highlight")), "PHighlight", strClass) & """>")
                ' The image comes from the FileName column of the upload fragment and floats left.
                ' The description is HTML-encoded in this layout.
                sb.Send("<td valign=""top"" width=""100%"">" & component.LoadImage(component.openNull(RS.Tables(0).Rows(intRow).Item("FileName")), GetModuleID, 1, False, "left") & clsEncoding.HTMLEncode(component.openNull(RS.Tables(0).Rows(intRow).Item("Description"))) & "</td>")
                sb.Send("<td align=""right"" valign=""top"">" & strDetails & "</td>")
                sb.Send("</tr><tr class=""TableHeader"">")
                sb.Send("<td colspan=""2"">")
                sb.Send("<table width=""98%"">")
                sb.Send("<tr class=""TableHeader"">")
                ' Comment and Rate It buttons take CatID and ListUnder from the current request,
                ' URL-encoded, and BusinessID from the row. The Setup(8, ...) switches used here
                ' also decide whether the comment-total and rating cells below are written.
                sb.Send("<td width=""33%"">" & IIf(component.Setup(8, "CNRCEnable") = "Yes", component.InsButton("Add Comment", "comment.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&BusinessID=" & component.openNull(RS.Tables(0).Rows(intRow).Item("BusinessID")), "comment.png", ""), "") & " " & IIf(component.Setup(8, "CNRREnable") = "Yes", component.InsButton("Rate It", "rating.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&BusinessID=" & component.openNull(RS.Tables(0).Rows(intRow).Item("BusinessID")), "rating.png", ""), "") & "</td>")

                If component.Setup(8, "CNRCEnable") = "Yes" Then
                    sb.Send("<td width=""33%"" align=""center"">" & component.LangText("Member Comments") & " (" & Comment.PUB_Comments_Total(GetModuleID, component.openNull(RS.Tables(0).Rows(intRow).Item("BusinessID"))) & ")</td>")
                End If

                If component.Setup(8, "CNRREnable") = "Yes" Then
                    sb.Send("<td width=""33%"" align=""right"">" & component.LangText("Rating:") & " " & component.Rating_Stars(GetModuleID, component.openNull(RS.Tables(0).Rows(intRow).Item("BusinessID"))) & "</td>")
                End If

                sb.Send("</tr>")
                sb.Send("</table></td>")
                sb.Send("</tr>")
                sb.Send("</table>")
                sb.Send("<br/>")

        End Select

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' BUSINESS : USER INTERFACE>display all the links that match the search criteria
    ''' </summary>    
    ''' <remarks>Keywords, Miles, PostalCode, State, UserID</remarks>
    Function USR_Business_Search() As String

        ' Draws a GET search form that posts back to businesses.aspx with DoAction=Search, unless
        ' TopMenu is "False". It then appends PUB_Business_Search's output, which is empty when no
        ' criteria were given.
        Dim sb As New StringBlock
        Dim StrMiles1 As String = ""
        Dim StrMiles2 As String = ""
        Dim StrMiles3 As String = ""
        Dim StrMiles4 As String = ""
        Dim StrMiles5 As String = ""
        Dim StrMilesAny As String = ""

        ' Rebuilds the selected Miles option from the request. Exactly one of the six strings gets
        ' the selected attribute; any value other than 5, 10, 25, 50 or 100, including empty and
        ' "ANY", selects Any Miles.
        Select Case component.Request("Miles", True)
            Case "5"

                StrMiles1 = " selected=""selected"""

            Case "10"

                StrMiles2 = " selected=""selected"""

            Case "25"

                StrMiles3 = " selected=""selected"""

            Case "50"

                StrMiles4 = " selected=""selected"""

            Case "100"

                StrMiles5 = " selected=""selected"""

            Case Else

                StrMilesAny = " selected=""selected"""

        End Select

        ' TopMenu=False lets a caller show only the results, without the form.
        If component.Request("TopMenu", True) <> "False" Then
            sb.Send(component.startForm("businesses.aspx", "frmSearchBus", "get"))
            sb.Send(component.insHidden("DoAction", "Search"))
            sb.Send("<table>")
            sb.Send("<tr>")
            sb.Send("<td colspan=""3""><b>" & component.LangText("Search") & "</b></td>")
            sb.Send("</tr><tr>")
            ' Keywords is refilled from the request, so the box keeps the last search.
            sb.Send("<td colspan=""3"">" & component.insTextbox("Keywords", "380", "200", component.Request("Keywords", True), "Textbox") & "</td>")
            sb.Send("</tr>")

            ' The radius row appears unless the SearchRadius setting is "No". Without it the form
            ' has no Miles or PostalCode field, and PUB_Business_Search then skips distance
            ' filtering because PostalCode is empty.
            If component.Setup(3, "SearchRadius") <> "No" Then

                sb.Send("<tr>")
                sb.Send("<tr><td>" & component.LangText("Within") & "</td>")
                sb.Send("<td>" & component.LangText("From postal code") & "</td>")
                sb.Send("<td>" & component.LangText("State/Province") & "</td></tr>")
                sb.Send("<tr><td><select name=""Miles"" class=""Dropdown"">")
                sb.Send("<option value=""5""" & StrMiles1 & ">" & component.LangText("5 Miles") & "</option>")
                sb.Send("<option value=""10""" & StrMiles2 & ">" & component.LangText("10 Miles") & "</option>")
                sb.Send("<option value=""25""" & StrMiles3 & ">" & component.LangText("25 Miles") & "</option>")
                sb.Send("<option value=""50""" & StrMiles4 & ">" & component.LangText("50 Miles") & "</option>")
                sb.Send("<option value=""100""" & StrMiles5 & ">" & component.LangText("100 Miles") & "</option>")
                sb.Send("<option value=""ANY""" & StrMilesAny & ">" & component.LangText("Any Miles") & "</option>")
                sb.Send("</select></td>")
                sb.Send("<td>" & component.insTextbox("PostalCode", "110", "12", component.Request("PostalCode", True), "Textbox") & "</td>")
                ' The state list is built for the "us" country code and preselects the requested
                ' State.
                sb.Send("<td>" & component.insStateList(component.Request("State", True), "us", "170") & "</td></tr>")

            End If

            sb.Send("<tr><td colspan=""3"">")
            ' Custom field search inputs are placed inside the same form, so their values are
            ' submitted with the other criteria.
            sb.Send(component.Custom_Fields_Search_Form(GetModuleID))
            sb.Send("</td></tr>")
            ' The Go button submits through document.frmSearchBus, so it depends on the form name
            ' given to startForm above.
            sb.Send("<td align=""right"" colspan=""3"">" & component.InsButton("Go", "javascript:document.frmSearchBus.submit()") & "</td>")
            sb.Send("</tr>")
            sb.Send("</table>")
            sb.Send(component.endForm())

        End If

        ' The base URL ends in "&" so that PUB_Business_Search can append the search criteria when
        ' it builds page links.
        sb.Send(PUB_Business_Search("businesses.aspx?DoAction=Search&"))

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Lays out the approved uploads of one photo album, three per table row. These are the Uploads
    ''' rows with ModuleID 28 whose UniqueID is the album id. An album with no approved photos shows
    ''' an error message instead of a table.
    ''' </summary>
    Function USR_Business_Pictures(ByVal GetAlbumID As String) As String

        Dim sb As New StringBlock
        Dim RS As New DataSet
        Dim a As Integer = 0

        RS = control.ExecuteSQL(1, "SELECT FileName FROM Uploads WHERE UniqueID='" & component.FixWord(GetAlbumID) & "' AND Approved='1' AND ModuleID='28'")
        If RS.Tables(0).Rows.Count = 0 Then

            sb.Send("<p class=""errorMsg"">" & component.LangText("Sorry, there aren't any photo's in this album.") & "</p>")

        Else

            sb.Send("<table width=""90%"">")

            ' Each pass writes up to three cells, advancing a after each one, and pads with empty
            ' cells when photos run out. With 4 photos: row one holds photos 0, 1 and 2; row two
            ' holds photo 3 and two empty cells. With exactly 3 there is a single row and no
            ' padding.
            Do While RS.Tables(0).Rows.Count > a

                sb.Send("<tr><td WIDTH-""33%"">" & component.LoadImage(component.openNull(RS.Tables(0).Rows(a).Item("FileName")), GetModuleID, 1, False) & "</td>")
                a = a + 1

                If RS.Tables(0).Rows.Count = a Then
                    sb.Send("<td></td>")
                Else
                    sb.Send("<td WIDTH-""33%"">" & component.LoadImage(component.openNull(RS.Tables(0).Rows(a).Item("FileName")), GetModuleID, 1, False) & "</td>")
                    a = a + 1
                End If

                If RS.Tables(0).Rows.Count = a Then
                    sb.Send("<td></td></tr>")
                Else
                    sb.Send("<td WIDTH-""33%"">" & component.LoadImage(component.openNull(RS.Tables(0).Rows(a).Item("FileName")), GetModuleID, 1, False) & "</td></tr>")
                    a = a + 1
                End If

            Loop

            sb.Send("</table>")

        End If

        RS.Dispose()

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Two-step ownership claim. A request with only BusinessID emails the listing's ContactEmail a
    ''' link carrying a new ClaimID and the requester's UserID, and stores that ClaimID on the row.
    ''' Opening the link sends all three values back, and the listing's UserID is set if the ClaimID
    ''' still matches. USR_Business_Display offers the Claim link only for listings without an owner
    ''' username that have a contact email.
    ''' </summary>
    Function USR_Business_Claim() As String

        Dim RS As DataSet
        Dim sb As New StringBlock
        Dim strContent As String = ""
        ' A new identity is generated on every call, but it is used only in the first step. The
        ' second step uses the ClaimID that came back in the link.
        Dim strClaimID As String = modIdentity.GetIdentity()
        Dim strClaimHREF As String = ""

        ' Both steps need a signed-in user.
        component.RequireLogin("2")

        RS = New DataSet

        ' All three link parameters must be non-empty for the second step. If any one is missing,
        ' the request is handled as a new claim request.
        If component.Request("BusinessID", True) <> "" And component.Request("ClaimID", True) <> "" And component.Request("UserID", True) <> "" Then

            ' The UserID in the link must belong to an existing member. Otherwise nothing is
            ' written and the method returns empty output.
            RS = control.ExecuteSQL(1, "SELECT UserID FROM Members WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'")

            If RS.Tables(0).Rows.Count > 0 Then

                ' Requires both the BusinessID and the stored ClaimID to match. An older link is
                ' therefore void once a newer request has overwritten ClaimID. Only the row with
                ' this BusinessID changes, not the category copies, which have their own
                ' BusinessIDs.
                control.ExecuteSQL(0, "UPDATE BusinessListings SET UserID='" & component.FixWord(component.Request("UserID", True)) & "' WHERE BusinessID='" & component.FixWord(component.Request("BusinessID", True)) & "' AND ClaimID='" & component.FixWord(component.Request("ClaimID", True)) & "'")
                sb.Send("<p align=""center"">" & component.LangText("You have successfully claimed this business listing.") & "</p>")
                sb.Send("<p align=""center"">" & component.insHref("businesses.aspx", "Go Back to the Business Directory") & "</p>")

            End If

            RS.Dispose()
        Else

            ' First step. An unknown BusinessID produces no email and empty output.
            RS = control.ExecuteSQL(1, "SELECT ContactEmail FROM BusinessListings WHERE BusinessID='" & component.FixWord(component.Request("BusinessID", True)) & "'")

            If RS.Tables(0).Rows.Count > 0 Then

                ' The link is absolute, built from GetSiteDomain. BusinessID and ClaimID are
                ' URL-encoded, and UserID is the signed-in user who will become the owner.
                strClaimHREF = component.GetSiteDomain() & "businesses.aspx?DoAction=Claim&BusinessID=" & clsEncoding.UrlEncode(component.Request("BusinessID", True)) & "&ClaimID=" & clsEncoding.UrlEncode(strClaimID) & "&UserID=" & component.Session_User_ID()

                strContent = component.LangText("To claim this business listing please click the link below:") & "<br/><br/>"
                strContent = strContent & component.insHref(strClaimHREF, strClaimHREF, "_blank", False)

                ' The email goes to the listing's ContactEmail, and its body is the claim link as
                ' an HTML anchor. AdminEmailAddress fills the other two address arguments.
                component.Send_Email(component.openNull(RS.Tables(0).Rows(0).Item("ContactEmail")), component.Setup(991, "AdminEmailAddress"), component.Setup(991, "AdminEmailAddress"), component.LangText("Claim a Business Listing"), strContent)

                ' ClaimID is stored only after the email call, which is what makes the second
                ' step's WHERE clause match this link.
                control.ExecuteSQL(0, "UPDATE BusinessListings SET ClaimID='" & strClaimID & "' WHERE BusinessID='" & component.FixWord(component.Request("BusinessID", True)) & "'")
                ' The address sits between ~~ markers inside the LangText string, the same pattern
                ' this class uses elsewhere for values inserted into translated text.
                sb.Send("<p align=""center"">" & component.LangText("Email has been successfully sent to ~~" & component.openNull(RS.Tables(0).Rows(0).Item("ContactEmail")) & "~~") & "</p>")
                sb.Send("<p align=""center"">" & component.LangText("Please check your email and click on the link provided in the email to claim this business listing.") & "</p>")

            End If

            RS.Dispose()

        End If

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' PUBLIC : USER INTERFACE : Displays business information.
    ''' </summary>
    ''' <remarks>GLOBALS: BusinessID</remarks>
    Function USR_Business_Display() As String

        ' Detail page for one listing. Steps in order: count the visit, log the view, draw the
        ' action buttons, then the contact and location block with an optional map, custom fields,
        ' description, album photos, the owner's shared albums, uploads, comments and ratings.
        ' Only the first row of the result is used.
        Dim sb As New StringBlock
        Dim Comment As New clsComments
        Dim RS, RS1, RS2 As DataSet
        Dim strAddress, strGoogleMap, Country, City, State, ZipCode As String
        Dim intPosted As Long = 0
        Dim intCount As Long = 0
        Dim strPosted As String = ""

        RS = New DataSet
        ' Matches BusinessID or LinkID, so a primary id matches its whole category group and
        ' Rows(0) supplies the data. Username comes from a subquery and is empty when the owner is
        ' not a member.
        RS = control.ExecuteSQL(1, "SELECT B.*,(SELECT Username FROM Members WHERE UserID=B.UserID) AS Username FROM BusinessListings AS B WHERE (B.BusinessID='" & component.FixWord(component.Request("BusinessID", True)) & "' OR B.LinkID='" & component.FixWord(component.Request("BusinessID", True)) & "')")

        ' An unknown id shows Error_Show(102) and nothing else; no visit is counted.
        If RS.Tables(0).Rows.Count = 0 Then

            sb.Send(component.Error_Show(102))

        Else

            ' PUB_Business_Save adds Posted=Y to its redirect after a save. The poster's own first
            ' view therefore skips the PostViewBusiness points check and shows a success note
            ' instead.
            If component.Request("Posted", True) <> "Y" Then
                component.Points_Check_Redirect(GetModuleID, "PostViewBusiness")
            End If

            ' Increments Visits on every row whose LinkID equals the requested id. For a primary
            ' id that is every category copy of the listing.
            control.ExecuteSQL(0, "UPDATE BusinessListings SET Visits=Visits+1 WHERE LinkID='" & component.FixWord(component.Request("BusinessID", True)) & "'")
            'ADD Street Address...
            If Component.Setup(GetModuleID, "BusinessUserAddress") = "Yes" Then
                ' When BusinessUserAddress is "Yes", the address comes from the owner's member
                ' profile by the row's UserID, so profile edits show here without saving the
                ' listing. PUB_Business_Modify only carries those values in hidden fields in that
                ' mode.
                strAddress = Component.GetUserInformation("StreetAddress", Component.openNull(RS.Tables(0).Rows(0).Item("UserID")))
                City = Component.GetUserInformation("City", Component.openNull(RS.Tables(0).Rows(0).Item("UserID")))
                State = Component.GetUserInformation("State", Component.openNull(RS.Tables(0).Rows(0).Item("UserID")))
                ZipCode = Component.GetUserInformation("ZipCode", Component.openNull(RS.Tables(0).Rows(0).Item("UserID")))
                Country = component.GetUserInformation("Country", Component.openNull(RS.Tables(0).Rows(0).Item("UserID")))
            Else
                strAddress = Component.openNull(RS.Tables(0).Rows(0).Item("Address"))
                City = Component.openNull(RS.Tables(0).Rows(0).Item("City"))
                State = Component.openNull(RS.Tables(0).Rows(0).Item("State"))
                ZipCode = Component.openNull(RS.Tables(0).Rows(0).Item("ZipCode"))
                Country = Component.openNull(RS.Tables(0).Rows(0).Item("Country"))
            End If


            ' An empty country falls back to the CompanyCountry setting. That country decides the
            ' map address format below.
            If Trim(Country) = "" Then
                Country = component.Setup(991, "CompanyCountry")
            End If

            strPosted = component.LangText("Business viewed in the business directory") & vbNewLine

            strPosted = strPosted & component.LangText("Business Name: ~~" & component.openNull(RS.Tables(0).Rows(0).Item("BusinessName")) & "~~") & vbNewLine
            ' Logged under VIEWBUSINESS with the requested id, after the visit counter and before
            ' any HTML is written.
            component.Activity_Write("VIEWBUSINESS", strPosted, GetModuleID, component.Request("BusinessID", True))

            If component.Request("Posted", True) = "Y" Then
                sb.Send("<p class=""successMsg"">" & component.LangText("You have successfully posted a business to our website.") & "</p>")
            End If

            sb.Send(component.InsButton("Go Back", "javascript:history.back(1)", "back.png", "", "_blank"))

            If component.openNull(RS.Tables(0).Rows(0).Item("SiteURL")) <> "" And component.openNull(RS.Tables(0).Rows(0).Item("SiteURL")) <> "http://" Then
                sb.Send(component.InsButton("Visit", "#", "visit.png", "window.open('businesses.aspx?DoAction=Redirect&BusinessID=" & component.openNull(RS.Tables(0).Rows(0).Item("BusinessID")) & "')", "_blank"))
            End If

            ' Builds the map query. A non-US country needs street, city and postal code, with the
            ' country appended. "us" in any letter case needs State as well, and gives for example
            ' "5 Oak Rd Austin, TX 78701". When required parts are missing, strGoogleMap stays
            ' Nothing; in VB that compares equal to "", so no map is drawn.
            If Country <> "" And LCase(Country) <> "us" Then

                If (strAddress <> "" And City <> "" And ZipCode <> "") Then
                    strGoogleMap = strAddress & " " & City & " " & ZipCode & " " & Country
                End If

            Else

                If (strAddress <> "" And City <> "" And State <> "" And ZipCode <> "") Then
                    strGoogleMap = strAddress & " " & City & ", " & State & " " & ZipCode
                End If

            End If

            sb.Send(component.InsButton("Refer", "refer.aspx?URL=" & clsEncoding.UrlEncode("/businesses.aspx?DoAction=Display&CatID=" & component.Request("CatID", True) & "&ListUnder=" & component.Request("ListUnder", True) & "&BusinessID=" & component.openNull(RS.Tables(0).Rows(0).Item("BusinessID"))), "refer.png"))

            ' Passes the current raw URL, encoded, together with the listing id and module id, to
            ' the report page.
            sb.Send(component.InsButton("Report Listing", "reportlist.aspx?URL=" & clsEncoding.UrlEncode(System.Web.HttpContext.Current.Request.RawUrl.ToString) & "&UniqueID=" & component.Request("BusinessID", True) & "&ModuleID=" & GetModuleID, "report_listing.png"))

            If component.Setup(8, "CNRCEnable") = "Yes" Then
                sb.Send(component.InsButton("Add Comment", "comment.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&BusinessID=" & component.openNull(RS.Tables(0).Rows(0).Item("BusinessID")), "comment.png"))
            End If

            If component.Setup(8, "CNRREnable") = "Yes" Then
                sb.Send(component.InsButton("Rate It", "rating.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&BusinessID=" & component.openNull(RS.Tables(0).Rows(0).Item("BusinessID")), "rating.png"))
            End If

            If component.Setup(8, "FacebookLike") = "Yes" Then
                ' The Like button points at facebook.aspx on the master domain with the same
                ' category, listing and module values.
                sb.Send("<fb:like href=""" & Component.GetMasterDomain(True) & "/facebook.aspx?CatID=" & clsEncoding.UrlEncode(Component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(Component.Request("ListUnder", True)) & "&BusinessID=" & Component.openNull(RS.Tables(0).Rows(0).Item("BusinessID")) & "&ModuleID=" & GetModuleID & """ send=""true"" layout=""button_count"" show_faces=""true"" width=""450"" action=""like"" font="""" colorscheme=""light""></fb:like>")
            End If

            sb.Send("<br/>")
            sb.Send("<table width=""95%"">")
            sb.Send("<tr class=""TableHeader"">")
            sb.Send("<td>&nbsp;&nbsp;<b>" & component.openNull(RS.Tables(0).Rows(0).Item("BusinessName")) & "</b></td>")
            sb.Send("</tr><tr class=""TableBody1"">")

            sb.Send("<td>")
            sb.Send("<table width=""99%"">")
            sb.Send("<tr>")
            sb.Send("<td width=""50%"" valign=""top"">")

            ' With an owner, a messaging link appears unless BusinessContact is "No". Without an
            ' owner, a Claim link appears when BusinessClaim is "Yes" and a contact email exists,
            ' since USR_Business_Claim mails the claim link to that address.
            If component.openNull(RS.Tables(0).Rows(0).Item("Username")) <> "" Then
                If component.Setup(GetModuleID, "BusinessContact") <> "No" Then
                    sb.Send("<b>" & component.LangText("Contact Member") & "</b> " & component.insHref("messenger.aspx?DoAction=Compose&ToUserID=" & component.openNull(RS.Tables(0).Rows(0).Item("UserID")), component.openNull(RS.Tables(0).Rows(0).Item("Username")), "", False) & "<br/>")
                End If
            Else
                If Component.Setup(GetModuleID, "BusinessClaim") = "Yes" And component.openNull(RS.Tables(0).Rows(0).Item("ContactEmail")) <> "" Then
                    sb.Send(component.insHref("businesses.aspx?DoAction=Claim&BusinessID=" & component.openNull(RS.Tables(0).Rows(0).Item("BusinessID")), "Claim This Listing") & "<br/>")
                End If

            End If

            ' The email is shown unless BusinessEmail is "No".
            If (Not component.openNull(RS.Tables(0).Rows(0).Item("ContactEmail")) = "") And (component.Setup(GetModuleID, "BusinessEmail") <> "No") Then
                sb.Send("<b>" & component.LangText("Email Address") & "</b> " & component.insHref("mailto:" & component.openNull(RS.Tables(0).Rows(0).Item("ContactEmail")), component.openNull(RS.Tables(0).Rows(0).Item("ContactEmail")), "", False) & "<br/>")
            End If

            If City <> "" Or State <> "" Then
                ' The street goes on its own line, then "City,State Zip". The comma is added only
                ' when both City and State exist, so City "Reno" with no State and Zip "89501"
                ' gives "Reno 89501".
                sb.Send("<b>" & component.LangText("Location") & "</b> " & IIf(strAddress <> "", strAddress & "<br/>", "") & City & IIf(City <> "" And State <> "", ",", "") & State & " " & ZipCode & "<br/>")
            End If

            If component.openNull(RS.Tables(0).Rows(0).Item("PhoneNumber")) <> "" Then
                sb.Send("<b>" & component.LangText("Phone Number") & "</b> " & component.openNull(RS.Tables(0).Rows(0).Item("PhoneNumber")) & "<br/>")
            End If

            ' Layout rule driven by TempCols (Val of an empty setting is 0). With a map and
            ' TempCols below 3, date, visits and website go in the left column and the map on the
            ' right. Without a map, or with TempCols 3 or more, they go in the right column.
            ' TempCols exactly 3 adds the map as a full-width row below; above 3, no map is drawn.
            If strGoogleMap <> "" And Val(component.Setup(993, "TempCols")) < 3 Then

                sb.Send("<b>" & component.LangText("Date Posted") & "</b> " & component.Format_Date(component.openNull(RS.Tables(0).Rows(0).Item("DatePosted"))) & "<br/>")
                sb.Send("<span class=""businessHits""><b>" & component.LangText("Visits") & "</b> " & Val(component.openNull(RS.Tables(0).Rows(0).Item("Visits"))) & "<br/></span>")

                If component.openNull(RS.Tables(0).Rows(0).Item("SiteURL")) <> "" Then
                    sb.Send("<b>" & component.LangText("Website") & "</b> " & component.insHref("businesses.aspx?DoAction=Redirect&BusinessID=" & component.openNull(RS.Tables(0).Rows(0).Item("BusinessID")), component.openNull(RS.Tables(0).Rows(0).Item("SiteURL")), "_blank", False) & "<br/>")
                End If

            End If

            sb.Send("</td>")

            If strGoogleMap <> "" And Val(component.Setup(993, "TempCols")) < 3 Then
                sb.Send("<td width=""50%"" align=""right"" valign=""top"">")
                sb.Send("<div id=""idGoogleMapDiv""></div>")
                sb.Send("</td>")
                ' JavaScriptStringEncode keeps quotes or backslashes in the address from breaking
                ' the script's string literal. GoogleMap fills the div named in its first
                ' argument.
                sb.Send("<script type=""text/javascript"">GoogleMap('idGoogleMapDiv','" & System.Web.HttpUtility.JavaScriptStringEncode(Trim(strGoogleMap)) & "');</script>")
            Else
                sb.Send("<td width=""50%"" valign=""top"">")
                sb.Send("<b>" & component.LangText("Date Posted") & "</b> " & component.Format_Date(component.openNull(RS.Tables(0).Rows(0).Item("DatePosted"))) & "<br/>")
                sb.Send("<span class=""businessHits""><b>" & component.LangText("Visits") & "</b> " & Val(component.openNull(RS.Tables(0).Rows(0).Item("Visits"))) & "<br/></span>")

                If component.openNull(RS.Tables(0).Rows(0).Item("SiteURL")) <> "" And component.openNull(RS.Tables(0).Rows(0).Item("SiteURL")) <> "http://" Then
                    sb.Send("<b>" & component.LangText("Website") & "</b> " & component.insHref("businesses.aspx?DoAction=Redirect&BusinessID=" & component.openNull(RS.Tables(0).Rows(0).Item("BusinessID")), component.openNull(RS.Tables(0).Rows(0).Item("SiteURL")), "_blank", False) & "<br/>")
                End If

                sb.Send("</td>")
            End If

            If strGoogleMap <> "" And Val(component.Setup(993, "TempCols")) = 3 Then
                sb.Send("</tr><tr>")
                sb.Send("<td colspan=""2"">")
                sb.Send("<div id=""idGoogleMapDiv""></div>")
                sb.Send("<script type=""text/javascript"">GoogleMap('idGoogleMapDiv','" & System.Web.HttpUtility.JavaScriptStringEncode(Trim(strGoogleMap)) & "');</script>")
                sb.Send("</td>")
            End If

            sb.Send("</tr><tr>")
            sb.Send("<td colspan=""2"">")
            ' Custom field answers are looked up with the owner's UserID and the requested listing
            ' id.
            sb.Send(component.Custom_Fields_Display(component.openNull(RS.Tables(0).Rows(0).Item("UserID")), component.Request("BusinessID", True), GetModuleID))
            sb.Send("</td>")
            sb.Send("</tr>")
            sb.Send("</table>")
            sb.Send("<table width=""99%"">")
            sb.Send("<tr><td>")

            ' The WYSIWYG FullDescription entered in PUB_Business_Modify is preferred; the short
            ' Description is the fallback.
            If component.openNull(RS.Tables(0).Rows(0).Item("FullDescription")) <> "" Then
                sb.Send(component.openNull(RS.Tables(0).Rows(0).Item("FullDescription")))
            Else
                sb.Send(component.openNull(RS.Tables(0).Rows(0).Item("Description")))
            End If

            sb.Send("</td></tr>")
            sb.Send("</table>")
            sb.Send("</td></tr>")
            sb.Send("</table>")

            ' Album photos need three things: a non-zero AlbumID, the photo module enabled, and
            ' BusinessPhotos set to "Yes". PUB_Business_Modify stores "0" when no album is picked,
            ' or "" when the user has no albums; Val makes both 0.
            If Val(component.openNull(RS.Tables(0).Rows(0).Item("AlbumID"))) <> 0 And component.Setup(28, "PhotosEnable") = "Enable" And component.Setup(GetModuleID, "BusinessPhotos") = "Yes" Then

                sb.Send("<br/>")
                sb.Send("<table width=""95%"">")
                sb.Send("<tr class=""TableHeader"">")
                sb.Send("<td><b>" & component.LangText("Additional Photo's") & "</b></td>")
                sb.Send("</tr><tr class=""TableBody1"">")
                sb.Send("<td align=""center"">" & USR_Business_Pictures(component.openNull(RS.Tables(0).Rows(0).Item("AlbumID"))) & "</td>")
                sb.Send("</tr>")
                sb.Send("</table>")

            End If

            If component.Setup(GetModuleID, "BusinessPhotoAlbum") = "Yes" And component.Setup(28, "PhotosEnable") = "Enable" Then

                RS1 = New DataSet
                RS2 = New DataSet
                ' Only the owner's albums marked SharedAlbum='1' in the current portal are listed,
                ' sorted by name.
                RS1 = control.ExecuteSQL(1, "SELECT PA.* FROM PhotoAlbums AS PA WHERE PA.SharedAlbum='1' AND PA.UserID='" & component.FixWord(component.openNull(RS.Tables(0).Rows(0).Item("UserID"))) & "' AND PA.PortalID='" & component.intPortalID & "' ORDER BY PA.AlbumName")

                If RS1.Tables(0).Rows.Count > 0 Then

                    Dim sbphotoLink As StringBlock
                    Dim strAlbumID As String
                    Dim RecCount As Long = 0

                    sbphotoLink = New StringBlock

                    sbphotoLink.Send("<br/>")
                    sbphotoLink.Send("<table width=""95%"">")
                    sbphotoLink.Send("<tr class=""TableHeader"">")
                    sbphotoLink.Send("<td><b>" & component.LangText("Photo Albums") & "</b></td>")
                    sbphotoLink.Send("</tr><tr class=""TableBody1"">")
                    sbphotoLink.Send("<td align=""center"">| ")

                    ' Each album name links to "#". Its onclick loads photos_ajax.aspx for that
                    ' album into the viewAlbum div and returns false, so the "#" is not followed.
                    For Each RowPhotos As DataRow In RS1.Tables(0).Rows
                        sbphotoLink.Send(component.insHref("#", component.openNull(RowPhotos.Item("AlbumName")), "", False, "", "ajaxLoadPage('photos_ajax.aspx?DoAction=ViewAlbum&From=AJAX&AlbumID=" & component.openNull(RowPhotos.Item("AlbumID")) & "&UserID=" & component.openNull(RS.Tables(0).Rows(0).Item("UserID")) & "','viewAlbum');return false;") & " | ")
                    Next

                    sbphotoLink.Send("<div id=""viewAlbum""></div>")
                    sbphotoLink.Send("</td>")
                    sbphotoLink.Send("</tr>")
                    sbphotoLink.Send("</table>")

                    ' A second pass over the same albums writes one script function per album,
                    ' image_click<AlbumID>(clicks). It preloads each thumbnail and sets images
                    ' named pimage<AlbumID><n>. When clicks equals n, it swaps the image named
                    ' large<AlbumID> to the large_ file.
                    For Each Category As DataRow In RS1.Tables(0).Rows

                        strAlbumID = component.openNull(Category.Item("AlbumID"))

                        ' Reads the album's approved, non-temporary uploads under ModuleID 28. The
                        ' album id is passed to Upload_SQL_Select quoted as a literal, which adds
                        ' the DefaultFile column.
                        RS2 = control.ExecuteSQL(1, "SELECT Uploads.FileName," & component.Upload_SQL_Select("'" & strAlbumID & "'", 28, "1", "DefaultFile", "") & " FROM Uploads WHERE Uploads.ModuleID='28' AND Uploads.isTemp='0' AND Uploads.Approved='1' AND Uploads.UniqueID='" & component.FixWord(strAlbumID) & "'")

                        If RS2.Tables(0).Rows.Count > 0 Then

                            sbphotoLink.Send("<script type=""text/javascript"" language=""JavaScript"">")
                            sbphotoLink.Send("function image_click" & strAlbumID & "(clicks)")
                            sbphotoLink.Send("{")
                            ' The counter restarts for each album, so image numbers and pimage
                            ' names start at 0 within every album.
                            intCount = 0

                            For Each Row As DataRow In RS2.Tables(0).Rows

                                RecCount = RecCount + 1
                                sbphotoLink.Send("try{image" & intCount & " = new Image();}catch(e){};")
                                ' Thumbnails are expected under ImageDir with a thumb_ prefix. The
                                ' click handler derives the large image by replacing thumb_ with
                                ' large_ in that path.
                                sbphotoLink.Send("try{image" & intCount & ".src =""" & component.GetDirValue("ImageDir") & "thumb_" & component.openNull(Row.Item("FileName")) & """;}catch(e){};")
                                sbphotoLink.Send("try{document.images['pimage" & strAlbumID & intCount & "'].src=image" & intCount & ".src;}catch(e){};")
                                sbphotoLink.Send("try{if(clicks==" & intCount & "){document.images['large" & strAlbumID & "'].src=image" & intCount & ".src.replace('thumb_','large_');};}catch(e){};")
                                intCount = intCount + 1

                            Next

                            sbphotoLink.Send("}")
                            sbphotoLink.Send("</script>")

                        End If

                        RS2.Dispose()

                    Next

                    ' RecCount adds up uploads across all albums. The whole album section,
                    ' including the album links, is written only when at least one album has an
                    ' approved upload.
                    If RecCount > 0 Then

                        sb.Send(sbphotoLink.HTMLsource)

                    End If

                End If

                RS1.Dispose()

            End If

            sb.Send("<br/>")
            sb.Send("<table width=""95%"">")
            sb.Send("<tr class=""TableBody1"">")
            ' The listing's own uploads, looked up by the requested id.
            sb.Send("<td>" & component.Upload_Image_Display(component.Request("BusinessID", True), GetModuleID, "", False, False) & "</td>")
            sb.Send("</tr>")
            sb.Send("</table>")

            sb.Send("<br/>")

            If component.Setup(8, "CNRCEnable") = "Yes" Then
                sb.Send(Comment.PUB_Comments_View(component.Request("BusinessID", True), GetModuleID, False))
                ' The post form is offered only when PUB_Comments_Check returns False for this
                ' listing.
                If Not Comment.PUB_Comments_Check(GetModuleID, component.Request("BusinessID", True)) Then
                    sb.Send(Comment.PUB_Comments_Post("comment.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&BusinessID=" & clsEncoding.UrlEncode(component.Request("BusinessID", True)) & "&"))
                End If
            End If

            If component.Setup(8, "CNRREnable") = "Yes" Then
                sb.Send("<p align=""center"">" & component.LangText("Average Visit Rating:") & " " & component.Rating_Stars(GetModuleID, component.Request("BusinessID", True)) & "</p>")
            End If

            ' The rating graph needs both the rating switch and RGraphEnable.
            If component.Setup(8, "CNRREnable") = "Yes" And component.Setup(8, "RGraphEnable") = "Yes" Then
                sb.Send(component.Rating_Graph(GetModuleID, component.Request("BusinessID", True)))
            End If

        End If

        RS.Dispose()

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' PUBLIC : FUNCTION : determines if the user can post a business based on how many they have already posted.
    ''' </summary>
    ''' <returns>Boolean</returns>
    Function USR_Business_Check_Postings() As Boolean

        ' Returns True when the user must be stopped from posting. That happens only for a user
        ' with the BusinessOne key, without BusinessUnlimited, who already owns at least one row.
        ' BusinessUnlimited is checked first and always wins. A user with neither key gets False.
        Dim TotalNumber As Long = 0
        Dim RS As New DataSet

        ' Counts every row with the session UserID, category copies included. Since the only test
        ' is at least 1, one listing in three categories counts the same as one in one.
        RS = control.ExecuteSQL(1, "SELECT UserID FROM BusinessListings WHERE UserID='" & component.Session_User_ID() & "'")
        TotalNumber = RS.Tables(0).Rows.Count
        RS.Dispose()

        If component.CompareKeys(component.Security("BusinessUnlimited"), True) Then

            USR_Business_Check_Postings = False

        Else

            If component.CompareKeys(component.Security("BusinessOne"), True) Then

                If TotalNumber >= 1 Then
                    USR_Business_Check_Postings = True
                Else
                    USR_Business_Check_Postings = False
                End If

            Else

                USR_Business_Check_Postings = False

            End If

        End If

    End Function

    ''' <summary>
    ''' BUSINESS : USER INTERFACE>manage active business listings and old business listings, such as owners.
    ''' </summary>
    ''' <remarks>
    '''  GLOBALS: fromAdmin
    '''''</remarks>
    Public Function PUB_Business_Manage(fromAdmin As Boolean) As String

        ' Checkbox table of listings for bulk actions, newest first and paged. Owners see their
        ' own listings; admins see the filtered set of all listings. Each row links to the
        ' ModifyBusiness form.
        Dim sb As New StringBlock
        Dim PageNumber As Integer = 0
        Dim i As Integer = 0
        Dim intStart As Integer = 0
        Dim PageCount As Integer = 0
        Dim intEnd As Integer = 0
        Dim RecordCount As Integer = 0
        Dim intLoop As Integer = 0
        Dim strHRef As String = ""
        Dim ItemsPerPage As Integer = 0
        Dim strQueryAdd As String = ""
        Dim CurrentItemCount As Long = 0
        Dim ActionItems As New ArrayList
        Dim ActionDo As New ArrayList

        ' A signed-in user is required in both modes.
        component.RequireLogin("2")

        ' Outside the admin pages the BusinessMyListings key is required; otherwise
        ' Error_Show(300) is returned before any query runs.
        If component.CompareKeys(component.Security("BusinessMyListings"), True) = False And fromAdmin = False Then
            Return component.Error_Show(300)
        End If

        ' The page size and page number set here are replaced by the recomputation inside the Else
        ' branch before the paging loop uses them.
        ItemsPerPage = CInt(Val(component.Setup(992, "RecPerAPage")))

        If component.Request("Page", True) <> "" Then
            PageNumber = Val(component.Request("Page", True))
        Else
            PageNumber = 1
        End If

        ' Admin mode combines the filter WHERE clause and the category SQL, limited to primary
        ' rows (LinkID = BusinessID), and shows the active filter. User mode lists the session
        ' user's own primary rows. In both modes each listing appears once, whatever its number of
        ' category copies.
        If fromAdmin Then
            strQueryAdd = component.Filter_Where_Clause(GetModuleID, False, "Mod.")
            strQueryAdd = ",Categories AS CAT" & component.Category_SQL_Manage_Select(strQueryAdd & " AND Mod.LinkID=Mod.BusinessID")
            sb.Send(component.Filter_Effect(GetModuleID))
        Else
            strQueryAdd = " WHERE UserID='" & component.Session_User_ID() & "' AND BusinessID=LinkID"
        End If


        Dim RSCount As New DataSet

        RSCount = control.ExecuteSQL(1, "SELECT Mod.BusinessID FROM BusinessListings AS Mod" & strQueryAdd)
        CurrentItemCount = RSCount.Tables(0).Rows.Count
        RSCount.Dispose()

        RSCount = control.ExecuteSQL(1, "SELECT Mod.BusinessID FROM BusinessListings AS Mod" & strQueryAdd)
        RecordCount = RSCount.Tables(0).Rows.Count
        RSCount.Dispose()

        Dim RS As New DataSet
        RS = control.ExecuteSQL(1, "SELECT Mod.* FROM BusinessListings AS Mod" & strQueryAdd & " ORDER BY DatePosted DESC")

        ' With no rows only a message is written, with no form or page links.
        If RS.Tables(0).Rows.Count = 0 Then

            sb.Send("<p class=""errorMsg"">" & component.LangText("No businesses have been added.") & "</p>")

        Else

            If fromAdmin Then
                ' Admin posts to the admin page for the current portal, users back to
                ' businesses.aspx. Both forms are named BusinessList, the name drawFilterTable
                ' receives.
                sb.Send(component.startForm("/cwadmin/admbusiness.aspx?PortalID=" & component.intPortalID, "BusinessList", "post"))
            Else
                sb.Send(component.startForm("businesses.aspx", "BusinessList", "post"))
            End If

            If fromAdmin = True Then
                sb.Send(component.Filter_Inputs(GetModuleID))
            End If

            ' ActionItems holds the labels and ActionDo the posted DoAction values. The two lists
            ' are paired by index, so they must be added in step. Users may only delete; admins
            ' also approve, unapprove, copy and move. ADM_Business_Approve handles the approve and
            ' unapprove values.
            ActionItems.Add("Delete businesses")
            ActionDo.Add("DeleteBusiness")

            If fromAdmin = True Then
                ActionItems.Add("Approve businesses")
                ActionDo.Add("ApproveBusiness")
                ActionItems.Add("Unapprove businesses")
                ActionDo.Add("UnapproveBusiness")
                ActionItems.Add("Copy to category")
                ActionDo.Add("CopyCategory")
                ActionItems.Add("Move to category")
                ActionDo.Add("MoveCategory")
            End If

            sb.Send(component.drawFilterTable(ActionItems, ActionDo, "BusinessList", fromAdmin, "DoAction"))

            sb.Send(component.startTable(GetModuleID))
            sb.Send(component.drawTitleBar("Manage Business Listings", "4", "", True))

            sb.Send(component.startRow())
            ' The header checkbox calls checkAll on the form. Row checkboxes share the name
            ' BusinessID, and ADM_Business_Approve splits that field on commas.
            sb.Send(component.drawColumn(1, , component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);""")))
            sb.Send(component.drawColumn(2, , "Business Name"))
            sb.Send(component.drawColumn(3, , "Description"))
            sb.Send(component.drawColumn(4, , "Approved"))
            sb.Send(component.endRow())

            ' Same paging scheme as USR_Business_Category, including its worked example.
            ' RecPerAPage 10 gives rows 0–9 on page 1 and rows 10–19 on page 2.
            PageNumber = Val(component.Request("Page", True))
            ItemsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            RecordCount = RS.Tables(0).Rows.Count
            PageCount = If(ItemsPerPage > 0, RecordCount / ItemsPerPage, 0)
            If RecordCount Mod 20 <> 0 Then
                PageCount = PageCount
            End If

            If PageNumber <= 1 Then
                intStart = 0
                PageNumber = 1
            Else
                intStart = PageNumber * ItemsPerPage - ItemsPerPage + PageNumber - 1
            End If

            intEnd = intStart + ItemsPerPage

            If RecordCount < intEnd Then
                intEnd = RecordCount - 1
            End If

            ' intLoop starts at 1 and is incremented before each row, so the first row passes 2 to
            ' startRow and drawColumn.
            intLoop = 1

            For i = intStart To intEnd

                If RS.Tables(0).Rows.Count = i Then
                    Exit For
                End If

                intLoop = intLoop + 1

                If fromAdmin Then
                    ' The admin edit link keeps the filter query string and the portal, so the
                    ' filters still apply on the edit page.
                    strHRef = "/cwadmin/admbusiness.aspx?DoAction=ModifyBusiness&BusinessID=" & component.openNull(RS.Tables(0).Rows(i).Item("BusinessID")) & component.Filter_QueryString(GetModuleID) & "&PortalID=" & component.intPortalID
                Else
                    strHRef = "businesses.aspx?DoAction=ModifyBusiness&BusinessID=" & component.openNull(RS.Tables(0).Rows(i).Item("BusinessID"))
                End If

                sb.Send(component.startRow(intLoop))
                sb.Send(component.drawColumn(1, intLoop, component.insCheckbox("BusinessID", component.openNull(RS.Tables(0).Rows(i).Item("BusinessID"))), False))
                sb.Send(component.drawColumn(2, intLoop, component.openNull(RS.Tables(0).Rows(i).Item("BusinessName")), False, , , strHRef))
                ' Markup is stripped from the description for the table cell; every cell except
                ' the checkbox links to the edit page.
                sb.Send(component.drawColumn(3, intLoop, component.RemoveHTML(component.openNull(RS.Tables(0).Rows(i).Item("Description"))), False, , , strHRef))
                sb.Send(component.drawColumn(4, intLoop, IIf(Not component.openBoolean(RS.Tables(0).Rows(i).Item("Approved")), component.LangText("No"), component.LangText("Yes")), False, , , strHRef))
                sb.Send(component.endRow())

            Next

            sb.Send(component.endTable())
            sb.Send(component.endForm())

            If fromAdmin Then
                ' Admin page links carry the filter query string, so moving between pages keeps
                ' the filter.
                sb.Send(component.PageList(RecordCount, ItemsPerPage, PageNumber, "/cwadmin/admbusiness.aspx?DoAction=DisplayBusiness&PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&", ""))
            Else
                sb.Send(component.PageList(RecordCount, ItemsPerPage, PageNumber, "businesses.aspx?DoAction=Manage&", ""))
            End If

        End If

        RS.Dispose()

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Saves a listing as a group of rows, one per chosen category, all sharing LinkID = the first
    ''' BusinessID. The old group is deleted and rewritten on each save. Then uploads, approval and
    ''' pricing are processed for the group, and the user is redirected.
    ''' </summary>
    Public Sub PUB_Business_Save(fromAdmin As Boolean)

        Dim MaxCat As Long = 0
        Dim RecNumber As Integer = 0
        Dim clsApprove As New clsApproval
        Dim BusinessID As String = ""
        Dim strLinkID As String = ""
        Dim strFields As String = ""
        Dim strValues As String = ""
        Dim strCurrentLog As String = ""
        Dim UserID As String = ""

        ' Number of CatID fields read from the form. A missing or zero BusinessMaxCat setting
        ' gives 1, so at least CatID1 is read.
        MaxCat = CInt(Val(component.Setup(GetModuleID, "BusinessMaxCat")))
        If MaxCat = 0 Then MaxCat = 1

        ' A non-admin saving a listing owned by someone else leaves without writing, logging or
        ' redirecting.
        If Not fromAdmin AndAlso component.Record_Owned_By_Other("BusinessListings", "BusinessID", component.Request("BusinessID", True)) Then Exit Sub

        ' NewRec is the hidden field from PUB_Business_Modify. Any value except "Y" means an edit
        ' of the posted BusinessID.
        If component.Request("NewRec", True) <> "Y" Then

            BusinessID = component.Request("BusinessID", True)
            strCurrentLog = component.LangText("Business has been edited in the business directory") & vbNewLine
            component.Activity_Write("EDITBUSINESS", strCurrentLog, GetModuleID, BusinessID)

        Else

            ' PUB_Business_Modify already generated this id and gave it to Upload_Select_Files and
            ' Pricing_Show, so a new listing keeps it. A fresh identity is made only when none was
            ' posted.
            If component.Request("BusinessID", True) <> "" Then
                BusinessID = component.Request("BusinessID", True)
            Else
                BusinessID = modIdentity.GetIdentity()
            End If

            strCurrentLog = component.LangText("Business successfully posted in the business directory") & vbNewLine
            component.Activity_Write("ADDBUSINESS", strCurrentLog, GetModuleID, BusinessID)
        End If

        ' The group key stays the first id, while BusinessID may change inside the loop below.
        strLinkID = BusinessID

        ' The hidden UserID from the form keeps the existing owner when an admin saves; without
        ' it, the session user becomes the owner.
        If component.Request("UserID", True) <> "" Then
            UserID = component.Request("UserID", True)
        Else
            UserID = component.Session_User_ID()
        End If

        ' Deletes the whole group before rewriting it. If every CatID field is empty, the listing
        ' is removed and nothing is written back.
        control.ExecuteSQL(0, "DELETE FROM BusinessListings WHERE LinkID='" & component.FixWord(BusinessID) & "'")

        ' Example with MaxCat 3, CatID1=5, CatID2 empty and CatID3=9. Two rows are written: the
        ' original id X in category 5, and a new id Y in category 9. Both carry LinkID X.
        For c As Long = 1 To MaxCat

            If component.Request("CatID" & c, True) <> "" Then

                RecNumber = RecNumber + 1

                ' The first non-empty category keeps the original id; each further one gets a
                ' fresh identity.
                If RecNumber > 1 Then
                    BusinessID = modIdentity.GetIdentity()
                End If

                strFields = "BusinessName,ContactEmail,PhoneNumber,FaxNumber,SiteURL,Description,Address,City,State,ZipCode,Country,PortalID,FullDescription,AlbumID"
                ' In these value strings, names come before |$$| and values after it, separated by
                ' |%| and paired by position. Approved is written as 0 on every save, so an edited
                ' listing is unapproved until it is approved again.
                strValues = "BusinessID|%|CatID|%|LinkID|%|Approved|$$|" & BusinessID & "|%|" & component.Request("CatID" & c, True) & "|%|" & strLinkID & "|%|0"
                ' strFields lists the request fields copied into the row. The second name/value
                ' string sets UserID, Visits 0 and the current date in the same paired format.
                component.UpdateRecord(strFields, "BusinessListings", "BusinessID", BusinessID, strValues, "UserID|%|Visits|%|DatePosted|$$|" & UserID & "|%|0|%|" & component.Format_Date(System.DateTime.Now, 2, 0))
                component.Custom_Fields_Answers_Save(GetModuleID, BusinessID, UserID)

            End If

        Next

        ' Uploads and the approval check use the group key. Pricing_Add_To_Cart gets BusinessID,
        ' which after the loop is the last row written, or the original id when only one category
        ' was chosen.
        component.Upload_Save_Temp(GetModuleID, strLinkID)
        clsApprove.USR_Approval_Check(GetModuleID, strLinkID)
        component.Pricing_Add_To_Cart(GetModuleID, BusinessID)

        If fromAdmin Then
            component.Redirect("/cwadmin/admbusiness.aspx?PortalID=" & component.intPortalID)
        Else
            ' The user is sent to the detail page with Posted=Y. CatID1 serves as the category
            ' parameter.
            component.Redirect("businesses.aspx?DoAction=Display&CatID=" & clsEncoding.UrlEncode(component.Request("CatID1", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&BusinessID=" & BusinessID & "&Posted=Y")
        End If

    End Sub
    ''' <summary>
    ''' BUSINESS : USER INTERFACE, FORM>User interface for cretaing and modifying business listing.
    ''' </summary>
    ''' <remarks>
    '''  GLOBALS: BusinessID, fromAdmin
    '''''</remarks>
    Function PUB_Business_Modify(fromAdmin As Boolean) As String

        ' Form for posting or editing a listing. The hidden fields BusinessID, NewRec and UserID,
        ' the CatID1..n dropdowns and the named inputs are what PUB_Business_Save reads back.
        Dim sb As New StringBlock
        Dim RS, RSCats As New DataSet
        Dim i As Integer = 0
        Dim ModID As String = ""
        Dim strAction, NewRec, strAddress, strAlbumID, BusinessID, CatID, CurDate, strCity, strCountry, strEmail, strFax, strPhoneNumber, strName, strSiteURL, strState, strDesc, UserID, strZipCode As String
        Dim strFullDescription As String = ""
        Dim TotalFiles As Long = 0
        ' Val turns an empty or non-numeric setting into "0", which the category section treats
        ' like 1.
        Dim MaxCat As String = CStr(Val(component.Setup(GetModuleID, "BusinessMaxCat")))
        Dim Comment As New clsComments

        strAction = ""
        BusinessID = ""
        NewRec = ""
        strAddress = ""
        strCity = ""
        strCountry = ""
        strState = ""
        strDesc = ""
        strZipCode = ""
        strPhoneNumber = ""
        strSiteURL = ""
        strName = ""
        UserID = ""
        strFax = ""
        strEmail = ""
        CatID = ""
        CurDate = ""
        strAlbumID = ""

        ' Loads only a primary row (BusinessID = LinkID) joined to its owner in Members. The id of
        ' a category copy, an unknown id, or an owner missing from Members all lead to the
        ' new-listing form with a fresh id. FileCount comes from the upload count fragment.
        RS = control.ExecuteSQL(1, "SELECT B.*,M.Username," & component.Upload_SQL_Select_Count("B.BusinessID", GetModuleID, "") & " FROM BusinessListings AS B,Members AS M WHERE B.UserID=M.UserID AND BusinessID=LinkID AND BusinessID='" & component.FixWord(component.Request("BusinessID", True)) & "'")

        If RS.Tables(0).Rows.Count = 0 Then

            If fromAdmin Then
                strAction = "Add Business"
            Else
                strAction = "Post a Business"
                ' Only users posting a new listing pass the PostPostBusiness points check; admins
                ' and edits do not.
                component.Points_Check_Redirect(GetModuleID, "PostPostBusiness")
            End If

            BusinessID = modIdentity.GetIdentity()
            NewRec = "Y"
            ' Placeholder URL that the display code treats as no website.
            strSiteURL = "http://"
            UserID = component.Session_User_ID()
            CatID = component.Request("CatID", True)
            ModID = component.intPortalID
            ' A new listing is prefilled from the signed-in user's own profile, since
            ' GetUserInformation gets no user id here.
            strAddress = Component.GetUserInformation("StreetAddress")
            strCity = Component.GetUserInformation("City")
            strState = Component.GetUserInformation("State")
            strZipCode = Component.GetUserInformation("ZipCode")
            strCountry = component.GetUserInformation("Country")
            strEmail = Component.GetUserInformation("EmailAddress")
            strPhoneNumber = Component.GetUserInformation("PhoneNumber")
        Else
            strAction = "Edit Business"
            BusinessID = component.Request("BusinessID", True)
            CatID = component.openNull(RS.Tables(0).Rows(0).Item("CatID"))
            CurDate = component.openNull(RS.Tables(0).Rows(0).Item("DatePosted"))
            strName = component.openNull(RS.Tables(0).Rows(0).Item("BusinessName"))
            UserID = component.openNull(RS.Tables(0).Rows(0).Item("UserID"))
            strEmail = component.openNull(RS.Tables(0).Rows(0).Item("ContactEmail"))
            strPhoneNumber = component.openNull(RS.Tables(0).Rows(0).Item("PhoneNumber"))
            strFax = component.openNull(RS.Tables(0).Rows(0).Item("FaxNumber"))
            strSiteURL = component.openNull(RS.Tables(0).Rows(0).Item("SiteURL"))
            strDesc = component.openNull(RS.Tables(0).Rows(0).Item("Description"))
            strAddress = component.openNull(RS.Tables(0).Rows(0).Item("Address"))
            strCity = component.openNull(RS.Tables(0).Rows(0).Item("City"))
            strState = component.openNull(RS.Tables(0).Rows(0).Item("State"))
            strZipCode = component.openNull(RS.Tables(0).Rows(0).Item("ZipCode"))
            strCountry = component.openNull(RS.Tables(0).Rows(0).Item("Country"))
            strAlbumID = component.openNull(RS.Tables(0).Rows(0).Item("AlbumID"))
            ModID = component.openNull(RS.Tables(0).Rows(0).Item("PortalID"))
            strFullDescription = component.openNull(RS.Tables(0).Rows(0).Item("FullDescription"))
            TotalFiles = component.openNull(RS.Tables(0).Rows(0).Item("FileCount"))
        End If

        RS.Dispose()

        ' The first check passes START and the last passes END, with the function name Verify that
        ' the Save button calls. Custom field checks must stay between these two calls.
        sb.Send(component.Verify_Form("frmBusiness", "CatID1", "Category", "String", "START", "", "", "Verify", False))
        sb.Send(component.Verify_Form("frmBusiness", "BusinessName", "Business Name", "String"))
        sb.Send(component.Verify_Form_Custom("frmBusiness", GetModuleID))
        sb.Send(component.Verify_Form("frmBusiness", "FullDescription", "Full Description", "WYSIWYG", "END"))
        sb.Send(component.CountryJavaScript())

        If fromAdmin Then
            sb.Send(component.startFieldset("/cwadmin/admbusiness.aspx?DoAction=SaveBusiness", strAction, "Business"))
        Else
            sb.Send(component.startFieldset("businesses.aspx?DoAction=SaveBusiness", strAction, "Business"))
        End If

        ' TotalCat is written to the form, but PUB_Business_Save takes its count from the
        ' BusinessMaxCat setting.
        sb.Send(component.insHidden("TotalCat", MaxCat))
        sb.Send(component.insHidden("BusinessID", BusinessID))
        sb.Send(component.insHidden("NewRec", NewRec))
        sb.Send(component.insHidden("UserID", UserID))

        If fromAdmin Then
            'add filter inputs
            sb.Send(component.Filter_Inputs(GetModuleID))
        End If

        ' Pricing options are tied to the same BusinessID that PUB_Business_Save later passes on
        ' to the cart.
        sb.Send(component.Pricing_Show(GetModuleID, BusinessID))

        ' Single-category mode writes only CatID1, preset to the loaded or requested category.
        If Val(MaxCat) = 0 Or Val(MaxCat) = 1 Then
            sb.Send(component.insHidden("CatID1", CatID))
            sb.Send(component.Category_Select_Dropdown(GetModuleID, CatID, "frmBusiness", "CatID1"))
        Else

            ' Multi-category mode: CatID1 holds the primary row's category, then one dropdown per
            ' existing copy, then empty ones up to MaxCat. With MaxCat 4 and one copy this gives
            ' CatID1 (primary), CatID2 (copy), and CatID3 and CatID4 empty.
            i = 1

            sb.Send(component.insHidden("CatID" & i, CatID))
            sb.Send(component.Category_Select_Dropdown(GetModuleID, CatID, "frmBusiness", "CatID" & i, 0, i))

                ' Copies are the rows sharing this LinkID with a different BusinessID. For a new
                ' listing there are none.
                RSCats = control.ExecuteSQL(1, "SELECT CatID FROM BusinessListings WHERE LinkID='" & component.FixWord(BusinessID) & "' AND BusinessID <> '" & component.FixWord(BusinessID) & "'")

                For Each Category As DataRow In RSCats.Tables(0).Rows

                    i = i + 1
                    sb.Send(component.insHidden("CatID" & i, component.openNull(Category.Item("CatID"))))
                    sb.Send(component.Category_Select_Dropdown(GetModuleID, component.openNull(Category.Item("CatID")), "frmBusiness", "CatID" & i, 0, i, "", IIf(i > 1, True, False)))

                Next

                RSCats.Dispose()

                ' Pads up to MaxCat. PUB_Business_Save reads CatID1 through CatID<MaxCat> only.
                If Val(MaxCat) > i Then

                    For intCat As Integer = 1 To Val(MaxCat) - i

                        i = i + 1
                        sb.Send(component.insHidden("CatID" & i, ""))
                        sb.Send(component.Category_Select_Dropdown(GetModuleID, "", "frmBusiness", "CatID" & i, 0, i, "", IIf(i > 1, True, False)))

                    Next

                End If

        End If

        ' Admins pick the portal when PortalsEnable is "Enable". Everyone else sends a hidden
        ' PortalID: the current portal for a new listing, the stored one for an edit.
        If component.Setup(60, "PortalsEnable") = "Enable" And fromAdmin Then

            sb.Send(component.makeLabel("List Under Portal", False))
            sb.Send(component.insPortalSelect(ModID) & "<br/>")

        Else

            sb.Send(component.insHidden("PortalID", ModID))

        End If

        ' Non-admins get a link to their own photo albums, which a new window opens.
        If component.Setup(GetModuleID, "BusinessPhotoAlbum") = "Yes" And component.Setup(28, "PhotosEnable") = "Enable" And fromAdmin = False Then
            sb.Send(component.makeLabel("Photo Albums", False))
            sb.Send(component.insHref("photos.aspx?DoAction=Modify", "My Photo Albums", "", True, "", "", "", "", "", True, "") & "<br/>")
        End If


        sb.Send(component.makeLabel("Business Name", True))
        sb.Send(component.insTextbox("BusinessName", "250", "100", strName, "Textbox") & "<br/>")

        ' The upload selector gets the current file count and the listing id; PUB_Business_Save's
        ' Upload_Save_Temp uses the same id.
        sb.Send(component.Upload_Select_Files(TotalFiles, GetModuleID, BusinessID, ""))

        sb.Send(component.makeLabel("Contact Email", False))
        sb.Send(component.insTextbox("ContactEmail", "250", "100", strEmail, "Textbox") & "<br/>")

        sb.Send(component.makeLabel("Phone Number", False))
        sb.Send(component.insTextbox("PhoneNumber", "250", "30", strPhoneNumber, "Textbox") & "<br/>")

        sb.Send(component.makeLabel("Fax Number", False))
        sb.Send(component.insTextbox("FaxNumber", "250", "30", strFax, "Textbox") & "<br/>")

        ' And binds tighter than Or, so this reads (key And Not admin) Or admin. Admins always get
        ' the field; other users need the BusinessSiteURL key.
        If component.CompareKeys(component.Security("BusinessSiteURL"), True) And fromAdmin = False Or fromAdmin Then
            sb.Send(component.makeLabel("Site URL", False))
            sb.Send(component.insTextbox("SiteURL", "250", "255", strSiteURL, "Textbox") & "<br/>")
        End If

        sb.Send(component.makeLabel("Description", False))
        sb.Send(component.insTextarea("Description", "250", "60", strDesc, "") & "<br/>")

        ' In profile-address mode the address travels in hidden fields, and USR_Business_Display
        ' reads the owner's profile instead.
        If component.Setup(GetModuleID, "BusinessUserAddress") = "Yes" Then

            sb.Send(component.insHidden("Address", strAddress))

            sb.Send(component.insHidden("City", strCity))


            sb.Send(component.insHidden("Country", strCountry))

            sb.Send(component.insHidden("State", strState))

            sb.Send(component.insHidden("ZipCode", strZipCode))

        Else

            sb.Send(component.makeLabel("Street Address", False))
            sb.Send(component.insTextbox("Address", "250", "100", strAddress, "Textbox") & "<br/>")

            sb.Send(component.makeLabel("City", False))
            sb.Send(component.insTextbox("City", "250", "100", strCity, "Textbox") & "<br/>")

            sb.Send(component.makeLabel("Country", False))
            sb.Send(component.insCountryList(strCountry, "frmBusiness", "250", "Country") & "<br/>")

            sb.Send(component.makeLabel("State/Province", False))
            ' The state list is built for the loaded or prefilled country.
            sb.Send(component.insStateList(strState, strCountry, "250") & "<br/>")

            sb.Send(component.makeLabel("Postal Code", False))
            sb.Send(component.insTextbox("ZipCode", "250", "15", strZipCode, "Textbox") & "<br/>")

        End If

        If component.Setup(GetModuleID, "BusinessPhotos") = "Yes" And component.Setup(28, "PhotosEnable") = "Enable" Then

            ' Lists the albums of the signed-in user. The stored AlbumID is preselected by string
            ' comparison.
            RS = control.ExecuteSQL(1, "SELECT AlbumID,AlbumName FROM PhotoAlbums WHERE UserID='" & component.Session_User_ID() & "'")

            If RS.Tables(0).Rows.Count = 0 Then
                sb.Send(component.insHidden("AlbumID", ""))
            Else
                sb.Send(component.makeLabel("Additional Photo's", False))
                sb.Send("<select name=""AlbumID"" class=""Dropdown"">")
                ' Option value 0 means no album; USR_Business_Display treats a Val of 0 as none.
                sb.Send("<option value=""0"">" & component.LangText("--- Select a Photo Album ---") & "</option>")

                For Each Category As DataRow In RS.Tables(0).Rows
                    sb.Send("<option value=""" & component.openNull(Category.Item("AlbumID")) & """" & IIf(strAlbumID = component.openNull(Category.Item("AlbumID")), " selected=""selected""", "") & ">" & component.openNull(Category.Item("AlbumName")) & "</option>")
                Next

                sb.Send("</select><br/>")
            End If

            RS.Dispose()

        End If

        sb.Send(component.Custom_Fields_User_List("frmBusiness", GetModuleID, component.Request("BusinessID", True), component.Session_User_ID(), "", "1m"))

        ' Rich-text full description; USR_Business_Display shows it in place of the short
        ' description when it is non-empty.
        sb.Send(component.insWYSIWYG("FullDescription", "540", "300", "Business", strFullDescription) & "<br/>")
        sb.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        sb.Send(component.endFieldset())

        ' Comment moderation runs only for an existing listing. A DeleteComment request is
        ' processed before the manage call.
        If strAction = "Edit Business" Then

            If component.Request("DoAction", True) = "DeleteComment" Then
                Comment.PUB_Comments_Delete(GetModuleID, BusinessID)
            End If

            Comment.PUB_Comments_Manage(GetModuleID, BusinessID, "businesses.aspx")

        End If

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Sets the approval flag for a comma-separated list of ids from the BusinessList checkboxes.
    ''' Each id updates its own row and every row whose LinkID is that id, so a primary id changes
    ''' its whole category group. DoAction "ApproveBusiness" sets 1; any other value sets 0.
    ''' </summary>
    Sub ADM_Business_Approve()

        Dim i As Integer = 0
        Dim BusList() As String = Nothing
        BusList = Split(component.Request("BusinessID", True), ",")

        For i = 0 To UBound(BusList)
            If component.Request("DoAction", True) = "ApproveBusiness" Then
                control.ExecuteSQL(0, "UPDATE BusinessListings SET Approved='1' WHERE BusinessID='" & component.FixWord(BusList(i)) & "'")
                control.ExecuteSQL(0, "UPDATE BusinessListings SET Approved='1' WHERE LinkID='" & component.FixWord(BusList(i)) & "'")
            Else
                control.ExecuteSQL(0, "UPDATE BusinessListings SET Approved='0' WHERE BusinessID='" & component.FixWord(BusList(i)) & "'")
                control.ExecuteSQL(0, "UPDATE BusinessListings SET Approved='0' WHERE LinkID='" & component.FixWord(BusList(i)) & "'")
            End If
        Next

    End Sub

    ''' <summary>
    ''' BUSINESS : USER INTERFACE>display list of newest active businesses based on post date, will take a parameter user for how many businesses you want to 
    ''' display. This is what is being used on the home page as well.
    ''' </summary>
    Function PUB_Business_Newest(ByRef intTop As Long, fromHome As Boolean) As String

        ' Shows up to intTop newest listings, rendered by USR_Business_List in the configured
        ' layout. The title bar links to the RSS feed. Output is empty when BusinessEnable is not
        ' "Enable" or no rows come back.
        Dim sb As New StringBlock
        Dim i As Integer = 0
        Dim strHRef As String = ""
        Dim strClass As String = ""
        Dim Comment As New clsComments
        Dim RS As DataSet

        If component.Setup(GetModuleID, "BusinessEnable") = "Enable" Then

            RS = New DataSet
            ' The query text comes from Data_Table_Reader. Its rows must carry every column
            ' USR_Business_List reads, plus AccessKeys and AccessHide for the filter below.
            RS = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Business, intTop))

            If RS.Tables(0).Rows.Count > 0 Then

                sb.Send(component.startTable(GetModuleID))
                ' The count sits between ~~ markers inside the title text, as in the other
                ' LangText strings of this class.
                sb.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Businesses", "1", "rss.aspx?DoAction=Business", True))
                sb.Send(component.endTable())

                For Each Business As DataRow In RS.Tables(0).Rows
                    ' The test A Or (Not A And Not H) reduces to A Or Not H. A listing is hidden
                    ' only when the user lacks the category's AccessKeys and the category has
                    ' AccessHide set.
                    If (component.CompareKeys(component.openNull(Business.Item("AccessKeys")), True) _
                            Or (Not component.CompareKeys(component.openNull(Business.Item("AccessKeys")), True) _
                            And (Not (component.openBoolean(Business.Item("AccessHide")))))) Then

                        If component.OffSetRows(i) Then
                            strClass = "TableBody2"
                        Else
                            strClass = "TableBody1"
                        End If

                        sb.Send(USR_Business_List(i, RS))
                        i = i + 1
                    End If
                Next

                ' fromHome adds a right-aligned Read More link to the directory.
                If fromHome Then
                    sb.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("businesses.aspx", "Read More") & "</div>")
                End If
            End If

        End If

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Same output as PUB_Business_Newest, limited to listings with a featured pricing entry, and
    ''' with no RSS link in the title.
    ''' </summary>
    Function PUB_Business_Newest_Featured(ByRef intTop As Long, fromHome As Boolean) As String

        Dim sb As New StringBlock
        Dim i As Integer = 0
        Dim strHRef As String = ""
        Dim strClass As String = ""
        Dim Comment As New clsComments
        Dim RS As DataSet

        If component.Setup(GetModuleID, "BusinessEnable") = "Enable" Then

            RS = New DataSet
            ' The extra condition joins pricing rows whose UniqueID is the listing's BusinessID.
            ' The literal '20' must match GetModuleID.
            RS = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Business, intTop, , "PO.Featured='1' AND PO.UniqueID=BL.BusinessID AND PO.ModuleID='20'"))

            If RS.Tables(0).Rows.Count > 0 Then

                sb.Send(component.startTable(GetModuleID))
                sb.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Featured Businesses", "1", "", True))
                sb.Send(component.endTable())

                For Each Business As DataRow In RS.Tables(0).Rows
                    If (component.CompareKeys(component.openNull(Business.Item("AccessKeys")), True) _
                            Or (Not component.CompareKeys(component.openNull(Business.Item("AccessKeys")), True) _
                            And (Not (component.openBoolean(Business.Item("AccessHide")))))) Then

                        If component.OffSetRows(i) Then
                            strClass = "TableBody2"
                        Else
                            strClass = "TableBody1"
                        End If

                        sb.Send(USR_Business_List(i, RS))
                        i = i + 1
                    End If
                Next

                If fromHome Then
                    sb.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("businesses.aspx", "Read More") & "</div>")
                End If
            End If

        End If

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' BUSINESS : USER INTERFACE>display list of newest active businesses based on post date.
    ''' :used on signin page
    ''' </summary>
    Function PUB_Business_Newest_Simple(ByRef intTop As Long, fromHome As Boolean) As String

        ' Plain list of links to the newest listings, one per line, filtered by the same access
        ' rule. It is empty when BusinessEnable is not "Enable".
        Dim sb As New StringBlock
        Dim HRef As String = ""

        If component.Setup(GetModuleID, "BusinessEnable") = "Enable" Then

            Dim RS As New DataSet
            RS = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Business, intTop))

            If RS.Tables(0).Rows.Count > 0 Then

                For Each Business As DataRow In RS.Tables(0).Rows

                    If (component.CompareKeys(component.openNull(Business.Item("AccessKeys")), True) _
                                    Or (Not component.CompareKeys(component.openNull(Business.Item("AccessKeys")), True) _
                                    And (Not (component.openBoolean(Business.Item("AccessHide")))))) Then
                        HRef = "businesses.aspx?DoAction=Display&CatID=" & component.openNull(Business.Item("CatID")) & "&ListUnder=" & component.openNull(Business.Item("ListUnder")) & "&BusinessID=" & component.openNull(Business.Item("BusinessID"))
                        sb.Send(component.insHref(HRef, component.openNull(Business.Item("BusinessName")), , False, "NewestSimple") & "<br/>")
                    End If

                Next

                If fromHome Then
                    sb.Send(component.insHref("businesses.aspx", "Read More", , , "topmore"))
                End If

            End If

            RS.Dispose()

        End If

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' BUSINESS : USER INTERFACE>display list of random active businesses based on how many businesses the user wants to display. This is used on
    ''' the home page.
    ''' </summary>
    Function PUB_Business_Random(ByVal intItems As Integer, fromHome As Boolean) As String

        ' Shows up to intItems randomly chosen approved primary listings whose owner holds one of
        ' the BusinessRandom keys. Each is drawn inline in the same boxed style as
        ' USR_Business_List's default layout, with stripes following the number shown.
        Dim sb As New StringBlock
        Dim RS As New DataSet
        Dim HRef, RandomList As String
        Dim TotalNumber, RandomTotal, A As Integer
        Dim intLoop As Integer = 0
        Dim strUniqueID As String = ""
        Dim RandomNumber() As String = Nothing
        Dim strSQL As String = ""
        Dim strClass As String = ""
        Dim strDetails As String = ""
        Dim Comment As New clsComments
        Dim TempArray As String() = Nothing
        Dim strGroupAccess As String = ""
        Dim i As Integer = 0

        ' Builds the owner-key condition. Key values "|3|" and "|7|" become " AND (M.AccessKeys
        ' LIKE '%|3|%' OR M.AccessKeys LIKE '%|7|%')", since pipes are stripped and then re-added
        ' around each key.
        TempArray = Split(component.Security("BusinessRandom"), ",")
        strSQL = " AND ("

        For intKey As Integer = 0 To UBound(TempArray)

            If intKey > 0 Then strSQL = strSQL & " OR "
            strSQL = strSQL & "M.AccessKeys LIKE '%|" & component.FixWord(Replace(TempArray(intKey), "|", "")) & "|%'"

        Next

        strSQL = strSQL + ")"
        ' Selects approved primary rows. Shared categories must be assigned in CategoriesPortals
        ' to the current portal or to portal -1; unshared categories need the listing itself in
        ' the current portal.
        RS = control.ExecuteSQL(1, "SELECT M.Username,BL.BusinessID,BL.DatePosted,BL.BusinessName,BL.Description,BL.CatID,BL.SiteURL,BL.PhoneNumber,BL.Visits,BL.City,BL.State,BL.ZipCode,BL.ContactEmail,BL.Country,BL.Address,CAT.ListUnder,CAT.AccessKeys,CAT.AccessHide," & component.Upload_SQL_Select("BL.LinkID", GetModuleID, "1", "FileName", "") & " FROM BusinessListings AS BL, Members AS M, Categories AS CAT WHERE BL.UserID=M.UserID AND BL.CatID=CAT.CatID AND BL.Approved='1' AND BL.LinkID=BL.BusinessID AND ((CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID) AND CAT.Sharing='1') OR BL.PortalID='" & component.intPortalID & "' AND CAT.Sharing='0')" & strSQL)

        If RS.Tables(0).Rows.Count > 0 Then

            TotalNumber = RS.Tables(0).Rows.Count

            ' RandomTotal is the smaller of intItems and the row count. For example, 3 requested
            ' from 2 rows picks 2.
            If TotalNumber > intItems Then
                RandomTotal = intItems
            Else
                RandomTotal = TotalNumber
            End If

            ' Expected to return RandomTotal comma-separated row positions between 1 and
            ' TotalNumber. An empty result draws nothing, not even the title bar.
            RandomList = component.RandomNumberMultiple(TotalNumber, 1, RandomTotal)

            If RandomList <> "" Then

                RandomNumber = Split(RandomList, ",")
                sb.Send(component.startTable(GetModuleID))
                sb.Send(component.drawTitleBar("Random Businesses", "4", "rss.aspx?DoAction=Business", True))
                sb.Send(component.endTable())

                For A = 0 To UBound(RandomNumber)

                    ' Positions are 1-based, so 1 is subtracted to index the rows.
                    intLoop = CInt(Val(RandomNumber(A))) - 1
                    strUniqueID = component.openNull(RS.Tables(0).Rows(intLoop).Item("BusinessID"))

                    ' Same access rule as PUB_Business_Newest. Hidden picks are skipped, not
                    ' replaced, so fewer than RandomTotal listings can appear.
                    If (component.CompareKeys(component.openNull(RS.Tables(0).Rows(intLoop).Item("AccessKeys")), True) _
                            Or (Not component.CompareKeys(component.openNull(RS.Tables(0).Rows(intLoop).Item("AccessKeys")), True) _
                            And (Not (component.openBoolean(RS.Tables(0).Rows(intLoop).Item("AccessHide")))))) Then

                        ' The stripe follows i, the count of listings already shown, not the
                        ' random row index.
                        If component.OffSetRows(i) Then
                            strClass = "TableBody2"
                        Else
                            strClass = "TableBody1"
                        End If

                        HRef = "businesses.aspx?DoAction=Display&CatID=" & component.openNull(RS.Tables(0).Rows(intLoop).Item("CatID")) & "&ListUnder=" & component.openNull(RS.Tables(0).Rows(intLoop).Item("ListUnder")) & "&BusinessID=" & component.openNull(RS.Tables(0).Rows(intLoop).Item("BusinessID"))
                        strDetails = component.InsButton("Details", HRef, "details.png", "", "", "width:90px")

                        If component.openNull(RS.Tables(0).Rows(intLoop).Item("SiteURL")) <> "" And component.openNull(RS.Tables(0).Rows(intLoop).Item("SiteURL")) <> "http://" Then
                            strDetails = strDetails & component.InsButton("Visit", "#", "visit.png", "window.open('businesses.aspx?DoAction=Redirect&BusinessID=" & strUniqueID & "')", "_blank", "width:90px")
                        End If

                        strDetails = strDetails & component.InsButton("Refer", "refer.aspx?URL=" & clsEncoding.UrlEncode("/businesses.aspx?DoAction=Display&CatID=" & component.openNull(RS.Tables(0).Rows(intLoop).Item("CatID")) & "&ListUnder=" & component.openNull(RS.Tables(0).Rows(intLoop).Item("ListUnder")) & "&BusinessID=" & strUniqueID), "refer.png", "", "", "width:90px")

                        sb.Send("<table class=""Table"" width=""100%"">")
                        sb.Send("<tr class=""TableHeader"">")

                        sb.Send("<td>" & component.insHref(HRef, component.openNull(RS.Tables(0).Rows(intLoop).Item("BusinessName")), "", False) & "</td>")
                        sb.Send("<td align=""right""><span class=""businessHits"">" & component.LangText("Hits:") & " " & Val(component.openNull(RS.Tables(0).Rows(intLoop).Item("Visits"))) & "</span></td>")
                        sb.Send("</tr><tr class=""" & strClass & """>")
                        sb.Send("<td valign=""top"" width=""100%"">" & IIf(component.openNull(RS.Tables(0).Rows(intLoop).Item("FileName")) <> "", component.LoadImage(component.openNull(RS.Tables(0).Rows(intLoop).Item("FileName")), GetModuleID, 1, False, "left"), "") & clsEncoding.HTMLEncode(component.openNull(RS.Tables(0).Rows(intLoop).Item("Description"))) & "</td>")
                        sb.Send("<td align=""right"" valign=""top"" width=""55"">" & strDetails & "</td>")
                        sb.Send("</tr><tr class=""TableHeader"">")
                        sb.Send("<td colspan=""2"">")
                        sb.Send("<table width=""98%"">")
                        sb.Send("<tr class=""TableHeader"">")
                        ' Unlike USR_Business_List, the comment and rating links here take CatID
                        ' and ListUnder from the row, not from the request.
                        sb.Send("<td width=""33%"">" & IIf(component.Setup(8, "CNRCEnable") = "Yes", component.InsButton("Add Comment", "comment.aspx?CatID=" & component.openNull(RS.Tables(0).Rows(intLoop).Item("CatID")) & "&ListUnder=" & component.openNull(RS.Tables(0).Rows(intLoop).Item("ListUnder")) & "&BusinessID=" & strUniqueID, "comment.png", ""), "") & " " & IIf(component.Setup(8, "CNRREnable") = "Yes", component.InsButton("Rate It", "rating.aspx?CatID=" & component.openNull(RS.Tables(0).Rows(intLoop).Item("CatID")) & "&ListUnder=" & component.openNull(RS.Tables(0).Rows(intLoop).Item("ListUnder")) & "&BusinessID=" & strUniqueID, "rating.png", ""), "") & "</td>")

                        If component.Setup(8, "CNRCEnable") = "Yes" Then
                            sb.Send("<td width=""33%"" align=""center"">" & component.LangText("Member Comments") & " (" & Comment.PUB_Comments_Total(GetModuleID, strUniqueID) & ")</td>")
                        End If

                        If component.Setup(8, "CNRREnable") = "Yes" Then
                            sb.Send("<td width=""33%"" align=""right"">" & component.LangText("Rating:") & " " & component.Rating_Stars(GetModuleID, strUniqueID) & "</td>")
                        End If

                        sb.Send("</tr>")
                        sb.Send("</table>")
                        sb.Send("</tr>")
                        sb.Send("</table>")
                        sb.Send("<br/>")

                        i = i + 1

                    End If

                Next

                If fromHome Then
                    sb.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("businesses.aspx", "Read More") & "</div>")
                End If
            End If

        End If

        RS.Dispose()
        PUB_Business_Random = sb.HTMLsource


    End Function

    ''' <summary>
    ''' BUSINESS : USER INTERFACE>display list of random active businesses based on how many businesses the user wants to display
    ''' </summary>
    ''' <remarks>intItems</remarks>
    Function PUB_Business_Random_Simple(ByVal intItems As Integer, fromHome As Boolean) As String

        ' Link-only variant of PUB_Business_Random. It has no BusinessRandom owner-key filter and
        ' ignores the BusinessEnable switch.
        Dim sb As New StringBlock
        Dim RS As New DataSet
        Dim BusLink, RandomList As String
        Dim TotalNumber, RandomTotal, A As Integer
        Dim intLoop As Integer = 0
        Dim RandomNumber() As String = Nothing
        Dim strData As String = ""

        BusLink = ""
        TotalNumber = 0
        A = 0
        RandomNumber = Nothing
        ' Same visibility rules as PUB_Business_Random, but the upload fragment is keyed on
        ' BL.BusinessID rather than LinkID, and rows are ordered newest first.
        RS = control.ExecuteSQL(1, "SELECT M.Username,BL.BusinessID,BL.DatePosted,BL.BusinessName,BL.Description,BL.CatID,BL.SiteURL,BL.PhoneNumber,BL.Visits,BL.City,BL.State,BL.ZipCode,BL.ContactEmail,BL.Country,BL.Address,CAT.ListUnder,CAT.AccessKeys,CAT.AccessHide," & component.Upload_SQL_Select("BL.BusinessID", GetModuleID, "1", "FileName", "") & " FROM BusinessListings AS BL, Members AS M, Categories AS CAT WHERE BL.UserID=M.UserID AND BL.CatID=CAT.CatID AND BL.Approved='1' AND BL.LinkID=BL.BusinessID AND ((CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID) AND CAT.Sharing='1') OR BL.PortalID='" & component.intPortalID & "' AND CAT.Sharing='0') ORDER By DatePosted DESC")

        If RS.Tables(0).Rows.Count > 0 Then

            TotalNumber = RS.Tables(0).Rows.Count

            If TotalNumber > intItems Then
                RandomTotal = intItems
            Else
                RandomTotal = TotalNumber
            End If

            ' Positions from RandomNumberMultiple are 1-based, hence the - 1 when indexing below.
            RandomList = component.RandomNumberMultiple(TotalNumber, 1, RandomTotal)

            If RandomList <> "" Then

                RandomNumber = Split(RandomList, ",")

                For A = 0 To UBound(RandomNumber)

                    intLoop = CInt(Val(RandomNumber(A))) - 1
                    BusLink = component.openNull(RS.Tables(0).Rows(intLoop).Item("BusinessID"))

                    If (component.CompareKeys(component.openNull(RS.Tables(0).Rows(intLoop).Item("AccessKeys")), True) _
                            Or (Not component.CompareKeys(component.openNull(RS.Tables(0).Rows(intLoop).Item("AccessKeys")), True) _
                            And (Not (component.openBoolean(RS.Tables(0).Rows(intLoop).Item("AccessHide")))))) Then

                        strData = "businesses.aspx?DoAction=Display&CatID=" & component.openNull(RS.Tables(0).Rows(intLoop).Item("CatID")) & "&ListUnder=" & component.openNull(RS.Tables(0).Rows(intLoop).Item("ListUnder")) & "&BusinessID=" & component.openNull(RS.Tables(0).Rows(intLoop).Item("BusinessID"))
                        sb.Send(component.insHref(strData, component.openNull(RS.Tables(0).Rows(intLoop).Item("BusinessName")), , False) & "<br/>")

                    End If

                Next

                If fromHome Then
                    sb.Send(component.insHref("businesses.aspx", "Read More", , , "topmore"))
                End If

            End If

        End If

        RS.Dispose()
        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' BUSINESS : USER INTERFACE>display list of random active businesses pics to display.
    ''' </summary>
    Function PUB_Business_Random_Pics(ByVal intItems As Integer) As String

        ' Shows images only, for up to intItems random visible listings, using the same selection
        ' and access rules as PUB_Business_Random_Simple.
        Dim sb As New StringBlock
        Dim RS As New DataSet
        Dim strSQL, RandomList, BusLink As String
        Dim TotalNumber, RandomTotal, A As Integer
        Dim intLoop As Integer = 0
        Dim RandomNumber() As String = Nothing

        BusLink = ""
        TotalNumber = 0
        A = 0
        RandomNumber = Nothing
        strSQL = "SELECT M.Username,BL.BusinessID,BL.BusinessName,CAT.ListUnder,CAT.AccessKeys,CAT.AccessHide," & component.Upload_SQL_Select("BL.LinkID", GetModuleID, "1", "FileName", "") & " FROM BusinessListings AS BL, Members AS M, Categories AS CAT WHERE BL.UserID=M.UserID AND BL.CatID=CAT.CatID AND BL.Approved='1' AND BL.LinkID=BL.BusinessID AND ((CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID) AND CAT.Sharing='1') OR BL.PortalID='" & component.intPortalID & "' AND CAT.Sharing='0') ORDER By DatePosted DESC"
        RS = control.ExecuteSQL(1, strSQL)

        If RS.Tables(0).Rows.Count > 0 Then

            TotalNumber = RS.Tables(0).Rows.Count

            If TotalNumber > intItems Then
                RandomTotal = intItems
            Else
                RandomTotal = TotalNumber
            End If

            RandomList = component.RandomNumberMultiple(TotalNumber, 1, RandomTotal)

            If RandomList <> "" Then

                RandomNumber = Split(RandomList, ",")

                For A = 0 To UBound(RandomNumber)

                    intLoop = CInt(Val(RandomNumber(A))) - 1
                    BusLink = component.openNull(RS.Tables(0).Rows(intLoop).Item("BusinessID"))

                    If (component.CompareKeys(component.openNull(RS.Tables(0).Rows(intLoop).Item("AccessKeys")), True) _
                            Or (Not component.CompareKeys(component.openNull(RS.Tables(0).Rows(intLoop).Item("AccessKeys")), True) _
                            And (Not (component.openBoolean(RS.Tables(0).Rows(intLoop).Item("AccessHide")))))) Then

                        ' A listing without an upload writes no image, but the line break is still
                        ' written for it.
                        sb.Send(IIf(component.openNull(RS.Tables(0).Rows(intLoop).Item("FileName")) <> "", component.LoadImage(component.openNull(RS.Tables(0).Rows(intLoop).Item("FileName")), GetModuleID, 1, False), ""))
                        sb.Send("<br/>")

                    End If

                Next

            End If

        End If

        RS.Dispose()

        PUB_Business_Random_Pics = sb.HTMLsource

    End Function

    ''' <summary>
    ''' BUSINESS : USER INTERFACE>This funtion is used to search the database for businesses. This search is done based on user input, using
    ''' keywords, criteria and other user inputs.
    ''' </summary>
    ''' <remarks>strPageName, Keywords, Miles, PostalCode, State, UserID</remarks>
    Function PUB_Business_Search(ByVal strPageName As String) As String

        ' Runs the directory search behind USR_Business_Search and draws one page of results with
        ' page links. Output is empty unless Keywords, PostalCode, State or UserID is given.
        Dim sb As New StringBlock
        Dim LinkID As Long = 0
        Dim blnFound As Boolean = False
        Dim sqlSearch, strHRef, strQuery As String
        Dim i, PageNumber, intStart, intEnd, PageCount, RecordCount, intPerPage As Integer
        Dim intLoop As Integer = 0
        Dim RS As DataSet

        If component.Request("Keywords", True) <> "" Or component.Request("PostalCode", True) <> "" Or component.Request("State", True) <> "" Or component.Request("UserID", True) <> "" Then

            sqlSearch = ""

            If component.Request("Keywords", True) <> "" Then
                ' A keyword matches anywhere in the business name, the description or the owner's
                ' username.
                sqlSearch = sqlSearch & " (BL.BusinessName LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR BL.Description LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR M.Username LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%')"
            End If

            If component.Request("State", True) <> "" Then

                If sqlSearch <> "" Then
                    sqlSearch = sqlSearch & " AND"
                End If

                ' State must match exactly, and it is ANDed with the keyword test when both are
                ' given.
                sqlSearch = sqlSearch & " (BL.State='" & component.FixWord(component.Request("State", True)) & "')"

            End If

            If component.Request("UserID", True) <> "" Then
                ' The UserID branch ignores the keyword and state conditions. It lists every
                ' primary listing of that member in the current portal, with the custom field
                ' clauses applied.
                strQuery = "SELECT CAT.CatID,CAT.ListUnder,BL.BusinessID,BL.Description,BL.Visits,BL.BusinessName,BL.ZipCode FROM BusinessListings AS BL,Categories AS CAT,Members AS M" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE CAT.CatID=BL.CatID AND BL.UserID=M.UserID AND BL.LinkID=BL.BusinessID AND BL.UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND BL.PortalID='" & component.intPortalID & "'" & component.Custom_Fields_Where_Clause(GetModuleID, "BL.BusinessID") & " ORDER BY BL.BusinessName"
            Else
                ' Otherwise a category must be assigned to this portal or to portal -1, or be
                ' unshared with the listing posted in this portal. Keyword, state and custom field
                ' conditions are appended.
                strQuery = "SELECT CAT.CatID,CAT.ListUnder,BL.BusinessID,BL.Description,BL.Visits,BL.BusinessName,BL.ZipCode FROM BusinessListings AS BL,Categories AS CAT,Members AS M" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE CAT.CatID=BL.CatID AND BL.UserID=M.UserID AND BL.LinkID=BL.BusinessID AND (CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID) OR BL.PortalID='" & component.intPortalID & "' AND CAT.Sharing='0' AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE PortalID='" & component.intPortalID & "' AND CatID=CAT.CatID))" & IIf(sqlSearch <> "", " AND " & sqlSearch, "") & "" & component.Custom_Fields_Where_Clause(GetModuleID, "BL.BusinessID") & " ORDER BY BL.BusinessName"
            End If

            RS = New DataSet
            RS = control.ExecuteSQL(1, strQuery)

            PageNumber = Val(component.Request("Page", True))
            ' Same paging scheme as USR_Business_Category: RecPerAPage 10 gives rows 0–9 on page 1
            ' and rows 20–29 on page 3.
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            RecordCount = RS.Tables(0).Rows.Count
            PageCount = If(intPerPage > 0, RecordCount / intPerPage, 0)
            If RecordCount Mod 20 <> 0 Then
                PageCount = PageCount
            End If

            If PageNumber <= 1 Then
                intStart = 0
                PageNumber = 1
            Else
                intStart = PageNumber * intPerPage - intPerPage + PageNumber - 1
            End If

            intEnd = intStart + intPerPage

            ' This clamp uses <=. With 29 records on page 3, intEnd 29 becomes 28, so rows 20–28
            ' are shown and the header reads "21 - 29".
            If RecordCount <= intEnd Then
                intEnd = RecordCount - 1
            End If

            If RS.Tables(0).Rows.Count > 0 Then

                ' The header counts rows before distance filtering, which can still hide rows on
                ' this page; hence "of about".
                sb.Send("<div style=""width:100%"" class=""TableTitle"">" & component.LangText("Search Results") & " " & (intStart + 1) & " - " & (intEnd + 1) & " " & component.LangText("of about") & " " & RecordCount & "</div><br/>")

                For i = intStart To intEnd

                    If RS.Tables(0).Rows.Count = i Then
                        Exit For
                    End If

                    ' A row passes when its distance from PostalCode is below Miles. It is also
                    ' shown when Miles is "ANY" or PostalCode is empty. A PostalCode with no Miles
                    ' value gives Val 0, and then no row passes.
                    If component.Request("Miles", True) <> "ANY" And (Val(component.Radius_findZipDistance(component.Request("PostalCode", True), component.openNull(RS.Tables(0).Rows(i).Item("ZipCode")))) < Val(component.Request("Miles", True))) Then
                        blnFound = True
                    Else
                        blnFound = False
                    End If

                    If (blnFound Or component.Request("Miles", True) = "ANY" Or component.Request("PostalCode", True) = "") Then

                        strHRef = "businesses.aspx?DoAction=Display&CatID=" & component.openNull(RS.Tables(0).Rows(i).Item("CatID")) & "&ListUnder=" & component.openNull(RS.Tables(0).Rows(i).Item("ListUnder")) & "&BusinessID=" & component.openNull(RS.Tables(0).Rows(i).Item("BusinessID"))
                        sb.Send("<b>" & component.insHref(strHRef, component.openNull(RS.Tables(0).Rows(i).Item("BusinessName")), , False, "SearchTitle") & "</b><br/>")

                        If (component.openNull(RS.Tables(0).Rows(i).Item("Description")) <> "") Then
                            sb.Send(component.openNull(RS.Tables(0).Rows(i).Item("Description")) & "<br/>")
                        Else
                            sb.Send(component.LangText("(No Description Available)") & "<br/>")
                        End If

                        ' The full absolute URL is shown as the link text under the description.
                        sb.Send(component.insHref(strHRef, component.FormatHref(component.GetSiteDomain & strHRef), , False, "SearchURL") & "<br/>")
                        sb.Send("<span class=""SearchVisits"">" & component.LangText("Visits:") & " " & Val(component.openNull(RS.Tables(0).Rows(i).Item("Visits"))) & "</span>")
                        sb.Send("<br/><br/>")

                        intLoop = intLoop + 1

                    End If

                Next

                ' Page links repeat every criterion, URL-encoded, so each page re-runs the same
                ' search.
                sb.Send(component.PageList(RecordCount, intPerPage, PageNumber, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords", True)) & "&State=" & clsEncoding.UrlEncode(component.Request("State", True)) & "&PostalCode=" & clsEncoding.UrlEncode(component.Request("PostalCode", True)) & "&Miles=" & clsEncoding.UrlEncode(component.Request("Miles", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&"))

            Else

                sb.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.") & "</p>")

            End If

            RS.Dispose()

        End If

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Shows up to eight approved listing images (pType '1' uploads of this module in the current
    ''' portal) in a two-column grid, ordered by business name descending. Names can be shown under
    ''' the images, and a Read More link added for the home page.
    ''' </summary>
    Function PUB_Business_Listing(ByVal withName As Boolean, fromHome As Boolean) As String

        Dim sb As New StringBlock
        Dim a As Integer = 0
        Dim RS As New DataSet

        RS = control.ExecuteSQL(1, "SELECT TOP 8 UL.UniqueID,UL.FileName,B.BusinessID,B.BusinessName FROM BusinessListings AS B,Uploads AS UL WHERE UL.UniqueID=B.BusinessID AND UL.Approved='1' AND UL.pType='1' AND UL.PortalID='" & component.intPortalID & "' AND UL.ModuleID='" & GetModuleID & "' ORDER BY BusinessName DESC")

        If RS.Tables(0).Rows.Count > 0 Then
            sb.Send("<table width=""240"">")

            ' Each pass writes two cells: i advances inside the body and again at Next. A pass
            ' stops early when the rows run out, so 3 rows give one full pair and one single cell.
            For i As Integer = 0 To 7

                If (RS.Tables(0).Rows.Count = i) Then Exit For

                If a = 0 Or a = 2 Or a = 4 Or a = 6 Or a = 8 Then
                    sb.Send("<tr>")
                End If

                ' The image links carry only BusinessID, with no DoAction.
                sb.Send("<td align=""center"" valign=""Bottom""><br/>" & component.insHref("businesses.aspx?BusinessID=" & component.openNull(RS.Tables(0).Rows(i).Item("UniqueID")), component.LoadImage(component.openNull(RS.Tables(0).Rows(i).Item("FileName")), GetModuleID, 1, False), "", False) & IIf(withName = True, "<br/>" & component.openNull(RS.Tables(0).Rows(i).Item("BusinessName")), "") & "</td>")

                i = i + 1
                If (RS.Tables(0).Rows.Count = i) Then Exit For

                sb.Send("<td align=""center"" valign=""Bottom""><br/>" & component.insHref("businesses.aspx?BusinessID=" & component.openNull(RS.Tables(0).Rows(i).Item("UniqueID")), component.LoadImage(component.openNull(RS.Tables(0).Rows(i).Item("FileName")), GetModuleID, 1, False), "", False) & IIf(withName = True, "<br/>" & component.openNull(RS.Tables(0).Rows(i).Item("BusinessName")), "") & "</td>")

                If a = 0 Or a = 2 Or a = 4 Or a = 6 Or a = 8 Then
                    sb.Send("</tr>")
                End If

                a = a + 1
            Next

            sb.Send("</table>")

            If fromHome Then
                sb.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("businesses.aspx", "Read More") & "</div>")
            End If

        End If

        RS.Dispose()

        PUB_Business_Listing = sb.HTMLsource

    End Function

    ''' <summary>
    ''' Fixed notice for a listing still waiting for approval.
    ''' </summary>
    Function USR_Business_Waiting_Approval() As String
        Return "<p class=""SuccessMsg"">" & component.LangText("The business that you have just posted is waiting for approval.") & "</p>"
    End Function

End Class
