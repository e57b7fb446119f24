' Builds the HTML listing of classified ads for a category, for one member's ads, or for featured
' ads, depending on the DoAction request value. It first settles the view, the sort order and
' whether prices show, then runs one of three SQL queries and slices one page out of the full
' result by row index. Each ad on that page becomes a table row with an image, a linked title, an
' optional poster link, a view count, a relative posting date and an optional price. All output is
' collected in one StringBlock, and a page list built from the request's parameters is appended
' after the table.
Imports System.Text.RegularExpressions

Partial Public Class clsClassifieds
    
    ''' <summary>
    ''' Returns the accumulated HTML. The Gallery view returns early with only the gallery output,
    ''' so none of the layout, sorting or paging below runs for it.
    ''' </summary>
    Public Function USR_Classifieds_Category() As String
        Dim strString As New StringBlock
        Dim strLinkURL As String = ""
        Dim lngCatID As Long = 0
        Dim lngNavCurRecord As Integer = 0
        Dim lngNavPageNumber As Integer = 0
        Dim strDoNavList As String = ""
        Dim lngRecordCount As Integer = 0
        Dim lngNavPageCount As Integer = 0
        Dim lngNavMaxSet As Integer = 0
        Dim lngNavLastRecord As Integer = 0
        Dim strTempURL As String = ""

        ' By default, featured ads sort first and the newest come first within each group. The
        ' Featured action drops the Featured key because its query returns only featured ads.
        Dim strOrderBy As String = "Featured DESC,CA.DatePosted DESC"
        ' When this setup value is "Yes", the poster's username link under each title is left out
        ' (see the IIf in the title column).
        Dim strShowPosted As String = component.Setup(GetModuleID, "ClassifiedNoUser")

        Dim strImage As String = ""
        Dim strBoldTitleStart As String = ""
        Dim strBoldTitleEnd As String = ""
        Dim strHighlight As String = ""
        Dim strNodate As String = ""

        Dim strSQL As String = ""
        Dim strShowPrice As Boolean = True


        Dim strView As String = "Grid"
        ' Precedence is the request's View, then the module's default view, then "Grid".
        If component.Setup(GetModuleID, "ClassifiedDefView") <> "" Then strView = component.Setup(GetModuleID, "ClassifiedDefView")
        If component.Request("View", True) <> "" Then strView = component.Request("View", True)
        If strView = "Gallery" Then
            strString.Send(USR_Classifieds_Category_Gallery_View)
            Return strString.HTMLsource
        End If

        ' The category layout header is drawn for every action except Featured.
        If component.Request("DoAction", True) <> "Featured" Then strString.Send(component.Category_Layout_Load(GetModuleID, "classifieds.aspx"))
        If component.Request("DoAction", True) = "Featured" Then strOrderBy = "CA.DatePosted DESC"
        ' A caller's OrderBy is used only if it is one the sort links offer (date or price, up or
        ' down). Anything else keeps the default, because the value is appended straight into
        ' the ORDER BY clause.
        If component.Request("OrderBy", True) <> "" AndAlso Regex.IsMatch(component.Request("OrderBy", True), "^CA\.(DatePosted|Price) (ASC|DESC)$") Then strOrderBy = component.Request("OrderBy", True)

        ' This header is added only when both the UserID action and a UserID value are present.
        If component.Request("DoAction", True) = "UserID" And component.Request("UserID", True) <> "" Then strString.Send(component.LangText("Showing ads for: ~~" & component.UserIDRead(component.Request("UserID", True)) & "~~", True) & "<br/>")


        Dim rstData As New DataSet
        If component.Request("CatID", True) <> "" Then
            ' Only the first CUSTOMCLASS script row is read. Its XML can hold a key PRICE plus the
            ' category id (for CatID 7, "PRICE7"). A value of "No" hides the price column for that
            ' category.
            rstData = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='CUSTOMCLASS'")
            If rstData.Tables(0).Rows.Count > 0 Then
                If component.ParseXML("PRICE" & component.Request("CatID", True), component.openNull(rstData.Tables(0).Rows(0).Item("ScriptText"))) = "No" Then strShowPrice = False
            End If
            rstData.Dispose()
        End If


        ' All three queries keep only ads that are approved, not yet ended, not sold out and whose
        ' LinkID equals their own AdID. Featured also requires a pricing option flagged Featured
        ' for this module, limited to the current portal. UserID limits rows to one poster. The
        ' default case filters by category.
        Select Case component.Request("DoAction", True)
            Case "Featured"
                strSQL = "SELECT CA.AdID,CA.Title,CA.Description,M.Username,M.UserID,CA.Visits,CA.DatePosted,CA.CatID,CA.Price," & component.Upload_SQL_Select("CA.AdID", GetModuleID, "1", "FileName") & "," & component.Pricing_Select_Tables_SQL("CA.AdID", GetModuleID) & " FROM ClassifiedsAds AS CA,Members AS M, Categories AS CAT,PricingOptions AS PO WHERE CA.UserID=M.UserID AND CA.CatID=CAT.CatID AND CA.Approved='1' AND CA.EndDate > '" & component.Format_Date(Now, 6) & "' AND CA.LinkID=CA.AdID AND CA.SoldOut='0' AND CA.PortalID='" & component.intPortalID & "' AND (PO.Featured='1' AND PO.UniqueID=CA.AdID AND PO.ModuleID='" & GetModuleID & "') ORDER BY " & strOrderBy
            Case "UserID"
                strSQL = "SELECT CA.AdID,CA.Title,CA.Description,M.Username,M.UserID,CA.Visits,CA.DatePosted,CA.CatID,CA.Price," & component.Upload_SQL_Select("CA.AdID", GetModuleID, "1", "FileName") & "," & component.Pricing_Select_Tables_SQL("CA.AdID", GetModuleID, True) & " FROM ClassifiedsAds AS CA,Members AS M, Categories AS CAT WHERE CA.UserID=M.UserID AND CA.CatID=CAT.CatID AND CA.Approved='1' AND CA.EndDate > '" & component.Format_Date(Now, 6) & "' AND CA.LinkID=CA.AdID AND CA.SoldOut='0' AND CA.UserID='" & component.FixWord(component.Request("UserID", True)) & "' ORDER BY " & strOrderBy
            Case Else
                ' AND binds tighter than OR. A shared category (Sharing='1') therefore matches ads
                ' from any portal, while an unshared one matches only ads from the current portal.
                strSQL = "SELECT CA.AdID,CA.Title,CA.Description,M.Username,M.UserID,CA.Visits,CA.DatePosted,CA.CatID,CA.Price," & component.Upload_SQL_Select("CA.AdID", GetModuleID, "1", "FileName") & "," & component.Pricing_Select_Tables_SQL("CA.AdID", GetModuleID, True) & " FROM ClassifiedsAds AS CA,Members AS M, Categories AS CAT WHERE CA.UserID=M.UserID AND CA.CatID=CAT.CatID AND CA.Approved='1' AND CA.EndDate > '" & component.Format_Date(Now, 6) & "' AND CA.LinkID=CA.AdID AND CA.SoldOut='0' AND (CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1' OR CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='0' AND CA.PortalID='" & component.intPortalID & "') ORDER BY " & strOrderBy
        End Select

        rstData = control.ExecuteSQL(1, strSQL)

        ' A missing or non-numeric Page gives 0, which the check below treats as page 1.
        lngNavPageNumber = Val(component.Request("Page", True))
        ' lngNavMaxSet is the per-page count minus one, the offset from a page's first row index
        ' to its last. With 20 per page it is 19.
        lngNavMaxSet = Val(component.Setup(992, "RecPerAPage")) - 1
        lngRecordCount = rstData.Tables(0).Rows.Count
        If lngNavMaxSet <> 0 Then lngNavPageCount = lngRecordCount / lngNavMaxSet
        If lngRecordCount Mod 20 <> 0 Then
            lngNavPageCount = lngNavPageCount
        End If
        If lngNavPageNumber <= 1 Then
            lngNavCurRecord = 0
            lngNavPageNumber = 1
        Else
            ' This reduces to (page - 1) * (lngNavMaxSet + 1). With 20 per page, page 3 gives
            ' (3*19 - 19) + 3 - 1 = 40, so the page starts at row index 40.
            lngNavCurRecord = (lngNavPageNumber * lngNavMaxSet - lngNavMaxSet) + lngNavPageNumber - 1
        End If
        ' The range is inclusive. Continuing the example, the last index is 40 + 19 = 59, and 20
        ' rows are shown.
        lngNavLastRecord = lngNavCurRecord + lngNavMaxSet
        ' On a short final page, the end is pulled back to the last existing row. With 45 records,
        ' page 3 ends at index 44.
        If lngRecordCount < lngNavLastRecord Then lngNavLastRecord = lngRecordCount - 1


        If rstData.Tables(0).Rows.Count > 0 Then
            strDoNavList = "classifieds.aspx?DoAction=" & component.Request("DoAction", True) & "&CatID=" & component.Request("CatID", True) & "&ListUnder=" & component.Request("ListUnder", True) & "&OrderBy=[[OrderBy]]"
            strString.Send(component.startTable(GetModuleID))
            strString.Send(component.startRow())
            strString.Send(component.drawColumn(1, 0, USR_Classifieds_Sorting(strView), True, "", 5))
            strString.Send(component.endRow())

            Dim intCounter As Integer
            Dim intRowCounter As Integer = 0
            ' intRowCounter numbers the rows drawn on this page from 1, independent of the row
            ' index in the result set.
            For intCounter = lngNavCurRecord To lngNavLastRecord
                ' lngNavLastRecord can equal the row count when the count matches the computed end
                ' exactly. This exit stops the loop before it indexes past the table.
                If rstData.Tables(0).Rows.Count = intCounter Then Exit For
                intRowCounter = intRowCounter + 1
                ' The bold and highlight values are reset on every row, so one ad's styling never
                ' carries over to the next.
                If component.openBoolean(rstData.Tables(0).Rows(intCounter).Item("BoldTitle")) = True Then
                    strBoldTitleStart = "<b>"
                    strBoldTitleEnd = "</b>"
                Else
                    strBoldTitleStart = ""
                    strBoldTitleEnd = ""
                End If
                If component.openBoolean(rstData.Tables(0).Rows(intCounter).Item("Highlight")) = True Then
                    strHighlight = "TableBodyHighlight"
                Else
                    strHighlight = ""
                End If
                strLinkURL = "classifieds.aspx?DoAction=Display&AdID=" & component.openNull(rstData.Tables(0).Rows(intCounter).Item("AdID")) & "&CatID=" & component.openNull(rstData.Tables(0).Rows(intCounter).Item("CatID"))
                If component.openNull(rstData.Tables(0).Rows(intCounter).Item("FileName")) <> "" Then
                    strImage = component.LoadImage(component.openNull(rstData.Tables(0).Rows(intCounter).Item("FileName")), GetModuleID, 1, False, "left", "")
                Else
                    strImage = ""
                End If
                ' The relative date uses DateDiff's count of day boundaries. A difference of 0
                ' shows Today and 1 shows Yesterday. From 2 to 7 it shows a translated "~~n~~ days
                ' ago" (5 days gives "~~5~~ days ago"). Anything older shows a three-letter month
                ' name, the day and the year.
                If Val(DateDiff(DateInterval.Day, component.openNull(rstData.Tables(0).Rows(intCounter).Item("DatePosted")), Date.Now)) = 0 Then
                    strNodate = component.LangText("Today", True)
                Else
                    If Val(DateDiff(DateInterval.Day, component.openNull(rstData.Tables(0).Rows(intCounter).Item("DatePosted")), Date.Now)) = 1 Then
                        strNodate = component.LangText("Yesterday", True)
                    Else
                        If Val(DateDiff(DateInterval.Day, component.openNull(rstData.Tables(0).Rows(intCounter).Item("DatePosted")), Date.Now)) < 8 Then
                            strNodate = component.LangText("~~" & Val(DateDiff(DateInterval.Day, component.openNull(rstData.Tables(0).Rows(intCounter).Item("DatePosted")), Date.Now)) & "~~ days ago", True)
                        Else
                            strNodate = Left(MonthName(Month(component.openNull(rstData.Tables(0).Rows(intCounter).Item("DatePosted"))), False), 3) & " " & Day(component.openNull(rstData.Tables(0).Rows(intCounter).Item("DatePosted"))) & ", " & Year(component.openNull(rstData.Tables(0).Rows(intCounter).Item("DatePosted")))
                        End If
                    End If
                End If

                strString.Send(component.startRow)
                ' The column widths are 1%, 54%, 15%, 15% and 15%. When prices are hidden, the
                ' fifth column is omitted and the row has four cells.
                strString.Send(component.drawColumn(1, intRowCounter, component.insHref(strLinkURL, strImage, "", False, "", "", "", "", "", True), False, "", 0, "", "", "1%", "", True, strHighlight))
                ' The poster link carries the current CatID and ListUnder, URL-encoded, so the
                ' member's listing keeps the category context.
                strString.Send(component.drawColumn(2, intRowCounter, strBoldTitleStart & component.insHref(strLinkURL, component.openNull(rstData.Tables(0).Rows(intCounter).Item("Title"))) & strBoldTitleEnd & IIf(strShowPosted = "Yes", "", "<br/>" & strBoldTitleStart & component.insHref("classifieds.aspx?DoAction=UserID&UserID=" & component.openNull(rstData.Tables(0).Rows(intCounter).Item("UserID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), component.openNull(rstData.Tables(0).Rows(intCounter).Item("Username"))) & strBoldTitleEnd), False, "", 0, "", "", "54%", "", True, strHighlight))
                strString.Send(component.drawColumn(3, intRowCounter, strBoldTitleStart & component.openNull(rstData.Tables(0).Rows(intCounter).Item("Visits")) & " " & component.LangText("Views", True) & strBoldTitleEnd, False, "", 0, "", "", "15%", "", True, strHighlight))
                strString.Send(component.drawColumn(4, intRowCounter, strBoldTitleStart & strNodate & strBoldTitleEnd, False, "", 0, "", "", "15%", "", True, strHighlight))
                If strShowPrice = True Then
                    strString.Send(component.drawColumn(5, intRowCounter, strBoldTitleStart & component.Format_Currency(component.openNull(rstData.Tables(0).Rows(intCounter).Item("Price"))) & strBoldTitleEnd, False, "", 0, "", "", "15%", "", True, strHighlight))
                End If
                strString.Send(component.endRow)
            Next intCounter
            strString.Send(component.endTable)
        End If
        ' The dataset is disposed whether or not any rows were drawn.
        rstData.Dispose()

        ' The page list is added even when the query returned no rows. Its base URL repeats the
        ' request's filters, sort and view URL-encoded, and it ends with "&" so more parameters
        ' can be appended.
        strString.Send(component.PageList(lngRecordCount, lngNavMaxSet, lngNavPageNumber, "classifieds.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&DoAction=" & clsEncoding.UrlEncode(component.Request("DoAction", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&OrderBy=" & clsEncoding.UrlEncode(component.Request("OrderBy", True)) & "&View=" & clsEncoding.UrlEncode(component.Request("View", True)) & "&"))

        Return strString.HTMLsource
    End Function
 
End Class
