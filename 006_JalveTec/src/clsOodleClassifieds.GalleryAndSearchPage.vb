Option Strict Off

Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Math
Imports System.Xml
Imports System.Web.HttpServerUtility
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Image
Imports System.Drawing.Imaging
Imports System.Web.Mail

Partial Public Class clsOodleClassifieds


    ''' <summary>
    ''' Gallery form of the category listing, called by USR_Classifieds_Category when View is
    ''' Gallery. It uses the same default view, OrderBy whitelist, per-category price rule, queries
    ''' and paging arithmetic, but renders ads as picture boxes, three per table row.
    ''' </summary>
    Public Function USR_Classifieds_Category_Gallery_View() As String
        Dim strHelp As StringBlock = New StringBlock()


        'Variables

        Dim strURL As String = ""
        Dim lngCount As Long = 0
        Dim intPage As Integer = 0
        Dim intCount As Integer = 0
        Dim intEnd As Integer = 0
        Dim intStart As Integer = 0
        Dim intNumPages As Integer = 0
        Dim intCountPage As Integer = 0
        Dim intRecordCount As Integer = 0
        Dim intAdCount As Integer = 0
        ' This is the default order, narrowed to date alone for the featured list below.
        Dim strOrderBy As String = "Featured DESC,CA.DatePosted DESC"
        ' When this value is "Yes", the seller link is left out of each box.
        Dim strPurchaseListings As String = component.Setup(GetModuleID, "ClassifiedNoUser")
        Dim strPicture As String = ""
        Dim strFontBOLD As String = ""
        Dim strFontEBOLD As String = ""
        Dim strTableBodyHighlight As String = ""
        Dim strView As String = "Grid"
        Dim bolShowPrice As Boolean = True
        Dim strSQL As String = ""

        'Set Default Viewing format
        If component.Setup(GetModuleID, "ClassifiedDefView") <> "" Then strView = component.Setup(GetModuleID, "ClassifiedDefView")

        'View Type for temp
        If component.Request("View", True) <> "" Then strView = component.Request("View", True)

        'Display Template
        If component.Request("DoAction", True) <> "Featured" Then strHelp.Send(component.Category_Layout_Load(GetModuleID, "classifieds.aspx"))

        'Order By for temp
        If component.Request("DoAction", True) = "Featured" Then strOrderBy = "CA.DatePosted DESC"
        ' Only "CA.DatePosted" or "CA.Price" followed by ASC or DESC is accepted. Since the value
        ' goes into the SQL as is, anything else keeps the default order.
        If component.Request("OrderBy", True) <> "" AndAlso System.Text.RegularExpressions.Regex.IsMatch(component.Request("OrderBy", True), "^CA\.(DatePosted|Price) (ASC|DESC)$") Then strOrderBy = component.Request("OrderBy", True)

        ' For a member listing, a line naming the member whose ads follow is shown first.
        If component.Request("DoAction", True) = "UserID" And (component.Request("UserID", True) <> "") Then
            strHelp.Send(component.LangText("Showing ads for: ~~" & component.UserIDRead(component.Request("UserID", True)) & "~~", True) & "<br/>")
        End If

        'Determine if shows price or not
        Dim dsCheckPrice As New DataSet
        ' Prices are hidden only when the first CUSTOMCLASS script holds "No" under "PRICE" plus
        ' the CatID.
        If component.Request("CatID", True) <> "" Then
            dsCheckPrice = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='CUSTOMCLASS'")
            If dsCheckPrice.Tables(0).Rows.Count > 0 Then
                If component.ParseXML("PRICE" & component.Request("CatID", True), component.openNull(dsCheckPrice.Tables(0).Rows(0).Item("ScriptText"), False)) = "No" Then bolShowPrice = False
            End If
            dsCheckPrice.Dispose()
        End If

        ' The three queries match the grid view's filters: approved, unsold, unexpired ads whose
        ' LinkID equals their AdID. They differ by featured pricing option with the current
        ' portal, by one member with no portal filter, or by category. These queries do not select
        ' Visits, since the boxes do not show it.
        Select Case component.Request("DoAction", True)
            Case "Featured"

                '** SQL Begin
                strSQL = "SELECT CA.AdID,CA.Title,CA.Description,M.Username,M.UserID," &
                    "CA.DatePosted,CA.CatID,CA.Price," & component.Upload_SQL_Select("CA.AdID", GetModuleID, "1", "FileName", "") &
                    "," & component.Pricing_Select_Tables_SQL("CA.AdID", GetModuleID, False) &
                    " FROM ClassifiedsAds AS CA,Members AS M, Categories AS CAT,PricingOptions AS PO WHERE CA.UserID=M.UserID AND CA.CatID=CAT.CatID" &
                    " AND CA.Approved='1' AND CA.EndDate > '" & component.Format_Date(CStr(Now()), 6, 0) & "' AND CA.LinkID=CA.AdID AND CA.SoldOut='0'" &
                    " AND CA.PortalID='" & component.intPortalID & "'" &
                    " AND (PO.Featured='1' AND PO.UniqueID=CA.AdID AND PO.ModuleID='" & GetModuleID & "') ORDER BY " & strOrderBy
                '** SQL End

            Case "UserID"
                '** SQL Begin
                strSQL = "SELECT CA.AdID,CA.Title,CA.Description,M.Username,M.UserID," &
                    "CA.DatePosted,CA.CatID,CA.Price," & component.Upload_SQL_Select("CA.AdID", GetModuleID, "1", "FileName", "") &
                    "," & component.Pricing_Select_Tables_SQL("CA.AdID", GetModuleID, True) &
                    " FROM ClassifiedsAds AS CA,Members AS M, Categories AS CAT WHERE CA.UserID=M.UserID AND CA.CatID=CAT.CatID" &
                    " AND CA.Approved='1' AND CA.EndDate > '" & component.Format_Date(CStr(Now()), 6, 0) & "' AND CA.LinkID=CA.AdID AND CA.SoldOut='0'" &
                    " AND CA.UserID='" & component.FixWord(component.Request("UserID", True)) & "' ORDER BY " & strOrderBy
                '** SQL End

            Case Else
                '** SQL Begin
                strSQL = "SELECT CA.AdID,CA.Title,CA.Description,M.Username,M.UserID," &
                    "CA.DatePosted,CA.CatID,CA.Price," & component.Upload_SQL_Select("CA.AdID", GetModuleID, "1", "FileName", "") &
                    "," & component.Pricing_Select_Tables_SQL("CA.AdID", GetModuleID, True) &
                    " FROM ClassifiedsAds AS CA,Members AS M, Categories AS CAT WHERE CA.UserID=M.UserID AND CA.CatID=CAT.CatID" &
                    " AND CA.Approved='1' AND CA.EndDate > '" & component.Format_Date(CStr(Now()), 6, 0) & "' AND CA.LinkID=CA.AdID AND CA.SoldOut='0'" &
                    " AND (CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1' OR" &
                    " CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='0' AND CA.PortalID='" & component.intPortalID & "') ORDER BY " & strOrderBy
                '** SQL End
        End Select

        Dim myData As DataSet
        myData = control.ExecuteSQL(1, strSQL)

        ' A missing or non-numeric Page becomes 0 through Val and is treated as page 1 below.
        intPage = CInt(Val(component.Request("Page", True)))
        ' The value is one less than the configured records per page because the range intStart to
        ' intEnd is inclusive.
        intCountPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1

        intRecordCount = myData.Tables(0).Rows.Count
        'Set Number of Pages
        If intCountPage <> 0 Then intNumPages = intRecordCount / intCountPage
        If intRecordCount Mod 20 <> 0 Then intNumPages = intNumPages

        'Sets Pages
        If intPage <= 1 Then
            intStart = 0
            intPage = 1

        Else
            ' This equals (intPage - 1) * (intCountPage + 1). With 12 per page (intCountPage = 11)
            ' and page 2, intStart = 22 - 11 + 1 = 12 and intEnd = 23, covering the second twelve
            ' records.
            intStart = (intPage * intCountPage) - intCountPage + intPage - 1

        End If
        intEnd = intStart + intCountPage
        ' On a short last page the end index is clamped to the final row, for example 17 records
        ' on page 2 of 12 give intEnd = 16.
        If intRecordCount < intEnd Then intEnd = intRecordCount - 1


        'Display records
        If myData.Tables(0).Rows.Count > 0 Then
            strHelp.Send("<table class=""ClassifiedPicTbl"">")
            strHelp.Send(component.startRow(0, "", ""))
            ' The sorting header spans the three ad columns of each row.
            strHelp.Send(component.drawColumn(1, 0, USR_Classifieds_Sorting(strView), True, "", 3, "", "", "", "", True, "", "", ""))
            strHelp.Send(component.endRow())

            strURL = "classifieds.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&OrderBy=[[OrderBy]]"

            ' Each pass draws up to three ads in one row by advancing intCount by hand twice, and
            ' Next then adds one more. From 0 to 9 the rows hold ads 0 to 2, 3 to 5 and 6 to 8,
            ' then ad 9 with two empty cells.
            For intCount = intStart To intEnd
                ' This exit is needed when intEnd was not clamped because the record count equals
                ' it exactly, leaving intEnd one past the last row.
                If myData.Tables(0).Rows.Count = intCount Then Exit For
                strHelp.Send("<tr>")

                If component.openBoolean(myData.Tables(0).Rows(intCount).Item("BoldTitle")) = True Then
                    strFontBOLD = "<b>"
                    strFontEBOLD = "</b>"
                Else
                    strFontBOLD = ""
                    strFontEBOLD = ""
                End If
                If component.openBoolean(myData.Tables(0).Rows(intCount).Item("Highlight")) = True Then
                    strTableBodyHighlight = "TableBodyHighlight"
                Else
                    strTableBodyHighlight = ""
                End If

                ' The box links to the display page with the row's AdID and CatID. This replaces
                ' the sort URL built above.
                strURL = "classifieds.aspx?DoAction=Display&AdID=" & component.openNull(myData.Tables(0).Rows(intCount).Item("AdID"), False) & "&CatID=" & component.openNull(myData.Tables(0).Rows(intCount).Item("CatID"), False)
                If component.openNull(myData.Tables(0).Rows(intCount).Item("FileName"), False) <> "" Then
                    strPicture = component.LoadImage(component.openNull(myData.Tables(0).Rows(intCount).Item("FileName"), False), GetModuleID, 1, False, "left", "")
                Else
                    ' Only the first box in a row falls back to the 200 by 200 no-photo image. The
                    ' second and third boxes show no picture when FileName is empty.
                    strPicture = component.insImage("/images/admin/no_photo.jpg", "No Image Available", "", "", True, "", " height=""200"" width=""200""")
                End If


                strHelp.Send("<td valign=""bottom""><div class=""AdBox"">")
                strHelp.Send(component.insHref(strURL, strPicture, "", False, "", "", "", "", "", True, "") & "<br/>")
                strHelp.Send(strFontBOLD & component.insHref(strURL, component.openNull(myData.Tables(0).Rows(intCount).Item("Title"), False), "", False, "", "", "", "", "", True, "") & strFontEBOLD & "<br/>")

                ' The bottom line of a box puts the seller link on the left, unless
                ' ClassifiedNoUser is "Yes", and the price on the right, unless the category hides
                ' prices. The bold tags wrap both.
                strHelp.Send("<table border=""0"" cellpadding=""0"" cellspacing=""0"" width=""100%""><tr><td>" &
                    IIf(strPurchaseListings <> "Yes", strFontBOLD & component.insHref("classifieds.aspx?DoAction=UserID&UserID=" & component.openNull(myData.Tables(0).Rows(intCount).Item("UserID"), False) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), component.openNull(myData.Tables(0).Rows(intCount).Item("Username"), False), "", False, "", "", "", "", "", True, "") & strFontEBOLD, "") & "</td><td align=""right"">" &
                    IIf(bolShowPrice = True, strFontBOLD & component.Format_Currency(component.openNull(myData.Tables(0).Rows(intCount).Item("Price"), False)) & strFontEBOLD, "") &
                    "</td></tr></table>")

                strHelp.Send("</div></td>")

                intAdCount = intAdCount + 1

                ' The row stops at the last record or the page's last index and pads with an empty
                ' cell. If this was the first box, the check after the second box pads again, so a
                ' row ending early still has three cells.
                If intCount = intRecordCount - 1 OrElse intCount = intEnd Then
                    strHelp.Send("<td></td>")
                Else
                    ' This moves to the next ad in the same row. Because the For counter itself is
                    ' advanced, the loop does not visit this ad again.
                    intCount = intCount + 1

                    ' The bold and highlight flags are set again for this ad so the previous box's
                    ' styling does not carry over.
                    If component.openBoolean(myData.Tables(0).Rows(intCount).Item("BoldTitle")) = True Then
                        strFontBOLD = "<b>"
                        strFontEBOLD = "</b>"
                    Else
                        strFontBOLD = ""
                        strFontEBOLD = ""
                    End If
                    If component.openBoolean(myData.Tables(0).Rows(intCount).Item("Highlight")) = True Then
                        strTableBodyHighlight = "TableBodyHighlight"
                    Else
                        strTableBodyHighlight = ""
                    End If

                    strURL = "classifieds.aspx?DoAction=Display&AdID=" & component.openNull(myData.Tables(0).Rows(intCount).Item("AdID"), False) & "&CatID=" & component.openNull(myData.Tables(0).Rows(intCount).Item("CatID"), False)
                    If component.openNull(myData.Tables(0).Rows(intCount).Item("FileName"), False) <> "" Then
                        strPicture = component.LoadImage(component.openNull(myData.Tables(0).Rows(intCount).Item("FileName"), False), GetModuleID, 1, False, "left", "")
                    Else
                        strPicture = ""
                    End If

                    strHelp.Send("<td valign=""bottom""><div class=""AdBox"">")
                    strHelp.Send(component.insHref(strURL, strPicture, "", False, "", "", "", "", "", True, "") & "<br/>")
                    strHelp.Send(strFontBOLD & component.insHref(strURL, component.openNull(myData.Tables(0).Rows(intCount).Item("Title"), False), "", False, "", "", "", "", "", True, "") & strFontEBOLD & "<br/>")

                    strHelp.Send("<table border=""0"" cellpadding=""0"" cellspacing=""0"" width=""100%""><tr><td>" &
                        IIf(strPurchaseListings <> "Yes", strFontBOLD & component.insHref("classifieds.aspx?DoAction=UserID&UserID=" & component.openNull(myData.Tables(0).Rows(intCount).Item("UserID"), False) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), component.openNull(myData.Tables(0).Rows(intCount).Item("Username"), False), "", False, "", "", "", "", "", True, "") & strFontEBOLD, "") & "</td><td align=""right"">" &
                        IIf(bolShowPrice = True, strFontBOLD & component.Format_Currency(component.openNull(myData.Tables(0).Rows(intCount).Item("Price"), False)) & strFontEBOLD, "") &
                        "</td></tr></table>")

                    strHelp.Send("</div></td>")

                    intAdCount = intAdCount + 1

                End If

                ' The same end check guards the third box. After the first box passes it, only the
                ' last record or intEnd can stop it here.
                If intCount = intRecordCount - 1 OrElse intCount = intEnd Then
                    strHelp.Send("<td></td>")
                Else
                    ' This advances to the third ad of the row, after which Next moves on to the
                    ' first ad of the following row.
                    intCount = intCount + 1

                    If component.openBoolean(myData.Tables(0).Rows(intCount).Item("BoldTitle")) = True Then
                        strFontBOLD = "<b>"
                        strFontEBOLD = "</b>"
                    Else
                        strFontBOLD = ""
                        strFontEBOLD = ""
                    End If
                    If component.openBoolean(myData.Tables(0).Rows(intCount).Item("Highlight")) = True Then
                        strTableBodyHighlight = "TableBodyHighlight"
                    Else
                        strTableBodyHighlight = ""
                    End If

                    strURL = "classifieds.aspx?DoAction=Display&AdID=" & component.openNull(myData.Tables(0).Rows(intCount).Item("AdID"), False) & "&CatID=" & component.openNull(myData.Tables(0).Rows(intCount).Item("CatID"), False)
                    If component.openNull(myData.Tables(0).Rows(intCount).Item("FileName"), False) <> "" Then
                        strPicture = component.LoadImage(component.openNull(myData.Tables(0).Rows(intCount).Item("FileName"), False), GetModuleID, 1, False, "left", "")
                    Else
                        strPicture = ""
                    End If

                    strHelp.Send("<td valign=""bottom""><div class=""AdBox"">")
                    strHelp.Send(component.insHref(strURL, strPicture, "", False, "", "", "", "", "", True, "") & "<br/>")
                    strHelp.Send(strFontBOLD & component.insHref(strURL, component.openNull(myData.Tables(0).Rows(intCount).Item("Title"), False), "", False, "", "", "", "", "", True, "") & strFontEBOLD & "<br/>")

                    strHelp.Send("<table border=""0"" cellpadding=""0"" cellspacing=""0"" width=""100%""><tr><td>" &
                        IIf(strPurchaseListings <> "Yes", strFontBOLD & component.insHref("classifieds.aspx?DoAction=UserID&UserID=" & component.openNull(myData.Tables(0).Rows(intCount).Item("UserID"), False) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), component.openNull(myData.Tables(0).Rows(intCount).Item("Username"), False), "", False, "", "", "", "", "", True, "") & strFontEBOLD, "") & "</td><td align=""right"">" &
                        IIf(bolShowPrice = True, strFontBOLD & component.Format_Currency(component.openNull(myData.Tables(0).Rows(intCount).Item("Price"), False)) & strFontEBOLD, "") &
                        "</td></tr></table>")

                    strHelp.Send("</div></td>")

                    intAdCount = intAdCount + 1

                End If

                ' Each pass closes exactly one row, whether it holds one, two or three ads.
                strHelp.Send("</tr>")

            Next

            strHelp.Send("</table>")
        End If

        myData.Dispose()

        ' The paging links keep CatID, DoAction, UserID, OrderBy and View, so following pages stay
        ' in the gallery with the same order.
        strHelp.Send(component.PageList(intRecordCount, intCountPage, intPage, "classifieds.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&DoAction=" & clsEncoding.UrlEncode(component.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&OrderBy=" & clsEncoding.UrlEncode(component.Request("OrderBy", True)) & "&View=" & clsEncoding.UrlEncode(component.Request("View", True)) & "&", ""))

        Return strHelp.HTMLsource
    End Function

    ''' <summary>
    ''' Draws the classifieds search form unless TopMenu is "False". It always appends the results
    ''' from PUB_Classifieds_Search built with the Search action URL.
    ''' </summary>
    Public Function USR_Classifieds_Search() As String
        Dim strHelp As StringBlock = New StringBlock()
        Dim bln5 As String = ""
        Dim bln10 As String = ""
        Dim bln25 As String = ""
        Dim bln50 As String = ""
        Dim bln100 As String = ""
        Dim blnANY As String = ""

        ' Exactly one option is marked selected. Any Miles value other than 5, 10, 25, 50 or 100,
        ' including an empty one, selects Any.
        Select Case component.Request("Miles", True)
            Case "5"
                bln5 = " selected=""selected"""
            Case "10"
                bln10 = " selected=""selected"""
            Case "25"
                bln25 = " selected=""selected"""
            Case "50"
                bln50 = " selected=""selected"""
            Case "100"
                bln100 = " selected=""selected"""
            Case Else
                blnANY = " selected=""selected"""
        End Select

        If component.Request("TopMenu", True) <> "False" Then
            ' The form posts to the Search action, and the Search button submits it by name, so
            ' the name given here must match frmSearchClassifieds.
            strHelp.Send(component.startForm("classifieds.aspx?DoAction=Search", "frmSearchClassifieds", "post", False, "", ""))
            strHelp.Send("<table>")
            strHelp.Send("<tr>")
            strHelp.Send("<td><b>" & component.LangText("Search", True) & "</b></td>")
            ' The keyword box is refilled with the posted Keywords so a search can be refined.
            strHelp.Send("<td>" & component.insTextbox("Keywords", "150", "200", component.Request("Keywords", True), "Textbox", "", "", "", "", "") & "</td>")

            ' The radius controls and the "or" separator appear unless this setup value is "No".
            If component.Setup(3, "SearchRadius") <> "No" Then
                strHelp.Send("<tr><td colspan=""2"" align=""center""><HR width=""100%""></td></tr>")
                strHelp.Send("<tr><td colspan=""2"">" & component.LangText("Within", True) & " <select name=""Miles"" class=""Dropdown"">")
                strHelp.Send("<option value=""5""" & bln5 & ">5</option>")
                strHelp.Send("<option value=""10""" & bln10 & ">10</option>")
                strHelp.Send("<option value=""25""" & bln25 & ">25</option>")
                strHelp.Send("<option value=""50""" & bln50 & ">50</option>")
                strHelp.Send("<option value=""100""" & bln100 & ">100</option>")
                strHelp.Send("<option value=""ANY""" & blnANY & ">" & component.LangText("Any", True) & "</option>")
                ' PostalCode is refilled from the request once any of Keywords, State or
                ' PostalCode was posted, even if PostalCode itself is empty. On a fresh form it
                ' uses the user's stored ZipCode.
                strHelp.Send("</select> " & component.LangText("miles from", True) & " " &
                    component.insTextbox("PostalCode", "100", "12", IIf(component.Request("Keywords", True) <> "" Or component.Request("State", True) <> "" Or component.Request("PostalCode", True) <> "", component.Request("PostalCode", True), component.GetUserInformation("ZipCode", "")), "Textbox", "", "", "", "", "") &
                    "</td></tr>")

                strHelp.Send("<tr><td colspan=""2"" align=""center""><b>" & component.LangText("or", True) & "</b></td></tr>")
            End If

            strHelp.Send("<tr><td>" & component.LangText("State/Province", True) & "</td>")
            ' The state list preselects the posted State.
            strHelp.Send("<td>" & component.insStateList(component.Request("State", True), "", "200") & "</td></tr>")

            strHelp.Send("<tr><td colspan=""2"">")
            ' Search inputs for the module's custom fields sit between the state row and the
            ' button.
            strHelp.Send(component.Custom_Fields_Search_Form(GetModuleID))
            strHelp.Send("</td></tr>")

            strHelp.Send("<td colspan=""2"" align=""right"">" & component.InsButton("Search", "javascript:document.frmSearchClassifieds.submit()", "", "", "", "", "") & "</td>")
            strHelp.Send("</tr>")
            strHelp.Send("</table>")
            strHelp.Send(component.endForm())
        End If
        ' The results are appended whether or not the form is shown, using the base URL with a
        ' trailing "&".
        strHelp.Send(PUB_Classifieds_Search("classifieds.aspx?DoAction=Search&"))

        Return strHelp.HTMLsource
    End Function

End Class
