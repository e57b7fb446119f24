Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.Mail
''' <summary>
''' Builds the HTML for a voucher (deal) module: owner and admin management lists, a sales report,
''' the add/edit form and its save handler, public category, detail, purchase and printable-voucher
''' pages, and small newest/random widgets. Each rendering method collects markup in a new
''' StringBlock and returns its HTMLsource. Data comes from control.ExecuteSQL DataSets, while the
''' shared component helper supplies request values, the session user, setup values and HTML pieces.
''' Editing runs in two steps: Modify renders a form carrying VoucherID and NewRec, and Save writes
''' the record, stores up to two uploaded images, runs the approval check and redirects. Sales are
''' VouchersPurchased rows tied to paid invoice lines, and several listings subtract their count
''' from Quantity to hide sold-out deals, while the fromAdmin flag switches URLs, ownership filters
''' and admin-only fields throughout.
''' </summary>
Public Class clsVouchers
    ''' <summary>
    ''' Database access object. ExecuteSQL(1, sql) returns a DataSet that is read through Tables(0);
    ''' ExecuteSQL(0, sql) runs updates and inserts whose result is not read.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper used by every method here for request values, the session user, module setup
    ''' values, activity logging, uploads and HTML building.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' This module's ID, used for setup lookups, upload slots, filters, cart items and the
    ''' IP.ModuleID match in the sale queries.
    ''' </summary>
    Const GetModuleID As Long = 65

    ''' <summary>
    ''' Renders the voucher management grid. An admin sees every voucher that passes the module
    ''' filter, with copy, move and delete actions; a non-admin sees only vouchers whose UserID is
    ''' the session user, followed by that user's sales report. A Redeem toggle posted from the
    ''' report links is applied before the query, so the report drawn afterwards already shows the
    ''' new state. Returns the accumulated HTML.
    ''' </summary>
    Public Function PUB_Vouchers_Manage(ByVal fromAdmin As Boolean) As String
        Dim StringBlock As New StringBlock
        Dim intStartPos As Integer = 0
        Dim intCurPos As Integer = 0
        Dim intIDCnt As Integer = 0
        Dim intRecPerPage As Integer = 0
        Dim intTotalRecords As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intEndPos As Integer = 0
        Dim strLinkURL As String = ""
        Dim strTempSQL As String = ""
        Dim strWHERE As String = ""
        Dim ArrColNames As New ArrayList
        Dim ArrDBColNames As New ArrayList
        ' The login check runs before any SQL, so an anonymous request reaches neither the Redeem
        ' update nor the queries; fromAdmin is passed along to the helper.
        component.RequireLogin("2", fromAdmin)

        'INITIAL LOAD
        If component.Request("DoAction", True) = "Redeem" Then
            ' For non-admins, the subquery limits the update to purchases of vouchers owned by the
            ' session user. A PurchaseID of someone else's voucher matches no row and nothing
            ' changes. Admins update by PurchaseID alone.
            control.ExecuteSQL(0, "UPDATE VouchersPurchased SET Redeemed='" & component.FixWord(component.Request("Value", True)) & "' WHERE PurchaseID='" & component.FixWord(component.Request("PurchaseID", True)) & "'" & IIf(fromAdmin = False, " AND VoucherID IN (SELECT VoucherID FROM Vouchers WHERE UserID='" & component.Session_User_ID() & "')", ""))
        End If
        If fromAdmin Then
            ' The admin path builds its WHERE text from the saved module filter, prefixing columns
            ' with the "Mod." alias used in the query below, and shows the filter's effect above
            ' the grid.
            strWHERE = component.Filter_Where_Clause(GetModuleID, False, "Mod.")
            StringBlock.Send(component.Filter_Effect(GetModuleID))
            ' Category_SQL_Manage_Select appends the category join and where text for the CAT
            ' alias using strWHERE. Both branches sort by PurchaseCode.
            strTempSQL = "SELECT Mod.* FROM Vouchers AS Mod,Categories AS CAT" & component.Category_SQL_Manage_Select(strWHERE) & " ORDER BY Mod.PurchaseCode"
        Else
            strTempSQL = "SELECT Mod.* FROM Vouchers AS Mod WHERE Mod.UserID='" & component.Session_User_ID() & "' ORDER BY Mod.PurchaseCode"
        End If

        Dim Pagedr As New DataSet
        Pagedr = New DataSet
        Pagedr = control.ExecuteSQL(1, strTempSQL)
        ' With no rows, only this message is emitted, with no form, table or pager; for a
        ' non-admin the sales report is still appended below.
        If Pagedr.Tables(0).Rows.Count = 0 Then
            ' LangText is given the English text and True, as with every user-visible message in
            ' this class.
            StringBlock.Send("<p class=""errorMsg"">" & component.LangText("No vouchers have been added.", True) & "</p>")
        Else
            'BOF: MULTI DELETES
            If fromAdmin Then
                StringBlock.Send(component.startForm("/cwadmin/admvouchers.aspx?PortalID=" & component.intPortalID, "frmVouchers", "post", False))
                StringBlock.Send(component.Filter_Inputs(GetModuleID))
            Else
                StringBlock.Send(component.startForm("vouchers.aspx", "frmVouchers", "post", False))
            End If
            ' ArrColNames holds the labels and ArrDBColNames holds the action values at the same
            ' index. Copy and move to category are added only for admins, so owners can only bulk
            ' delete.
            ArrColNames.Add("Delete vouchers")
            ArrDBColNames.Add("DeleteVouchers")
            If fromAdmin Then
                ArrColNames.Add("Copy to category")
                ArrDBColNames.Add("CopyCategory")
                ArrColNames.Add("Move to category")
                ArrDBColNames.Add("MoveCategory")
            End If
            ' drawFilterTable renders those choices for frmVouchers under the field name
            ' "DoAction", the same field checked at the top of this method.
            StringBlock.Send(component.drawFilterTable(ArrColNames, ArrDBColNames, "frmVouchers", fromAdmin, "DoAction"))
            'EOF: MULTI DELETES
            StringBlock.Send(component.startTable(GetModuleID))
            ' The title bar spans four columns, matching the checkbox, title, category and
            ' purchase code columns below.
            StringBlock.Send(component.drawTitleBar("Manage Vouchers", "4", "", True))
            StringBlock.Send(component.startRow(0, "", ""))
            ' The header checkbox calls checkAll on its form, which targets the per-row
            ' "VoucherID" checkboxes that the bulk action reads.
            StringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);"""), True, "", 0))
            StringBlock.Send(component.drawColumn(2, 0, "Buy Title", True, "", 0))
            StringBlock.Send(component.drawColumn(3, 0, "Category", True, "", 0))
            StringBlock.Send(component.drawColumn(4, 0, "Purchase Code", True, "", 0))
            StringBlock.Send(component.endRow)

            '//CHANGE variable names ONLY
            intCurPos = CInt(Val(component.Request("Page", True)))
            ' One is subtracted because the loop runs inclusively from intStartPos to intEndPos =
            ' intStartPos + intRecPerPage. With RecPerAPage 10, intRecPerPage is 9 and each page
            ' still covers 10 rows.
            intRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotalRecords = Pagedr.Tables(0).Rows.Count
            ' The guard skips the division when the setting is 1, blank or zero; CInt rounds the
            ' quotient.
            intTotalPages = If(intRecPerPage > 0, CInt(intTotalRecords / intRecPerPage), 0)
            If intTotalRecords Mod 20 <> 0 Then
                intTotalPages = intTotalPages
            End If
            If intCurPos <= 1 Then
                intStartPos = 0
                intCurPos = 1
            Else
                ' Worked example with RecPerAPage 10 (intRecPerPage 9): page 2 gives (18 - 9) + 2
                ' - 1 = 10 and page 3 gives (27 - 9) + 3 - 1 = 20, so pages start at rows 0, 10
                ' and 20 and do not overlap.
                intStartPos = ((intCurPos * intRecPerPage) - intRecPerPage) + intCurPos - 1
            End If
            intEndPos = intStartPos + intRecPerPage
            ' Clamps the last page. With 15 rows, page 2 first gets end 19, which becomes 14, so
            ' rows 10 to 14 are drawn.
            If intTotalRecords < intEndPos Then intEndPos = intTotalRecords - 1
            intIDCnt = 1

            Dim TempDR As New DataSet
            Dim intRecCount As Integer = 0
            TempDR = New DataSet
            For intRecCount = intStartPos To intEndPos
                ' When the total equals intEndPos exactly (19 rows, page 2, end 19), the clamp
                ' above does not fire. This exit stops the loop at the first index past the last
                ' row, so no missing row is read.
                If Pagedr.Tables(0).Rows.Count = intRecCount Then Exit For
                ' intIDCnt starts at 1 and is raised before each row, so data rows get 2, 3 and so
                ' on, while the header row used 0. startRow and drawColumn receive it as the row
                ' index.
                intIDCnt = intIDCnt + 1

                If fromAdmin Then
                    ' The admin edit link carries the current filter query string and portal, so
                    ' the edit page can lead back to the same filtered view.
                    strLinkURL = "/cwadmin/admvouchers.aspx?DoAction=ModifyVoucher&VoucherID=" & component.openNull(Pagedr.Tables(0).Rows(intRecCount).Item("VoucherID")) & component.Filter_QueryString(GetModuleID, True) & "&PortalID=" & component.intPortalID
                Else
                    strLinkURL = "vouchers.aspx?DoAction=ModifyVoucher&VoucherID=" & component.openNull(Pagedr.Tables(0).Rows(intRecCount).Item("VoucherID"))
                End If

                StringBlock.Send(component.startRow(intIDCnt, "", ""))
                StringBlock.Send(component.drawColumn(1, intIDCnt, component.insCheckbox("VoucherID", component.openNull(Pagedr.Tables(0).Rows(intRecCount).Item("VoucherID")), "", "", ""), False, "", 0))
                StringBlock.Send(component.drawColumn(2, intIDCnt, component.openNull(Pagedr.Tables(0).Rows(intRecCount).Item("BuyTitle")), False, "", 0, strLinkURL))

                'CATEGORY
                strTempSQL = "SELECT CategoryName FROM Categories WHERE CatID='" & component.openNull(Pagedr.Tables(0).Rows(intRecCount).Item("CatID"), True) & "'"
                TempDR = control.ExecuteSQL(1, strTempSQL)
                ' A CatID with no matching category row is shown as "Root Level" rather than left
                ' blank.
                If TempDR.Tables(0).Rows.Count = 0 Then
                    StringBlock.Send(component.drawColumn(3, intIDCnt, component.LangText("Root Level", True), False, "", 0, strLinkURL))
                Else
                    StringBlock.Send(component.drawColumn(3, intIDCnt, component.openNull(TempDR.Tables(0).Rows(0).Item("CategoryName")), False, "", 0, strLinkURL))
                End If
                ' Each per-row DataSet is released before the next iteration reassigns TempDR.
                TempDR.Dispose()

                StringBlock.Send(component.drawColumn(4, intIDCnt, component.openNull(Pagedr.Tables(0).Rows(intRecCount).Item("PurchaseCode")), False, "", 0, strLinkURL))

                StringBlock.Send(component.endRow)
            Next
            StringBlock.Send(component.endTable)
            StringBlock.Send(component.endForm)

            ' The pager gets the raw row count and the reduced per-page value. Its base URL ends
            ' in "&" for the pager's own parameters, and the admin URL repeats the filter query
            ' string so paging keeps the filter.
            If fromAdmin Then
                StringBlock.Send(component.PageList(intTotalRecords, intRecPerPage, intCurPos, "/cwadmin/admvouchers.aspx?DoAction=ManageVouchers&PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&"))
            Else
                StringBlock.Send(component.PageList(intTotalRecords, intRecPerPage, intCurPos, "vouchers.aspx?DoAction=MyVouchers&"))
            End If

        End If
        Pagedr.Dispose()

        ' The sales report is appended only on the owner's page. PUB_Vouchers_Report always
        ' filters by the session user, so it lists that user's own sales.
        If fromAdmin = False Then
            'REPORT TABLE
            StringBlock.Send(PUB_Vouchers_Report)
        End If

        '//this is where we load the html block into the variable to be returned
        PUB_Vouchers_Manage = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Lists every completed sale of the session user's vouchers. A sale is a VouchersPurchased row
    ''' joined to the invoice line whose InvoiceProductID equals its CartID and whose ProductID
    ''' equals its VoucherID under this module, on an invoice with OrderStatus '1' and inCart '0'.
    ''' With View=Print the Redeemed column is plain text; otherwise it is a toggle link handled by
    ''' PUB_Vouchers_Manage.
    ''' </summary>
    Public Function PUB_Vouchers_Report() As String
        Dim StringBlock As New StringBlock
        Dim dr As New DataSet
        Dim counter As Long = 0
        Dim dynTR As DataRow

        dr = New DataSet
        ' UserID here comes from the invoice, so the "User Name" column shows the buyer, while
        ' V.UserID restricts the report to vouchers the seller owns.
        dr = control.ExecuteSQL(1, "SELECT V.VoucherID,V.BuyTitle,VP.PurchaseCode,VP.Redeemed,VP.PurchaseID,INV.DatePaid,INV.UserID FROM Vouchers AS V,VouchersPurchased AS VP,Invoices_Products AS IP,Invoices AS INV WHERE INV.InvoiceID=IP.InvoiceID AND V.VoucherID=VP.VoucherID AND VP.CartID=IP.InvoiceProductID AND VP.VoucherID=IP.ProductID AND IP.ModuleID='" & GetModuleID & "' AND INV.OrderStatus='1' AND V.UserID='" & component.Session_User_ID & "' AND INV.inCart='0' ORDER BY V.BuyTitle")

        ' With no sales, only the message is returned and no table is opened.
        If dr.Tables(0).Rows.Count = 0 Then
            StringBlock.Send("<p class=""errorMsg"">" & component.LangText("No vouchers have been purchased.", True) & "</p>")
        Else
            StringBlock.Send(component.startTable(GetModuleID))
            ' The print variant uses a plain title and passes True as the title bar's last
            ' argument. The interactive header puts the text and a print link in floated divs and
            ' passes False.
            If component.Request("View", True) = "Print" Then
                'print
                StringBlock.Send(component.drawTitleBar("Sold Vouchers", "5", "", True))
            Else
                ' The print link opens vouchers-print.aspx in a new window with View=Print, which
                ' sends this same method down its plain-text branches.
                StringBlock.Send(component.drawTitleBar("<div style=""float:left"">" & component.LangText("Sold Vouchers", True) & "</div><div style=""float:right"">" & component.insHref("vouchers-print.aspx?DoAction=PrintReport&View=Print", "Print Report", "_blank", True, "") & "</div>", "5", "", False))
            End If

            StringBlock.Send(component.startRow(0, "", ""))
            StringBlock.Send(component.drawColumn(1, 0, "Buy Title", True, "", 0))
            StringBlock.Send(component.drawColumn(2, 0, "Purchase Code", True, "", 0))
            StringBlock.Send(component.drawColumn(3, 0, "User Name", True, "", 0))
            StringBlock.Send(component.drawColumn(4, 0, "Redeemed", True, "", 0))
            StringBlock.Send(component.drawColumn(5, 0, "Date Bought", True, "", 0))
            StringBlock.Send(component.endRow())

            For Each dynTR In dr.Tables(0).Rows
                ' counter numbers the data rows from 1 and is passed to drawColumn as the row
                ' index.
                counter = counter + 1
                StringBlock.Send(component.startRow(0, "", ""))
                StringBlock.Send(component.drawColumn(1, counter, component.openNull(dynTR.Item("BuyTitle")), False))
                StringBlock.Send(component.drawColumn(2, counter, component.openNull(dynTR.Item("PurchaseCode")), False))
                ' UserIDRead turns the buyer's ID from the invoice into a displayable name.
                StringBlock.Send(component.drawColumn(3, counter, component.UserIDRead(component.openNull(dynTR.Item("UserID"))), False))
                If component.Request("View", True) = "Print" Then
                    ' In print mode the Redeemed flag is shown as "Yes" or "No" with no link, so
                    ' the printed report cannot change data.
                    StringBlock.Send(component.drawColumn(4, counter, IIf(component.openBoolean(dynTR.Item("Redeemed")), "Yes", "No"), False))
                Else
                    ' The link's Value is the inverse of the stored flag, so clicking "Yes" sends
                    ' Value=0 and clicking "No" sends Value=1; PUB_Vouchers_Manage applies it to
                    ' that PurchaseID.
                    StringBlock.Send(component.drawColumn(4, counter, component.insHref("vouchers.aspx?DoAction=Redeem&Value=" & IIf(component.openBoolean(dynTR.Item("Redeemed")), "0", "1") & "&PurchaseID=" & component.openNull(dynTR.Item("PurchaseID")), IIf(component.openBoolean(dynTR.Item("Redeemed")), "Yes", "No"), "", True), False))
                End If
                ' DatePaid comes from the invoice, so the date shown is when payment was recorded.
                StringBlock.Send(component.drawColumn(5, counter, component.Format_Date(component.openNull(dynTR.Item("DatePaid")), 1, 1), False))
                StringBlock.Send(component.endRow())
            Next
            StringBlock.Send(component.endTable)
        End If
        dr.Dispose()

        PUB_Vouchers_Report = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Saves the form posted by PUB_Vouchers_Modify (directly for edits, through upload.aspx for
    ''' new records) and redirects. The steps run in order: ownership check, activity log, expiry
    ''' date, owner resolution, record write, image slots, approval check, redirect. For a
    ''' non-admin, a VoucherID owned by another user makes the sub return before anything is written
    ''' and without any redirect.
    ''' </summary>
    Public Sub PUB_Vouchers_Save(ByVal fromAdmin As Boolean)
        Dim clsAppr As New clsApproval
        Dim lngExpireDays As Long
        Dim strDateTime As String
        Dim strVoucherID As String = ""
        Dim drAfield As DataSet
        Dim strRep As String
        Dim strDateFields As String
        Dim arrField() As String
        Dim strURL As String = ""
        Dim strOwnerUserID As String = ""

        strRep = ""
        ' The module's VoucherExpireDays setting is the default run length; Val yields 0 when it
        ' is blank or text.
        lngExpireDays = CLng(Val(component.Setup(GetModuleID, "VoucherExpireDays")))
        strDateTime = ""

        arrField = Nothing
        strOwnerUserID = ""

        If fromAdmin Then
            ' Admins return to the admin page for the portal. Owners go to DoAction=Saved, which
            ' the category view answers with a thank-you message, keeping the posted CatID and
            ' ListUnder URL-encoded.
            strURL = "/cwadmin/admvouchers.aspx?PortalID=" & component.intPortalID
        Else
            strURL = "vouchers.aspx?DoAction=Saved&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True))
        End If

        ' AndAlso skips the ownership query entirely for admins.
        If fromAdmin = False AndAlso component.Record_Owned_By_Other("Vouchers", "VoucherID", component.Request("VoucherID", True)) Then Exit Sub

        ' PUB_Vouchers_Modify posts NewRec "Y" only in add mode, so any other value, including a
        ' missing field, is treated as an edit of the posted VoucherID.
        If component.Request("NewRec", True) <> "Y" Then
            strVoucherID = component.Request("VoucherID", True)
            ' The text kept in strRep is written to the activity log under an action code that
            ' depends on the branch.
            strRep = component.LangText("Voucher successfully edited", True) & vbCrLf
            component.Activity_Write("EDITVOUCHER", strRep, GetModuleID, strVoucherID)
        Else
            ' New records normally arrive with the ID generated when the add form was drawn.
            ' GetIdentity supplies one only if that field came back empty.
            If component.Request("VoucherID", True) <> "" Then
                strVoucherID = component.Request("VoucherID", True)
            Else
                strVoucherID = GetIdentity()
            End If
            strRep = component.LangText("New voucher successfully posted", True) & vbCrLf
            ' The add branch logs ADDVOUCHER against the ID that the record is about to be written
            ' under.
            component.Activity_Write("ADDVOUCHER", strRep, GetModuleID, strVoucherID)
        End If

        'When the post was saved, the expiration date will be set according the setup
        ' "VoucherExpireDays" mod setup. Notice the Admin can be changed in the admin form.
        If Val(component.Request("DaysToExpire", True)) > 0 Then
            lngExpireDays = CLng(Val(component.Request("DaysToExpire", True)))
        End If
        ' Worked example: a setting of 14 gives a buy end date 14 days from now. Zero, blank or
        ' negative falls back to 30 days.
        If lngExpireDays > 0 Then
            strDateTime = DateAdd(DateInterval.Day, lngExpireDays, Date.Now())
        Else
            strDateTime = DateAdd(DateInterval.Day, 30, Date.Now())
        End If

        If fromAdmin Then
            ' Admin saves shift the end date by the TimeOffset setting in hours; an offset of -5
            ' moves it five hours earlier.
            strDateTime = DateAdd(DateInterval.Hour, Val(component.Setup(992, "TimeOffset")), CDate(strDateTime))
        End If

        ' Admins can assign the voucher to another member by user name. A blank or unknown name
        ' leaves the session user as owner.
        If component.Request("Username", True) <> "" Then
            drAfield = New DataSet
            drAfield = control.ExecuteSQL(1, "SELECT UserID FROM Members WHERE UserName='" & component.FixWord(component.Request("Username", True)) & "'")
            If drAfield.Tables(0).Rows.Count = 0 Then
                strOwnerUserID = component.Session_User_ID()
            Else
                ' A matched name replaces the owner with that member's UserID, which is written
                ' into the UserID column below.
                strOwnerUserID = component.openNull(drAfield.Tables(0).Rows(0).Item("UserID"))
            End If
            drAfield.Dispose()
        Else
            strOwnerUserID = component.Session_User_ID()
        End If

        ' These columns take posted fields of the same names. The five admin-only columns are
        ' appended only for admin saves, so an owner's save does not write them.
        strDateFields = "DatePosted,CatID,BuyTitle,ShortDescription,LongDescription,SalePrice,RegularPrice,Quantity,RedemptionStart,RedemptionEnd,BusinessName,Address,City,State,Country,ZipCode,ContactEmail,ContactName,PhoneNumber,PortalID,Disclaimer,MaxNumPerUser" & IIf(fromAdmin, ",FinePrint,ApproveEmailID,AdminEmailID,TwitterHTML,CategoryURL", "")
        ' The fifth argument pairs BuyEndDate with its formatted value. In the sixth, the names
        ' before "|$$|" and the values after it are each separated by "|%|" and matched by
        ' position: VoucherID, owner, TotalPurchases 0, PurchaseCode from the request, BuyEmailID
        ' and Status 0. Public listings require Status '1', so the voucher stays out of them until
        ' that column is changed.
        component.UpdateRecord(strDateFields, "Vouchers", "VoucherID", strVoucherID, "BuyEndDate|$$|" & component.Format_Date(strDateTime, 6, 0), "VoucherID|%|UserID|%|TotalPurchases|%|PurchaseCode|%|BuyEmailID|%|Status|$$|" & strVoucherID & "|%|" & strOwnerUserID & "|%|0|%|" & component.Request("PurchaseCode", True) & "|%|" & IIf(component.Request("BuyEmailID", True) <> "", component.Request("BuyEmailID", True), "") & "|%|0")

        'UPLOAD
        arrField = Split(component.Request("FileName", True), ",")
        ' Resizing to two elements keeps arrField(1) valid when one name or none was posted; the
        ' added element is Nothing.
        ReDim Preserve arrField(1)
        ' Slot numbers "1" and "2" are the ones read back as FileName1 and FileName2 by the form,
        ' the detail page and the print page.
        component.Upload_Save_Record(GetModuleID, strVoucherID, "ImageDir", "1", arrField(0))
        component.Upload_Save_Record(GetModuleID, strVoucherID, "ImageDir", "2", arrField(1))

        'APPROVAL
        clsAppr.USR_Approval_Check(GetModuleID, strVoucherID)

        ' The redirect is the last step, so everything above has completed before the browser
        ' moves on.
        component.Redirect(strURL)
    End Sub

    ''' <summary>
    ''' Builds the add/edit form. The voucher is loaded by VoucherID, limited to the session user's
    ''' own vouchers for non-admins. When no row matches, the form switches to add mode with a fresh
    ''' ID, NewRec "Y" and defaults from the user's profile. It emits client-side validation,
    ''' calendar and savings scripts, then the fields. Admins also get owner, run length, purchase
    ''' code, fine print, e-mail template and extra link fields, and existing images appear below
    ''' the form with delete links.
    ''' </summary>
    Public Function PUB_Vouchers_Modify(ByVal fromAdmin As Boolean) As String
        Dim StringBlock As New StringBlock
        Dim drVoucher As New DataSet
        Dim strTempSQL As String = ""
        Dim strVoucherID As String = ""
        Dim strCatID As String = ""
        Dim strNewRec As String = ""
        Dim strBuyTitle As String = ""
        Dim strOwnerUserID As String = ""
        Dim strShortDescription As String = ""
        Dim strLongDescription As String = ""
        Dim strFileName2 As String = ""
        Dim strFileName1 As String = ""
        Dim strSalePrice As String = ""
        Dim strRegularPrice As String = ""
        Dim strAmountSaved As String = ""
        Dim strQuantity As String = ""
        Dim strMaxNumPerUser As String = ""
        Dim strRedemptionStart As String = ""
        Dim strRedemptionEnd As String = ""
        Dim strBuyEndDate As String = ""
        Dim strPurchaseCode As String = ""
        Dim strBusinessName As String = ""
        Dim strAddress As String = ""
        Dim strCity As String = ""
        Dim strState As String = ""
        Dim strCountry As String = ""
        Dim strZipCode As String = ""
        Dim strContactEmail As String = ""
        Dim strContactName As String = ""
        Dim strPhoneNumber As String = ""
        Dim strDisclaimer As String = ""
        Dim strPortalID As String = ""
        Dim strFinePrint As String = ""
        Dim strApproveEmailID As String = ""
        Dim strBuyEmailID As String = ""
        Dim strAdminEmailID As String = ""
        Dim strTwitterHTML As String = ""
        Dim strCategoryURL As String = ""
        Dim strHeading As String = ""

        'ONLOAD - IMAGE DELETIONS
        If component.Request("DoAction", True) = "DeleteImage" Then component.Upload_Delete_File("UniqueID", component.Request("VoucherID", True), GetModuleID)

        'ADD - LOAD BLANK FIELDS
        drVoucher = New DataSet
        ' Upload_SQL_Select adds the stored file names for image slots 1 and 2 as the FileName1
        ' and FileName2 columns.
        strTempSQL = "SELECT VS.*," & component.Upload_SQL_Select("VS.VoucherID", GetModuleID, "1", "FileName1") & "," & component.Upload_SQL_Select("VS.VoucherID", GetModuleID, "2", "FileName2") & " FROM Vouchers AS VS WHERE VS.VoucherID='" & component.FixWord(component.Request("VoucherID", True)) & "'" & IIf(fromAdmin = False, " AND VS.UserID='" & component.Session_User_ID() & "'", "")
        drVoucher = control.ExecuteSQL(1, strTempSQL)
        ' An unknown VoucherID, or for a non-admin one owned by someone else, returns no rows and
        ' lands here, giving a blank add form instead of an error.
        If drVoucher.Tables(0).Rows.Count = 0 Then
            strHeading = "Add Voucher"
            ' The ID is fixed at this point and posted back in the hidden VoucherID field, so Save
            ' and the upload step work on the same ID.
            strVoucherID = GetIdentity()
            strNewRec = "Y"
            strCatID = component.Request("CatID", True)
            strPortalID = component.intPortalID
            ' Prices start at 0 and savings at "0%", matching what getSavings shows when the
            ' regular price is 0.
            strSalePrice = "0"
            strRegularPrice = "0"
            strAmountSaved = "0%"
            strQuantity = "1"
            ' Defaults: redemption runs from today to one month ahead, and the displayed buy end
            ' date is also one month ahead.
            strRedemptionStart = component.Format_Date(Today.Date, 1, 1)
            strRedemptionEnd = component.Format_Date(DateAdd(DateInterval.Month, 1, Today.Date), 1, 1)
            strBuyEndDate = component.Format_Date(DateAdd(DateInterval.Month, 1, Today.Date), 1, 1)
            ' Business address and contact fields are pre-filled from the logged-in user's
            ' profile.
            strAddress = component.GetUserInformation("StreetAddress")
            strCity = component.GetUserInformation("City")
            strState = component.GetUserInformation("State")
            strCountry = component.GetUserInformation("Country")
            strZipCode = component.GetUserInformation("ZipCode")
            strContactEmail = component.GetUserInformation("EmailAddress")
            strContactName = component.GetUserInformation("FirstName") & " " & component.GetUserInformation("LastName")
            strPhoneNumber = component.GetUserInformation("PhoneNumber")
            ' The admin's own user name pre-fills the Username box, so saving without changing it
            ' keeps the admin as owner.
            If fromAdmin Then strOwnerUserID = component.Session_User_Name
        Else
            strHeading = "Edit Voucher"
            strVoucherID = component.Request("VoucherID", True)
            strCatID = component.openNull(drVoucher.Tables(0).Rows(0).Item("CatID"))
            strBuyTitle = component.openNull(drVoucher.Tables(0).Rows(0).Item("BuyTitle"))
            strShortDescription = component.openNull(drVoucher.Tables(0).Rows(0).Item("ShortDescription"))
            strLongDescription = component.openNull(drVoucher.Tables(0).Rows(0).Item("LongDescription"))
            strFileName1 = component.openNull(drVoucher.Tables(0).Rows(0).Item("FileName1"))
            strFileName2 = component.openNull(drVoucher.Tables(0).Rows(0).Item("FileName2"))
            strSalePrice = component.openNull(drVoucher.Tables(0).Rows(0).Item("SalePrice"))
            strRegularPrice = component.openNull(drVoucher.Tables(0).Rows(0).Item("RegularPrice"))
            ' Savings are the share of the regular price taken off: regular 50 and sale 30 give
            ' (50 - 30) / 50 * 100 = 40, shown as "40%". Unlike the client script, this value is
            ' not rounded.
            strAmountSaved = ((Val(component.openNull(drVoucher.Tables(0).Rows(0).Item("RegularPrice"))) - Val(component.openNull(drVoucher.Tables(0).Rows(0).Item("SalePrice")))) / Val(component.openNull(drVoucher.Tables(0).Rows(0).Item("RegularPrice")))) * 100 & "%"
            strQuantity = component.openNull(drVoucher.Tables(0).Rows(0).Item("Quantity"))
            strMaxNumPerUser = component.openNull(drVoucher.Tables(0).Rows(0).Item("MaxNumPerUser"))
            strRedemptionStart = component.openNull(drVoucher.Tables(0).Rows(0).Item("RedemptionStart"))
            strRedemptionEnd = component.openNull(drVoucher.Tables(0).Rows(0).Item("RedemptionEnd"))
            strBuyEndDate = component.openNull(drVoucher.Tables(0).Rows(0).Item("BuyEndDate"))
            strPurchaseCode = component.openNull(drVoucher.Tables(0).Rows(0).Item("PurchaseCode"))
            strBusinessName = component.openNull(drVoucher.Tables(0).Rows(0).Item("BusinessName"))
            strAddress = component.openNull(drVoucher.Tables(0).Rows(0).Item("Address"))
            strCity = component.openNull(drVoucher.Tables(0).Rows(0).Item("City"))
            strState = component.openNull(drVoucher.Tables(0).Rows(0).Item("State"))
            strCountry = component.openNull(drVoucher.Tables(0).Rows(0).Item("Country"))
            strZipCode = component.openNull(drVoucher.Tables(0).Rows(0).Item("ZipCode"))
            strContactEmail = component.openNull(drVoucher.Tables(0).Rows(0).Item("ContactEmail"))
            strContactName = component.openNull(drVoucher.Tables(0).Rows(0).Item("ContactName"))
            strPhoneNumber = component.openNull(drVoucher.Tables(0).Rows(0).Item("PhoneNumber"))
            strDisclaimer = component.openNull(drVoucher.Tables(0).Rows(0).Item("Disclaimer"))
            strPortalID = component.openNull(drVoucher.Tables(0).Rows(0).Item("PortalID"))
            If fromAdmin Then
                ' The owner is shown by user name through UserIDRead, because Save resolves the
                ' Username field back to a UserID.
                strOwnerUserID = component.UserIDRead(component.openNull(drVoucher.Tables(0).Rows(0).Item("UserID")))

                strFinePrint = component.openNull(drVoucher.Tables(0).Rows(0).Item("FinePrint"))
                strApproveEmailID = component.openNull(drVoucher.Tables(0).Rows(0).Item("ApproveEmailID"))
                strBuyEmailID = component.openNull(drVoucher.Tables(0).Rows(0).Item("BuyEmailID"))
                strAdminEmailID = component.openNull(drVoucher.Tables(0).Rows(0).Item("AdminEmailID"))
                strTwitterHTML = component.openNull(drVoucher.Tables(0).Rows(0).Item("TwitterHTML"))
                strCategoryURL = component.openNull(drVoucher.Tables(0).Rows(0).Item("CategoryURL"))
            End If
        End If
        drVoucher.Dispose()

        ' The country script supports the country and state lists drawn further down.
        StringBlock.Send(component.CountryJavaScript())

        'VERIFY FIELDS
        StringBlock.Send(component.Verify_Form("frmVouchers", "CatID", "Category", "String", "START", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "BuyTitle", "Power Buy Title", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "ShortDescription", "Short Description", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "LongDescription", "Long Description", "String", "", "", "", "Verify", False))
        ' The image is required only when no slot-1 image is stored yet.
        If strFileName1 = "" Then
            StringBlock.Send(component.Verify_Form("frmVouchers", "FileName", "Upload Logo or Image", "String", "", "", "", "Verify", False))
        End If
        StringBlock.Send(component.Verify_Form("frmVouchers", "SalePrice", "Sale Price", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "RegularPrice", "Regular Price", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "Quantity", "Quantity", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "RedemptionStart", "Redemption Date: Start:", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "RedemptionEnd", "Redemption Date: End:", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "BusinessName", "Business Name", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "Address", "Street Address", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "City", "City", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "State", "State", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "ZipCode", "Postal Code", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "Country", "Country", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "ContactName", "Contact Name", "String", "", "", "", "Verify", False))
        ' ContactEmail is the only field checked with the "Email" rule; the others are checked as
        ' "String".
        StringBlock.Send(component.Verify_Form("frmVouchers", "ContactEmail", "Contact Email", "Email", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "PhoneNumber", "Contact Phone", "String", "", "", "", "Verify", False))
        StringBlock.Send(component.Verify_Form("frmVouchers", "Disclaimer", "Disclaimer", "String", "", "", "", "Verify", False))
        ' The agreement check applies only when adding and only when VoucherAgreement has text. It
        ' is raw script that adds to the same atext message built by the other checks.
        If Trim(component.Setup(GetModuleID, "VoucherAgreement")) <> "" And strHeading = "Add Voucher" Then
            StringBlock.Send("if(document.frmVouchers[unescape(""Agree"")].checked == 0){atext = atext + unescape('" & clsEncoding.EscQuotes(component.LangText("You must accept our agreement.", True)) & "<br/>')};")
        End If
        StringBlock.Send(component.Verify_Form("frmVouchers", "", "", "", "END", "", "", "Verify", False))

        StringBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
        StringBlock.Send("function setupCalendars()")
        StringBlock.Send("{")
        ' Each date field gets two calendar bindings, one triggered by the text box and one by the
        ' calendar icon next to it, both using the site's date format.
        StringBlock.Send("Calendar.setup({dateField: 'RedemptionStart',triggerElement: 'RedemptionStart',dateFormat: '" & component.GetDateFormat & "'})")
        StringBlock.Send("Calendar.setup({dateField: 'RedemptionStart',triggerElement: 'imgRedemStart',dateFormat: '" & component.GetDateFormat & "'})")
        StringBlock.Send("Calendar.setup({dateField: 'RedemptionEnd',triggerElement: 'RedemptionEnd',dateFormat: '" & component.GetDateFormat & "'})")
        StringBlock.Send("Calendar.setup({dateField: 'RedemptionEnd',triggerElement: 'imgRedemEnd',dateFormat: '" & component.GetDateFormat & "'})")
        StringBlock.Send("}")
        ' Calendars are attached on window load, after the inputs and icons exist in the page.
        StringBlock.Send("Event.observe(window, 'load', function() { setupCalendars() })")

        ' Client-side twin of the server savings formula, run when either price box changes. Sale
        ' 30 and regular 45 give round(15 / 45 * 100) = 33%. Unparsable or empty prices count as
        ' 0, and a regular price of 0 shows "0%".
        StringBlock.Send("function getSavings()")
        StringBlock.Send("{")
        StringBlock.Send("var price1 = 0;")
        StringBlock.Send("var price2 = 0;")
        StringBlock.Send("try{if(isNaN(parseFloat(document.getElementById('SalePrice').value))){price1 = 0}else{price1 = parseFloat(document.getElementById('SalePrice').value);}}catch(e){price1 = 0;};")
        StringBlock.Send("try{if(isNaN(parseFloat(document.getElementById('RegularPrice').value))){price2 = 0}else{price2 = parseFloat(document.getElementById('RegularPrice').value);}}catch(e){price2 = 0;};")
        StringBlock.Send("if(price2 == 0)")
        StringBlock.Send("{")
        StringBlock.Send("document.getElementById('Savings').value = '0%';")
        StringBlock.Send("} else {")
        StringBlock.Send("document.getElementById('Savings').value = Math.round((((price2 - price1) / price2) * 100)) + '%';")
        StringBlock.Send("}")
        StringBlock.Send("}")
        StringBlock.Send("</script>")

        '//form
        If fromAdmin Then
            ' Edits post straight to the save action. Adds post to upload.aspx with hidden fields
            ' for the image directory, the page to return to and the module ID, and only the add
            ' form contains file inputs.
            If strHeading = "Edit Voucher" Then
                StringBlock.Send(component.startFieldset("/cwadmin/admvouchers.aspx?DoAction=VoucherSave", strHeading, "Vouchers", True))
            Else
                StringBlock.Send(component.startFieldset("upload.aspx?DoAction=VoucherSave", strHeading, "Vouchers", True, True))
                StringBlock.Send(component.insHidden("UploadDirectory", "ImageDir", ""))
                StringBlock.Send(component.insHidden("PageName", "/cwadmin/admvouchers.aspx", ""))
                StringBlock.Send(component.insHidden("ModuleID", GetModuleID, ""))
            End If
            ' Both admin branches also carry the portal ID.
            StringBlock.Send(component.insHidden("PortalID", component.intPortalID, ""))
        Else
            If strHeading = "Edit Voucher" Then
                StringBlock.Send(component.startFieldset("vouchers.aspx?DoAction=VoucherSave", strHeading, "Vouchers", True))
            Else
                StringBlock.Send(component.startFieldset("upload.aspx?DoAction=VoucherSave", strHeading, "Vouchers", True, True))
                StringBlock.Send(component.insHidden("UploadDirectory", "ImageDir", ""))
                StringBlock.Send(component.insHidden("PageName", "vouchers.aspx", ""))
                StringBlock.Send(component.insHidden("ModuleID", GetModuleID, ""))
            End If
        End If
        ' These hidden fields carry the record identity to Save: CatID, VoucherID, and NewRec "Y"
        ' only in add mode.
        StringBlock.Send(component.insHidden("CatID", strCatID, ""))
        StringBlock.Send(component.insHidden("VoucherID", strVoucherID, ""))
        StringBlock.Send(component.insHidden("NewRec", strNewRec, ""))
        ' The admin's active filter is kept in the post, so the admin can return to the same
        ' filtered view.
        If fromAdmin Then StringBlock.Send(component.Filter_Inputs(GetModuleID))

        ' The category dropdown writes to the CatID field that the first validation check
        ' requires.
        StringBlock.Send(component.Category_Select_Dropdown(GetModuleID, strCatID, "frmVouchers", "CatID", 0, "", "", False, True))

        If fromAdmin Then
            StringBlock.Send(component.makeLabel("Username", True))
            ' Only admins can enter an owner; Save looks this name up in Members.
            StringBlock.Send(component.insTextbox("Username", "200", "25", strOwnerUserID) & "<br/>")
        End If

        StringBlock.Send(component.makeLabel("Power Buy Title", True))
        StringBlock.Send(component.insTextbox("BuyTitle", "200", "100", strBuyTitle) & "<br/>")

        StringBlock.Send(component.makeLabel("Short Description of deal", True, , , , "", "", "Ex. Today Only! Get 65% savings on ice cream!"))
        StringBlock.Send(component.insTextarea("ShortDescription", "200", "50", strShortDescription) & "<br/>")

        StringBlock.Send(component.makeLabel("Longer Description of Deal", True, , , , "", "", "Describe options available to the customer under this deal"))
        StringBlock.Send(component.insTextarea("LongDescription", "200", "75", strLongDescription) & "<br/>")

        If strHeading <> "Edit Voucher" Then
            StringBlock.Send(component.makeLabel("Upload Image", True, , , , "", "", "Upload one logo or image descriptive of your deal or your business. File must be no larger than 250px x 250px and must be optimized for the web in .png or .jpg format"))
            ' Both file inputs share the name FileName. Save splits the combined value on commas,
            ' so the first input fills image slot 1 and the second fills slot 2, the bar code slot
            ' that the print page shows.
            StringBlock.Send(component.insFileUpload("200", "FileName") & "<br/>")
            StringBlock.Send(component.makeLabel("Bar Code Image", False, , , , "", "", "If you have a graphic bar code that you want to use to scan the voucher at your point of sale, you can upload it here. It is not required and we track all purchased vouchers with a special random code to help prevent fraud. However, it is your responsibility to reconcile your vouchers to be sure a specific voucher has not already been redeemed."))
            StringBlock.Send(component.insFileUpload("200", "FileName") & "<br/>")
        End If

        StringBlock.Send(component.makeLabel("Sale Price", True))
        ' The last argument hooks getSavings so the read-only Savings box follows each price
        ' change.
        StringBlock.Send(component.insTextbox("SalePrice", "200", "50", strSalePrice, , "getSavings();") & "<br/>")
        StringBlock.Send(component.makeLabel("Original Value", True))
        StringBlock.Send(component.insTextbox("RegularPrice", "200", "50", strRegularPrice, , "getSavings();") & "<br/>")
        StringBlock.Send(component.makeLabel("Savings", False, , , , "", "", "Savings are automatically calculated based on the values you have entered in the fields above"))
        ' Read-only; it starts from strAmountSaved and is afterwards rewritten only by getSavings.
        StringBlock.Send(component.insTextbox("Savings", "200", "50", strAmountSaved, , , , , " readonly=""readonly""") & "<br/>")

        StringBlock.Send(component.makeLabel("Max Quantity Available", True, , , , "", "", "This is the maximum number of vouchers you want to make available for sale at this price. EX. 500"))
        StringBlock.Send(component.insTextbox("Quantity", "200", "10", strQuantity) & "<br/>")

        StringBlock.Send(component.makeLabel("Max Quantity Per User", True, , , , "", "", "This field is for entering the maximum quantity of vouchers a single person may purchase under this deal. Example: you may want to limit a single person to purchase 3 vouchers maximum so that there are enough to go around for others to purchase."))
        StringBlock.Send(component.insTextbox("MaxNumPerUser", "200", "10", strMaxNumPerUser) & "<br/>")

        StringBlock.Send(component.makeLabel("Redemption Start Date", True, , , , "", "", "Redemption dates are the dates that the customer can redeem a voucher at your business or a discount code at your website"))
        StringBlock.Send(component.insTextbox("RedemptionStart", "200", "15", strRedemptionStart))
        StringBlock.Send(component.insImage("/images/admin/calendar.gif", "Start Date", , , True, "imgRedemStart"))
        StringBlock.Send("<br/>")

        StringBlock.Send(component.makeLabel("Redemption End Date", True, , , , "", "", "Redemption dates are the dates that the customer can redeem a voucher at your business or a discount code at your website"))
        StringBlock.Send(component.insTextbox("RedemptionEnd", "200", "15", strRedemptionEnd))
        StringBlock.Send(component.insImage("/images/admin/calendar.gif", "End Date", , , True, "imgRedemEnd"))
        StringBlock.Send("<br/>")

        If fromAdmin Then
            StringBlock.Send(component.makeLabel("Days to Run", True, , , , "", "", ""))
            ' Shows the module's VoucherExpireDays setting, not the stored end date. Save
            ' recomputes the end date from now using whatever number is posted here.
            StringBlock.Send(component.insTextbox("DaysToExpire", "200", "10", Val(component.Setup(GetModuleID, "VoucherExpireDays"))) & "<br/>")
            StringBlock.Send(component.makeLabel("Online Purchase Code", True, , , , "", "", ""))
            ' PurchaseCode is admin-only here, while Save writes the posted PurchaseCode on every
            ' save.
            StringBlock.Send(component.insTextbox("PurchaseCode", "200", "10", strPurchaseCode) & "<br/>")
        End If

        '//businesss ifo
        StringBlock.Send(component.makeLabel("Business Name", True))
        StringBlock.Send(component.insTextbox("BusinessName", "200", "100", strBusinessName) & "<br/>")
        StringBlock.Send(component.makeLabel("Street Address", True))
        StringBlock.Send(component.insTextbox("Address", "250", "100", strAddress) & "<br/>")
        StringBlock.Send(component.makeLabel("City", True))
        StringBlock.Send(component.insTextbox("City", "250", "100", strCity) & "<br/>")
        StringBlock.Send(component.makeLabel("Country", True))
        StringBlock.Send(component.insCountryList(strCountry, "frmBusiness", "250", "Country") & "<br/>")
        StringBlock.Send(component.makeLabel("State/Province", True))
        StringBlock.Send(component.insStateList(strState, strCountry, "250") & "<br/>")
        StringBlock.Send(component.makeLabel("Postal Code", True))
        StringBlock.Send(component.insTextbox("ZipCode", "250", "15", strZipCode) & "<br/>")
        StringBlock.Send(component.makeLabel("Business Contact Email", True))
        StringBlock.Send(component.insTextbox("ContactEmail", "250", "100", strContactEmail) & "<br/>")
        StringBlock.Send(component.makeLabel("Business Contact Name", True))
        StringBlock.Send(component.insTextbox("ContactName", "250", "100", strContactName) & "<br/>")
        StringBlock.Send(component.makeLabel("Business Contact Phone", True))
        StringBlock.Send(component.insTextbox("PhoneNumber", "250", "100", strPhoneNumber) & "<br/>")

        StringBlock.Send(component.makeLabel("Disclaimer", True, , , , "", "", "This field is for the fine print associated with your deal and the purchase and redemption requirements for your deal.<br/><br/>EX.  This voucher is only good for regular weekday menu items. Voucher cannot be redeemed for alcohol purchases.<br/><br/>All Power Buy Vouchers will already automatically have the following fine print on them. Redemption value only, no cash value for this voucher. Any applicable taxes and gratuity not included. Must be 18 years or older to purchase a voucher. One voucher per party per visit. Each voucher must be used entirely in one purchase. Vouchers cannot be duplicated and carry a specific purchase code. Vouchers cannot be used in conjunction with any other offer, coupon, or discount."))
        StringBlock.Send(component.insTextarea("Disclaimer", "250", "70", strDisclaimer) & "<br/>")

        If fromAdmin Then
            StringBlock.Send(component.makeLabel("Fine Print"))
            StringBlock.Send(component.insTextarea("FinePrint", "250", "70", strFinePrint) & "<br/>")

            ' The same template list is read three times, once per dropdown. With no templates,
            ' the dropdown is omitted.
            drVoucher = control.ExecuteSQL(1, "SELECT TemplateID,TemplateName FROM EmailTemplates ORDER BY EmailSubject")
            If drVoucher.Tables(0).Rows.Count > 0 Then
                StringBlock.Send(component.makeLabel("Auto Responder to Merchant"))
                StringBlock.Send("<select name=""ApproveEmailID"" style=""width:250px"">")
                ' Each dropdown starts with a "None" option whose value is empty. The stored
                ' template ID decides which entry gets selected="selected".
                StringBlock.Send("<option value="""">" & component.LangText("None", True) & "</option>")
                For Each dynTR As DataRow In drVoucher.Tables(0).Rows
                    StringBlock.Send("<option value=""" & component.openNull(dynTR.Item("TemplateID")) & """" & IIf(strApproveEmailID = component.openNull(dynTR.Item("TemplateID")), " selected=""selected""", "") & ">" & component.openNull(dynTR.Item("TemplateName")) & "</option>")
                Next
                StringBlock.Send("</select><br/>")
            End If
            drVoucher.Dispose()

            drVoucher = control.ExecuteSQL(1, "SELECT TemplateID,TemplateName FROM EmailTemplates ORDER BY EmailSubject")
            If drVoucher.Tables(0).Rows.Count > 0 Then
                StringBlock.Send(component.makeLabel("Auto Responder to Purchaser"))
                StringBlock.Send("<select name=""BuyEmailID"" style=""width:250px"">")
                StringBlock.Send("<option value="""">" & component.LangText("None", True) & "</option>")
                For Each dynTR As DataRow In drVoucher.Tables(0).Rows
                    StringBlock.Send("<option value=""" & component.openNull(dynTR.Item("TemplateID")) & """" & IIf(strBuyEmailID = component.openNull(dynTR.Item("TemplateID")), " selected=""selected""", "") & ">" & component.openNull(dynTR.Item("TemplateName")) & "</option>")
                Next
                StringBlock.Send("</select><br/>")
            End If
            drVoucher.Dispose()

            drVoucher = control.ExecuteSQL(1, "SELECT TemplateID,TemplateName FROM EmailTemplates ORDER BY EmailSubject")
            If drVoucher.Tables(0).Rows.Count > 0 Then
                StringBlock.Send(component.makeLabel("Auto Responder to Admin When Purchase is Made"))
                StringBlock.Send("<select name=""AdminEmailID"" style=""width:250px"">")
                StringBlock.Send("<option value="""">" & component.LangText("None", True) & "</option>")
                For Each dynTR As DataRow In drVoucher.Tables(0).Rows
                    StringBlock.Send("<option value=""" & component.openNull(dynTR.Item("TemplateID")) & """" & IIf(strAdminEmailID = component.openNull(dynTR.Item("TemplateID")), " selected=""selected""", "") & ">" & component.openNull(dynTR.Item("TemplateName")) & "</option>")
                Next
                StringBlock.Send("</select><br/>")
            End If
            drVoucher.Dispose()

            StringBlock.Send(component.makeLabel("Twitter HTML"))
            StringBlock.Send(component.insTextarea("TwitterHTML", "250", "40", strTwitterHTML) & "<br/>")

            StringBlock.Send(component.makeLabel("About Power Buy URL"))
            StringBlock.Send(component.insTextbox("CategoryURL", "250", "200", strCategoryURL) & "<br/>")
        End If

        'AGREEMENT
        If Trim(component.Setup(GetModuleID, "VoucherAgreement")) <> "" And strHeading = "Add Voucher" Then
            ' The link opens a popup showing the VoucherAgreement text. The checkbox name "Agree"
            ' is the one tested by the validation snippet above.
            StringBlock.Send(component.insCheckbox("Agree", "1", "", "", "") & " I agree to the " & component.insHref("#", "Power Buy Campaign Terms", "", True, "", component.Verify_Alert_Box("Power Buy Campaign Terms", component.Setup(GetModuleID, "VoucherAgreement"), False, True, False, True, "600", "400")) & "<br/>")
        End If
        StringBlock.Send("<br/><span class=""requiredIcon"">* - " & component.LangText("Required Field", True) & "</span><br/>")

        ' The Save button calls the generated Verify function instead of submitting directly.
        StringBlock.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        StringBlock.Send(component.endFieldset)

        ' Images are shown only when editing. Both delete links send the same VoucherID-based
        ' DeleteImage request, handled at the top of this method.
        If strHeading = "Edit Voucher" And strFileName1 <> "" Then
            StringBlock.Send("<p align=""center"">")
            StringBlock.Send(component.LoadImage(strFileName1, GetModuleID, 1, False) & "<br/>")
            If fromAdmin Then
                StringBlock.Send(component.insHref("/cwadmin/admvouchers.aspx?DoAction=DeleteImage&VoucherID=" & strVoucherID, "Delete Image"))
            Else
                StringBlock.Send(component.insHref("vouchers.aspx?DoAction=DeleteImage&VoucherID=" & strVoucherID, "Delete Image"))
            End If
            StringBlock.Send("</p>")
        End If
        If strHeading = "Edit Voucher" And strFileName2 <> "" Then
            StringBlock.Send("<p align=""center"">")
            StringBlock.Send(component.LoadImage(strFileName2, GetModuleID, 1, False) & "<br/>")
            If fromAdmin Then
                StringBlock.Send(component.insHref("/cwadmin/admvouchers.aspx?DoAction=DeleteImage&VoucherID=" & strVoucherID, "Delete Image"))
            Else
                StringBlock.Send(component.insHref("vouchers.aspx?DoAction=DeleteImage&VoucherID=" & strVoucherID, "Delete Image"))
            End If
            StringBlock.Send("</p>")
        End If

        PUB_Vouchers_Modify = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Admin-only list of every completed sale across all sellers. It uses the same invoice joins
    ''' as PUB_Vouchers_Report but has no owner filter. SoldTo is the voucher's owner and BoughtBy
    ''' is the invoice's user. Paging works as in PUB_Vouchers_Manage.
    ''' </summary>
    Public Function PUB_Vouchers_Purchased() As String
        Dim StringBlock As New StringBlock
        Dim intStartPos As Integer = 0
        Dim intCurPos As Integer = 0
        Dim intIDCnt As Integer = 0
        Dim intRecPerPage As Integer = 0
        Dim intTotalRecords As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intEndPos As Integer = 0
        Dim strLinkURL As String = ""
        Dim tmpDR As New DataSet
        Dim ArrColNames As New ArrayList
        Dim ArrDBColNames As New ArrayList
        component.RequireLogin("2", True)
        tmpDR = control.ExecuteSQL(1, "SELECT V.VoucherID,V.BuyTitle,V.UserID AS SoldTo,VP.PurchaseCode,VP.Redeemed,VP.PurchaseID,INV.DatePaid,INV.UserID AS BoughtBy FROM Vouchers AS V,VouchersPurchased AS VP,Invoices_Products AS IP,Invoices AS INV WHERE INV.InvoiceID=IP.InvoiceID AND V.VoucherID=VP.VoucherID AND VP.CartID=IP.InvoiceProductID AND VP.VoucherID=IP.ProductID AND IP.ModuleID='" & GetModuleID & "' AND INV.OrderStatus='1' AND INV.inCart='0' ORDER BY V.BuyTitle")
        ' With no sales, only the message is returned; no form or pager is drawn.
        If tmpDR.Tables(0).Rows.Count = 0 Then
            StringBlock.Send("<p class=""errorMsg"">" & component.LangText("No vouchers have been purchased.", True) & "</p>")
        Else
            ' The form posts back to the admin page for the current portal.
            StringBlock.Send(component.startForm("/cwadmin/admvouchers.aspx?PortalID=" & component.intPortalID, "frmVouchers", "post", False))
            ArrColNames.Add("Delete purchased vouchers")
            ArrDBColNames.Add("DeletePurchasedVouchers")

            StringBlock.Send(component.startTable(GetModuleID))
            ' The title bar spans six columns, one per header cell below.
            StringBlock.Send(component.drawTitleBar("Purchased Vouchers", "6", "", True))

            StringBlock.Send(component.startRow(0, "", ""))
            StringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);"""), True, "", 0))
            StringBlock.Send(component.drawColumn(2, 0, "Purchase Code", True, "", 0))
            StringBlock.Send(component.drawColumn(3, 0, "Redeemed", True, "", 0))
            StringBlock.Send(component.drawColumn(4, 0, "Date Purchased", True, "", 0))
            StringBlock.Send(component.drawColumn(5, 0, "Bought By", True, "", 0))
            StringBlock.Send(component.drawColumn(6, 0, "Sold To", True, "", 0))
            StringBlock.Send(component.endRow)

            '//CHANGE variable names ONLY
            intCurPos = CInt(Val(component.Request("Page", True)))
            ' Same paging arithmetic as PUB_Vouchers_Manage: RecPerAPage 10 gives rows 0 to 9 on
            ' page 1 and rows 10 to 19 on page 2.
            intRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotalRecords = tmpDR.Tables(0).Rows.Count
            intTotalPages = If(intRecPerPage > 0, CInt(intTotalRecords / intRecPerPage), 0)
            If intTotalRecords Mod 20 <> 0 Then
                intTotalPages = intTotalPages
            End If
            If intCurPos <= 1 Then
                intStartPos = 0
                intCurPos = 1
            Else
                intStartPos = ((intCurPos * intRecPerPage) - intRecPerPage) + intCurPos - 1
            End If
            intEndPos = intStartPos + intRecPerPage
            If intTotalRecords < intEndPos Then intEndPos = intTotalRecords - 1
            intIDCnt = 1
            Dim intRecCount As Integer = 0
            For intRecCount = intStartPos To intEndPos
                ' Stops at the first index past the last row when the clamp did not shorten the
                ' range.
                If tmpDR.Tables(0).Rows.Count = intRecCount Then Exit For
                intIDCnt = intIDCnt + 1
                ' Each cell links to the purchase edit action for its PurchaseID on the current
                ' portal.
                strLinkURL = "/cwadmin/admvouchers.aspx?DoAction=ModifyPurchase&PurchaseID=" & component.openNull(tmpDR.Tables(0).Rows(intRecCount).Item("PurchaseID")) & "&PortalID=" & component.intPortalID

                StringBlock.Send(component.startRow(intIDCnt, "", ""))
                ' The row checkbox is named PurchaseID and holds the purchase's ID; the "checkall"
                ' header box targets these boxes.
                StringBlock.Send(component.drawColumn(1, intIDCnt, component.insCheckbox("PurchaseID", component.openNull(tmpDR.Tables(0).Rows(intRecCount).Item("PurchaseID")), "", "", ""), False, "", 0))
                StringBlock.Send(component.drawColumn(2, intIDCnt, component.openNull(tmpDR.Tables(0).Rows(intRecCount).Item("PurchaseCode")), False, "", 0, strLinkURL))
                ' openBoolean reads the stored Redeemed flag, and the answer is shown as
                ' translated "Yes" or "No".
                StringBlock.Send(component.drawColumn(3, intIDCnt, IIf(component.openBoolean(tmpDR.Tables(0).Rows(intRecCount).Item("Redeemed")), component.LangText("Yes", True), component.LangText("No", True)), False, "", 0, strLinkURL))
                StringBlock.Send(component.drawColumn(4, intIDCnt, component.Format_Date(component.openNull(tmpDR.Tables(0).Rows(intRecCount).Item("DatePaid")), 1, 1), False, "", 0, strLinkURL))
                StringBlock.Send(component.drawColumn(4, intIDCnt, component.UserIDRead(component.openNull(tmpDR.Tables(0).Rows(intRecCount).Item("BoughtBy"))), False, "", 0, strLinkURL))
                StringBlock.Send(component.drawColumn(4, intIDCnt, component.UserIDRead(component.openNull(tmpDR.Tables(0).Rows(intRecCount).Item("SoldTo"))), False, "", 0, strLinkURL))
                StringBlock.Send(component.endRow)
            Next
            StringBlock.Send(component.endTable)
            StringBlock.Send(component.endForm)

            ' The pager URL carries this module's ID and the portal and ends in "&".
            StringBlock.Send(component.PageList(intTotalRecords, intRecPerPage, intCurPos, "/cwadmin/admvouchers.aspx?DoAction=Purchased&ModuleID=" & GetModuleID & "&PortalID=" & component.intPortalID & "&"))

        End If
        tmpDR.Dispose()

        PUB_Vouchers_Purchased = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Public listing for one category: vouchers with Status '1' whose buy end date is still ahead
    ''' and that still have stock, sorted by latest redemption end first. After an owner's save
    ''' redirect it shows a thank-you message. It then shows the category header and footer layout,
    ''' a paged table and the pager.
    ''' </summary>
    Public Function USR_Vouchers_Category() As String
        Dim StringBlock As New StringBlock
        Dim dr As New DataSet
        Dim drTemp As New DataSet
        Dim strTempSQL As String = ""
        Dim strTempHTML As String = ""
        Dim lngVoucherID As Long = 0
        Dim intStartPos As Integer = 0
        Dim intCurPos As Integer = 0
        Dim intIDCnt As Integer = 0
        Dim intRecPerPage As Integer = 0
        Dim intTotalRecords As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intEndPos As Integer = 0
        Dim intRecCount As Integer = 0
        Dim lngPurchased As Long = 0
        Dim lngRealQTY As Long = 0

        '//thank you message
        If component.Request("DoAction", True) = "Saved" Then
            ' Shown after PUB_Vouchers_Save redirects an owner with DoAction=Saved.
            StringBlock.Send("<p class=""successMsg"">Thank you for submitting your Power Buy Deals Request. We will review your campaign request and contact you shortly, usually within the next 72 hours, to finalize the details of your campaign</p>")
        End If

        '//load category header/footer
        StringBlock.Send(component.Category_Layout_Load(GetModuleID, "vouchers.aspx"))

        '//load records
        dr = New DataSet
        ' Shared categories (Sharing '1') list vouchers from any portal; unshared ones list only
        ' vouchers of the current portal. getDate() is evaluated by the database, so the cut-off
        ' uses the database server's clock.
        dr = control.ExecuteSQL(1, "SELECT Vouchers.* FROM Vouchers, Categories AS CAT WHERE Vouchers.CatID=CAT.CatID AND Vouchers.Status='1' AND (CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='1' OR CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='0' AND Vouchers.PortalID='" & component.intPortalID & "') AND Vouchers.BuyEndDate > getDate() ORDER BY Vouchers.RedemptionEnd DESC")

        '//CHANGE variable names ONLY
        intCurPos = CInt(Val(component.Request("Page", True)))
        ' Same inclusive paging as elsewhere: with RecPerAPage 10, page 2 covers rows 10 to 19.
        intRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        intTotalRecords = dr.Tables(0).Rows.Count
        intTotalPages = If(intRecPerPage > 0, CInt(intTotalRecords / intRecPerPage), 0)
        If intTotalRecords Mod 20 <> 0 Then
            intTotalPages = intTotalPages
        End If
        If intCurPos <= 1 Then
            intStartPos = 0
            intCurPos = 1
        Else
            intStartPos = ((intCurPos * intRecPerPage) - intRecPerPage) + intCurPos - 1
        End If
        intEndPos = intStartPos + intRecPerPage
        If intTotalRecords < intEndPos Then intEndPos = intTotalRecords - 1

        '//CHECK VOUCHERS REMAINING FOR PURCAHSE
        If dr.Tables(0).Rows.Count > 0 Then
            StringBlock.Send(component.startTable(GetModuleID))

            '//create column titles
            StringBlock.Send(component.startRow(0, "", ""))
            StringBlock.Send(component.drawColumn(1, 0, "Title", True))
            StringBlock.Send(component.drawColumn(2, 0, "Description", True))
            StringBlock.Send(component.drawColumn(3, 0, "Cost", True))
            StringBlock.Send(component.endRow)

            For intRecCount = intStartPos To intEndPos
                If dr.Tables(0).Rows.Count = intRecCount Then Exit For
                'CHECK REMAINING QTY
                drTemp = control.ExecuteSQL(1, "SELECT Count(PurchaseID) AS Counter FROM VouchersPurchased WHERE VoucherID='" & component.FixWord(component.openNull(dr.Tables(0).Rows(intRecCount).Item("VoucherID"))) & "'")
                ' A Count query returns one row, so Rows(0) exists even when nothing was bought.
                lngPurchased = component.openNull(drTemp.Tables(0).Rows(0).Item("Counter"))
                drTemp.Dispose()
                ' Worked example: Quantity 100 with 100 purchases leaves 0 and the row is skipped;
                ' Quantity 100 with 40 purchases leaves 60 and it is shown.
                lngRealQTY = Val(component.openNull(dr.Tables(0).Rows(intRecCount).Item("Quantity"))) - lngPurchased

                ' Sold-out rows are skipped but still take positions in the page range and in the
                ' total given to the pager, so a page can show fewer rows than the setting.
                If lngRealQTY > 0 Then
                    intIDCnt = intIDCnt + 1

                    'COLLECT DATA
                    StringBlock.Send(component.startRow(0, "", ""))
                    ' The title links to the detail page, which repeats the stock check and shows
                    ' the full deal.
                    StringBlock.Send(component.drawColumn(1, intIDCnt, component.insHref("vouchers.aspx?DoAction=Display&VoucherID=" & component.openNull(dr.Tables(0).Rows(intRecCount).Item("VoucherID")), component.openNull(dr.Tables(0).Rows(intRecCount).Item("BuyTitle")), "", False), False))
                    StringBlock.Send(component.drawColumn(2, intIDCnt, component.openNull(dr.Tables(0).Rows(intRecCount).Item("ShortDescription")), False))
                    ' Only the sale price is listed; the regular price appears on the detail page.
                    StringBlock.Send(component.drawColumn(3, intIDCnt, component.Format_Currency(component.openNull(dr.Tables(0).Rows(intRecCount).Item("SalePrice"))), False))
                    StringBlock.Send(component.endRow)
                End If
            Next
            StringBlock.Send(component.endTable)
        End If
        dr.Dispose()

        ' The pager keeps the request's CatID and ListUnder, URL-encoded.
        StringBlock.Send(component.PageList(intTotalRecords, intRecPerPage, intCurPos, "vouchers.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&") & "</p>")

        USR_Vouchers_Category = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Landing page: the category layout, plus the ten newest in-stock vouchers when VoucherTop10
    ''' is "Yes".
    ''' </summary>
    Public Function USR_Vouchers_Main() As String
        Dim StringBlock As New StringBlock
        StringBlock.Send(component.Category_Layout_Load(GetModuleID, "vouchers.aspx"))
        If component.Setup(GetModuleID, "VoucherTop10") = "Yes" Then StringBlock.Send(PUB_Vouchers_Newest(10, False))
        USR_Vouchers_Main = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Detail page for one voucher whose buy end date is still ahead; it first handles a newsletter
    ''' join request. A sold-out voucher shows only a message. Otherwise the page shows the heading,
    ''' image, business text, savings badge, map, a buy table with a countdown, the fine print and
    ''' promotional blocks. An unknown or expired voucher gives an empty page.
    ''' </summary>
    Public Function USR_Vouchers_Display() As String
        Dim StringBlock As New StringBlock
        Dim lngAmountRest As String = ""
        Dim drAfield As DataSet
        Dim lngAmountSaved As Double = 0
        Dim lngPurchased As Long = 0
        Dim strLink_BuyNow As String = ""
        Dim strAddress As String = ""
        Dim strTimer As String = ""
        Dim strNLID As String = ""
        Dim lngRealQTY As Long

        'FIND newsletter ID
        drAfield = New DataSet
        ' The join action works only when a newsletter named 'Vouchers' exists; otherwise strNLID
        ' stays empty and the join is skipped.
        drAfield = control.ExecuteSQL(1, "SELECT LetterID FROM Newsletters WHERE NewsletName='Vouchers'")
        If drAfield.Tables(0).Rows.Count > 0 Then strNLID = component.openNull(drAfield.Tables(0).Rows(0).Item("LetterID"))
        drAfield.Dispose()
        If component.Request("DoAction", True) = "JoinVLetter" And strNLID <> "" Then
            ' A subscriber row is added only when none exists for this newsletter with either the
            ' session user's ID or their profile e-mail, so repeated joins do not create
            ' duplicates.
            drAfield = control.ExecuteSQL(1, "SELECT NUserID FROM NewslettersUsers WHERE LetterID='" & strNLID & "' AND (UserID='" & component.Session_User_ID & "' OR EmailAddress='" & component.FixWord(component.GetUserInformation("EmailAddress")) & "')")
            If drAfield.Tables(0).Rows.Count = 0 Then control.ExecuteSQL(0, "INSERT INTO NewslettersUsers (NUserID, LetterID, UserID, EmailAddress) VALUES('" & GetIdentity() & "','" & strNLID & "','" & component.Session_User_ID & "','" & component.FixWord(component.Request("EmailAddress", True)) & "')")
            drAfield.Dispose()
        End If

        'LOAD DATA
        drAfield = control.ExecuteSQL(1, "SELECT Vouchers.*," & component.Upload_SQL_Select("Vouchers.VoucherID", GetModuleID, "1", "FileName") & " FROM Vouchers WHERE BuyEndDate > getDate() AND VoucherID='" & component.FixWord(component.Request("VoucherID", True)) & "'")
        If drAfield.Tables(0).Rows.Count > 0 Then
            ' FormatNumber with 0 decimals rounds the percentage: regular 45 and sale 30 give
            ' 33.33, shown as 33 in the badge and the Discount column.
            lngAmountSaved = FormatNumber(((Val(component.openNull(drAfield.Tables(0).Rows(0).Item("RegularPrice"))) - Val(component.openNull(drAfield.Tables(0).Rows(0).Item("SalePrice")))) / Val(component.openNull(drAfield.Tables(0).Rows(0).Item("RegularPrice")))) * 100, 0)
            ' The amount saved in currency, e.g. 45 - 30 = 15, kept as text for Format_Currency
            ' below.
            lngAmountRest = component.Format_Double(component.openNull(drAfield.Tables(0).Rows(0).Item("RegularPrice"))) - component.Format_Double(component.openNull(drAfield.Tables(0).Rows(0).Item("SalePrice")))

            'CHECK REMAINING QTY
            Dim dr As New DataSet
            dr = New DataSet
            dr = control.ExecuteSQL(1, "SELECT Count(PurchaseID) AS Counter FROM VouchersPurchased WHERE VoucherID='" & component.FixWord(component.openNull(drAfield.Tables(0).Rows(0).Item("VoucherID"))) & "'")
            lngPurchased = component.openNull(dr.Tables(0).Rows(0).Item("Counter"))
            dr.Dispose()
            ' Same stock rule as the lists: Quantity minus the count of purchase rows; zero or
            ' less ends in the sold-out message.
            lngRealQTY = Val(component.openNull(drAfield.Tables(0).Rows(0).Item("Quantity"))) - lngPurchased
            If lngRealQTY <= 0 Then
                StringBlock.Send("<p class=""errorMsg"">" & component.LangText("Voucher has been sold out.", True) & "</p>")
            Else
                ' The address is built only when street, city, state and zip are all present;
                ' otherwise no map is drawn.
                If component.openNull(drAfield.Tables(0).Rows(0).Item("Address")) <> "" And component.openNull(drAfield.Tables(0).Rows(0).Item("City")) <> "" And component.openNull(drAfield.Tables(0).Rows(0).Item("State")) <> "" And component.openNull(drAfield.Tables(0).Rows(0).Item("ZipCode")) <> "" Then
                    strAddress = component.openNull(drAfield.Tables(0).Rows(0).Item("Address")) & " " & component.openNull(drAfield.Tables(0).Rows(0).Item("City")) & ", " & component.openNull(drAfield.Tables(0).Rows(0).Item("State")) & " " & component.openNull(drAfield.Tables(0).Rows(0).Item("ZipCode"))
                End If

                StringBlock.Send(component.drawHeading("Power Buy Deal", True))

                '//small top image
                StringBlock.Send("<table width=""100%""><tr><td valign=""top"">")
                If component.openNull(drAfield.Tables(0).Rows(0).Item("FileName")) <> "" Then
                    ' The slot-1 image is shown only when a file name is stored.
                    StringBlock.Send(component.LoadImage(component.openNull(drAfield.Tables(0).Rows(0).Item("FileName")), GetModuleID, 1, True))
                End If
                StringBlock.Send("</td><td width=""100%"" valign=""top"">")

                '//Business info and header information
                StringBlock.Send(component.openNull(drAfield.Tables(0).Rows(0).Item("BusinessName")) & "<br/><br/>")
                StringBlock.Send(component.openNull(drAfield.Tables(0).Rows(0).Item("BuyTitle")) & "<br/><br/>")
                StringBlock.Send(component.openNull(drAfield.Tables(0).Rows(0).Item("ShortDescription")) & "<br/><br/>")

                '//percent image
                StringBlock.Send("<td valign=""top"">")
                ' The rounded percentage is drawn over the badge background image.
                StringBlock.Send("<div style=""width:57px;height:57px;text-align:center;background-image: url(/images/admin/save_money.gif);""><br/><br/>" & lngAmountSaved & "%</div>")
                StringBlock.Send("</td>")
                StringBlock.Send("</td></tr></table>")

                '//longer description
                StringBlock.Send(component.openNull(drAfield.Tables(0).Rows(0).Item("LongDescription")) & "<br/><br/>")

                '//google map
                If strAddress <> "" Then
                    StringBlock.Send("<div id=""idGoogleMapDiv""></div>")
                    ' JavaScriptStringEncode escapes quotes and similar characters, so the address
                    ' can sit inside the single-quoted script argument.
                    StringBlock.Send("<script type=""text/javascript"">GoogleMap('idGoogleMapDiv','" & System.Web.HttpUtility.JavaScriptStringEncode(Trim(strAddress)) & "');</script>")
                End If

                '#Buy and details block
                strLink_BuyNow = "<a href=""vouchers.aspx?DoAction=BuyNow&VoucherID=" & component.openNull(drAfield.Tables(0).Rows(0).Item("VoucherID")) & """ onmouseover=""MM_swapImage('Rollover Button2','','/images/admin/voucher_buy_but_hover.png',0)"" onmouseout=""MM_swapImgRestore()""><img id=""Rollover Button2"" border=""0"" name=""Rollover Button2"" alt=""Buy Now"" src=""/images/admin/voucher_buy_but.png"" /></a>"
                StringBlock.Send("<table width=""100%"" class=""VoucherTable"" cellspacing=""0"" cellpadding=""0"">")
                StringBlock.Send("<tr class=""VoucherTblHdr"">")
                StringBlock.Send("<td rowspan=""2"" valign=""middle"">" & strLink_BuyNow & "</td>")
                StringBlock.Send("<td>" & component.LangText("Sale Price", True) & "</td>")
                StringBlock.Send("<td>" & component.LangText("Value", True) & "</td>")
                StringBlock.Send("<td>" & component.LangText("Discount", True) & "</td>")
                StringBlock.Send("<td>" & component.LangText("You Save", True) & "</td>")
                StringBlock.Send("<td>" & component.LangText("Deals Bought", True) & "</td>")
                StringBlock.Send("<td>" & component.LangText("QTY Remaining", True) & "</td>")
                StringBlock.Send("<td>" & component.LangText("Time Left to Buy", True) & "</td>")
                StringBlock.Send("</tr>")

                ' The countdown settings are emitted as global assignments before countdown.js is
                ' included, so the script finds them when it loads. TargetDate is the raw
                ' BuyEndDate text.
                strTimer = "<script language=""JavaScript"">" & _
                "TargetDate = '" & component.openNull(drAfield.Tables(0).Rows(0).Item("BuyEndDate")) & "';" & _
                "BackColor = '';" & _
                "ForeColor = '';" & _
                "CountActive = true;" & _
                "CountStepper = -1;" & _
                "LeadingZero = true;"
                ' With less than a full day left, the countdown shows hours, minutes and seconds
                ' only; otherwise it shows days as well.
                If DateDiff(DateInterval.Day, Date.Now(), component.openNull(drAfield.Tables(0).Rows(0).Item("BuyEndDate"))) < 1 Then
                    strTimer &= "DisplayFormat = '%%H%%:%%M%%:%%S%%';"
                Else
                    strTimer &= "DisplayFormat = '%%D%% D, %%H%%:%%M%%:%%S%%';"
                End If
                ' The finish message is escaped for the single-quoted script string and shown by
                ' the countdown when time runs out.
                strTimer = strTimer & "FinishMessage = unescape('" & clsEncoding.EscQuotes(component.LangText("This deal is no longer available", True)) & "');" & _
                "</script>" & _
                "<script language=""JavaScript"" src=""/scripts/other/countdown.js""></script>"

                StringBlock.Send("<tr class=""VoucherTblCols"">")
                ' Whole amounts lose their ".00", so 25.00 shows as 25; other cents stay.
                StringBlock.Send("<td><b>" & Replace(component.Format_Currency(component.openNull(drAfield.Tables(0).Rows(0).Item("SalePrice"))), ".00", "") & "</b></td>")
                StringBlock.Send("<td><b>" & Replace(component.Format_Currency(component.openNull(drAfield.Tables(0).Rows(0).Item("RegularPrice"))), ".00", "") & "</b></td>")
                StringBlock.Send("<td>" & lngAmountSaved & "%</td>")
                StringBlock.Send("<td>" & Replace(component.Format_Currency(lngAmountRest), ".00", "") & "</td>")
                ' Deals Bought is the purchase count and QTY Remaining is the stock left, both
                ' taken from the check above.
                StringBlock.Send("<td>" & lngPurchased & "</td>")
                StringBlock.Send("<td>" & lngRealQTY & "</td>")
                StringBlock.Send("<td>" & strTimer & "</td>")
                StringBlock.Send("</tr>")
                StringBlock.Send("</table>")

                '//fine print
                StringBlock.Send(component.openNull(drAfield.Tables(0).Rows(0).Item("Disclaimer")) & "<br/><br/>")
                ' Disclaimer and FinePrint are written as stored, one after the other.
                StringBlock.Send(component.openNull(drAfield.Tables(0).Rows(0).Item("FinePrint")) & "<br/><br/>")

                StringBlock.Send("<table width=""100%"">")
                StringBlock.Send("<tr>")
                ' The refer link passes this page's current query string, URL-encoded, so the
                ' shared link points at the same voucher.
                StringBlock.Send("<td width=""50%"">Don't wait, grab a hold of it before its too late!<br/>Be sure to <a href=""refer.aspx?URL=" & clsEncoding.UrlEncode("/vouchers.aspx?" & HttpContext.Current.Request.Url.Query) & """ target=""_blank"">tell your friends!</a><br/>Click 'Buy Now' to get it now!</td>")
                StringBlock.Send("<td width=""50%"">Get registered now: <a href=""signup.aspx"" target=""_blank"">Click Here</a></td>")
                StringBlock.Send("</tr>")
                StringBlock.Send("</table><br/>")

                StringBlock.Send("<table width=""100%"">")
                StringBlock.Send("<tr>")
                StringBlock.Send("<td width=""50%"">Make sure you sign up for our 'Discounts' email newsletter so you are the first to be notified and you never miss a great deal! Just check the box!</td>")
                StringBlock.Send("<td width=""50%""><a href=""shopmall.aspx?CatID=832214965274571&ListUnder=366128997543558"" target=""_blank"">Join our Newsletters</a></td>")
                StringBlock.Send("</tr>")
                StringBlock.Send("</table><br/>")

                ' The TwitterHTML block appears only when that column has a value, and its content
                ' is inserted as stored.
                If component.openNull(drAfield.Tables(0).Rows(0).Item("TwitterHTML")) <> "" Then
                    StringBlock.Send("<table width=""100%"">")
                    StringBlock.Send("<tr>")
                    StringBlock.Send("<td width=""50%"">Tweet this deal to your friends</td>")
                    StringBlock.Send("<td width=""50%"">" & component.openNull(drAfield.Tables(0).Rows(0).Item("TwitterHTML")) & "</td>")
                    StringBlock.Send("</tr>")
                    StringBlock.Send("</table><br/>")
                End If

                StringBlock.Send("<table width=""100%"">")
                StringBlock.Send("<tr>")
                ' The explanatory link appears only when CategoryURL has a value.
                StringBlock.Send("<td width=""50%"">" & IIf(component.openNull(drAfield.Tables(0).Rows(0).Item("CategoryURL")) <> "", "How do <a href=""" & component.openNull(drAfield.Tables(0).Rows(0).Item("CategoryURL")) & """ target=""_blank"">Power Buys</a> Work?", "") & "</td>")
                StringBlock.Send("<td width=""50%"">Check out our <a href=""vouchers.aspx"" target=""_blank"">other deals!</a></td>")
                StringBlock.Send("</tr>")
                StringBlock.Send("</table><br/>")
                StringBlock.Send("<b>" & component.LangText("Local Businesses!", True) & "</b><br/>")
                StringBlock.Send("<img src=""/images/admin/voucherimg.gif"" border=""0"" width=""43"" height=""53"" align=""left"" hspace=""5"" vspace=""5"" />If you are a local business looking to conduct a Power Buy Campaign online with us here at the EvneTro, then get your engine started <a href=""contactus.aspx"" target=""_blank"">Contact Us</a> today!")
            End If
        End If
        drAfield.Dispose()

        USR_Vouchers_Display = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' BuyNow step: adds one unit of an active voucher to the cart at its sale price and gets back
    ''' the checkout URL. If VoucherAgreementBuy has text, the page shows the agreement, a checkbox
    ''' and a Continue button that goes to checkout only when the box is checked. Without it, the
    ''' user is redirected straight to checkout. An unknown or expired voucher shows an error.
    ''' </summary>
    Public Function USR_Vouchers_Display_Buy() As String
        Dim StringBlock As New StringBlock
        Dim drVoucher As New DataSet
        Dim strCheckoutURL As String = ""
        drVoucher = New DataSet
        drVoucher = control.ExecuteSQL(1, "SELECT Vouchers.* FROM Vouchers WHERE BuyEndDate > getDate() AND VoucherID='" & component.FixWord(component.Request("VoucherID", True)) & "'")

        If drVoucher.Tables(0).Rows.Count = 0 Then
            StringBlock.Send(component.Error_Show(100))
        Else
            ' The cart line gets quantity 1, the SalePrice, this module's ID and the VoucherID
            ' twice. The sale queries match IP.ModuleID to this module and IP.ProductID to the
            ' VoucherID, so the line must carry both.
            strCheckoutURL = component.Add_Cart_Item(component.openNull(drVoucher.Tables(0).Rows(0).Item("BuyTitle")), 1, component.Format_Double(component.openNull(drVoucher.Tables(0).Rows(0).Item("SalePrice"))), 0, 0, "1m", GetModuleID, component.openNull(drVoucher.Tables(0).Rows(0).Item("VoucherID")), component.openNull(drVoucher.Tables(0).Rows(0).Item("VoucherID")))

            'VOUCHER AGREEMENT
            If Trim(component.Setup(GetModuleID, "VoucherAgreementBuy") <> "") Then
                StringBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
                StringBlock.Send("function VerifyForm()")
                StringBlock.Send("{")
                ' If the checkbox is not on the page, Continue goes to checkout without asking.
                StringBlock.Send("if(document.getElementById('Agreed') == null)")
                StringBlock.Send("{")
                StringBlock.Send("document.location.href='" & strCheckoutURL & "';")
                StringBlock.Send("} else {")
                StringBlock.Send("if(document.getElementById('Agreed').checked==0)")
                StringBlock.Send("{")
                ' An unchecked box shows an alert box instead of navigating.
                StringBlock.Send(component.Verify_Alert_Box("Agreement Required", "You must accept our agreement before purchasing this voucher.", True, True, True, True, "400", ""))
                StringBlock.Send("} else {")
                StringBlock.Send("document.location.href='" & strCheckoutURL & "';")
                StringBlock.Send("}")
                StringBlock.Send("}")
                StringBlock.Send("}")
                StringBlock.Send("</script>")

                If Trim(component.Setup(GetModuleID, "VoucherAgreementBuy") <> "") Then
                    ' The stored agreement text is HTML-decoded before being placed in the
                    ' scrolling box.
                    StringBlock.Send("<div style=""width:100%;height:200px;overflow:auto;"">" & clsEncoding.HTMLDecode(component.Setup(GetModuleID, "VoucherAgreementBuy")) & "</div>")
                    StringBlock.Send("<p align=""center"">" & component.insCheckbox("Agreed", "1", "", "", "") & " " & component.LangText("I accept the agreement that is stated above.", True) & "</p>")
                End If
                ' The Continue button only runs VerifyForm; navigation happens inside that script.
                StringBlock.Send("<p align=""center"">" & component.InsButton("Continue", "#", "", "VerifyForm()") & "</p>")
            Else
                ' With no agreement configured, the redirect happens immediately, so the returned
                ' HTML is empty.
                component.Redirect(strCheckoutURL)
            End If
            'END VOUCHER AGREEMENT
        End If
        drVoucher.Dispose()

        USR_Vouchers_Display_Buy = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Printable vouchers for one invoice line. Each unredeemed purchase row whose CartID matches
    ''' gets a dashed box with title and purchase code, site name, business contact, redemption
    ''' value and dates, disclaimer, fine print and the slot-2 image. When no unredeemed row
    ''' matches, an error is shown.
    ''' </summary>
    Public Function USR_Vouchers_Print(ByVal sInvoiceProductID As String) As String
        Dim StringBlock As New StringBlock
        Dim drAfield As New DataSet
        Dim drVoucher As New DataSet

        drAfield = New DataSet
        ' Redeemed purchases are left out, so a voucher stops printing once it is marked redeemed.
        drAfield = control.ExecuteSQL(1, "SELECT VoucherID,PurchaseCode FROM VouchersPurchased WHERE CartID='" & component.FixWord(sInvoiceProductID) & "' AND Redeemed='0'")
        If drAfield.Tables(0).Rows.Count = 0 Then
            StringBlock.Send(component.Error_Show(100))
        Else
            ' One voucher box is drawn per purchase row, so buying several units of the same deal
            ' prints several boxes with their own codes.
            For Each dynTR As DataRow In drAfield.Tables(0).Rows
                ' Slot 2 is the bar code image uploaded on the add form.
                drVoucher = control.ExecuteSQL(1, "SELECT *," & component.Upload_SQL_Select("Vouchers.VoucherID", GetModuleID, "2", "FileName2") & " FROM Vouchers WHERE VoucherID='" & component.FixWord(component.openNull(dynTR.Item("VoucherID"))) & "'")
                If drVoucher.Tables(0).Rows.Count > 0 Then
                    StringBlock.Send("<table width=""90%"" cellpadding=""0"" cellspacing=""0"" style=""border: #000000 2px dashed;"">")
                    StringBlock.Send("<tr>")
                    StringBlock.Send("<td valign=""top""><br/><table align=""center"" height=""187"" cellpadding=""0"" cellspacing=""0"" width=""95%"">")
                    StringBlock.Send("<tr class=""TableHeader"">")
                    StringBlock.Send("<td align=""center"" height=""20"">" & component.openNull(drVoucher.Tables(0).Rows(0).Item("BuyTitle")) & " : " & component.openNull(dynTR.Item("PurchaseCode")) & "</td>")
                    StringBlock.Send("</tr>")
                    StringBlock.Send("<tr>")
                    StringBlock.Send("<td align=""center""><b>www." & HttpContext.Current.Request.ServerVariables("SERVER_NAME") & "</b></td>")
                    StringBlock.Send("</tr><tr>")
                    StringBlock.Send("<td align=""center"">Power Buy Deals Voucher</td>")
                    StringBlock.Send("</tr>")
                    ' The business block, with address and optional phone, is printed only when
                    ' BusinessName has a value.
                    If component.openNull(drVoucher.Tables(0).Rows(0).Item("BusinessName")) <> "" Then
                        StringBlock.Send("<tr>")
                        StringBlock.Send("<td align=""center""><b>" & component.openNull(drVoucher.Tables(0).Rows(0).Item("BusinessName")) & "</b><br/>")
                        StringBlock.Send(component.openNull(drVoucher.Tables(0).Rows(0).Item("Address")) & "<br/>" & component.openNull(drVoucher.Tables(0).Rows(0).Item("City")) & ", " & component.openNull(drVoucher.Tables(0).Rows(0).Item("State")) & " " & component.openNull(drVoucher.Tables(0).Rows(0).Item("ZipCode")))
                        If component.openNull(drVoucher.Tables(0).Rows(0).Item("PhoneNumber")) <> "" Then StringBlock.Send("<br/>" & component.openNull(drVoucher.Tables(0).Rows(0).Item("PhoneNumber")))
                        StringBlock.Send("</td>")
                        StringBlock.Send("</tr>")
                    End If
                    StringBlock.Send("<tr>")
                    ' The printed redemption value is the RegularPrice. The valid-from date is
                    ' RedemptionStart moved forward by VoucherDaysAdd days: a setting of 3 gives
                    ' three days after the start, and a blank setting leaves the start unchanged.
                    StringBlock.Send("<td align=""center"" width=""100%""><span style=""font-size: 16px; color: #FF0000;"">Voucher Redemption Value: " & component.Format_Currency(component.openNull(drVoucher.Tables(0).Rows(0).Item("RegularPrice"))) & "</span><br/>Valid from " & component.Format_Date(DateAdd(DateInterval.Day, Val(component.Setup(GetModuleID, "VoucherDaysAdd")), component.openNull(drVoucher.Tables(0).Rows(0).Item("RedemptionStart"))), 1, 1) & " - " & component.Format_Date(component.openNull(drVoucher.Tables(0).Rows(0).Item("RedemptionEnd")), 1, 1) & "</td>")
                    StringBlock.Send("</tr>")
                    StringBlock.Send("<td height=""20"">")
                    StringBlock.Send("<table width=""100%"">")
                    StringBlock.Send("<tr>")
                    StringBlock.Send("<td width=""100%"" valign=""Bottom"">")
                    ' The "Disclaimer:" label appears only when there is disclaimer text;
                    ' FinePrint follows it unconditionally.
                    If component.openNull(drVoucher.Tables(0).Rows(0).Item("Disclaimer")) <> "" Then StringBlock.Send("<b>" & component.LangText("Disclaimer:", True) & "</b> " & component.openNull(drVoucher.Tables(0).Rows(0).Item("Disclaimer")) & "<br/>")
                    StringBlock.Send(component.openNull(drVoucher.Tables(0).Rows(0).Item("FinePrint")))
                    StringBlock.Send("</td>")
                    StringBlock.Send("</tr>")
                    StringBlock.Send("</table></td>")
                    StringBlock.Send("</tr>")
                    StringBlock.Send("</table></td>")
                    StringBlock.Send("</tr>")
                    If component.openNull(drVoucher.Tables(0).Rows(0).Item("FileName2")) <> "" Then
                        StringBlock.Send("<tr>")
                        StringBlock.Send("<td align=""center"">" & component.LoadImage(component.openNull(drVoucher.Tables(0).Rows(0).Item("FileName2")), GetModuleID, 1, False) & "</td>")
                        StringBlock.Send("</tr>")
                    End If
                    StringBlock.Send("</table><br/>")
                End If
                drVoucher.Dispose()
            Next
        End If
        drAfield.Dispose()

        USR_Vouchers_Print = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Table of up to intTop newest vouchers, produced only when VoucherEnable is "Enable".
    ''' Data_Table_Reader builds the query for the Vouchers table and this count. Sold-out vouchers
    ''' are skipped, so fewer than intTop rows can appear, and with none at all the table is still
    ''' drawn with only its header.
    ''' </summary>
    Public Function PUB_Vouchers_Newest(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim StringBlock As New StringBlock
        Dim dynTR As DataRow
        Dim drAfield As DataSet
        Dim drTemp As DataSet
        Dim lngPurchased As Long = 0
        Dim lngRealQTY As Long = 0
        Dim intCounter As Integer = 0

        If component.Setup(GetModuleID, "VoucherEnable") = "Enable" Then
            drAfield = New DataSet
            drAfield = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Vouchers, intTop, ""))

            If drAfield.Tables(0).Rows.Count > 0 Then
                drTemp = New DataSet
                StringBlock.Send(component.startTable(GetModuleID))
                ' intTop is placed between "~~" markers in the title text passed to drawTitleBar.
                StringBlock.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Vouchers", "3", "", True))
                StringBlock.Send(component.startRow(0, "", ""))
                StringBlock.Send(component.drawColumn(1, 0, "Title", True))
                StringBlock.Send(component.drawColumn(2, 0, "Description", True))
                StringBlock.Send(component.drawColumn(3, 0, "Sale Price", True))
                StringBlock.Send(component.endRow)

                For Each dynTR In drAfield.Tables(0).Rows
                    'CHECK REMAINING QTY
                    drTemp = control.ExecuteSQL(1, "SELECT Count(PurchaseID) AS Counter FROM VouchersPurchased WHERE VoucherID='" & component.FixWord(component.openNull(dynTR.Item("VoucherID"))) & "'")
                    lngPurchased = component.openNull(drTemp.Tables(0).Rows(0).Item("Counter"))
                    drTemp.Dispose()
                    lngRealQTY = Val(component.openNull(dynTR.Item("Quantity"))) - lngPurchased

                    If lngRealQTY > 0 Then
                        ' intCounter numbers only the rows actually shown.
                        intCounter = intCounter + 1
                        StringBlock.Send(component.startRow(0, "", ""))
                        StringBlock.Send(component.drawColumn(1, intCounter, component.insHref("vouchers.aspx?DoAction=Display&VoucherID=" & component.openNull(dynTR.Item("VoucherID")), component.openNull(dynTR.Item("BuyTitle")), "", False), False))
                        StringBlock.Send(component.drawColumn(2, intCounter, component.openNull(dynTR.Item("ShortDescription")), False))
                        StringBlock.Send(component.drawColumn(3, intCounter, component.Format_Currency(component.openNull(dynTR.Item("SalePrice"))), False))
                        StringBlock.Send(component.endRow)
                    End If
                Next
                StringBlock.Send(component.endTable)
                ' fromHome adds a "Read More" link to vouchers.aspx below the table.
                If fromHome Then StringBlock.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("vouchers.aspx", "Read More") & "</div>")
            End If
            drAfield.Dispose()
        End If
        PUB_Vouchers_Newest = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Same selection and stock rule as PUB_Vouchers_Newest, but the output is a plain list of
    ''' title links separated by line breaks, with an optional "Read More" link.
    ''' </summary>
    Public Function PUB_Vouchers_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim StringBlock As New StringBlock
        Dim dynTR As DataRow
        Dim drAfield As DataSet
        Dim drTemp As DataSet
        Dim lngPurchased As Long = 0
        Dim lngRealQTY As Long = 0
        Dim intCounter As Integer = 0

        If component.Setup(GetModuleID, "VoucherEnable") = "Enable" Then
            drAfield = New DataSet
            drAfield = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Vouchers, intTop, ""))

            If drAfield.Tables(0).Rows.Count > 0 Then
                drTemp = New DataSet
                For Each dynTR In drAfield.Tables(0).Rows
                    'CHECK REMAINING QTY
                    drTemp = control.ExecuteSQL(1, "SELECT Count(PurchaseID) AS Counter FROM VouchersPurchased WHERE VoucherID='" & component.FixWord(component.openNull(dynTR.Item("VoucherID"))) & "'")
                    lngPurchased = component.openNull(drTemp.Tables(0).Rows(0).Item("Counter"))
                    drTemp.Dispose()
                    lngRealQTY = Val(component.openNull(dynTR.Item("Quantity"))) - lngPurchased

                    If lngRealQTY > 0 Then
                        intCounter = intCounter + 1
                        StringBlock.Send(component.insHref("vouchers.aspx?DoAction=Display&VoucherID=" & component.openNull(dynTR.Item("VoucherID")), component.openNull(dynTR.Item("BuyTitle")), "", False, "", "", "", "", "", True, "") & "<br/>")
                    End If
                Next
                ' The "Read More" link gets the "topmore" class, matching the class used by
                ' PUB_Vouchers_Newest.
                If fromHome Then StringBlock.Send(component.insHref("vouchers.aspx", "Read More", , True, "topmore"))
            End If
            drAfield.Dispose()
        End If
        PUB_Vouchers_Newest_Simple = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Returns the BuyTitle of one randomly chosen voucher with Status '1' and a buy end date still
    ''' ahead, or an empty string when there is none. It is declared without a return type, so it
    ''' returns Object holding the HTML string.
    ''' </summary>
    Public Function USR_Vouchers_Random()
        Dim StringBlock As New StringBlock
        Dim drAfield As New DataSet
        Dim lngRecCounter As Long = 0
        Dim lngRandomPick As Long = 0
        Dim strVoucherID As String = ""

        drAfield = New DataSet
        drAfield = control.ExecuteSQL(1, "SELECT VoucherID FROM Vouchers WHERE Status='1' AND BuyEndDate > getDate() ORDER BY RedemptionEnd DESC")
        If drAfield.Tables(0).Rows.Count > 0 Then
            lngRecCounter = drAfield.Tables(0).Rows.Count
            If lngRecCounter > 0 Then
                ' With a single voucher there is nothing to choose, so index 0 is used without
                ' calling Rnd.
                If lngRecCounter = 1 Then
                    lngRandomPick = 0
                Else
                    Randomize()
                    ' Rnd() lies in [0, 1), so with 3 vouchers Rnd()*3 lies in [0, 3). CInt rounds
                    ' that to 0 to 3, and subtracting 1 gives -1 to 2: 2.7 becomes 3, index 2, and
                    ' 0.3 becomes 0, index -1.
                    lngRandomPick = CInt(CSng(Rnd() * lngRecCounter)) - 1
                End If

                ' An index of -1 is mapped to 0, keeping the pick inside the table.
                If lngRandomPick = -1 Then lngRandomPick = 0
                strVoucherID = component.openNull(drAfield.Tables(0).Rows(lngRandomPick).Item("VoucherID"))
            End If
        End If
        drAfield.Dispose()

        If strVoucherID <> "" Then
            ' The row is read again with the buy end date check before its title is used.
            drAfield = control.ExecuteSQL(1, "SELECT * FROM Vouchers WHERE BuyEndDate > getDate() AND VoucherID='" & component.FixWord(strVoucherID) & "'")
            If drAfield.Tables(0).Rows.Count > 0 Then
                StringBlock.Send(component.openNull(drAfield.Tables(0).Rows(0).Item("BuyTitle")))
            End If
            drAfield.Dispose()
        End If
        USR_Vouchers_Random = StringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Fixed notice shown after posting a voucher that is waiting for approval.
    ''' </summary>
    Public Function USR_Vouchers_Waiting_Approval() As String
        USR_Vouchers_Waiting_Approval = "<p class=""SuccessMsg"">" & component.LangText("The voucher that you have just posted is waiting for approval.", True) & "</p>"
    End Function
End Class
