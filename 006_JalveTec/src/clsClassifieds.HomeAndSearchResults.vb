Partial Public Class clsClassifieds

#Region "HOME"

    ''' <summary>
    ''' Builds an HTML table of up to intTop featured ads. Nothing is sent when the ClassifiedEnable
    ''' setting is not "Enable" or when the query returns no rows. Each row links to the ad's
    ''' display page and shows the price, an optional username and the posting date.
    ''' </summary>
    Public Function PUB_Classifieds_Newest_Featured(ByRef intTop As Long, ByVal fromHome As Boolean) As String

        Dim StringBlock As New StringBlock
        Dim RS As DataSet
        Dim strTempUser As String
        Dim strTempBold1 As String
        Dim strTempBold2 As String
        Dim strTempColor As String
        Dim x As Integer
        x = 0

        ' When ClassifiedNoUser is "Yes", the Username column is left out of the header and of
        ' every row, and the title bar spans 3 columns instead of 4. The title bar call reads the
        ' setting again rather than using this variable.
        strTempUser = component.Setup(GetModuleID, "ClassifiedNoUser")
        strTempBold1 = ""
        strTempBold2 = ""
        strTempColor = ""

        If component.Setup(GetModuleID, "ClassifiedEnable") = "Enable" Then

            RS = New DataSet
            ' intTop is passed as the row limit. The extra condition keeps only featured rows and
            ' joins the PO and CA aliases on UniqueID=AdID.
            RS = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Classifieds, intTop, "", "PO.Featured='1' AND PO.UniqueID=CA.AdID AND PO.ModuleID='44'"))

            If RS.Tables(0).Rows.Count > 0 Then

                StringBlock.Send(component.startTable(GetModuleID))
                StringBlock.Send(component.startRow(0, "", ""))
                StringBlock.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Featured Classifieds", IIf(Not (component.Setup(GetModuleID, "ClassifiedNoUser") = "Yes"), "4", "3"), "", True, "", True))
                StringBlock.Send(component.endRow())

                StringBlock.Send(component.startRow(0, "", ""))
                ' Header cells get row index 0, while data rows get the running counter x, which
                ' starts at 1.
                StringBlock.Send(component.drawColumn(1, 0, "Title", True, "", 0, "", "", "", "", True, "", "", ""))
                StringBlock.Send(component.drawColumn(2, 0, "Price", True, "", 0, "", "", "", "", True, "", "", ""))
                If Not strTempUser = "Yes" Then StringBlock.Send(component.drawColumn(3, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
                StringBlock.Send(component.drawColumn(4, 0, "Date Posted", True, "", 0, "", "", "", "", True, "", "", ""))
                StringBlock.Send(component.endRow())

                For Each RW As DataRow In RS.Tables(0).Rows

                    x = x + 1

                    ' Bold tags and the highlight class are decided per row and cleared in the
                    ' Else branches, so one row's styling does not carry into the next.
                    If component.openBoolean(RW("BoldTitle")) Then
                        strTempBold1 = "<b>"
                        strTempBold2 = "</b>"
                    Else
                        strTempBold1 = ""
                        strTempBold2 = ""
                    End If
                    If component.openBoolean(RW("Highlight")) Then
                        ' When the row is highlighted, every cell in it gets the
                        ' TableBodyHighlight class through drawColumn.
                        strTempColor = "TableBodyHighlight"
                    Else
                        strTempColor = ""
                    End If

                    StringBlock.Send(component.startRow(0, "", ""))
                    ' The link carries the row's CatID, AdID and ListUnder. The title text sits
                    ' inside the optional bold tags.
                    StringBlock.Send(component.drawColumn(1, x, strTempBold1 & component.insHref("classifieds.aspx?DoAction=Display&CatID=" & component.openNull(RW("CatID"), False) & "&AdID=" & component.openNull(RW("AdID"), False) & "&ListUnder=" & component.openNull(RW("ListUnder"), False), component.openNull(RW("Title"), False), "", False, "", "", "", "", "", True, "") & strTempBold2, False, "", 0, "", "", "", "", True, strTempColor, "", ""))
                    ' An empty Price, including a null read through openNull, shows the localized
                    ' "N/A" instead of a formatted currency.
                    If component.openNull(RW("Price"), False) <> "" Then
                        StringBlock.Send(component.drawColumn(2, x, strTempBold1 & component.Format_Currency(component.openNull(RW("Price"), False)) & strTempBold2, False, "", 0, "", "", "", "", True, strTempColor, "", ""))
                    Else
                        StringBlock.Send(component.drawColumn(2, x, strTempBold1 & component.LangText("N/A", True) & strTempBold2, False, "", 0, "", "", "", "", True, strTempColor, "", ""))
                    End If
                    If Not strTempUser = "Yes" Then StringBlock.Send(component.drawColumn(3, x, strTempBold1 & component.openNull(RW("Username"), False) & strTempBold2, False, "", 0, "", "", "", "", True, strTempColor, "", ""))
                    StringBlock.Send(component.drawColumn(4, x, strTempBold1 & component.Format_Date(component.openNull(RW("DatePosted"), False), 1, 1) & strTempBold2, False, "", 0, "", "", "", "", True, strTempColor, "", ""))
                    StringBlock.Send(component.endRow())

                Next RW
                StringBlock.Send(component.endTable())

                ' Only the home-page caller gets the right-aligned "Read More" link to the
                ' classifieds page.
                If fromHome Then StringBlock.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("classifieds.aspx", "Read More", "", True, "", "", "", "", "", True, "") & "</div>")

            End If

            RS.Dispose()

        End If

        Return StringBlock.HTMLsource

    End Function

    ''' <summary>
    ''' Lists the newest intTop ads as plain title links separated by &lt;br/&gt;, with no table and
    ''' no featured filter. Nothing is sent when the module is disabled or no rows come back.
    ''' </summary>
    Public Function PUB_Classifieds_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean) As String

        Dim StringBlock As New StringBlock
        Dim RS As DataSet

        If component.Setup(GetModuleID, "ClassifiedEnable") = "Enable" Then

            RS = New DataSet
            RS = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Classifieds, intTop, "", ""))

            If RS.Tables(0).Rows.Count > 0 Then

                For Each RW As DataRow In RS.Tables(0).Rows
                    ' Uses the same display URL shape as the featured table, styled with the
                    ' NewestSimple class.
                    StringBlock.Send(component.insHref("classifieds.aspx?DoAction=Display&CatID=" & component.openNull(RW("CatID"), False) & "&AdID=" & component.openNull(RW("AdID"), False) & "&ListUnder=" & component.openNull(RW("ListUnder"), False), component.openNull(RW("Title"), False), "", False, "NewestSimple", "", "", "", "", True, "") & "<br/>")
                Next RW

                If fromHome Then StringBlock.Send(component.insHref("classifieds.aspx", "Read More", "", True, "topmore", "", "", "", "", True, ""))

            End If

            RS.Dispose()

        End If

        Return StringBlock.HTMLsource

    End Function

#End Region

#Region "SEARCH"

    ''' <summary>
    ''' Searches approved, unexpired, unsold primary ads and renders one page of hits. Each hit
    ''' shows its title, a trimmed description, the full URL and the visit count, followed by a page
    ''' list that rebuilds the same search under strPageName. Nothing is rendered unless at least
    ''' one search field is present.
    ''' </summary>
    Public Function PUB_Classifieds_Search(ByVal strPageName As String) As String

        Dim StringBlock As New StringBlock
        Dim RS As DataSet
        Dim strTempCriteria As String
        Dim intPage As Integer
        Dim intStartRecord As Integer
        Dim intPageSize As Integer
        Dim intPageCount As Integer
        Dim intTotalCount As Integer
        Dim intEndRecord As Integer
        Dim i As Integer
        Dim y As Integer
        Dim strUserIds() As String
        Dim foundSearchResult As Boolean = False

        strTempCriteria = ""
        intPage = 0
        intPageSize = 0
        intStartRecord = 0
        intPageCount = 0
        intTotalCount = 0
        intEndRecord = 0
        y = 0
        strUserIds = Nothing

        ' CustomSrch on its own is enough to start a search, although this method adds no criteria
        ' for it.
        If Not component.Request("Keywords", True) = "" Or Not component.Request("PostalCode", True) = "" Or Not component.Request("State", True) = "" Or Not component.Request("UserID", True) = "" Or Not component.Request("CustomSrch", True) = "" Then

            RS = New DataSet

            ' Keywords and State are joined with OR inside parentheses, and that group is ANDed
            ' onto the base query. For example, Keywords=bike and State=TX give " AND ((CA.Title
            ' LIKE '%bike%' OR CA.Description LIKE '%bike%') OR M.State='TX') ". With only one of
            ' the two, the parentheses and OR are left out.
            If Not component.Request("Keywords", True) = "" Or Not component.Request("State", True) = "" Then strTempCriteria = strTempCriteria & " AND "
            If Not component.Request("Keywords", True) = "" And Not component.Request("State", True) = "" Then strTempCriteria = strTempCriteria & "("

            If Not component.Request("Keywords", True) = "" Then
                strTempCriteria = strTempCriteria & "(CA.Title LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR CA.Description LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%')"
            End If
            If Not component.Request("Keywords", True) = "" And Not component.Request("State", True) = "" Then strTempCriteria = strTempCriteria & " OR "
            If Not component.Request("State", True) = "" Then strTempCriteria = strTempCriteria & "M.State='" & component.FixWord(component.Request("State", True)) & "'"
            If Not component.Request("Keywords", True) = "" And Not component.Request("State", True) = "" Then strTempCriteria = strTempCriteria & ") "
            ' UserID is bound as parameter @p0, which is supplied as the last argument of the
            ' ExecuteSQL call below.
            If Not component.Request("UserID", True) = "" Then strTempCriteria = strTempCriteria & " AND CA.UserID=@p0"

            ' Besides the criteria, the base query keeps only rows whose EndDate is after now,
            ' with SoldOut='0' and Approved='1', in the current portal, and with LinkID=AdID so
            ' each linked group appears once. Results are ordered by latest end date first.
            RS = control.ExecuteSQL(1, "SELECT CA.AdID,CA.UserID,CA.CatID,CA.Title,CA.Description,CA.EndDate,M.Username,CA.Visits FROM ClassifiedsAds AS CA, Members AS M" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE CA.UserID=M.UserID AND CA.EndDate > '" & component.Format_Date(CStr(Now()), 6, 0) & "' AND CA.SoldOut='0' AND CA.LinkID=CA.AdID AND CA.Approved='1' AND CA.PortalID='" & component.intPortalID & "'" & strTempCriteria & component.Custom_Fields_Where_Clause(GetModuleID, "CA.AdID", "CF.UserID=CA.UserID") & " ORDER BY CA.EndDate DESC", component.Request("UserID", True))

            If Not component.Request("PostalCode", True) = "" And Not component.Request("Miles", True) = "ANY" Then
                ' Walks the rows backwards so RemoveAt does not shift rows that have not been
                ' checked yet. A row survives only if the seller's zip is strictly closer than
                ' Miles; with Miles=25, a distance of 24.9 stays and 25 is dropped.
                For i = RS.Tables(0).Rows.Count - 1 To 0 Step -1
                    If Not (Val(component.Radius_findZipDistance(component.Request("PostalCode", True), component.GetUserZip(component.openNull(RS.Tables(0).Rows(i)("UserID"), False)))) < Val(component.Request("Miles", True))) Then RS.Tables(0).Rows.RemoveAt(i)
                Next i
            End If

            ' The page size is RecPerAPage minus one, but the end index is inclusive, so each page
            ' shows pageSize+1 rows. With RecPerAPage=10, pageSize is 9: page 1 covers indices
            ' 0-9, and page 2 starts at 2*9-9+2-1 = 10 and ends at 19.
            intPage = CInt(Val(component.Request("Page", True)))
            intPageSize = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotalCount = RS.Tables(0).Rows.Count
            intPageCount = CInt(intTotalCount / Math.Max(intPageSize, 1))
            If intTotalCount Mod 20 <> 0 Then intPageCount = intPageCount
            ' A Page value that is missing, non-numeric or below 2 becomes page 1 with a start
            ' index of 0.
            If intPage <= 1 Then
                intStartRecord = 0
                intPage = 1
            Else
                intStartRecord = intPage * intPageSize - intPageSize + intPage - 1
            End If
            intEndRecord = intStartRecord + intPageSize
            ' Clamps the last page to the final row; for example, 15 rows on page 2 turn an end of
            ' 19 into 14.
            If intTotalCount <= intEndRecord Then intEndRecord = intTotalCount - 1

            If RS.Tables(0).Rows.Count > 0 Then

                ' The header shows the 1-based range, for example "11 - 15 of about 15".
                StringBlock.Send("<div style=""width:100%"" class=""TableTitle"">" & component.LangText("Search Results", True) & " " & intStartRecord + 1 & " - " & intEndRecord + 1 & " " & component.LangText("of about", True) & " " & intTotalCount & "</div><br/>")

                For i = intStartRecord To intEndRecord

                    If RS.Tables(0).Rows.Count = i Then
                        Exit For
                    End If

                    ' The radius test runs again for each displayed row. A row is printed when it
                    ' passes the test, when Miles is "ANY", or when no PostalCode was given.
                    foundSearchResult = Not (component.Request("Miles", True) = "ANY") And (Val(component.Radius_findZipDistance(component.Request("PostalCode", True), component.GetUserZip(component.openNull(RS.Tables(0).Rows(i)("UserID"), False)))) < Val(component.Request("Miles", True)))

                    If foundSearchResult Or component.Request("Miles", True) = "ANY" Or component.Request("PostalCode", True) = "" Then

                        StringBlock.Send("<b>" & component.insHref("classifieds.aspx?DoAction=Display&AdID=" & component.openNull(RS.Tables(0).Rows(i)("AdID"), False) & "&CatID=" & component.openNull(RS.Tables(0).Rows(i)("CatID"), False), component.openNull(RS.Tables(0).Rows(i)("Title"), False), "", False, "SearchTitle", "", "", "", "", True, "") & "</b><br/>")
                        If component.openNull(RS.Tables(0).Rows(i)("Description"), False) <> "" Then
                            ' The description is stripped of HTML and cut to 500 characters, with
                            ' "..." appended only when the stripped text is longer than that.
                            StringBlock.Send(Left(component.RemoveHTML(component.openNull(RS.Tables(0).Rows(i)("Description"), False)), 500) & IIf(Len(component.RemoveHTML(component.openNull(RS.Tables(0).Rows(i)("Description"), False))) > 500, "...", "") & "<br/>")
                        Else
                            StringBlock.Send(component.LangText("(No Description Available)", True) & "<br/>")
                        End If
                        ' The link text is the absolute URL built from the site domain, shown
                        ' under the title.
                        StringBlock.Send(component.insHref("classifieds.aspx?DoAction=Display&AdID=" & component.openNull(RS.Tables(0).Rows(i)("AdID"), False) & "&CatID=" & component.openNull(RS.Tables(0).Rows(i)("CatID"), False), component.FormatHref(component.GetSiteDomain() & "classifieds.aspx?DoAction=Display&AdID=" & component.openNull(RS.Tables(0).Rows(i)("AdID"), False) & "&CatID=" & component.openNull(RS.Tables(0).Rows(i)("CatID"), False)), "", False, "SearchURL", "", "", "", "", True, "") & "<br/>")
                        StringBlock.Send("<span class=""SearchVisits"">" & component.LangText("Visits:", True) & " " & Val(component.openNull(RS.Tables(0).Rows(i)("Visits"), False)) & "</span>")
                        StringBlock.Send("<br/><br/>")

                        y = y + 1

                    End If

                Next i

                ' Page links carry Keywords, State, PostalCode, Miles and UserID, URL-encoded, so
                ' later pages repeat the same search.
                StringBlock.Send(component.PageList(intTotalCount, intPageSize, intPage, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords", True)) & "&State=" & clsEncoding.UrlEncode(component.Request("State", True)) & "&PostalCode=" & clsEncoding.UrlEncode(component.Request("PostalCode", True)) & "&Miles=" & clsEncoding.UrlEncode(component.Request("Miles", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&", ""))

            Else

                ' Shown when the query, after any radius filtering, leaves no rows.
                StringBlock.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.", True) & "</p>")

            End If

            RS.Dispose()

        End If

        Return StringBlock.HTMLsource

    End Function

#End Region

End Class
