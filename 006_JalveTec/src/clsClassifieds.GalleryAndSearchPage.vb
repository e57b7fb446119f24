' Renders two classifieds pages as HTML strings, each built in a StringBlock and returned through
' HTMLsource. The gallery view picks one of three ad queries from the DoAction request value, then
' pages the rows using the RecPerAPage setting. It lays each page out as a table three ads wide
' and ends with a page list whose links carry the current request values. The search page rebuilds
' its form from the submitted values, then appends the results from PUB_Classifieds_Search. Both
' functions read only request values and module settings through component, so they can be called
' in any order.
Partial Public Class clsClassifieds

    Public Function USR_Classifieds_Category_Gallery_View() As String

        Dim TempStructure As New StringBlock
        Dim ListUnder As String
        Dim AllowCustOnModule As Long
        Dim PageNum As Integer
        Dim PageSize As Integer
        Dim StartRecord As Integer
        Dim EndRecord As Integer
        Dim PageCount As Integer
        Dim RowCount As Integer
        Dim RecCount As Integer
        Dim OrderByVal As String
        Dim AllowCustOnLevel As String

        Dim BoldS As String
        Dim BoldE As String
        Dim HighlightText As String

        Dim SQL As String
        Dim Images As String

        Dim Price As Boolean

        Dim DS As DataSet

        ListUnder = ""

        AllowCustOnModule = 0
        PageNum = 0
        EndRecord = 0
        StartRecord = 0
        PageSize = 0
        RowCount = 0
        RecCount = 0
        PageCount = 0

        ' The default order sorts featured ads first and the newest next. Whatever OrderByVal ends
        ' up holding is appended to whichever of the three queries runs.
        OrderByVal = "Featured DESC,CA.DatePosted DESC"
        ' When this setting is exactly "Yes", no cell shows the poster's username link. Any other
        ' value, including empty, shows it.
        AllowCustOnLevel = component.Setup(GetModuleID, "ClassifiedNoUser")

        Images = ""
        BoldS = ""
        BoldE = ""
        HighlightText = ""
        SQL = ""

        Dim DefView As String = "Grid"

        Price = True

        ' The view is chosen in order: the request's View value, then the ClassifiedDefView
        ' setting, then "Grid". It is only handed to USR_Classifieds_Sorting for the header row.
        If component.Setup(GetModuleID, "ClassifiedDefView") <> "" Then
            DefView = component.Setup(GetModuleID, "ClassifiedDefView")
        End If

        If component.Request("View", True) <> "" Then
            DefView = component.Request("View", True)
        End If

        ' The category layout is drawn above the gallery in every mode except the featured list.
        If component.Request("DoAction", True) <> "Featured" Then
            TempStructure.Send(component.Category_Layout_Load(GetModuleID, "classifieds.aspx"))
        End If

        ' Every row in the featured query must already have PO.Featured='1', so a Featured sort
        ' term would not change the order there.
        If component.Request("DoAction", True) = "Featured" Then
            OrderByVal = "CA.DatePosted DESC"
        End If

        ' Only the orders the sort links offer (date or price, up or down) replace the default
        ' order. Anything else keeps the default. The value is appended after ORDER BY as it
        ' stands.
        If component.Request("OrderBy", True) <> "" AndAlso System.Text.RegularExpressions.Regex.IsMatch(component.Request("OrderBy", True), "^CA\.(DatePosted|Price) (ASC|DESC)$") Then
            ' The page links below carry the raw OrderBy from the request, so this pattern check
            ' runs again on every page that is followed.
            OrderByVal = component.Request("OrderBy", True)
        End If

        If component.Request("DoAction", True) = "UserID" And component.Request("UserID", True) <> "" Then
            TempStructure.Send(component.LangText("Showing ads for: ~~" & component.UserIDRead(component.Request("UserID", True)) & "~~", True) & "<br/>")
        End If

        DS = New DataSet

        ' The price column can be switched off per category. The key "PRICE" plus the CatID is
        ' looked up in the first CUSTOMCLASS script, so CatID 7 reads "PRICE7". Only an exact "No"
        ' hides prices. A missing script row or a missing key leaves them shown.
        If component.Request("CatID", True) <> "" Then

            DS = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='CUSTOMCLASS'")

            If DS.Tables(0).Rows.Count > 0 Then
                If component.ParseXML("PRICE" & component.Request("CatID", True), component.openNull(DS.Tables(0).Rows(0)("ScriptText"), False)) = "No" Then
                    Price = False
                End If

            End If

            DS.Dispose()

        End If

        ' All three queries keep only ads that are approved, whose EndDate is later than now as
        ' Format_Date renders it, whose LinkID equals their AdID and that are not sold out. Any
        ' DoAction other than "Featured" or "UserID", including empty, uses the category query.
        Select Case component.Request("DoAction", True)

            Case "Featured"

                ' Featured ads are joined to this module's PricingOptions rows by AdID and limited
                ' to the current portal. This query passes False to Pricing_Select_Tables_SQL,
                ' while the other two pass True.
                SQL = "SELECT CA.AdID,CA.Title,CA.Description,M.Username,M.UserID,CA.DatePosted,CA.CatID,CA.Price," & component.Upload_SQL_Select("CA.AdID", GetModuleID, "1", "FileName", "") & "," & component.Pricing_Select_Tables_SQL("CA.AdID", GetModuleID, False) & " FROM ClassifiedsAds AS CA,Members AS M, Categories AS CAT,PricingOptions AS PO WHERE CA.UserID=M.UserID AND CA.CatID=CAT.CatID AND CA.Approved='1' AND CA.EndDate > '" & component.Format_Date(Now(), 6, 0) & "' AND CA.LinkID=CA.AdID AND CA.SoldOut='0' AND CA.PortalID='" & component.intPortalID & "' AND (PO.Featured='1' AND PO.UniqueID=CA.AdID AND PO.ModuleID='" & GetModuleID & "') ORDER BY " & OrderByVal

            Case "UserID"

                ' This query lists one member's ads with no category or portal filter. The UserID
                ' goes through FixWord before it is quoted into the SQL.
                SQL = "SELECT CA.AdID,CA.Title,CA.Description,M.Username,M.UserID,CA.DatePosted,CA.CatID,CA.Price," & component.Upload_SQL_Select("CA.AdID", GetModuleID, "1", "FileName", "") & "," & component.Pricing_Select_Tables_SQL("CA.AdID", GetModuleID, True) & " FROM ClassifiedsAds AS CA,Members AS M, Categories AS CAT WHERE CA.UserID=M.UserID AND CA.CatID=CAT.CatID AND CA.Approved='1' AND CA.EndDate > '" & component.Format_Date(Now(), 6, 0) & "' AND CA.LinkID=CA.AdID AND CA.SoldOut='0' AND CA.UserID='" & component.FixWord(component.Request("UserID", True)) & "' ORDER BY " & OrderByVal

            Case Else

                ' AND binds before OR, so the filter reads (category matches AND Sharing='1') OR
                ' (category matches AND Sharing='0' AND this portal). Ads in a shared category
                ' therefore come from every portal, while an unshared category shows only this
                ' portal's ads.
                SQL = "SELECT CA.AdID,CA.Title,CA.Description,M.Username,M.UserID,CA.DatePosted,CA.CatID,CA.Price," & component.Upload_SQL_Select("CA.AdID", GetModuleID, "1", "FileName", "") & "," & component.Pricing_Select_Tables_SQL("CA.AdID", GetModuleID, True) & " FROM ClassifiedsAds AS CA,Members AS M, Categories AS CAT WHERE CA.UserID=M.UserID AND CA.CatID=CAT.CatID AND CA.Approved='1' AND CA.EndDate > '" & component.Format_Date(Now(), 6, 0) & "' AND CA.LinkID=CA.AdID AND CA.SoldOut='0' AND (CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1' OR CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='0' AND CA.PortalID='" & component.intPortalID & "') ORDER BY " & OrderByVal

        End Select


        DS = control.ExecuteSQL(1, SQL)

        ' Val gives 0 for a missing or non-numeric Page, and the check below turns that into page
        ' 1. Leading digits are kept, so "3x" becomes page 3.
        PageNum = CInt(Val(component.Request("Page", True)))

        ' PageSize is one less than RecPerAPage: it is the offset from a page's first record to
        ' its last. The setting is read from module 992, not from GetModuleID. If the setting is
        ' missing, PageSize is -1, EndRecord falls below StartRecord and the loop draws nothing.
        PageSize = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1

        RecCount = DS.Tables(0).Rows.Count
        PageCount = CInt(RecCount / Math.Max(PageSize, 1))

        If RecCount Mod 20 <> 0 Then
            PageCount = PageCount
        End If

        If PageNum <= 1 Then
            StartRecord = 0
            PageNum = 1
        Else
            ' This reduces to (PageNum - 1) * (PageSize + 1). With RecPerAPage 12, PageSize
            ' is 11 and page 3 starts at record 24.
            StartRecord = (PageNum * PageSize) - PageSize + PageNum - 1

        End If

        ' Example with RecPerAPage 12 and 30 records: page 3 gives Start 24 and End 35, and since
        ' 30 < 35 End becomes 29. When RecCount equals EndRecord exactly, End stays one past the
        ' last row, and the check at the top of the loop stops there.
        EndRecord = StartRecord + PageSize
        If RecCount < EndRecord Then EndRecord = RecCount - 1

        ' With no rows, no table is sent, but the page list below is still added.
        If DS.Tables(0).Rows.Count > 0 Then

            TempStructure.Send("<table class=""ClassifiedPicTbl"">")


            TempStructure.Send(component.startRow(0, "", ""))
            ' The header row is a single cell spanning the three ad columns and holds the sort
            ' controls.
            TempStructure.Send(component.drawColumn(1, 0, USR_Classifieds_Sorting(DefView), True, "", 3, "", "", "", "", True, "", "", ""))

            TempStructure.Send(component.endRow())

            ListUnder = "classifieds.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&OrderBy=[[OrderBy]]"

            ' Each pass writes one table row of up to three ads. C moves forward twice inside the
            ' body and Next adds one more, so passes start at StartRecord, then +3, +6 and so on.
            ' With PageSize 11 from record 0, the passes start at 0, 3, 6 and 9, giving 12 ads in
            ' 4 rows.
            For C As Integer = StartRecord To EndRecord

                ' This catches the case where EndRecord was left equal to RecCount, which would
                ' index one past the last row.
                If DS.Tables(0).Rows.Count = C Then Exit For

                TempStructure.Send("<tr>")

                ' BoldTitle wraps this cell's title, username and price in <b>. The markers are
                ' set again for every cell, so one ad's bolding never carries over to the next.
                If component.openBoolean(DS.Tables(0).Rows(C)("BoldTitle")) = True Then
                    BoldS = "<b>"
                    BoldE = "</b>"
                Else
                    BoldS = ""
                    BoldE = ""
                End If

                If component.openBoolean(DS.Tables(0).Rows(C)("Highlight")) = True Then
                    HighlightText = "TableBodyHighlight"
                Else
                    HighlightText = ""
                End If

                ListUnder = "classifieds.aspx?DoAction=Display&AdID=" & component.openNull(DS.Tables(0).Rows(C)("AdID"), False) & "&CatID=" & component.openNull(DS.Tables(0).Rows(C)("CatID"), False)

                ' Only the first cell of a row falls back to the no-photo placeholder. The second
                ' and third cells leave the image link empty when there is no file.
                If component.openNull(DS.Tables(0).Rows(C)("FileName"), False) <> "" Then
                    Images = component.LoadImage(component.openNull(DS.Tables(0).Rows(C)("FileName"), False), GetModuleID, 1, False, "left", "")
                Else
                    Images = component.insImage("/images/admin/no_photo.jpg", "No Image Available", "", "", True, "", " height=""200"" width=""200""")
                End If

                TempStructure.Send("<td valign=""bottom""><div class=""AdBox"">")
                TempStructure.Send(component.insHref(ListUnder, Images, "", False, "", "", "", "", "", True, "") & "<br/>")
                TempStructure.Send(BoldS & component.insHref(ListUnder, component.openNull(DS.Tables(0).Rows(C)("Title"), False), "", False, "", "", "", "", "", True, "") & BoldE & "<br/>")
                ' IIf evaluates both branches, so the username link text is built even when it is
                ' hidden. That link opens the poster's own list and keeps the current CatID and
                ' ListUnder. The price goes through Format_Currency only when Price is still True.
                TempStructure.Send("<table border=""0"" cellpadding=""0"" cellspacing=""0"" width=""100%""><tr><td>" & IIf(AllowCustOnLevel <> "Yes", BoldS & component.insHref("classifieds.aspx?DoAction=UserID&UserID=" & component.openNull(DS.Tables(0).Rows(C)("UserID"), False) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), component.openNull(DS.Tables(0).Rows(C)("Username"), False), "", False, "", "", "", "", "", True, "") & BoldE, "") & "</td><td align=""right"">" & IIf(Price = True, BoldS & component.Format_Currency(component.openNull(DS.Tables(0).Rows(C)("Price"), False)) & BoldE, "") & "</td></tr></table>")
                TempStructure.Send("</div></td>")

                RowCount = RowCount + 1

                ' When the records run out after this cell, an empty cell is added, and the
                ' check below adds another and closes the row.
                If C = RecCount - 1 Then
                    TempStructure.Send("<td></td>")
                Else
                    ' The check above compares only against RecCount, so this cell is drawn
                    ' whenever another record exists.
                    C = C + 1

                    If component.openBoolean(DS.Tables(0).Rows(C)("BoldTitle")) = True Then
                        BoldS = "<b>"
                        BoldE = "</b>"
                    Else
                        BoldS = ""
                        BoldE = ""
                    End If

                    If component.openBoolean(DS.Tables(0).Rows(C)("Highlight")) = True Then
                        HighlightText = "TableBodyHighlight"
                    Else
                        HighlightText = ""
                    End If

                    ListUnder = "classifieds.aspx?DoAction=Display&AdID=" & component.openNull(DS.Tables(0).Rows(C)("AdID"), False) & "&CatID=" & component.openNull(DS.Tables(0).Rows(C)("CatID"), False)

                    If component.openNull(DS.Tables(0).Rows(C)("FileName"), False) <> "" Then
                        Images = component.LoadImage(component.openNull(DS.Tables(0).Rows(C)("FileName"), False), GetModuleID, 1, False, "left", "")
                    Else
                        ' Unlike the first cell, no placeholder image is used here.
                        Images = ""
                    End If

                    TempStructure.Send("<td valign=""bottom""><div class=""AdBox"">")
                    TempStructure.Send(component.insHref(ListUnder, Images, "", False, "", "", "", "", "", True, "") & "<br/>")
                    TempStructure.Send(BoldS & component.insHref(ListUnder, component.openNull(DS.Tables(0).Rows(C)("Title"), False), "", False, "", "", "", "", "", True, "") & BoldE & "<br/>")
                    TempStructure.Send("<table border=""0"" cellpadding=""0"" cellspacing=""0"" width=""100%""><tr><td>" & IIf(AllowCustOnLevel <> "Yes", BoldS & component.insHref("classifieds.aspx?DoAction=UserID&UserID=" & component.openNull(DS.Tables(0).Rows(C)("UserID"), False) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), component.openNull(DS.Tables(0).Rows(C)("Username"), False), "", False, "", "", "", "", "", True, "") & BoldE, "") & "</td><td align=""right"">" & IIf(Price = True, BoldS & component.Format_Currency(component.openNull(DS.Tables(0).Rows(C)("Price"), False)) & BoldE, "") & "</td></tr></table>")
                    TempStructure.Send("</div></td>")

                    RowCount = RowCount + 1

                End If

                ' If the second cell took the last record, one padding cell closes the row. With 8
                ' records, the third pass draws records 6 and 7 and then pads. With 7 records,
                ' record 6 gets two padding cells, one from each check.
                If C = RecCount - 1 Then
                    TempStructure.Send("<td></td></tr>")
                Else
                    ' This is the third ad of the row; the row is closed right after it is drawn.
                    C = C + 1

                    If component.openBoolean(DS.Tables(0).Rows(C)("BoldTitle")) = True Then
                        BoldS = "<b>"
                        BoldE = "</b>"
                    Else
                        BoldS = ""
                        BoldE = ""
                    End If

                    If component.openBoolean(DS.Tables(0).Rows(C)("Highlight")) = True Then
                        HighlightText = "TableBodyHighlight"
                    Else
                        HighlightText = ""
                    End If

                    ListUnder = "classifieds.aspx?DoAction=Display&AdID=" & component.openNull(DS.Tables(0).Rows(C)("AdID"), False) & "&CatID=" & component.openNull(DS.Tables(0).Rows(C)("CatID"), False)

                    If component.openNull(DS.Tables(0).Rows(C)("FileName"), False) <> "" Then
                        Images = component.LoadImage(component.openNull(DS.Tables(0).Rows(C)("FileName"), False), GetModuleID, 1, False, "left", "")
                    Else
                        Images = ""
                    End If

                    TempStructure.Send("<td valign=""bottom""><div class=""AdBox"">")
                    TempStructure.Send(component.insHref(ListUnder, Images, "", False, "", "", "", "", "", True, "") & "<br/>")
                    TempStructure.Send(BoldS & component.insHref(ListUnder, component.openNull(DS.Tables(0).Rows(C)("Title"), False), "", False, "", "", "", "", "", True, "") & BoldE & "<br/>")
                    TempStructure.Send("<table border=""0"" cellpadding=""0"" cellspacing=""0"" width=""100%""><tr><td>" & IIf(AllowCustOnLevel <> "Yes", BoldS & component.insHref("classifieds.aspx?DoAction=UserID&UserID=" & component.openNull(DS.Tables(0).Rows(C)("UserID"), False) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), component.openNull(DS.Tables(0).Rows(C)("Username"), False), "", False, "", "", "", "", "", True, "") & BoldE, "") & "</td><td align=""right"">" & IIf(Price = True, BoldS & component.Format_Currency(component.openNull(DS.Tables(0).Rows(C)("Price"), False)) & BoldE, "") & "</td></tr></table>")
                    TempStructure.Send("</div></td>")

                    RowCount = RowCount + 1
                    TempStructure.Send("</tr>")

                End If

            Next

            TempStructure.Send("</table>")

        End If

        ' This releases the result set of the main query; the CUSTOMCLASS set was already disposed
        ' above.
        DS.Dispose()

        ' The page list receives the same PageSize and the corrected PageNum that the paging
        ' math used.
        TempStructure.Send(component.PageList(RecCount, PageSize, PageNum, "classifieds.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&DoAction=" & clsEncoding.UrlEncode(component.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&OrderBy=" & clsEncoding.UrlEncode(component.Request("OrderBy", True)) & "&View=" & clsEncoding.UrlEncode(component.Request("View", True)) & "&", ""))

        ' The function returns everything sent: the layout, the heading, the gallery table and the
        ' page list.
        USR_Classifieds_Category_Gallery_View = TempStructure.HTMLsource

    End Function


    ''' <summary>
    ''' Draws the search form, unless the request hides it, and always follows it with the search
    ''' results.
    ''' </summary>
    Public Function USR_Classifieds_Search() As String

        Dim TempStructure As New StringBlock

        Dim M5 As String
        Dim M10 As String
        Dim M25 As String
        Dim M50 As String
        Dim M100 As String
        Dim ManyMilesDist As String

        M5 = ""
        M10 = ""
        M25 = ""
        M50 = ""
        M100 = ""
        ManyMilesDist = ""

        ' The submitted Miles value preselects its option. Any other value, including empty or
        ' "ANY", selects "Any".
        Select Case component.Request("Miles", True)
            Case "5"
                M5 = " selected=""selected"""
            Case "10"
                M10 = " selected=""selected"""
            Case "25"
                M25 = " selected=""selected"""
            Case "50"
                M50 = " selected=""selected"""
            Case "100"
                M100 = " selected=""selected"""
            Case Else
                ManyMilesDist = " selected=""selected"""
        End Select

        ' Only an exact "False" in TopMenu hides the form; the results are appended either way.
        If component.Request("TopMenu", True) <> "False" Then
            ' The form posts back to DoAction=Search, and the button below submits it by script,
            ' not with a submit input.
            TempStructure.Send(component.startForm("classifieds.aspx?DoAction=Search", "frmSearchClassifieds", "post", False, "", ""))
            TempStructure.Send("<table>")

            TempStructure.Send("<tr>")
            TempStructure.Send("<td><b>" & component.LangText("Search", True) & "</b></td>")
            TempStructure.Send("<td>" & component.insTextbox("Keywords", "150", "200", component.Request("Keywords", True), "Textbox", "", "", "", "", "") & "</td>")

            'Distance
            If component.Setup(3, "SearchRadius") <> "No" Then
                ' The distance block is shown unless the SearchRadius setting of module 3 is
                ' exactly "No", so an empty setting shows it.
                TempStructure.Send("<tr><td colspan=""2"" align=""center""><HR width=""100%""></td></tr>")
                TempStructure.Send("<tr><td colspan=""2"">" & component.LangText("Within", True) & " <select name=""Miles"" class=""Dropdown"">")
                TempStructure.Send("<option value=""5""" & M5 & ">5</option>")
                TempStructure.Send("<option value=""10""" & M10 & ">10</option>")
                TempStructure.Send("<option value=""25""" & M25 & ">25</option>")
                TempStructure.Send("<option value=""50""" & M50 & ">50</option>")
                TempStructure.Send("<option value=""100""" & M100 & ">100</option>")
                TempStructure.Send("<option value=""ANY""" & ManyMilesDist & ">" & component.LangText("Any", True) & "</option>")
                ' If Keywords, State or PostalCode was submitted, the submitted PostalCode is
                ' kept, even when it is empty. On a fresh visit with none of them, the user's
                ' stored ZipCode is filled in instead.
                TempStructure.Send("</select> " & component.LangText("miles from", True) & " " & component.insTextbox("PostalCode", "100", "12", IIf(component.Request("Keywords", True) <> "" Or component.Request("State", True) <> "" Or component.Request("PostalCode", True) <> "", component.Request("PostalCode", True), component.GetUserInformation("ZipCode", "")), "Textbox", "", "", "", "", "") & "</td></tr>")
                TempStructure.Send("<tr><td colspan=""2"" align=""center""><b>" & component.LangText("or", True) & "</b></td></tr>")
            End If

            TempStructure.Send("<tr><td>" & component.LangText("State/Province", True) & "</td>")
            ' The state list preselects the submitted State so the choice survives a search.
            TempStructure.Send("<td>" & component.insStateList(component.Request("State", True), "", "200") & "</td></tr>")

            TempStructure.Send("<tr><td colspan=""2"">")
            ' This module's custom fields add their own search inputs inside the same form, so
            ' they are posted together with the keywords.
            TempStructure.Send(component.Custom_Fields_Search_Form(GetModuleID))
            TempStructure.Send("</td></tr>")

            TempStructure.Send("<td colspan=""2"" align=""right"">" & component.InsButton("Search", "javascript:document.frmSearchClassifieds.submit()", "", "", "", "", "") & "</td>")

            TempStructure.Send("</tr>")
            TempStructure.Send("</table>")
            TempStructure.Send(component.endForm())

        End If

        ' The base URL ends in "&" so that PUB_Classifieds_Search can append its own parameters to
        ' it.
        TempStructure.Send(PUB_Classifieds_Search("classifieds.aspx?DoAction=Search&"))

        USR_Classifieds_Search = TempStructure.HTMLsource

    End Function

End Class
