Partial Public Class clsRealEstate

#Region "General"
    ''' <summary>
    ''' Builds the search results HTML from the posted search fields. When UserID is posted, only
    ''' that member's listings are returned and every other filter is ignored. Paging is done in
    ''' memory over the full result set. Radius filtering is applied per row while rendering, so
    ''' rows can be skipped after the SQL has already counted them.
    ''' </summary>
    Public Function PUB_RState_Search(ByVal strPageName As String, ByVal fromModule As Boolean) As String
        Dim SB As New StringBlock
        Dim blnNear As Boolean = False
        Dim strWhere As String = ""
        Dim intLCV As Integer 'loop counter
        Dim intStart As Integer = 0 'beginning record of each page
        Dim intRecPerAPage As Integer = 0 'number of record per page
        Dim intStop As Integer = 0 'ending record of each page
        Dim intRecCount As Integer = 0 'total number of returned records
        Dim intPages As Integer = 0 'number of pages
        Dim intIsRecord As Integer = 0 'set to zero if there are no results
        Dim intReturn As Integer = 0	'total number of pass results
        Dim SQL As String = ""
        Dim sFields() As String = Nothing
        Dim fromSale As Boolean = False
        Dim strResultsURL As String = ""

        ' Location is split on single spaces, and each word is matched with LIKE against five
        ' address columns. All word clauses are joined by OR, so a row matches if any word appears
        ' in any column. Two spaces in a row produce an empty word, and its LIKE '%%' matches
        ' every non-null value.
        If component.Request("Location", True) <> "" Then
            strWhere &= " AND ("
            sFields = Split(component.Request("Location", True), " ")
            For i As Integer = 0 To UBound(sFields)
                If i > 0 Then strWhere &= " OR "
                strWhere &= "RP.StreetAddress LIKE '%" & component.FixWord(sFields(i)) & "%'"
                strWhere &= " OR RP.City LIKE '%" & component.FixWord(sFields(i)) & "%'"
                strWhere &= " OR RP.State LIKE '%" & component.FixWord(sFields(i)) & "%'"
                strWhere &= " OR RP.PostalCode LIKE '%" & component.FixWord(sFields(i)) & "%'"
                strWhere &= " OR RP.County LIKE '%" & component.FixWord(sFields(i)) & "%'"
            Next
            strWhere &= ")"
        End If

        ' Only the exact value "Rent" selects rentals. A missing or any other PType value filters
        ' to ForSale='1'.
        If component.Request("PType", True) = "Rent" Then
            strWhere &= " AND ForSale='0'"
        Else
            strWhere &= " AND ForSale='1'"
        End If

        ' PropertyType is read as a comma-separated list, one OR clause per item. A value posted
        ' twice, such as 3 from both form groups, just repeats an equivalent OR term.
        If component.Request("PropertyType", True) <> "" Then
            strWhere &= " AND ("
            sFields = Split(component.Request("PropertyType", True), ",")
            For i As Integer = 0 To UBound(sFields)
                If i > 0 Then strWhere &= " OR "
                strWhere &= "RP.PropertyType='" & component.FixWord(sFields(i)) & "'"
            Next
            strWhere &= ")"
        End If

        ' Val returns 0 for empty or non-numeric input, which skips the filter. The number is
        ' placed inside quotes, so "1.5" yields NumBathrooms >= '1.5'.
        If Val(component.Request("Beds", True)) > 0 Then
            strWhere &= " AND NumBedrooms >= '" & Val(component.Request("Beds", True)) & "'"
        End If

        If Val(component.Request("Baths", True)) > 0 Then
            strWhere &= " AND NumBathrooms >= '" & Val(component.Request("Baths", True)) & "'"
        End If

        If component.Request("City", True) <> "" Then
            strWhere &= " AND City = '" & component.FixWord(component.Request("City", True)) & "'"
        End If

        If component.Request("County", True) <> "" Then
            strWhere &= " AND County = '" & component.FixWord(component.Request("County", True)) & "'"
        End If

        'select all matching records
        If component.Request("UserID", True) <> "" Then
            ' This branch omits strWhere entirely, so Location, PType, PropertyType, Beds, Baths,
            ' City and County have no effect. Both sale and rental listings of that user are
            ' returned.
            SQL = "SELECT RP.PropertyID,RP.ForSale,RP.Title,RP.City,RP.State,RP.Price,RP.NumBedrooms,RP.NumBathrooms," &
                component.Upload_SQL_Select("RP.PropertyID", GetModuleID, "1", "FileName", "") &
                ",RP.Title,RP.Description,Members.Username,Members.UserID,RP.Visits" &
                " FROM RStateProperty AS RP, Members" & component.Custom_Fields_Select_Clause(GetModuleID) &
                " WHERE RP.UserID=Members.UserID AND RP.UserID='" & component.FixWord(component.Request("UserID", True)) & "'" & component.Custom_Fields_Where_Clause(GetModuleID, "RP.PropertyID", "") &
                " ORDER BY RP.Title DESC"
        Else
            ' FileName in the select list comes from Upload_SQL_Select and is read later by
            ' LoadImage. Custom field clauses are added after strWhere.
            SQL = "SELECT RP.PropertyID,RP.ForSale,RP.Title,RP.City,RP.State,RP.Price,RP.NumBedrooms,RP.NumBathrooms," &
                component.Upload_SQL_Select("RP.PropertyID", GetModuleID, "1", "FileName", "") &
                ",RP.Title,RP.Description,Members.Username,Members.UserID,RP.Visits" &
                " FROM RStateProperty AS RP, Members" & component.Custom_Fields_Select_Clause(GetModuleID) &
                " WHERE RP.UserID=Members.UserID" & strWhere & component.Custom_Fields_Where_Clause(GetModuleID, "RP.PropertyID", "") &
                " ORDER BY RP.Title DESC"
        End If
        Dim myDS As New DataSet
        ' Every matching row is fetched. The page slice below only picks indexes out of this
        ' table.
        myDS = control.ExecuteSQL(1, SQL)

        ' A missing or non-numeric Page gives 0, which is treated as page 1 below.
        intStart = Val(component.Request("Page", True)) 'Page comes from PageList function
        ' This holds the page size minus one, the offset from a page's first row to its last. For
        ' example, a setting of 10 gives 9.
        intRecPerAPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        intRecCount = myDS.Tables(0).Rows.Count
        intPages = If(intRecPerAPage > 0, intRecCount / intRecPerAPage, 0)
        If intRecCount Mod 20 <> 0 Then
            intPages = intPages
        End If
        If intStart <= 1 Then
            intReturn = 0
            intStart = 1
        Else
            ' (page*r) - r + page - 1 equals (page-1)*(r+1), the zero-based first row. With a
            ' setting of 10 (r=9) and page 3, this gives 27-9+2 = 20.
            intReturn = (intStart * intRecPerAPage) - intRecPerAPage + intStart - 1
        End If
        ' intStop is inclusive. In that example it is 20+9 = 29, covering rows 20 to 29.
        intStop = intReturn + intRecPerAPage

        ' The end is clamped when fewer rows remain. With 25 rows on page 3, intStop becomes 24.
        ' When the count equals intStop exactly, the guard at the top of the loop stops it
        ' instead. A page past the end leaves intStop below intReturn, so the loop runs no times.
        If intRecCount < intStop Then
            intStop = intRecCount - 1
        End If

        If myDS.Tables(0).Rows.Count > 0 Then
            SB.Send("<table width=""95%"" align=""center"">")
            SB.Send("<tr class=""TableTitle""><td colspan=""2"">")
            ' The range is shown 1-based. The total is the SQL row count, taken before radius
            ' filtering.
            SB.Send(component.LangText("Search Results", True) & " " & (intReturn + 1) & " - " & (intStop + 1) & " " & component.LangText("of about", True) & " " & intRecCount)
            SB.Send("</td></tr><tr><td height=""10""></td></tr>")
            ' In module mode each listing is rendered as its own card table, all nested inside
            ' this single cell.
            If fromModule Then
                SB.Send("<tr><td colspan=""2"">")
            End If
            For intLCV = intReturn To intStop
                ' This catches the case where intStop equals the row count and so points one past
                ' the last index.
                If myDS.Tables(0).Rows.Count = intLCV Then
                    Exit For
                End If
                ' The distance is measured from the posted PostalCode to the listing owner's
                ' stored zip, not to the property. Val treats a missing Miles as 0, so the strict
                ' < comparison can never be true in that case.
                If component.Request("Miles", True) <> "ANY" And Val(component.Radius_findZipDistance(component.Request("PostalCode", True), component.GetUserZip(component.openNull(myDS.Tables(0).Rows(intLCV)("UserID"), False)))) < Val(component.Request("Miles", True)) Then
                    blnNear = True
                Else
                    blnNear = False
                End If

                ' A row is shown if it is near, if Miles is ANY, or if no PostalCode was posted.
                ' Skipped rows still count toward the page, so a page can show fewer rows than its
                ' size.
                If blnNear Or component.Request("Miles", True) = "ANY" Or component.Request("PostalCode", True) = "" Then
                    intIsRecord += 1
                    If fromModule Then
                        ' ForSale selects the For Sale or For Rent label in the card heading.
                        fromSale = CBool(component.openNull(myDS.Tables(0).Rows(intLCV)("ForSale"), False))
                        strResultsURL = "realestate.aspx?DoAction=Display&PropertyID=" & component.openNull(myDS.Tables(0).Rows(intLCV)("PropertyID"), False)
                        SB.Send("<table width=""95%"" align=""center"" class=""Table"">")
                        SB.Send("<tr class=""TableHeader"">")
                        SB.Send("<td colspan=""2""><span style=""padding-left:150px"">" & component.openNull(myDS.Tables(0).Rows(intLCV)("Title"), False) & " / " & IIf(fromSale = True, component.LangText("For Sale", True), component.LangText("For Rent", True)) & "</span></td>")
                        SB.Send("</tr><tr>")
                        SB.Send("<td colspan=""2""><table border=""0"" width=""100%"" cellpadding=""0"" cellspacing=""0""><tr>")
                        SB.Send("<td valign=""top"">")
                        SB.Send(component.LoadImage(component.openNull(myDS.Tables(0).Rows(intLCV)("FileName"), False), GetModuleID, 1, False, "left", ""))
                        SB.Send("</td>")
                        SB.Send("<td width=""100%"" valign=""top""><table border=""0"" width=""100%"" cellpadding=""0"" cellspacing=""0"">")
                        SB.Send("<tr class=""TableBody1"">")
                        SB.Send("<td width=""80"">" & component.LangText("Price", True) & "</td>")
                        SB.Send("<td>" & component.Format_Currency(component.openNull(myDS.Tables(0).Rows(intLCV)("Price"), False)) & "</td>")
                        SB.Send("</tr><tr class=""TableBody2"">")
                        SB.Send("<td width=""80"">" & component.LangText("Location", True) & "</td>")
                        SB.Send("<td>" & component.openNull(myDS.Tables(0).Rows(intLCV)("City"), False) & ", " & component.openNull(myDS.Tables(0).Rows(intLCV)("State"), False) & "</td>")
                        SB.Send("</tr><tr class=""TableBody1"">")
                        SB.Send("<td width=""80"">" & component.LangText("Beds", True) & "</td>")
                        SB.Send("<td>" & component.openNull(myDS.Tables(0).Rows(intLCV)("NumBedrooms"), False) & "</td>")
                        SB.Send("</tr><tr class=""TableBody2"">")
                        SB.Send("<td width=""80"">" & component.LangText("Baths", True) & "</td>")
                        SB.Send("<td>" & component.openNull(myDS.Tables(0).Rows(intLCV)("NumBathrooms"), False) & "</td>")
                        SB.Send("</tr>")
                        SB.Send("</table></td>")
                        SB.Send("</tr></table><div align=""right"">" & component.insHref("realestate.aspx?DoAction=Display&PropertyID=" & component.openNull(myDS.Tables(0).Rows(intLCV)("PropertyID"), False), "Details", "", True, "", "", "", "", "", True, "") & "</div></td>")
                        intIsRecord += 1
                        SB.Send("</tr></table><br/>")
                    Else
                        SB.Send("<tr>")
                        ' The result number continues across pages. On page 3 with a setting of
                        ' 10, the first shown row is numbered 21.
                        SB.Send("<td width=""1px"" valign=""top""><span class=""SearchNum"">" & (intReturn + intIsRecord) & ")</span></td>")
                        SB.Send("<td valign=""top""><b>" & component.insHref("realestate.aspx?DoAction=Display&PropertyID=" & component.openNull(myDS.Tables(0).Rows(intLCV)("PropertyID"), False), component.openNull(myDS.Tables(0).Rows(intLCV)("Title"), False), "", False, "SearchTitle", "", "", "", "", True, "") & "</b><br/>")
                        If component.openNull(myDS.Tables(0).Rows(intLCV)("Description"), False) <> "" Then
                            ' HTML is stripped before the 500-character cut. The ellipsis is added
                            ' only when the stripped text is longer than 500.
                            SB.Send(Left(component.RemoveHTML(component.openNull(myDS.Tables(0).Rows(intLCV)("Description"), False)), 500) & IIf(Len(component.RemoveHTML(component.openNull(myDS.Tables(0).Rows(intLCV)("Description"), False))) > 500, "...", "") & "<br/>")
                        Else
                            SB.Send(component.LangText("(No Description Available)", True) & "<br/>")
                        End If
                        ' The link text is the absolute URL, built by prefixing the site domain to
                        ' the relative display link.
                        SB.Send(component.insHref("realestate.aspx?DoAction=Display&PropertyID=" & component.openNull(myDS.Tables(0).Rows(intLCV)("PropertyID"), False), component.GetSiteDomain() & "realestate.aspx?DoAction=Display&PropertyID=" & component.openNull(myDS.Tables(0).Rows(intLCV)("PropertyID"), False), "", False, "SearchURL", "", "", "", "", True, "") & "<br/>")
                        ' Val shows 0 when Visits is empty or not numeric.
                        SB.Send("<span class=""SearchVisits"">" & component.LangText("Visits:", True) & " " & Val(component.openNull(myDS.Tables(0).Rows(intLCV)("Visits"), False)) & "</span>")
                        SB.Send("<br/><br/></td></tr>")
                    End If
                End If
            Next
            If fromModule Then
                SB.Send("</td></tr>")
            End If
            SB.Send("</table>")
            ' PageList receives the page-size-minus-one value and a base URL that carries every
            ' search field URL-encoded, so other pages repeat the same query. strPageName must end
            ' in "?" or "&" because "Location=" is appended directly.
            SB.Send(component.PageList(intRecCount, intRecPerAPage, intStart, strPageName & "Location=" & clsEncoding.UrlEncode(component.Request("Location", True)) & "&PType=" & clsEncoding.UrlEncode(component.Request("PType", True)) & "&PropertyType=" & clsEncoding.UrlEncode(component.Request("PropertyType", True)) & "&Beds=" & clsEncoding.UrlEncode(component.Request("Beds", True)) & "&Baths=" & clsEncoding.UrlEncode(component.Request("Baths", True)) & "&City=" & clsEncoding.UrlEncode(component.Request("City", True)) & "&County=" & clsEncoding.UrlEncode(component.Request("County", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&Miles=" & clsEncoding.UrlEncode(component.Request("Miles", True)) & "&PostalCode=" & clsEncoding.UrlEncode(component.Request("PostalCode", True)) & "&", ""))
        Else
            ' This is reached only when the SQL returned no rows. Rows removed by the radius check
            ' alone leave an empty table instead.
            SB.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.", True) & "</p>")
        End If
        ' The DataSet is released here, after all rows have been read into the output.
        myDS.Dispose()

        Return SB.HTMLsource
    End Function

#End Region 'General

End Class 'RealEstate
