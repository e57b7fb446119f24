' Builds the HTML for a FAQ module. The admin side has an add/edit form, a save routine, a weight
' reorder routine and a paged management list. The public side has category listings,
' single-answer display with optional rating, and newest-entry lists. Every method reads request
' values and settings through the shared clsFunctions instance, runs SQL through the clsDBOpen
' instance, and collects markup in a StringBlock whose HTMLsource it returns. Those two instances
' and the module ID constant are the only state the methods share, and each method disposes the
' DataSets it opens.
Imports Microsoft.VisualBasic
Public Class clsFaq

    ''' <summary>
    ''' Every ExecuteSQL call in this class passes 1 as its first argument and reads Tables(0) of
    ''' the returned DataSet.
    ''' </summary>
    Dim control As New clsDBOpen
    Dim component As New clsFunctions

    ''' <summary>
    ''' Module identifier passed to the category, filter, table, setup and rating helpers; Setup is
    ''' also called here with other literal IDs.
    ''' </summary>
    Const GetModuleID As Long = 9

#Region " Administration Section "
    '----- ADMIN Save
    Public Sub ADM_FAQ_Save()
        ' Reuses the posted FAQID when one is present, so an edit keeps its key; otherwise
        ' GetIdentity supplies a new key before the write.
        Dim ID As String = ""
        If component.Request("FAQID", True) <> "" Then
            ID = component.Request("FAQID", True)
        Else
            ID = GetIdentity()
        End If
        ' The last argument lists FAQID and DatePosted, then the ID and today's date, with |%|
        ' between items and |$$| between the name half and the value half.
        component.UpdateRecord("CatID,Question,Answer,PortalID,Weight", "FAQ", "FAQID", ID, "", "FAQID|%|DatePosted|$$|" & ID & "|%|" & Today)
    End Sub

    '----- ADMIN Form
    Public Function ADM_FAQ_Modify(ByVal fromAdmin As Boolean) As String
        ' Builds the add/edit form; fromAdmin only decides whether a visible portal selector may
        ' appear.
        Dim strHTML As New StringBlock
        Dim strRealm As String = ""
        Dim strName As String = ""
        Dim strCatID As String = ""
        Dim strQuestion As String = ""
        Dim strAnswer As String = ""
        Dim intPortalID As String = ""
        Dim intWeight As Long = 0

        Dim objData As New DataSet
        ' An empty or unknown FAQID returns no row, which puts the form in add mode.
        objData = control.ExecuteSQL(1, "SELECT * FROM FAQ WHERE FAQID='" & component.FixWord(component.Request("FAQID", True)) & "'")
        If objData.Tables(0).Rows.Count = 0 Then
            strRealm = "Add FAQ"
            Dim objData2 As New DataSet
            objData2 = control.ExecuteSQL(1, "SELECT * FROM FAQ")
            ' A new FAQ defaults to one past the current row count, so with 7 rows it gets weight
            ' 8 and sorts last.
            intWeight = objData2.Tables(0).Rows.Count + 1
            objData2.Dispose()
        Else
            strRealm = "Edit FAQ"
            ' strName goes into the hidden FAQID field, so saving an edit keeps the same key; in
            ' add mode it stays empty and ADM_FAQ_Save allocates one.
            strName = component.Request("FAQID", True)
            strCatID = component.openNull(objData.Tables(0).Rows(0).Item("CatID"))
            strQuestion = component.openNull(objData.Tables(0).Rows(0).Item("Question"))
            strAnswer = component.openNull(objData.Tables(0).Rows(0).Item("Answer"))
            intPortalID = component.openNull(objData.Tables(0).Rows(0).Item("PortalID"))
            intWeight = component.openNull(objData.Tables(0).Rows(0).Item("Weight"))
        End If
        objData.Dispose()

        ' Send Form Verification
        strHTML.Send(component.Verify_Form("frmFAQ", "CatID", "Category", "String", "START", "", "", "Verify", False, "1"))
        strHTML.Send(component.Verify_Form("frmFAQ", "Question", "Question", "String", "", "", "", "Verify", False, "1"))
        strHTML.Send(component.Verify_Form("frmFAQ", "Answer", "Answer", "WYSIWYG", "END", "", "", "Verify", False, "1"))

        strHTML.Send(component.startFieldset("/cwadmin/admfaq.aspx?DoAction=SaveFAQ", strRealm, "FAQ", True))
        ' CatID is emitted as a hidden field, and the category dropdown below is aimed at form
        ' frmFAQ, field CatID.
        strHTML.Send(component.insHidden("CatID", strCatID))
        strHTML.Send(component.insHidden("FAQID", strName))
        strHTML.Send(component.insHidden("Weight", CStr(intWeight)))

        strHTML.Send(component.Filter_Inputs(GetModuleID))

        strHTML.Send(component.Category_Select_Dropdown(GetModuleID, strCatID, "frmFAQ", "CatID"))
        strHTML.Send("<br/>")

        ' The portal chooser appears only when the PortalsEnable setting is Enable and the caller
        ' is admin; otherwise the existing PortalID travels hidden, and it is empty for a new FAQ.
        If component.Setup(60, "PortalsEnable") = "Enable" And fromAdmin = True Then
            strHTML.Send(component.makeLabel("Portal"))
            strHTML.Send(component.insPortalSelect(intPortalID) & "<br/>")
        Else
            strHTML.Send(component.insHidden("PortalID", intPortalID))
        End If

        strHTML.Send(component.makeLabel("Question"))
        strHTML.Send(component.insTextarea("Question", "230", "70", strQuestion) & "<br/>")
        strHTML.Send(component.LangText("Answer") & "<br/>")
        strHTML.Send(component.insWYSIWYG("Answer", "540", "300", "", strAnswer) & "<br/>")

        strHTML.Send(component.FieldsetButtons("javascript:Verify()"))
        strHTML.Send(component.endFieldset)

        ' Send HTML
        Return strHTML.HTMLsource
    End Function
    ''' <summary>
    ''' Reorders weights in two passes so the chosen FAQ sits at NewWeight and the others get
    ''' consecutive numbers around it.
    ''' </summary>
    Public Sub ADM_FAQ_Update_Weight()
        Dim intNumber As Long = 0
        Dim strSQL As String = ""
        Dim objData As New DataSet

        ' First pass renumbers every other FAQ 1, 2, 3… in weight-then-ID order, closing gaps;
        ' intNumber ends at their count.
        strSQL = "SELECT FAQID,Weight FROM FAQ WHERE FAQID <> '" & component.FixWord(component.Request("FAQID", True)) & "' ORDER BY Weight,FAQID"
        objData = control.ExecuteSQL(1, strSQL)
        If objData.Tables(0).Rows.Count > 0 Then
            Dim dRow As DataRow
            For Each dRow In objData.Tables(0).Rows
                intNumber += 1
                control.ExecuteSQL(1, "UPDATE FAQ SET Weight='" & intNumber & "' WHERE FAQID='" & component.openNull(dRow("FAQID"), True) & "'")
            Next
        End If
        objData.Dispose()
        ' The moved FAQ takes the requested NewWeight as is.
        control.ExecuteSQL(1, "UPDATE FAQ SET Weight='" & component.FixWord(component.Request("NewWeight", True)) & _
                           "' WHERE FAQID='" & component.FixWord(component.Request("FAQID", True)) & "'")
        ' Second pass renumbers the others whose weight is now at or above NewWeight, continuing
        ' from the first pass's count. For example, with A, B, C and D at 1 to 4, moving D to 2
        ' gives A=1, B=2, C=3, then D=2, then B=4 and C=5, for the order A, D, B, C.
        strSQL = "SELECT FAQID,Weight FROM FAQ WHERE FAQID <> '" & component.FixWord(component.Request("FAQID", True)) & _
                 "' AND Weight >= '" & component.FixWord(component.Request("NewWeight", True)) & "' ORDER BY Weight,FAQID"
        objData = control.ExecuteSQL(1, strSQL)
        If objData.Tables(0).Rows.Count > 0 Then
            Dim dRow As DataRow
            For Each dRow In objData.Tables(0).Rows
                intNumber += 1
                control.ExecuteSQL(1, "UPDATE FAQ SET Weight='" & intNumber & "' WHERE FAQID='" & component.openNull(dRow("FAQID"), True) & "'")
            Next
        End If
        objData.Dispose()
    End Sub
    ''' <summary>
    ''' Lists FAQs matching the current filter inside a bulk-action form, with weight controls and
    ''' paging.
    ''' </summary>
    Public Function ADM_FAQ_Manage() As String
        Dim strHTML As New StringBlock
        Dim strEditLink As String = ""

        Dim arrColTitles As New ArrayList
        Dim arrColValues As New ArrayList

        Dim intPage As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intPageSize As Integer = 0
        Dim intIndex As Integer = 0
        Dim intRows As Integer = 0
        Dim intStart As Integer = 0
        Dim intEnd As Integer = 0

        Dim strWhereClause As String = ""

        ' The "Mod." prefix matches the FAQ table alias used in the query below.
        strWhereClause = component.Filter_Where_Clause(GetModuleID, False, "Mod.")
        '------ Send the filter effect.
        strHTML.Send(component.Filter_Effect(GetModuleID))

        Dim objData As New DataSet
        ' Category_SQL_Manage_Select turns the where clause into the text that follows the
        ' FAQ/Categories FROM list.
        objData = control.ExecuteSQL(1, "SELECT Mod.* FROM FAQ AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWhereClause) & " ORDER BY Mod.Weight,Mod.FAQID")
        If objData.Tables(0).Rows.Count = 0 Then
            strHTML.Send("<p class=""errorMsg"">" & component.LangText("No FAQ's have been added.") & "</p>")
        Else
            strHTML.Send(component.startForm("/cwadmin/admfaq.aspx?PortalID=" & component.intPortalID, "FAQList", "post"))
            strHTML.Send(component.Filter_Inputs(GetModuleID))
            ' Titles and DoAction values are paired by index, so they must be added in the same
            ' order.
            arrColTitles.Add("Delete FAQ")
            arrColValues.Add("DeleteFAQ")
            arrColTitles.Add("Copy to category")
            arrColValues.Add("CopyCategory")
            arrColTitles.Add("Move to category")
            arrColValues.Add("MoveCategory")
            strHTML.Send(component.drawFilterTable(arrColTitles, arrColValues, "FAQList", True, "DoAction"))

            strHTML.Send(component.startTable(GetModuleID))
            strHTML.Send(component.drawTitleBar("Manage FAQ's", "4", , True))

            strHTML.Send(component.startRow())
            strHTML.Send(component.drawColumn(1, , component.insCheckbox("checkall", "1", , , " onclick=""checkAll(this.form);"""), True))
            strHTML.Send(component.drawColumn(2, , "Question", True))
            strHTML.Send(component.drawColumn(3, , "Date Posted", True))
            strHTML.Send(component.drawColumn(4, , "Weight", True))
            strHTML.Send(component.endRow)

            ' intPageSize is the setting minus one because the loop below is inclusive. With
            ' RecPerAPage 20, page 1 covers rows 0 to 19, and page 2 starts at 2*19-19+2-1 = 20
            ' and runs to 39, giving 20 rows per page.
            intPage = Val(component.Request("Page", True))
            intPageSize = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intRows = objData.Tables(0).Rows.Count
            intTotalPages = If(intPageSize > 0, intRows / intPageSize, 0)
            'Decide if there is one more page worth of records
            If intRows Mod 20 Then
                intTotalPages = intTotalPages
            End If
            If intPage <= 1 Then
                intStart = 0
                intPage = 1
            Else
                intStart = intPage * intPageSize - intPageSize + intPage - 1
            End If
            intEnd = intStart + intPageSize
            ' Clamps the last page: with 25 rows, page 2 ends at row 24 instead of 39.
            If intRows < intEnd Then intEnd = intRows - 1
            intIndex = 1
            For i = intStart To intEnd
                ' Stops when the index reaches the row count, which can happen when intEnd was not
                ' clamped.
                If objData.Tables(0).Rows.Count = i Then Exit For
                ' intIndex is 2 for the first data row, so it equals i - intStart + 2 and doubles
                ' as the row number for the startRow and drawColumn styling.
                intIndex = intIndex + 1
                strEditLink = "/cwadmin/admfaq.aspx?DoAction=ModifyFAQ&FAQID=" & component.openNull(objData.Tables(0).Rows(i).Item("FAQID")) & component.Filter_QueryString(GetModuleID) & "&PortalID=" & component.intPortalID

                strHTML.Send(component.startRow(intIndex))
                strHTML.Send(component.drawColumn(1, intIndex, component.insCheckbox("FAQID", component.openNull(objData.Tables(0).Rows(i).Item("FAQID"))), False))
                strHTML.Send(component.drawColumn(2, intIndex, component.openNull(objData.Tables(0).Rows(i).Item("Question")), False, , , strEditLink))
                strHTML.Send(component.drawColumn(3, intIndex, component.openNull(objData.Tables(0).Rows(i).Item("DatePosted")), False, , , strEditLink))
                ' (intStart + intIndex) - 1 works out to i + 1, the row's one-based position in
                ' the full list; the first row on page 1 gives 1 and the first row on page 2 gives
                ' 21.
                strHTML.Send(component.drawColumn(4, intIndex, component.insWeight(intRows, (intStart + intIndex) - 1, "/cwadmin/admfaq.aspx?FAQID=" & component.openNull(objData.Tables(0).Rows(i).Item("FAQID")) & "&PortalID=" & component.intPortalID & "&", "UpdateWeight"), False))
                strHTML.Send(component.endRow)
            Next
            strHTML.Send(component.endTable)
            strHTML.Send(component.endForm)
            ' PageList receives the reduced page size, matching the paging arithmetic above.
            strHTML.Send(component.PageList(intRows, intPageSize, intPage, "/cwadmin/admfaq.aspx?DoAction=ManageFAQ&PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID) & "&"))
        End If

        ' Send HTML
        Return strHTML.HTMLsource
    End Function

#End Region

#Region " Modules Section "

    ''' <summary>
    ''' Shows the category layout, then the ten newest FAQs when the FAQNewest setting is Yes.
    ''' </summary>
    Public Function USR_FAQ_Main() As String
        Dim strHTML As New StringBlock
        '----- CATEGORIES: Insert here that you want to be on the Default Page
        strHTML.Send(component.Category_Layout_Load(GetModuleID, "faq.aspx"))
        If component.Setup(GetModuleID, "FAQNewest") = "Yes" Then
            strHTML.Send(PUB_FAQ_Newest(10, False))
        End If

        Return strHTML.HTMLsource
    End Function
    Public Function USR_FAQ_Category() As String
        Dim strHTML As New StringBlock
        '----- CATEGORIES: Insert here that you want to be on the Default Page
        strHTML.Send(component.Category_Layout_Load(GetModuleID, "faq.aspx"))

        Dim objData As New DataSet
        ' AND binds tighter than OR, so a row matches when its category is shared (Sharing 1) on
        ' any portal, or unshared (Sharing 0) and owned by the current portal.
        objData = control.ExecuteSQL(1, "SELECT FAQ.FAQID,FAQ.CatID,FAQ.Question FROM FAQ as FAQ, Categories AS CAT WHERE FAQ.CatID=CAT.CatID AND (FAQ.CatID='" & component.FixWord(component.Request("CatID", True)) & _
                                    "' AND CAT.Sharing='1' OR FAQ.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='0' AND FAQ.PortalID='" & component.intPortalID & "') ORDER BY FAQ.Weight,FAQ.FAQID DESC")
        For Each dsRow As DataRow In objData.Tables(0).Rows
            strHTML.Send(component.insHref("faq.aspx?DoAction=Display&FAQID=" & component.openNull(dsRow.Item("FAQID")) & "&CatID=" & component.openNull(dsRow.Item("CatID")), component.openNull(dsRow.Item("Question"))) & "<br/>")
        Next
        objData.Dispose()

        Return strHTML.HTMLsource
    End Function
    ''' <summary>
    ''' Shows one FAQ by FAQID, or error 102 when no row matches.
    ''' </summary>
    Public Function USR_FAQ_Display() As String
        Dim strHTML As New StringBlock
        Dim objData As New DataSet
        objData = control.ExecuteSQL(1, "SELECT * FROM FAQ WHERE FAQID='" & component.FixWord(component.Request("FAQID", True)) & "'")
        If objData.Tables(0).Rows.Count = 0 Then
            strHTML.Send(component.Error_Show(102))
        Else
            ' The answer is inserted as stored, so markup saved from the WYSIWYG editor renders as
            ' HTML.
            strHTML.Send("<p><b>" & component.openNull(objData.Tables(0).Rows(0).Item("Question")) & "</b></p>")
            strHTML.Send("<p>" & component.openNull(objData.Tables(0).Rows(0).Item("Answer")) & "</p>")

            '------ Ratings
            If component.Rating_Check(GetModuleID, component.Request("FAQID", True)) = False And component.Setup(8, "CNRREnable") = "Yes" Then
                strHTML.Send(component.startForm("rating.aspx?DoAction=SaveRating", "frmRating"))
                strHTML.Send(component.insHidden("FAQID", component.Request("FAQID", True)))
                strHTML.Send(component.insHidden("CatID", component.Request("CatID", True)))
                strHTML.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))

                strHTML.Send("<p align=""center"">" & component.LangText("Rate this FAQ") & " ")
                strHTML.Send(component.Rating_Dropdown)
                strHTML.Send(" " & component.InsButton("Rate It", "javascript:document.frmRating.submit()"))
                strHTML.Send("</p>")
                strHTML.Send(component.endForm)
            End If
            ' The graph depends only on the two settings, so it still shows after the rating form
            ' has been suppressed.
            If component.Setup(8, "CNRREnable") = "Yes" And component.Setup(8, "RGraphEnable") = "Yes" Then
                strHTML.Send("<p align=""center"">" & component.Rating_Graph(GetModuleID, component.Request("FAQID", True)) & "</p>")
            End If
        End If
        objData.Dispose()

        Return strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Emits nothing unless FAQEnable is Enable and the query returns rows; intTop sets both the
    ''' query's row count and the number in the title.
    ''' </summary>
    Public Function PUB_FAQ_Newest(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim strHTML As New StringBlock

        Dim intCounter As Integer = 0

        If component.Setup(GetModuleID, "FAQEnable") = "Enable" Then
            Dim objData As New DataSet
            objData = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.FAQs, intTop))
            If objData.Tables(0).Rows.Count > 0 Then
                strHTML.Send(component.startTable(GetModuleID))
                strHTML.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest FAQ's", "2", "rss.aspx?DoAction=FAQ", True))

                strHTML.Send(component.startRow())
                strHTML.Send(component.drawColumn(1, , "Question", True))
                strHTML.Send(component.drawColumn(2, , "Date Posted", True))
                strHTML.Send(component.endRow)

                For Each dsRow As DataRow In objData.Tables(0).Rows
                    ' The counter starts at 1 and is passed to drawColumn as the row index.
                    intCounter = intCounter + 1
                    strHTML.Send(component.startRow())
                    strHTML.Send(component.drawColumn(1, intCounter, component.insHref("faq.aspx?DoAction=Display&FAQID=" & component.openNull(dsRow.Item("FAQID")) & "&CatID=" & component.openNull(dsRow.Item("CatID")), component.openNull(dsRow.Item("Question"))), False))
                    strHTML.Send(component.drawColumn(2, intCounter, component.Format_Date(component.openNull(dsRow.Item("DatePosted")), 1), False))
                    strHTML.Send(component.endRow)
                Next
                strHTML.Send(component.endTable)
                ' The Read More link appears only for the home-page caller.
                If fromHome = True Then
                    strHTML.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("faq.aspx", "Read More", , True) & "</div>")
                End If
            End If
            objData.Dispose()
        End If

        Return strHTML.HTMLsource
    End Function
    ''' <summary>
    ''' Uses the same enable check and query as PUB_FAQ_Newest but emits bare links with the
    ''' NewestSimple class, without a table or dates.
    ''' </summary>
    Public Function PUB_FAQ_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim strHTML As New StringBlock
        If component.Setup(GetModuleID, "FAQEnable") = "Enable" Then
            Dim objData As New DataSet
            objData = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.FAQs, intTop))
            If objData.Tables(0).Rows.Count > 0 Then
                For Each dsRow As DataRow In objData.Tables(0).Rows
                    strHTML.Send(component.insHref("faq.aspx?DoAction=Display&FAQID=" & component.openNull(dsRow.Item("FAQID")) & "&CatID=" & component.openNull(dsRow.Item("CatID")), component.openNull(dsRow.Item("Question")), , , "NewestSimple") & "<br/>")
                Next
                If fromHome = True Then
                    strHTML.Send(component.insHref("faq.aspx", "Read More", , True, "topmore"))
                End If
            End If
            objData.Dispose()
        End If

        Return strHTML.HTMLsource
    End Function
#End Region

End Class
