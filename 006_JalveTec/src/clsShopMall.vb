Imports System.Web

''' <summary>
''' Builds the shop pages for module 41 as HTML strings, each method filling its own StringBlock and
''' returning its HTMLsource. The USR_ methods read request values and render public pages, the PUB_
''' methods render fragments that other methods and pages reuse, and the ADM_ methods build and save
''' the admin product editor. Data is read through control.ExecuteSQL from ShopProducts, Categories,
''' CustomFields, CustomFieldOptions and Uploads, and written through component.UpdateRecord.
''' ADM_Product_Modify packs a product's custom fields into one hidden string that
''' ADM_Product_Custom_Save unpacks on save, so the two must keep the same layout.
''' </summary>
Public Class clsShopMall
    Dim context As HttpContext = HttpContext.Current
    ''' <summary>
    ''' Runs every query in this class; each call passes 1 as the first argument, and callers read
    ''' the first table of the DataSet that comes back.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Supplies request access, FixWord escaping before values are quoted into SQL, number and
    ''' currency formatting, module settings and the HTML helper methods used throughout.
    ''' </summary>
    Dim component As New clsFunctions

    ''' <summary>
    ''' Module number of the shop. It goes into ShopProducts WHERE clauses, setup lookups and hidden
    ''' ModuleID inputs, and it is wrapped in pipes ("|41|") when matched against the CustomFields
    ''' ModuleIDs column.
    ''' </summary>
    Const GetModuleID As Long = 41

#Region "Public Functions"

#End Region

#Region "User Functions"

    ''' <summary>
    ''' Returns the options form for the request's ProductID with its Continue button turned on, or
    ''' an empty string when no product row matches. The list item's Add to Cart button requests
    ''' shopmall.aspx with DoAction=CompleteCustom and Qty, and the result is loaded into the
    ''' completeCustom div. Unlike USR_Shopmall_Display, this lookup filters on neither ModuleID nor
    ''' Active.
    ''' </summary>
    Public Function USR_ShopMall_Custom_Complete() As String
        Dim sSQL As String
        Dim objData As New DataSet
        Dim strData As String

        ' Only the inventory flags and recurring cycle are needed here, because
        ' USR_Shopmall_Display_Options runs its own custom-field lookup and builds the rest of the
        ' form.
        sSQL = "SELECT UseInventory,Inventory,RecurringCycle FROM ShopProducts WHERE ProductID='" & component.FixWord(component.Request("ProductID")) & "'"
        objData = control.ExecuteSQL(1, sSQL)

        If objData.Tables(0).Rows.Count > 0 Then
            ' The unescaped request ProductID is passed on. USR_Shopmall_Display_Options escapes
            ' it for its own query and uses it as given in the hidden ProductID input and in the
            ' Verify function name.
            strData = USR_Shopmall_Display_Options(component.Request("ProductID"), component.openBoolean(objData.Tables(0).Rows(0).Item("UseInventory")), component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("Inventory"))), component.openNull(objData.Tables(0).Rows(0).Item("RecurringCycle")), True)
        Else
            strData = ""
        End If

        Return strData
    End Function
    ''' <summary>
    ''' Shop landing page: the category layout first, then a newest-products table when the setting
    ''' is exactly "Yes".
    ''' </summary>
    Public Function USR_Shopmall_Main() As String
        Dim strOutput As New StringBlock

        strOutput.Send(component.Category_Layout_Load(GetModuleID, "shopmall.aspx"))

        If component.Setup(GetModuleID, "ShopMallDisplayNewest") = "Yes" Then
            ' Ten rows, with fromHome False so no Read More link is added. The literal goes to a
            ' ByRef parameter, so nothing is written back.
            strOutput.Send(PUB_Shopmall_Newest(10, False))
        End If

        Return strOutput.HTMLsource
    End Function
    ''' <summary>
    ''' Lists the active products of the requested category, one page at a time, as
    ''' PUB_Product_List_Item blocks. Shared categories show products from every portal, and
    ''' unshared ones show only the current portal's products. The whole listing sits inside the
    ''' completeCustom div, so a product with custom fields can swap the listing for its options
    ''' form.
    ''' </summary>
    Public Function USR_Shopmall_Category() As String
        Dim strOutput As New StringBlock

        Dim iCurrentPage As Integer = 0
        Dim iFirstRecordID As Integer = 0
        Dim iRowCount As Integer = 0
        Dim iRecordsPerPage As Integer = 0
        Dim iRecordCount As Integer = 0
        Dim iPageCount As Integer = 0
        Dim iLastRecordID As Integer = 0
        Dim iCount As Integer
        Dim dAmount As Double = 0

        Dim sSQL As String
        Dim objData As DataSet

        ' This id must match the 'completeCustom' target that PUB_Product_List_Item passes to
        ' ajaxLoadPage; that call replaces everything inside this div.
        strOutput.Send("<div id=""completeCustom"">")
        strOutput.Send(component.Category_Layout_Load(GetModuleID, "shopmall.aspx"))

        objData = New DataSet
        ' The OR pair repeats the CatID test so that the portal check applies only to unshared
        ' categories. Upload_SQL_Select adds the column that is read as FileName for the list
        ' image. Ordering by ProductName keeps page boundaries stable between requests.
        sSQL = "SELECT SP.ProductID,SP.ProductName,SP.ShortDesc,SP.SalePrice,SP.UnitPrice,SP.RecurringPrice,SP.RecurringCycle,SP.Handling,SP.Inventory,SP.UseInventory,CAT.CatID,CAT.ListUnder," & component.Upload_SQL_Select("SP.ProductID", GetModuleID, "1") & " FROM ShopProducts AS SP, Categories AS CAT WHERE SP.ModuleID='" & GetModuleID & "' AND SP.CatID=CAT.CatID AND SP.Active='1' AND (CAT.CatID='" & component.FixWord(component.Request("CatID")) & "' AND CAT.Sharing='1' OR CAT.CatID='" & component.FixWord(component.Request("CatID")) & "' AND CAT.Sharing='0' AND SP.PortalID='" & component.intPortalID & "') ORDER BY SP.ProductName"
        objData = control.ExecuteSQL(1, sSQL)

        ' A missing Page value, or a page number of 1 or less, lands on the first page through the
        ' check that follows.
        iCurrentPage = component.Format_Double(component.Request("Page"))
        ' One less than the rows-per-page setting of module 992, because the loop below includes
        ' both ends. A setting of 10 gives 9, and page 1 then covers rows 0 through 9, which is
        ' ten rows.
        iRecordsPerPage = component.Format_Double(component.Setup(992, "RecPerAPage")) - 1
        iRecordCount = objData.Tables(0).Rows.Count
        iPageCount = If(iRecordsPerPage > 0, iRecordCount / iRecordsPerPage, 0)
        If iRecordCount Mod 20 <> 0 Then
            iPageCount = iPageCount
        End If

        If iCurrentPage <= 1 Then
            iFirstRecordID = 0
            iCurrentPage = 1
        Else
            ' Works out to (page - 1) * (iRecordsPerPage + 1). With iRecordsPerPage 9, page 2
            ' gives 18 - 9 + 2 - 1 = 10 and page 3 gives 20, so each page starts right after the
            ' previous one ends.
            iFirstRecordID = (iCurrentPage * iRecordsPerPage) - iRecordsPerPage + iCurrentPage - 1
        End If
        ' The last index is inclusive. With 25 rows and iRecordsPerPage 9, page 3 runs from 20 to
        ' 29, and the clamp that follows cuts this to 24.
        iLastRecordID = (iFirstRecordID + iRecordsPerPage)
        ' The clamp applies only when the count is strictly less, so with 19 rows page 2 keeps a
        ' last index of 19. The exit test inside the loop catches that index.
        If iRecordCount < iLastRecordID Then iLastRecordID = iRecordCount - 1

        If objData.Tables(0).Rows.Count > 0 Then
            For iCount = iFirstRecordID To iLastRecordID
                ' Stops before reading a row index equal to the row count, which happens when the
                ' count equals iLastRecordID.
                If objData.Tables(0).Rows.Count = iCount Then Exit For
                iRowCount = iRowCount + 1
                ' Each DB value passes through openNull before use, and prices and handling also
                ' pass through Format_Double, so null columns reach the list item as strings or
                ' numbers.
                strOutput.Send(PUB_Product_List_Item(component.openNull(objData.Tables(0).Rows(iCount).Item("ProductID")), component.openNull(objData.Tables(0).Rows(iCount).Item("ProductName")), component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("UnitPrice"))), component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("SalePrice"))), component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("RecurringPrice"))), component.openNull(objData.Tables(0).Rows(iCount).Item("RecurringCycle")), component.openNull(objData.Tables(0).Rows(iCount).Item("ShortDesc")), component.openBoolean(objData.Tables(0).Rows(iCount).Item("UseInventory")), component.openNull(objData.Tables(0).Rows(iCount).Item("Inventory")), component.openNull(objData.Tables(0).Rows(iCount).Item("FileName")), component.openNull(objData.Tables(0).Rows(iCount).Item("CatID")), component.openNull(objData.Tables(0).Rows(iCount).Item("ListUnder")), component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("Handling")))))
            Next
        End If
        objData.Dispose()

        ' The base URL keeps CatID and ListUnder and ends in "&" so that PageList can append its
        ' own parameter after it.
        strOutput.Send(component.PageList(iRecordCount, iRecordsPerPage, iCurrentPage, "shopmall.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder")) & "&"))
        strOutput.Send("</div>")

        Return strOutput.HTMLsource
    End Function
    ''' <summary>
    ''' Renders one product as its own form named frmProduct plus the product ID, posting to
    ''' addcart.aspx. The form holds the image, prices, sale discount, handling fee, stock state, a
    ''' quantity picker and the cart and wish-list buttons. The name is unique per product so that
    ''' several forms can share a page and each button can reach its own form's Quantity. Called by
    ''' USR_Shopmall_Category and USR_Shopmall_Sales.
    ''' </summary>
    Public Function PUB_Product_List_Item(ByVal sProductID As String, ByVal sProductName As String, ByVal sUnitPrice As Double, ByVal sSalePrice As Double, ByVal sRecurringPrice As Double, ByVal sRecurringCycle As String, ByVal sDescription As String, ByVal bUseInv As Boolean, ByVal sInventory As String, ByVal sImage As String, ByVal sCatID As String, ByVal sListUnder As String, ByVal sHandling As Double) As String
        Dim strOutput As New StringBlock

        ' The details link carries the category so that the detail page's ContinueURL can lead
        ' back to the same listing.
        Dim strDetailsURL As String = "shopmall.aspx?DoAction=Display&ProductID=" & clsEncoding.UrlEncode(sProductID) & "&CatID=" & clsEncoding.UrlEncode(sCatID) & "&ListUnder=" & clsEncoding.UrlEncode(sListUnder)

        Dim sDiffAmount As Double = 0
        Dim dSavePercent As Double = 0
        Dim strFavoriteURL As String = ""

        Dim iCount As Integer
        Dim sSQL As String
        Dim objData As DataSet

        Dim bHasCustomFields As Boolean = False

        objData = New DataSet
        ' ModuleIDs, PortalIDs and UniqueIDs hold pipe-delimited lists, so wrapping each value in
        ' pipes makes matches exact. For example, '%|4|%' does not match a stored '|41|'.
        sSQL = "SELECT * FROM CustomFields WHERE ModuleIDs LIKE '%|" & GetModuleID & "|%' AND PortalIDs LIKE '%|" & component.intPortalID & "|%' AND UniqueIDs LIKE '%|" & sProductID & "|%'"
        objData = control.ExecuteSQL(1, sSQL)
        If objData.Tables(0).Rows.Count > 0 Then
            ' The START call, the per-field checks and the END call together emit one script
            ' function named Verify plus the product ID for form frmShopMall; the three calls must
            ' stay in this order.
            strOutput.Send(component.Verify_Form("frmShopMall", "", "", "", "START", "", "", "Verify" & sProductID))
            strOutput.Send(component.Verify_Form_Custom("frmShopMall", GetModuleID, sProductID))
            strOutput.Send(component.Verify_Form("frmShopMall", "", "", "", "END", "", "", "Verify" & sProductID))
            ' Decides the Add to Cart behaviour below: when the product has custom fields, the
            ' button loads the options form instead of submitting this form directly.
            bHasCustomFields = True
        End If
        objData.Dispose()

        'Start form
        strOutput.Send(component.startForm("addcart.aspx", "frmProduct" & sProductID))
        ' addcart.aspx receives these hidden values, and ContinueURL sends the shopper back to
        ' this category listing.
        strOutput.Send(component.insHidden("ProductID", sProductID))
        strOutput.Send(component.insHidden("ModuleID", GetModuleID))
        strOutput.Send(component.insHidden("ContinueURL", "shopmall.aspx?CatID=" & clsEncoding.UrlEncode(sCatID) & "&ListUnder=" & clsEncoding.UrlEncode(sListUnder)))

        strOutput.Send("<table width=""100%"">")
        strOutput.Send("<tr>")

        'Product Image
        If LCase(Right(sImage, 4)) = ".gif" Or LCase(Right(sImage, 4)) = ".jpg" Or LCase(Right(sImage, 5)) = ".jpeg" Or LCase(Right(sImage, 4)) = ".png" Or LCase(Right(sImage, 4)) = ".bmp" Then
            strOutput.Send("<td width=""125"" align=""center"">")
            strOutput.Send(component.insHref(strDetailsURL, component.LoadImage(sImage, GetModuleID, 1), "", False) & "<br/>")
            strOutput.Send(component.insHref(strDetailsURL, "See details"))
            strOutput.Send("</td>")
        Else
            strOutput.Send("<td width=""1""></td>")
        End If

        'Product name and price
        strOutput.Send("<td valign=""top"">")
        strOutput.Send(component.insHref(strDetailsURL, sProductName, "", False, "SMProductTitle"))

        If sDescription <> "" Then
            strOutput.Send("<br/>")
            strOutput.Send(sDescription)
        End If

        strOutput.Send("<br/>")
        strOutput.Send("<hr size=""1""/>")

        strOutput.Send("<span class=""SMUnitPrice"">" & component.LangText("Price:", True) & " ")
        ' A product counts as on sale only when SalePrice is above 0 and below UnitPrice, so a
        ' sale price of 0 means no sale. When it is on sale, the regular price is struck through.
        If (component.Format_Double(sSalePrice) < component.Format_Double(sUnitPrice)) And (sSalePrice > 0) Then strOutput.Send("<s>")
        strOutput.Send(component.Pricing_Long_Price(sUnitPrice, sRecurringPrice, sRecurringCycle))
        If (component.Format_Double(sSalePrice) < component.Format_Double(sUnitPrice)) And (sSalePrice > 0) Then strOutput.Send("</s>")
        strOutput.Send("</span>")

        If (component.Format_Double(sSalePrice) < component.Format_Double(sUnitPrice)) And (sSalePrice > 0) Then
            strOutput.Send("<br />")
            strOutput.Send("<span class=""SMSalePrice"">" & component.LangText("Sale Price:", True) & " ")
            strOutput.Send(component.Pricing_Long_Price(sSalePrice, sRecurringPrice, sRecurringCycle))
            sDiffAmount = sUnitPrice - sSalePrice
            ' With a unit price of 30 and a sale price of 20, the difference is 10 and the saving
            ' is 100 - 66.67 = 33.33, which FormatNumber rounds to 33.
            dSavePercent = component.Format_Double(FormatNumber(100 - (((sSalePrice / sUnitPrice) * 100)), 0))
            strOutput.Send("</span> (-" & component.Format_Currency(sDiffAmount) & "), " & component.LangText("save", True) & " " & dSavePercent & "%")
            ' With a recurring price, the discount applies to the one-time amount only, so the
            ' text says it is "on the setup".
            If sRecurringPrice > 0 Then strOutput.Send(" " & component.LangText("on the setup", True))
        End If

        If (component.Format_Double(sHandling) > 0) Then strOutput.Send(" + " & component.Format_Currency(sHandling) & " " & component.LangText("Handling Fee", True))

        ' Tracked stock at 0 shows only the Out of Stock label. No quantity field, cart button or
        ' wish-list button is rendered.
        If bUseInv And component.Format_Double(sInventory) = 0 Then
            strOutput.Send("<br/><span class=""SMNoStock"">" & component.LangText("Out of Stock", True) & "</span>")
        Else
            strOutput.Send("<table width=""100%"" cellpadding=""0"" cellspacing=""0"">")

            If bUseInv Then
                strOutput.Send("<tr>")
                strOutput.Send("<td class=""SMQuantity"">" & component.LangText("Quantity", True) & "&nbsp;</td>")

                strOutput.Send("<td width=""100%"" nowrap=""nowrap"">")
                strOutput.Send("<select name=""Quantity"">")
                ' Offers 1 to 20 but stops at the stock count: stock 3 gives options 1, 2 and 3,
                ' while stock 50 gives 1 through 20.
                For iCount = 1 To 20
                    strOutput.Send("<option value=""" & iCount & """>" & iCount & "</option>")

                    If iCount = component.Format_Double(sInventory) Then Exit For
                Next
                strOutput.Send("</select>")
                strOutput.Send("</td>")
                strOutput.Send("</tr>")
            Else
                ' Untracked stock posts a fixed quantity of 1, and the ajax button below reads
                ' this hidden field's value in the same way.
                strOutput.Send(component.insHidden("Quantity", "1"))
            End If

            strOutput.Send("<tr>")
            strOutput.Send("<td colspan=""2"">")
            strOutput.Send("</td>")
            strOutput.Send("</tr><tr>")
            strOutput.Send("<td colspan=""2""><br/>")

            strOutput.Send("<table cellpadding=""0"" cellspacing=""0"">")
            strOutput.Send("<tr>")
            strOutput.Send("<td>")
            If bHasCustomFields Then
                ' Reads the form's Quantity at click time and adds it to the URL as Qty.
                ' USR_Shopmall_Display_Options then carries that value in a hidden field instead
                ' of asking for the quantity again. The product, category and ListUnder are
                ' URL-encoded so that the options form can rebuild its ContinueURL.
                strOutput.Send(component.InsButton("Add to Cart", "javascript:ajaxLoadPage('shopmall.aspx?DoAction=CompleteCustom&ProductID=" & clsEncoding.UrlEncode(sProductID) & "&CatID=" & clsEncoding.UrlEncode(sCatID) & "&ListUnder=" & clsEncoding.UrlEncode(sListUnder) & "&Qty='+document.frmProduct" & sProductID & ".Quantity.value,'completeCustom');", , , , , "Buy_" & sProductID))
            Else
                ' Products without custom fields skip the options step and post this form straight
                ' to addcart.aspx.
                strOutput.Send(component.InsButton("Add to Cart", "javascript:document.frmProduct" & sProductID & ".submit()", , , , , "Buy_" & sProductID))
            End If
            strOutput.Send("</td>")
            strOutput.Send("<td style=""padding-left: 20px;"">")
            ' Logged-in users go straight to favorites.aspx. The inner value, colon and inner
            ' ampersand included, is URL-encoded as one piece, so "&ModuleID=" stays inside
            ' PageURL instead of becoming a separate parameter.
            If component.Session_User_Name <> "" Then
                strFavoriteURL = "favorites.aspx?ModuleID=" & GetModuleID & "&PageURL=" & clsEncoding.UrlEncode("WISHLIST:" & sProductID & "&ModuleID=" & GetModuleID)
            Else
                ' Anonymous users are sent to login with a comebackto URL. The return URL uses the
                ' parameter FavoritePageURL, where the logged-in branch uses PageURL.
                strFavoriteURL = "login.aspx?comebackto=" & clsEncoding.UrlEncode("favorites.aspx?ModuleID=" & GetModuleID & "&FavoritePageURL=WISHLIST:" & sProductID & "&ModuleID=" & GetModuleID)
            End If
            ' The wish-list button is hidden only when the setting is exactly "No", so a missing
            ' or empty setting still shows it.
            If Not (component.Setup(GetModuleID, "ShopMallWishList") = "No") Then strOutput.Send(component.InsButton("Add to wish list", strFavoriteURL, , , , , "WishList_" & sProductID))
            strOutput.Send("</td>")
            strOutput.Send("</tr>")
            strOutput.Send("</table>")

            strOutput.Send("</td>")
            strOutput.Send("</tr>")
            strOutput.Send("</table>")
        End If

        strOutput.Send("</td>")
        strOutput.Send("</tr>")
        strOutput.Send("</table><br/><br/>")

        ' Closes the frmProduct form opened after the custom-field check; everything between the
        ' two calls is posted to addcart.aspx.
        strOutput.Send(component.endForm())

        Return strOutput.HTMLsource
    End Function


    ''' <summary>
    ''' Full product page. It first sends the recommendation email when DoAction is Recommend, then
    ''' loads the product by module, ID and Active flag. A missing or disabled product gives an
    ''' error and a back link. Otherwise the page shows details, the options form, its own Add to
    ''' Cart button, a sale badge and related products, and the feedback call runs last in both
    ''' cases.
    ''' </summary>
    Public Function USR_Shopmall_Display() As String
        Dim strOutput As New StringBlock

        Dim iCount As Integer
        Dim objData, objData2 As DataSet
        Dim dSavePercent As Double = 0
        Dim bBuyIt As Boolean = True
        Dim r() As String = Nothing
        Dim strFavoriteURL As String = ""
        Dim clsComm As New clsComments
        Dim iRelated As Long = 0

        If component.Request("DoAction") = "Recommend" Then
            ' The thank-you message from the recommendation is placed above the product details.
            strOutput.Send(USR_Shopmall_Recommend())
        End If

        objData = New DataSet
        ' Active='1' hides products that ADM_Product_Save stored as inactive, which happens when
        ' the admin ticked Disabled.
        objData = control.ExecuteSQL(1, "SELECT SP.* FROM ShopProducts AS SP WHERE SP.ModuleID='" & GetModuleID & "' AND SP.ProductID='" & component.FixWord(component.Request("ProductID")) & "' AND SP.Active='1'")

        If objData.Tables(0).Rows.Count = 0 Then
            strOutput.Send("<p class=""errorMsg"">" & component.LangText("Sorry you have requested an invalid product or the product has been disabled.", True) & "</p>")
            strOutput.Send("<p align=""center"">" & component.insHref("shopmall.aspx", "Go Back") & "</p>")

        Else
            ' Emits the Verify plus product ID script for form frmShopMall, which
            ' USR_Shopmall_Display_Options emits further down. The Add to Cart button below calls
            ' this function by the same name.
            strOutput.Send(component.Verify_Form("frmShopMall", "", "", "", "START", "", "", "Verify" & component.openNull(objData.Tables(0).Rows(0).Item("ProductID"))))
            strOutput.Send(component.Verify_Form_Custom("frmShopMall", GetModuleID, component.openNull(objData.Tables(0).Rows(0).Item("ProductID"))))
            strOutput.Send(component.Verify_Form("frmShopMall", "", "", "", "END", "", "", "Verify" & component.openNull(objData.Tables(0).Rows(0).Item("ProductID"))))

            strOutput.Send(component.drawHeading(component.openNull(objData.Tables(0).Rows(0).Item("ProductName"))))

            strOutput.Send("<table width=""100%"" cellpadding=""5"" align=""center"" id=""ProductDetTable"">")
            strOutput.Send("<tr>")
            strOutput.Send("<td valign=""top"" id=""ProductDetImages"">")
            strOutput.Send(component.Upload_Image_Display_Col(component.openNull(objData.Tables(0).Rows(0).Item("ProductID")), GetModuleID))
            strOutput.Send("</td>")
            strOutput.Send("<td width=""100%"" valign=""top"">" & component.openNull(objData.Tables(0).Rows(0).Item("Description")))
            strOutput.Send("<br/><br/><span class=""DetailCaption"">" & component.LangText("Details", True) & "</span><br/><hr width=""100%"" size=""1""/>")

            strOutput.Send("<table width=""100%"" align=""center"">")

            ' Manufacturer, model and SKU rows are each shown only when their value is non-empty.
            If component.openNull(objData.Tables(0).Rows(0).Item("Manufacture")) <> "" Then
                strOutput.Send("<tr>")
                strOutput.Send("<td width=""30%"" valign=""top"">" & component.LangText("Manufacturer", True) & "</td>")
                strOutput.Send("<td width=""70%"" valign=""top"">" & component.openNull(objData.Tables(0).Rows(0).Item("Manufacture")) & "</td>")
                strOutput.Send("</tr>")
            End If

            If component.openNull(objData.Tables(0).Rows(0).Item("ModelNumber")) <> "" Then
                strOutput.Send("<tr>")
                strOutput.Send("<td width=""30%"" valign=""top"">" & component.LangText("Model", True) & "</td>")
                strOutput.Send("<td width=""70%"" valign=""top"">" & component.openNull(objData.Tables(0).Rows(0).Item("ModelNumber")) & "</td>")
                strOutput.Send("</tr>")
            End If

            If component.openNull(objData.Tables(0).Rows(0).Item("SKU")) <> "" Then
                strOutput.Send("<tr>")
                strOutput.Send("<td width=""30%"" valign=""top"">" & component.LangText("SKU", True) & "</td>")
                strOutput.Send("<td width=""70%"" valign=""top"">" & component.openNull(objData.Tables(0).Rows(0).Item("SKU")) & "</td>")
                strOutput.Send("</tr>")
            End If

            'Inventory
            If component.openBoolean(objData.Tables(0).Rows(0).Item("UseInventory")) Then
                strOutput.Send("<tr>")
                strOutput.Send("<td width=""30%"" valign=""top"">" & component.LangText("Quantity in stock", True) & "</td>")
                strOutput.Send("<td width=""70%"" valign=""top"">")
                If component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("Inventory"))) = 0 Then
                    strOutput.Send(component.LangText("Out of Stock", True))
                    bBuyIt = False
                Else
                    ' The stock count is wrapped in ~~ inside the text given to LangText, the same
                    ' pattern used in the newest-products title.
                    strOutput.Send(component.LangText("~~" & component.openNull(objData.Tables(0).Rows(0).Item("Inventory")) & "~~  item(s) available"))
                End If
                strOutput.Send("</td>")
                strOutput.Send("</tr>")
            End If

            'Weight
            If component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("ItemWeight"))) <> 0 Then
                strOutput.Send("<tr>")
                strOutput.Send("<td width=""30%"" valign=""top"">" & component.LangText("Weight", True) & "</td>")
                strOutput.Send("<td width=""70%"" valign=""top"">" & component.openNull(objData.Tables(0).Rows(0).Item("ItemWeight")) & " " & component.openNull(objData.Tables(0).Rows(0).Item("WeightType")) & "</td>")
                strOutput.Send("</tr>")
            End If

            'Dimensions
            If (component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("DimH"))) <> 0) And (component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("DimW"))) <> 0) And (component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("DimL"))) <> 0) Then
                strOutput.Send("<tr>")
                strOutput.Send("<td width=""30%"" valign=""top"">" & component.LangText("Dimensions (L+W+H)", True) & "</td>")
                strOutput.Send("<td width=""70%"" valign=""top"">" & component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("DimL"))) & " x " & component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("DimW"))) & " x " & component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("DimH"))) & "</td>")
                strOutput.Send("</tr>")
            End If

            strOutput.Send("<tr>")
            strOutput.Send("<td width=""30%"" valign=""top"">" & component.LangText("Price", True) & "</td>")
            strOutput.Send("<td width=""70%"" valign=""top"">")
            ' On sale, only the sale price is printed here, unlike the list item, which strikes
            ' through the unit price. The rounded saving percent is kept for the badge below; off
            ' sale, dSavePercent stays 0 and no badge is drawn.
            If ((component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("SalePrice"))) < component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("UnitPrice")))) And (component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("SalePrice"))) > 0)) Then
                dSavePercent = component.Format_Double(FormatNumber(100 - (((component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("SalePrice"))) / component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("UnitPrice")))) * 100)), 0))
                strOutput.Send(component.Pricing_Long_Price(component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("SalePrice"))), component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("RecurringPrice"))), component.openNull(objData.Tables(0).Rows(0).Item("RecurringCycle"))))
            Else
                strOutput.Send(component.Pricing_Long_Price(component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("UnitPrice"))), component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("RecurringPrice"))), component.openNull(objData.Tables(0).Rows(0).Item("RecurringCycle"))))
            End If
            If (component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("Handling"))) > 0) Then strOutput.Send(" + " & component.Format_Currency(component.openNull(objData.Tables(0).Rows(0).Item("Handling"))) & " " & component.LangText("Handling Fee", True))
            strOutput.Send("</td>")
            strOutput.Send("</tr>")
            strOutput.Send("</table>")

            ' Passes False for showBuyButton because this page draws its own Add to Cart button
            ' next.
            strOutput.Send(USR_Shopmall_Display_Options(component.openNull(objData.Tables(0).Rows(0).Item("ProductID")), component.openBoolean(objData.Tables(0).Rows(0).Item("UseInventory")), component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("Inventory"))), component.openNull(objData.Tables(0).Rows(0).Item("RecurringCycle")), False))

            If component.Session_User_Name <> "" Then
                strFavoriteURL = "favorites.aspx?ModuleID=" & GetModuleID & "&PageURL=" & clsEncoding.UrlEncode("WISHLIST:" & component.openNull(objData.Tables(0).Rows(0).Item("ProductID")) & "&ModuleID=" & GetModuleID)
            Else
                strFavoriteURL = "login.aspx?comebackto=" & clsEncoding.UrlEncode("favorites.aspx?ModuleID=" & GetModuleID & "&FavoritePageURL=WISHLIST:" & component.openNull(objData.Tables(0).Rows(0).Item("ProductID")) & "&ModuleID=" & GetModuleID)
            End If

            ' bBuyIt is false only when stock is tracked and at 0.
            If bBuyIt Then
                strOutput.Send("<table cellpadding=""0"" cellspacing=""0"">")
                strOutput.Send("<tr>")
                strOutput.Send("<td>")
                ' The button runs the Verify plus product ID script emitted above. That script
                ' checks the custom fields of form frmShopMall.
                strOutput.Send(component.InsButton("Add to Cart", "javascript:Verify" & component.openNull(objData.Tables(0).Rows(0).Item("ProductID")) & "()"))
                strOutput.Send("</td>")
                strOutput.Send("<td style=""padding-left: 20px;"">")
                If Not (component.Setup(GetModuleID, "ShopMallWishList") = "No") Then strOutput.Send(component.InsButton("Add to wish list", strFavoriteURL))
                strOutput.Send("</td>")
                strOutput.Send("</tr>")
                strOutput.Send("</table>")
            Else
                ' An out-of-stock product can still be added to the wish list.
                If Not (component.Setup(GetModuleID, "ShopMallWishList") = "No") Then strOutput.Send(component.InsButton("Add to wish list", strFavoriteURL))
            End If
            ' Closes the description cell opened after the image column.
            strOutput.Send("</td>")

            ' The sale badge shows unless the setting is exactly "No". It uses dSavePercent from
            ' the price block, so it must come before the related-products loop, which overwrites
            ' that variable.
            If (component.Setup(GetModuleID, "ShopMallSaleImage") <> "No") Then
                If (component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("SalePrice"))) < component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("UnitPrice")))) And (component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("SalePrice"))) > 0) Then
                    strOutput.Send("<td valign=""top"">")
                    strOutput.Send("<div style=""width:57px;height:57px;text-align:center;background-image: url(/images/admin/save_money.gif);""><br/><br/>" & dSavePercent & "%</div>")
                    strOutput.Send("</td>")
                End If
            End If
            strOutput.Send("</tr>")
            strOutput.Send("</table>")

            ' AssocID is the comma-separated product list the editor keeps in its hidden AssocID
            ' input. Each ID is looked up in turn.
            If component.openNull(objData.Tables(0).Rows(0).Item("AssocID")) <> "" Then
                objData2 = New DataSet

                strOutput.Send(component.drawHeading("Related Products", True))

                strOutput.Send(component.startTable(GetModuleID))
                strOutput.Send(component.startRow())
                strOutput.Send(component.drawColumn(1, 0, "Product Name", True))
                strOutput.Send(component.drawColumn(2, 0, "Unit Price", True))
                strOutput.Send(component.drawColumn(3, 0, "", True))
                strOutput.Send(component.endRow())

                ' Empty pieces are skipped, so ",A,B" splits into "", "A" and "B" and looks up
                ' only A and B.
                r = Split(component.openNull(objData.Tables(0).Rows(0).Item("AssocID")), ",")
                For iCount = 0 To UBound(r)
                    If r(iCount) <> "" Then
                        ' This lookup joins the category for the link but filters on neither
                        ' module nor Active.
                        objData2 = control.ExecuteSQL(1, "SELECT CAT.CatID,CAT.ListUnder,SP.ProductID,SP.ProductName,SalePrice,UnitPrice,RecurringPrice,RecurringCycle FROM ShopProducts AS SP,Categories AS CAT WHERE SP.CatID=CAT.CatID AND SP.ProductID='" & component.FixWord(r(iCount)) & "'")
                        For Each objDataRow As DataRow In objData2.Tables(0).Rows
                            ' iRelated counts rows across every looked-up ID and is passed to
                            ' drawColumn as the row number.
                            iRelated = iRelated + 1

                            strOutput.Send(component.startRow())
                            strOutput.Send(component.drawColumn(1, iRelated, component.insHref("shopmall.aspx?DoAction=Display&ProductID=" & component.openNull(objData2.Tables(0).Rows(0).Item("ProductID")) & "&CatID=" & component.openNull(objData2.Tables(0).Rows(0).Item("CatID")) & "&ListUnder=" & component.openNull(objData2.Tables(0).Rows(0).Item("ListUnder")), component.openNull(objData2.Tables(0).Rows(0).Item("ProductName")), "", False)))
                            If (component.Format_Double(component.openNull(objData2.Tables(0).Rows(0).Item("SalePrice"))) < component.Format_Double(component.openNull(objData2.Tables(0).Rows(0).Item("UnitPrice")))) And (component.Format_Double(component.openNull(objData2.Tables(0).Rows(0).Item("SalePrice"))) > 0) Then
                                ' Overwrites dSavePercent for each related item; the main
                                ' product's badge has already been emitted by this point.
                                dSavePercent = component.Format_Double(FormatNumber(100 - (((component.Format_Double(component.openNull(objData2.Tables(0).Rows(0).Item("SalePrice"))) / component.Format_Double(component.openNull(objData2.Tables(0).Rows(0).Item("UnitPrice")))) * 100)), 0))
                                strOutput.Send(component.drawColumn(2, iRelated, component.Pricing_Long_Price(component.Format_Double(component.openNull(objData2.Tables(0).Rows(0).Item("SalePrice"))), component.Format_Double(component.openNull(objData2.Tables(0).Rows(0).Item("RecurringPrice"))), component.openNull(objData2.Tables(0).Rows(0).Item("RecurringCycle")))))
                            Else
                                strOutput.Send(component.drawColumn(2, iRelated, component.Pricing_Long_Price(component.Format_Double(component.openNull(objData2.Tables(0).Rows(0).Item("UnitPrice"))), component.Format_Double(component.openNull(objData2.Tables(0).Rows(0).Item("RecurringPrice"))), component.openNull(objData2.Tables(0).Rows(0).Item("RecurringCycle")))))
                            End If
                            ' Related items go to the cart through a plain link with Qty=1,
                            ' without showing any custom fields.
                            strOutput.Send(component.drawColumn(3, iRelated, component.insHref("addcart.aspx?ProductID=" & component.openNull(objData2.Tables(0).Rows(0).Item("ProductID")) & "&CatID=" & component.openNull(objData2.Tables(0).Rows(0).Item("CatID")) & "&ListUnder=" & component.openNull(objData2.Tables(0).Rows(0).Item("ListUnder")) & "&Qty=1", "Add to Cart")))
                            strOutput.Send(component.endRow())
                        Next
                        objData2.Dispose()
                    End If
                Next
                strOutput.Send("</table>")
            End If
        End If
        ' Disposed outside the If, so both the found and not-found paths release the DataSet.
        objData.Dispose()

        'Display comments
        clsComm.PUB_Comments_Feedback(GetModuleID, component.Request("ProductID"), "Customer Feedback", "Product")

        Return strOutput.HTMLsource
    End Function
    ''' <summary>
    ''' Emits form frmShopMall posting to addcart.aspx. The Options section is drawn only when stock
    ''' is tracked or the product has custom fields; otherwise the form carries just a hidden
    ''' Quantity of 1. USR_Shopmall_Display calls it without a button, and
    ''' USR_ShopMall_Custom_Complete calls it with a Continue button.
    ''' </summary>
    Public Function USR_Shopmall_Display_Options(ByVal sProductID As String, ByVal bUseInventory As Boolean, ByVal iInventory As Long, ByVal sRecurringCycle As String, ByVal showBuyButton As Boolean) As String
        Dim strOutput As New StringBlock

        Dim iCount As Integer
        Dim bHasCustomFields As Boolean = False
        Dim objData As DataSet

        objData = New DataSet
        ' Without % around the pattern, ModuleIDs must equal exactly '|41|', the value
        ' ADM_Product_Custom_Save writes, and no portal condition is applied here.
        objData = control.ExecuteSQL(1, "SELECT FieldID FROM CustomFields WHERE ModuleIDs LIKE '|" & GetModuleID & "|' AND UniqueIDs LIKE '%|" & component.FixWord(sProductID) & "|%'")
        If objData.Tables(0).Rows.Count > 0 Then bHasCustomFields = True
        objData.Dispose()

        strOutput.Send(component.startForm("addcart.aspx", "frmShopMall"))
        strOutput.Send(component.insHidden("ProductID", sProductID))
        strOutput.Send(component.insHidden("ModuleID", GetModuleID))
        ' ContinueURL is built from the request rather than from sProductID. The CompleteCustom
        ' URL from the list item carries ProductID, CatID and ListUnder, so the shopper returns to
        ' the product's detail page.
        strOutput.Send(component.insHidden("ContinueURL", "shopmall.aspx?DoAction=Display&ProductID=" & clsEncoding.UrlEncode(component.Request("ProductID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder"))))
        If bUseInventory Or bHasCustomFields Then
            strOutput.Send("<br/><br/><span class=""DetailCaption"">" & component.LangText("Options", True) & "</span><br/><hr width=""100%"" size=""1""/>")
            strOutput.Send("<table width=""100%"" align=""center"">")

            'Show Custom Fields for this product
            strOutput.Send(component.Custom_Fields_User_List("frmShopMall", GetModuleID, sProductID, component.Session_User_ID, , sRecurringCycle))

            'Inventory
            If component.Request("Qty") <> "" Then
                strOutput.Send(component.insHidden("Quantity", component.Request("Qty")))
            Else
                If bUseInventory Then
                    strOutput.Send("<tr>")
                    strOutput.Send("<td width=""30%"" valign=""top"">" & component.LangText("Quantity", True) & "</td>")
                    ' Zero stock shows the Out of Stock text and emits no Quantity field.
                    If component.Format_Double(iInventory) = 0 Then
                        strOutput.Send("<td width=""70%"" valign=""top"">" & component.LangText("Out of Stock", True) & "</td>")
                    ElseIf bUseInventory Then
                        strOutput.Send("<td width=""70%"" valign=""top"">")
                        strOutput.Send("<select name=""Quantity"">")
                        ' Same 1-to-20 range as the list item, stopping at the stock count.
                        For iCount = 1 To 20
                            strOutput.Send("<option value=""" & iCount & """>" & iCount & "</option>")
                            If iCount = component.Format_Double(iInventory) Then Exit For
                        Next
                        strOutput.Send("</select>")
                        strOutput.Send("</td>")
                    End If
                    strOutput.Send("</tr>")
                Else
                    strOutput.Send(component.insHidden("Quantity", "1"))
                End If
            End If

            ' Continue calls the function named Verify plus the product ID, the name that the
            ' Verify_Form blocks in this class use.
            If showBuyButton = True Then
                strOutput.Send("<tr>")
                strOutput.Send("<td colspan=""2"">" & component.InsButton("Continue", "javascript:Verify" & sProductID & "()") & "</td>")
                strOutput.Send("</tr>")
            End If

            strOutput.Send("</table>")
        Else
            ' Without stock tracking or custom fields, only a quantity of 1 is posted.
            strOutput.Send(component.insHidden("Quantity", "1"))
        End If
        strOutput.Send("<br/><br/>")
        strOutput.Send(component.endForm())

        Return strOutput.HTMLsource
    End Function
    ''' <summary>
    ''' Lists every active, discounted product of this module, with no category filter and no
    ''' paging, using the same list item as the category page. Shared categories contribute products
    ''' from any portal; unshared ones contribute only the current portal's products.
    ''' </summary>
    Public Function USR_Shopmall_Sales() As String
        Dim strOutput As New StringBlock

        Dim objData As DataSet
        Dim objRow As DataRow

        strOutput.Send("<h1>" & component.LangText("Current Sales", True) & "</h1>")

        objData = New DataSet
        ' The SQL removes sale prices of '0' and ''. The check below also drops products whose
        ' sale price is not below the unit price.
        objData = control.ExecuteSQL(1, "SELECT SP.ProductID,SP.ProductName,SP.ShortDesc,SP.SalePrice,SP.UnitPrice,SP.RecurringPrice,SP.RecurringCycle,SP.Handling,SP.Inventory,SP.UseInventory,CAT.CatID,CAT.ListUnder," & component.Upload_SQL_Select("SP.ProductID", GetModuleID, "1") & " FROM ShopProducts AS SP, Categories AS CAT WHERE SP.ModuleID='" & GetModuleID & "' AND SP.CatID=CAT.CatID AND SP.SalePrice <> '0' AND SP.SalePrice <> '' AND SP.Active='1' AND (CAT.Sharing='1' OR CAT.Sharing='0' AND SP.PortalID='" & component.intPortalID & "') ORDER BY SP.ProductName")
        For Each objRow In objData.Tables(0).Rows
            If component.Format_Double(component.openNull(objRow("SalePrice"))) < component.Format_Double(component.openNull(objRow("UnitPrice"))) Then
                strOutput.Send(PUB_Product_List_Item(component.openNull(objRow("ProductID")), component.openNull(objRow("ProductName")), component.Format_Double(component.openNull(objRow("UnitPrice"))), component.Format_Double(component.openNull(objRow("SalePrice"))), component.Format_Double(component.openNull(objRow("RecurringPrice"))), component.openNull(objRow("RecurringCycle")), component.openNull(objRow("ShortDesc")), component.openBoolean(objRow("UseInventory")), component.openNull(objRow("Inventory")), component.openNull(objRow("FileName")), component.openNull(objRow("CatID")), component.openNull(objRow("ListUnder")), component.Format_Double(component.openNull(objRow("Handling")))))
            End If
        Next
        objData.Dispose()

        Return strOutput.HTMLsource
    End Function
    ''' <summary>
    ''' Emails a product summary to the request's EmailAddress on behalf of the logged-in user, then
    ''' returns a thank-you message. The subject uses the user's first and last names.
    ''' </summary>
    Public Function USR_Shopmall_Recommend() As String
        Dim strOutput As New StringBlock

        Dim sSQL As String
        Dim dPrice As String = ""
        Dim sSubject As String = ""
        Dim sMessage As String = ""
        Dim objData As DataSet

        objData = New DataSet
        sSQL = "SELECT * FROM ShopProducts WHERE ModuleID='" & GetModuleID & "' AND ProductID='" & component.FixWord(component.Request("ProductID")) & "'"
        objData = control.ExecuteSQL(1, sSQL)
        If objData.Tables(0).Rows.Count > 0 Then
            ' The price block is built only when UnitPrice is nonzero, with four cases: sale and
            ' recurring give Regular Setup and Sale Setup; sale alone gives Regular and Sale
            ' Price; recurring alone gives Setup; neither gives Price.
            If component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("UnitPrice"))) <> 0 Then
                If component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("SalePrice"))) <> 0 Then
                    If component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("RecurringPrice"))) <> 0 Then
                        dPrice = "<b>" & component.LangText("Regular Setup", True) & "</b> " & component.Format_Currency(component.openNull(objData.Tables(0).Rows(0).Item("UnitPrice")))
                        dPrice = dPrice & "<br/><b>" & component.LangText("Sale Setup", True) & "</b> " & component.Format_Currency(component.openNull(objData.Tables(0).Rows(0).Item("SalePrice")))
                    Else
                        dPrice = "<b>" & component.LangText("Regular Price", True) & "</b> " & component.Format_Currency(component.openNull(objData.Tables(0).Rows(0).Item("UnitPrice")))
                        dPrice = dPrice & "<br/><b>" & component.LangText("Sale Price", True) & "</b> " & component.Format_Currency(component.openNull(objData.Tables(0).Rows(0).Item("SalePrice")))
                    End If
                Else
                    If component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("RecurringPrice"))) <> 0 Then
                        dPrice = "<b>" & component.LangText("Setup", True) & "</b> " & component.Format_Currency(component.openNull(objData.Tables(0).Rows(0).Item("UnitPrice")))
                    Else
                        dPrice = "<b>" & component.LangText("Price", True) & "</b> " & component.Format_Currency(component.openNull(objData.Tables(0).Rows(0).Item("UnitPrice")))
                    End If
                End If
            End If

            ' The recurring part is added even when UnitPrice is 0. Cycles 1m, 3m and 6m get their
            ' own labels, and any other value, including empty or 1y, reads as "year". For
            ' example, 9.99 with cycle 3m appends the formatted 9.99 followed by "/3 months".
            If component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("RecurringPrice"))) <> 0 Then
                dPrice = dPrice & " " & component.Format_Currency(component.openNull(objData.Tables(0).Rows(0).Item("RecurringPrice")))

                If component.openNull(objData.Tables(0).Rows(0).Item("RecurringCycle")) = "1m" Then
                    dPrice = dPrice & "/" & component.LangText("month", True)

                ElseIf component.openNull(objData.Tables(0).Rows(0).Item("RecurringCycle")) = "3m" Then
                    dPrice = dPrice & "/" & component.LangText("3 months", True)

                ElseIf component.openNull(objData.Tables(0).Rows(0).Item("RecurringCycle")) = "6m" Then
                    dPrice = dPrice & "/" & component.LangText("6 months", True)
                Else
                    dPrice = dPrice & "/" & component.LangText("year", True)
                End If
            End If

            sSubject = component.GetUserInformation("FirstName") & " " & component.GetUserInformation("LastName") & " " & component.LangText("has recommended a product for you.", True)

            ' The same site URL, with ProductID and CatID encoded, serves as both the link target
            ' and the link text.
            sMessage = "<b>" & component.LangText("Product Name", True) & "</b> " & component.openNull(objData.Tables(0).Rows(0).Item("ProductName")) & "<br/>" & dPrice & "<br/><b>" & component.LangText("Description", True) & "</b> " & component.openNull(objData.Tables(0).Rows(0).Item("Description")) & "<br/><br/>" & component.LangText("For more information visit", True) & " " & component.insHref(component.GetSiteDomain & "shopmall.aspx?Action=Product&ProductID=" & clsEncoding.UrlEncode(component.Request("ProductID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")), component.GetSiteDomain & "shopmall.aspx?Action=Product&ProductID=" & clsEncoding.UrlEncode(component.Request("ProductID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")), "", False)
            ' The recipient comes from the request, and the logged-in user's address fills both of
            ' the next two arguments.
            component.Send_Email(component.Request("EmailAddress"), component.GetUserInformation("EmailAddress"), component.GetUserInformation("EmailAddress"), sSubject, sMessage)
        End If
        objData.Dispose()
        ' The thank-you text is added whether or not the product row was found.
        strOutput.Send("<p class=""successMsg"">" & component.LangText("Thank you for recommending this product to someone.", True) & "</p>")

        Return strOutput.HTMLsource
    End Function

#End Region

#Region "Administrator Functions"

    ''' <summary>
    ''' Saves the editor form into ShopProducts under the posted ProductID, or under a new identity
    ''' when none is posted. The order is: the product record, its uploaded images, an optional CRM
    ''' product push, and finally the custom fields, which reuse the same product ID.
    ''' </summary>
    Public Sub ADM_Product_Save()
        Dim sProductID As String = ""
        Dim sNoDis As String = ""
        Dim sNoInv As String = ""
        Dim objVTiger As clsVTiger

        ' ADM_Product_Modify already assigns an ID to new products and posts it as a hidden field,
        ' so GetIdentity runs here only when no ID arrives.
        If component.Request("ProductID") <> "" Then sProductID = component.Request("ProductID") Else sProductID = modIdentity.GetIdentity()

        ' Both checkboxes are stored inverted: a ticked NoInventory (value 1) saves UseInventory
        ' as "0", and an unticked one, which is absent from the post, saves "1". Disabled maps to
        ' Active in the same way.
        If component.Format_Double(component.Request("NoInventory")) = 1 Then
            sNoInv = "0"
        Else
            sNoInv = "1"
        End If
        If component.Format_Double(component.Request("Disabled")) = 1 Then
            sNoDis = "0"
        Else
            sNoDis = "1"
        End If

        ' The first list matches the input names emitted by ADM_Product_Modify. The next value set
        ' lists column names, then "|$$|", then the values in the same order, each separated by
        ' "|%|". Description comes from the WYSIWYG field ProductDescription, and checkbox values
        ' come from the inverted flags. The last set pairs ProductID and DatePosted with the ID
        ' and the current date.
        component.UpdateRecord("CatID,ProductName,SalePrice,UnitPrice,RecurringPrice,RecurringCycle,AssocID,NewsletID,ItemWeight,WeightType,PortalID,DimH,DimW,DimL,Inventory,ShipOption,Handling,Manufacture,ModelNumber,SKU,ShortDesc", "ShopProducts", "ProductID", sProductID, "ModuleID|%|Description|%|AffiliateUnitPrice|%|AffiliateRecurringPrice|%|ExcludeAffiliate|%|UseInventory|%|Active|%|TaxExempt|$$|" & GetModuleID & "|%|" & component.Request("ProductDescription") & "|%|" & component.Format_Double(component.Request("AffiliateUnitPrice")) & "|%|" & component.Format_Double(component.Request("AffiliateRecurringPrice")) & "|%|" & component.Format_Double(component.Request("ExcludeAffiliate")) & "|%|" & sNoInv & "|%|" & sNoDis & "|%|" & component.Format_Double(component.Request("TaxExempt")), "ProductID|%|DatePosted|$$|" & sProductID & "|%|" & component.Format_Date(Date.Now()))

        'Save upload images
        component.Upload_Save_Temp(GetModuleID, sProductID)
        ' The temporary uploads are saved first and the record entry second, both keyed on this
        ' product ID and the ImageDir directory.
        component.Upload_Save_Record(GetModuleID, sProductID, "ImageDir", "1")

        'vTiger
        If (component.Setup(53, "vTigerEnable") = "Enable") And (component.Setup(53, "vTigerAdmin") <> "") And (component.Setup(53, "vTigerPass") <> "") And (component.Setup(53, "vTigerProducts") = "Yes") Then
            objVTiger = New clsVTiger
            objVTiger.PUB_CRM_Product_Add(sProductID)
        End If

        'Save custom fields
        ADM_Product_Custom_Save(sProductID)
    End Sub
    ''' <summary>
    ''' Builds the add or edit product form as tabbed divs. An unknown request ProductID switches to
    ''' add mode with a new ID and zero defaults, while a found row fills every input and checkbox.
    ''' Custom fields are serialized into a hidden input for ADM_Product_Custom_Save. Add mode posts
    ''' through upload.aspx with upload parameters; edit mode posts straight to SaveProduct.
    ''' </summary>
    Public Function ADM_Product_Modify() As String
        Dim strOutput As New StringBlock
        Dim iCount As Integer
        Dim r() As String = Nothing
        Dim sReturn As String = ""
        Dim sProductID As String = ""
        Dim sDisabled As String = ""
        Dim sNoInv As String = ""
        Dim sCategory As String = ""
        Dim lFileCount As Long = 0
        Dim sProductName As String = ""
        Dim sManufacture As String = ""
        Dim sModelNumber As String = ""
        Dim sShortDesc As String = ""
        Dim sDescription As String = ""
        Dim sSalePrice As String = ""
        Dim sUnitPrice As String = ""
        Dim sRecurringPrice As String = ""
        Dim sAssociated As String = ""
        Dim sNewsletID As String = ""
        Dim sItemWeight As String = ""
        Dim sDatePosted As String = ""
        Dim sPortalID As String = ""
        Dim sExAff As String = ""
        Dim sAffUnitPrice As String = ""
        Dim sAffRecurPrice As String = ""
        Dim sInventory As String = ""
        Dim sDimL As String = ""
        Dim sDimH As String = ""
        Dim sDimW As String = ""
        Dim sShipDis As String = ""
        Dim sShipUpload As String = ""
        Dim sShipShip As String = ""
        Dim iShipID As Integer = 0
        Dim sSKU As String = ""
        Dim sHandling As String = ""
        Dim sTaxExempt As String = ""
        Dim sCurRecCycl As String = ""
        Dim sCurRecCycl3 As String = ""
        Dim sCurRecCycl2 As String = ""
        Dim sCurRecCycl1 As String = ""
        Dim sWeightLbs As String = ""
        Dim sWeightOz As String = ""
        Dim sCustomOptions As String = ""
        Dim sDownloadLink As String = ""
        Dim sTotalPrice As Double = 0
        Dim sShipOption As String
        Dim objData, objData2 As DataSet
        Dim objRow As DataRow
        Dim objRow2 As DataRow

        objData = New DataSet
        ' Upload_SQL_Select_Count adds the FileCount column, which is later passed to
        ' Upload_Select_Files.
        objData = control.ExecuteSQL(1, "SELECT SP.*," & component.Upload_SQL_Select_Count("SP.ProductID", GetModuleID) & " FROM ShopProducts AS SP WHERE SP.ProductID='" & component.FixWord(component.Request("ProductID")) & "'")
        If objData.Tables(0).Rows.Count = 0 Then
            sReturn = "Add Product"
            sCategory = component.Request("CatID")
            ' The ID is created before the first save, so custom fields and related items added in
            ' this form already point at the final product ID.
            sProductID = modIdentity.GetIdentity()
            sPortalID = "0"
            sUnitPrice = "0"
            sSalePrice = "0"
            sRecurringPrice = "0"
            sAffUnitPrice = "0"
            sAffRecurPrice = "0"
            sInventory = "0"
            sDimL = "0"
            sDimH = "0"
            sDimW = "0"
            sHandling = "0"
            sItemWeight = "0"
            sAssociated = ""
            ' New products start with Disable inventory ticked, so they save with UseInventory 0
            ' unless the admin unticks the box.
            sNoInv = " checked=""checked"""
        Else
            sReturn = "Edit Product"
            sProductID = component.openNull(objData.Tables(0).Rows(0).Item("ProductID"))
            sCategory = component.openNull(objData.Tables(0).Rows(0).Item("CatID"))
            sProductName = component.openNull(objData.Tables(0).Rows(0).Item("ProductName"))
            sManufacture = component.openNull(objData.Tables(0).Rows(0).Item("Manufacture"))
            sModelNumber = component.openNull(objData.Tables(0).Rows(0).Item("ModelNumber"))
            sShortDesc = component.openNull(objData.Tables(0).Rows(0).Item("ShortDesc"))
            sDescription = component.openNull(objData.Tables(0).Rows(0).Item("Description"))
            sSalePrice = component.openNull(objData.Tables(0).Rows(0).Item("SalePrice"))
            sUnitPrice = component.openNull(objData.Tables(0).Rows(0).Item("UnitPrice"))
            sRecurringPrice = component.openNull(objData.Tables(0).Rows(0).Item("RecurringPrice"))
            ' 1y sets sCurRecCycl1, 6m sets sCurRecCycl2, 3m sets sCurRecCycl3, and anything else,
            ' including 1m or empty, sets sCurRecCycl. The suffixes do not follow the option order
            ' of the dropdown, which is 1m, 3m, 6m, 1y.
            If component.openNull(objData.Tables(0).Rows(0).Item("RecurringCycle")) = "1y" Then
                sCurRecCycl1 = " selected=""selected"""
            ElseIf component.openNull(objData.Tables(0).Rows(0).Item("RecurringCycle")) = "6m" Then
                sCurRecCycl2 = " selected=""selected"""
            ElseIf component.openNull(objData.Tables(0).Rows(0).Item("RecurringCycle")) = "3m" Then
                sCurRecCycl3 = " selected=""selected"""
            Else
                sCurRecCycl = " selected=""selected"""
            End If
            sAssociated = component.openNull(objData.Tables(0).Rows(0).Item("AssocID"))
            sNewsletID = component.openNull(objData.Tables(0).Rows(0).Item("NewsletID"))
            ' Any WeightType other than "lbs" selects oz.
            If component.openNull(objData.Tables(0).Rows(0).Item("WeightType")) = "lbs" Then
                sWeightLbs = " selected=""selected"""
            Else
                sWeightOz = " selected=""selected"""
            End If
            sItemWeight = component.openNull(objData.Tables(0).Rows(0).Item("ItemWeight"))
            lFileCount = component.openNull(objData.Tables(0).Rows(0).Item("FileCount"))
            sDatePosted = component.openNull(objData.Tables(0).Rows(0).Item("DatePosted"))
            sPortalID = component.openNull(objData.Tables(0).Rows(0).Item("PortalID"))
            sAffUnitPrice = component.openNull(objData.Tables(0).Rows(0).Item("AffiliateUnitPrice"))
            sAffRecurPrice = component.openNull(objData.Tables(0).Rows(0).Item("AffiliateRecurringPrice"))
            ' The checkboxes mirror ADM_Product_Save's inversion: Disabled is ticked when Active
            ' is false, and Disable inventory is ticked when UseInventory is false.
            If component.openBoolean(objData.Tables(0).Rows(0).Item("ExcludeAffiliate")) Then sExAff = " checked=""checked"""
            If Not component.openBoolean(objData.Tables(0).Rows(0).Item("Active")) Then sDisabled = " checked=""checked"""
            If Not component.openBoolean(objData.Tables(0).Rows(0).Item("UseInventory")) Then sNoInv = " checked=""checked"""
            sInventory = component.openNull(objData.Tables(0).Rows(0).Item("Inventory"))
            sDimL = component.openNull(objData.Tables(0).Rows(0).Item("DimL"))
            sDimH = component.openNull(objData.Tables(0).Rows(0).Item("DimH"))
            sDimW = component.openNull(objData.Tables(0).Rows(0).Item("DimW"))
            sShipOption = component.openNull(objData.Tables(0).Rows(0).Item("ShipOption"))
            ' ShipOption maps to iShipID 1 (shipping), 2 (electronic) or 3 (anything else). Only 1
            ' shows the weight and dimension panel, and only 2 shows the file panel.
            If sShipOption = "shipping" Then
                sShipShip = " selected=""selected"""
                iShipID = 1
            ElseIf sShipOption = "electronic" Then
                sShipUpload = " selected=""selected"""
                iShipID = 2
            Else
                sShipDis = " selected=""selected"""
                iShipID = 3
            End If
            sHandling = component.openNull(objData.Tables(0).Rows(0).Item("Handling"))
            sSKU = component.openNull(objData.Tables(0).Rows(0).Item("SKU"))
            If component.openBoolean(objData.Tables(0).Rows(0).Item("TaxExempt")) Then sTaxExempt = " checked=""checked"""

            objData2 = New DataSet
            ' The first non-temporary upload for this product in the current portal becomes the
            ' download link on the Inventory / Shipping tab.
            objData2 = control.ExecuteSQL(1, "SELECT FileName FROM Uploads WHERE isTemp='0' AND ModuleID='" & GetModuleID & "' AND PortalID='" & component.intPortalID & "' AND UniqueID='" & sProductID & "'")
            If objData2.Tables(0).Rows.Count > 0 Then
                sDownloadLink = component.openNull(objData2.Tables(0).Rows(0).Item("FileName"))
            End If
            objData2.Dispose()
        End If
        objData.Dispose()

        'Setup custom fields
        objData = control.ExecuteSQL(1, "SELECT * FROM CustomFields WHERE UniqueIDs LIKE '%|" & component.FixWord(sProductID) & "|%'")
        For Each objRow In objData.Tables(0).Rows
            sCustomOptions = sCustomOptions & component.openNull(objRow("FieldID")) & "|%|"
            sCustomOptions = sCustomOptions & component.openNull(objRow("FieldName")) & "|%|"
            sCustomOptions = sCustomOptions & component.openNull(objRow("AnswerType")) & "|%|"
            ' Required is serialized as "1" or "0" and saved back as that string.
            If component.openBoolean(objRow("Required")) Then
                sCustomOptions = sCustomOptions & "1|%|"
            Else
                sCustomOptions = sCustomOptions & "0|%|"
            End If
            ' ADM_Product_Custom_Save reads the field's order next, before its options.
            sCustomOptions = sCustomOptions & component.openNull(objRow("Weight")) & "|%|"

            objData2 = New DataSet
            objData2 = control.ExecuteSQL(1, "SELECT * FROM CustomFieldOptions WHERE FieldID='" & component.openNull(objRow("FieldID"), True) & "'")
            For Each objRow2 In objData2.Tables(0).Rows
                sCustomOptions = sCustomOptions & "OPTIONID:" & component.openNull(objRow2("OptionID")) & "|%|"
                sCustomOptions = sCustomOptions & component.openNull(objRow2("OptionName")) & "|!|"
                sCustomOptions = sCustomOptions & component.openNull(objRow2("Weight")) & "|!|"
                sCustomOptions = sCustomOptions & component.openNull(objRow2("Price")) & "|!|"
                sCustomOptions = sCustomOptions & component.openNull(objRow2("RecurringPrice")) & "|!|"
                sCustomOptions = sCustomOptions & "|%|"
            Next
            objData2.Dispose()

            sCustomOptions = sCustomOptions & "|$$|"
        Next
        objData.Dispose()

        'VERIFY FORM
        strOutput.Send(component.Verify_Form("frmProduct", "CatID", "Category", "String", "START"))
        strOutput.Send(component.Verify_Form("frmProduct", "ProductName", "Product Name", "String"))
        strOutput.Send(component.Verify_Form("frmProduct", "UnitPrice", "Unit Price", "Integer"))
        strOutput.Send(component.Verify_Form("frmProduct", "SalePrice", "Sale Price", "Integer"))
        strOutput.Send(component.Verify_Form("frmProduct", "RecurringPrice", "Recurring Price", "Integer"))
        strOutput.Send(component.Verify_Form("frmProduct", "ProductDescription", "Description", "WYSIWYG", "END"))

        ' Add mode posts through upload.aspx with the upload directory, the admin page to return
        ' to, the module and the allowed file type. Edit mode posts directly to SaveProduct.
        If sReturn = "Add Product" Then
            strOutput.Send(component.startFieldset("upload.aspx?DoAction=SaveProduct", sReturn, "Product", True, True))
            strOutput.Send(component.insHidden("UploadDirectory", "ImageDir"))
            strOutput.Send(component.insHidden("PageName", "/cwadmin/admshopmall.aspx"))
            strOutput.Send(component.insHidden("ModuleID", GetModuleID))
            strOutput.Send(component.insHidden("FileType", "All"))
        Else
            strOutput.Send(component.startFieldset("/cwadmin/admshopmall.aspx?DoAction=SaveProduct", sReturn, "Product", True, False))
        End If
        strOutput.Send(component.insHidden("CatID", sCategory))
        strOutput.Send(component.insHidden("ProductID", sProductID))
        strOutput.Send(component.insHidden("AssocID", sAssociated))
        strOutput.Send(component.insHidden("NewsletID", sNewsletID))
        ' Carries the serialized custom fields. The two delete inputs start empty, and
        ' ADM_Product_Custom_Save skips the first comma piece of each.
        strOutput.Send(component.insHidden("CustomFieldOptions", sCustomOptions))
        strOutput.Send(component.insHidden("CustomFieldDelete", ""))
        strOutput.Send(component.insHidden("CustomFieldOptionDelete", ""))

        strOutput.Send(component.Filter_Inputs(GetModuleID))

        ' Each tab link passes a div id to clickTab. These must match the ids smMain, smShipping,
        ' smAffiliate, smCustom, smRelated and smAdvanced below.
        strOutput.Send(component.insHref("#", "Main", , , , "clickTab('smMain');return false;") & " | ")
        strOutput.Send(component.insHref("#", "Inventory / Shipping", , , , "clickTab('smShipping');return false;") & " | ")
        strOutput.Send(component.insHref("#", "Affiliate", , , , "clickTab('smAffiliate');return false;") & " | ")
        strOutput.Send(component.insHref("#", "Custom Fields", , , , "clickTab('smCustom');return false;") & " | ")
        strOutput.Send(component.insHref("#", "Related Items", , , , "clickTab('smRelated');return false;") & " | ")
        strOutput.Send(component.insHref("#", "Advanced", , , , "clickTab('smAdvanced');return false;") & "<br/><br/>")

        strOutput.Send("<div id=""smMain"">")
        strOutput.Send(component.Category_Select_Dropdown(GetModuleID, sCategory, "frmProduct", "CatID"))

        strOutput.Send(component.makeLabel("Product Name", True))
        strOutput.Send(component.insTextbox("ProductName", "200", "200", sProductName) & "<br/>")

        strOutput.Send(component.makeLabel("Manufacturer"))
        strOutput.Send(component.insTextbox("Manufacture", "200", "50", sManufacture) & "<br/>")

        strOutput.Send(component.makeLabel("Model Number"))
        strOutput.Send(component.insTextbox("ModelNumber", "100", "25", sModelNumber) & "<br/>")

        strOutput.Send(component.makeLabel("Short Description"))
        strOutput.Send(component.insTextarea("ShortDesc", "300", "60", sShortDesc) & "<br/>")

        strOutput.Send(component.Upload_Select_Files(lFileCount, GetModuleID, sProductID))

        strOutput.Send(component.insWYSIWYG("ProductDescription", "540", "300", "Product", sDescription, True, "", "1") & "<br/>")

        'PRICES
        strOutput.Send("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0""><tr>")
        strOutput.Send("<td><b>" & component.LangText("Unit Price", True) & "</b></td>")
        strOutput.Send("<td>" & component.insTextbox("UnitPrice", "80", "8", sUnitPrice) & "</td>")
        strOutput.Send("<td><b>" & component.LangText("Sale Price", True) & "</b></td>")
        strOutput.Send("<td>" & component.insTextbox("SalePrice", "80", "8", sSalePrice) & "</td>")

        strOutput.Send("</tr><tr>")
        strOutput.Send("<td><b>" & component.LangText("Recurring Price", True) & "</b></td>")
        strOutput.Send("<td>" & component.insTextbox("RecurringPrice", "80", "8", sRecurringPrice) & "</td>")
        strOutput.Send("<td><b>" & component.LangText("Recurring Cycle", True) & "</b></td>")
        strOutput.Send("<td><select name=""RecurringCycle"" class=""Dropdown"">")
        strOutput.Send("<option value=""1m""" & sCurRecCycl & ">" & component.LangText("1 Month", True) & "</option>")
        strOutput.Send("<option value=""3m""" & sCurRecCycl3 & ">" & component.LangText("3 Months", True) & "</option>")
        strOutput.Send("<option value=""6m""" & sCurRecCycl2 & ">" & component.LangText("6 Months", True) & "</option>")
        strOutput.Send("<option value=""1y""" & sCurRecCycl1 & ">" & component.LangText("1 Year", True) & "</option>")
        strOutput.Send("</select></td>")
        strOutput.Send("</tr></table><br/>")
        strOutput.Send("</div>")

        '========================================================
        'SHIPPING AND INVENTORY
        strOutput.Send("<div id=""smShipping"" style=""display:none"">")
        strOutput.Send(component.makeLabel("Shipping Option", False, True))
        strOutput.Send("<select name=""ShipOption"" onchange=""changeShipping()"">")
        strOutput.Send("<option value=""disabled""" & sShipDis & ">" & component.LangText("Disabled", True) & "</option>")
        strOutput.Send("<option value=""shipping""" & sShipShip & ">" & component.LangText("Shipping", True) & "</option>")
        strOutput.Send("<option value=""electronic""" & sShipUpload & ">" & component.LangText("Electronic", True) & "</option>")
        strOutput.Send("</select><br/>")

        ' New products have iShipID 0, so both shipping panels start hidden. No ShipOption option
        ' is marked selected, so the browser shows the first one, Disabled.
        strOutput.Send("<div id=""showShipping""" & IIf(iShipID = 1, "", " style=""display:none""") & ">")
        strOutput.Send(component.makeLabel("Item Weight", False, True))
        strOutput.Send(component.insTextbox("ItemWeight", "80", "8", sItemWeight) & " <select name=""WeightType"" class=""Dropdown"">")
        strOutput.Send("<option value=""lbs""" & sWeightLbs & ">lbs</option>")
        strOutput.Send("<option value=""oz""" & sWeightOz & ">oz</option>")
        strOutput.Send("</select><br/>")

        strOutput.Send(component.makeLabel("Dimensions (Inches)", False, True) & "</b></td>")
        strOutput.Send(component.LangText("Length", True) & " " & component.insTextbox("DimL", "40", "15", sDimL) & " " & component.LangText("Width", True) & " " & component.insTextbox("DimW", "40", "15", sDimW) & " " & component.LangText("Height", True) & " " & component.insTextbox("DimH", "40", "15", sDimH) & "<br/>")

        strOutput.Send(component.makeLabel("Handling Charge", False, True))
        strOutput.Send(component.insTextbox("Handling", "80", "8", sHandling))
        strOutput.Send("</div>")

        strOutput.Send("<div id=""showUpload""" & IIf(iShipID = 2, "", " style=""display:none""") & ">")
        strOutput.Send(component.makeLabel("Select File", False, True))
        strOutput.Send(component.insFileUpload("200", "FileName") & "<br/>")
        If sDownloadLink <> "" Then
            strOutput.Send(component.makeLabel("Attachment", False, True))
            ' Links to the stored upload file name under /images/.
            strOutput.Send("<a href=""/images/" & sDownloadLink & """ target=""_blank"">" & component.LangText("Download File", True) & "</a><br/>")
        End If
        strOutput.Send("</div>")

        'Inventory
        strOutput.Send(component.makeLabel("Inventory", False, True))
        ' The stock count and the NoInventory checkbox (value 1) are posted together, and
        ' ADM_Product_Save inverts the checkbox into UseInventory.
        strOutput.Send(component.insTextbox("Inventory", "40", "6", sInventory, "Textbox", "", "", "", "", "") & " " & component.insCheckbox("NoInventory", "1", sNoInv) & " " & component.LangText("Disable inventory", True) & "<br/>")
        strOutput.Send(component.makeLabel("SKU", False, True))
        strOutput.Send(component.insTextbox("SKU", "100", "25", sSKU) & "<br/>")
        strOutput.Send("</div>")
        '=========================================================

        If component.Setup(39, "AffiliateEnable") = "Enable" Then
            strOutput.Send("<div id=""smAffiliate"" style=""display:none"">")
            strOutput.Send(component.LangText("Exclude price from Affiliate", True) & " " & component.insCheckbox("ExcludeAffiliate", "1", sExAff) & "<br/>")
            strOutput.Send(component.makeLabel("Affiliate Price", False, True))
            strOutput.Send(component.insTextbox("AffiliateUnitPrice", "80", "25", sAffUnitPrice) & "<br/>")
            strOutput.Send(component.makeLabel("Affiliate Recurring", False, True))
            strOutput.Send(component.insTextbox("AffiliateRecurringPrice", "80", "25", sAffRecurPrice))
            strOutput.Send("</div>")
        End If

        '======================================================================================================================================================
        'CUSTOM FIELDS
        strOutput.Send("<div id=""smCustom"" class=""FieldsetBox"" style=""width:360px;display:none;"">")
        strOutput.Send("<div style=""width:360px;margin: 0 auto;"" class=""FieldsetBoxTitle""><div style=""width:160px;float:left;padding-left:10px;"">" & component.LangText("Field Name", True) & "</div><div style=""width:180px;text-align:right;float:right;padding-right:10px;"">" & component.LangText("Answer Type", True) & " : " & component.LangText("Edit", True) & " | " & component.LangText("Delete", True) & "</div></div>")

        strOutput.Send("<div id=""CustomFieldList"" style=""padding-left:10px;padding-right:10px;"">")
        ' sProductID is set in both the add and edit branches, so this lists any fields already
        ' attached to the product, ordered by name. Each row's div id is "Field" plus the ID,
        ' which deleteField receives.
        If sProductID <> "" Then
            'load current fields
            objData = control.ExecuteSQL(1, "SELECT FieldID,FieldName,AnswerType FROM CustomFields WHERE UniqueIDs LIKE '%|" & sProductID & "|%' ORDER BY FieldName")
            For Each objRow In objData.Tables(0).Rows
                strOutput.Send("<div style=""width:340px;margin: 0 auto;"" id=""Field" & component.openNull(objRow("FieldID")) & """><div style=""width:160px;float:left;"">" & component.openNull(objRow("FieldName")) & "</div><div style=""width:180px;text-align:right;float:right;"">" & component.openNull(objRow("AnswerType")) & " : <a href=""#"" onclick=""editField('" & component.openNull(objRow("FieldID")) & "');return false;"">" & component.LangText("Edit", True) & "</a> | <a href=""#"" onclick=""deleteField('Field" & component.openNull(objRow("FieldID")) & "');return false;"">" & component.LangText("Delete", True) & "</a></div></div>")
            Next
            objData.Dispose()
        End If
        strOutput.Send("</div>")
        ' Passes the request ProductID, encoded for a JavaScript string literal, to
        ' addCustomField.
        strOutput.Send("<p align=""right"" style=""padding-right:10px;padding-top:5px;"">" & component.insHref("#", "Add Field", , , , "addCustomField('" & HttpUtility.JavaScriptStringEncode(component.Request("ProductID")) & "')") & "</p>")
        strOutput.Send("</div>")
        '====================================================================================================

        'RELATED ITEMS
        strOutput.Send("<div id=""smRelated"" class=""FieldsetBox"" style=""width:350px;display:none;"">")
        strOutput.Send("<div style=""width:350px;height:250px;"">")
        strOutput.Send("<div style=""width:350px;"" class=""FieldsetBoxTitle""><div style=""width:180px;float:left;padding-left:10px;"">" & component.LangText("Product Name", True) & "</div><div style=""width:150px;text-align:right;float:right;padding-right:10px;"">" & component.LangText("Unit Price", True) & " : " & component.LangText("Delete", True) & "</div></div>")

        strOutput.Send("<div id=""AssProductList"" style=""padding-left:10px;padding-right:10px;"">")
        ' Each related ID is looked up, and IDs with no row are skipped. The price shown is unit +
        ' recurring + handling, so 20 + 5 + 2 displays 27.
        If sAssociated <> "" Then
            r = Split(sAssociated, ",")
            For iCount = 0 To UBound(r)
                'load current associated products
                objData = control.ExecuteSQL(1, "SELECT ProductID,ProductName,UnitPrice,RecurringPrice,Handling FROM ShopProducts WHERE ProductID='" & component.FixWord(r(iCount)) & "' ORDER BY ProductName")
                If objData.Tables(0).Rows.Count > 0 Then
                    sTotalPrice = component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("UnitPrice"))) + component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("RecurringPrice"))) + component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("Handling")))

                    ' The div id "Product" plus the ID is what deleteProduct receives to remove
                    ' the row.
                    strOutput.Send("<div style=""width:330px;margin: 0 auto;"" id=""Product" & component.openNull(objData.Tables(0).Rows(0).Item("ProductID")) & """><div style=""width:180px;float:left;"">" & component.openNull(objData.Tables(0).Rows(0).Item("ProductName")) & "</div><div style=""width:150px;text-align:right;float:right;"">" & component.Format_Currency(sTotalPrice) & " : " & component.insHref("#", "Delete", , , , "deleteProduct('Product" & component.openNull(objData.Tables(0).Rows(0).Item("ProductID")) & "')") & "</div></div>")
                End If
                objData.Dispose()
            Next
        End If
        strOutput.Send("</div>")
        strOutput.Send("</div>")
        strOutput.Send("<p align=""right"" style=""padding-right:10px;padding-top:5px;"">" & component.insHref("#", "Add Product", , , , "addProduct()") & "</p>")
        strOutput.Send("</div>")
        '====================================================================================================

        strOutput.Send("<div id=""smAdvanced"" style=""display:none"">")
        strOutput.Send(component.makeLabel("Disable Product?", False, True))
        strOutput.Send(component.insCheckbox("Disabled", "1", sDisabled) & "<br/>")
        strOutput.Send(component.makeLabel("Tax Exempt?", False, True))
        strOutput.Send(component.insCheckbox("TaxExempt", "1", sTaxExempt) & "<br/>")
        ' The portal picker appears only when module 60's PortalsEnable setting is "Enable";
        ' otherwise the stored PortalID (0 for new products) is posted unchanged.
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            strOutput.Send(component.makeLabel("List Under Portal", False, True))
            strOutput.Send(component.insPortalSelect(sPortalID, "") & "<br/>")
        Else
            strOutput.Send(component.insHidden("PortalID", sPortalID))
        End If
        strOutput.Send("</div>")

        ' Submits through the Verify() script emitted at the top of the form.
        strOutput.Send(component.FieldsetButtons("javascript:Verify()", True))
        strOutput.Send(component.endFieldset())

        Return strOutput.HTMLsource
    End Function
    ''' <summary>
    ''' Admin product list: it applies the saved filters, offers bulk delete, copy and move actions,
    ''' and pages through the results the same way as USR_Shopmall_Category. Each row links to the
    ''' editor and shows a price summary.
    ''' </summary>
    Public Function ADM_Product_Manage() As String
        Dim strOutput As New StringBlock
        Dim iCurrentPage As Integer = 0
        Dim iCount As Integer
        Dim iFirstRecordID As Integer = 0
        Dim iRowCount As Integer = 0
        Dim iRecordsPerPage As Integer = 0
        Dim iLastRecordID As Integer = 0
        Dim iPageCount As Integer = 0
        Dim iRecordCount As Integer = 0
        Dim sLink As String = ""
        Dim objData As DataSet
        Dim sSearch As String
        Dim curCost, curCostSetup, price, dSavePercentFinal, dTotalSetup As Double
        Dim sRecurringCycle As String

        Dim topMenu As New ArrayList
        Dim topMenuLink As New ArrayList

        Dim strProduct As New System.Text.StringBuilder

        sSearch = ""
        curCost = 0
        price = 0
        curCostSetup = 0
        sRecurringCycle = ""
        dTotalSetup = 0
        dSavePercentFinal = 0

        ' The "Mod." prefix makes the filter conditions refer to the aliased ShopProducts table.
        ' They are combined with the module condition inside Category_SQL_Manage_Select.
        sSearch = component.Filter_Where_Clause(GetModuleID, False, "Mod.")

        strOutput.Send(component.Filter_Effect(GetModuleID))

        objData = New DataSet
        objData = control.ExecuteSQL(1, "SELECT Mod.* FROM ShopProducts AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(sSearch & " AND Mod.ModuleID='" & GetModuleID & "'") & " ORDER BY Mod.ProductName")

        If objData.Tables(0).Rows.Count = 0 Then
            strOutput.Send("<p class=""errorMsg"">" & component.LangText("No products have been added.", True) & "</p>")
        Else
            'START FORM
            strOutput.Send(component.startForm("/cwadmin/admshopmall.aspx?PortalID=" & component.intPortalID, "ShopMallList"))

            strOutput.Send(component.Filter_Inputs(GetModuleID))

            'DISPLAY FUNCTIONS
            topMenu.Add("Delete products")
            topMenuLink.Add("DeleteProducts")
            topMenu.Add("Copy to category")
            topMenuLink.Add("CopyCategory")
            topMenu.Add("Move to category")
            topMenuLink.Add("MoveCategory")
            strOutput.Send(component.drawFilterTable(topMenu, topMenuLink, "ShopMallList"))
            '====================================================================================================

            strOutput.Send(component.startTable(GetModuleID))

            strOutput.Send(component.drawTitleBar("Manage Products"))

            'DRAW HEADINGS FOR TABLE
            strOutput.Send(component.startRow())
            ' The header checkbox calls checkAll. Every row checkbox is named ProductID, so a bulk
            ' action posts all selected IDs under one name.
            strOutput.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);"""), True))
            strOutput.Send(component.drawColumn(2, 0, "Product Name", True))
            strOutput.Send(component.drawColumn(3, 0, "Pricing", True))
            strOutput.Send(component.endRow())

            '================================================================================================================================
            'PAGING SETUP
            iCurrentPage = component.Format_Double(component.Request("Page"))
            ' Same paging rule as the category page: a setting of 10 gives indexes 0 to 9 on page
            ' 1 and 10 to 19 on page 2.
            iRecordsPerPage = component.Format_Double(component.Setup(992, "RecPerAPage")) - 1
            iRecordCount = objData.Tables(0).Rows.Count
            iPageCount = If(iRecordsPerPage > 0, iRecordCount / iRecordsPerPage, 0)
            If iRecordCount Mod 20 <> 0 Then iPageCount = iPageCount

            If iCurrentPage <= 1 Then
                iFirstRecordID = 0
                iCurrentPage = 1
            Else
                iFirstRecordID = (iCurrentPage * iRecordsPerPage) - iRecordsPerPage + iCurrentPage - 1
            End If
            iLastRecordID = (iFirstRecordID + iRecordsPerPage)
            If iRecordCount < iLastRecordID Then iLastRecordID = iRecordCount - 1
            '================================================================================================================================

            iRowCount = 1
            For iCount = iFirstRecordID To iLastRecordID
                If objData.Tables(0).Rows.Count = iCount Then Exit For
                iRowCount = iRowCount + 1

                sLink = "/cwadmin/admshopmall.aspx?DoAction=ModifyProduct&ProductID=" & component.openNull(objData.Tables(0).Rows(iCount).Item("ProductID")) & "&CatID=" & component.openNull(objData.Tables(0).Rows(iCount).Item("CatID")) & component.Filter_QueryString(GetModuleID) & "&PortalID=" & component.intPortalID

                'Display data in corresponding columns
                strOutput.Send(component.startRow(iRowCount))
                strOutput.Send(component.drawColumn(1, iRowCount, component.insCheckbox("ProductID", component.openNull(objData.Tables(0).Rows(iCount).Item("ProductID")), "", "", "")))
                strOutput.Send(component.drawColumn(2, iRowCount, component.openNull(objData.Tables(0).Rows(iCount).Item("ProductName")), False, "", 0, sLink))
                curCost = component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("SalePrice")))
                price = component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("UnitPrice")))
                curCostSetup = component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("RecurringPrice")))
                sRecurringCycle = component.openNull(objData.Tables(0).Rows(iCount).Item("RecurringCycle"))
                dTotalSetup = 0
                dSavePercentFinal = 0
                ' Clears the builder so each row's pricing text starts empty.
                strProduct.Length = 0

                strProduct.Append(component.LangText("Price:", True) & " ")
                If (curCost < price) And (curCost > 0) Then strProduct.Append("<s>")
                strProduct.Append(component.Pricing_Long_Price(price, curCostSetup, sRecurringCycle))
                If (curCost < price) And (curCost > 0) Then strProduct.Append("</s>")

                If (curCost < price) And (curCost > 0) Then
                    strProduct.Append(" " & component.LangText("Sale Price:", True) & " ")
                    strProduct.Append(component.Pricing_Long_Price(curCost, curCostSetup, sRecurringCycle))
                    dTotalSetup = price - curCost
                    ' A unit price of 50 with a sale price of 40 gives a discount of 10 and 100 -
                    ' 80 = 20% Off.
                    dSavePercentFinal = component.Format_Double(FormatNumber(100 - (((curCost / price) * 100)), 0))
                    strProduct.Append(" (-" & component.Format_Currency(dTotalSetup) & "), " & dSavePercentFinal & "% " & component.LangText("Off", True))
                    If curCostSetup > 0 Then strProduct.Append(" " & component.LangText("on the setup", True))
                End If

                If (component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("Handling"))) > 0) Then strProduct.Append(" + " & component.Format_Currency(component.openNull(objData.Tables(0).Rows(iCount).Item("Handling"))) & " " & component.LangText("Handling Fee", True))
                strOutput.Send(component.drawColumn(3, iRowCount, strProduct.ToString(), False, "", 0, sLink))

                strOutput.Send(component.endRow())
            Next

            strOutput.Send(component.endTable())

            strOutput.Send(component.endForm())

            ' The paging URL keeps the category, filter values and portal, and ends in "&" so
            ' another parameter can follow.
            strOutput.Send(component.PageList(iRecordCount, iRecordsPerPage, iCurrentPage, "/cwadmin/admshopmall.aspx?DoAction=DisplayProducts&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & component.Filter_QueryString(GetModuleID, False) & "&PortalID=" & component.intPortalID & "&"))
        End If
        objData.Dispose()


        Return strOutput.HTMLsource
    End Function
    ''' <summary>
    ''' Lists the newest products as a two-column table of linked names and prices, but only when
    ''' ShopMallEnable is "Enable". Data_Table_Reader supplies the query for intTop rows. Discounted
    ''' items show the sale price, and a handling fee is added when above 0. fromHome adds a Read
    ''' More link.
    ''' </summary>
    Public Function PUB_Shopmall_Newest(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim strOutput As New StringBlock

        Dim iCount As Integer = 0
        Dim objData As DataSet
        Dim objRow As DataRow

        If component.Setup(GetModuleID, "ShopMallEnable") = "Enable" Then
            objData = New DataSet
            objData = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Products, intTop))
            If objData.Tables(0).Rows.Count > 0 Then
                strOutput.Send(component.startTable(GetModuleID))
                ' The count is wrapped in ~~ inside the title text, and the title bar links to the
                ' products RSS feed.
                strOutput.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Products", "2", "rss.aspx?DoAction=Products"))

                strOutput.Send(component.startRow())
                strOutput.Send(component.drawColumn(1, 0, "Product Name", True))
                strOutput.Send(component.drawColumn(2, 0, "Price", True))
                strOutput.Send(component.endRow())

                For Each objRow In objData.Tables(0).Rows
                    iCount = iCount + 1

                    strOutput.Send(component.startRow())
                    strOutput.Send(component.drawColumn(1, iCount, component.insHref("shopmall.aspx?DoAction=Display&ProductID=" & component.openNull(objRow.Item("ProductID")) & "&CatID=" & component.openNull(objRow.Item("CatID")) & "&ListUnder=" & component.openNull(objRow.Item("ListUnder")), component.openNull(objRow.Item("ProductName")), "", False)))
                    If (component.Format_Double(component.openNull(objRow.Item("SalePrice"))) < component.Format_Double(component.openNull(objRow.Item("UnitPrice")))) And (component.Format_Double(component.openNull(objRow.Item("SalePrice"))) > 0) Then
                        ' IIf evaluates both of its value arguments, so the handling text is built
                        ' before the condition chooses it or the empty string.
                        strOutput.Send(component.drawColumn(2, iCount, component.Pricing_Long_Price(component.Format_Double(component.openNull(objRow.Item("SalePrice"))), component.Format_Double(component.openNull(objRow.Item("RecurringPrice"))), component.openNull(objRow.Item("RecurringCycle"))) & IIf(component.Format_Double(component.openNull(objRow.Item("Handling"))) > 0, " + " & component.Format_Currency(component.openNull(objRow.Item("Handling"))) & " " & component.LangText("Handling Fee", True), "")))
                    Else
                        strOutput.Send(component.drawColumn(2, iCount, component.Pricing_Long_Price(component.Format_Double(component.openNull(objRow.Item("UnitPrice"))), component.Format_Double(component.openNull(objRow.Item("RecurringPrice"))), component.openNull(objRow.Item("RecurringCycle"))) & IIf(component.Format_Double(component.openNull(objRow.Item("Handling"))) > 0, " + " & component.Format_Currency(component.openNull(objRow.Item("Handling"))) & " " & component.LangText("Handling Fee", True), "")))
                    End If
                    strOutput.Send(component.endRow())
                Next
                strOutput.Send(component.endTable())

                If fromHome = True Then
                    strOutput.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("shopmall.aspx", "Read More") & "</div>")
                End If
            End If
            objData.Dispose()
        End If

        Return strOutput.HTMLsource
    End Function
    ''' <summary>
    ''' Same query and enable check as PUB_Shopmall_Newest, but renders only a linked name per line
    ''' with the NewestSimple class, plus an optional Read More link.
    ''' </summary>
    Public Function PUB_Shopmall_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim strOutput As New StringBlock

        Dim objData As DataSet
        Dim objRow As DataRow

        If component.Setup(GetModuleID, "ShopMallEnable") = "Enable" Then
            objData = New DataSet
            objData = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Products, intTop))
            If objData.Tables(0).Rows.Count > 0 Then
                For Each objRow In objData.Tables(0).Rows
                    strOutput.Send(component.insHref("shopmall.aspx?DoAction=Display&ProductID=" & component.openNull(objRow.Item("ProductID")) & "&CatID=" & component.openNull(objRow.Item("CatID")) & "&ListUnder=" & component.openNull(objRow.Item("ListUnder")), component.openNull(objRow.Item("ProductName")), "", False, "NewestSimple") & "<br/>")
                Next

                If fromHome = True Then
                    strOutput.Send(component.insHref("shopmall.aspx", "Read More", , , "topmore"))
                End If
            End If
            objData.Dispose()
        End If

        Return strOutput.HTMLsource
    End Function

