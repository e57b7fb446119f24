Option Strict Off

Imports System.Collections.Generic

''' <summary>
''' Builds the HTML for the auction module's admin and member pages and performs its database
''' writes. Functions collect markup in a StringBlock and return its HTMLsource. The Subs update
''' CAuction and some of them then redirect.
''' </summary>
Public Class clsCAuction
    ''' <summary>
    ''' Database gateway shared by all methods. ExecuteSQL is called with 1 where a DataSet is read
    ''' back and with 0 where the result is not used. Statements are built by joining strings, with
    ''' request values passed through FixWord before they go inside quotes.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Helper object used by every method for request values, setup lookups, language text, HTML
    ''' builders, redirects, activity logging and the current session user.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Module number 62 keys this module's setup values, category filters, custom fields, uploads,
    ''' point checks and activity entries. Other numbers (31, 60 and 992) appear only as the module
    ''' argument of specific setup lookups.
    ''' </summary>
    Const GetModuleID As Long = 62

    ''' <summary>
    ''' Admin list of auction ads. It applies the category filter, reads CAuction newest first and
    ''' renders one page of rows. Each row has a checkbox whose checked AuctionID values post back
    ''' with one of the bulk actions, such as ApproveAuction, which ADM_Auctions_Approve handles.
    ''' </summary>
    Public Function ADM_Auction_Manage() As String
        Dim objCategoryHTML As New StringBlock
        Dim intLoopCount As Integer = 0
        Dim intStart As Integer = 0
        Dim intRecPerPage As Integer = 0
        Dim intNumberOfPages As Integer = 0
        Dim intEnd As Integer = 0
        Dim intRecordCount As Integer = 0
        Dim intCurrentPage As Integer = 0
        Dim intCounter As Integer = 0
        Dim strEditHref As String = ""
        Dim strDescription As String = ""
        Dim strWhereClauseCategories As String = ""
        Dim arylstFilterValues As New ArrayList
        Dim arylstFilterNames As New ArrayList
        Dim dstDataSet As DataSet

        '******************************************
        '*        Category Filter Code            *
        '******************************************
        strWhereClauseCategories = component.Filter_Where_Clause(GetModuleID, False, "Mod.")
        ' The filter-effect markup is sent before anything else, so it appears above the list. The
        ' WHERE fragment built just before this line is only consumed by the query below.
        objCategoryHTML.Send(component.Filter_Effect(GetModuleID))

        '******************************************
        '*        Module Code                     *
        '******************************************
        dstDataSet = New DataSet
        ' Category_SQL_Manage_Select completes the FROM list with the join to Categories and adds
        ' the filter fragment. Ordering by StartDate DESC puts the most recent ads on page one.
        dstDataSet = control.ExecuteSQL(1, "SELECT Mod.* FROM CAuction AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWhereClauseCategories) & " ORDER BY Mod.StartDate DESC")

        ' With no matching ads only the message is produced: no form, filter table, list or page
        ' links are rendered.
        If dstDataSet.Tables(0).Rows.Count = 0 Then
            objCategoryHTML.Send("<p class=""errorMsg"">" & component.LangText("No auction ads have been added.") & "</p>")
        Else
            ' The form posts back to the admin page with the portal ID, so the bulk-action buttons
            ' submit every checked AuctionID box together.
            objCategoryHTML.Send(component.startForm("/cwadmin/admcauction.aspx?PortalID=" & component.intPortalID, "AuctionList", "post"))

            objCategoryHTML.Send(component.Filter_Inputs(GetModuleID))

            ' Captions and DoAction names are added in matching pairs, so entry n of
            ' arylstFilterValues labels entry n of arylstFilterNames. Add any new action to both
            ' lists at the same position.
            arylstFilterValues.Add("Delete Ads")
            arylstFilterNames.Add("DeleteAuction")
            arylstFilterValues.Add("Approve Ads")
            arylstFilterNames.Add("ApproveAuction")
            arylstFilterValues.Add("Unapprove Ads")
            arylstFilterNames.Add("UnapproveAuction")
            arylstFilterValues.Add("Copy to category")
            arylstFilterNames.Add("CopyCategory")
            arylstFilterValues.Add("Move to category")
            arylstFilterNames.Add("MoveCategory")

            objCategoryHTML.Send(component.drawFilterTable(arylstFilterValues, arylstFilterNames, "AuctionList"))

            ' Header row: column 1 holds a check-all box wired to the checkAll script, and the
            ' title bar spans the five columns that follow.
            objCategoryHTML.Send(component.startTable(GetModuleID))
            objCategoryHTML.Send(component.drawTitleBar("Manage Ads", "5"))
            objCategoryHTML.Send(component.startRow)
            objCategoryHTML.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", , " onclick=""checkAll(this.form);"""), True))
            objCategoryHTML.Send(component.drawColumn(2, 0, "Date Started", True))
            objCategoryHTML.Send(component.drawColumn(3, 0, "Title", True))
            objCategoryHTML.Send(component.drawColumn(4, 0, "Description", True))
            objCategoryHTML.Send(component.drawColumn(5, 0, "Approved", True))
            objCategoryHTML.Send(component.endRow)

            ' Val turns a missing or non-numeric Page value into 0, which the check below treats
            ' as page 1.
            intCurrentPage = Val(component.Request("Page"))
            ' intRecPerPage holds one less than the configured rows per page because it is used as
            ' an inclusive span. With RecPerAPage 10 it is 9, and rows intStart through intStart+9
            ' give ten rows.
            intRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intRecordCount = dstDataSet.Tables(0).Rows.Count                              ' TOTAL RECORDS IN TABLE
            ' Math.Max keeps the divisor at least 1 when the setting is 1 or less.
            intNumberOfPages = intRecordCount / Math.Max(intRecPerPage, 1)                ' NUMBER OF PAGES
            If (intRecordCount Mod 20) <> 0 Then intNumberOfPages = intNumberOfPages

            If intCurrentPage <= 1 Then                                                 ' CHECK TO SEE WHAT RECORDS TO DISPLAY
                intStart = 0
                intCurrentPage = 1
            Else
                ' Start index for pages after the first. With span 9 and page 3, 3*9 - 9 + 3 - 1 =
                ' 20, so page 3 starts at row 20 and ends at row 29.
                intStart = (intCurrentPage * intRecPerPage) - intRecPerPage + intCurrentPage - 1
            End If

            intEnd = intStart + intRecPerPage
            ' Clamp the end to the last row when fewer rows remain: 25 rows on page 3 give intEnd
            ' 24. When the count equals intEnd exactly the clamp is skipped, and the Exit For
            ' inside the loop stops at the index that does not exist.
            If intRecordCount < intEnd Then intEnd = intRecordCount - 1

            intCounter = 1

            For intLoopCount = intStart To intEnd
                ' Stops the loop before it reads a row index equal to the row count, which the
                ' clamp above can leave as the end value.
                If dstDataSet.Tables(0).Rows.Count = intLoopCount Then Exit For

                ' intCounter starts at 1 and is raised before use, so data rows are numbered from
                ' 2, while the header row was drawn with 0.
                intCounter = intCounter + 1
                ' The edit link keeps the current filter query string and the portal, so the edit
                ' page receives the same filter state.
                strEditHref = "/cwadmin/admcauction.aspx?DoAction=ModifyAd&AuctionID=" & component.openNull(dstDataSet.Tables(0).Rows(intLoopCount).Item("AuctionID")) & "&CatID=" & component.openNull(dstDataSet.Tables(0).Rows(intLoopCount).Item("CatID")) & component.Filter_QueryString(GetModuleID) & "&PortalID=" & component.intPortalID

                ' HTML is stripped before the length test, so tags never count toward the limit. A
                ' 300-character plain description becomes its first 255 characters plus ' ...'.
                strDescription = component.RemoveHTML(component.openNull(dstDataSet.Tables(0).Rows(intLoopCount).Item("Description")))
                If Len(strDescription) > 255 Then strDescription = Left(strDescription, 255) & " ..."

                objCategoryHTML.Send(component.startRow(intCounter))
                objCategoryHTML.Send(component.drawColumn(1, intCounter, component.insCheckbox("AuctionID", component.openNull(dstDataSet.Tables(0).Rows(intLoopCount).Item("AuctionID")))))
                objCategoryHTML.Send(component.drawColumn(2, intCounter, component.openNull(dstDataSet.Tables(0).Rows(intLoopCount).Item("StartDate")), , , , strEditHref))
                objCategoryHTML.Send(component.drawColumn(3, intCounter, component.openNull(dstDataSet.Tables(0).Rows(intLoopCount).Item("Title")), , , , strEditHref))
                objCategoryHTML.Send(component.drawColumn(4, intCounter, strDescription, , , , strEditHref))
                ' openBoolean reads the Approved column, and the result is shown as localized Yes
                ' or No; the cell links to the edit page like the others.
                objCategoryHTML.Send(component.drawColumn(5, intCounter, IIf(component.openBoolean(dstDataSet.Tables(0).Rows(intLoopCount).Item("Approved")), component.LangText("Yes"), component.LangText("No")), , , , strEditHref))
                objCategoryHTML.Send(component.endRow)
            Next

            objCategoryHTML.Send(component.endTable)
            objCategoryHTML.Send(component.endForm)
            ' Page links repeat DoAction=DisplayAuction with the encoded CatID, the filter values
            ' and the portal. PageList receives the same span value used above, so its page
            ' boundaries match the rows drawn here.
            objCategoryHTML.Send(component.PageList(intRecordCount, intRecPerPage, intCurrentPage, "/cwadmin/admcauction.aspx?DoAction=DisplayAuction&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & component.Filter_QueryString(GetModuleID, False) & "&PortalID=" & component.intPortalID & "&"))
        End If

        ' Disposal runs on both branches, because the DataSet was filled before the empty check.
        dstDataSet.Dispose()

        ADM_Auction_Manage = objCategoryHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Sets the Approved flag on each selected ad. A DoAction of ApproveAuction writes '1'; any
    ''' other action routed here writes '0'.
    ''' </summary>
    Public Sub ADM_Auctions_Approve()
        Dim aryAuctionIDs As String() = Nothing
        ' Checked boxes named AuctionID arrive as one comma-separated value. For example, '4,9,12'
        ' splits into three IDs, and each gets its own UPDATE statement.
        aryAuctionIDs = Split(component.Request("AuctionID"), ",")

        For intCounter = 0 To UBound(aryAuctionIDs)
            If component.Request("DoAction") = "ApproveAuction" Then
                control.ExecuteSQL(0, "UPDATE CAuction SET Approved='1' WHERE AuctionID='" & component.FixWord(aryAuctionIDs(intCounter)) & "'")
            Else
                control.ExecuteSQL(0, "UPDATE CAuction SET Approved='0' WHERE AuctionID='" & component.FixWord(aryAuctionIDs(intCounter)) & "'")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores the posted file name as the ad's logo. It then sends the admin back to the edit page
    ''' of the same ad, category and portal.
    ''' </summary>
    Public Sub ADM_Auctions_Upload_Image()

        control.ExecuteSQL(0, "UPDATE CAuction SET AuctionLogo='" & component.FixWord(component.Request("FileName")) & "' WHERE AuctionID='" & component.FixWord(component.Request("AuctionID")) & "'")
        component.Redirect("/cwadmin/admcauction.aspx?DoAction=ModifyAd&AuctionID=" & clsEncoding.UrlEncode(component.Request("AuctionID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&PortalID=" & component.intPortalID)
    End Sub


    ''' <summary>
    ''' Member landing page: the category layout for this module, followed by the newest-ads block
    ''' when the CAuctionNewest setting is exactly 'Yes'.
    ''' </summary>
    Public Function USR_Auctions_Main() As String
        Dim objCategoryHTML As New StringBlock

        objCategoryHTML.Send(component.Category_Layout_Load(GetModuleID, "cauction.aspx"))

        If component.Setup(GetModuleID, "CAuctionNewest") = "Yes" Then
            objCategoryHTML.Send(PUB_Auctions_Newest())
        End If


        USR_Auctions_Main = objCategoryHTML.HTMLsource
    End Function


    ''' <summary>
    ''' Renders the post or edit form for one ad, used by both the admin page and members. fromAdmin
    ''' chooses the ownership filter, the form target and whether portal and filter inputs appear.
    ''' The form posts DoAction=SaveAd, which PUB_Auctions_Save reads through the hidden fields
    ''' added below.
    ''' </summary>
    Public Function PUB_Auctions_Modify(ByVal fromAdmin As Boolean) As String
        Dim objAuctionHTML As New StringBlock
        Dim strCategory As String = ""
        Dim iIdentity As String = ""
        Dim sNewRecord As String = ""
        Dim lAuctionAllowFiles As Long = 0
        Dim strIconFiles As String = ""
        Dim strAuctionID As String = ""
        Dim strCatID As String = ""
        Dim strAuctionTitle As String = ""
        Dim strAuctionStartingBid As String = ""
        Dim strAuctionReserveBid As String = ""
        Dim strAuctionDescription As String = ""
        Dim strAuctionBidIncrease As String = ""
        Dim strPortalID As String = ""
        Dim strAuctionUserID As String = ""
        Dim dstDataSet As DataSet
        Dim strTemp As String = ""

        ' Members may load only their own ads. With this condition another user's AuctionID
        ' returns no row and falls into the new-ad branch.
        If Not fromAdmin Then strTemp = " AND AA.UserID='" & component.FixWord(component.Session_User_ID) & "'"

        dstDataSet = New DataSet
        ' Upload_SQL_Select_Count adds a counted column next to AA.*, which the edit branch reads
        ' back as FileCount.
        dstDataSet = control.ExecuteSQL(1, "SELECT AA.*," & component.Upload_SQL_Select_Count("AA.AuctionID", GetModuleID) & " FROM CAuction AS AA WHERE AA.AuctionID='" & component.FixWord(component.Request("AuctionID")) & "'" & strTemp)

        ' No row means a new ad. The ID from GetIdentity goes into the hidden AuctionID field and
        ' is passed to the custom-field and upload helpers, so all of them share it before the
        ' first save. NewRec 'Y' marks the post as an add.
        If dstDataSet.Tables(0).Rows.Count = 0 Then
            ' The point check applies only to members posting a new ad; admins and edits skip it.
            If Not fromAdmin Then component.Points_Check_Redirect(GetModuleID, "PostAddAction")

            strCategory = "Post an Ad"
            iIdentity = GetIdentity()
            sNewRecord = "Y"
            strCatID = component.Request("CatID")
            ' Bid increase defaults to 1 for a new ad; the title, prices and description start
            ' empty.
            strAuctionBidIncrease = "1"
            strAuctionUserID = component.Session_User_ID
            strPortalID = component.intPortalID
        Else
            strCategory = "Edit Ad"
            ' Editing keeps the requested ID, and NewRec stays empty, so the save step treats the
            ' post as an edit.
            iIdentity = component.Request("AuctionID")
            strCatID = component.openNull(dstDataSet.Tables(0).Rows(0).Item("CatID"))
            strPortalID = component.openNull(dstDataSet.Tables(0).Rows(0).Item("PortalID"))
            strAuctionTitle = component.openNull(dstDataSet.Tables(0).Rows(0).Item("Title"))
            strAuctionStartingBid = component.openNull(dstDataSet.Tables(0).Rows(0).Item("StartBid"))
            strAuctionReserveBid = component.openNull(dstDataSet.Tables(0).Rows(0).Item("ReserveBid"))
            strAuctionDescription = component.openNull(dstDataSet.Tables(0).Rows(0).Item("Description"))
            strAuctionBidIncrease = component.openNull(dstDataSet.Tables(0).Rows(0).Item("BidIncrease"))
            strAuctionUserID = component.openNull(dstDataSet.Tables(0).Rows(0).Item("UserID"))
            ' FileCount comes from the counted column added to the query and is handed to the
            ' upload selector below.
            lAuctionAllowFiles = CInt(component.openNull(dstDataSet.Tables(0).Rows(0).Item("FileCount")))
        End If
        dstDataSet.Dispose()

        ' Client-side checks are emitted as a START entry, one entry per field with its type, the
        ' module's custom-field checks, and an END entry. The form buttons call the Verify()
        ' script built from them.
        objAuctionHTML.Send(component.Verify_Form("frmAuction", "CatID", "Category", "String", "START"))
        objAuctionHTML.Send(component.Verify_Form("frmAuction", "Title", "Title", "String"))
        objAuctionHTML.Send(component.Verify_Form("frmAuction", "AuctionDescription", "Description", "WYSIWYG"))
        objAuctionHTML.Send(component.Verify_Form("frmAuction", "StartingBid", "Starting Price", "Integer"))
        objAuctionHTML.Send(component.Verify_Form("frmAuction", "ReserveBid", "Reserve Price", "Integer"))
        objAuctionHTML.Send(component.Verify_Form("frmAuction", "BidIncrease", "Bid Increase", "Integer"))
        objAuctionHTML.Send(component.Verify_Form_Custom("frmAuction", GetModuleID))
        objAuctionHTML.Send(component.Verify_Form("frmAuction", "", "", "", "END"))

        If fromAdmin Then
            ' Admins post to the admin page; members post to the public auction page. Both use
            ' DoAction=SaveAd.
            objAuctionHTML.Send(component.startFieldset("/cwadmin/admcauction.aspx?DoAction=SaveAd", strCategory, "Auction", True))
        Else
            objAuctionHTML.Send(component.startFieldset("cauction.aspx?DoAction=SaveAd", strCategory, "Auction", True))
        End If

        ' These hidden fields carry what PUB_Auctions_Save reads back: CatID, AuctionID, NewRec
        ' and UserID.
        objAuctionHTML.Send(component.insHidden("CatID", strCatID))
        objAuctionHTML.Send(component.insHidden("AuctionID", iIdentity))
        objAuctionHTML.Send(component.insHidden("NewRec", sNewRecord))
        objAuctionHTML.Send(component.insHidden("UserID", strAuctionUserID))
        ' ------------------Put a dropdown list here---------------------------
        objAuctionHTML.Send(component.Category_Select_Dropdown(GetModuleID, strCatID, "frmAuction", "CatID"))

        ' A portal selector is offered only to admins, and only when setup module 60 has
        ' PortalsEnable set to 'Enable'. Otherwise the existing or current portal is kept in a
        ' hidden field.
        If component.Setup(60, "PortalsEnable") = "Enable" And fromAdmin Then
            objAuctionHTML.Send(component.makeLabel("List Under Portal", False))
            objAuctionHTML.Send(component.insPortalSelect(strPortalID) & "<br/>")
        Else
            objAuctionHTML.Send(component.insHidden("PortalID", strPortalID))
        End If

        If fromAdmin Then
            ' Admin forms carry the list's filter inputs, so the filter state travels with the
            ' post.
            objAuctionHTML.Send(component.Filter_Inputs(GetModuleID))
        End If

        objAuctionHTML.Send(component.makeLabel("Title"))
        objAuctionHTML.Send(component.insTextbox("Title", "250", "100", strAuctionTitle) & "<br/>")
        ' Custom-field inputs are keyed by module, record ID and owner. The same iIdentity that
        ' goes into the hidden AuctionID field is used here, so answers line up with the saved
        ' record.
        objAuctionHTML.Send(component.Custom_Fields_User_List("frmAuction", GetModuleID, iIdentity, strAuctionUserID, "", "1m"))
        objAuctionHTML.Send(component.makeLabel("Starting Price"))
        objAuctionHTML.Send(component.insTextbox("StartingBid", "100", "10", strAuctionStartingBid) & "<br/>")
        objAuctionHTML.Send(component.makeLabel("Reserve Price"))
        objAuctionHTML.Send(component.insTextbox("ReserveBid", "100", "10", strAuctionReserveBid) & "<br/>")
        objAuctionHTML.Send(component.makeLabel("Increase Bids"))
        objAuctionHTML.Send(component.insTextbox("BidIncrease", "100", "10", strAuctionBidIncrease) & "<br/>")

        ' The upload selector gets the file count read above (0 for a new ad) and the record ID.
        objAuctionHTML.Send(component.Upload_Select_Files(lAuctionAllowFiles, GetModuleID, iIdentity))

        ' The description uses the WYSIWYG editor under the field name AuctionDescription, which
        ' is the name the save step reads.
        objAuctionHTML.Send(component.insWYSIWYG("AuctionDescription", "540", "300", "Auction", strAuctionDescription) & "<br/>")
        objAuctionHTML.Send(component.FieldsetButtons("javascript:Verify()"))
        objAuctionHTML.Send(component.endFieldset())

        PUB_Auctions_Modify = objAuctionHTML.HTMLsource
    End Function


    ''' <summary>
    ''' Public category view. It lists approved, current ads in the requested category as a grid of
    ''' CAuctionNumItems cells per row and CAuctionNumRows rows per page.
    ''' </summary>
    Public Function USR_Auctions_Category() As String
        Dim numBuyNowPrice As Double = 0
        Dim numItems As Long = 0
        Dim numRows As Long = 0
        Dim intCounter As Integer = 0
        Dim intNumberOfPages As Integer = 0
        Dim intStart As Integer = 0
        Dim intCurrentPage As Integer = 0
        Dim intRecPerPage As Integer = 0
        Dim intRecordCount As Integer = 0
        Dim intEnd As Integer = 0
        Dim intLoopCount As Integer = 0
        Dim objCategoryHTML As New StringBlock
        Dim dstDataSet As DataSet
        Dim strHREF As String = ""
        Dim strDescription As String = ""

        numItems = Val(component.Setup(GetModuleID, "CAuctionNumItems"))
        numRows = Val(component.Setup(GetModuleID, "CAuctionNumRows"))

        intLoopCount = 0

        ' Unset or non-positive settings fall back to 5 items across and 2 rows, which gives 10
        ' ads a page.
        If numItems < 1 Then numItems = 5
        If numRows < 1 Then numRows = 2

        objCategoryHTML.Send(component.Category_Layout_Load(GetModuleID, "cauction.aspx"))

        dstDataSet = New DataSet
        ' The query joins Members for the seller name and keeps only ads with Approved '1' and
        ' OldAd '0'. The OR accepts the category either when it is shared, or when it is not
        ' shared and the ad belongs to the current portal.
        dstDataSet = control.ExecuteSQL(1, "SELECT AA.AuctionID,AA.Title,AA.Description,AA.CatID,AA.CurrentBid,M.Username FROM CAuction AS AA, Categories AS CAT, Members AS M WHERE AA.UserID=M.UserID AND AA.CatID=CAT.CatID AND AA.Approved='1' AND AA.OldAd='0' AND (CAT.CatID='" & component.FixWord(component.Request("CatID")) & "' AND CAT.Sharing='1' OR CAT.CatID='" & component.FixWord(component.Request("CatID")) & "' AND CAT.Sharing='0' AND AA.PortalID='" & component.intPortalID & "') ORDER BY AA.StartDate DESC")

        intCurrentPage = Val(component.Request("Page"))
        ' The span is one less than the page size, as in the admin list: 5 items by 2 rows gives
        ' 9, so each page covers ten indexes.
        intRecPerPage = (numRows * numItems) - 1
        intRecordCount = dstDataSet.Tables(0).Rows.Count                                ' TOTAL RECORDS IN TABLE
        intNumberOfPages = intRecordCount / intRecPerPage                               ' NUMBER OF PAGES
        If (intRecordCount Mod 20) <> 0 Then intNumberOfPages = intNumberOfPages

        ' Page 1, or a missing or invalid Page value, starts at row 0. Later pages use the same
        ' start formula as the admin list.
        If intCurrentPage <= 1 Then                                                 ' CHECK TO SEE WHAT RECORDS TO DISPLAY
            intStart = 0
            intCurrentPage = 1
        Else
            intStart = (intCurrentPage * intRecPerPage) - intRecPerPage + intCurrentPage - 1
        End If

        intEnd = intStart + intRecPerPage
        ' Clamps the end to the last row; the Exit For in the loop handles the case where the
        ' count equals the end.
        If intRecordCount < intEnd Then intEnd = intRecordCount - 1

        ' The table is built only when rows exist, but the page list further down is sent in
        ' either case.
        If dstDataSet.Tables(0).Rows.Count > 0 Then
            objCategoryHTML.Send("<table width=""100%"" class=""CAuctionTable"" border=""0"">")
            objCategoryHTML.Send("<tr class=""TableTitle"">")
            objCategoryHTML.Send("<td>" & component.LangText("Items") & "</td>")
            objCategoryHTML.Send("</tr>")

            For intLoopCount = intStart To intEnd
                If dstDataSet.Tables(0).Rows.Count = intLoopCount Then Exit For

                ' intCounter counts cells in the current table row, and a new <tr> opens at the
                ' first cell.
                intCounter = intCounter + 1
                If intCounter = 1 Then objCategoryHTML.Send("<tr>")

                numBuyNowPrice = numBuyNowPrice + 1
                ' Each item links to the detail page with its AuctionID and CatID.
                strHREF = "cauction.aspx?DoAction=Display&AuctionID=" & component.openNull(dstDataSet.Tables(0).Rows(intLoopCount).Item("AuctionID")) & "&CatID=" & component.openNull(dstDataSet.Tables(0).Rows(intLoopCount).Item("CatID"))

                objCategoryHTML.Send("<table class=""CAuctionItem"" border=""0"">")
                objCategoryHTML.Send("<tr>")
                objCategoryHTML.Send("<td>")
                objCategoryHTML.Send(component.insHref(strHREF, component.openNull(dstDataSet.Tables(0).Rows(intLoopCount).Item("Title")), "", False, "CAuctionTitle") & "<br/>")
                objCategoryHTML.Send("</td>")
                objCategoryHTML.Send("</tr>")
                objCategoryHTML.Send("</table>")

                ' After numItems cells the row is closed and the counter reset. With 5 items per
                ' row, cells 5 and 10 close their rows.
                If numItems = intCounter Then
                    objCategoryHTML.Send("</tr>")
                    intCounter = 0
                End If
            Next

            objCategoryHTML.Send("</table>")
        End If

        dstDataSet.Dispose()

        ' Page links keep the encoded CatID and use the same span, so page boundaries match the
        ' grid.
        objCategoryHTML.Send(component.PageList(intRecordCount, intRecPerPage, intCurrentPage, "cauction.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&"))

        USR_Auctions_Category = objCategoryHTML.HTMLsource
    End Function


    ''' <summary>
    ''' Search page: draws the keyword form unless TopMenu is 'False', then appends the results from
    ''' PUB_Auctions_Search with this page as the link base.
    ''' </summary>
    Public Function USR_Auctions_Search() As String
        Dim objCategoryHTML As New StringBlock
        Dim strTitle As String
        Dim strTextBox As String
        Dim strTextBoxSize As String
        Dim strTextBoxValue As String
        Dim strName As String
        Dim aryValues As String()
        Dim strButtonLink As String

        If component.Request("TopMenu") <> "False" Then
            objCategoryHTML.Send(component.startForm("cauction.aspx?DoAction=Search", "SearchForm", "post"))

            ' The Keywords box is refilled from the request, so the last search stays visible
            ' above its results.
            objCategoryHTML.Send("<p align=""center"">" & component.LangText("Search") & " " & component.insTextbox("Keywords", "150", "200", component.Request("Keywords"), "Textbox", "", "", "", "", "") & " ")

            strButtonLink = component.InsButton("Go", "javascript:document.SearchForm.submit()", , , , , "") & "</p>"
            objCategoryHTML.Send(strButtonLink)

            ' Custom-field search inputs sit inside the same form, so they submit together with
            ' the keywords.
            objCategoryHTML.Send(component.Custom_Fields_Search_Form(GetModuleID))
            objCategoryHTML.Send(component.endForm)
        End If

        objCategoryHTML.Send(PUB_Auctions_Search("cauction.aspx?DoAction=Search&"))

        USR_Auctions_Search = objCategoryHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Detail page for one current ad. It counts the visit, logs activity, and shows price, bidder,
    ''' seller contact, rating, location and dates. It then shows the description with a bid form
    ''' that posts to DoAction=PlaceBid.
    ''' </summary>
    Public Function USR_Auctions_Display() As String
        Dim strBiddingPrice As String = ""
        Dim strCustomSplit As String = ""
        Dim numCurrentBid As Double = 0
        Dim numUserFeedbackCount As Long = 0
        Dim strItemRating As String = ""
        Dim objAuctionHTML As New StringBlock
        Dim dstDataSet As DataSet
        Dim dstDataSetBids As DataSet
        Dim strAuctionUserID As String = ""
        Dim strUserCity As String = ""
        Dim strUserRating As Double = 0
        Dim strActivity As String = ""
        Dim drdRow As DataRow

        dstDataSet = New DataSet
        ' Scripts store pipe-delimited ID lists, so LIKE '%|3|%' matches a PortalIDs value such as
        ' '|1|3|7|' but not '|13|'. This lookup finds a MODPRICE script for this portal, module
        ' and category.
        dstDataSet = control.ExecuteSQL(1, "SELECT * FROM Scripts WHERE PortalIDs LIKE '%|" & component.intPortalID & "|%' AND ModuleIDs LIKE '%|" & GetModuleID & "|%' AND CatIDs LIKE '%|" & component.FixWord(component.Request("CatID")) & "|%' AND ScriptType='MODPRICE'")

        If dstDataSet.Tables(0).Rows.Count > 0 Then
            ' Only the first matching script is read; a non-empty PRICE element in it sets
            ' strBiddingPrice to 'Yes'.
            If component.ParseXML("PRICE", component.openNull(dstDataSet.Tables(0).Rows(0).Item("ScriptText"))) <> "" Then
                strBiddingPrice = "Yes"
            End If
        End If
        dstDataSet.Dispose()

        dstDataSet = control.ExecuteSQL(1, "SELECT * FROM Scripts WHERE PortalIDs LIKE '%|" & component.intPortalID & "|%' AND ModuleIDs LIKE '%|" & GetModuleID & "|%' AND ScriptType='CUSTOMCLASS'")

        If dstDataSet.Tables(0).Rows.Count > 0 Then
            ' For CUSTOMCLASS scripts the element name is PRICE followed by the CatID, e.g.
            ' PRICE12. Any value other than 'No', including an empty one, sets strCustomSplit to
            ' 'Yes'.
            If component.ParseXML("PRICE" & component.Request("CatID"), component.openNull(dstDataSet.Tables(0).Rows(0).Item("ScriptText"))) <> "No" Then strCustomSplit = "Yes"
        End If
        dstDataSet.Dispose()
        ' Seller and high-bidder names come from correlated subqueries, so BidUsername is empty
        ' when no bidder is set. Ads whose OldAd is not '0' return no row and show error 102.
        dstDataSet = control.ExecuteSQL(1, "SELECT AA.*,(SELECT Username FROM Members WHERE UserID=AA.UserID) AS Username,(SELECT Username FROM Members WHERE UserID=AA.BidUserID) AS BidUsername FROM CAuction AS AA WHERE AA.OldAd='0' AND AA.AuctionID='" & component.FixWord(component.Request("AuctionID")) & "'")

        If dstDataSet.Tables(0).Rows.Count = 0 Then
            objAuctionHTML.Send(component.Error_Show(102))
        Else
            ' A request with Posted 'Y' skips the view point check.
            If component.Request("Posted") <> "Y" Then component.Points_Check_Redirect(GetModuleID, "PostViewAuction")

            ' Visits is raised after the row was read, so the count shown further down is the
            ' value from before this view.
            control.ExecuteSQL(0, "UPDATE CAuction SET Visits=Visits+1 WHERE AuctionID='" & component.FixWord(component.Request("AuctionID")) & "'")

            strActivity = component.LangText("[[Username]] has viewed an auction") & vbCrLf
            ' Text between ~~ marks is embedded in the language string; here it carries the ad
            ' title.
            strActivity = strActivity & component.LangText("Auction title: ~~" & component.openNull(dstDataSet.Tables(0).Rows(0).Item("Title")) & "~~") & vbCrLf

            component.Activity_Write("VIEWAUCTION", strActivity, GetModuleID, component.Request("AuctionID"))

            ' The seller ID is reused for custom fields, the feedback lookup and the member lookup
            ' below.
            strAuctionUserID = component.openNull(dstDataSet.Tables(0).Rows(0).Item("UserID"))

            objAuctionHTML.Send(component.drawHeading(component.openNull(dstDataSet.Tables(0).Rows(0).Item("Title")), False))
            objAuctionHTML.Send("<p align=""center""><b>" & component.LangText("Item #") & " " & component.openNull(dstDataSet.Tables(0).Rows(0).Item("AuctionID")) & "</b></p>")
            objAuctionHTML.Send("<br/>")
            objAuctionHTML.Send("<table width=""100%"">")
            objAuctionHTML.Send("<tr>")
            objAuctionHTML.Send("<td valign=""top"">")
            objAuctionHTML.Send("<table width=""100%"">")
            objAuctionHTML.Send("<tr>")
            objAuctionHTML.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Contact Seller") & "</b></td>")
            objAuctionHTML.Send("<td>" & component.insHref("messenger.aspx?DoAction=Compose&ToUsername=" & component.openNull(dstDataSet.Tables(0).Rows(0).Item("Username")), component.openNull(dstDataSet.Tables(0).Rows(0).Item("Username")), "", False) & "</td>")
            objAuctionHTML.Send("</tr>")

            ' Once EndDate has passed, the bid figures are shown as final, and an empty high
            ' bidder reads as 'Item not sold'. Before that, the running bid is shown and the
            ' bidder cell is left blank when there is no bid.
            If CDate(component.openNull(dstDataSet.Tables(0).Rows(0).Item("EndDate"))) < Now() Then
                objAuctionHTML.Send("<tr>")
                objAuctionHTML.Send("<td colspan=""2"" valign=""top""><b>" & component.LangText("This auction has ended.") & "</b></td>")
                objAuctionHTML.Send("</tr><tr>")
                objAuctionHTML.Send("<td width=""120"" valign=""top""><b>" & component.LangText("High Bid") & "</b></td>")
                objAuctionHTML.Send("<td>" & component.Format_Currency(component.openNull(dstDataSet.Tables(0).Rows(0).Item("CurrentBid"))) & "</td>")
                objAuctionHTML.Send("</tr><tr>")
                objAuctionHTML.Send("<td width=""120"" valign=""top""><b>" & component.LangText("High Bidder") & "</b></td>")

                If component.openNull(dstDataSet.Tables(0).Rows(0).Item("BidUsername")) <> "" Then
                    objAuctionHTML.Send("<td>" & component.openNull(dstDataSet.Tables(0).Rows(0).Item("BidUsername")) & "</td>")
                Else
                    objAuctionHTML.Send("<td><b>" & component.LangText("Item not sold.") & "</b></td>")
                End If

                objAuctionHTML.Send("</tr>")
            Else
                objAuctionHTML.Send("<tr>")
                objAuctionHTML.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Current Bid") & "</b></td>")
                objAuctionHTML.Send("<td>" & component.Format_Currency(component.openNull(dstDataSet.Tables(0).Rows(0).Item("CurrentBid"))) & "</td>")
                objAuctionHTML.Send("</tr><tr>")
                objAuctionHTML.Send("<td width=""120"" valign=""top""><b>" & component.LangText("High Bidder") & "</b></td>")

                If component.openNull(dstDataSet.Tables(0).Rows(0).Item("BidUsername")) <> "" Then
                    objAuctionHTML.Send("<td>" & component.openNull(dstDataSet.Tables(0).Rows(0).Item("BidUsername")) & "</td>")
                Else
                    objAuctionHTML.Send("<td></td>")
                End If

                objAuctionHTML.Send("</tr>")
            End If

            ' Quantity appears only when more than one row matched the AuctionID, and it shows
            ' that row count.
            If dstDataSet.Tables(0).Rows.Count > 1 Then
                objAuctionHTML.Send("<tr>")
                objAuctionHTML.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Quantity") & "</b></td>")
                objAuctionHTML.Send("<td>" & dstDataSet.Tables(0).Rows.Count & "</td>")
                objAuctionHTML.Send("</tr>")
            End If

            objAuctionHTML.Send("<tr><td valign=""top"" colspan=""2"">")
            objAuctionHTML.Send(component.Custom_Fields_Display(strAuctionUserID, component.Request("AuctionID"), GetModuleID))
            objAuctionHTML.Send("</td></tr>")
            objAuctionHTML.Send("<tr>")

            dstDataSetBids = New DataSet
            ' The seller rating is the average of all AuctionFeedback rows addressed to the
            ' seller.
            dstDataSetBids = control.ExecuteSQL(1, "SELECT * FROM AuctionFeedback WHERE ToUserID='" & component.FixWord(strAuctionUserID) & "'")

            If dstDataSetBids.Tables(0).Rows.Count > 0 Then
                For Each drdRow In dstDataSetBids.Tables(0).Rows
                    ' Running sum of ratings, where Val treats an empty or non-numeric rating as
                    ' 0. For example, ratings 4, 5 and 3 add up to 12 over 3 rows.
                    strUserRating = Val(component.openNull(drdRow.Item("Rating"))) + (strUserRating * 1)
                    numUserFeedbackCount = numUserFeedbackCount + 1
                Next
            End If
            dstDataSetBids.Dispose()

            ' With no feedback rows the average is not computed, so the division below never runs
            ' with a zero count.
            If numUserFeedbackCount = 0 Then
                objAuctionHTML.Send("<td colspan=""2"" valign=""top""><b>" & component.LangText("This user has not been rated yet.") & "</b></td>")
            Else
                ' 12 / 3 gives 4. FormatNumber with -1 uses the regional default number of
                ' decimals.
                strItemRating = FormatNumber((strUserRating / numUserFeedbackCount), -1)

                ' The rating text links to the feedback page and carries the encoded CatID and
                ' BackPage for navigation back.
                objAuctionHTML.Send("<td colspan=""2"" valign=""top"">" & component.insHref("cauction.aspx?DoAction=Feedback&UserID=" & clsEncoding.UrlEncode(strAuctionUserID) & "&AuctionID=" & component.openNull(dstDataSet.Tables(0).Rows(0).Item("AuctionID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&BackPage=" & clsEncoding.UrlEncode(component.Request("BackPage")), "Seller rating is a ~~" & strItemRating & "~~", "", True) & "</td>")
            End If

            objAuctionHTML.Send("</tr></table></td>")
            objAuctionHTML.Send("<td valign=""top"">")
            objAuctionHTML.Send("<table width=""100%"">")
            dstDataSetBids = control.ExecuteSQL(1, "SELECT * FROM Members WHERE UserID='" & component.FixWord(strAuctionUserID) & "'")

            If dstDataSetBids.Tables(0).Rows.Count > 0 Then
                ' Location joins City and State with a comma when both exist, e.g. 'Springfield,
                ' IL'. When only one is present it is shown alone. It is blank when both are empty
                ' or the member row is missing.
                If component.openNull(dstDataSetBids.Tables(0).Rows(0).Item("City")) <> "" And component.openNull(dstDataSetBids.Tables(0).Rows(0).Item("State")) <> "" Then
                    strUserCity = component.openNull(dstDataSetBids.Tables(0).Rows(0).Item("City")) & ", " & component.openNull(dstDataSetBids.Tables(0).Rows(0).Item("State"))
                ElseIf component.openNull(dstDataSetBids.Tables(0).Rows(0).Item("City")) <> "" And component.openNull(dstDataSetBids.Tables(0).Rows(0).Item("State")) = "" Then
                    strUserCity = component.openNull(dstDataSetBids.Tables(0).Rows(0).Item("City"))
                ElseIf component.openNull(dstDataSetBids.Tables(0).Rows(0).Item("City")) = "" And component.openNull(dstDataSetBids.Tables(0).Rows(0).Item("State")) <> "" Then
                    strUserCity = component.openNull(dstDataSetBids.Tables(0).Rows(0).Item("State"))
                Else
                    strUserCity = ""
                End If
            Else
                strUserCity = ""
            End If

            dstDataSetBids.Dispose()
            objAuctionHTML.Send("<tr>")
            objAuctionHTML.Send("<td width=""70"" valign=""top""><b>" & component.LangText("Location") & "</b></td>")
            objAuctionHTML.Send("<td>" & strUserCity & "</td>")
            objAuctionHTML.Send("</tr><tr>")
            objAuctionHTML.Send("<td width=""70"" valign=""top""><b>" & component.LangText("Started") & "</b></td>")
            objAuctionHTML.Send("<td>" & component.openNull(dstDataSet.Tables(0).Rows(0).Item("StartDate")) & "</td>")
            objAuctionHTML.Send("</tr><tr>")
            objAuctionHTML.Send("<td width=""70"" valign=""top""><b>" & component.LangText("Ends") & "</b></td>")
            objAuctionHTML.Send("<td>" & component.openNull(dstDataSet.Tables(0).Rows(0).Item("EndDate")) & "</td>")
            objAuctionHTML.Send("</tr>")
            objAuctionHTML.Send("</table></td>")
            objAuctionHTML.Send("</tr><tr>")
            objAuctionHTML.Send("<td align=""center"" colspan=""2""><br/>" & component.LangText("This ad has been viewed ~~" & component.openNull(dstDataSet.Tables(0).Rows(0).Item("Visits")) & "~~ times") & "</td>")
            objAuctionHTML.Send("</tr></table><br/>")

            objAuctionHTML.Send(component.drawHeading("Description", True))
            objAuctionHTML.Send("<br/>")
            objAuctionHTML.Send("<table width=""100%"">")
            objAuctionHTML.Send("<tr>")
            objAuctionHTML.Send("<td valign=""top"">" & component.openNull(dstDataSet.Tables(0).Rows(0).Item("Description")) & "</td>")
            objAuctionHTML.Send("<td>")
            objAuctionHTML.Send("<table width=""95%"">")
            ' The bid form posts AuctionID, CatID, ListUnder and the MaxBid box to
            ' USR_Auctions_Place_Bid.
            objAuctionHTML.Send(component.startForm("cauction.aspx?DoAction=PlaceBid", "BidForm", "post"))
            objAuctionHTML.Send(component.insHidden("AuctionID", component.openNull(dstDataSet.Tables(0).Rows(0).Item("AuctionID"))))
            objAuctionHTML.Send(component.insHidden("CatID", component.Request("CatID")))
            objAuctionHTML.Send(component.insHidden("ListUnder", component.Request("ListUnder")))
            objAuctionHTML.Send("<tr>")

            ' The suggested maximum is the current bid plus one increase: CurrentBid 50 and
            ' BidIncrease 5 prefill 55. The * 1 keeps the addition numeric.
            numCurrentBid = Val(component.openNull(dstDataSet.Tables(0).Rows(0).Item("CurrentBid"))) + (Val(component.openNull(dstDataSet.Tables(0).Rows(0).Item("BidIncrease"))) * 1)

            objAuctionHTML.Send("<td valign=""top""><b>" & component.LangText("Current Bid") & "</b> " & component.Format_Currency(component.openNull(dstDataSet.Tables(0).Rows(0).Item("CurrentBid"))) & "<br/>")
            objAuctionHTML.Send("<b>" & component.LangText("Bid Increase") & "</b> " & component.Format_Currency(component.openNull(dstDataSet.Tables(0).Rows(0).Item("BidIncrease"))) & "<br/>")
            objAuctionHTML.Send("<b>" & component.LangText("Max Bid") & "</b> " & component.insTextbox("MaxBid", "100", "20", CStr(numCurrentBid)) & "<br/>")
            objAuctionHTML.Send(component.InsButton("Bid Now", "javascript:document.BidForm.submit()") & "</td>")

            objAuctionHTML.Send("</tr>")
            objAuctionHTML.Send("</table></td>")
            objAuctionHTML.Send("</tr></table><br/>")
            objAuctionHTML.Send(component.endForm)
            ' Uploaded images for this ad are appended under the form.
            objAuctionHTML.Send(component.Upload_Image_Display(component.openNull(dstDataSet.Tables(0).Rows(0).Item("AuctionID")), GetModuleID))
        End If

        dstDataSet.Dispose()
        USR_Auctions_Display = objAuctionHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Saves the ad posted from PUB_Auctions_Modify, then redirects to the admin list or back to
    ''' the member's category.
    ''' </summary>
    Public Sub PUB_Auctions_Save(ByVal fromAdmin As Boolean)
        Dim strActivity As String = ""
        Dim strFieldValues As String = ""
        Dim lApproved As Long = 0
        Dim strRecordID As String = ""
        Dim dstDataSet As DataSet
        Dim strManageKeysCategory As String = ""
        Dim strFields As String
        Dim strValues As String = ""

        dstDataSet = New DataSet
        ' The category's ManageKeys decide below whether the saved ad is approved. An unknown
        ' CatID leaves them empty.
        dstDataSet = control.ExecuteSQL(1, "SELECT CatID,ListUnder,WriteKeys,WriteHide,ManageKeys FROM Categories WHERE CatID='" & component.FixWord(component.Request("CatID")) & "'")
        If dstDataSet.Tables(0).Rows.Count > 0 Then strManageKeysCategory = component.openNull(dstDataSet.Tables(0).Rows(0).Item("ManageKeys"))
        dstDataSet.Dispose()

        ' For members, when the helper reports that the AuctionID belongs to another user, the Sub
        ' returns without saving or redirecting.
        If Not fromAdmin AndAlso component.Record_Owned_By_Other("CAuction", "AuctionID", component.Request("AuctionID")) Then Exit Sub

        ' NewRec from the hidden field chooses edit or add. The matching activity entry is written
        ' before the record itself is saved.
        If component.Request("NewRec") <> "Y" Then
            strRecordID = component.Request("AuctionID")
            strActivity = component.LangText("Auction successfully edited") & vbCrLf
            component.Activity_Write("EDITCAUCTION", strActivity, GetModuleID, strRecordID)
        Else
            ' A new ad normally brings the ID reserved by the form. GetIdentity is called only
            ' when none was posted.
            If component.Request("AuctionID") <> "" Then
                strRecordID = component.Request("AuctionID")
            Else
                strRecordID = GetIdentity()
            End If
            strActivity = component.LangText("Auction successfully saved") & vbCrLf
            component.Activity_Write("ADDCAUCTION", strActivity, GetModuleID, strRecordID)
        End If

        ' Approval is recomputed on every save. A match against the category's manage keys gives
        ' 1; otherwise 0, even for an ad that was approved before.
        If component.CompareKeys(strManageKeysCategory, True) Then
            lApproved = 1
        Else
            lApproved = 0
        End If

        ' strFields lists posted fields for UpdateRecord. strValues holds extra column names, then
        ' '|$$|', then their values, each part separated by '|%|' and kept in the same order.
        strFields = "CatID,Title,ReserveBid,BidIncrease,PortalID,UserID"
        ' Pairs AuctionID, StartDate (now, date format 6), Description, Approved and StartBid with
        ' the record ID, the current time, the posted description, the approval flag and the
        ' posted starting bid.
        strValues = "AuctionID|%|StartDate|%|Description|%|Approved|%|StartBid|$$|" & strRecordID & "|%|" & component.Format_Date(Now(), 6) & "|%|" & component.Request("AuctionDescription") & "|%|" & lApproved & "|%|" & component.Request("StartingBid")

        ' The last argument uses the same layout for CurrentBid, TotalBids and EndDate: the
        ' starting bid, 0 bids, and now plus CAuctionPostHours hours. For example, 72 puts the end
        ' three days out; an empty setting adds 0 hours.
        component.UpdateRecord(strFields, "CAuction", "AuctionID", strRecordID, strValues, "CurrentBid|%|TotalBids|%|EndDate|$$|" & component.Request("StartingBid") & "|%|0|%|" & component.Format_Date(DateAdd("h", Val(component.Setup(GetModuleID, "CAuctionPostHours")), Now()), 6))

        ' Temporary uploads and, on the next line, custom-field answers are tied to the same
        ' record ID used for the ad.
        component.Upload_Save_Temp(GetModuleID, strRecordID)

        component.Custom_Fields_Answers_Save(GetModuleID, strRecordID, component.Session_User_ID)

        ' Admins return to the ad list for their portal; members return to the category and
        ' ListUnder they posted from.
        If fromAdmin Then
            component.Redirect("/cwadmin/admcauction.aspx?DoAction=Ads&PortalID=" & component.intPortalID)
        Else
            component.Redirect("cauction.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder")))
        End If
    End Sub

    ''' <summary>
    ''' Member's own page: their average feedback rating, a link to their feedback list, and a table
    ''' of the ads they posted.
    ''' </summary>
    Public Function USR_Auctions_My_Ads() As String
        Dim intLoopIndex As Integer = 0
        Dim numUserRating As Double = 0
        Dim numFeedbackCount As Long = 0
        Dim strItemRating As String = ""
        Dim objAuctionHTML As New StringBlock
        Dim dstDataSet As DataSet
        Dim drdRow As DataRow
        Dim drdRow2 As DataRow

        ' Login is required first, because both queries below use the session user ID.
        Call component.RequireLogin("2")

        dstDataSet = New DataSet
        objAuctionHTML.Send("<p>" & component.LangText("You can see the ads you are selling / sold or bought up to 30 days after the ad has ended then it is deleted from our database.") & "</p>")
        dstDataSet = control.ExecuteSQL(1, "SELECT * FROM AuctionFeedback WHERE ToUserID='" & component.Session_User_ID & "'")

        ' Same averaging as the seller rating on the detail page. For example, ratings 2 and 5 sum
        ' to 7 over 2 rows and show 3.5.
        For Each drdRow In dstDataSet.Tables(0).Rows
            numUserRating = Val(component.openNull(drdRow.Item("Rating"))) + (numUserRating * 1)
            numFeedbackCount = numFeedbackCount + 1
        Next

        dstDataSet.Dispose()

        If numFeedbackCount = 0 Then
            objAuctionHTML.Send("<p>" & component.LangText("You have not been rated yet") & "</p>")
        Else
            strItemRating = FormatNumber((numUserRating / numFeedbackCount), -1)
            objAuctionHTML.Send("<p>" & component.LangText("Your rating is a ~~" & strItemRating & "~~") & "<br/>")
            objAuctionHTML.Send(component.insHref("cauction.aspx?DoAction=Feedback&UserID=" & component.Session_User_ID & "&BackPage=FeedbackView", "View your feedback", "", True) & "</p>")
        End If

        objAuctionHTML.Send("<br/>")
        ' Lists every ad by this user, whatever its approval or OldAd value, sorted by title.
        dstDataSet = control.ExecuteSQL(1, "SELECT AuctionID,CatID,Title,Description,CurrentBid FROM CAuction WHERE UserID='" & component.Session_User_ID & "' ORDER BY Title")

        If dstDataSet.Tables(0).Rows.Count = 0 Then
            objAuctionHTML.Send("<p class=""errorMsg"">" & component.LangText("You are currently not selling any ads.") & "</p>")
        Else
            objAuctionHTML.Send(component.startTable(GetModuleID))
            objAuctionHTML.Send(component.drawTitleBar("Items I'm Selling", "3"))
            objAuctionHTML.Send(component.startRow)
            objAuctionHTML.Send(component.drawColumn(1, 0, "Title", True))
            objAuctionHTML.Send(component.drawColumn(2, 0, "Description", True))
            objAuctionHTML.Send(component.drawColumn(3, 0, "Current Bid", True))
            objAuctionHTML.Send(component.endRow)

            For Each drdRow2 In dstDataSet.Tables(0).Rows
                ' Data rows are numbered from 1; the header row used 0.
                intLoopIndex = intLoopIndex + 1
                objAuctionHTML.Send(component.startRow)
                objAuctionHTML.Send(component.drawColumn(1, intLoopIndex, component.insHref("cauction.aspx?DoAction=Display&AuctionID=" & component.openNull(drdRow2.Item("AuctionID")) & "&CatID=" & component.openNull(drdRow2.Item("CatID")), component.openNull(drdRow2.Item("Title")), "", False)))
                objAuctionHTML.Send(component.drawColumn(2, intLoopIndex, component.openNull(drdRow2.Item("Description"))))
                objAuctionHTML.Send(component.drawColumn(3, intLoopIndex, component.Format_Currency(component.openNull(drdRow2.Item("CurrentBid")))))
                objAuctionHTML.Send(component.endRow)
            Next
        End If

        dstDataSet.Dispose()

        objAuctionHTML.Send(component.endTable)
        USR_Auctions_My_Ads = objAuctionHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Two-step bidding. The first post from the detail page carries MaxBid and either reports an
    ''' outbid or shows a confirmation form. The confirm button posts DoAction=Proceed with the
    ''' computed CurrentBid, and that post records the bid.
    ''' </summary>
    Public Function USR_Auctions_Place_Bid() As String
        Dim numBuyNowPrice As Double = 0
        Dim strTitle As String = ""
        Dim dstDataSet As DataSet
        Dim objAuctionHTML As New StringBlock
        Dim strActivity As String = ""

        ' Anonymous users are sent to login with an encoded return link to the ad's detail page.
        If component.Session_User_Name = "" Then component.Redirect("login.aspx?ComeBackTo=" & clsEncoding.UrlEncode("cauction.aspx?DoAction=Display&CatID=" & component.Request("CatID") & "&AuctionID=" & component.Request("AuctionID") & "&ListUnder=" & component.Request("ListUnder")))
        ' The point check runs before either step of the bid.
        component.Points_Check_Redirect(GetModuleID, "PostBidItem")

        dstDataSet = New DataSet

        ' Proceed step: reload the ad, confirm it is still current, and check that the confirmed
        ' bid still meets the minimum.
        If component.Request("DoAction") = "Proceed" Then
            dstDataSet = control.ExecuteSQL(1, "SELECT * FROM CAuction WHERE AuctionID='" & component.FixWord(component.Request("AuctionID")) & "' AND OldAd='0'")

            If dstDataSet.Tables(0).Rows.Count = 0 Then
                ' No row means the ad's OldAd is no longer '0', or the ID matches nothing.
                Return "<p class=""errorMsg"">" & component.LangText("This Item has been sold.") & "</p>"
            ElseIf CDate(component.openNull(dstDataSet.Tables(0).Rows(0).Item("EndDate"))) < Now() Then
                dstDataSet.Dispose()
                Return "<p class=""errorMsg"">" & component.LangText("Sorry, this auction has ended.") & "</p>"
            Else
                ' The minimum acceptable bid is CurrentBid + BidIncrease. If another bid raised
                ' CurrentBid after this user's confirmation page, the posted value falls short and
                ' the user sees the outbid message.
                numBuyNowPrice = Val(component.openNull(dstDataSet.Tables(0).Rows(0).Item("CurrentBid"))) + Val(component.openNull(dstDataSet.Tables(0).Rows(0).Item("BidIncrease")))

                ' A non-numeric posted bid is rejected before the comparison runs.
                If Not IsNumeric(component.Request("CurrentBid")) OrElse Val(component.Request("CurrentBid")) < numBuyNowPrice Then
                    dstDataSet.Dispose()
                    Return "<p class=""errorMsg"">" & component.LangText("Sorry, you have been out bidded.") & "</p>" & _
                        "<p align=""center"">" & component.insHref("cauction.aspx?AuctionID=" & clsEncoding.UrlEncode(component.Request("AuctionID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder")), "Go Back", "", True) & "</p>"
                End If

                ' CurrentBid becomes the confirmed amount, MaxBid and BidUserID are passed as
                ' parameters @p0 and @p1, and TotalBids rises by one. The OldAd condition leaves
                ' retired ads untouched.
                control.ExecuteSQL(0, "UPDATE CAuction SET CurrentBid='" & component.FixWord(component.Request("CurrentBid")) & "', MaxBid=@p0, BidUserID=@p1, TotalBids=TotalBids+1 WHERE AuctionID='" & component.FixWord(component.Request("AuctionID")) & "' AND OldAd='0'", Val(component.Request("MaxBid")), component.Session_User_ID)
                ' After recording the bid, the user is redirected to the Ordered action with the
                ' category values kept.
                component.Redirect("cauction.aspx?DoAction=Ordered&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder")))
                dstDataSet.Dispose()
            End If
        End If

        ' First step, or any request that is not Proceed: reload the ad to test the posted MaxBid.
        dstDataSet = control.ExecuteSQL(1, "SELECT * FROM CAuction WHERE AuctionID='" & component.FixWord(component.Request("AuctionID")) & "' AND OldAd='0'")

        ' No row means the ad was retired or does not exist, and only the message is returned.
        If dstDataSet.Tables(0).Rows.Count = 0 Then
            Return "<p class=""errorMsg"">" & component.LangText("This Item has been sold.") & "</p>"
        End If

        strTitle = component.openNull(dstDataSet.Tables(0).Rows(0).Item("Title"))

        strActivity = component.LangText("[[Username]] has bidded for an auction") & vbCrLf
        strActivity = strActivity & component.LangText("Auction title: ~~" & strTitle & "~~") & vbCrLf
        ' Bid activity is logged as soon as the ad is found, before the end-date check and the
        ' outbid test.
        component.Activity_Write("BIDAUCTION", strActivity, GetModuleID, component.Request("AuctionID"))

        If CDate(component.openNull(dstDataSet.Tables(0).Rows(0).Item("EndDate"))) < Now() Then
            objAuctionHTML.Send("<p class=""errorMsg"">" & component.LangText("Sorry, this auction has ended.") & "</p>")
        Else
            ' Minimum next bid: for example, CurrentBid 50 and BidIncrease 5 give 55.
            numBuyNowPrice = Val(component.openNull(dstDataSet.Tables(0).Rows(0).Item("CurrentBid"))) + Val(component.openNull(dstDataSet.Tables(0).Rows(0).Item("BidIncrease")))

            ' Outbid when MaxBid is below the minimum, or not above the leader's stored MaxBid.
            ' With a stored MaxBid of 60, a MaxBid of 58 passes the minimum but is not above 60,
            ' so this branch runs.
            If Val(component.Request("MaxBid")) < Val(numBuyNowPrice) Or Val(component.Request("MaxBid")) <= Val(component.openNull(dstDataSet.Tables(0).Rows(0).Item("MaxBid"))) Then
                ' A losing MaxBid that still reaches the minimum pushes CurrentBid up to it. The
                ' 58 above becomes the new CurrentBid while the leader stays the same.
                If Val(component.Request("MaxBid")) >= CInt(numBuyNowPrice) Then
                    control.ExecuteSQL(0, "UPDATE CAuction SET CurrentBid='" & component.FixWord(component.Request("MaxBid")) & "', TotalBids=TotalBids+1 WHERE AuctionID='" & component.FixWord(component.Request("AuctionID")) & "' AND OldAd='0'")
                End If

                objAuctionHTML.Send("<p class=""errorMsg"">" & component.LangText("Sorry, you have been out bidded.") & "</p>")
                objAuctionHTML.Send("<p align=""center"">" & component.insHref("cauction.aspx?AuctionID=" & clsEncoding.UrlEncode(component.Request("AuctionID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder")), "Go Back", "", True) & "</p>")
            Else
                ' A MaxBid of 70 against a stored 60 reaches this branch. The summary shows a max
                ' of 70 and a current bid of 55, and the hidden fields pass both to the Proceed
                ' step.
                objAuctionHTML.Send("<b>" & component.LangText("Title") & "</b> " & strTitle & "<br/>")
                objAuctionHTML.Send("<b>" & component.LangText("Max Bid") & "</b> " & component.Format_Currency(component.Request("MaxBid")) & "<br/>")
                objAuctionHTML.Send("<b>" & component.LangText("Current Bid") & "</b> " & component.Format_Currency(numBuyNowPrice) & "<br/>")
                objAuctionHTML.Send("<b>" & component.LangText("Note") & "</b> " & component.LangText("Shipping charges may apply depending on the seller and item you are ordering") & "<br/><br/>")

                objAuctionHTML.Send(component.startForm("cauction.aspx?DoAction=Proceed", "BidForm", "post"))
                objAuctionHTML.Send(component.insHidden("AuctionID", component.Request("AuctionID")))
                objAuctionHTML.Send(component.insHidden("CatID", component.Request("CatID")))
                objAuctionHTML.Send(component.insHidden("ListUnder", component.Request("ListUnder")))
                objAuctionHTML.Send(component.insHidden("MaxBid", component.Request("MaxBid")))
                ' CurrentBid is the minimum computed now. Proceed recomputes the minimum and
                ' compares it with this value.
                objAuctionHTML.Send(component.insHidden("CurrentBid", CStr(numBuyNowPrice)))
                objAuctionHTML.Send(component.InsButton("Confirm Bid", "javascript:document.BidForm.submit()"))
                objAuctionHTML.Send(component.endForm)
            End If
        End If

        dstDataSet.Dispose()

        USR_Auctions_Place_Bid = objAuctionHTML.HTMLsource
    End Function

    Public Function USR_Auctions_Thanks() As String
        ' Fixed confirmation text with no data access.
        USR_Auctions_Thanks = "<p align=""center"">" & component.LangText("You have successfully bidded on an item.") & "</p>"
    End Function


    ''' <summary>
    ''' Block of the newest ads for the landing page. It is produced only when setup module 31 has
    ''' CAuctionEnable set to 'Enable'; otherwise the result is an empty string.
    ''' </summary>
    Public Function PUB_Auctions_Newest() As String
        Dim objCategoryHTML As New StringBlock
        Dim intCount As Integer = 0
        Dim lItems As Long = 0
        Dim lRows As Long = 0
        Dim lTotalItems As Long = 0
        Dim dstDataSet As DataSet
        Dim drdRow As DataRow

        If component.Setup(31, "CAuctionEnable") = "Enable" Then
            lItems = Val(component.Setup(GetModuleID, "CAuctionNumItems"))
            lRows = Val(component.Setup(GetModuleID, "CAuctionNumRows"))

            ' Zero settings default to 2 items by 5 rows. The product, e.g. 3 by 4 = 12, is the
            ' row count passed to Data_Table_Reader for the CAuction table.
            If lItems = 0 Then lItems = 2
            If lRows = 0 Then lRows = 5

            lTotalItems = lItems * lRows

            dstDataSet = New DataSet
            dstDataSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.CAuction, lTotalItems))

            If dstDataSet.Tables(0).Rows.Count > 0 Then
                For Each drdRow In dstDataSet.Tables(0).Rows
                    intCount = intCount + 1
                    ' Each ad becomes a div of spans with their own CSS classes. The time span
                    ' holds the fixed text 00:00:20, and the BID button's link is '#'.
                    objCategoryHTML.Send("<div class=""CAuction"">")
                    objCategoryHTML.Send("<span class=""CAuctionTitle"">" & component.openNull(drdRow("Title")) & "</span><br/>")
                    objCategoryHTML.Send("<span class=""CAuctionPic"">" & component.openNull(drdRow("Filename")) & "</span><br/>")
                    objCategoryHTML.Send("<span class=""CAuctionTime"">00:00:20</span><br/>")
                    objCategoryHTML.Send("<span class=""CAuctionCBid"">" & component.openNull(drdRow("CurrentBid")) & "</span><br/>")
                    objCategoryHTML.Send("<span class=""CAuctionUser"">" & component.openNull(drdRow("Username")) & "</span><br/>")
                    objCategoryHTML.Send("<span class=""CAuctionBidBut"">" & component.InsButton("BID", "#") & "</span><br/>")
                    objCategoryHTML.Send("</div>")
                Next
            End If
            dstDataSet.Dispose()
        End If

        PUB_Auctions_Newest = objCategoryHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Searches ads by keyword or by UserID and renders one page of results. strPageName is the
    ''' link base for the result pages. It must end with '?' or '&amp;', because Keywords= is
    ''' appended to it directly.
    ''' </summary>
    Public Function PUB_Auctions_Search(ByVal strPageName As String) As String
        Dim numVisitsCount As Integer = 0
        Dim lStart As Integer = 0
        Dim numLastRecord As Integer = 0
        Dim numItemsPerPage As Integer = 0
        Dim intNumPages As Integer = 0
        Dim lTotalRecords As Integer = 0
        Dim intCurrentPage As Integer = 0
        Dim objCategoryHTML As New StringBlock
        Dim dstDataSet As DataSet
        Dim strSQL As String = ""
        Dim intCount As Integer

        ' Nothing is output unless Keywords or UserID is given. When both are present, Keywords
        ' wins.
        If component.Request("Keywords") <> "" Or component.Request("UserID") <> "" Then
            dstDataSet = New DataSet

            If component.Request("Keywords") <> "" Then
                ' Keyword search matches Title or Description with LIKE. It is limited to approved
                ' ads in this portal, adds the custom-field select and where clauses, and orders
                ' by StartDate, oldest first.
                strSQL = "SELECT * FROM CAuction AS AA" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE AA.Approved='1' AND AA.PortalID='" & component.intPortalID & "' AND (AA.Description LIKE '%" & component.FixWord(component.Request("Keywords")) & "%' OR AA.Title LIKE '%" & component.FixWord(component.Request("Keywords")) & "%')" & component.Custom_Fields_Where_Clause(GetModuleID, "AA.AuctionID") & " ORDER BY AA.StartDate"
            Else
                ' User search lists that member's approved ads in this portal, with the same
                ' custom-field clauses and ordering.
                strSQL = "SELECT * FROM CAuction AS AA" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE AA.UserID='" & component.FixWord(component.Request("UserID")) & "' AND AA.Approved='1' AND AA.PortalID='" & component.intPortalID & "'" & component.Custom_Fields_Where_Clause(GetModuleID, "AA.AuctionID") & " ORDER BY AA.StartDate"
            End If

            dstDataSet = control.ExecuteSQL(1, strSQL)

            intCurrentPage = Val(component.Request("Page"))

            ' Same inclusive span as the admin list: a RecPerAPage of 10 gives 9.
            numItemsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1

            lTotalRecords = dstDataSet.Tables(0).Rows.Count

            intNumPages = lTotalRecords / Math.Max(numItemsPerPage, 1)                ' NUMBER OF PAGES

            If (lTotalRecords Mod 20) <> 0 Then
                intNumPages = intNumPages
            End If

            If intCurrentPage <= 1 Then                                                 ' CHECK TO SEE WHAT RECORDS TO DISPLAY
                lStart = 0
                intCurrentPage = 1
            Else
                ' For page 2 with span 9: 2*9 - 9 + 2 - 1 = 10, so results start at index 10.
                lStart = (intCurrentPage * numItemsPerPage) - numItemsPerPage + intCurrentPage - 1
            End If

            numLastRecord = lStart + numItemsPerPage
            ' This check uses <=, so the end is clamped when it equals the count. With span 9,
            ' page 2 and 19 results, the last index becomes 18, and the header reads 11 - 19 of
            ' about 19.
            If lTotalRecords <= numLastRecord Then numLastRecord = lTotalRecords - 1

            If dstDataSet.Tables(0).Rows.Count > 0 Then

                ' Header numbers are 1-based: the zero-based start and end indexes plus one.
                objCategoryHTML.Send("<div style=""width:100%"" class=""TableTitle"">" & component.LangText("Search Results") & " " & lStart + 1 & " - " & numLastRecord + 1 & " " & component.LangText("of about") & " " & lTotalRecords & "</div><br/>")

                For intCount = lStart To numLastRecord
                    ' Stops before reading an index equal to the row count.
                    If dstDataSet.Tables(0).Rows.Count = intCount Then Exit For

                    objCategoryHTML.Send("<b>" & component.insHref("cauction.aspx?DoAction=Display&AuctionID=" & component.openNull(dstDataSet.Tables(0).Rows(intCount).Item("AuctionID")) & "&CatID=" & component.openNull(dstDataSet.Tables(0).Rows(intCount).Item("CatID")), component.openNull(dstDataSet.Tables(0).Rows(intCount).Item("Title")), "", False, "SearchTitle") & "</b><br/>")

                    If component.openNull(dstDataSet.Tables(0).Rows(intCount).Item("Description")) <> "" Then
                        ' An empty description is replaced by a localized placeholder line.
                        objCategoryHTML.Send(component.openNull(dstDataSet.Tables(0).Rows(intCount).Item("Description")) & "<br/>")
                    Else
                        objCategoryHTML.Send(component.LangText("(No Description Available)") & "<br/>")
                    End If

                    ' The second link shows the full address built from GetSiteDomain and
                    ' FormatHref, pointing to the same detail page.
                    objCategoryHTML.Send(component.insHref("cauction.aspx?DoAction=Display&AuctionID=" & component.openNull(dstDataSet.Tables(0).Rows(intCount).Item("AuctionID")) & "&CatID=" & component.openNull(dstDataSet.Tables(0).Rows(intCount).Item("CatID")), component.FormatHref(component.GetSiteDomain & "cauction.aspx?DoAction=Display&AuctionID=" & component.openNull(dstDataSet.Tables(0).Rows(intCount).Item("AuctionID")) & "&CatID=" & component.openNull(dstDataSet.Tables(0).Rows(intCount).Item("CatID"))), "", False, "SearchURL") & "<br/>")
                    ' Val shows an empty Visits value as 0.
                    objCategoryHTML.Send("<span class=""SearchVisits"">" & component.LangText("Visits:") & " " & Val(component.openNull(dstDataSet.Tables(0).Rows(intCount).Item("Visits"))) & "</span>")
                    objCategoryHTML.Send("<br/><br/>")
                    numVisitsCount = numVisitsCount + 1
                Next

                ' Page links repeat both Keywords and UserID, encoded, so the same search
                ' continues on other pages.
                objCategoryHTML.Send(component.PageList(lTotalRecords, numItemsPerPage, intCurrentPage, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords")) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID")) & "&"))
            Else
                objCategoryHTML.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.") & "</p>")
            End If

            dstDataSet.Dispose()
        End If

        PUB_Auctions_Search = objCategoryHTML.HTMLsource
    End Function
End Class
