Imports System.Data.SqlClient

''' <summary>
''' Builds the HTML for a discount-coupon module: a management list for admins or owners, public
''' category and newest-coupon listings, a keyword and radius search, a printable coupon sheet, and
''' the add/edit form with its save handler. Every method collects markup in its own StringBlock and
''' returns HTMLsource. Each method reads request values, settings and localized text through the
''' shared component helper and runs SQL strings through control. Listings wrap their coupons in a
''' frmPrint form whose checked DiscountID boxes post to discounts_print.aspx, and
''' USR_Discounts_Print renders a comma-joined DiscountID list like the one those boxes produce.
''' PUB_Discounts_Modify emits the form that PUB_Discounts_Save reads back, tied together by the
''' DiscountID, NewRec, CatID and FileName fields.
''' </summary>
Public Class clsDiscounts
    ''' <summary>
    ''' Executes every SQL string in this class; each call passes 1 as the first argument and reads
    ''' only the first table of the returned DataSet.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper used for request values, session user, settings, localized text, paging and
    ''' all HTML building; one instance belongs to each clsDiscounts object, so every method here
    ''' works through the same helper.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Module key handed to Setup, filter, category, upload, points and activity calls so they read
    ''' this module's settings and store files under it; changing it would point all of those calls
    ''' at another module's data.
    ''' </summary>
    Const GetModuleID As Long = 5

#Region "Public Functions"
    ''' <summary>
    ''' Returns the management list of discounts with row checkboxes, bulk-action controls and a
    ''' page list; fromAdmin picks between the admin filtered view of all discounts and a view of
    ''' only the signed-in user's own discounts. The login check runs before any query, and each
    ''' listed row costs one extra query for its category name.
    ''' </summary>
    Public Function PUB_Discounts_Manage(ByVal fromAdmin As Boolean) As String
        Dim FilterNames As ArrayList
        Dim FilterValues As ArrayList
        Dim Link As String
        Dim iPageNum, intPageSize, intPageStart, intPageEnd, intTotalRecords, intTotalPages, i As Integer
        Dim PageList As String
        Dim ModuleData, ModuleData2 As DataSet
        Dim strSql As String
        Dim strWhere As String
        Dim StringBlock As New StringBlock

        iPageNum = 0
        intPageSize = 0
        intPageStart = 0
        intPageEnd = 0
        intTotalRecords = 0
        intTotalPages = 0
        i = 0
        Link = ""
        strSql = ""
        strWhere = ""

        FilterNames = New ArrayList
        FilterValues = New ArrayList

        'Make sure the user is logged in
        component.RequireLogin(2, fromAdmin)

        ' Admin mode builds a WHERE clause from the module's saved filters and prints the filter
        ' controls, then hands that clause to Category_SQL_Manage_Select to join DiscountSystem
        ' with Categories; the "Mod." prefix matches the table alias used in the SELECT.
        If fromAdmin = True Then
            'Create the filter effect
            strWhere = component.Filter_Where_Clause(GetModuleID, False, "Mod.")
            ' The filter effect markup goes out before the list so it appears above the table even
            ' when no rows match.
            StringBlock.Send(component.Filter_Effect(GetModuleID))

            'Generate sql string
            strSql = "SELECT Mod.* FROM DiscountSystem AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWhere) & " ORDER BY Mod.DiscountCode"
        Else
            ' Non-admin users are limited to rows whose UserID equals the session user, so they
            ' can only list discounts they posted themselves.
            strSql = "SELECT Mod.* FROM DiscountSystem AS Mod WHERE Mod.UserID='" & component.Session_User_ID & "' ORDER BY Mod.DiscountCode"
        End If

        'Dimension variables
        ModuleData = New DataSet
        ' Ordering by DiscountCode here is what makes the page slices below stable from one
        ' request to the next.
        ModuleData = control.ExecuteSQL(1, strSql)

        ' An empty result prints only the localized message and skips the form, table and page
        ' list entirely.
        If ModuleData.Tables(0).Rows.Count = 0 Then
            StringBlock.Send("<p class=""errorMsg"">" & component.LangText("No discounts have been added.", True) & "</p>")
        Else

            ' Both forms are named frmDiscounts, which the filter table and the check-all box
            ' below refer to; the admin form also carries the portal ID so the post stays within
            ' the current portal.
            If fromAdmin = True Then
                'Start the page form
                StringBlock.Send(component.startForm("/cwadmin/admdiscounts.aspx?PortalID=" & CStr(component.intPortalID), "frmDiscounts", "post"))

                'Insert the filters as hidden variables
                StringBlock.Send(component.Filter_Inputs(GetModuleID))
            Else
                'Start the page form
                StringBlock.Send(component.startForm("discounts.aspx", "frmDiscounts", "post"))
            End If

            'Add action filters to array list
            FilterNames.Add("Delete discounts")
            ' The delete action is offered in both modes; names are the visible labels and values
            ' are sent under the DoAction field, so both lists must stay the same length and in
            ' matching order.
            FilterValues.Add("DeleteDiscounts")
            ' Copy and move to category are admin-only, so a non-admin user never gets those
            ' DoAction values from this form.
            If fromAdmin = True Then
                FilterNames.Add("Copy to category")
                FilterValues.Add("CopyCategory")
                FilterNames.Add("Move to category")
                FilterValues.Add("MoveCategory")
            End If

            'Draw action filters
            StringBlock.Send(component.drawFilterTable(FilterNames, FilterValues, "frmDiscounts", fromAdmin, "DoAction"))

            'Start the table
            StringBlock.Send(component.startTable(GetModuleID))

            'Insert the title bar
            StringBlock.Send(component.drawTitleBar("Manage Discounts", "4"))

            'Draw the row
            StringBlock.Send(component.startRow)

            'Draw the title columns
            StringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", , , " onclick=""checkAll(this.form);"""), True))
            ' Four title columns here match the "4" passed to drawTitleBar above; adding a column
            ' means changing that count too.
            StringBlock.Send(component.drawColumn(2, 0, "Discount Code", True))
            StringBlock.Send(component.drawColumn(3, 0, "Category", True))
            ' The header reads Markoff Price, and each row fills it as currency or as a percentage
            ' depending on PriceType.
            StringBlock.Send(component.drawColumn(4, 0, "Markoff Price", True))

            'End the row
            StringBlock.Send(component.endRow)

            'Find out what page to show
            iPageNum = Val(component.Request("Page"))

            'Find out total number of records to show
            intPageSize = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1

            'find the total records to show
            intTotalRecords = ModuleData.Tables(0).Rows.Count

            'find out how many pages there are
            If intPageSize <> 0 Then intTotalPages = intTotalRecords / intPageSize

            'if the page number they want is the first page they want, no back buttons
            If iPageNum <= 1 Then
                ' Page numbers of zero or below, including a missing or non-numeric Page value
                ' that Val turns into 0, are clamped to the first page.
                intPageStart = 0
                iPageNum = 1
            Else
                ' intPageSize is one less than the configured records per page, so both ends of
                ' the slice are inclusive; with RecPerAPage 10 the size is 9 and page 2 starts at
                ' 2*9 - 9 + 2 - 1 = 10 and ends at 19, giving ten rows per page.
                intPageStart = (iPageNum * intPageSize) - intPageSize + iPageNum - 1
            End If

            'Find out the page end
            intPageEnd = intPageStart + intPageSize

            'Make sure the page end is not too big
            If intTotalRecords < intPageEnd Then intPageEnd = intTotalRecords - 1

            'Set count value
            i = 1

            'List the Category Modules data in a table
            ModuleData2 = New DataSet
            For intCounter = intPageStart To intPageEnd
                ' When the record count equals intPageEnd the clamp above does not lower it, so
                ' this guard stops the loop before reading one row past the end; with 19 rows,
                ' page 2 runs 10 to 19 and exits at index 19.
                If ModuleData.Tables(0).Rows.Count = intCounter Then Exit For
                ' i starts at 1 and is raised before each row, so the title row uses 0 and data
                ' rows get 2, 3, 4 and so on as their row index for startRow and drawColumn.
                i = i + 1

                If fromAdmin = True Then
                    ' The admin edit link carries the current filter query string and portal ID so
                    ' the edit page can return to the same filtered list.
                    Link = "/cwadmin/admdiscounts.aspx?DoAction=ModifyDiscount&DiscountID=" & component.openNull(ModuleData.Tables(0).Rows(intCounter)("DiscountID")) & component.Filter_QueryString(GetModuleID) & "&PortalID=" & CStr(component.intPortalID)
                Else
                    ' The user edit link only carries the DiscountID; ownership is enforced later
                    ' by the UserID clause in PUB_Discounts_Modify.
                    Link = "discounts.aspx?DoAction=ModifyDiscount&DiscountID=" & component.openNull(ModuleData.Tables(0).Rows(intCounter)("DiscountID"))
                End If

                'Start the row
                StringBlock.Send(component.startRow(i))

                'Draw the row columns
                StringBlock.Send(component.drawColumn(1, i, component.insCheckbox("DiscountID", component.openNull(ModuleData.Tables(0).Rows(intCounter)("DiscountID")))))
                ' The checkbox above is named DiscountID for every row, so the posted bulk action
                ' receives all checked IDs under one field name.
                StringBlock.Send(component.drawColumn(2, i, component.openNull(ModuleData.Tables(0).Rows(intCounter)("DiscountCode")), , , , Link))

                'Find out the category name
                strSql = "SELECT CategoryName FROM Categories WHERE CatID='" & component.openNull(ModuleData.Tables(0).Rows(intCounter)("CatID"), True) & "'"
                ' One lookup per displayed row resolves CatID to a name; only the rows on the
                ' current page pay this cost, not the whole result set.
                ModuleData2 = control.ExecuteSQL(1, strSql)

                'Make sure category still exists and draw column
                If ModuleData2.Tables(0).Rows.Count = 0 Then
                    ' A CatID with no matching category row is shown as Root Level rather than
                    ' left blank, which covers deleted categories as well as top-level entries.
                    StringBlock.Send(component.drawColumn(3, i, component.LangText("Root Level", True), , , , Link))
                Else
                    StringBlock.Send(component.drawColumn(3, i, component.openNull(ModuleData2.Tables(0).Rows(0)("CategoryName")), , , , Link))
                End If
                ' The per-row DataSet is released on every pass, since a new one is assigned by
                ' the next lookup.
                ModuleData2.Dispose()

                'Draw the markoff price
                If Val(component.openNull(ModuleData.Tables(0).Rows(intCounter)("PriceType"))) = 0 Or Val(component.openNull(ModuleData.Tables(0).Rows(intCounter)("PriceType"))) = 2 Then
                    StringBlock.Send(component.drawColumn(4, i, component.Format_Currency(component.openNull(ModuleData.Tables(0).Rows(intCounter)("PriceOff"))), , , , Link))
                Else
                    StringBlock.Send(component.drawColumn(4, i, component.openNull(ModuleData.Tables(0).Rows(intCounter)("PriceOff")) & "%", , , , Link))
                End If

                'End the row
                StringBlock.Send(component.endRow)
            Next intCounter

            'End the table
            StringBlock.Send(component.endTable)

            'End Form
            StringBlock.Send(component.endForm)

            'Create page list
            If fromAdmin = True Then
                ' The page-list base URL keeps DoAction, portal and filter values and ends in & so
                ' another query field can follow; PageList receives the same intPageSize used for
                ' slicing so its page count matches.
                StringBlock.Send(component.PageList(intTotalRecords, intPageSize, iPageNum, "/cwadmin/admdiscounts.aspx?DoAction=ManageDiscounts&PortalID=" & CStr(component.intPortalID) & component.Filter_QueryString(GetModuleID) & "&"))
            Else
                ' The user page list returns to the MyDiscounts action on the public page.
                StringBlock.Send(component.PageList(intTotalRecords, intPageSize, iPageNum, "discounts.aspx?DoAction=MyDiscounts&"))
            End If
        End If
        ' Released here so both the empty and non-empty paths free the main result set.
        ModuleData.Dispose()

        ' The accumulated markup is the function's return value.
        PUB_Discounts_Manage = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Public landing view: draws the module's category layout and, when the DiscountsDisplayNewest
    ''' setting is exactly "Yes", appends the ten newest coupons.
    ''' </summary>
    Public Function USR_Discounts_Main() As String
        Dim StringBlock As New StringBlock

        StringBlock.Send(component.Category_Layout_Load(GetModuleID, "discounts.aspx"))
        If component.Setup(GetModuleID, "DiscountsDisplayNewest") = "Yes" Then
            ' The count is passed as text because PUB_Discounts_Newest places it straight into its
            ' SELECT TOP clause.
            StringBlock.Send(PUB_Discounts_Newest("10"))
        End If

        USR_Discounts_Main = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Lists active coupons for the CatID in the request, one printable coupon block per row,
    ''' sliced into pages the same way as the management list, with a print button above and below.
    ''' </summary>
    Public Function USR_Discounts_Category() As String
        Dim iPageNum, intPageSize, intPageStart, intPageEnd, intTotalRecords, intTotalPages, i As Integer
        Dim ModuleData As DataSet
        Dim Price As String
        Dim StringBlock As New StringBlock

        iPageNum = 0
        intPageSize = 0
        intPageStart = 0
        intPageEnd = 0
        intTotalRecords = 0
        intTotalPages = 0
        i = 0
        Price = ""

        StringBlock.Send(component.Category_Layout_Load(GetModuleID, "discounts.aspx"))

        'List the modules data in a table
        ModuleData = New DataSet
        ' Only coupons that are shown on the web, not yet expired by the database server's clock,
        ' and with quantity above zero are returned. A shared category (Sharing 1) shows coupons
        ' from any portal, while an unshared one (Sharing 0) shows only coupons whose PortalID is
        ' the current portal. Soonest expiry comes first.
        ModuleData = control.ExecuteSQL(1, "SELECT DS.DiscountID,DS.CatID,DS.PriceType,DS.CompanyName,DS.DiscountCode,DS.ExpireDate,DS.Quantity,DS.PriceOff,DS.LabelText,DS.Disclaimer," & component.Upload_SQL_Select("DS.DiscountID", GetModuleID, 1, "FileName1") & "," & component.Upload_SQL_Select("DS.DiscountID", GetModuleID, 2, "FileName2") & " FROM DiscountSystem AS DS, Categories AS CAT WHERE DS.CatID=CAT.CatID AND ShowWeb='1' AND ExpireDate > getDate() AND Quantity > '0' AND (CAT.CatID='" & component.FixWord(component.Request("CatID")) & "' AND CAT.Sharing='1' OR CAT.CatID='" & component.FixWord(component.Request("CatID")) & "' AND CAT.Sharing='0' AND DS.PortalID='" & CStr(component.intPortalID) & "') ORDER BY ExpireDate")

        'Find out what page to show
        iPageNum = Val(component.Request("Page"))

        'Find out total number of records to show
        intPageSize = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1

        'find the total records to show
        intTotalRecords = ModuleData.Tables(0).Rows.Count

        'find out how many pages there are
        If intPageSize <> 0 Then intTotalPages = intTotalRecords / intPageSize

        'if the page number they want is the first page they want, no back buttons
        If iPageNum <= 1 Then
            intPageStart = 0
            iPageNum = 1
        Else
            ' Same inclusive slice as the management list: with RecPerAPage 5 the size is 4 and
            ' page 3 starts at 3*4 - 4 + 3 - 1 = 10 and ends at 14.
            intPageStart = (iPageNum * intPageSize) - intPageSize + iPageNum - 1
        End If

        'Find out the page end
        intPageEnd = intPageStart + intPageSize

        'Make sure the page end is not too big
        If intTotalRecords < intPageEnd Then intPageEnd = intTotalRecords - 1

        ' The script, print form and coupon table are drawn only when at least one coupon exists;
        ' the page list below is still emitted either way.
        If ModuleData.Tables(0).Rows.Count > 0 Then
            'Draw the print script
            StringBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
            ' printDiscount returns true as soon as it finds a checked DiscountID box; with none
            ' checked it returns nothing, so the button's == true test fails and the alert is
            ' shown instead of submitting.
            StringBlock.Send("function printDiscount()")
            StringBlock.Send("{")
            StringBlock.Send("var chkBoxes = document.getElementsByName('DiscountID');")
            StringBlock.Send("for(var i = 0; i < chkBoxes.length; i++)")
            StringBlock.Send("{")
            StringBlock.Send("if(chkBoxes[i].checked == true)")
            StringBlock.Send("{")
            StringBlock.Send("return true;")
            StringBlock.Send("}")
            StringBlock.Send("}")
            StringBlock.Send("}")
            StringBlock.Send("</script>")

            'Start print form
            StringBlock.Send(component.startForm("discounts_print.aspx", "frmPrint", "post", False, "_blank"))
            ' Sent with the checked DiscountID boxes so the print page receives View=Print
            ' alongside the selected IDs.
            StringBlock.Send(component.insHidden("View", "Print"))

            'Start the table
            StringBlock.Send("<table width=""520"">")

            'Draw the button
            StringBlock.Send("<tr><td colspan=""2"">" & component.InsButton("Print Selected Coupons", "javascript:if(printDiscount() == true){document.frmPrint.submit();}else{alert(unescape('" & clsEncoding.EscQuotes(component.LangText("No discounts selected", True)) & "'))}", "print.png", "") & "</td></tr>")

            'List the Category Modules data in a table
            For intCounter = intPageStart To intPageEnd
                ' Stops before indexing past the last row when the page end equals the row count.
                If ModuleData.Tables(0).Rows.Count = intCounter Then Exit For

                'Generate the price
                Select Case Val(component.openNull(ModuleData.Tables(0).Rows(intCounter)("PriceType")))
                    ' PriceType 0 renders as currency followed by the localized "Off", 1 as
                    ' PriceOff with a percent sign, and every other value, such as 2 for fixed
                    ' price, as plain currency; a PriceOff of 5 gives "$5.00 Off", "5%" or "$5.00"
                    ' depending on the currency format helper.
                    Case 0
                        Price = component.Format_Currency(component.openNull(ModuleData.Tables(0).Rows(intCounter)("PriceOff"))) & " " & component.LangText("Off", True)
                    Case 1
                        Price = component.openNull(ModuleData.Tables(0).Rows(intCounter)("PriceOff")) & "%"
                    Case Else
                        Price = component.Format_Currency(component.openNull(ModuleData.Tables(0).Rows(intCounter)("PriceOff")))
                End Select

                'Start the row
                StringBlock.Send("<tr>")

                'Draw the row columns
                StringBlock.Send("<td width=""20"" align=""center"">" & component.insCheckbox("DiscountID", component.openNull(ModuleData.Tables(0).Rows(intCounter)("DiscountID"))) & "</td>")
                ' Each coupon is its own fixed-size nested table inside the row's second cell,
                ' next to its checkbox cell.
                StringBlock.Send("<td><table class=""DiscountTable"" width=""500"" height=""231"" align=""center"" cellpadding=""0"" cellspacing=""0"">")
                StringBlock.Send("<tr>")
                StringBlock.Send("<td valign=""top""><br/><table align=""center"" height=""187"" cellpadding=""0"" cellspacing=""0"" width=""95%"">")
                StringBlock.Send("<tr class=""TableHeader"">")
                StringBlock.Send("<td colspan=""2"" align=""center"" height=""20""><table cellpadding=""0"" cellspacing=""0"" width=""98%""><tr>")
                StringBlock.Send("<td width=""33%""><b>" & component.LangText("Code:", True) & "</b> " & component.openNull(ModuleData.Tables(0).Rows(intCounter)("DiscountCode")) & "</td>")
                StringBlock.Send("<td width=""33%"" align=""center""><b>" & component.LangText("Expires:", True) & "</b> " & component.Format_Date(component.openNull(ModuleData.Tables(0).Rows(intCounter)("ExpireDate")), 1, 1) & "</td>")
                StringBlock.Send("<td width=""33%"" align=""right""><b>" & component.LangText("Quantity:", True) & "</b> " & component.openNull(ModuleData.Tables(0).Rows(intCounter)("Quantity")) & "</td>")
                StringBlock.Send("</tr></table></td>")
                StringBlock.Send("</tr>")
                ' The company line is added only when a company name is present, so coupons
                ' without one have one row fewer.
                If component.openNull(ModuleData.Tables(0).Rows(intCounter)("CompanyName")) <> "" Then
                    StringBlock.Send("<tr>")
                    StringBlock.Send("<td colspan=""2"" align=""center""><b>" & component.openNull(ModuleData.Tables(0).Rows(intCounter)("CompanyName")) & "</b></td>")
                    StringBlock.Send("</tr>")
                End If
                StringBlock.Send("<tr>")
                ' Upload slot 1 is the product image and is drawn beside the price only when a
                ' file name came back for it.
                If component.openNull(ModuleData.Tables(0).Rows(intCounter)("FileName1")) <> "" Then StringBlock.Send("<td valign=""top"" width=""1""><br/>" & component.LoadImage(component.openNull(ModuleData.Tables(0).Rows(intCounter)("FileName1")), GetModuleID, 1, False, "left") & "</td>")
                StringBlock.Send("<td align=""center"" width=""100%""><span class=""DiscountPrice"">" & Price & "</span>")
                If component.openNull(ModuleData.Tables(0).Rows(intCounter)("LabelText")) <> "" Then StringBlock.Send("<br/><span class=""DiscountLabel"">" & component.openNull(ModuleData.Tables(0).Rows(intCounter)("LabelText")) & "</span>")
                StringBlock.Send("</td>")
                StringBlock.Send("</tr>")
                StringBlock.Send("<td colspan=""2"" height=""20"">")
                StringBlock.Send("<table width=""100%"">")
                StringBlock.Send("<tr>")
                If component.openNull(ModuleData.Tables(0).Rows(intCounter)("Disclaimer")) <> "" Then StringBlock.Send("<td width=""100%"" valign=""Bottom""><b>" & component.LangText("Disclaimer:", True) & "</b> " & component.openNull(ModuleData.Tables(0).Rows(intCounter)("Disclaimer")) & "</td>")
                ' Upload slot 2 is the bar code; without one, the stock barcode.gif is shown
                ' unless the DiscountsDefaultBar setting is exactly "No".
                If component.openNull(ModuleData.Tables(0).Rows(intCounter)("FileName2")) <> "" Then
                    StringBlock.Send("<td align=""right"">" & component.insImage(component.GetDirValue("ImageDir", True) & component.openNull(ModuleData.Tables(0).Rows(intCounter)("FileName2")), "Discount Barcode") & "</td>")
                Else
                    StringBlock.Send("<td align=""right"">" & IIf(component.Setup(GetModuleID, "DiscountsDefaultBar") <> "No", component.insImage(component.GetDirValue("ImageDir", True) & "admin/barcode.gif", "Discount Barcode"), "") & "</td>")
                End If
                StringBlock.Send("</tr>")
                StringBlock.Send("</table></td>")
                StringBlock.Send("</tr>")
                StringBlock.Send("</table></td>")
                StringBlock.Send("</tr>")
                StringBlock.Send("</table>")
                StringBlock.Send("<br/></td>")
                StringBlock.Send("</tr>")
            Next intCounter

            'Draw the button
            StringBlock.Send("<tr><td colspan=""2"">" & component.InsButton("Print Selected Coupons", "javascript:if(printDiscount() == true){document.frmPrint.submit();}else{alert(unescape('" & clsEncoding.EscQuotes(component.LangText("No discounts selected", True)) & "'))}", "print.png", "") & "</td></tr>")

            'End the table
            StringBlock.Send("</table>")

            'End Form
            StringBlock.Send(component.endForm)
        End If
        ' The page list is built after the DataSet is released because it only needs the saved
        ' counts, and its links keep CatID and ListUnder so the next page stays in the same
        ' category.
        ModuleData.Dispose()

        'Create page list
        StringBlock.Send(component.PageList(intTotalRecords, intPageSize, iPageNum, "discounts.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder")) & "&"))

        ' The accumulated markup is the function's return value.
        USR_Discounts_Category = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Renders one coupon block per ID in the comma-separated DiscountID request value and ends
    ''' with a script that opens the browser's print dialog.
    ''' </summary>
    Public Function USR_Discounts_Print() As String
        Dim StringBlock As New StringBlock
        Dim ResultsID() As String = Nothing
        Dim Price As String = ""
        Dim ModuleData As New DataSet

        'Get selections
        ResultsID = Split(component.Request("DiscountID"), ",")

        'Get data
        For intCounter = 0 To UBound(ResultsID)
            ' Each ID is looked up by itself, with no ShowWeb, expiry or quantity condition, so
            ' any existing DiscountID is printed; blank entries from a trailing or doubled comma
            ' simply match nothing.
            ModuleData = control.ExecuteSQL(1, "SELECT DiscountID,CatID,PriceType,CompanyName,DiscountCode,ExpireDate,Quantity,PriceOff,LabelText,Disclaimer," & component.Upload_SQL_Select("DiscountID", GetModuleID, 1, "FileName1") & "," & component.Upload_SQL_Select("DiscountID", GetModuleID, 2, "FileName2") & " FROM DiscountSystem WHERE DiscountID='" & component.FixWord(ResultsID(intCounter)) & "'")

            ' IDs that match no row are skipped silently, so the sheet holds only the coupons that
            ' were found.
            If ModuleData.Tables(0).Rows.Count > 0 Then
                'Generate the price
                Select Case Val(component.openNull(ModuleData.Tables(0).Rows(0)("PriceType")))
                    ' Same price rule as the listings: 0 is currency plus "Off", 1 is a
                    ' percentage, anything else is plain currency.
                    Case 0
                        Price = component.Format_Currency(component.openNull(ModuleData.Tables(0).Rows(0)("PriceOff"))) & " " & component.LangText("Off", True)
                    Case 1
                        Price = component.openNull(ModuleData.Tables(0).Rows(0)("PriceOff")) & "%"
                    Case Else
                        Price = component.Format_Currency(component.openNull(ModuleData.Tables(0).Rows(0)("PriceOff")))
                End Select

                'Draw the coupon
                StringBlock.Send("<table class=""DiscountTable"" width=""500"" height=""231"">")
                StringBlock.Send("<tr>")
                ' The coupon layout repeats the listing markup but without the checkbox column,
                ' since nothing is selected on the print sheet.
                StringBlock.Send("<td valign=""top""><br/>")
                StringBlock.Send("<table width=""95%"" height=""187"">")
                StringBlock.Send("<tr class=""TableHeader"">")
                StringBlock.Send("<td colspan=""2"" align=""center"" height=""20""><table cellpadding=""0"" cellspacing=""0"" width=""98%""><tr>")
                StringBlock.Send("<td width=""33%""><b>" & component.LangText("Code:", True) & "</b> " & component.openNull(ModuleData.Tables(0).Rows(0)("DiscountCode")) & "</td>")
                StringBlock.Send("<td width=""33%"" align=""center""><b>" & component.LangText("Expires:", True) & "</b> " & component.Format_Date(component.openNull(ModuleData.Tables(0).Rows(0)("ExpireDate")), 1, 1) & "</td>")
                StringBlock.Send("<td width=""33%"" align=""right""><b>" & component.LangText("Quantity:", True) & "</b> " & component.openNull(ModuleData.Tables(0).Rows(0)("Quantity")) & "</td>")
                StringBlock.Send("</tr>")
                StringBlock.Send("</table>")
                StringBlock.Send("</td>")
                StringBlock.Send("</tr>")
                If component.openNull(ModuleData.Tables(0).Rows(0)("CompanyName")) <> "" Then
                    StringBlock.Send("<tr>")
                    StringBlock.Send("<td colspan=""2"" align=""center""><b>" & component.openNull(ModuleData.Tables(0).Rows(0)("CompanyName")) & "</b></td>")
                    StringBlock.Send("</tr>")
                End If
                StringBlock.Send("<tr>")
                ' The product image in upload slot 1 is shown only when one exists.
                If component.openNull(ModuleData.Tables(0).Rows(0)("FileName1")) <> "" Then StringBlock.Send("<td valign=""top"" width=""1""><br/>" & component.LoadImage(component.openNull(ModuleData.Tables(0).Rows(0)("FileName1")), GetModuleID, 1, False, "left") & "</td>")
                StringBlock.Send("<td align=""center"" width=""100%""><span class=""DiscountPrice"">" & Price & "</span>")
                If component.openNull(ModuleData.Tables(0).Rows(0)("LabelText")) <> "" Then StringBlock.Send("<br/><span class=""DiscountLabel"">" & component.openNull(ModuleData.Tables(0).Rows(0)("LabelText")) & "</span>")
                StringBlock.Send("</td>")
                StringBlock.Send("</tr>")
                StringBlock.Send("<td colspan=""2"" height=""20"">")
                StringBlock.Send("<table width=""100%"">")
                StringBlock.Send("<tr>")
                If component.openNull(ModuleData.Tables(0).Rows(0)("Disclaimer")) <> "" Then StringBlock.Send("<td width=""100%"" valign=""Bottom""><b>" & component.LangText("Disclaimer:", True) & "</b> " & component.openNull(ModuleData.Tables(0).Rows(0)("Disclaimer")) & "</td>")
                ' The bar code image from slot 2 is used when present; otherwise the stock barcode
                ' is shown unless DiscountsDefaultBar is "No".
                If component.openNull(ModuleData.Tables(0).Rows(0)("FileName2")) <> "" Then
                    StringBlock.Send("<td align=""right"">" & component.insImage(component.GetDirValue("ImageDir", True) & component.openNull(ModuleData.Tables(0).Rows(0)("FileName2")), "Discount Barcode") & "</td>")
                Else
                    StringBlock.Send("<td align=""right"">" & IIf(component.Setup(GetModuleID, "DiscountsDefaultBar") <> "No", component.insImage(component.GetDirValue("ImageDir", True) & "admin/barcode.gif", "Discount Barcode"), "") & "</td>")
                End If
                StringBlock.Send("</tr>")
                StringBlock.Send("</table>")
                StringBlock.Send("</td>")
                StringBlock.Send("</tr>")
                StringBlock.Send("</table>")
                StringBlock.Send("</td>")
                StringBlock.Send("</tr>")
                StringBlock.Send("</table>")
                StringBlock.Send("<br/></td>")
                StringBlock.Send("</tr>")
            End If
            ' Each lookup result is released inside the loop, because the next ID replaces it.
            ModuleData.Dispose()
        Next intCounter

        'Draw the print script
        StringBlock.Send("<script type=""text/javascript"" language=""JavaScript"">window.print();</script>")

        ' The print call is written after all coupons so the dialog opens once the whole sheet is
        ' in the page.
        USR_Discounts_Print = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Handles the DiscountSave post from PUB_Discounts_Modify: checks ownership for non-admins,
    ''' logs an add or edit activity, writes the record, stores up to two uploaded images, and
    ''' always ends with a redirect back to the admin page or the user's category page.
    ''' </summary>
    Public Sub PUB_Discounts_Save(ByVal fromAdmin As Boolean)
        Dim DiscountID, ActionText, FormFieldList, LinkPath As String, FileName() As String = Nothing


        If fromAdmin = True Then
            ' The admin return target keeps the current portal.
            LinkPath = "/cwadmin/admdiscounts.aspx?PortalID=" & CStr(component.intPortalID)
        Else
            ' The user return target rebuilds the category view from the posted CatID and
            ' ListUnder values, URL-encoded for the query string.
            LinkPath = "discounts.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder"))
        End If

        ' A non-admin user posting an ID that belongs to someone else is sent back before anything
        ' is logged or written.
        If fromAdmin <> True AndAlso component.Record_Owned_By_Other("DiscountSystem", "DiscountID", component.Request("DiscountID")) Then
            component.Redirect(LinkPath)
            Exit Sub
        End If

        ' Any NewRec value other than "Y" counts as an edit of the posted DiscountID.
        If component.Request("NewRec") <> "Y" Then
            DiscountID = component.Request("DiscountID")
            ActionText = component.LangText("Discount coupon successfully edited", True) & vbCrLf
            ' The activity entry is written before the record is saved, so it is logged even if
            ' the update that follows does not complete.
            component.Activity_Write("EDITCOUPON", ActionText, GetModuleID, DiscountID)
        Else
            ' A new record normally arrives with the ID that PUB_Discounts_Modify placed in the
            ' hidden DiscountID field; a fresh ID is fetched only when that field is empty.
            If component.Request("DiscountID") <> "" Then
                DiscountID = component.Request("DiscountID")
            Else
                DiscountID = GetIdentity()
            End If
            ActionText = component.LangText("New discount coupon successfully posted", True) & vbCrLf
            component.Activity_Write("ADDCOUPON", ActionText, GetModuleID, DiscountID)
        End If

        'Get file names
        FileName = Split(component.Request("FileName"), ",")
        ' The new-coupon form posts two file inputs both named FileName, which arrive
        ' comma-joined; resizing to upper bound 1 keeps exactly two slots, so FileName(0) and
        ' FileName(1) below always exist, with absent names left as Nothing and any extra names
        ' dropped.
        ReDim Preserve FileName(1)

        'Declare the field list
        FormFieldList = "DatePosted,CatID,DiscountCode,CompanyName,LabelText,Disclaimer,City,State,PostalCode,Country,PortalID,Quantity,PriceType"

        'Save the record
        component.UpdateRecord(FormFieldList, "DiscountSystem", "DiscountID", DiscountID, "PriceOff|%|ShowWeb|%|ExpireDate|$$|" & component.Request("MarkOff") & "|%|1|%|" & component.Format_Date(component.Request("ExpireDate"), 2), "DiscountID|%|UserID|%|Visits|$$|" & DiscountID & "|%|" & component.Session_User_ID & "|%|0")

        'Save the record
        component.Upload_Save_Record(GetModuleID, DiscountID, "ImageDir", "1", FileName(0))
        component.Upload_Save_Record(GetModuleID, DiscountID, "ImageDir", "2", FileName(1))

        'Redirect the user
        component.Redirect(LinkPath)
    End Sub

    ''' <summary>
    ''' Builds the add/edit form for one discount. It first carries out any pending image delete or
    ''' upload action, then loads the record so the form reflects that change. A missing record, or
    ''' for non-admins one they do not own, is treated as a new coupon with a freshly issued ID.
    ''' ActionText doubles as the mode flag, so the later "Edit Discount" comparisons must keep the
    ''' same literal.
    ''' </summary>
    Public Function PUB_Discounts_Modify(ByVal fromAdmin As Boolean) As String
        Dim fso As New FSOScript.FileSystemObject
        Dim StringBlock As New StringBlock
        Dim ActionText, ExpireDate, FileName1, FileName2, ShowWeb, strSql, strID, strDiscountCode, strCompanyName, strQuantity, strLabelText, strDisclaimer, PriceOff, PriceTypeDollar, PriceTypePercent, PriceTypeFixed, NewRec, strCity, strCatID, strState, strZip, strCountry, ErrorMsg, strPortalID As String
        Dim ModuleData As DataSet

        ErrorMsg = ""
        PriceOff = ""
        strID = ""
        NewRec = ""
        strDiscountCode = ""
        ExpireDate = ""
        PriceTypeDollar = ""
        PriceTypePercent = ""
        PriceTypeFixed = ""
        FileName1 = ""
        FileName2 = ""
        ShowWeb = ""
        strLabelText = ""
        strDisclaimer = ""
        strCity = ""
        strState = ""
        strZip = ""
        strCountry = ""
        strCatID = ""
        strCompanyName = ""
        strQuantity = ""

        'Deletes the attached image
        If component.Request("DoAction") = "DeletePicture" Then
            ' Upload slot 1 holds the product image; the non-admin delete adds the session UserID
            ' to the match so users can only remove files on their own records.
            If fromAdmin = True Then
                component.Upload_Delete_File("UniqueID,pType", component.Request("DiscountID") & ",1", GetModuleID)
            Else
                component.Upload_Delete_File("UniqueID,pType,UserID", component.Request("DiscountID") & ",1," & component.Session_User_ID, GetModuleID)
            End If
        End If

        'Deletes the attached image
        If component.Request("DoAction") = "DeleteBarCode" Then
            ' Slot 2 holds the bar code image and is deleted under the same admin versus owner
            ' rule as the product image.
            If fromAdmin = True Then
                component.Upload_Delete_File("UniqueID,pType", component.Request("DiscountID") & ",2", GetModuleID)
            Else
                component.Upload_Delete_File("UniqueID,pType,UserID", component.Request("DiscountID") & ",2," & component.Session_User_ID, GetModuleID)
            End If
        End If

        'Save the data file
        If component.Request("DoAction") = "ImageSave" And (fromAdmin = True OrElse Not component.Record_Owned_By_Other("DiscountSystem", "DiscountID", component.Request("DiscountID"))) Then
            ' Image uploads on an existing record are accepted for admins or when the record is
            ' not owned by another user, and saved into slot 1.
            component.Upload_Save_Record(GetModuleID, component.Request("DiscountID"), "ImageDir", "1")
        End If

        'Save the data file
        If component.Request("DoAction") = "BarCodeSave" And (fromAdmin = True OrElse Not component.Record_Owned_By_Other("DiscountSystem", "DiscountID", component.Request("DiscountID"))) Then
            ' The bar code upload follows the same ownership check and goes into slot 2.
            component.Upload_Save_Record(GetModuleID, component.Request("DiscountID"), "ImageDir", "2")
        End If

        'Create dataset for table
        ModuleData = New DataSet
        ' Both upload slots are joined in as FileName1 and FileName2; for non-admins the UserID
        ' condition makes a record owned by someone else return no row, which then falls into the
        ' new-coupon branch.
        strSql = "SELECT DS.*," & component.Upload_SQL_Select("DS.DiscountID", GetModuleID, 1, "FileName1") & "," & component.Upload_SQL_Select("DS.DiscountID", GetModuleID, 2, "FileName2") & " FROM DiscountSystem AS DS WHERE DS.DiscountID='" & component.FixWord(component.Request("DiscountID")) & "'" & IIf(fromAdmin <> True, " AND DS.UserID='" & component.Session_User_ID & "'", "")
        ModuleData = control.ExecuteSQL(1, strSql)

        'Insert data from database
        If ModuleData.Tables(0).Rows.Count = 0 Then
            If fromAdmin = True Then
                ' The admin title is Add Discount; both the admin and user titles differ from
                ' "Edit Discount", which is what the later branches test.
                ActionText = "Add Discount"
            Else
                ActionText = "Post Discount"
                ' Posting a new coupon as a user goes through a points check first, using the
                ' PostAddCoupon rule, before any of the form is built.
                component.Points_Check_Redirect(GetModuleID, "PostAddCoupon")
            End If
            ' The ID is issued now and carried in a hidden field so that PUB_Discounts_Save reuses
            ' it instead of creating another.
            strID = GetIdentity()
            NewRec = "Y"
            strCatID = component.Request("CatID")
            ' New coupons default to shown on the web, and location fields are pre-filled from the
            ' signed-in user's profile.
            ShowWeb = " checked=""checked"""
            strPortalID = CStr(component.intPortalID)
            strCity = component.GetUserInformation("City")
            strState = component.GetUserInformation("State")
            strZip = component.GetUserInformation("ZipCode")
            strCountry = component.GetUserInformation("Country")
        Else
            ActionText = "Edit Discount"
            strID = component.Request("DiscountID")
            strDiscountCode = component.openNull(ModuleData.Tables(0).Rows(0)("DiscountCode"))
            strCompanyName = component.openNull(ModuleData.Tables(0).Rows(0)("CompanyName"))
            ' PriceType 0 selects Dollars and 2 Fixed-Price; any other stored value, including 1,
            ' selects Percent.
            If Val(component.openNull(ModuleData.Tables(0).Rows(0)("PriceType"))) = 0 Then
                PriceTypeDollar = " selected=""selected"""
            ElseIf Val(component.openNull(ModuleData.Tables(0).Rows(0)("PriceType"))) = 2 Then
                PriceTypeFixed = " selected=""selected"""
            Else
                PriceTypePercent = " selected=""selected"""
            End If
            PriceOff = component.openNull(ModuleData.Tables(0).Rows(0)("PriceOff"))
            strQuantity = component.openNull(ModuleData.Tables(0).Rows(0)("Quantity"))
            ExpireDate = component.openNull(ModuleData.Tables(0).Rows(0)("ExpireDate"))
            FileName1 = component.openNull(ModuleData.Tables(0).Rows(0)("FileName1"))
            FileName2 = component.openNull(ModuleData.Tables(0).Rows(0)("FileName2"))
            strCatID = component.openNull(ModuleData.Tables(0).Rows(0)("CatID"))
            ' ShowWeb is only pre-checked when the stored flag reads as true, so an edited coupon
            ' keeps its hidden state.
            If component.openBoolean(ModuleData.Tables(0).Rows(0)("ShowWeb")) = True Then
                ShowWeb = " checked=""checked"""
            End If
            strLabelText = component.openNull(ModuleData.Tables(0).Rows(0)("LabelText"))
            strDisclaimer = component.openNull(ModuleData.Tables(0).Rows(0)("Disclaimer"))
            strCity = component.openNull(ModuleData.Tables(0).Rows(0)("City"))
            strState = component.openNull(ModuleData.Tables(0).Rows(0)("State"))
            strZip = component.openNull(ModuleData.Tables(0).Rows(0)("PostalCode"))
            strCountry = component.openNull(ModuleData.Tables(0).Rows(0)("Country"))
            ' The stored PortalID is kept so an edit does not move the coupon to the current
            ' portal.
            strPortalID = component.openNull(ModuleData.Tables(0).Rows(0)("PortalID"))
        End If
        ' All values have been copied into strings, so the DataSet is not needed for the rest of
        ' the form.
        ModuleData.Dispose()

        'Country select script
        StringBlock.Send(component.CountryJavaScript())

        'Insert the verify script
        StringBlock.Send(component.Verify_Form("frmDiscounts", "CatID", "Category", "String", "START", "", "", "Verify", False, "1", False, True))
        ' Each call adds one field check to the frmDiscounts validator; the first passes START and
        ' the last END, so new checks belong between them or the Verify() function behind the save
        ' button would not include them.
        StringBlock.Send(component.Verify_Form("frmDiscounts", "LabelText", "Label Text", "String", "", "", "", "Verify", False, "1", False, True))
        StringBlock.Send(component.Verify_Form("frmDiscounts", "DiscountCode", "Discount Code", "String", "", "", "", "Verify", False, "1", False, True))
        ' Mark-off price and quantity are checked as integers, while the expiry date is checked as
        ' a date in the last call.
        StringBlock.Send(component.Verify_Form("frmDiscounts", "MarkOff", "Mark-off Price", "Integer", "", "", "", "Verify", False, "1", False, True))
        StringBlock.Send(component.Verify_Form("frmDiscounts", "Quantity", "Quantity", "Integer", "", "", "", "Verify", False, "1", False, True))
        StringBlock.Send(component.Verify_Form("frmDiscounts", "ExpireDate", "Expiration Date", "Date", "END", "", "", "Verify", False, "1", False, True))

        StringBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
        StringBlock.Send("function setupCalendars()")
        StringBlock.Send("{")
        ' Both the text box itself and the calendar icon with id imgExpireDate open the date
        ' picker, using the site's date format so the typed value matches what Format_Date later
        ' parses.
        StringBlock.Send("Calendar.setup({dateField: 'ExpireDate',triggerElement: 'ExpireDate',dateFormat: '" & component.GetDateFormat & "'})")
        StringBlock.Send("Calendar.setup({dateField: 'ExpireDate',triggerElement: 'imgExpireDate',dateFormat: '" & component.GetDateFormat & "'})")
        StringBlock.Send("}")
        ' Calendars are attached on window load because the fields they bind to are written
        ' further down the page.
        StringBlock.Send("Event.observe(window, 'load', function() { setupCalendars() })")
        StringBlock.Send("</script>")

        'Start the form
        If fromAdmin = True Then
            ' Editing posts straight back to the page's DiscountSave action, while a new coupon
            ' posts to upload.aspx with the extra flag, plus hidden upload directory, return page
            ' and module ID, so the two file inputs travel with the record.
            If ActionText = "Edit Discount" Then
                StringBlock.Send(component.startFieldset("/cwadmin/admdiscounts.aspx?DoAction=DiscountSave", ActionText, "Discounts", True))
            Else
                StringBlock.Send(component.startFieldset("upload.aspx?DoAction=DiscountSave", ActionText, "Discounts", True, True))
                StringBlock.Send(component.insHidden("UploadDirectory", "ImageDir"))
                StringBlock.Send(component.insHidden("PageName", "/cwadmin/admdiscounts.aspx"))
                StringBlock.Send(component.insHidden("ModuleID", GetModuleID))
            End If
        Else
            ' The user form follows the same split, returning to discounts.aspx instead of the
            ' admin page.
            If ActionText = "Edit Discount" Then
                StringBlock.Send(component.startFieldset("discounts.aspx?DoAction=DiscountSave", ActionText, "Discounts", True))
            Else
                StringBlock.Send(component.startFieldset("upload.aspx?DoAction=DiscountSave", ActionText, "Discounts", True, True))
                StringBlock.Send(component.insHidden("UploadDirectory", "ImageDir"))
                StringBlock.Send(component.insHidden("PageName", "discounts.aspx"))
                StringBlock.Send(component.insHidden("ModuleID", GetModuleID))
            End If
        End If

        'Make forms
        StringBlock.Send(component.insHidden("CatID", strCatID))
        ' These hidden fields are what PUB_Discounts_Save reads: DiscountID for the target row and
        ' NewRec "Y" only on the new-coupon path.
        StringBlock.Send(component.insHidden("DiscountID", strID))
        StringBlock.Send(component.insHidden("NewRec", NewRec))

        'Insert filters as hidden variables
        If fromAdmin = True Then StringBlock.Send(component.Filter_Inputs(GetModuleID))

        ' The category dropdown is drawn after the hidden CatID field and is pre-selected with the
        ' stored or requested category.
        StringBlock.Send(component.Category_Select_Dropdown(GetModuleID, strCatID))

        'Customer picks portal to save this under
        If component.Setup(60, "PortalsEnable") = "Enable" And fromAdmin = True Then
            ' Only admins on a site with portals enabled can choose the portal; everyone else
            ' posts the stored or current portal back unchanged as a hidden field.
            StringBlock.Send(component.makeLabel("List Under Portal", True))
            StringBlock.Send(component.insPortalSelect(strPortalID) & "<br/>")
        Else
            StringBlock.Send(component.insHidden("PortalID", strPortalID))
        End If

        StringBlock.Send(component.makeLabel("Label Text", True))
        StringBlock.Send(component.insTextbox("LabelText", "250", "100", strLabelText, "Textbox") & "<br/>")
        StringBlock.Send(component.makeLabel("Company Name", False))
        StringBlock.Send(component.insTextbox("CompanyName", "250", "100", strCompanyName, "Textbox") & "<br/>")
        StringBlock.Send(component.makeLabel("Disclaimer", False))
        StringBlock.Send(component.insTextbox("Disclaimer", "250", "255", strDisclaimer, "Textbox") & "<br/>")
        StringBlock.Send(component.makeLabel("Discount Code", True))
        StringBlock.Send(component.insTextbox("DiscountCode", "90", "12", strDiscountCode, "Textbox") & "<br/>")

        StringBlock.Send(component.makeLabel("Mark-off Price", True))
        ' The select values 0, 1 and 2 are the PriceType codes read back by every listing's price
        ' rule.
        StringBlock.Send(component.insTextbox("MarkOff", "60", "6", PriceOff, "Textbox") & " <select name=""PriceType"" class=""Dropdown"">")
        StringBlock.Send("<option value=""0""" & PriceTypeDollar & ">" & component.LangText("Dollars", True) & "</option>")
        StringBlock.Send("<option value=""1""" & PriceTypePercent & ">" & component.LangText("Percent", True) & "</option>")
        StringBlock.Send("<option value=""2""" & PriceTypeFixed & ">" & component.LangText("Fixed-Price", True) & "</option>")
        StringBlock.Send("</select><br/>")
        StringBlock.Send(component.makeLabel("Quantity", True))
        StringBlock.Send(component.insTextbox("Quantity", "60", "6", strQuantity, "Textbox") & "<br/>")

        StringBlock.Send(component.makeLabel("Expiration Date", True))
        ' A new coupon defaults to an expiry thirty days after today; an edited one shows its
        ' stored date.
        StringBlock.Send(component.insTextbox("ExpireDate", "100", "12", IIf(ExpireDate <> "", ExpireDate, DateAdd(DateInterval.Day, Val("30"), Today())), "Textbox"))
        StringBlock.Send(component.insImage("/images/admin/calendar.gif", "Select Date", , , , "imgExpireDate"))
        StringBlock.Send("<br/>")

        StringBlock.Send(component.makeLabel("City", False))
        StringBlock.Send(component.insTextbox("City", "250", "50", strCity, "Textbox") & "<br/>")

        ' When DiscountsStateDrop is "No" the state and country are kept as hidden fields so
        ' saving still posts their current values.
        If component.Setup(GetModuleID, "DiscountsStateDrop") <> "No" Then
            StringBlock.Send(component.makeLabel("State/Province", False))
            StringBlock.Send(component.insStateList(strState, strCountry) & "<br/>")
        Else
            StringBlock.Send(component.insHidden("State", strState))
        End If

        StringBlock.Send(component.makeLabel("Postal Code", False))
        StringBlock.Send(component.insTextbox("PostalCode", "50", "10", strZip, "Textbox") & "<br/>")

        If component.Setup(GetModuleID, "DiscountsStateDrop") <> "No" Then
            StringBlock.Send(component.makeLabel("Country", False))
            StringBlock.Send(component.insCountryList(strCountry, "frmDiscounts", "250") & "<br/>")
        Else
            StringBlock.Send(component.insHidden("Country", strCountry))
        End If

        ' The file inputs appear only on the new-coupon form; both use the name FileName, which is
        ' why the save handler splits that field on commas.
        If ActionText <> "Edit Discount" Then
            StringBlock.Send(component.makeLabel("Product Image", False))
            StringBlock.Send(component.insFileUpload("250", "FileName") & "<br/>")
            StringBlock.Send(component.makeLabel("Bar Code Image", False))
            StringBlock.Send(component.insFileUpload("250", "FileName") & "<br/>")
        End If
        ' The save button runs the Verify() function assembled by the Verify_Form calls above
        ' instead of submitting directly.
        StringBlock.Send(component.FieldsetButtons("javascript:Verify()", True))
        StringBlock.Send(component.endFieldset)

        'If a picture exists, show it and give the customers the option to delete it
        If ActionText = "Edit Discount" And FileName1 <> "" Then
            ' On edit, an existing product image is shown with a link back to this page's
            ' DeletePicture action for the same ID.
            StringBlock.Send("<p align=""left"">" & component.LoadImage(FileName1, GetModuleID, 1, True) & "<br/>")
            If fromAdmin = True Then
                StringBlock.Send(component.insHref("/cwadmin/admdiscounts.aspx?DoAction=DeletePicture&DiscountID=" & strID, "Delete Image", , True) & "</p>")
            Else
                StringBlock.Send(component.insHref("discounts.aspx?DoAction=DeletePicture&DiscountID=" & strID, "Delete Image", , True) & "</p>")
            End If
        End If

        If ActionText = "Edit Discount" And FileName1 = "" Then
            ' With no product image yet, a separate multipart form lets the editor upload one into
            ' slot 1 through upload.aspx, returning to the admin or user page.
            StringBlock.Send(component.startForm("upload.aspx?DoAction=ImageSave", "frmUpload", "post", True))
            StringBlock.Send(component.insHidden("DiscountID", strID))
            StringBlock.Send(component.insHidden("UploadDirectory", "ImageDir"))
            If fromAdmin = True Then
                StringBlock.Send(component.insHidden("PageName", "/cwadmin/admdiscounts.aspx"))
            Else
                StringBlock.Send(component.insHidden("PageName", "discounts.aspx"))
            End If
            StringBlock.Send(component.insHidden("ModuleID", GetModuleID))
            StringBlock.Send("<table class=""Table"" align=""center"">")
            StringBlock.Send("<tr class=""TableTitle"">")
            StringBlock.Send("<td align=""center""><b>" & component.LangText("Upload Image", True) & "</b></td>")
            StringBlock.Send("</tr><tr class=""TableBody1"">")
            StringBlock.Send("<td>" & component.insFileUpload("200", "FileName") & "</td>")
            StringBlock.Send("</tr><tr class=""TableBody1"">")
            StringBlock.Send("<td align=""center"">" & component.InsButton("Upload", "javascript:document.frmUpload.submit()") & "</td>")
            StringBlock.Send("</tr>")
            StringBlock.Send("</table>")
            StringBlock.Send(component.endForm)
        End If

        'If a picture exists, show it and give the customers the option to delete it
        If ActionText = "Edit Discount" And FileName2 <> "" Then
            ' The bar code section mirrors the product image one, with DeleteBarCode as the delete
            ' action.
            StringBlock.Send("<p align=""left"">" & component.LoadImage(FileName2, GetModuleID, 1, True) & "<br/>")
            If fromAdmin = True Then
                StringBlock.Send(component.insHref("/cwadmin/admdiscounts.aspx?DoAction=DeleteBarCode&DiscountID=" & strID, "Delete Bar Code", , True) & "</p>")
            Else
                StringBlock.Send(component.insHref("discounts.aspx?DoAction=DeleteBarCode&DiscountID=" & strID, "Delete Bar Code", , True) & "</p>")
            End If
        End If

        If ActionText = "Edit Discount" And FileName2 = "" Then
            ' With no bar code yet, a separate form posts to the BarCodeSave action, which stores
            ' the file in slot 2.
            StringBlock.Send(component.startForm("upload.aspx?DoAction=BarCodeSave", "frmBarCode", "post", True))
            StringBlock.Send(component.insHidden("DiscountID", strID))
            StringBlock.Send(component.insHidden("UploadDirectory", "ImageDir"))
            If fromAdmin = True Then
                StringBlock.Send(component.insHidden("PageName", "/cwadmin/admdiscounts.aspx"))
            Else
                StringBlock.Send(component.insHidden("PageName", "discounts.aspx"))
            End If
            StringBlock.Send(component.insHidden("ModuleID", GetModuleID))
            StringBlock.Send("<table class=""Table"" align=""center"">")
            StringBlock.Send("<tr class=""TableTitle"">")
            StringBlock.Send("<td align=""center""><b>" & component.LangText("Upload Bar Code Image", True) & "</b></td>")
            StringBlock.Send("</tr><tr class=""TableBody1"">")
            StringBlock.Send("<td>" & component.insFileUpload("200", "FileName") & "</td>")
            StringBlock.Send("</tr><tr class=""TableBody1"">")
            StringBlock.Send("<td align=""center"">" & component.InsButton("Upload", "javascript:document.frmBarCode.submit()") & "</td>")
            StringBlock.Send("</tr>")
            StringBlock.Send("</table>")
            StringBlock.Send(component.endForm)
        End If

        ' The assembled form, any image previews and upload forms are returned together.
        PUB_Discounts_Modify = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Draws the keyword and radius search box, unless TopMenu is "False", and then appends the
    ''' result list from PUB_Discounts_Search with this page as the paging base.
    ''' </summary>
    Public Function USR_Discounts_Search() As String
        Dim strFiveselected, strTenselected, strTwentyfiveselected, strFiftyselected, strHundredselected, strAnyselected, PostalCode As String
        Dim StringBlock As New StringBlock

        strFiveselected = ""
        strTenselected = ""
        strTwentyfiveselected = ""
        strFiftyselected = ""
        strHundredselected = ""
        strAnyselected = ""
        PostalCode = ""

        ' Only the literal "False" hides the search box; any other value, including none, shows
        ' it.
        If component.Request("TopMenu") <> "False" Then
            StringBlock.Send(component.startForm("discounts.aspx?DoAction=Search", "RegSearch", "post"))
            StringBlock.Send("<table>")
            StringBlock.Send("<tr><td><b>" & component.LangText("Keywords", True) & "</b></td><td>" & component.insTextbox("Keywords", "150", "200", component.Request("Keywords")) & "</td><td>" & component.InsButton("Go", "javascript:document.RegSearch.submit()") & "</td></tr>")

            ' The posted Miles value re-selects its option; anything outside 5, 10, 25, 50 and 100
            ' falls back to Any.
            Select Case component.Request("Miles")
                Case "5"
                    strFiveselected = " selected=""selected"""
                Case "10"
                    strTenselected = " selected=""selected"""
                Case "25"
                    strTwentyfiveselected = " selected=""selected"""
                Case "50"
                    strFiftyselected = " selected=""selected"""
                Case "100"
                    strHundredselected = " selected=""selected"""
                Case Else
                    strAnyselected = " selected=""selected"""
            End Select

            ' A posted postal code wins; otherwise the signed-in user's stored zip code pre-fills
            ' the box.
            If component.Request("PostalCode") <> "" Then
                PostalCode = component.Request("PostalCode")
            Else
                PostalCode = component.GetUserInformation("ZipCode")
            End If

            ' The radius row is shown unless the SearchRadius setting is exactly "No", so Keywords
            ' can be the only criterion.
            If component.Setup(3, "SearchRadius") <> "No" Then
                StringBlock.Send("<tr><td colspan=""3"">" & component.LangText("Within", True) & " <select name=""Miles"" class=""Dropdown"">")
                StringBlock.Send("<option value=""5""" & strFiveselected & ">5</option>")
                StringBlock.Send("<option value=""10""" & strTenselected & ">10</option>")
                StringBlock.Send("<option value=""25""" & strTwentyfiveselected & ">25</option>")
                StringBlock.Send("<option value=""50""" & strFiftyselected & ">50</option>")
                StringBlock.Send("<option value=""100""" & strHundredselected & ">100</option>")
                StringBlock.Send("<option value=""ANY""" & strAnyselected & ">" & component.LangText("Any", True) & "</option>")
                StringBlock.Send("</select> " & component.LangText("miles from", True) & " " & component.insTextbox("PostalCode", "100", "12", PostalCode) & "<div align=""right"">Zip/Postal Code&nbsp;&nbsp;</div></td></tr>")
            End If
            StringBlock.Send("</table>")
            StringBlock.Send(component.endForm)
        End If

        ' The results are appended even when the search box is hidden, so a link carrying search
        ' values still lists matches.
        StringBlock.Send(PUB_Discounts_Search("discounts.aspx?DoAction=Search&"))

        USR_Discounts_Search = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Returns up to intTop of the most recently posted active coupons with print checkboxes, or
    ''' nothing when the module's DiscountsEnable setting is not "Enable"; there is no paging here.
    ''' </summary>
    Public Function PUB_Discounts_Newest(ByRef intTop As String) As String
        Dim StringBlock As New StringBlock
        Dim Price As String = ""

        'Find out if module is enabled
        If component.Setup(GetModuleID, "DiscountsEnable") = "Enable" Then
            Dim ModuleData As New DataSet
            ' intTop goes straight into SELECT TOP, so it must be a whole number in text form.
            ' Shared categories (Sharing 1) must be mapped to this portal or to -1 in
            ' CategoriesPortals; unshared ones need the coupon's own PortalID to match. The same
            ' shown, unexpired and positive-quantity rules as the other listings apply.
            ModuleData = control.ExecuteSQL(1, "SELECT TOP " & intTop & " DS.DiscountID,DS.CatID,DS.PriceType,DS.CompanyName,DS.DiscountCode,DS.ExpireDate,DS.Quantity,DS.PriceOff,DS.LabelText,DS.Disclaimer," & component.Upload_SQL_Select("DS.DiscountID", GetModuleID, 1, "FileName1") & "," & component.Upload_SQL_Select("DS.DiscountID", GetModuleID, 2, "FileName2") & " FROM DiscountSystem AS DS, Categories AS CAT WHERE DS.ShowWeb='1' AND CAT.CatID=DS.CatID AND ExpireDate > getDate() AND Quantity > '0' AND (CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & CStr(component.intPortalID) & "' OR PortalID='-1') AND CatID=CAT.CatID) AND CAT.Sharing='1' OR DS.PortalID='" & CStr(component.intPortalID) & "' AND CAT.Sharing='0') ORDER BY DS.DatePosted DESC")

            ' With no rows nothing is written, not even a message, so the landing page simply
            ' omits the block.
            If ModuleData.Tables(0).Rows.Count > 0 Then
                'Draw the print script
                StringBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
                StringBlock.Send("function printDiscount()")
                StringBlock.Send("{")
                StringBlock.Send("var chkBoxes = document.getElementsByName('DiscountID');")
                StringBlock.Send("for(var i = 0; i < chkBoxes.length; i++)")
                StringBlock.Send("{")
                StringBlock.Send("if(chkBoxes[i].checked == true)")
                StringBlock.Send("{")
                StringBlock.Send("return true;")
                StringBlock.Send("}")
                StringBlock.Send("}")
                StringBlock.Send("}")
                StringBlock.Send("</script>")

                'Start print form
                StringBlock.Send(component.startForm("discounts_print.aspx", "frmPrint", "post", False, "_blank"))
                StringBlock.Send(component.insHidden("View", "Print"))

                'Start the table
                StringBlock.Send("<table width=""520"">")

                'Draw the button
                StringBlock.Send("<tr><td colspan=""2"">" & component.InsButton("Print Selected Coupons", "javascript:if(printDiscount() == true){document.frmPrint.submit();}else{alert(unescape('" & clsEncoding.EscQuotes(component.LangText("No discounts selected", True)) & "'))}", "print.png", "") & "</td></tr>")

                'List the Category Modules data in a table
                For Each ModuleData2 As DataRow In ModuleData.Tables(0).Rows

                    'Generate the price
                    Select Case Val(component.openNull(ModuleData2("PriceType")))
                        ' Same price rule as the other listings: 0 currency plus "Off", 1 percent,
                        ' anything else plain currency.
                        Case 0
                            Price = component.Format_Currency(component.openNull(ModuleData2("PriceOff"))) & " " & component.LangText("Off", True)
                        Case 1
                            Price = component.openNull(ModuleData2("PriceOff")) & "%"
                        Case Else
                            Price = component.Format_Currency(component.openNull(ModuleData2("PriceOff")))
                    End Select

                    'Start the row
                    StringBlock.Send("<tr>")

                    'Draw the row columns
                    StringBlock.Send("<td width=""20"" align=""center"">" & component.insCheckbox("DiscountID", component.openNull(ModuleData2("DiscountID"))) & "</td>")
                    StringBlock.Send("<td>")
                    StringBlock.Send("<table class=""DiscountTable"" width=""500"" height=""231"">")
                    StringBlock.Send("<tr>")
                    StringBlock.Send("<td valign=""top""><br/>")
                    StringBlock.Send("<table width=""95%"">")
                    StringBlock.Send("<tr class=""TableHeader"">")
                    StringBlock.Send("<td colspan=""2"" align=""center"" height=""20"">")
                    StringBlock.Send("<table width=""98%"">")
                    StringBlock.Send("<tr>")
                    StringBlock.Send("<td width=""33%""><b>" & component.LangText("Code:", True) & "</b> " & component.openNull(ModuleData2("DiscountCode")) & "</td>")
                    StringBlock.Send("<td width=""33%"" align=""center""><b>" & component.LangText("Expires:", True) & "</b> " & component.Format_Date(component.openNull(ModuleData2("ExpireDate")), 1, 1) & "</td>")
                    StringBlock.Send("<td width=""33%"" align=""right""><b>" & component.LangText("Quantity:", True) & "</b> " & component.openNull(ModuleData2("Quantity")) & "</td>")
                    StringBlock.Send("</tr>")
                    StringBlock.Send("</table></td>")
                    StringBlock.Send("</tr>")
                    If component.openNull(ModuleData2("CompanyName")) <> "" Then
                        StringBlock.Send("<tr>")
                        StringBlock.Send("<td colspan=""2"" align=""center""><b>" & component.openNull(ModuleData2("CompanyName")) & "</b></td>")
                        StringBlock.Send("</tr>")
                    End If
                    StringBlock.Send("<tr>")
                    If component.openNull(ModuleData2("FileName1")) <> "" Then StringBlock.Send("<td valign=""top"" width=""1""><br/>" & component.LoadImage(component.openNull(ModuleData2("FileName1")), GetModuleID, 1, False, "left") & "</td>")
                    StringBlock.Send("<td align=""center"" width=""100%""><span class=""DiscountPrice"">" & Price & "</span>")
                    ' Unlike the category listing, the label text here is not wrapped in the
                    ' DiscountLabel span.
                    If component.openNull(ModuleData2("LabelText")) <> "" Then StringBlock.Send("<br/>" & component.openNull(ModuleData2("LabelText")))
                    StringBlock.Send("</td>")
                    StringBlock.Send("</tr>")
                    StringBlock.Send("<td colspan=""2"" height=""20"">")
                    StringBlock.Send("<table width=""100%"">")
                    StringBlock.Send("<tr>")
                    If component.openNull(ModuleData2("Disclaimer")) <> "" Then StringBlock.Send("<td width=""100%"" valign=""Bottom""><b>" & component.LangText("Disclaimer:", True) & "</b> " & component.openNull(ModuleData2("Disclaimer")) & "</td>")
                    If component.openNull(ModuleData2("FileName2")) <> "" Then
                        StringBlock.Send("<td align=""right"">" & component.insImage(component.GetDirValue("ImageDir", True) & component.openNull(ModuleData2("FileName2")), "Discount Barcode") & "</td>")
                    Else
                        StringBlock.Send("<td align=""right"">" & IIf(component.Setup(GetModuleID, "DiscountsDefaultBar") <> "No", component.insImage(component.GetDirValue("ImageDir", True) & "admin/barcode.gif", "Discount Barcode"), "") & "</td>")
                    End If
                    StringBlock.Send("</tr>")
                    StringBlock.Send("</table>")
                    StringBlock.Send("</td>")
                    StringBlock.Send("</tr>")
                    StringBlock.Send("</table>")
                    StringBlock.Send("</td>")
                    StringBlock.Send("</tr>")
                    StringBlock.Send("</table>")
                    StringBlock.Send("<br/></td>")
                    StringBlock.Send("</tr>")
                Next
                'End the table
                StringBlock.Send("</table>")

                'End Form
                StringBlock.Send(component.endForm)
            End If
            ' Released inside the enabled branch, since the DataSet only exists there.
            ModuleData.Dispose()
        End If

        PUB_Discounts_Newest = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Runs a discount search when the request carries Keywords, Miles, PostalCode or UserID, drops
    ''' rows outside the requested radius, then pages and draws them like the category listing.
    ''' strPageName is the base URL for page links and must end in a separator such as &amp; or ?.
    ''' With none of those request fields present it returns nothing at all.
    ''' </summary>
    Public Function PUB_Discounts_Search(ByVal strPageName As String) As String
        Dim Price As String = "", ModuleData As DataSet, MyRadiusCheck As Boolean = False, intPageSize, intPageStart, intPageEnd, intCounter, intTotalRecords, intTotalPages, i, iPageNum As Integer, strCommand As String
        Dim StringBlock As New StringBlock

        iPageNum = 0
        intPageSize = 0
        intPageStart = 0
        intPageEnd = 0
        intTotalRecords = 0
        intTotalPages = 0
        i = 0
        Price = ""
        strCommand = ""

        ' Any one of the four fields is enough to run a search, so an empty keyword search with
        ' only a postal code still lists every active coupon.
        If component.Request("Keywords") <> "" Or component.Request("Miles") <> "" Or component.Request("PostalCode") <> "" Or component.Request("UserID") <> "" Then
            ModuleData = New DataSet

            If component.Request("UserID") <> "" Then
                ' A UserID search lists only that user's active coupons and ignores the keywords.
                strCommand = "SELECT Mod.*," & component.Upload_SQL_Select("Mod.DiscountID", GetModuleID, 1, "FileName1") & "," & component.Upload_SQL_Select("Mod.DiscountID", GetModuleID, 2, "FileName2") & " FROM DiscountSystem AS Mod,Categories AS Cat WHERE Cat.CatID=Mod.CatID AND ShowWeb='1' AND ExpireDate > getDate() AND Quantity > '0' AND UserID='" & component.FixWord(component.Request("UserID")) & "' AND (CAT.Sharing='0' AND MOD.PortalID='" & CStr(component.intPortalID) & "' AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE PortalID='" & CStr(component.intPortalID) & "' AND CatID=CAT.CatID) OR (CAT.Sharing='1' AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & CStr(component.intPortalID) & "' OR PortalID='-1') AND CatID=CAT.CatID))) ORDER BY ExpireDate"
            Else
                ' Keywords are matched as a substring against company name, city, state, label and
                ' disclaimer; an empty keyword turns every LIKE into '%%' and matches everything.
                ' Unshared categories also need the coupon's PortalID to be this portal and the
                ' category mapped to it, while shared ones need a mapping to this portal or to -1.
                strCommand = "SELECT Mod.*," & component.Upload_SQL_Select("Mod.DiscountID", GetModuleID, 1, "FileName1") & "," & component.Upload_SQL_Select("Mod.DiscountID", GetModuleID, 2, "FileName2") & " FROM DiscountSystem AS Mod,Categories AS Cat WHERE Cat.CatID=Mod.CatID AND ShowWeb='1' AND ExpireDate > getDate() AND Quantity > '0' AND (CAT.Sharing='0' AND MOD.PortalID='" & CStr(component.intPortalID) & "' AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE PortalID='" & CStr(component.intPortalID) & "' AND CatID=CAT.CatID) OR (CAT.Sharing='1' AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & CStr(component.intPortalID) & "' OR PortalID='-1') AND CatID=CAT.CatID))) AND (CompanyName LIKE '%" & component.FixWord(component.Request("Keywords")) & "%' OR City LIKE '%" & component.FixWord(component.Request("Keywords")) & "%' OR State LIKE '%" & component.FixWord(component.Request("Keywords")) & "%' OR LabelText LIKE '%" & component.FixWord(component.Request("Keywords")) & "%' OR Disclaimer LIKE '%" & component.FixWord(component.Request("Keywords")) & "%') ORDER BY ExpireDate"
            End If
            ModuleData = control.ExecuteSQL(1, strCommand)

            'Remove records outside the radius before paging
            If component.Request("Miles") <> "ANY" And component.Request("PostalCode") <> "" Then
                ' Walking backwards lets rows be removed by index without skipping the row that
                ' shifts into the removed slot; a row is dropped when its distance from the posted
                ' code is at least Miles, so paging below counts only the rows that remain.
                For intCounter = ModuleData.Tables(0).Rows.Count - 1 To 0 Step -1
                    If Val(component.Radius_findZipDistance(component.Request("PostalCode"), component.openNull(ModuleData.Tables(0).Rows(intCounter)("PostalCode")))) >= Val(component.Request("Miles")) Then ModuleData.Tables(0).Rows.RemoveAt(intCounter)
                Next intCounter
            End If

            'Find out what page to show
            iPageNum = Val(component.Request("Page"))

            'Find out total number of records to show
            intPageSize = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1

            'find the total records to show
            intTotalRecords = ModuleData.Tables(0).Rows.Count

            'find out how many pages there are
            If intPageSize <> 0 Then intTotalPages = intTotalRecords / intPageSize

            'if the page number they want is the first page they want, no back buttons
            If iPageNum <= 1 Then
                intPageStart = 0
                iPageNum = 1
            Else
                ' Paging runs on the filtered rows: with RecPerAPage 10, page 2 covers rows 10 to
                ' 19 of what survived the radius check.
                intPageStart = (iPageNum * intPageSize) - intPageSize + iPageNum - 1
            End If

            'Find out the page end
            intPageEnd = intPageStart + intPageSize

            'Make sure the page end is not too big
            If intTotalRecords < intPageEnd Then intPageEnd = intTotalRecords - 1

            ' An empty filtered set shows the no-match message instead of the print form.
            If ModuleData.Tables(0).Rows.Count > 0 Then

                'Draw the print script
                StringBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
                StringBlock.Send("function printDiscount()")
                StringBlock.Send("{")
                StringBlock.Send("var chkBoxes = document.getElementsByName('DiscountID');")
                StringBlock.Send("for(var i = 0; i < chkBoxes.length; i++)")
                StringBlock.Send("{")
                StringBlock.Send("if(chkBoxes[i].checked == true)")
                StringBlock.Send("{")
                StringBlock.Send("return true;")
                StringBlock.Send("}")
                StringBlock.Send("}")
                StringBlock.Send("}")
                StringBlock.Send("</script>")

                'Start print form
                StringBlock.Send(component.startForm("discounts_print.aspx", "frmPrint", "post", False, "_blank"))

                'Start the table
                StringBlock.Send("<table width=""520"" align=""center"" cellpadding=""0"" cellspacing=""0"">")

                'Draw the button
                StringBlock.Send("<tr><td colspan=""2"">" & component.InsButton("Print Selected Coupons", "javascript:if(printDiscount() == true){document.frmPrint.submit();}else{alert(unescape('" & clsEncoding.EscQuotes(component.LangText("No discounts selected", True)) & "'))}", "print.png", "") & "</td></tr>")

                'List the Category Modules data in a table
                For intCounter = intPageStart To intPageEnd
                    ' Stops before indexing past the last row when the page end equals the row
                    ' count.
                    If ModuleData.Tables(0).Rows.Count = intCounter Then Exit For

                    ' The distance is checked again per row; a row is drawn when it lies under the
                    ' requested miles, when Miles is ANY, or when no postal code was given.
                    If component.Request("Miles") <> "ANY" And Val(component.Radius_findZipDistance(component.Request("PostalCode"), component.openNull(ModuleData.Tables(0).Rows(intCounter)("PostalCode")))) < Val(component.Request("Miles")) Then
                        MyRadiusCheck = True
                    Else
                        MyRadiusCheck = False
                    End If

                    ' Rows that fail here are left out silently, which can leave a page with fewer
                    ' rows than the page size.
                    If MyRadiusCheck = True Or component.Request("Miles") = "ANY" Or component.Request("PostalCode") = "" Then

                        'Generate the price
                        Select Case Val(component.openNull(ModuleData.Tables(0).Rows(intCounter)("PriceType")))
                            ' Same price rule as the other listings: 0 currency plus "Off", 1
                            ' percent, anything else plain currency.
                            Case 0
                                Price = component.Format_Currency(component.openNull(ModuleData.Tables(0).Rows(intCounter)("PriceOff"))) & " " & component.LangText("Off", True)
                            Case 1
                                Price = component.openNull(ModuleData.Tables(0).Rows(intCounter)("PriceOff")) & "%"
                            Case Else
                                Price = component.Format_Currency(component.openNull(ModuleData.Tables(0).Rows(intCounter)("PriceOff")))
                        End Select

                        'Start the row
                        StringBlock.Send("<tr>")

                        'Draw the row columns
                        StringBlock.Send("<td width=""20"" align=""center"">" & component.insCheckbox("DiscountID", component.openNull(ModuleData.Tables(0).Rows(intCounter)("DiscountID"))) & "</td>")
                        StringBlock.Send("<td><table class=""DiscountTable"" width=""500"" height=""231"" align=""center"" cellpadding=""0"" cellspacing=""0"">")
                        StringBlock.Send("<tr>")
                        StringBlock.Send("<td valign=""top""><br/><table align=""center"" height=""187"" cellpadding=""0"" cellspacing=""0"" width=""95%"">")
                        StringBlock.Send("<tr class=""TableHeader"">")
                        StringBlock.Send("<td colspan=""2"" align=""center"" height=""20""><table cellpadding=""0"" cellspacing=""0"" width=""98%""><tr>")
                        StringBlock.Send("<td width=""33%""><b>" & component.LangText("Code:", True) & "</b> " & component.openNull(ModuleData.Tables(0).Rows(intCounter)("DiscountCode")) & "</td>")
                        StringBlock.Send("<td width=""33%"" align=""center""><b>" & component.LangText("Expires:", True) & "</b> " & component.Format_Date(component.openNull(ModuleData.Tables(0).Rows(intCounter)("ExpireDate")), 1, 1) & "</td>")
                        StringBlock.Send("<td width=""33%"" align=""right""><b>" & component.LangText("Quantity:", True) & "</b> " & component.openNull(ModuleData.Tables(0).Rows(intCounter)("Quantity")) & "</td>")
                        StringBlock.Send("</tr></table></td>")
                        StringBlock.Send("</tr>")
                        If component.openNull(ModuleData.Tables(0).Rows(intCounter)("CompanyName")) <> "" Then
                            StringBlock.Send("<tr>")
                            StringBlock.Send("<td colspan=""2"" align=""center""><b>" & component.openNull(ModuleData.Tables(0).Rows(intCounter)("CompanyName")) & "</b></td>")
                            StringBlock.Send("</tr>")
                        End If
                        StringBlock.Send("<tr>")
                        ' The product image is drawn here with insImage and the image directory
                        ' path, not through LoadImage as in the category and print views.
                        If component.openNull(ModuleData.Tables(0).Rows(intCounter)("FileName1")) <> "" Then StringBlock.Send("<td valign=""top"" width=""1""><br/>" & component.insImage(component.GetDirValue("ImageDir", True) & component.openNull(ModuleData.Tables(0).Rows(intCounter)("FileName1")), "Discount Image") & "</td>")
                        StringBlock.Send("<td align=""center"" width=""100%""><span class=""DiscountPrice"">" & Price & "</span>")
                        If component.openNull(ModuleData.Tables(0).Rows(intCounter)("LabelText")) <> "" Then StringBlock.Send("<br/>" & component.openNull(ModuleData.Tables(0).Rows(intCounter)("LabelText")))
                        StringBlock.Send("</td>")
                        StringBlock.Send("</tr>")
                        StringBlock.Send("<td colspan=""2"" height=""20""><table border=""0"" cellpadding=""0"" cellspacing=""0"" width=""100%""><tr>")
                        If component.openNull(ModuleData.Tables(0).Rows(intCounter)("Disclaimer")) <> "" Then StringBlock.Send("<td width=""100%"" valign=""Bottom""><b>" & component.LangText("Disclaimer:", True) & "</b> " & component.openNull(ModuleData.Tables(0).Rows(intCounter)("Disclaimer")) & "</td>")
                        If component.openNull(ModuleData.Tables(0).Rows(intCounter)("FileName2")) <> "" Then
                            StringBlock.Send("<td align=""right"">" & component.insImage(component.GetDirValue("ImageDir", True) & component.openNull(ModuleData.Tables(0).Rows(intCounter)("FileName2")), "Discount Barcode") & "</td>")
                        Else
                            StringBlock.Send("<td align=""right"">" & IIf(component.Setup(GetModuleID, "DiscountsDefaultBar") <> "No", component.insImage(component.GetDirValue("ImageDir", True) & "admin/barcode.gif", "Discount Barcode"), "") & "</td>")
                        End If
                        StringBlock.Send("</tr></table></td>")
                        StringBlock.Send("</tr></table></td>")
                        StringBlock.Send("</tr>")
                        StringBlock.Send("</table><br/></td>")
                        StringBlock.Send("</tr>")

                        ' i counts the coupons actually drawn on this page.
                        i = i + 1
                    End If
                Next intCounter

                'End the table
                StringBlock.Send("</table>")

                'End Form
                StringBlock.Send(component.endForm)
            Else
                ' The message covers both no SQL match and every row removed by the radius filter.
                StringBlock.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.", True) & "</p>")
            End If
            ' The page list after this uses the saved counts and carries Keywords, Miles and
            ' PostalCode so later pages repeat the same search.
            ModuleData.Dispose()

            'Create page list
            StringBlock.Send(component.PageList(intTotalRecords, intPageSize, iPageNum, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords")) & "&Miles=" & clsEncoding.UrlEncode(component.Request("Miles")) & "&PostalCode=" & clsEncoding.UrlEncode(component.Request("PostalCode")) & "&"))
        End If

        ' Returns an empty string when no search field was supplied.
        PUB_Discounts_Search = StringBlock.HTMLsource
    End Function
#End Region

End Class