#Region "Selection Box Functions"

    ''' <summary>
    ''' Product picker shown inside the parent page's filterDropdown element. It offers a keyword
    ''' search on ProductName, paging, and rows that call the parent's applyProduct or
    ''' invApplyProduct with the ID, escaped name and total price.
    ''' </summary>
    Public Function PUB_Product_Select() As String
        Dim strOutput As New StringBlock

        Dim iCurrentPage As Integer = 0
        Dim iCount As Integer
        Dim iFirstRecordID As Integer = 0
        Dim iRowCount As Integer = 0
        Dim iRecordsPerPage As Integer = 0
        Dim iLastRecordID As Integer = 0
        Dim iPageCount As Integer = 0
        Dim iRecordCount As Integer = 0
        Dim sLink As String = ""
        Dim sFilter As String = ""
        Dim price As Double = 0

        Dim objData As DataSet

        strOutput.Send("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
        strOutput.Send("<tr class=""TableTitle"">")
        strOutput.Send("<td>" & component.LangText("Select Product") & "</td>")
        ' The close image clears the parent's filterDropdown element, which holds this picker.
        strOutput.Send("<td align=""right""><img align=""absmiddle"" style=""cursor:Pointer"" src=""" & component.GetDirValue("ImageDir", True) & "admin/close.gif"" onclick=""parent.document.getElementById('filterDropdown').innerHTML=''""></td>")
        strOutput.Send("</tr>")
        strOutput.Send("</table>")
        strOutput.Send("<br/>")

        strOutput.Send(component.startForm("/cwadmin/admshopmall.aspx?DoAction=SelectProduct&PortalID=" & component.intPortalID & "&TopMenu=False", "frmSearch"))
        strOutput.Send(component.LangText("Enter Keywords") & " ")
        strOutput.Send(component.insTextbox("Keywords", "150", "100") & " " & component.InsButton("Search", "javascript:document.frmSearch.submit()") & "<br/>")
        strOutput.Send(component.endForm())

        ' Keywords are escaped with FixWord and matched anywhere in ProductName.
        If component.Request("Keywords") <> "" Then sFilter = " AND ProductName LIKE '%" & component.FixWord(component.Request("Keywords")) & "%'"

        objData = New DataSet
        objData = control.ExecuteSQL(1, "SELECT Mod.* FROM ShopProducts AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select("Mod.ModuleID='" & GetModuleID & "'" & sFilter) & " ORDER BY Mod.ProductName")
        If objData.Tables(0).Rows.Count = 0 Then
            strOutput.Send("<p class=""errorMsg"">" & component.LangText("No products have been added.", True) & "</p>")
        Else
            strOutput.Send(component.startTable(GetModuleID))

            strOutput.Send(component.startRow())
            strOutput.Send(component.drawColumn(1, 0, "Product Name", True))
            strOutput.Send(component.drawColumn(2, 0, "Unit Price", True))
            strOutput.Send(component.endRow())

            '================================================================================================================================
            'PAGING SETUP
            iCurrentPage = component.Format_Double(component.Request("Page"))
            iRecordsPerPage = component.Format_Double(component.Setup(992, "RecPerAPage")) - 1
            iRecordCount = objData.Tables(0).Rows.Count
            iPageCount = If(iRecordsPerPage > 0, iRecordCount / iRecordsPerPage, 0)
            If iRecordCount Mod 20 <> 0 Then iPageCount = iPageCount

            If iCurrentPage <= 1 Then
                iFirstRecordID = 0
                iCurrentPage = 1
            Else
                iFirstRecordID = (iCurrentPage * iRecordsPerPage) - iRecordsPerPage + iCurrentPage - 1
            End If
            iLastRecordID = (iFirstRecordID + iRecordsPerPage)
            If iRecordCount < iLastRecordID Then iLastRecordID = iRecordCount - 1
            '================================================================================================================================

            iRowCount = 1
            For iCount = iFirstRecordID To iLastRecordID
                If objData.Tables(0).Rows.Count = iCount Then Exit For
                iRowCount = iRowCount + 1

                ' The total is recurring + handling + the sale price when it is above 0, or the
                ' unit price otherwise. For example, unit 30, no sale, recurring 5 and handling 2
                ' give 37. A sale price is used here even when it is not below the unit price.
                price = component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("RecurringPrice"))) + component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("Handling")))
                If component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("SalePrice"))) > 0 Then
                    price = price + component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("SalePrice")))
                Else
                    price = price + component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("UnitPrice")))
                End If

                If component.Request("Populate") = "Invoice" Then
                    ' Invoice mode also passes the handling fee on its own, even though the price
                    ' argument already includes it. EscQuotes prepares the name for the
                    ' unescape('...') literal.
                    sLink = "javascript:invApplyProduct('" & component.openNull(objData.Tables(0).Rows(iCount).Item("ProductID")) & "',unescape('" & clsEncoding.EscQuotes(component.openNull(objData.Tables(0).Rows(iCount).Item("ProductName"))) & "'),'" & component.Format_Double(price) & "','" & component.Format_Double(component.openNull(objData.Tables(0).Rows(iCount).Item("Handling"))) & "')"
                Else
                    sLink = "javascript:applyProduct('" & component.openNull(objData.Tables(0).Rows(iCount).Item("ProductID")) & "',unescape('" & clsEncoding.EscQuotes(component.openNull(objData.Tables(0).Rows(iCount).Item("ProductName"))) & "'),'" & component.Format_Double(price) & "')"
                End If

                'Display data in corresponding columns
                strOutput.Send(component.startRow(iRowCount))
                strOutput.Send(component.drawColumn(1, iRowCount, component.openNull(objData.Tables(0).Rows(iCount).Item("ProductName")), False, "", 0, sLink))
                strOutput.Send(component.drawColumn(2, iRowCount, component.Format_Currency(price), False, "", 0, sLink))
                strOutput.Send(component.endRow())
            Next

            strOutput.Send(component.endTable())
            strOutput.Send(component.PageList(iRecordCount, iRecordsPerPage, iCurrentPage, "/cwadmin/admshopmall.aspx?DoAction=SelectProduct&PortalID=" & component.intPortalID & "&TopMenu=False&"))
        End If
        objData.Dispose()

        Return strOutput.HTMLsource
    End Function

#End Region

    ''' <summary>
    ''' Popup form that adds or edits one custom field. It uses the request FieldID or a new
    ''' identity. A new field's order defaults to one past the number of fields the product already
    ''' has. Options are entered in a sub-form, existing ones are listed with delete links, and Save
    ''' Field calls applyField with the field ID.
    ''' </summary>
    Public Function ADM_Product_Custom_Fields() As String
        Dim strOutput As New StringBlock

        Dim sFieldID As String = ""
        Dim sFieldName As String = ""
        Dim sFieldType As String = ""
        Dim sAnswerType As String = ""
        Dim strTitle As String = ""
        Dim bRequired As Boolean = False
        Dim iWeight As Integer = 0
        Dim iModule As Long = 0
        Dim shortSelect As String = ""
        Dim longSelect As String = ""
        Dim dropMSelect As String = ""
        Dim dropSSelect As String = ""
        Dim radioSelect As String = ""
        Dim checkSelect As String = ""
        Dim dateSelect As String = ""
        Dim ReqYSel As String = ""
        Dim ReqNSel As String = ""
        Dim sSQL As String
        Dim objData, objData2 As DataSet
        Dim objRow As DataRow

        If component.Request("FieldID") <> "" Then sFieldID = component.Request("FieldID") Else sFieldID = modIdentity.GetIdentity()

        objData = New DataSet
        sSQL = "SELECT * FROM CustomFields WHERE FieldID='" & component.FixWord(sFieldID) & "'"
        objData = control.ExecuteSQL(1, sSQL)
        If objData.Tables(0).Rows.Count = 0 Then
            strTitle = component.LangText("Add Custom Field", True)
            bRequired = False
            objData2 = New DataSet
            ' The count matches module, portal and product. Three existing fields give a default
            ' order of 4, and none gives 1.
            objData2 = control.ExecuteSQL(1, "SELECT FieldID FROM CustomFields WHERE ModuleIDs LIKE '%|" & GetModuleID & "|%' AND PortalIDs LIKE '%|" & component.intPortalID & "|%' AND UniqueIDs LIKE '%|" & component.FixWord(component.Request("ProductID")) & "|%'")
            If objData2.Tables(0).Rows.Count > 0 Then
                iWeight = objData2.Tables(0).Rows.Count + 1
            Else
                iWeight = 1
            End If
            objData2.Dispose()
        Else
            strTitle = component.LangText("Edit Custom Field", True)
            sFieldName = component.openNull(objData.Tables(0).Rows(0).Item("FieldName"))
            sAnswerType = component.openNull(objData.Tables(0).Rows(0).Item("AnswerType"))
            bRequired = component.openBoolean(objData.Tables(0).Rows(0).Item("Required"))
            iWeight = component.Format_Double(component.openNull(objData.Tables(0).Rows(0).Item("Weight")))
        End If
        objData.Dispose()

        ' A new field has an empty AnswerType, so no option is marked selected and the browser
        ' shows the first one, Short Answer.
        Select Case sAnswerType
            Case "ShortAnswer"
                shortSelect = " selected=""selected"""
            Case "LongAnswer"
                longSelect = " selected=""selected"""
            Case "DropdownM"
                dropMSelect = " selected=""selected"""
            Case "DropdownS"
                dropSSelect = " selected=""selected"""
            Case "Radio"
                radioSelect = " selected=""selected"""
            Case "Checkbox"
                checkSelect = " selected=""selected"""
            Case "Date"
                dateSelect = " selected=""selected"""
        End Select
        If bRequired Then ReqYSel = " selected=""selected""" Else ReqNSel = " selected=""selected"""

        strOutput.Send("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
        strOutput.Send("<tr class=""TableTitle"">")
        strOutput.Send("<td>" & component.LangText("Select Product") & "</td>")
        strOutput.Send("<td align=""right""><img align=""absmiddle"" style=""cursor:Pointer"" src=""" & component.GetDirValue("ImageDir", True) & "admin/close.gif"" onclick=""parent.document.getElementById('filterDropdown').innerHTML=''""></td>")
        strOutput.Send("</tr>")
        strOutput.Send("</table>")
        strOutput.Send("<br/>")

        strOutput.Send("<div id=""idError"" style=""display:none;""><p align=""center"">" & component.LangText("You must specify a field name.") & "</p></div>")

        strOutput.Send(component.startForm("#", "frmCustom"))
        strOutput.Send(component.insHidden("FieldID", sFieldID))
        strOutput.Send(component.insHidden("CustomFieldOptions", ""))
        ' A fresh ID is posted ready for the next option entered in this form.
        strOutput.Send(component.insHidden("OptionID", modIdentity.GetIdentity()))

        strOutput.Send(component.makeLabel("Field Name", True))
        strOutput.Send(component.insTextbox("FieldName", "200", "100", sFieldName) & "<br/>")

        strOutput.Send(component.makeLabel("Answer Type", True))
        strOutput.Send("<select name=""AnswerType"" onchange=""changeAnsType()"">")
        strOutput.Send("<option value=""ShortAnswer""" & shortSelect & ">" & component.LangText("Short Answer", True) & "</option>")
        strOutput.Send("<option value=""LongAnswer""" & longSelect & ">" & component.LangText("Long Answer", True) & "</option>")
        strOutput.Send("<option value=""DropdownM""" & dropMSelect & ">" & component.LangText("Dropdown", True) & " (" & component.LangText("Multiple Selection", True) & ")</option>")
        strOutput.Send("<option value=""DropdownS""" & dropSSelect & ">" & component.LangText("Dropdown", True) & " (" & component.LangText("Single Selection", True) & ")</option>")
        strOutput.Send("<option value=""Radio""" & radioSelect & ">" & component.LangText("Radio Buttons", True) & "</option>")
        strOutput.Send("<option value=""Checkbox""" & checkSelect & ">" & component.LangText("Checkboxes", True) & "</option>")
        strOutput.Send("<option value=""Date""" & dateSelect & ">" & component.LangText("Date", True) & "</option>")
        strOutput.Send("</select><br/>")

        strOutput.Send("<div id=""showOptions"" style=""display:none;"">")
        strOutput.Send(component.makeLabel("Option Name", True))
        strOutput.Send(component.insTextbox("OptionName", "150", "100") & "<br/>")

        strOutput.Send(component.makeLabel("Order"))
        ' Default option order 1, with price and recurring price 0.
        strOutput.Send(component.insTextbox("Weight", "50", "6", "1") & "<br/>")

        strOutput.Send(component.makeLabel("Price"))
        strOutput.Send(component.insTextbox("Price", "50", "6", "0") & "<br/>")

        strOutput.Send(component.makeLabel("Recurring Price"))
        strOutput.Send(component.insTextbox("RecurringPrice", "50", "6", "0") & " " & component.InsButton("Add", "javascript:optionAdd()") & "<br/>")

        strOutput.Send("<div id=""optionList"" style=""width:190px;padding-left:160px;"">")
        If component.Request("FieldID") <> "" Then
            ' Existing options of the requested field, ordered by name. Each delete link passes
            ' the option's ID and name.
            objData = control.ExecuteSQL(1, "SELECT OptionID,OptionName FROM CustomFieldOptions WHERE FieldID='" & component.FixWord(component.Request("FieldID")) & "' ORDER BY OptionName")
            For Each objRow In objData.Tables(0).Rows
                strOutput.Send("<div style=""width:190px;margin: 0 auto;"" id=""Option" & component.openNull(objRow("OptionID")) & """><div style=""width:120px;float:left;"">" & component.openNull(objRow("OptionName")) & "</div><div style=""width:70px;text-align:right;float:right;""><a href=""#"" onclick=""deleteOption('" & component.openNull(objRow("OptionID")) & "','" & component.openNull(objRow("OptionName")) & "');return false;"">" & component.LangText("Delete", True) & "</a></div></div>")
            Next
            objData.Dispose()
        End If
        strOutput.Send("</div>")
        strOutput.Send("</div>")

        strOutput.Send(component.makeLabel("Order", True))
        ' The field's own order value, distinct from the option-level Weight input above.
        strOutput.Send(component.insTextbox("FieldWeight", "50", "4", iWeight) & "<br/>")

        strOutput.Send(component.makeLabel("Required", True))
        strOutput.Send("<select name=""Required"">")
        strOutput.Send("<option value=""1""" & ReqYSel & ">" & component.LangText("Yes", True) & "</option>")
        strOutput.Send("<option value=""0""" & ReqNSel & ">" & component.LangText("No", True) & "</option>")
        strOutput.Send("</select><br/>")

        strOutput.Send("<p align=""center"">" & component.InsButton("Save Field", "javascript:applyField('" & sFieldID & "')") & "</p>")
        strOutput.Send(component.endForm())

        strOutput.Send("<script type=""text/javascript"" language=""JavaScript"">")
        ' Runs once after the form exists, so the hidden options panel matches the answer type
        ' selected when the form opens.
        strOutput.Send("changeAnsType()")
        strOutput.Send("</script>")

        Return strOutput.HTMLsource
    End Function
    ''' <summary>
    ''' Unpacks the CustomFieldOptions string built by ADM_Product_Modify, writes each field with
    ''' the product, module and portal IDs wrapped in pipes, and then writes its options. After that
    ''' it processes the posted field and option delete lists.
    ''' </summary>
    Public Sub ADM_Product_Custom_Save(ByVal sProductID As String)
        Dim strMain() As String = Nothing
        Dim strOptions() As String = Nothing
        Dim sData As String = ""
        Dim iCount As Integer
        Dim iCount2 As Integer = 0
        Dim strFieldID As String = ""
        Dim strFieldName As String = ""
        Dim strAnswerType As String = ""
        Dim strRequired As String = ""
        Dim strOptionNames As String = ""
        Dim strOptionValues As String = ""
        Dim strWeight As String = ""
        Dim Data() As String = Nothing
        Dim strValues() As String = Nothing
        Dim strOptionData() As String = Nothing

        ' The loop stops at UBound - 1, which drops the empty piece after the final "|$$|". An
        ' empty input splits into one element, so the loop does not run.
        strMain = Split(component.Request("CustomFieldOptions"), "|$$|")

        For iCount = 0 To UBound(strMain) - 1
            ' The option lists are reset for each field so that options do not carry over between
            ' fields.
            strOptionNames = ""
            strOptionValues = ""
            strOptions = Split(strMain(iCount), "|%|")
            ' Again the trailing empty piece after the last "|%|" is skipped. The example in
            ' ADM_Product_Modify yields F1, Size, DropdownS, 1 and 2 for indexes 0-4, then
            ' "OPTIONID:O1" and "Small|!|1|!|0|!|0|!|" for index 5 and up.
            For iCount2 = 0 To UBound(strOptions) - 1
                sData = strOptions(iCount2)

                Select Case iCount2
                    Case 0
                        strFieldID = sData

                    Case 1
                        strFieldName = sData

                    Case 2
                        strAnswerType = sData

                    Case 3
                        strRequired = sData

                    Case 4
                        strWeight = sData

                    Case Else
                        ' Pieces tagged OPTIONID: add to the ID list and all others add to the
                        ' value list, each followed by a comma. IDs and values are then matched by
                        ' position.
                        If Left(sData, 9) = "OPTIONID:" Then
                            strOptionNames = strOptionNames & Replace(sData, "OPTIONID:", "") & ","
                        Else
                            'Values
                            strOptionValues = strOptionValues & sData & ","
                        End If
                End Select
            Next

            ' FieldID is the key; the first value set updates name, answer type, required flag and
            ' order. The second set stores FieldType WE and wraps the module, portal and product
            ' IDs in pipes, giving for example "|41|". This is the format the '%|...|%' searches
            ' and the exact '|41|' match in USR_Shopmall_Display_Options rely on.
            component.UpdateRecord("", "CustomFields", "FieldID", strFieldID, "FieldName|%|AnswerType|%|Required|%|Weight|$$|" & strFieldName & "|%|" & strAnswerType & "|%|" & strRequired & "|%|" & strWeight, "FieldID|%|FieldType|%|ModuleIDs|%|PortalIDs|%|UniqueIDs|$$|" & strFieldID & "|%|WE|%||" & GetModuleID & "||%||" & component.intPortalID & "||%||" & sProductID & "|")
            If (strOptionNames <> "") And (strOptionValues <> "") Then
                Data = Split(strOptionNames, ",")
                strValues = Split(strOptionValues, ",")
                ' "O1,O2," splits into O1, O2 and an empty piece, and stopping at UBound - 1
                ' handles O1 and O2 only.
                For iCount2 = 0 To UBound(Data) - 1
                    ' A stored value splits into name, weight, price, recurring and a trailing
                    ' empty piece. ReDim Preserve to index 3 keeps the first four pieces, or pads
                    ' a shorter array.
                    strOptionData = Split(strValues(iCount2), "|!|")
                    ReDim Preserve strOptionData(3)
                    ' The option name fills both OptionName and OptionValue. Price and recurring
                    ' price go through Format_Double, while the weight is written as given.
                    component.UpdateRecord("", "CustomFieldOptions", "OptionID", Data(iCount2), "OptionName|%|OptionValue|%|Weight|%|Price|%|RecurringPrice|$$|" & strOptionData(0) & "|%|" & strOptionData(0) & "|%|" & strOptionData(1) & "|%|" & component.Format_Double(strOptionData(2)) & "|%|" & component.Format_Double(strOptionData(3)), "FieldID|%|OptionID|$$|" & strFieldID & "|%|" & Data(iCount2))
                Next
            End If
        Next

        'Delete custom fields
        If component.Request("CustomFieldDelete") <> "" Then
            ' The first piece is skipped, so the list is expected in the form ",id1,id2". Each
            ' field's options and its CustomFieldUsers rows are deleted together with the field.
            Data = Split(component.Request("CustomFieldDelete"), ",")
            For iCount = 1 To UBound(Data)
                control.ExecuteSQL(1, "DELETE FROM CustomFields WHERE FieldID='" & component.FixWord(Data(iCount)) & "'")
                control.ExecuteSQL(1, "DELETE FROM CustomFieldOptions WHERE FieldID='" & component.FixWord(Data(iCount)) & "'")
                control.ExecuteSQL(1, "DELETE FROM CustomFieldUsers WHERE FieldID='" & component.FixWord(Data(iCount)) & "'")
            Next
        End If

        'Delete custom field options
        If component.Request("CustomFieldOptionDelete") <> "" Then
            ' Same leading-comma form as the field list; only the named option rows are removed.
            Data = Split(component.Request("CustomFieldOptionDelete"), ",")
            For iCount = 1 To UBound(Data)
                control.ExecuteSQL(1, "DELETE FROM CustomFieldOptions WHERE OptionID='" & component.FixWord(Data(iCount)) & "'")
            Next
        End If
    End Sub

#End Region

End Class
