''' <summary>
''' Builds the HTML for the auction module's admin and member pages and applies the matching
''' database changes to the AuctionAds table. Each page method collects markup in a StringBlock and
''' returns its HTMLsource, using the class-level control object for SQL and the component helper
''' for request values, settings and markup. An ad posted with a quantity of N is stored as N rows
''' that share one LinkID equal to the primary AdID, and listings keep only the primary row through
''' AdID=LinkID. PUB_Auctions_Modify builds the form that posts DoAction=SaveAd, and
''' PUB_Auctions_Save stores it. Bidding takes two requests: USR_Auctions_Place_Bid first checks the
''' bid and shows a confirmation form, and the DoAction=Proceed post then records it.
''' </summary>
Public Class clsAuction

    ''' <summary>
    ''' Database access object for the whole class. Calls with SelectRec return a DataSet whose
    ''' first table is read, and calls with UpdateRec are used for UPDATE and DELETE statements
    ''' alike.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Helper that supplies request values, module settings, session user data, language text and
    ''' the HTML building blocks. Request values placed inside quoted SQL literals here are usually
    ''' passed through its FixWord first.
    ''' </summary>
    Private component As New clsFunctions
    ''' <summary>
    ''' Module identifier given to the settings, filter, category, upload, pricing and custom-field
    ''' helpers so they act on this module's data. The featured query in
    ''' PUB_Auctions_Newest_Featured repeats the same value as a literal, so the two must stay
    ''' equal.
    ''' </summary>
    Private Const GetModuleID As Long = 31

    '----------------------------- ADMIN -----------------------------

    Public Function ADM_Auction_Manage() As String
        '***********************************************************************
        ' PURPOSE: Manage Auction Ads
        '***********************************************************************
        Dim StringBlock As New StringBlock
        ' intPerPage, intStart and intList drive the paging below. intTotalPage is assigned but is
        ' not passed to PageList.
        Dim intPage, intList, intStart, intPerPage, intTotalPage, intLoop, intCount, intTotal As Integer
        Dim strNameActionList As ArrayList
        Dim strValueActionList As ArrayList
        Dim strClick As String = ""
        Dim strShort As String = ""
        Dim strWhereClause As String = ""
        Dim rsData As New DataSet
        strNameActionList = New ArrayList
        strValueActionList = New ArrayList

        ' Builds the admin filter condition with the "Mod." alias. It is joined to
        ' "Mod.AdID=Mod.LinkID", so only the primary row of each multi-quantity ad is listed, and
        ' the combined condition goes into Category_SQL_Manage_Select to form the rest of the
        ' query after the FROM list.
        strWhereClause = component.Filter_Where_Clause(GetModuleID, False, "Mod.")

        ' The filter summary is sent before the query runs, so it shows even when the list turns
        ' out empty.
        StringBlock.Send(component.Filter_Effect(GetModuleID))

        'Load List
        rsData = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT Mod.* FROM AuctionAds AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWhereClause & " AND " & "Mod.AdID=Mod.LinkID") & " ORDER BY Mod.DatePosted DESC")

        ' An empty result produces only the message; the form, action menu, table and page links
        ' are drawn only when at least one ad matches.
        If rsData.Tables(0).Rows.Count = 0 Then
            StringBlock.Send("<p class=""errorMsg"">" & component.LangText("No auction ads have been added.", True) & "</p>")
        Else
            ' The form posts back to the admin page for the current portal. The checked AdID boxes
            ' and the chosen action are submitted together, which is how ADM_Auctions_Approve
            ' receives its comma-separated AdID list.
            StringBlock.Send(component.startForm("/cwadmin/admauction.aspx?PortalID=" & CStr(component.intPortalID), "AuctionList", "post", False))
            StringBlock.Send(component.Filter_Inputs(GetModuleID))

            'Load Action List
            strNameActionList.Add("Delete Ads")
            ' Display names and action values go into two parallel lists in the same order, so
            ' each name pairs with the value at the same index. Both lists are handed to
            ' drawFilterTable together with the field name DoAction.
            strValueActionList.Add("DeleteAuction")
            strNameActionList.Add("Approve Ads")
            strValueActionList.Add("ApproveAuction")
            strNameActionList.Add("Unapprove Ads")
            strValueActionList.Add("UnapproveAuction")
            strNameActionList.Add("Copy to category")
            strValueActionList.Add("CopyCategory")
            strNameActionList.Add("Move to category")
            strValueActionList.Add("MoveCategory")
            StringBlock.Send(component.drawFilterTable(strNameActionList, strValueActionList, "AuctionList", True, "DoAction"))

            StringBlock.Send(component.startTable(GetModuleID))
            StringBlock.Send(component.drawTitleBar("Manage Ads", "5"))
            StringBlock.Send(component.startRow())
            ' The header column holds a master checkbox that runs the page's checkAll script on
            ' this form. Column 1 of each data row holds the matching AdID checkbox.
            StringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);""")))
            StringBlock.Send(component.drawColumn(2, 0, "Date Posted"))
            StringBlock.Send(component.drawColumn(3, 0, "Title"))
            StringBlock.Send(component.drawColumn(4, 0, "Description"))
            StringBlock.Send(component.drawColumn(5, 0, "Approved"))
            StringBlock.Send(component.endRow())

            'Main Script
            intPage = Val(component.Request("Page", True))
            ' intPerPage is one less than the RecPerAPage setting and acts as the inclusive offset
            ' from the first to the last row of a page. With a setting of 10, intPerPage is 9 and
            ' page 1 covers rows 0 to 9.
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotal = rsData.Tables(0).Rows.Count
            intTotalPage = If(intPerPage > 0, intTotal / intPerPage, 0)

            If intTotal Mod 20 <> 0 Then intTotalPage = intTotalPage

            ' A missing, zero or negative Page value is treated as page 1 and starts at row 0.
            If intPage <= 1 Then
                intStart = 0
                intPage = 1
            Else
                ' For page 2 with intPerPage 9, this gives (2*9) - 9 + 2 - 1 = 10, so the page
                ' covers rows 10 to 19. Page 3 gives 27 - 9 + 3 - 1 = 20, so each page starts
                ' intPerPage + 1 rows after the one before.
                intStart = (intPage * intPerPage) - intPerPage + intPage - 1
            End If

            intList = intStart + intPerPage
            ' Clamps the last index to the final row. With 15 rows on page 2, intList drops from
            ' 19 to 14. When the total equals intList exactly, no clamp is applied, and the Exit
            ' For check inside the loop stops at that index.
            If intTotal < intList Then intList = intTotal - 1

            ' The counter is raised before each row is drawn, so the first data row is drawn with
            ' index 2, while the header row uses 0.
            intCount = 1

            For intLoop = intStart To intList
                ' Stops before reading an index equal to the row count, which can only be reached
                ' when the total equals the unclamped intList.
                If rsData.Tables(0).Rows.Count = intLoop Then Exit For
                intCount = intCount + 1
                ' Each row links to the ModifyAd admin action with the ad and category IDs, the
                ' current filter query string and the portal, so the edit form opens under the
                ' same filter.
                strClick = "/cwadmin/admauction.aspx?DoAction=ModifyAd&AdID=" & component.openNull(rsData.Tables(0).Rows(intLoop).Item("AdID")) & "&CatID=" & component.openNull(rsData.Tables(0).Rows(intLoop).Item("CatID")) & component.Filter_QueryString(GetModuleID) & "&PortalID=" & CStr(component.intPortalID)
                strShort = component.RemoveHTML(component.openNull(rsData.Tables(0).Rows(intLoop).Item("Description")))
                ' HTML is stripped first and then the text is cut. A 300-character description
                ' shows its first 255 characters followed by " ...", while shorter text shows in
                ' full.
                If Len(strShort) > 255 Then
                    strShort = Left(strShort, 255) & " ..."
                End If

                StringBlock.Send(component.startRow(intCount))
                StringBlock.Send(component.drawColumn(1, intCount, component.insCheckbox("AdID", component.openNull(rsData.Tables(0).Rows(intLoop).Item("AdID")))))
                StringBlock.Send(component.drawColumn(2, intCount, component.openNull(rsData.Tables(0).Rows(intLoop).Item("DatePosted")), , , , , strClick))
                StringBlock.Send(component.drawColumn(3, intCount, component.openNull(rsData.Tables(0).Rows(intLoop).Item("Title")), , , , , strClick))
                StringBlock.Send(component.drawColumn(4, intCount, strShort, , , , , strClick))
                ' openBoolean turns the stored Approved value into True or False, which picks the
                ' translated Yes or No.
                StringBlock.Send(component.drawColumn(5, intCount, IIf(component.openBoolean(rsData.Tables(0).Rows(intLoop).Item("Approved")) = True, component.LangText("Yes", True), component.LangText("No", True)), , , , , strClick))
                StringBlock.Send(component.endRow())
            Next

            StringBlock.Send(component.endTable())
            StringBlock.Send(component.endForm())
            ' The page links reuse the DisplayAuction action with the requested CatID, the filter
            ' query string and the portal. The base URL ends with "&" so another parameter can
            ' follow.
            StringBlock.Send(component.PageList(intTotal, intPerPage, intPage, "/cwadmin/admauction.aspx?DoAction=DisplayAuction&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & component.Filter_QueryString(GetModuleID, False) & "&PortalID=" & CStr(component.intPortalID) & "&"))

        End If

        rsData.Dispose()
        ADM_Auction_Manage = StringBlock.HTMLsource
    End Function

    Public Sub ADM_Auctions_Approve()
        '***********************************************************************
        ' PURPOSE: Approve Action
        '***********************************************************************
        Dim MyArray As String() = Nothing
        ' AdID arrives as the comma-separated values of the checked boxes. Split on an empty value
        ' still yields one empty element, so the loop always runs at least once.
        MyArray = Split(component.Request("AdID", True), ",")
        Dim intLoop As Integer

        For intLoop = 0 To UBound(MyArray)
            ' Only the exact action value ApproveAuction sets Approved to '1'. Any other DoAction,
            ' UnapproveAuction included, sets it to '0'.
            If component.Request("DoAction", True) = "ApproveAuction" Then
                control.ExecuteSQL(clsFunctions.enRecord.UpdateRec, "UPDATE AuctionAds SET Approved='1' WHERE AdID='" & component.FixWord(MyArray(intLoop)) & "'")
            Else
                control.ExecuteSQL(clsFunctions.enRecord.UpdateRec, "UPDATE AuctionAds SET Approved='0' WHERE AdID='" & component.FixWord(MyArray(intLoop)) & "'")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores the FileName request value in AuctionLogo for the requested AdID, then redirects back
    ''' to that ad's admin edit form with its CatID and the portal. Only the stored name is handled
    ''' here.
    ''' </summary>
    Public Sub ADM_Auctions_Upload_Image()
        '***********************************************************************
        ' PURPOSE: Uploads the logo to the server then to the database
        '***********************************************************************
        control.ExecuteSQL(clsFunctions.enRecord.UpdateRec, "UPDATE AuctionAds SET AuctionLogo='" & component.FixWord(component.Request("FileName", True)) & "' WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "'")
        component.Redirect("/cwadmin/admauction.aspx?DoAction=ModifyAd&AdID=" & clsEncoding.UrlEncode(component.Request("AdID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&PortalID=" & CStr(component.intPortalID))
    End Sub

    '----------------------------- USER -----------------------------

    Public Function USR_Auctions_Main() As String
        '***********************************************************************
        ' PURPOSE: Displays the main page
        '***********************************************************************
        Dim StringBlock As New StringBlock
        ' The category layout is always drawn first. The ten newest auctions are appended only
        ' when the AuctionDisplayNewest setting is exactly "Yes".
        StringBlock.Send(component.Category_Layout_Load(GetModuleID, "auction.aspx"))
        If component.Setup(GetModuleID, "AuctionDisplayNewest") = "Yes" Then
            StringBlock.Send(PUB_Auctions_Newest(10, False))
        End If
        USR_Auctions_Main = StringBlock.HTMLsource
    End Function


    ''' <summary>
    ''' Shared by the admin and member pages. fromAdmin chooses the post target, shows the portal
    ''' selector and filter inputs, and decides whether the ad lookup is limited to the session
    ''' user's own ads.
    ''' </summary>
    Public Function PUB_Auctions_Modify(ByVal fromAdmin As Boolean) As String
        '***********************************************************************
        ' PURPOSE: Form used to insert/update an ad in the system
        '***********************************************************************
        Dim StringBlock As New StringBlock
        Dim strTitle As String = ""
        Dim strMessage As String = ""
        Dim strAdID As String = ""
        Dim strNewRec As String = ""
        Dim strFileCount As Long = 0
        Dim strQuantity As String = ""
        Dim strPortalID As String = ""
        Dim strTitleText As String = ""
        Dim strStartBid As String = ""
        Dim strDescription As String = ""
        Dim strIncrease As String = ""
        Dim strAuctionQty As String = ""
        Dim strUserID As String = ""
        Dim strCatID As String = ""
        Dim rsUploadX As DataSet
        Dim rsQuantity As DataSet

        ' The AuctionQuantity setting decides below whether quantity can be edited at all, and it
        ' is shown as the maximum.
        strAuctionQty = component.Setup(GetModuleID, "AuctionQuantity")

        If fromAdmin = False Then
            ' For members the lookup gets a UserID condition. An AdID that belongs to another user
            ' then finds no row, and the form falls back to posting a new ad.
            strMessage = " AND AA.UserID='" & component.FixWord(component.Session_User_ID) & "'"
        End If

        rsUploadX = New DataSet
        ' Upload_SQL_Select_Count adds a FileCount column to the selection. It is read below and
        ' handed to Upload_Select_Files, which stays at 0 for a new ad.
        rsUploadX = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT AA.*," & component.Upload_SQL_Select_Count("AA.AdID", GetModuleID) & " FROM AuctionAds AS AA WHERE AA.AdID='" & component.FixWord(component.Request("AdID", True)) & "'" & strMessage)

        ' No row means a new ad. Members must pass the PostAddAction points check, and a fresh
        ' identity is generated now, so uploads, pricing and custom fields entered on this form
        ' share the ID that PUB_Auctions_Save will reuse.
        If rsUploadX.Tables(0).Rows.Count = 0 Then
            If fromAdmin = False Then
                component.Points_Check_Redirect(GetModuleID, "PostAddAction")
            End If
            strMessage = "Post an Ad"
            strAdID = modIdentity.GetIdentity
            ' NewRec "Y" travels in a hidden field and tells PUB_Auctions_Save to treat the post
            ' as an insert rather than an edit.
            strNewRec = "Y"
            strCatID = component.Request("CatID", True)
            ' A new ad starts with a quantity of 1 and a bid increase of 1, and it is owned by the
            ' session user in the current portal.
            strQuantity = "1"
            strIncrease = "1"
            strUserID = component.Session_User_ID
            strPortalID = CStr(component.intPortalID)
        Else
            strMessage = "Edit Ad"
            strAdID = component.Request("AdID", True)
            strCatID = component.openNull(rsUploadX.Tables(0).Rows(0).Item("CatID"))
            strPortalID = component.openNull(rsUploadX.Tables(0).Rows(0).Item("PortalID"))
            strTitleText = component.openNull(rsUploadX.Tables(0).Rows(0).Item("Title"))
            strStartBid = component.openNull(rsUploadX.Tables(0).Rows(0).Item("StartBid"))
            strDescription = component.openNull(rsUploadX.Tables(0).Rows(0).Item("Description"))
            strIncrease = component.openNull(rsUploadX.Tables(0).Rows(0).Item("BidIncrease"))
            strUserID = component.openNull(rsUploadX.Tables(0).Rows(0).Item("UserID"))
            strFileCount = CInt(component.openNull(rsUploadX.Tables(0).Rows(0).Item("FileCount")))

            rsQuantity = New DataSet
            ' Quantity is the number of rows whose LinkID is this AdID, that is, the primary row
            ' plus the copies written by PUB_Auctions_Save. An ad saved with quantity 3 therefore
            ' shows 3.
            rsQuantity = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT Count(AdID) AS Quantity FROM AuctionAds WHERE LinkID='" & component.FixWord(component.Request("AdID", True)) & "'")
            If rsQuantity.Tables(0).Rows.Count = 0 Then
                strQuantity = "1"
            Else
                strQuantity = component.openNull(rsQuantity.Tables(0).Rows(0).Item("Quantity"))
            End If
            rsQuantity.Dispose()
        End If
        rsUploadX.Dispose()

        ' Builds the client-side Verify script between the START and END calls. Each call in
        ' between registers one frmAuction field with its label and check type, and
        ' Verify_Form_Custom adds the module's custom fields.
        StringBlock.Send(component.Verify_Form("frmAuction", "CatID", "Category", "String", "START", "", "", "Verify", False, "1"))
        StringBlock.Send(component.Verify_Form("frmAuction", "Title", "Title", "String", "", "", "", "Verify", False, "1"))
        StringBlock.Send(component.Verify_Form("frmAuction", "AuctionDescription", "Description", "WYSIWYG", "", "", "", "Verify", False, "1"))
        StringBlock.Send(component.Verify_Form("frmAuction", "StartingBid", "Starting Bid", "Integer", "", "", "", "Verify", False, "1"))
        StringBlock.Send(component.Verify_Form("frmAuction", "BidIncrease", "Bid Increase", "Integer", "", "", "", "Verify", False, "1"))
        StringBlock.Send(component.Verify_Form("frmAuction", "Quantity", "Quantity", "Integer", "", "", "", "Verify", False, "1"))
        StringBlock.Send(component.Verify_Form_Custom("frmAuction", GetModuleID))
        StringBlock.Send(component.Verify_Form("frmAuction", "", "", "", "END", "", "", "Verify", False, "1"))

        If fromAdmin = True Then
            StringBlock.Send(component.startFieldset("/cwadmin/admauction.aspx?DoAction=SaveAd", strMessage, "Auction"))
        Else
            StringBlock.Send(component.startFieldset("auction.aspx?DoAction=SaveAd", strMessage, "Auction"))
        End If
        ' The hidden fields carry CatID, AdID, NewRec and UserID into the save request, where
        ' PUB_Auctions_Save reads AdID and NewRec to choose between insert and edit.
        StringBlock.Send(component.insHidden("CatID", strCatID))
        StringBlock.Send(component.insHidden("AdID", strAdID))
        StringBlock.Send(component.insHidden("NewRec", strNewRec))
        StringBlock.Send(component.insHidden("UserID", strUserID))

        If fromAdmin = True Then
            StringBlock.Send(component.Filter_Inputs(GetModuleID))
        End If

        'Pricing Model
        StringBlock.Send(component.Pricing_Show(GetModuleID, strAdID))
        StringBlock.Send(component.Category_Select_Dropdown(GetModuleID, strCatID, "frmAuction", "CatID"))
        ' The portal selector appears only on admin pages when the PortalsEnable setting is
        ' "Enable". Otherwise the portal goes in a hidden field: the ad's stored portal when
        ' editing, or the current one for a new ad.
        If component.Setup(60, "PortalsEnable") = "Enable" And fromAdmin = True Then
            StringBlock.Send(component.makeLabel("List Under Portal"))
            StringBlock.Send(component.insPortalSelect(strPortalID) & "<br/>")
        Else
            StringBlock.Send(component.insHidden("PortalID", strPortalID))
        End If
        StringBlock.Send(component.makeLabel("Title", True))
        StringBlock.Send(component.insTextbox("Title", "250", "100", strTitleText) & "<br/>")

        StringBlock.Send(component.Custom_Fields_User_List("frmAuction", GetModuleID, strAdID, strUserID))

        StringBlock.Send(component.makeLabel("Starting Bid", True))
        StringBlock.Send(component.insTextbox("StartingBid", "100", "10", strStartBid) & "<br/>")
        StringBlock.Send(component.makeLabel("Increase Bids", True))
        StringBlock.Send(component.insTextbox("BidIncrease", "100", "10", strIncrease) & "<br/>")

        ' With AuctionQuantity at 0 or 1, the quantity is fixed at 1 through a hidden field. With
        ' a larger setting such as 5, a textbox shows the current count followed by "(Max: 5)".
        If Val(strAuctionQty) = 0 Or Val(strAuctionQty) = 1 Then
            StringBlock.Send(component.insHidden("Quantity", "1"))
        Else
            StringBlock.Send(component.makeLabel("Quantity", True))
            StringBlock.Send(component.insTextbox("Quantity", "40", "3", strQuantity) & " (" & component.LangText("Max:", True) & " " & strAuctionQty & ")<br/>")
        End If
        StringBlock.Send(component.Upload_Select_Files(strFileCount, GetModuleID, strAdID))
        StringBlock.Send(component.insWYSIWYG("AuctionDescription", "540", "300", "Auction", strDescription) & "<br/>")
        ' The submit button runs the Verify function built by the Verify_Form calls above.
        StringBlock.Send(component.FieldsetButtons("javascript:Verify()"))
        StringBlock.Send(component.endFieldset())
        PUB_Auctions_Modify = StringBlock.HTMLsource
    End Function

    Public Function USR_Auctions_Category() As String
        '***********************************************************************
        ' PURPOSE: Displays all the ads under a specific category
        '***********************************************************************
        Dim StringBlock As New StringBlock
        Dim strClick As String = ""
        Dim strClick2 As String = ""
        Dim strCatID As Long = 0
        Dim lngTopID As Long = 0
        Dim strMoreMessage As Long = 0
        Dim intPage, intList, intStart, intPerPage, intTotalPage, intLoop, intCount, intTotal As Integer
        Dim strOrder As String = "Featured DESC,AA.DatePosted DESC"
        Dim rsData As DataSet
        Dim strBold1 As String = ""
        Dim strBold2 As String = ""
        Dim strHighLight As String = ""

        rsData = New DataSet
        ' Finds ads in the requested category whose EndDate is earlier than now minus
        ' AuctionDeleteDays days. With a setting of 30, an ad that ended 31 days ago matches. The
        ' cutoff is turned into text with CStr for the comparison.
        rsData = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT AdID FROM AuctionAds WHERE EndDate < '" & CStr(System.DateTime.FromOADate(System.DateTime.Now.ToOADate - Val(component.Setup(GetModuleID, "AuctionDeleteDays")))) & "' AND CatID='" & component.FixWord(component.Request("CatID", True)) & "'")

        If rsData.Tables(0).Rows.Count > 0 Then
            ' Matching ads get OldAd='1', which drops them from this listing and from display,
            ' bidding and My Ads, since each of those queries requires OldAd='0'.
            control.ExecuteSQL(clsFunctions.enRecord.UpdateRec, "UPDATE AuctionAds SET OldAd='1' WHERE EndDate < '" & CStr(Date.FromOADate(System.DateTime.Now.ToOADate - Val(component.Setup(GetModuleID, "AuctionDeleteDays")))) & "' AND CatID='" & component.FixWord(component.Request("CatID", True)) & "'")
        End If

        rsData.Dispose()

        StringBlock.Send(component.Category_Layout_Load(GetModuleID, "auction.aspx"))

        ' A requested sort is used only if it is made of letters, digits, underscores, dots,
        ' commas and spaces, such as "AA.Title DESC". Anything else falls back to featured first,
        ' then newest posted.
        If component.Request("OrderBy", True) <> "" Then
            strOrder = component.Request("OrderBy", True)
            If Not System.Text.RegularExpressions.Regex.IsMatch(strOrder, "^[A-Za-z0-9_., ]+$") Then strOrder = "Featured DESC,AA.DatePosted DESC"
        End If

        ' Lists approved, unexpired, current primary rows in the category, joined to the seller's
        ' username. BoldTitle and Highlight, read below, are not among the listed AuctionAds
        ' columns, so they come from the Pricing_Select_Tables_SQL part. A shared category shows
        ' ads from every portal, while an unshared one shows only this portal's ads.
        rsData = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT AA.AdID,AA.Title,AA.Description,AA.EndDate,AA.CatID,AA.CurrentBid,M.Username," & component.Pricing_Select_Tables_SQL("AA.AdID", GetModuleID) & " FROM AuctionAds AS AA, Categories AS CAT, Members AS M WHERE AA.UserID=M.UserID AND AA.CatID=CAT.CatID AND AA.Approved='1' AND AA.EndDate > '" & System.DateTime.Now & "' AND AA.AdID=AA.LinkID AND AA.OldAd='0' AND (CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1' OR CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='0' AND AA.PortalID='" & CStr(component.intPortalID) & "') ORDER BY " & strOrder)

        intPage = Val(component.Request("Page", True))
        ' Same paging arithmetic as ADM_Auction_Manage: RecPerAPage 10 gives intPerPage 9, so page
        ' 2 covers rows 10 to 19.
        intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        intTotal = rsData.Tables(0).Rows.Count
        intTotalPage = If(intPerPage > 0, intTotal / intPerPage, 0)

        If intTotal Mod 20 <> 0 Then intTotalPage = intTotalPage

        If intPage <= 1 Then
            intStart = 0
            intPage = 1
        Else
            intStart = (intPage * intPerPage) - intPerPage + intPage - 1
        End If

        intList = intStart + intPerPage
        If intTotal < intList Then intList = intTotal - 1

        If rsData.Tables(0).Rows.Count > 0 Then
            ' [[OrderBy]] is left as a placeholder in the sort URL. Each drawSortColumn call gets
            ' this template plus its own column expression, such as "AA.EndDate", which passes the
            ' OrderBy pattern check above when clicked.
            strClick = "auction.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&OrderBy=[[OrderBy]]"

            StringBlock.Send(component.startTable(GetModuleID))
            StringBlock.Send(component.startRow())
            StringBlock.Send(component.drawSortColumn(1, 0, "Title", strClick, "AA.Title"))
            StringBlock.Send(component.drawSortColumn(2, 0, "Username", strClick, "M.Username"))
            StringBlock.Send(component.drawSortColumn(3, 0, "Current Bid", strClick, "AA.CurrentBid"))
            StringBlock.Send(component.drawSortColumn(4, 0, "End Date", strClick, "AA.EndDate"))
            StringBlock.Send(component.endRow())

            For intLoop = intStart To intList
                If rsData.Tables(0).Rows.Count = intLoop Then Exit For
                intCount = intCount + 1

                ' Bold tags and the highlight class are reset on every row, so one row's styling
                ' never carries over to the next.
                If component.openBoolean(rsData.Tables(0).Rows(intLoop).Item("BoldTitle")) = True Then
                    strBold1 = "<b>"
                    strBold2 = "</b>"
                Else
                    strBold1 = ""
                    strBold2 = ""
                End If

                If component.openBoolean(rsData.Tables(0).Rows(intLoop).Item("Highlight")) = True Then
                    strHighLight = "TableBodyHighlight"
                Else
                    strHighLight = ""
                End If

                ' strClick is reused here for the row's display link, replacing the sort template,
                ' which is no longer needed once the header row is drawn.
                strClick = "auction.aspx?DoAction=Display&AdID=" & component.openNull(rsData.Tables(0).Rows(intLoop).Item("AdID")) & "&CatID=" & component.openNull(rsData.Tables(0).Rows(intLoop).Item("CatID"))

                StringBlock.Send(component.startRow())

                StringBlock.Send(component.drawColumn(1, intCount, strBold1 & component.insHref(strClick, component.openNull(rsData.Tables(0).Rows(intLoop).Item("Title")), "", False, "", "", "", "", "", True, "") & strBold2, , , , , , , , , strHighLight))
                StringBlock.Send(component.drawColumn(2, intCount, strBold1 & component.openNull(rsData.Tables(0).Rows(intLoop).Item("Username")) & strBold2, , , , , , , , , strHighLight))

                StringBlock.Send(component.drawColumn(3, intCount, strBold1 & component.Format_Currency(component.openNull(rsData.Tables(0).Rows(intLoop).Item("CurrentBid"))) & strBold2, , , , , , , , , strHighLight))

                StringBlock.Send(component.drawColumn(3, intCount, strBold1 & component.openNull(rsData.Tables(0).Rows(intLoop).Item("EndDate")) & strBold2, , , , , , , , , strHighLight))

                StringBlock.Send(component.endRow())
            Next

            StringBlock.Send(component.endTable())
        End If

        rsData.Dispose()

        ' The page links are drawn even when the category has no ads, and they carry only the
        ' CatID.
        StringBlock.Send(component.PageList(intTotal, intPerPage, intPage, "auction.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&"))
        USR_Auctions_Category = StringBlock.HTMLsource
    End Function

    Public Function USR_Auctions_Search() As String
        '***********************************************************************
        ' PURPOSE: Display all the search function for the auction module
        '***********************************************************************
        Dim StringBlock As New StringBlock
        ' The search box is drawn unless TopMenu is exactly "False". The results below are
        ' produced either way.
        If component.Request("TopMenu", True) <> "False" Then
            StringBlock.Send(component.startForm("auction.aspx?DoAction=Search", "SearchForm", "post", False))
            StringBlock.Send("<p align=""center"">" & component.LangText("Search", True) & " " & _
                component.insTextbox("Keywords", "150", "200", component.Request("Keywords", True)) & " ")
            StringBlock.Send(component.InsButton("Go", "javascript:document.SearchForm.submit()", "", "") & "</p>")
            StringBlock.Send(component.Custom_Fields_Search_Form(GetModuleID))
            StringBlock.Send(component.endForm())
        End If
        ' Passes a base URL ending in "&", to which PUB_Auctions_Search appends the Keywords and
        ' UserID values for its page links.
        StringBlock.Send(PUB_Auctions_Search("auction.aspx?DoAction=Search&"))
        USR_Auctions_Search = StringBlock.HTMLsource
    End Function


    Public Function USR_Auctions_Display() As String
        '***********************************************************************
        ' PURPOSE: Display a specific ad
        '***********************************************************************
        Dim StringBlock As New StringBlock
        Dim strPriceCPC As String = ""
        Dim strPriceCustom As String = ""
        Dim strFeedbackPoints As Double = 0
        Dim strFeedbackTotal As Long = 0
        Dim strTempReply As String = ""
        Dim strTempLocation As String = ""
        Dim strUserID As String = ""
        Dim strNewWin As String = ""
        Dim strBidPoints As Double = 0
        Dim rsUser As DataSet
        Dim rsData As DataSet
        Dim dbRow As DataRow

        rsData = New DataSet
        ' Scripts rows store their portal, module and category IDs as pipe-delimited lists.
        ' Wrapping each ID in pipes makes it match a whole entry, so "|31|" cannot match "|131|".
        rsData = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT * FROM Scripts WHERE PortalIDs LIKE '%|" & component.intPortalID & "|%' AND ModuleIDs LIKE '%|" & GetModuleID & "|%' AND CatIDs LIKE '%|" & component.FixWord(component.Request("CatID", True)) & "|%' AND ScriptType='MODPRICE'")

        If rsData.Tables(0).Rows.Count > 0 Then
            If component.ParseXML("PRICE", component.openNull(rsData.Tables(0).Rows(0).Item("ScriptText"))) <> "" Then
                strPriceCPC = "Yes"
            End If
        End If

        rsData.Dispose()

        rsData = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT * FROM Scripts WHERE PortalIDs LIKE '%|" & component.intPortalID & "|%' AND ModuleIDs LIKE '%|" & GetModuleID & "|%' AND ScriptType='CUSTOMCLASS'")

        If rsData.Tables(0).Rows.Count > 0 Then
            ' Only the first CUSTOMCLASS row is examined. Its price element name is "PRICE"
            ' followed by the category ID, so category 7 reads PRICE7, and any value other than
            ' "No" sets the flag.
            If component.ParseXML("PRICE" & component.Request("CatID", True), component.openNull(rsData.Tables(0).Rows(0).Item("ScriptText"))) <> "No" Then
                strPriceCustom = "Yes"
            End If
        End If

        rsData.Dispose()

        ' Loads the ad with the seller's and high bidder's usernames through subqueries. An ad
        ' marked OldAd='1' counts as not found and shows error 102.
        rsData = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT AA.*,(SELECT Username FROM Members WHERE UserID=AA.UserID) AS Username,(SELECT Username FROM Members WHERE UserID=AA.BidUserID) AS BidUsername FROM AuctionAds AS AA WHERE AA.OldAd='0' AND AA.AdID='" & component.FixWord(component.Request("AdID", True)) & "'")

        If rsData.Tables(0).Rows.Count = 0 Then
            StringBlock.Send(component.Error_Show(102))
        Else
            ' Points are checked only for ordinary views. The Posted=Y redirect that
            ' PUB_Auctions_Save sends after posting skips the check and shows the success message
            ' instead.
            If component.Request("Posted", True) <> "Y" Then
                component.Points_Check_Redirect(GetModuleID, "PostViewAuction")
            End If

            'Add To Activity
            control.ExecuteSQL(clsFunctions.enRecord.UpdateRec, "UPDATE AuctionAds SET Visits=Visits+1 WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "'")
            ' The visit counter is raised before the page is drawn, so the count shown further
            ' down already includes this view. The activity text keeps [[Username]] as a
            ' placeholder and wraps the title in ~~ markers, as the other LangText calls here do.
            strTempReply = component.LangText("[[Username]] has viewed an auction", True) & vbNewLine
            strTempReply = strTempReply & component.LangText("Auction title: ~~" & component.openNull(rsData.Tables(0).Rows(0).Item("Title")) & "~~", True) & vbNewLine
            component.Activity_Write("VIEWAUCTION", strTempReply, GetModuleID, component.Request("AdID", True))

            If component.Request("Posted", True) = "Y" Then
                StringBlock.Send("<p class=""successMsg"">" & component.LangText("You have successfully posted an ad on our website.", True) & "</p>")
            End If

            'Display Ad Title
            strUserID = component.openNull(rsData.Tables(0).Rows(0).Item("UserID"))
            StringBlock.Send(component.drawHeading(component.openNull(rsData.Tables(0).Rows(0).Item("Title")), False))
            StringBlock.Send("<p align=""center""><b>" & component.LangText("Item #", True) & " " & component.openNull(rsData.Tables(0).Rows(0).Item("AdID")) & "</b></p>")
            StringBlock.Send("<br/>")
            StringBlock.Send("<table width=""100%"">")
            StringBlock.Send("<tr>")
            StringBlock.Send("<td valign=""top"">")

            StringBlock.Send("<table width=""100%"">")
            StringBlock.Send("<tr>")
            StringBlock.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Contact Seller", True) & "</b></td>")
            StringBlock.Send("<td>" & component.insHref("messenger.aspx?DoAction=Compose&ToUsername=" & clsEncoding.UrlEncode(component.openNull(rsData.Tables(0).Rows(0).Item("Username"))), component.openNull(rsData.Tables(0).Rows(0).Item("Username")), "", , , , , , , True) & "</td>")
            StringBlock.Send("</tr>")

            'Display High bidder and current bid
            If component.openNull(rsData.Tables(0).Rows(0).Item("EndDate")) < System.DateTime.Now Then
                StringBlock.Send("<tr>")
                StringBlock.Send("<td colspan=""2"" valign=""top""><b>" & component.LangText("This auction has ended.", True) & "</b></td>")
                StringBlock.Send("</tr><tr>")
                StringBlock.Send("<td width=""120"" valign=""top""><b>" & component.LangText("High Bid", True) & "</b></td>")
                StringBlock.Send("<td>" & component.Format_Currency(component.openNull(rsData.Tables(0).Rows(0).Item("CurrentBid"))) & "</td>")
                StringBlock.Send("</tr><tr>")
                StringBlock.Send("<td width=""120"" valign=""top""><b>" & component.LangText("High Bidder", True) & "</b></td>")
                If component.openNull(rsData.Tables(0).Rows(0).Item("BidUsername")) <> "" Then
                    StringBlock.Send("<td>" & component.openNull(rsData.Tables(0).Rows(0).Item("BidUsername")) & "</td>")
                Else
                    StringBlock.Send("<td><b>" & component.LangText("Item not sold.", True) & "</b></td>")
                End If
                StringBlock.Send("</tr>")
            Else
                StringBlock.Send("<tr>")
                StringBlock.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Current Bid", True) & "</b></td>")
                StringBlock.Send("<td>" & component.Format_Currency(component.openNull(rsData.Tables(0).Rows(0).Item("CurrentBid"))) & "</td>")
                StringBlock.Send("</tr><tr>")
                StringBlock.Send("<td width=""120"" valign=""top""><b>" & component.LangText("High Bidder", True) & "</b></td>")
                If component.openNull(rsData.Tables(0).Rows(0).Item("BidUsername")) <> "" Then
                    StringBlock.Send("<td>" & component.openNull(rsData.Tables(0).Rows(0).Item("BidUsername")) & "</td>")
                Else
                    StringBlock.Send("<td></td>")
                End If
                StringBlock.Send("</tr>")
            End If

            'Display Quantity
            If rsData.Tables(0).Rows.Count > 1 Then
                StringBlock.Send("<tr>")
                StringBlock.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Quantity", True) & "</b></td>")
                StringBlock.Send("<td>" & rsData.Tables(0).Rows.Count & "</td>")
                StringBlock.Send("</tr>")
            End If

            StringBlock.Send("<tr><td valign=""top"" colspan=""2"">")
            StringBlock.Send(component.Custom_Fields_Display(strUserID, component.Request("AdID", True), GetModuleID))
            StringBlock.Send("</td></tr>")

            StringBlock.Send("<tr>")
            'Calculate Seller Rating
            rsUser = New DataSet
            ' Collects all feedback left for the seller, to average below.
            rsUser = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT * FROM AuctionFeedback WHERE ToUserID='" & component.FixWord(strUserID) & "'")

            If rsUser.Tables(0).Rows.Count > 0 Then
                For Each dbRow In rsUser.Tables(0).Rows
                    ' Ratings are summed with Val, so an empty rating adds 0 but still counts as
                    ' an entry. Ratings of 5, 4 and 3 sum to 12 over 3 entries.
                    strFeedbackPoints = Val(component.openNull(dbRow.Item("Rating"))) + strFeedbackPoints * 1
                    strFeedbackTotal = strFeedbackTotal + 1
                Next
            End If

            rsUser.Dispose()
            If strFeedbackTotal = 0 Then
                StringBlock.Send("<td colspan=""2"" valign=""top""><b>" & component.LangText("This user has not been rated yet.", True) & "</b></td>")
            Else
                ' The average, 12 / 3 = 4 in that example, is formatted by FormatNumber and
                ' becomes a link to the seller's feedback page, carrying the ad, category and
                ' BackPage.
                strTempReply = FormatNumber(strFeedbackPoints / strFeedbackTotal)
                StringBlock.Send("<td colspan=""2"" valign=""top"">" & component.insHref("auction.aspx?DoAction=Feedback&UserID=" & clsEncoding.UrlEncode(strUserID) & "&AdID=" & component.openNull(rsData.Tables(0).Rows(0).Item("AdID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&BackPage=" & clsEncoding.UrlEncode(component.Request("BackPage", True)), "Seller rating is a ~~" & strTempReply & "~~", "", True, , , , , , True) & "</td>")
            End If
            StringBlock.Send("</tr></table></td>")

            StringBlock.Send("<td valign=""top"">")

            StringBlock.Send("<table width=""100%"">")

            'Display Seller Information
            rsUser = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT * FROM Members WHERE UserID='" & component.FixWord(strUserID) & "'")
            If rsUser.Tables(0).Rows.Count > 0 Then
                ' Location is "City, State" when both are set, otherwise whichever one is present,
                ' or empty. A seller with no Members row also gets an empty location.
                If component.openNull(rsUser.Tables(0).Rows(0).Item("City")) <> "" And component.openNull(rsUser.Tables(0).Rows(0).Item("State")) <> "" Then
                    strTempLocation = component.openNull(rsUser.Tables(0).Rows(0).Item("City")) & ", " & component.openNull(rsUser.Tables(0).Rows(0).Item("State"))
                ElseIf component.openNull(rsUser.Tables(0).Rows(0).Item("City")) <> "" And component.openNull(rsUser.Tables(0).Rows(0).Item("State")) = "" Then
                    strTempLocation = component.openNull(rsUser.Tables(0).Rows(0).Item("City"))
                ElseIf component.openNull(rsUser.Tables(0).Rows(0).Item("City")) = "" And component.openNull(rsUser.Tables(0).Rows(0).Item("State")) <> "" Then
                    strTempLocation = component.openNull(rsUser.Tables(0).Rows(0).Item("State"))
                Else
                    strTempLocation = ""
                End If
            Else
                strTempLocation = ""
            End If
            rsUser.Dispose()

            StringBlock.Send("<tr>")
            StringBlock.Send("<td width=""70"" valign=""top""><b>" & component.LangText("Location", True) & "</b></td>")
            StringBlock.Send("<td>" & strTempLocation & "</td>")
            StringBlock.Send("</tr><tr>")
            StringBlock.Send("<td width=""70"" valign=""top""><b>" & component.LangText("Started", True) & "</b></td>")
            StringBlock.Send("<td>" & component.openNull(rsData.Tables(0).Rows(0).Item("DatePosted")) & "</td>")
            StringBlock.Send("</tr><tr>")
            StringBlock.Send("<td width=""70"" valign=""top""><b>" & component.LangText("Ends", True) & "</b></td>")
            StringBlock.Send("<td>" & component.openNull(rsData.Tables(0).Rows(0).Item("EndDate")) & "</td>")
            StringBlock.Send("</tr>")
            StringBlock.Send("</table></td>")

            StringBlock.Send("</tr><tr>")
            StringBlock.Send("<td align=""center"" colspan=""2""><br/>" & component.LangText("This ad has been viewed ~~" & component.openNull(rsData.Tables(0).Rows(0).Item("Visits")) & "~~ times", True) & "</td>")
            StringBlock.Send("</tr></table><br/>")
            StringBlock.Send(component.drawHeading("Description", True))
            StringBlock.Send("<br/>")
            StringBlock.Send("<table width=""100%"">")
            StringBlock.Send("<tr>")
            StringBlock.Send("<td valign=""top"">" & component.openNull(rsData.Tables(0).Rows(0).Item("Description")) & "</td>")
            StringBlock.Send("<td>")
            StringBlock.Send("<table width=""95%"">")
            StringBlock.Send(component.startForm("auction.aspx?DoAction=PlaceBid", "BidForm", "post", False))
            StringBlock.Send(component.insHidden("AdID", component.openNull(rsData.Tables(0).Rows(0).Item("AdID"))))
            StringBlock.Send(component.insHidden("CatID", component.Request("CatID", True)))
            StringBlock.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))
            StringBlock.Send("<tr>")
            ' The suggested bid is CurrentBid plus BidIncrease: a current bid of 50 with an
            ' increase of 5 pre-fills Max Bid with 55. The form posts DoAction=PlaceBid with the
            ' AdID, CatID and ListUnder hidden fields.
            strBidPoints = Val(component.openNull(rsData.Tables(0).Rows(0).Item("CurrentBid"))) + Val(component.openNull(rsData.Tables(0).Rows(0).Item("BidIncrease"))) * 1
            StringBlock.Send("<td valign=""top""><b>" & component.LangText("Current Bid", True) & "</b> " & component.Format_Currency(component.openNull(rsData.Tables(0).Rows(0).Item("CurrentBid"))) & "<br/>")
            StringBlock.Send("<b>" & component.LangText("Bid Increase", True) & "</b> " & component.Format_Currency(component.openNull(rsData.Tables(0).Rows(0).Item("BidIncrease"))) & "<br/>")
            StringBlock.Send("<b>" & component.LangText("Max Bid", True) & "</b> " & component.insTextbox("MaxBid", "100", "20", CStr(strBidPoints)) & "<br/>")
            StringBlock.Send(component.InsButton("Bid Now", "javascript:document.BidForm.submit()", "", "") & "</td>")
            StringBlock.Send("</tr>")
            StringBlock.Send("</table></td>")
            StringBlock.Send("</tr></table><br/>")

            StringBlock.Send(component.endForm())

            ' Uploaded images for the ad are drawn under the bid form.
            StringBlock.Send(component.Upload_Image_Display(component.openNull(rsData.Tables(0).Rows(0).Item("AdID")), GetModuleID))

        End If

        rsData.Dispose()

        USR_Auctions_Display = StringBlock.HTMLsource
    End Function

    Public Sub PUB_Auctions_Save(ByVal fromAdmin As Boolean)
        '***********************************************************************
        ' PURPOSE: Save ad information to database
        '***********************************************************************
        Dim strWriteKey As String = ""
        Dim strSecAdID As String = ""
        Dim strAdID As String = ""
        Dim intCreditEarned As Long = 0
        Dim rsData As DataSet
        Dim strMessage As String
        Dim strTitle As String = ""
        Dim strSecValue As String = ""
        Dim intLoop As Integer
        Dim strSecField As String

        strMessage = ""

        'Get category keywords
        rsData = New DataSet
        rsData = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT CatID,ListUnder,WriteKeys,WriteHide,ManageKeys FROM Categories WHERE CatID='" & component.FixWord(component.Request("CatID", True)) & "'")

        If rsData.Tables(0).Rows.Count > 0 Then
            strWriteKey = component.openNull(rsData.Tables(0).Rows(0).Item("ManageKeys"))
        End If

        rsData.Dispose()

        ' Members cannot overwrite an ad that Record_Owned_By_Other reports as belonging to
        ' someone else; the method then returns without saving or redirecting. Admin saves skip
        ' this check.
        If fromAdmin = False AndAlso component.Record_Owned_By_Other("AuctionAds", "AdID", component.Request("AdID", True)) Then Exit Sub

        ' Any NewRec other than "Y" is an edit of the posted AdID. For a new record, the AdID
        ' pre-generated by PUB_Auctions_Modify is reused when present, otherwise a fresh identity
        ' is made. The activity entry is written before the rows are saved.
        If component.Request("NewRec", True) <> "Y" Then
            strAdID = component.Request("AdID", True)
            strMessage = component.LangText("Auction successfully edited", True) & vbNewLine
            component.Activity_Write("EDITAUCTION", strMessage, GetModuleID, strAdID)
        Else
            If component.Request("AdID", True) <> "" Then
                strAdID = component.Request("AdID", True)
            Else
                strAdID = modIdentity.GetIdentity
            End If
            strMessage = component.LangText("Auction successfully saved", True) & vbNewLine
            component.Activity_Write("ADDAUCTION", strMessage, GetModuleID, strAdID)
        End If

        ' Removes the current copies of a multi-quantity ad, meaning rows whose LinkID is this ad
        ' but whose AdID differs. The loop below then rebuilds exactly the requested number, while
        ' the primary row is kept and rewritten.
        control.ExecuteSQL(clsFunctions.enRecord.UpdateRec, "DELETE FROM AuctionAds WHERE OldAd='0' AND LinkID='" & component.FixWord(strAdID) & "' AND AdID <> '" & component.FixWord(strAdID) & "'")

        ' The number of rows is the posted Quantity, capped by the AuctionQuantity setting and
        ' never below 1. Quantity 5 with a setting of 3 saves 3 rows, and an empty or zero
        ' Quantity saves 1.
        For intLoop = 1 To Math.Max(Math.Min(Val(component.Request("Quantity", True)), Val(component.Setup(GetModuleID, "AuctionQuantity"))), 1)
            intCreditEarned = 1
            ' The first pass writes the primary row under strAdID. Each later pass gets a new
            ' identity, and every row stores strAdID as LinkID, which is how listings and the
            ' quantity count group them.
            strSecAdID = IIf(intLoop = 1, strAdID, modIdentity.GetIdentity)

            'Save Auction Info
            strSecField = "UserID,PortalID,CatID,Title,BidIncrease"
            ' strSecValue holds column names, then "|$$|", then the values in the same order, with
            ' "|%|" between entries. The names here must stay aligned with the values appended
            ' next.
            strSecValue = "AdID|%|LinkID|%|DatePosted|%|EndDate|%|Approved|%|Visits|%|TotalBids|%|Description|%|StartBid|%|CurrentBid|%|MaxBid|%|BidUserID|%|OldAd|$$|"
            ' DatePosted is now and EndDate is now plus AuctionDeleteDays days. Approved takes
            ' intCreditEarned, which is 1. Visits and TotalBids start at 0, StartBid and
            ' CurrentBid both take the posted StartingBid, MaxBid is 0, BidUserID is empty and
            ' OldAd is 0.
            strSecValue = strSecValue & _
                strSecAdID & "|%|" & _
                strAdID & "|%|" & _
                component.Format_Date(System.DateTime.Now, 2) & "|%|" & _
                component.Format_Date(DateAdd("d", Val(component.Setup(GetModuleID, "AuctionDeleteDays")), System.DateTime.Now), 2) & "|%|" & _
                intCreditEarned & "|%|0|%|0|%|" & _
                component.Request("AuctionDescription", True) & "|%|" & _
                component.Request("StartingBid", True) & "|%|" & _
                component.Request("StartingBid", True) & "|%|0|%||%|0"
            ' The fifth argument uses the same names-then-values layout, but only for Description
            ' and StartBid.
            component.UpdateRecord(strSecField, "AuctionAds", "AdID", strSecAdID, "Description|%|StartBid|$$|" & component.Request("AuctionDescription", True) & "|%|" & component.Request("StartingBid", True), strSecValue)
        Next

        ' Uploads, custom-field answers and the pricing cart entry are attached to the primary
        ' AdID only, never to the extra copies.
        component.Upload_Save_Temp(GetModuleID, strAdID)
        component.Custom_Fields_Answers_Save(GetModuleID, strAdID, component.Session_User_ID)

        'Pricing Model
        component.Pricing_Add_To_Cart(GetModuleID, strAdID)

        ' Admins return to the ads list for the portal. Members are sent to their new or edited ad
        ' with Posted=Y, which shows the success message and skips the view points check.
        If fromAdmin = True Then
            component.Redirect("/cwadmin/admauction.aspx?DoAction=Ads&PortalID=" & CStr(component.intPortalID))
        Else
            component.Redirect("auction.aspx?DoAction=Display&AdID=" & clsEncoding.UrlEncode(strAdID) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&Posted=Y")
        End If
    End Sub

    Public Function USR_Auctions_My_Ads() As String
        '***********************************************************************
        ' PURPOSE: Allow user to view ads that they manage
        '***********************************************************************
        Dim StringBlock As New StringBlock
        Dim strPoints As Double = 0
        Dim strTotal As Long = 0
        Dim strRating As String = ""
        Dim intLoop As Integer = 0
        Dim rsUser As DataSet
        Dim dbRow As DataRow

        ' Login is required before anything is drawn. The rating and the list below both use the
        ' session user ID.
        component.RequireLogin("2")
        rsUser = New DataSet
        StringBlock.Send("<p>" & component.LangText("You can see the ads you are selling / sold or bought up to 30 days after the ad has ended then it is deleted from our database.", True) & "</p>")

        rsUser = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT * FROM AuctionFeedback WHERE ToUserID='" & component.Session_User_ID & "'")
        For Each dbRow In rsUser.Tables(0).Rows
            ' Same averaging as the seller rating in USR_Auctions_Display: every rating is summed
            ' and divided by the number of feedback rows.
            strPoints = Val(component.openNull(dbRow.Item("Rating"))) + strPoints * 1
            strTotal = strTotal + 1
        Next
        rsUser.Dispose()

        If strTotal = 0 Then
            StringBlock.Send("<p>" & component.LangText("You have not been rated yet", True) & "</p>")
        Else
            strRating = FormatNumber(strPoints / strTotal)
            StringBlock.Send("<p>" & component.LangText("Your rating is a ~~" & strRating & "~~", True) & "<br/>")
            StringBlock.Send(component.insHref("auction.aspx?DoAction=Feedback&UserID=" & component.Session_User_ID & "&BackPage=FeedbackView", "View your feedback", "", True, , , , , , True) & "</p>")
        End If

        StringBlock.Send("<br/>")

        ' Lists only primary rows that are still current (OldAd='0'), with the latest ending
        ' first. Copies of multi-quantity ads are left out.
        rsUser = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT AdID,CatID,Title,Description,CurrentBid FROM AuctionAds WHERE UserID='" & component.Session_User_ID & "' AND AdID=LinkID AND OldAd='0' ORDER BY EndDate DESC")
        If rsUser.Tables(0).Rows.Count = 0 Then
            StringBlock.Send("<p class=""errorMsg"">" & component.LangText("You are currently not selling any ads.", True) & "</p>")
        Else
            StringBlock.Send(component.startTable(GetModuleID))
            StringBlock.Send(component.drawTitleBar("Items I'm Selling", "3"))
            StringBlock.Send(component.startRow())
            StringBlock.Send(component.drawColumn(1, 0, "Title"))
            StringBlock.Send(component.drawColumn(2, 0, "Description"))
            StringBlock.Send(component.drawColumn(3, 0, "Current Bid"))
            StringBlock.Send(component.endRow())

            For Each dbRow In rsUser.Tables(0).Rows
                intLoop = intLoop + 1
                StringBlock.Send(component.startRow())
                StringBlock.Send(component.drawColumn(1, intLoop, component.insHref("auction.aspx?DoAction=Display&AdID=" & component.openNull(dbRow.Item("AdID")) & "&CatID=" & component.openNull(dbRow.Item("CatID")), component.openNull(dbRow.Item("Title")), "", False, "", "", "", "", "", True, "")))
                StringBlock.Send(component.drawColumn(2, intLoop, component.RemoveHTML(component.openNull(dbRow.Item("Description")))))
                StringBlock.Send(component.drawColumn(3, intLoop, component.Format_Currency(component.openNull(dbRow.Item("CurrentBid")))))
                StringBlock.Send(component.endRow())
            Next

            StringBlock.Send(component.endTable())
        End If
        rsUser.Dispose()

        USR_Auctions_My_Ads = StringBlock.HTMLsource
    End Function

    Public Function USR_Auctions_Place_Bid() As String
        '***********************************************************************
        ' PURPOSE: Allow user to place a bid
        '***********************************************************************
        Dim StringBlock As New StringBlock
        Dim strPoints As Double = 0
        Dim strTitle As String = ""
        Dim strMessage As String = ""
        Dim rsInvoice As DataSet

        ' Visitors without a session user name are sent to login with a return URL that points
        ' back to the ad display for the same ad, category and ListUnder.
        If component.Session_User_Name = "" Then
            component.Redirect("login.aspx?ComeBackTo=" & clsEncoding.UrlEncode("auction.aspx?DoAction=Display&CatID=" & component.Request("CatID", True) & "&AdID=" & component.Request("AdID", True) & "&ListUnder=" & component.Request("ListUnder", True)))
        End If

        component.Points_Check_Redirect(GetModuleID, "PostBidItem")

        rsInvoice = New DataSet
        ' This is the second step, posted by the confirmation form. The ad is reloaded, and if it
        ' is gone or marked old the user is told it has been sold.
        If component.Request("DoAction", True) = "Proceed" Then
            rsInvoice = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT * FROM AuctionAds WHERE OldAd='0' AND AdID='" & component.FixWord(component.Request("AdID", True)) & "'")
            If rsInvoice.Tables(0).Rows.Count = 0 Then
                USR_Auctions_Place_Bid = "<p class=""errorMsg"">" & component.LangText("This item has been sold.", True) & "</p>"
                Exit Function
            End If
            ' The new current bid is always one increment above the stored one, whatever the
            ' posted MaxBid is: CurrentBid 50 with BidIncrease 5 becomes 55, and the posted MaxBid
            ' is stored alongside.
            strPoints = Val(component.openNull(rsInvoice.Tables(0).Rows(0).Item("CurrentBid"))) + (Val(component.openNull(rsInvoice.Tables(0).Rows(0).Item("BidIncrease"))))
            ' The update also makes the session user the high bidder and raises TotalBids by one.
            ' The OldAd='0' condition keeps it from touching an ad marked old since the reload.
            control.ExecuteSQL(clsFunctions.enRecord.UpdateRec, "UPDATE AuctionAds SET MaxBid='" & component.FixWord(component.Request("MaxBid", True)) & "', CurrentBid='" & component.FixWord(CStr(strPoints)) & "', BidUserID='" & component.Session_User_ID & "', TotalBids=TotalBids+1 WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "' AND OldAd='0'")
            component.Redirect("auction.aspx?DoAction=Ordered&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)))
            rsInvoice.Dispose()
        End If

        ' This is the first step, reached from the bid form on the display page. It reloads the ad
        ' and logs a BIDAUCTION activity before the bid is checked.
        rsInvoice = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, "SELECT * FROM AuctionAds WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "' AND OldAd='0'")

        If rsInvoice.Tables(0).Rows.Count = 0 Then
            USR_Auctions_Place_Bid = "<p class=""errorMsg"">" & component.LangText("This item has been sold.", True) & "</p>"
        Else

            strTitle = component.openNull(rsInvoice.Tables(0).Rows(0).Item("Title"))
            strMessage = component.LangText("[[Username]] has bidded for an auction", True) & vbNewLine
            strMessage = strMessage & component.LangText("Auction title: ~~" & strTitle & "~~", True) & vbNewLine
            component.Activity_Write("BIDAUCTION", strMessage, GetModuleID, component.Request("AdID", True))

            ' An ad past its EndDate gets only the "auction has ended" message, with no bid
            ' change.
            If component.openNull(rsInvoice.Tables(0).Rows(0).Item("EndDate")) < System.DateTime.Now Then
                StringBlock.Send("<p class=""errorMsg"">" & component.LangText("Sorry, this auction has ended.", True) & "</p>")
            Else

                strPoints = Val(component.openNull(rsInvoice.Tables(0).Rows(0).Item("CurrentBid"))) + (Val(component.openNull(rsInvoice.Tables(0).Rows(0).Item("BidIncrease"))))

                ' A bid is refused when it is below CurrentBid + BidIncrease or not above the
                ' stored MaxBid. With CurrentBid 50, increase 5 and stored MaxBid 58, a bid of 57
                ' is refused but, being at least 55, raises the current bid to 57; a bid of 60
                ' goes on to confirmation.
                If Val(component.Request("MaxBid", True)) < Val(strPoints) Or Val(component.Request("MaxBid", True)) <= Val(component.openNull(rsInvoice.Tables(0).Rows(0).Item("MaxBid"))) Then
                    If Val(component.Request("MaxBid", True)) >= CInt(strPoints) Then
                        control.ExecuteSQL(clsFunctions.enRecord.UpdateRec, "UPDATE AuctionAds SET CurrentBid='" & component.FixWord(component.Request("MaxBid", True)) & "', TotalBids=TotalBids+1 WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "' AND OldAd='0'")
                    End If
                    StringBlock.Send("<p class=""errorMsg"">" & component.LangText("Sorry, you have been out bidded.", True) & "</p>")
                    StringBlock.Send("<p align=""center"">" & component.insHref("auction.aspx?AdID=" & clsEncoding.UrlEncode(component.Request("AdID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), "Go Back", "", True, , , , , , True) & "</p>")
                Else
                    ' The confirmation shows the title, the posted maximum and the next current
                    ' bid. Its hidden fields carry AdID, CatID, ListUnder and MaxBid into the
                    ' Proceed step, which recomputes the current bid from the database.
                    StringBlock.Send("<b>" & component.LangText("Title", True) & "</b> " & strTitle & "<br/>")
                    StringBlock.Send("<b>" & component.LangText("Max Bid", True) & "</b> " & component.Format_Currency(component.Request("MaxBid", True)) & "<br/>")
                    StringBlock.Send("<b>" & component.LangText("Current Bid", True) & "</b> " & component.Format_Currency(strPoints) & "<br/>")
                    StringBlock.Send("<b>" & component.LangText("Note", True) & "</b> " & component.LangText("Shipping charges may apply depending on the seller and item you are ordering", True) & "<br/><br/>")

                    StringBlock.Send(component.startForm("auction.aspx?DoAction=Proceed", "BidForm", "post", False))
                    StringBlock.Send(component.insHidden("AdID", component.Request("AdID", True)))
                    StringBlock.Send(component.insHidden("CatID", component.Request("CatID", True)))
                    StringBlock.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))
                    StringBlock.Send(component.insHidden("MaxBid", component.Request("MaxBid", True)))
                    StringBlock.Send(component.insHidden("CurrentBid", CStr(strPoints)))
                    StringBlock.Send(component.InsButton("Confirm Bid", "javascript:document.BidForm.submit()", "", ""))
                    StringBlock.Send(component.endForm())
                End If
            End If
            rsInvoice.Dispose()

            USR_Auctions_Place_Bid = StringBlock.HTMLsource
        End If
    End Function

    Public Function USR_Auctions_Thanks() As String
        '***********************************************************************
        ' PURPOSE: Thank user for placing a bid
        '***********************************************************************
        USR_Auctions_Thanks = "<p align=""center"">" & component.LangText("You have successfully bidded on an item.", True) & "</p>"
    End Function

    Public Function PUB_Auctions_Newest(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        '***********************************************************************
        ' PURPOSE: Display newest auctions
        '***********************************************************************
        Dim StringBlock As New StringBlock
        Dim rsRecord As DataSet
        Dim intLoop As Integer = 0
        Dim strBold1 As String = ""
        Dim strBold2 As String = ""
        Dim strHighLight As String = ""
        Dim dbRow As DataRow

        ' Nothing is drawn unless AuctionEnable is "Enable". Data_Table_Reader builds the query
        ' for the newest intTop auctions.
        If component.Setup(GetModuleID, "AuctionEnable") = "Enable" Then
            rsRecord = New DataSet
            rsRecord = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, component.Data_Table_Reader(clsFunctions.enTable.Auctions, intTop))

            If rsRecord.Tables(0).Rows.Count > 0 Then
                StringBlock.Send(component.startTable(GetModuleID))
                ' The title shows the count, for example "Top ~~10~~ Newest Auctions" for 10, and
                ' the title bar links the module's RSS feed.
                StringBlock.Send(component.drawTitleBar("Top ~~" & CStr(intTop) & "~~ Newest Auctions", "4", "rss.aspx?DoAction=Auction", True))
                StringBlock.Send(component.startRow())
                StringBlock.Send(component.drawColumn(1, 0, "Title"))
                StringBlock.Send(component.drawColumn(2, 0, "Bids"))
                StringBlock.Send(component.drawColumn(3, 0, "Current Bid"))
                StringBlock.Send(component.drawColumn(4, 0, "Ending Date"))
                StringBlock.Send(component.endRow())

                For Each dbRow In rsRecord.Tables(0).Rows
                    intLoop = intLoop + 1

                    ' Bold and highlight are worked out for each row from the row's own BoldTitle
                    ' and Highlight values.
                    If component.openBoolean(dbRow.Item("BoldTitle")) = True Then
                        strBold1 = "<b>"
                        strBold2 = "</b>"
                    Else
                        strBold1 = ""
                        strBold2 = ""
                    End If

                    If component.openBoolean(dbRow.Item("Highlight")) = True Then
                        strHighLight = "TableBodyHighlight"
                    Else
                        strHighLight = ""
                    End If

                    StringBlock.Send(component.startRow())
                    StringBlock.Send(component.drawColumn(1, intLoop, strBold1 & component.insHref("auction.aspx?DoAction=Display&CatID=" & component.openNull(dbRow.Item("CatID")) & "&AdID=" & component.openNull(dbRow.Item("AdID")) & "&ListUnder=" & component.openNull(dbRow.Item("ListUnder")), component.openNull(dbRow.Item("Title")), "", False, "", "", "", "", "", True, "") & strBold2, , , , , , , , , strHighLight))
                    StringBlock.Send(component.drawColumn(2, intLoop, strBold1 & component.openNull(dbRow.Item("TotalBids")) & strBold2, , , , , , , , , strHighLight))
                    StringBlock.Send(component.drawColumn(3, intLoop, strBold1 & component.Format_Currency(component.openNull(dbRow.Item("CurrentBid"))) & strBold2, , , , , , , , , strHighLight))
                    StringBlock.Send(component.drawColumn(4, intLoop, strBold1 & component.openNull(dbRow.Item("EndDate")) & strBold2, , , , , , , , , strHighLight))
                    StringBlock.Send(component.endRow())
                Next

                StringBlock.Send(component.endTable())
                ' The "Read More" link to the auction page is added only when the list is shown on
                ' the home page.
                If fromHome = True Then
                    StringBlock.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("auction.aspx", "Read More", , True) & "</div>")
                End If
            End If

            rsRecord.Dispose()
        End If

        PUB_Auctions_Newest = StringBlock.HTMLsource
    End Function


    Public Function PUB_Auctions_Newest_Featured(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        '***********************************************************************
        ' PURPOSE: Display newest featured auctions
        '***********************************************************************
        Dim StringBlock As New StringBlock
        Dim rsRecord As DataSet
        Dim intLoop As Integer = 0
        Dim strBold1 As String = ""
        Dim strBold2 As String = ""
        Dim strHighLight As String = ""
        Dim dbRow As DataRow

        If component.Setup(GetModuleID, "AuctionEnable") = "Enable" Then
            rsRecord = New DataSet
            ' Adds a condition that keeps only auctions whose pricing row (PO) is featured, tied
            ' to the ad by UniqueID=AdID and limited to module '31'.
            rsRecord = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, component.Data_Table_Reader(clsFunctions.enTable.Auctions, intTop, , "PO.Featured='1' AND PO.UniqueID=AA.AdID AND PO.ModuleID='31'"))

            If rsRecord.Tables(0).Rows.Count > 0 Then
                StringBlock.Send(component.startTable(GetModuleID))
                ' Same table as PUB_Auctions_Newest, but the title bar has no RSS link.
                StringBlock.Send(component.drawTitleBar("Top ~~" & CStr(intTop) & "~~ Newest Featured Auctions", "4", , True))
                StringBlock.Send(component.startRow())
                StringBlock.Send(component.drawColumn(1, 0, "Title"))
                StringBlock.Send(component.drawColumn(2, 0, "Bids"))
                StringBlock.Send(component.drawColumn(3, 0, "Current Bid"))
                StringBlock.Send(component.drawColumn(4, 0, "Ending Date"))
                StringBlock.Send(component.endRow())

                For Each dbRow In rsRecord.Tables(0).Rows
                    intLoop = intLoop + 1

                    If component.openBoolean(dbRow.Item("BoldTitle")) = True Then
                        strBold1 = "<b>"
                        strBold2 = "</b>"
                    Else
                        strBold1 = ""
                        strBold2 = ""
                    End If

                    If component.openBoolean(dbRow.Item("Highlight")) = True Then
                        strHighLight = "TableBodyHighlight"
                    Else
                        strHighLight = ""
                    End If

                    StringBlock.Send(component.startRow())
                    StringBlock.Send(component.drawColumn(1, intLoop, strBold1 & component.insHref("auction.aspx?DoAction=Display&CatID=" & component.openNull(dbRow.Item("CatID")) & "&AdID=" & component.openNull(dbRow.Item("AdID")) & "&ListUnder=" & component.openNull(dbRow.Item("ListUnder")), component.openNull(dbRow.Item("Title")), "", False, "", "", "", "", "", True, "") & strBold2, , , , , , , , , strHighLight))
                    StringBlock.Send(component.drawColumn(2, intLoop, strBold1 & component.openNull(dbRow.Item("TotalBids")) & strBold2, , , , , , , , , strHighLight))
                    StringBlock.Send(component.drawColumn(3, intLoop, strBold1 & component.Format_Currency(component.openNull(dbRow.Item("CurrentBid"))) & strBold2, , , , , , , , , strHighLight))
                    StringBlock.Send(component.drawColumn(4, intLoop, strBold1 & component.openNull(dbRow.Item("EndDate")) & strBold2, , , , , , , , , strHighLight))
                    StringBlock.Send(component.endRow())
                Next

                StringBlock.Send(component.endTable())
                If fromHome = True Then
                    StringBlock.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("auction.aspx", "Read More", , True) & "</div>")
                End If
            End If

            rsRecord.Dispose()
        End If

        PUB_Auctions_Newest_Featured = StringBlock.HTMLsource
    End Function

    Public Function PUB_Auctions_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        '***********************************************************************
        ' PURPOSE: Display newest auctions in one row
        '***********************************************************************
        Dim StringBlock As New StringBlock
        Dim rsRecord As DataSet
        Dim intLoop As Integer = 0
        Dim dbRow As DataRow

        If component.Setup(GetModuleID, "AuctionEnable") = "Enable" Then

            rsRecord = New DataSet
            rsRecord = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, component.Data_Table_Reader(clsFunctions.enTable.Auctions, intTop))

            If rsRecord.Tables(0).Rows.Count > 0 Then
                For Each dbRow In rsRecord.Tables(0).Rows
                    ' One link per line, styled with the NewestSimple class. There is no table, so
                    ' bold and highlight are not applied.
                    StringBlock.Send(component.insHref("auction.aspx?DoAction=Display&CatID=" & component.openNull(dbRow.Item("CatID")) & "&AdID=" & component.openNull(dbRow.Item("AdID")) & "&ListUnder=" & component.openNull(dbRow.Item("ListUnder")), component.openNull(dbRow.Item("Title")), "", False, "NewestSimple") & "<br/>")
                Next

                If fromHome = True Then
                    StringBlock.Send(component.insHref("auction.aspx", "Read More", , True, "topmore"))
                End If
            End If
            rsRecord.Dispose()
        End If

        PUB_Auctions_Newest_Simple = StringBlock.HTMLsource
    End Function

    Public Function PUB_Auctions_Search(ByVal strPageName As String) As String
        '***********************************************************************
        ' PURPOSE: Auctions Search Engine
        '***********************************************************************
        Dim StringBlock As New StringBlock
        Dim intCount As Integer = 0
        Dim intPage, intList, intStart, intPerPage, intTotalPage, intLoop, intTotal As Integer
        Dim intTotalMatch As Integer = 0
        Dim rsSearch As DataSet
        Dim strSearchSQL As String = ""

        ' The search runs only when Keywords or UserID is given. When both are present, Keywords
        ' wins and UserID is ignored for the query, though both still go into the page links.
        If component.Request("Keywords", True) <> "" Or component.Request("UserID", True) <> "" Then
            rsSearch = New DataSet
            If component.Request("Keywords", True) <> "" Then
                ' Keyword search matches the title or description of approved primary rows in the
                ' current portal, with the custom-field join and conditions added, latest ending
                ' first.
                strSearchSQL = "SELECT * FROM AuctionAds AS AA" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE AA.Approved='1' AND AA.PortalID='" & component.intPortalID & "' AND AA.AdID=AA.LinkID AND (AA.Description LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR AA.Title LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%')" & component.Custom_Fields_Where_Clause(GetModuleID, "AA.AdID") & " ORDER BY AA.EndDate DESC"
            Else
                strSearchSQL = "SELECT * FROM AuctionAds AS AA" & component.Custom_Fields_Select_Clause(GetModuleID) & " WHERE AA.UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND AA.Approved='1' AND AA.PortalID='" & component.intPortalID & "' AND AA.AdID=AA.LinkID" & component.Custom_Fields_Where_Clause(GetModuleID, "AA.AdID") & " ORDER BY AA.EndDate DESC"
            End If

            rsSearch = control.ExecuteSQL(clsFunctions.enRecord.SelectRec, strSearchSQL)

            intPage = Val(component.Request("Page", True))
            ' Same paging arithmetic as the other lists: RecPerAPage 10 gives intPerPage 9, so
            ' page 2 starts at row 10.
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotalMatch = rsSearch.Tables(0).Rows.Count
            intTotalPage = If(intPerPage > 0, intTotalMatch / intPerPage, 0)
            If intTotalMatch Mod 20 <> 0 Then intTotalPage = intTotalPage
            If intPage <= 1 Then
                intStart = 0
                intPage = 1
            Else
                intStart = (intPage * intPerPage) - intPerPage + intPage - 1
            End If

            intList = intStart + intPerPage
            ' Clamps the last index to the final match: with 15 matches on page 2, intList drops
            ' from 19 to 14.
            If intTotalMatch <= intList Then intList = intTotalMatch - 1

            If rsSearch.Tables(0).Rows.Count > 0 Then
                ' Shows the range in one-based numbers. In the 15-match example, page 2 reads
                ' "Search Results 11 - 15 of about 15".
                StringBlock.Send("<div style=""width:100%"" class=""TableTitle"">" & component.LangText("Search Results", True) & " " & CStr((intStart + 1)) & " - " & CStr((intList + 1)) & " " & component.LangText("of about", True) & " " & CStr(intTotalMatch) & "</div><br/>")

                For intLoop = intStart To intList
                    If rsSearch.Tables(0).Rows.Count = intLoop Then Exit For
                    StringBlock.Send("<b>" & component.insHref("auction.aspx?DoAction=Display&AdID=" & component.openNull(rsSearch.Tables(0).Rows(intLoop).Item("AdID")) & "&CatID=" & component.openNull(rsSearch.Tables(0).Rows(intLoop).Item("CatID")), component.openNull(rsSearch.Tables(0).Rows(intLoop).Item("Title")), "", False, "SearchTitle", "", "", "", "", True, "") & "</b><br/>")

                    ' An ad with an empty description shows a translated "(No Description
                    ' Available)" line instead.
                    If component.openNull(rsSearch.Tables(0).Rows(intLoop).Item("Description")) <> "" Then
                        StringBlock.Send(component.openNull(rsSearch.Tables(0).Rows(intLoop).Item("Description")) & "<br/>")
                    Else
                        StringBlock.Send(component.LangText("(No Description Available)", True) & "<br/>")
                    End If

                    ' A second link shows the ad's full address, built from the site domain and
                    ' formatted by FormatHref, as the link text.
                    StringBlock.Send(component.insHref("auction.aspx?DoAction=Display&AdID=" & component.openNull(rsSearch.Tables(0).Rows(intLoop).Item("AdID")) & "&CatID=" & component.openNull(rsSearch.Tables(0).Rows(intLoop).Item("CatID")), component.FormatHref(component.GetSiteDomain & "auction.aspx?DoAction=Display&AdID=" & component.openNull(rsSearch.Tables(0).Rows(intLoop).Item("AdID")) & "&CatID=" & component.openNull(rsSearch.Tables(0).Rows(intLoop).Item("CatID"))), "", False, "SearchURL") & "<br/>")
                    ' Val turns an empty Visits value into 0 for display.
                    StringBlock.Send("<span class=""SearchVisits"">" & component.LangText("Visits:", True) & " " & Val(component.openNull(rsSearch.Tables(0).Rows(intLoop).Item("Visits"))) & "</span>")
                    StringBlock.Send("<br/><br/>")
                    intCount = intCount + 1
                Next

                ' The page links repeat both Keywords and UserID, so the same search is run again
                ' on every page.
                StringBlock.Send(component.PageList(intTotalMatch, intPerPage, intPage, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&"))
            Else
                StringBlock.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.", True) & "</p>")
            End If

            rsSearch.Dispose()
        End If

        PUB_Auctions_Search = StringBlock.HTMLsource
    End Function

End Class
