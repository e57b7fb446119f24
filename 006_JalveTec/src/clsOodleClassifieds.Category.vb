Imports System.Text.RegularExpressions

Partial Public Class clsOodleClassifieds

    '*****************************************************************************
    '*****************************************************************************
    '*****************************************************************************
    Public Function USR_Classifieds_Category() As String
        Dim intModuleID As Long
        Dim strListing As String
        ' All page HTML is appended to this block in call order and returned from HTMLsource at
        ' the end, so the order of the Send calls is the order of the page.
        Dim htmlOpen As New StringBlock
        Dim dsCat As DataSet

        strListing = ""
        intModuleID = 0
        ' pstart is the requested page and pc is one less than the rows per page. tr is the total
        ' row count, c and i2 are the first and last zero-based row indexes shown, and cnt numbers
        ' the rendered rows for drawColumn.
        Dim pstart As Integer = 0, i As Integer = 0, c As Integer = 0, cnt As Integer = 0, pc As Integer = 0, tr As Integer = 0, lv As Integer = 0
        Dim qstr As String = "", DefSortColumn As String, SQLOrderBy As String = "Featured DESC,CA.DatePosted DESC"
        ' When this setup value is "Yes", the seller link under each title is left out.
        Dim strUnder As String = component.Setup(GetModuleID, "ClassifiedNoUser")
        Dim ci As String = "", opt1 As String = "", opt2 As String = "", hilite As String = ""
        Dim pic As String = "", sdate As String = ""
        ' View starts as Grid. A non-empty setup default replaces it, and a non-empty View request
        ' value replaces both.
        Dim View As String = "Grid"
        Dim Price_Show As Boolean = True
        If component.Setup(GetModuleID, "ClassifiedDefView") <> "" Then
            View = component.Setup(GetModuleID, "ClassifiedDefView")
        End If
        If component.Request("View") <> "" Then
            View = component.Request("View")
        End If

        ' The gallery method builds its own layout, sorting header, rows and paging, so nothing
        ' below runs for that view.
        If View = "Gallery" Then
            htmlOpen.Send(USR_Classifieds_Category_Gallery_View())
            Return htmlOpen.HTMLsource
        End If

        ' The category layout header is not drawn for the featured list.
        If component.Request("DoAction") <> "Featured" Then htmlOpen.Send(component.Category_Layout_Load(GetModuleID, "classifieds.aspx"))

        ' OrderBy
        If component.Request("DoAction", True) = "Featured" Then SQLOrderBy = "CA.DatePosted DESC"
        ' The OrderBy value is appended to the SQL unchanged. It replaces the default only when it
        ' matches exactly, as in "CA.Price ASC" or "CA.DatePosted DESC"; any other value leaves
        ' the default order in place.
        If component.Request("OrderBy") <> "" Then
            If Regex.IsMatch(component.Request("OrderBy"), "^CA\.(DatePosted|Price) (ASC|DESC)$") Then
                SQLOrderBy = component.Request("OrderBy")
            End If
        End If

        ' Show Ads From
        If component.Request("DoAction") = "UserID" And component.Request("UserID") <> "" Then
            htmlOpen.Send(component.LangText("Showing ads for: ~~" & component.UserIDRead(component.Request("UserID")) & "~~", True) & "<br/>")
        End If

        'DEAL
        dsCat = New DataSet
        ' Price display is set per category. The first CUSTOMCLASS script row is parsed for the
        ' key "PRICE" followed by the category ID, for example "PRICE12" for CatID 12, and only
        ' the value "No" hides prices.
        If component.Request("CatID") <> "" Then
            dsCat = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='CUSTOMCLASS'")
            If dsCat.Tables(0).Rows.Count > 0 Then
                If component.ParseXML("PRICE" & component.Request("CatID"), component.openNull(dsCat.Tables(0).Rows(0).Item("ScriptText"))) = "No" Then
                    Price_Show = False
                End If
            End If
            dsCat.Dispose()
        End If

        ' List Digest
        Dim Sql As String
        ' Each query returns approved, unsold, unexpired ads whose LinkID equals their own AdID,
        ' so an ad listed under another AdID's LinkID is not shown on its own. The cases differ
        ' only in their extra filters.
        Select Case component.Request("DoAction")
            Case "Featured"
                ' Featured: ads that have a featured PricingOptions row for this module, limited
                ' to the current portal.
                Sql = "SELECT CA.AdID,CA.Title,CA.Description,M.Username,M.UserID,CA.Visits,CA.DatePosted,CA.CatID,CA.Price," & component.Upload_SQL_Select("CA.AdID", GetModuleID, "1", "FileName", "") & "," & component.Pricing_Select_Tables_SQL("CA.AdID", GetModuleID, False) & " FROM ClassifiedsAds AS CA,Members AS M, Categories AS CAT,PricingOptions AS PO WHERE CA.UserID=M.UserID AND CA.CatID=CAT.CatID AND CA.Approved='1' AND CA.EndDate > '" & component.Format_Date(Now(), 6) & "' AND CA.LinkID=CA.AdID AND CA.SoldOut='0' AND CA.PortalID='" & component.intPortalID & "' AND (PO.Featured='1' AND PO.UniqueID=CA.AdID AND PO.ModuleID='" & GetModuleID & "') ORDER BY " & SQLOrderBy
            Case "UserID"
                ' UserID: one member's ads, with no portal or category filter.
                Sql = "SELECT CA.AdID,CA.Title,CA.Description,M.Username,M.UserID,CA.Visits,CA.DatePosted,CA.CatID,CA.Price," & component.Upload_SQL_Select("CA.AdID", GetModuleID, "1", "FileName", "") & "," & component.Pricing_Select_Tables_SQL("CA.AdID", GetModuleID, True) & " FROM ClassifiedsAds AS CA,Members AS M, Categories AS CAT WHERE CA.UserID=M.UserID AND CA.CatID=CAT.CatID AND CA.Approved='1' AND CA.EndDate > '" & component.Format_Date(Now(), 6) & "' AND CA.LinkID=CA.AdID AND CA.SoldOut='0' AND CA.UserID='" & component.FixWord(component.Request("UserID")) & "' ORDER BY " & SQLOrderBy
            Case Else
                ' AND binds tighter than OR, so this reads as two cases. The category matches and
                ' is shared, or it matches, is not shared and the ad belongs to the current
                ' portal.
                Sql = "SELECT CA.AdID,CA.Title,CA.Description,M.Username,M.UserID,CA.Visits,CA.DatePosted,CA.CatID,CA.Price," & component.Upload_SQL_Select("CA.AdID", GetModuleID, "1", "FileName", "") & "," & component.Pricing_Select_Tables_SQL("CA.AdID", GetModuleID, True) & " FROM ClassifiedsAds AS CA,Members AS M, Categories AS CAT WHERE CA.UserID=M.UserID AND CA.CatID=CAT.CatID AND CA.Approved='1' AND CA.EndDate > '" & component.Format_Date(Now(), 6) & "' AND CA.LinkID=CA.AdID AND CA.SoldOut='0' AND (CAT.CatID='" & component.FixWord(component.Request("CatID")) & "' AND CAT.Sharing='1' OR CAT.CatID='" & component.FixWord(component.Request("CatID")) & "' AND CAT.Sharing='0' AND CA.PortalID='" & component.intPortalID & "') ORDER BY " & SQLOrderBy
        End Select

        dsCat = control.ExecuteSQL(1, Sql)
        ' Val turns a missing or non-numeric Page into 0, which the check below treats as page 1.
        pstart = CInt(Val(component.Request("Page")))
        ' pc is one less than the configured count because the loop runs from c to c + pc
        ' inclusive.
        pc = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        tr = dsCat.Tables(0).Rows.Count
        If pc <> 0 Then lv = CInt(tr / pc)
        If tr Mod 20 <> 0 Then
            lv = lv
        End If
        If pstart <= 1 Then
            c = 0
            pstart = 1
        Else
            ' This equals (pstart - 1) * (pc + 1). With 10 rows per page (pc = 9) and page 3, c =
            ' 27 - 9 + 2 = 20 and i2 = 29, so rows 20 to 29 are shown.
            c = (pstart * pc) - pc + (pstart - 1)
        End If
        Dim i2 As Integer = c + pc
        ' Clamps the last index on a short final page. With tr = 25 and i2 = 29, i2 becomes 24.
        If tr < i2 Then
            i2 = tr - 1
        End If
        If dsCat.Tables(0).Rows.Count > 0 Then
            qstr = "classifieds.aspx?DoAction=" & component.Request("DoAction") & "&CatID=" & component.Request("CatID") & "&ListUnder=" & component.Request("ListUnder") & "&OrderBy=[[OrderBy]]"


            '*** DRAW TABLE START ***
            htmlOpen.Send(component.startTable(GetModuleID))
            htmlOpen.Send(component.startRow())
            htmlOpen.Send(component.drawColumn(1, 0, USR_Classifieds_Sorting(View), True, "", 5))
            htmlOpen.Send(component.endRow())

            For i = c To i2
                ' When tr equals i2 the clamp does not apply and i2 points one past the last row.
                ' This exit stops before that row is read.
                If dsCat.Tables(0).Rows.Count = i Then Exit For
                cnt += 1
                ' The bold and highlight flags are set again for every row, so one ad's styling
                ' never carries over to the next.
                If component.openBoolean(dsCat.Tables(0).Rows(i).Item("BoldTitle")) Then
                    opt1 = "<b>" : opt2 = "</b>"
                Else
                    opt1 = "" : opt2 = ""
                End If
                If component.openBoolean(dsCat.Tables(0).Rows(i).Item("Highlight")) Then
                    hilite = "TableBodyHighlight"
                Else
                    hilite = ""
                End If
                ci = "classifieds.aspx?DoAction=Display&AdID=" & component.openNull(dsCat.Tables(0).Rows(i).Item("AdID")) & "&CatID=" & component.openNull(dsCat.Tables(0).Rows(i).Item("CatID"))
                If component.openNull(dsCat.Tables(0).Rows(i).Item("FileName")) <> "" Then
                    pic = component.LoadImage(component.openNull(dsCat.Tables(0).Rows(i).Item("FileName")), GetModuleID, 1)
                Else
                    pic = ""
                End If
                ' The day difference between posting and now picks the label. 0 gives Today and 1
                ' gives Yesterday. Values 2 to 7 give a days-ago text such as 5 days ago, and
                ' anything older prints a three-letter month, the day and the year.
                If Val(DateDiff(DateInterval.Day, CDate(component.openNull(dsCat.Tables(0).Rows(i).Item("DatePosted"))), Date.Now)) = 0 Then
                    sdate = component.LangText("Today", True)
                ElseIf Val(DateDiff(DateInterval.Day, CDate(component.openNull(dsCat.Tables(0).Rows(i).Item("DatePosted"))), Date.Now)) = 1 Then
                    sdate = component.LangText("Yesterday", True)
                ElseIf Val(DateDiff(DateInterval.Day, CDate(component.openNull(dsCat.Tables(0).Rows(i).Item("DatePosted"))), Date.Now)) < 8 Then
                    sdate = component.LangText("~~" & Val(DateDiff(DateInterval.Day, CDate(component.openNull(dsCat.Tables(0).Rows(i).Item("DatePosted"))), Date.Now)) & "~~ days ago", True)
                Else
                    sdate = Left(MonthName(Month(CDate(component.openNull(dsCat.Tables(0).Rows(i).Item("DatePosted"))))), 3) & " " & Day(CDate(component.openNull(dsCat.Tables(0).Rows(i).Item("DatePosted")))) & ", " & Year(CDate(component.openNull(dsCat.Tables(0).Rows(i).Item("DatePosted"))))
                End If

                htmlOpen.Send(component.startRow())
                ' The first cell shows the ad picture linked to the ad's display page. It is empty
                ' when the row has no FileName.
                htmlOpen.Send(component.drawColumn(1, cnt, component.insHref(ci, pic, "", False, , , , , , True), False, , , , , "1%", , True, hilite))
                ' The title links to the display page. Unless ClassifiedNoUser is "Yes", the
                ' seller name follows it and links to the UserID listing with the current CatID
                ' and ListUnder.
                htmlOpen.Send(component.drawColumn(2, cnt, opt1 & component.insHref(ci, component.openNull(dsCat.Tables(0).Rows(i).Item("Title")), "", False, , , , , , True) & opt2 & IIf(strUnder <> "Yes", "<br/>" & opt1 & component.insHref("classifieds.aspx?DoAction=UserID&UserID=" & component.openNull(dsCat.Tables(0).Rows(i).Item("UserID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder")), component.openNull(dsCat.Tables(0).Rows(i).Item("Username")), "", False, , , , , , True) & opt2, ""), False, , , , , "54%", , True, hilite))
                htmlOpen.Send(component.drawColumn(3, cnt, opt1 & component.openNull(dsCat.Tables(0).Rows(i).Item("Visits")) & " " & component.LangText("Views", True) & opt2, False, , , , , "15%", , True, hilite))
                htmlOpen.Send(component.drawColumn(4, cnt, opt1 & sdate & opt2, False, , , , , "15%", , True, hilite))
                ' When prices are hidden the price cell is dropped, so that row has four cells
                ' instead of five.
                If Price_Show Then
                    htmlOpen.Send(component.drawColumn(5, cnt, opt1 & component.Format_Currency(component.openNull(dsCat.Tables(0).Rows(i).Item("Price"))) & opt2, False, , , , , "15%", , True, hilite))
                End If
                htmlOpen.Send(component.endRow())
            Next
            htmlOpen.Send(component.endTable())
            '*** DRAW TABLE END ***
        End If
        dsCat.Dispose()

        ' The paging links carry DoAction, UserID, CatID and OrderBy but not View, so later pages
        ' use the setup default view or Grid.
        htmlOpen.Send(component.PageList(tr, pc, pstart, "classifieds.aspx?DoAction=" & clsEncoding.UrlEncode(component.Request("DoAction")) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&OrderBy=" & clsEncoding.UrlEncode(component.Request("OrderBy")) & "&"))

        USR_Classifieds_Category = htmlOpen.HTMLsource
    End Function
End Class
