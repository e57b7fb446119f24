Partial Public Class clsOodleClassifieds
    ''' <summary>
    ''' Setup group key used for every component.Setup call in these functions except the per-page
    ''' setting, and also passed to startTable and to the custom-field clause builders in the search
    ''' query.
    ''' </summary>
    Private Const GetModuleID As Long = 64
    ''' <summary>
    ''' Builds an HTML table of featured ads, with one header row and one row per ad. The table is
    ''' only built when the ClassifiedEnable setting is "Enable" and the query returns rows;
    ''' otherwise nothing is sent to the buffer. intTop is only passed on to Data_Table_Reader and
    ''' is not changed here.
    ''' </summary>
    Function PUB_Classifieds_Newest_Featured(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim strNoUser As String
        Dim intRowCount As Integer = 0
        Dim dsCA As DataSet
        Dim r As DataRow
        Dim strBold As String
        Dim strBold2 As String
        Dim strHighlight As String
        Dim MyValue As New StringBlock()
        ' Read once so that the header and the data rows agree. When it is "Yes", the Username
        ' column is left out of both.
        strNoUser = component.Setup(GetModuleID, "ClassifiedNoUser")
        strBold = ""
        strBold2 = ""
        strHighlight = ""
        If component.Setup(GetModuleID, "ClassifiedEnable") = "Enable" Then
            dsCA = New DataSet()
            ' The extra filter keeps only featured rows joined to the ad on AdID. intTop goes to
            ' Data_Table_Reader together with that filter.
            dsCA = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Classifieds, intTop, "", "PO.Featured='1' AND PO.UniqueID=CA.AdID AND PO.ModuleID='44'"))
            If dsCA.Tables(0).Rows.Count > 0 Then
                MyValue.Send(component.startTable(GetModuleID))
                MyValue.Send(component.startRow(0, "", ""))
                ' The title bar spans 4 columns when usernames are shown and 3 when they are not,
                ' which matches the columns drawn below. The setting is read again here instead of
                ' using strNoUser, but the value is the same.
                MyValue.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Featured Classifieds", _
                    IIf(component.Setup(GetModuleID, "ClassifiedNoUser") <> "Yes", "4", "3"), "", True, "", True))
                MyValue.Send(component.endRow())
                MyValue.Send(component.startRow(0, "", ""))
                MyValue.Send(component.drawColumn(1, 0, "Title", True, "", 0, "", "", "", "", True, "", "", ""))
                MyValue.Send(component.drawColumn(2, 0, "Price", True, "", 0, "", "", "", "", True, "", "", ""))
                If strNoUser <> "Yes" Then
                    MyValue.Send(component.drawColumn(3, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
                End If
                MyValue.Send(component.drawColumn(4, 0, "Date Posted", True, "", 0, "", "", "", "", True, "", "", ""))
                MyValue.Send(component.endRow())
                ' Both flags are reassigned in each branch for every row, so a bold or highlighted
                ' ad does not carry its style over to the next one.
                For Each r In dsCA.Tables(0).Rows
                    ' Data rows are numbered from 1 for drawColumn, while the header rows use 0.
                    intRowCount += 1
                    If component.openBoolean(r("BoldTitle")) Then
                        strBold = "<b>"
                        strBold2 = "</b>"
                    Else
                        strBold = ""
                        strBold2 = ""
                    End If
                    If component.openBoolean(r("Highlight")) Then
                        strHighlight = "TableBodyHighlight"
                    Else
                        strHighlight = ""
                    End If
                    MyValue.Send(component.startRow(0, "", ""))
                    ' The title links to the display action and carries the ad's CatID, AdID and
                    ' ListUnder, with the bold tags wrapped around the whole link.
                    MyValue.Send(component.drawColumn(1, intRowCount, strBold & component.insHref("classifieds.aspx?DoAction=Display&CatID=" & component.openNull(r("CatID"), False) & "&AdID=" & component.openNull(r("AdID"), False) & "&ListUnder=" & component.openNull(r("ListUnder"), False), component.openNull(r("Title"), False), "", False, "", "", "", "", "", True, "") & strBold2, False, "", 0, "", "", "", "", True, strHighlight, "", ""))
                    ' An empty or null price shows the localized "N/A" instead of going through
                    ' Format_Currency.
                    If component.openNull(r("Price"), False) <> "" Then
                        MyValue.Send(component.drawColumn(2, intRowCount, strBold & component.Format_Currency(component.openNull(r("Price"), False)) & strBold2, False, "", 0, "", "", "", "", True, strHighlight, "", ""))
                    Else
                        MyValue.Send(component.drawColumn(2, intRowCount, strBold & component.LangText("N/A", True) & strBold2, False, "", 0, "", "", "", "", True, strHighlight, "", ""))
                    End If
                    If strNoUser <> "Yes" Then
                        MyValue.Send(component.drawColumn(3, intRowCount, strBold & component.openNull(r("Username"), False) & strBold2, False, "", 0, "", "", "", "", True, strHighlight, "", ""))
                    End If
                    MyValue.Send(component.drawColumn(4, intRowCount, strBold & component.Format_Date(component.openNull(r("DatePosted"), False), 1, 1) & strBold2, False, "", 0, "", "", "", "", True, strHighlight, "", ""))
                    MyValue.Send(component.endRow())
                Next
                MyValue.Send(component.endTable())
                ' When the table is shown on the home page, a right-aligned "Read More" link to
                ' the classifieds page is added after it.
                If fromHome Then
                    MyValue.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("classifieds.aspx", "Read More", "", True, "", "", "", "", "", True, "") & "</div>")
                End If
            End If
            dsCA.Dispose()
        End If
        PUB_Classifieds_Newest_Featured = MyValue.HTMLsource
    End Function
    ''' <summary>
    ''' Lists the newest ads without a featured filter and without a table: one link per ad, each
    ''' followed by a line break, plus an optional "Read More" link when called from home.
    ''' </summary>
    Function PUB_Classifieds_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim dsCA As DataSet
        Dim r As DataRow
        Dim MyValue As New StringBlock()
        If component.Setup(GetModuleID, "ClassifiedEnable") = "Enable" Then
            dsCA = New DataSet()
            dsCA = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Classifieds, intTop, "", ""))
            If dsCA.Tables(0).Rows.Count > 0 Then
                For Each r In dsCA.Tables(0).Rows
                    MyValue.Send(component.insHref("classifieds.aspx?DoAction=Display&CatID=" & component.openNull(r("CatID"), False) & "&AdID=" & component.openNull(r("AdID"), False) & "&ListUnder=" & component.openNull(r("ListUnder"), False), component.openNull(r("Title"), False), "", False, "NewestSimple", "", "", "", "", True, "") & "<br/>")
                Next
                If fromHome Then
                    MyValue.Send(component.insHref("classifieds.aspx", "Read More", "", True, "topmore", "", "", "", "", True, ""))
                End If
            End If
            dsCA.Dispose()
        End If
        PUB_Classifieds_Newest_Simple = MyValue.HTMLsource
    End Function
    ''' <summary>
    ''' Runs a search only when at least one of Keywords, PostalCode, State, UserID or CustomSrch is
    ''' in the request. The results are then filtered by distance, cut to one page and followed by a
    ''' pager whose links repeat the search.
    ''' </summary>
    Function PUB_Classifieds_Search(strPageName As String) As String
        Dim inRange As Boolean = False
        Dim strCriteria As String = ""
        Dim intPage As Integer = 0
        Dim intStart As Integer = 0
        Dim intPerPage As Integer = 0
        Dim intPageMax As Integer = 0
        Dim intEnd As Integer = 0
        Dim intShown As Integer = 0
        Dim arrSearch As String() = Nothing
        Dim MyValue As New StringBlock()
        If component.Request("Keywords", True) <> "" Or component.Request("PostalCode", True) <> "" Or component.Request("State", True) <> "" Or component.Request("UserID", True) <> "" Or component.Request("CustomSrch", True) <> "" Then
            Dim dsCA As New DataSet
            ' The criteria fragment is built piece by piece. Keywords "bike" with State "TX" give
            ' " AND ((CA.Title LIKE '%bike%' OR CA.Description LIKE '%bike%') OR M.State='TX') ",
            ' while Keywords alone give " AND (CA.Title LIKE ... )" with no outer parentheses.
            If component.Request("Keywords", True) <> "" Or component.Request("State", True) <> "" Then
                strCriteria += " AND "
            End If
            If component.Request("Keywords", True) <> "" And component.Request("State", True) <> "" Then
                strCriteria &= "("
            End If
            If component.Request("Keywords", True) <> "" Then
                strCriteria += "(CA.Title LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR CA.Description LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%')"
            End If
            If component.Request("Keywords", True) <> "" And component.Request("State", True) <> "" Then
                strCriteria += " OR "
            End If
            If component.Request("State", True) <> "" Then
                strCriteria += "M.State='" & component.FixWord(component.Request("State", True)) & "'"
            End If
            If component.Request("Keywords", True) <> "" And component.Request("State", True) <> "" Then
                strCriteria += ") "
            End If
            If component.Request("UserID", True) <> "" Then
                ' UserID is bound as @p0, and its value is passed as the last ExecuteSQL argument.
                strCriteria += " AND CA.UserID=@p0"
            End If
            ' Keeps only unexpired, not sold-out, approved ads of the current portal where LinkID
            ' equals AdID. The custom-field clauses are added after the criteria, and the newest
            ' end date comes first.
            dsCA = control.ExecuteSQL(1, "SELECT CA.AdID,CA.UserID,CA.CatID,CA.Title,CA.Description,CA.EndDate,M.Username,CA.Visits FROM ClassifiedsAds AS CA, Members AS M" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE CA.UserID=M.UserID AND CA.EndDate > '" & component.Format_Date(Now(), 6, 0) & "' AND CA.SoldOut='0' AND CA.LinkID=CA.AdID AND CA.Approved='1' AND CA.PortalID='" & component.intPortalID & "'" & strCriteria & component.Custom_Fields_Where_Clause(GetModuleID, "CA.AdID", "CF.UserID=CA.UserID") & " ORDER BY CA.EndDate DESC", component.Request("UserID", True))
            If component.Request("PostalCode", True) <> "" And component.Request("Miles", True) <> "ANY" Then
                ' Walks backwards so that RemoveAt does not shift rows that are still to be
                ' checked. A row is dropped unless its owner's distance is strictly below Miles,
                ' so with Miles 25 a distance of 30 or 25 is removed.
                For i As Integer = dsCA.Tables(0).Rows.Count - 1 To 0 Step -1
                    If Not (Val(component.Radius_findZipDistance(component.Request("PostalCode", True), component.GetUserZip(component.openNull(dsCA.Tables(0).Rows(i)("UserID"), False)))) < Val(component.Request("Miles", True))) Then dsCA.Tables(0).Rows.RemoveAt(i)
                Next
            End If
            ' A missing or non-numeric Page gives 0, which is treated as page 1 below.
            intPage = Val(component.Request("Page", True))
            ' Holds one less than the configured page size because intEnd = intStart + intPerPage
            ' is inclusive. A setting of 10 gives 9, so each page covers 10 rows.
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            Dim intTotal As Integer = dsCA.Tables(0).Rows.Count
            intPageMax = intTotal / Math.Max(intPerPage, 1)
            If intTotal Mod 20 <> 0 Then
                intPageMax = intPageMax
            End If
            If intPage <= 1 Then
                intStart = 0
                intPage = 1
            Else
                ' With a setting of 10 (intPerPage 9) and page 3, the start is 27 - 9 + 3 - 1 =
                ' 20, so the page covers rows 20 to 29, the same as (page - 1) * setting.
                intStart = (intPage * intPerPage) - intPerPage + intPage - 1
            End If
            intEnd = intStart + intPerPage
            ' Clamps the end to the last row index. For example, 25 results on page 3 give intEnd
            ' 24.
            If intTotal <= intEnd Then
                intEnd = intTotal - 1
            End If
            If dsCA.Tables(0).Rows.Count > 0 Then
                ' The heading shows the 1-based range, for example "21 - 25 of about 25".
                MyValue.Send("<div style=""width:100%"" class=""TableTitle"">" & component.LangText("Search Results", True) & " " & intStart + 1 & " - " & intEnd + 1 & " " & component.LangText("of about", True) & " " & intTotal & "</div><br/>")

                For i As Integer = intStart To intEnd
                    ' Stops the loop if the index runs past the last row.
                    If dsCA.Tables(0).Rows.Count = i Then
                        Exit For
                    End If
                    ' Checks the distance again for each shown row. The row is displayed when it
                    ' is in range, when Miles is ANY, or when no postal code was given.
                    If component.Request("Miles", True) <> "ANY" And Val(component.Radius_findZipDistance(component.Request("PostalCode", True), component.GetUserZip(component.openNull(dsCA.Tables(0).Rows(i)("UserID"), False)))) < Val(component.Request("Miles", True)) Then
                        inRange = True
                    Else
                        inRange = False
                    End If
                    If inRange Or component.Request("Miles", True) = "ANY" Or component.Request("PostalCode", True) = "" Then
                        MyValue.Send("<b>" & component.insHref("classifieds.aspx?DoAction=Display&AdID=" & component.openNull(dsCA.Tables(0).Rows(i)("AdID"), False) & "&CatID=" & component.openNull(dsCA.Tables(0).Rows(i)("CatID"), False), component.openNull(dsCA.Tables(0).Rows(i)("Title"), False), "", False, "SearchTitle", "", "", "", "", True, "") & "</b>" & "<br/>")
                        If component.openNull(dsCA.Tables(0).Rows(i)("Description"), False) <> "" Then
                            ' The description has its HTML removed and is cut to 500 characters,
                            ' with "..." added only when the stripped text is longer.
                            MyValue.Send(Left(component.RemoveHTML(component.openNull(dsCA.Tables(0).Rows(i)("Description"), False)), 500) & IIf(Len(component.RemoveHTML(component.openNull(dsCA.Tables(0).Rows(i)("Description"), False))) > 500, "...", "") & "<br/>")
                        Else
                            MyValue.Send(component.LangText("(No Description Available)", True) & "<br/>")
                        End If
                        ' A second link shows the full absolute address of the ad, built from the
                        ' site domain, as its visible text.
                        MyValue.Send(component.insHref("classifieds.aspx?DoAction=Display&AdID=" & component.openNull(dsCA.Tables(0).Rows(i)("AdID"), False) & "&CatID=" & component.openNull(dsCA.Tables(0).Rows(i)("CatID"), False), component.FormatHref(component.GetSiteDomain & "classifieds.aspx?DoAction=Display&AdID=" & component.openNull(dsCA.Tables(0).Rows(i)("AdID"), False) & "&CatID=" & component.openNull(dsCA.Tables(0).Rows(i)("CatID"), False)), "", False, "SearchURL", "", "", "", "", True, "") & "<br/>")
                        ' Val turns a null visit count into 0.
                        MyValue.Send("<span class=""SearchVisits"">" & component.LangText("Visits:", True) & " " & Val(component.openNull(dsCA.Tables(0).Rows(i)("Visits"), False)) & "</span>")
                        MyValue.Send("<br/><br/>")
                        intShown += 1
                    End If
                Next
                ' The pager receives the total, intPerPage and the current page, along with a base
                ' URL carrying the encoded search parameters so that the next page repeats the
                ' same search.
                MyValue.Send(component.PageList(intTotal, intPerPage, intPage, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords", True)) & "&State=" & clsEncoding.UrlEncode(component.Request("State", True)) & "&PostalCode=" & clsEncoding.UrlEncode(component.Request("PostalCode", True)) & "&Miles=" & clsEncoding.UrlEncode(component.Request("Miles", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&", ""))
            Else
                ' This message also appears when the query found rows but the distance filter
                ' removed all of them.
                MyValue.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.", True) & "</p>")
            End If
            dsCA.Dispose()
        End If
        PUB_Classifieds_Search = MyValue.HTMLsource
    End Function
End Class
