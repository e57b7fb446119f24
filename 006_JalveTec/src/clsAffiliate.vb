Option Strict Off
Imports Microsoft.VisualBasic
''' <summary>
''' Builds the admin pages of the affiliate module as HTML strings: the member list with computed
''' revenue and payout, the five-level referral walk behind those figures, payment reset and
''' history, the downline browser and the affiliate image screens. Every query and setting lookup is
''' keyed by GetModuleID.
''' </summary>
Public Class clsAffiliate
    ''' <summary>
    ''' The database helper. It is called with 1 wherever a DataSet is read back, and with 0 for the
    ''' UPDATE and INSERT statements in the reset routine.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper used for request values, setup lookups, number and date formatting, and the
    ''' HTML building calls that every page method sends into its StringBlock.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Module key passed to every Setup, filter, table and Uploads lookup in this class, so the
    ''' per-level percentages AffiliateLVL1 to AffiliateLVL5 are read under this module.
    ''' </summary>
    Const GetModuleID As Long = 39 'Affiliate

    ''' <summary>
    ''' Renders one page of the affiliate list. For each row, PUB_Affiliate_Five_Level_Sales
    ''' supplies the revenue figure as its return value and the payout through its ByRef argument.
    ''' The row also gets a PayPal pay link, a Downline link and, only when AffiliatePaid rows
    ''' exist, a History link.
    ''' </summary>
    Public Function ADM_Affiliate_Main() As String
        Dim strBackToMain As String = ""
        Dim dblTotal As Double
        Dim strSQL As String
        Dim DS As New DataSet
        Dim DSData As New DataSet
        Dim DSPaid As New DataSet
        Dim DSDownline As New DataSet
        Dim DSTrees As New DataSet
        Dim DSAffPaid As New DataSet
        Dim strUsername As String
        Dim strTotal As String
        Dim dblAffiliatePayout As Double = 0.0
        Dim dblAffiliateTotal As Double = 0.0
        Dim intFirstRec As Integer = 0
        Dim intPage As Integer = 0
        Dim intTotalRecs As Integer = 0
        Dim intFlip As Integer = 0
        Dim intLastRec As Integer = 0
        Dim intTotalPages As Integer = 0
        Dim intPerPage As Integer = 0
        Dim strAffPage As String = "" 'AffiliatePage
        Dim strFilterKeys As String = ""
        'Vars
        Dim strVariables(500) As String
        Dim strValues(500) As String
        Dim intCounter As Integer = 0
        Dim intAffiliatePaid As Long = 0
        Dim affList As New ArrayList
        Dim affKeys As New ArrayList
        '/*Template Setup*/
        Dim sBackToMain As New StringBlock
        '/*End Template Setup*/
        strBackToMain = ""

        Dim strSiteName As String = component.GetSiteName
        ' The module filter's WHERE fragment is appended to the member query below, and its
        ' visible effect text is written above the table.
        strFilterKeys = component.Filter_Where_Clause(GetModuleID)
        sBackToMain.Send(component.Filter_Effect(GetModuleID))
        ' Only active, undeleted members whose AffiliateID is neither empty nor '0' are listed,
        ' further narrowed by the filter and the AffiliateJoin access keys. Ordering by Username
        ' keeps the page slices stable between requests.
        strSQL = "SELECT M.Username,M.AffiliateID,M.AffiliatePaid,M.WebsiteURL,M.PayPal,M.ReferralID FROM Members AS M WHERE M.AffiliateID <> '' AND M.AffiliateID <> '0' AND M.Active='1' AND M.Deleted='0'" & strFilterKeys & PUB_Affiliate_JoinKeys() & " ORDER BY Username"
        DS = control.ExecuteSQL(1, strSQL)
        ' With no matching members, only the message is sent; no form, table or page list is
        ' drawn.
        If DS.Tables(0).Rows.Count = 0 Then
            sBackToMain.Send("<p class=""errorMsg"">" & component.LangText("There currently isn't any affiliate members.", True) & "</p>")
        Else
            sBackToMain.Send(component.startForm("/cwadmin/admaffiliate.aspx?PortalID=" & component.intPortalID, "Affiliate", "post", False, "", ""))
            sBackToMain.Send(component.Filter_Inputs(GetModuleID))
            ' The single bulk action posts DoAction=ResetUsers. ADM_Affiliate_Reset_User then
            ' splits the checked AffiliateID checkbox values on commas.
            affList.Add("Reset Users")
            affKeys.Add("ResetUsers")
            sBackToMain.Send(component.drawFilterTable(affList, affKeys, "Affiliate", True, "DoAction"))
            sBackToMain.Send(component.startTable(GetModuleID))
            sBackToMain.Send(component.drawTitleBar("Manage Members", "9"))
            sBackToMain.Send(component.startRow(0))
            ' The header checkbox passes its checked state to the page's boxcheck script for the
            ' whole form.
            sBackToMain.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", , , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            sBackToMain.Send(component.drawColumn(2, 0, "Username"))
            sBackToMain.Send(component.drawColumn(3, 0, "PayPal Email"))
            sBackToMain.Send(component.drawColumn(4, 0, "Website URL"))
            sBackToMain.Send(component.drawColumn(5, 0, "Revenue Generated"))
            sBackToMain.Send(component.drawColumn(6, 0, "Payout"))
            sBackToMain.Send(component.drawColumn(7, 0, "Pay User"))
            sBackToMain.Send(component.drawColumn(8, 0, "Downline"))
            sBackToMain.Send(component.drawColumn(9, 0, "Payments"))
            sBackToMain.Send(component.endRow)
            ' A missing or non-numeric Page gives 0 through Val, and the branch below turns that
            ' into page 1.
            intPage = Val(component.Request("Page", True))
            ' intPerPage is the setting minus one, so it is the offset of a page's last row rather
            ' than a row count. For example, RecPerAPage 20 gives 19, so rows 0 to 19 form page 1.
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intTotalRecs = DS.Tables(0).Rows.Count
            If intPerPage <> 0 Then intTotalPages = CInt(intTotalRecs / intPerPage)
            If (intTotalRecs Mod CInt(20)) <> 0 Then
                intTotalPages = intTotalPages
            End If
            ' Page 1, or any value below it, starts at the first row.
            If intPage <= 1 Then
                intFirstRec = 0
                intPage = 1
            Else
                ' This works out to (page - 1) × (intPerPage + 1). With intPerPage 19, page 2
                ' gives 38 - 19 + 1 = 20, and page 3 gives 57 - 19 + 2 = 40.
                intFirstRec = (intPage * intPerPage) - intPerPage + (intPage - 1)
            End If
            ' The last index is inclusive. For page 2 with intPerPage 19 it is 39; with only 30
            ' rows it is clipped to 29.
            intLastRec = intFirstRec + intPerPage
            If intTotalRecs < intLastRec Then
                intLastRec = intTotalRecs - 1
            End If
            ' intFlip starts at 1 and is incremented before each row, so the first data row gets 2
            ' and header row 0 stays distinct. The value drives startRow/drawColumn row styling.
            intFlip = 1
            ' When the row count equals intLastRec exactly, the clip above does not apply, so the
            ' Exit For below stops the loop when x reaches the row count.
            For x = intFirstRec To intLastRec
                If DS.Tables(0).Rows.Count() = x Then Exit For
                intFlip = intFlip + 1
                intCounter = 0
                'Get total
                dblAffiliatePayout = 0.0
                ' The payout is reset before each call because it is filled through ByRef. Level 0
                ' asks for all five levels at once.
                dblAffiliateTotal = PUB_Affiliate_Five_Level_Sales(component.openNull(DS.Tables(0).Rows(x)("AffiliateID")), dblAffiliatePayout, 0)
                sBackToMain.Send(component.startRow(intFlip))
                sBackToMain.Send(component.drawColumn(1, intFlip, component.insCheckbox("AffiliateID", component.openNull(DS.Tables(0).Rows(x)("AffiliateID"))), False))
                'Get Username
                sBackToMain.Send(component.drawColumn(2, intFlip, component.openNull(DS.Tables(0).Rows(x)("Username")), False))
                sBackToMain.Send(component.drawColumn(3, intFlip, component.openNull(DS.Tables(0).Rows(x)("PayPal")), False))
                If component.openNull(DS.Tables(0).Rows(x)("WebsiteURL")) <> "" Then
                    sBackToMain.Send(component.drawColumn(4, intFlip, component.insHref(component.openNull(DS.Tables(0).Rows(x)("WebsiteURL")), component.openNull(DS.Tables(0).Rows(x)("WebsiteURL")), "_blank", False, , , , " style=""width:100%"""), False))
                Else
                    sBackToMain.Send(component.drawColumn(4, intFlip, component.LangText("N/A", True), False))
                End If
                sBackToMain.Send(component.drawColumn(5, intFlip, component.Format_Currency(dblAffiliateTotal), False))
                sBackToMain.Send(component.drawColumn(6, intFlip, component.Format_Currency(dblAffiliatePayout), False))
                ' If AffiliatePaid holds a date, the pay link appears only when that date is today
                ' or earlier (DateDiff in days >= 0). Both branches also need a PayPal address and
                ' a positive payout. The link puts the URL-encoded PayPal email in business, the
                ' site name in item_name and the payout formatted to two decimals in amount.
                If IsDate(component.openNull(DS.Tables(0).Rows(x)("AffiliatePaid"))) Then
                    If (DateDiff("d", component.openNull(DS.Tables(0).Rows(x)("AffiliatePaid")), Today) >= 0 Or Not IsDate(component.openNull(DS.Tables(0).Rows(x)("AffiliatePaid")))) And component.openNull(DS.Tables(0).Rows(x)("PayPal")) <> "" And Val(dblAffiliatePayout) > 0.0 Then
                        'Has past Last Payed date
                        sBackToMain.Send(component.drawColumn(7, intFlip, component.insHref("https://www.paypal.com/cart/add=1&business=" & clsEncoding.UrlEncode(component.openNull(DS.Tables(0).Rows(x)("PayPal"))) & "&item_name=" & clsEncoding.UrlEncode(strSiteName) & "&amount=" & FormatNumber(dblAffiliatePayout, 2) & "&no_note=1", "Pay User", "_blank", True), False))
                    Else
                        sBackToMain.Send(component.drawColumn(7, intFlip, "", False))
                    End If
                Else
                    'New Payment
                    If component.openNull(DS.Tables(0).Rows(x)("PayPal")) <> "" And Val(dblAffiliatePayout) > 0.0 Then
                        'Has past Last Payed date
                        sBackToMain.Send(component.drawColumn(7, intFlip, component.insHref("https://www.paypal.com/cart/add=1&business=" & clsEncoding.UrlEncode(component.openNull(DS.Tables(0).Rows(x)("PayPal"))) & "&item_name=" & clsEncoding.UrlEncode(strSiteName) & "&amount=" & FormatNumber(dblAffiliatePayout, 2) & "&no_note=1", "Pay User", "_blank", True), False))
                    Else
                        sBackToMain.Send(component.drawColumn(7, intFlip, "", False))
                    End If
                End If
                ' The Downline link opens ADM_Affiliate_Downline for this member's AffiliateID.
                sBackToMain.Send(component.drawColumn(8, intFlip, component.insHref("/cwadmin/admaffiliate.aspx?DoAction=Downline&&AffiliateID=" & component.openNull(DS.Tables(0).Rows(x)("AffiliateID")), "Downline"), False))
                'Get History
                DSPaid = control.ExecuteSQL(1, "SELECT PaidID FROM AffiliatePaid WHERE AffiliateID='" & component.openNull(DS.Tables(0).Rows(x)("AffiliateID"), True) & "'")
                ' A separate query per displayed row checks for any AffiliatePaid record, so a
                ' History link is shown only for affiliates that have been reset at least once.
                If DSPaid.Tables(0).Rows.Count > 0 Then
                    sBackToMain.Send(component.drawColumn(9, intFlip, component.insHref("/cwadmin/admaffiliate.aspx?DoAction=History&AffiliateID=" & component.openNull(DS.Tables(0).Rows(x)("AffiliateID")), "History"), False))
                Else
                    sBackToMain.Send(component.drawColumn(9, intFlip, "", False))
                End If
                DSPaid.Dispose()
                sBackToMain.Send(component.endRow)
            Next
            sBackToMain.Send(component.endTable())
            sBackToMain.Send(component.endForm())
            ' The pager gets the total, the same per-page offset value and the current page. Its
            ' base URL carries the URL-encoded PortalID and the filter query string, ending in "&"
            ' so the pager can append its own parameter.
            sBackToMain.Send(component.PageList(intTotalRecs, intPerPage, intPage, "/cwadmin/admaffiliate.aspx?DoAction=Members&PortalID=" & clsEncoding.UrlEncode(component.Request("PortalID", True)) & component.Filter_QueryString(GetModuleID) & "&"))
        End If
        DS.Dispose()
        strTotal = sBackToMain.HTMLsource
        Return strTotal
    End Function
    ''' <summary>
    ''' Totals sales for the referral tree under sAffiliateID. Members whose ReferralID equals the
    ''' ID are level 1, their referrals are level 2, and so on down to level 5. Each member's
    ''' invoices are summed by PUB_Calculate_Invoices, always against the top sAffiliateID. The
    ''' return is the sum of counted level sales, and AffiliatePayout receives each level's sales ×
    ''' its percentage / 100. Example: LVL1 10% with 200 sales and LVL2 5% with 100 sales gives
    ''' payout 20 + 5 = 25 and a return of 300.
    ''' </summary>
    Public Function PUB_Affiliate_Five_Level_Sales(ByVal sAffiliateID As String, ByRef AffiliatePayout As Double, ByVal intLevel As Long) As Double
        Dim sKeys As String
        Dim RSLVL1 As New DataSet
        Dim RSLVL2 As New DataSet
        Dim RSLVL3 As New DataSet
        Dim RSLVL4 As New DataSet
        Dim RSLVL5 As New DataSet
        Dim dblQuantity, dblUnitPrice, dblUserTotal, dblLevelTotal As Double
        Dim dblLVL1, dblLVL2, dblLVL3, dblLVL4, dblLVL5 As Double
        dblUserTotal = Val(0.0)
        dblLevelTotal = Val(0.0)
        dblLVL1 = Val(0.0)
        dblLVL2 = Val(0.0)
        dblLVL3 = Val(0.0)
        dblLVL4 = Val(0.0)
        dblLVL5 = Val(0.0)
        ' The access-key filter is built once and appended to every level's member query.
        sKeys = PUB_Affiliate_JoinKeys
        RSLVL1 = control.ExecuteSQL(1, "SELECT AffiliateID,UserID FROM Members WHERE ReferralID='" & component.FixWord(sAffiliateID) & "' AND Deleted='0' AND Active='1'" & sKeys)
        'Level One
        For Each LVL1x As DataRow In RSLVL1.Tables(0).Rows
            ' Level 1 sales are summed for any intLevel of zero or above.
            If intLevel = 0 Or intLevel > 0 Then
                dblLVL1 = dblLVL1 + PUB_Calculate_Invoices(sAffiliateID, component.openNull(LVL1x("UserID")))
            End If
            ' The walk descends to level 2 only when all levels (0) or a deeper level is asked
            ' for, and only when the level 2 percentage is positive. The same gate, with the next
            ' level's number and setting, guards each deeper descent.
            If (intLevel = 0 Or intLevel > 1) And Val(component.Setup(GetModuleID, "AffiliateLVL2")) > 0.0 Then
                'Level Two
                RSLVL2 = control.ExecuteSQL(1, "SELECT AffiliateID,UserID FROM Members WHERE ReferralID='" & component.FixWord(component.openNull(LVL1x("AffiliateID"))) & "' AND Deleted='0' AND Active='1'" & sKeys)
                For Each LVL2x As DataRow In RSLVL2.Tables(0).Rows
                    dblLVL2 = dblLVL2 + PUB_Calculate_Invoices(sAffiliateID, component.openNull(LVL2x("UserID")))
                    If (intLevel = 0 Or intLevel > 2) And Val(component.Setup(GetModuleID, "AffiliateLVL3")) > 0.0 Then
                        'Level Three
                        RSLVL3 = control.ExecuteSQL(1, "SELECT AffiliateID,UserID FROM Members WHERE ReferralID='" & component.FixWord(component.openNull(LVL2x("AffiliateID"))) & "' AND Deleted='0' AND Active='1'" & sKeys)
                        For Each LVL3x As DataRow In RSLVL3.Tables(0).Rows
                            dblLVL3 = dblLVL3 + PUB_Calculate_Invoices(sAffiliateID, component.openNull(LVL3x("UserID")))
                            If (intLevel = 0 Or intLevel > 3) And Val(component.Setup(GetModuleID, "AffiliateLVL4")) > 0.0 Then
                                'Level Four
                                RSLVL4 = control.ExecuteSQL(1, "SELECT AffiliateID,UserID FROM Members WHERE ReferralID='" & component.FixWord(component.openNull(LVL3x("AffiliateID"))) & "' AND Deleted='0' AND Active='1'" & sKeys)
                                For Each LVL4x As DataRow In RSLVL4.Tables(0).Rows
                                    dblLVL4 = dblLVL4 + PUB_Calculate_Invoices(sAffiliateID, component.openNull(LVL4x("UserID")))
                                    If (intLevel = 0 Or intLevel > 4) And Val(component.Setup(GetModuleID, "AffiliateLVL5")) > 0.0 Then
                                        'Level Five
                                        RSLVL5 = control.ExecuteSQL(1, "SELECT UserID FROM Members WHERE ReferralID='" & component.FixWord(component.openNull(LVL4x("AffiliateID"))) & "' AND Deleted='0' AND Active='1'" & sKeys)
                                        For Each LVL5x As DataRow In RSLVL5.Tables(0).Rows
                                            dblLVL5 = dblLVL5 + PUB_Calculate_Invoices(sAffiliateID, component.openNull(LVL5x("UserID")))
                                        Next LVL5x
                                        RSLVL5.Dispose()
                                    End If
                                Next LVL4x
                                RSLVL4.Dispose()
                            End If
                        Next LVL3x
                        RSLVL3.Dispose()
                    End If
                Next LVL2x
                RSLVL2.Dispose()
            End If
        Next LVL1x
        RSLVL1.Dispose()
        'Level Percents
        If Val(component.Setup(GetModuleID, "AffiliateLVL1")) > 0.0 And dblLVL1 > 0.0 And (intLevel = 0 Or intLevel = 1) Then
            dblLevelTotal = dblLevelTotal + component.Format_Double(dblLVL1 / 100.0 * Val(component.Setup(GetModuleID, "AffiliateLVL1")))
        End If
        If Val(component.Setup(GetModuleID, "AffiliateLVL2")) > 0.0 And dblLVL2 > 0.0 And (intLevel = 0 Or intLevel = 2) Then
            dblLevelTotal = dblLevelTotal + component.Format_Double(dblLVL2 / 100.0 * Val(component.Setup(GetModuleID, "AffiliateLVL2")))
        End If
        If Val(component.Setup(GetModuleID, "AffiliateLVL3")) > 0.0 And dblLVL3 > 0.0 And (intLevel = 0 Or intLevel = 3) Then
            dblLevelTotal = dblLevelTotal + component.Format_Double(dblLVL3 / 100.0 * Val(component.Setup(GetModuleID, "AffiliateLVL3")))
        End If
        If Val(component.Setup(GetModuleID, "AffiliateLVL4")) > 0.0 And dblLVL4 > 0.0 And (intLevel = 0 Or intLevel = 4) Then
            dblLevelTotal = dblLevelTotal + component.Format_Double(dblLVL4 / 100.0 * Val(component.Setup(GetModuleID, "AffiliateLVL4")))
        End If
        If Val(component.Setup(GetModuleID, "AffiliateLVL5")) > 0.0 And dblLVL5 > 0.0 And (intLevel = 0 Or intLevel = 5) Then
            dblLevelTotal = dblLevelTotal + component.Format_Double(dblLVL5 / 100.0 * Val(component.Setup(GetModuleID, "AffiliateLVL5")))
        End If
        ' The payout is written to the ByRef argument before dblLevelTotal is reset and reused for
        ' the sales total.
        AffiliatePayout = dblLevelTotal
        dblLevelTotal = 0.0
        'Totals
        If Val(component.Setup(GetModuleID, "AffiliateLVL1")) > 0.0 And dblLVL1 > 0.0 And (intLevel = 0 Or intLevel = 1) Then
            dblLevelTotal = dblLevelTotal + dblLVL1
        End If
        If Val(component.Setup(GetModuleID, "AffiliateLVL2")) > 0.0 And dblLVL2 > 0.0 And (intLevel = 0 Or intLevel = 2) Then
            dblLevelTotal = dblLevelTotal + dblLVL2
        End If
        If Val(component.Setup(GetModuleID, "AffiliateLVL3")) > 0.0 And dblLVL3 > 0.0 And (intLevel = 0 Or intLevel = 3) Then
            dblLevelTotal = dblLevelTotal + dblLVL3
        End If
        If Val(component.Setup(GetModuleID, "AffiliateLVL4")) > 0.0 And dblLVL4 > 0.0 And (intLevel = 0 Or intLevel = 4) Then
            dblLevelTotal = dblLevelTotal + dblLVL4
        End If
        If Val(component.Setup(GetModuleID, "AffiliateLVL5")) > 0.0 And dblLVL5 > 0.0 And (intLevel = 0 Or intLevel = 5) Then
            dblLevelTotal = dblLevelTotal + dblLVL5
        End If
        ' The returned revenue passes through Format_Double, the same rounding applied to each
        ' payout share.
        PUB_Affiliate_Five_Level_Sales = component.Format_Double(dblLevelTotal)
    End Function
    ''' <summary>
    ''' Sums one member's invoice lines for a given affiliate. Only invoices whose OrderStatus is
    ''' not '0' count. An invoice is skipped when this affiliate already has an AffiliatePaid row
    ''' for it dated later than the invoice's own DatePaid.
    ''' </summary>
    Public Function PUB_Calculate_Invoices(ByVal sAffiliateID As String, ByVal sUserID As String) As Double
        Dim dblQuantity, dblUnitPrice, dblUserTotal As Double
        Dim dblLineTotal As Double
        Dim RSInv As New DataSet
        dblUserTotal = Val(0.0)
        RSInv = control.ExecuteSQL(1, "SELECT IP.UnitPrice,IP.RecurringPrice,IP.AffiliateUnitPrice,IP.AffiliateRecurringPrice,IP.Handling,IP.Quantity FROM Invoices_Products AS IP,Invoices AS INV WHERE INV.InvoiceID=IP.InvoiceID AND INV.UserID='" & component.FixWord(sUserID) & "' AND INV.OrderStatus <> '0' AND INV.InvoiceID NOT IN (SELECT InvoiceID FROM AffiliatePaid WHERE InvoiceID=INV.InvoiceID AND AffiliateID='" & component.FixWord(sAffiliateID) & "' AND DatePaid > INV.DatePaid)")
        For Each InVx As DataRow In RSInv.Tables(0).Rows
            ' The base line total is (UnitPrice + RecurringPrice + Handling) × Quantity. For
            ' example, (50 + 10 + 0) × 1 = 60.
            dblLineTotal = (component.Format_Double(component.openNull(InVx("UnitPrice"))) + component.Format_Double(component.openNull(InVx("RecurringPrice"))) + component.Format_Double(component.openNull(InVx("Handling")))) * component.Format_Double(component.openNull(InVx("Quantity")))
            ' The affiliate prices replace the base prices only when both AffiliateUnitPrice and
            ' AffiliateRecurringPrice are non-zero and their total differs from the base total.
            ' With affiliate prices 30 and 5, the line above becomes 35. An affiliate unit price
            ' of 30 with a recurring price of 0 is ignored, and the line stays 60.
            If (dblLineTotal = (component.Format_Double(component.openNull(InVx("AffiliateUnitPrice"))) + component.Format_Double(component.openNull(InVx("AffiliateRecurringPrice"))) + component.Format_Double(component.openNull(InVx("Handling")))) * component.Format_Double(component.openNull(InVx("Quantity")))) = False And component.Format_Double(component.openNull(InVx("AffiliateUnitPrice"))) <> 0.0 And component.Format_Double(component.openNull(InVx("AffiliateRecurringPrice"))) <> 0.0 Then
                dblLineTotal = (component.Format_Double(component.openNull(InVx("AffiliateUnitPrice"))) + component.Format_Double(component.openNull(InVx("AffiliateRecurringPrice"))) + component.Format_Double(component.openNull(InVx("Handling")))) * component.Format_Double(component.openNull(InVx("Quantity")))
            End If
            dblUserTotal = dblUserTotal + dblLineTotal
        Next
        RSInv.Dispose()
        PUB_Calculate_Invoices = dblUserTotal
    End Function
    ''' <summary>
    ''' Lists this module's Uploads rows. Each row has a UniqueID checkbox for the DeleteImage bulk
    ''' action and the file name linked to ModifyImage by UploadID.
    ''' </summary>
    Public Function ADM_Affiliate_Image() As String
        Dim strBackToMain As String = ""
        Dim intFlip As Integer = 0
        Dim fileList As New ArrayList
        Dim fileKeys As New ArrayList
        Dim strImageLink As String = ""
        Dim DS As New DataSet
        '/*Template Setup*/
        Dim sBackToMain As New StringBlock
        '/*End Template Setup*/
        strBackToMain = ""
        ' GetModuleID is concatenated directly as a number, so only uploads stored under this
        ' module appear.
        DS = control.ExecuteSQL(1, "SELECT * FROM Uploads WHERE ModuleID='" & GetModuleID & "'")
        If DS.Tables(0).Rows.Count = 0 Then
            sBackToMain.Send("<p class=""errorMsg"">" & component.LangText("There currently isn't any images.", True) & "</p>")
        Else
            sBackToMain.Send(component.startForm("/cwadmin/admaffiliate.aspx?PortalID=" & component.intPortalID, "frmImages", "post", False))
            fileList.Add("Delete images")
            fileKeys.Add("DeleteImage")
            sBackToMain.Send(component.drawFilterTable(fileList, fileKeys, "frmImages", False))
            sBackToMain.Send(component.startTable(GetModuleID))
            sBackToMain.Send(component.drawTitleBar("Manage Images", "2"))
            sBackToMain.Send(component.startRow(0))
            sBackToMain.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", , , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            sBackToMain.Send(component.drawColumn(2, 0, "Image Name"))
            sBackToMain.Send(component.endRow)
            For Each DSx As DataRow In DS.Tables(0).Rows
                intFlip = intFlip + 1
                ' The edit link carries UploadID and the current portal, which
                ' ADM_Affiliate_Image_Modify reads back through the request.
                strImageLink = "/cwadmin/admaffiliate.aspx?DoAction=ModifyImage&UploadID=" & component.openNull(DSx("UploadID")) & "&PortalID=" & component.intPortalID
                sBackToMain.Send(component.startRow(intFlip))
                sBackToMain.Send(component.drawColumn(1, intFlip, component.insCheckbox("UniqueID", component.openNull(DSx("UniqueID"))), False))
                sBackToMain.Send(component.drawColumn(2, intFlip, component.openNull(DSx("FileName")), False, , , strImageLink))
                sBackToMain.Send(component.endRow)
            Next
            sBackToMain.Send(component.endTable())
            sBackToMain.Send(component.endForm())
        End If
        DS.Dispose()
        strBackToMain = sBackToMain.HTMLsource
        Return strBackToMain
    End Function
    ''' <summary>
    ''' Builds the upload/edit form for one affiliate image. For this module, the Uploads
    ''' FileContents column holds the portal list, which ADM_Affiliate_Image_Save writes back. An
    ''' unknown or empty UploadID falls through to new-image defaults.
    ''' </summary>
    Public Function ADM_Affiliate_Image_Modify() As String
        Dim strBackToMain As String = ""
        Dim strFileName As String = ""
        Dim strPortalIDs As String = ""
        Dim DS As New DataSet
        '/*Template Setup*/
        Dim sBackToMain As New StringBlock
        '/*End Template Setup*/
        strBackToMain = ""
        DS = control.ExecuteSQL(1, "SELECT * FROM Uploads WHERE UploadID='" & component.FixWord(component.Request("UploadID", True)) & "'")
        If DS.Tables(0).Rows.Count = 0 Then
            ' With no matching record, the portal list defaults to "|0|" and the file name stays
            ' empty, which turns on the file picker below.
            strPortalIDs = "|0|"
        Else
            strPortalIDs = component.openNull(DS.Tables(0).Rows(0)("FileContents"))
            strFileName = component.openNull(DS.Tables(0).Rows(0)("FileName"))
        End If
        DS.Dispose()
        '/*Start Form Validation*/
        sBackToMain.Send(component.Verify_Form("frmUpload", "FileName", "Select Image", "String", "START", "", "", "Verify", False, "1"))
        sBackToMain.Send(component.Verify_Form("frmUpload", "PortalIDs", "", "", "END", "SelPortals", "GatherIDs", "Verify", False, "1"))
        '/*Start Form Display*/
        sBackToMain.Send(component.startFieldset("/cwadmin/upload.aspx?DoAction=SaveImage&PortalID=" & component.intPortalID, "Upload Picture", "Upload", True, True))
        sBackToMain.Send(component.insHidden("UploadDirectory", "ImageDir"))
        sBackToMain.Send(component.insHidden("PageName", "/cwadmin/admaffiliate.aspx"))
        sBackToMain.Send(component.insHidden("ModuleID", GetModuleID))
        sBackToMain.Send(component.insHidden("NoRename", "True"))
        ' UploadID is echoed back so the save can tell an edit from a new upload. An empty value
        ' means a new record.
        sBackToMain.Send(component.insHidden("UploadID", component.Request("UploadID", True)))
        ' Only a new record gets a file input. An existing image keeps its name as a hidden field,
        ' so the file itself cannot be replaced here; only its portal list can change.
        If strFileName = "" Then
            sBackToMain.Send(component.makeLabel("Select Image", True, True, False, False))
            sBackToMain.Send(component.insFileUpload("280", "FileName") & "<br/>")
        Else
            sBackToMain.Send(component.insHidden("FileName", strFileName))
        End If
        ' The portal picker appears only when setup module 60 has PortalsEnable set to "Enable"
        ' and at least one portal exists. Otherwise the image is stored with "|0|".
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            DS = control.ExecuteSQL(1, "SELECT PortalID FROM Portals")
            If DS.Tables(0).Rows.Count > 0 Then
                sBackToMain.Send(component.makeLabel("Show Affiliate Image in the Following Portals", False, True, True, True))
                sBackToMain.Send(component.GetPortalList(strPortalIDs, "frmUpload"))
            Else
                sBackToMain.Send(component.insHidden("PortalIDs", "|0|"))
            End If
            DS.Dispose()
        Else
            sBackToMain.Send(component.insHidden("PortalIDs", "|0|"))
        End If
        sBackToMain.Send(component.FieldsetButtons("javascript:Verify()"))
        sBackToMain.Send(component.endFieldset())
        If strFileName <> "" Then
            ' The preview is built from the ImageDir directory value plus the stored file name,
            ' and is shown only for existing records.
            sBackToMain.Send("<p align=""center"">" & component.insImage(component.GetDirValue("ImageDir") & strFileName, "Affiliate Image") & "</p>")
        End If
        strBackToMain = sBackToMain.HTMLsource
        Return strBackToMain
    End Function
    ''' <summary>
    ''' Processes every comma-separated AffiliateID posted from the list's ResetUsers action. For
    ''' each one it stamps today's date on the member, computes the current payout, and records an
    ''' AffiliatePaid row for each of that affiliate's not yet recorded invoices down five referral
    ''' levels. Because the payout is computed before the inserts, it covers exactly the invoices
    ''' being recorded in this pass.
    ''' </summary>
    Public Sub ADM_Affiliate_Reset_User()
        Dim sKeys As String = ""
        Dim dblAffiliatePayout As Double = 0.0
        Dim AffiliateArray() As String = Nothing
        Dim affDS1 As New DataSet
        Dim affDS2 As New DataSet
        Dim affDS3 As New DataSet
        Dim affDS4 As New DataSet
        Dim affDS5 As New DataSet
        Dim x As Integer
        Dim strDate As String = ""
        Dim strTotal As String = ""
        AffiliateArray = Split(component.Request("AffiliateID", True), ",")
        For x = 0 To UBound(AffiliateArray)
            ' The date is formatted with style 2 and used both for the member's AffiliatePaid
            ' column and as DatePaid on every inserted row.
            strDate = component.Format_Date(Date.Now(), 2)
            'End dates on users needing rest start again
            control.ExecuteSQL(0, "UPDATE Members SET AffiliatePaid='" & component.FixWord(strDate) & "' WHERE AffiliateID='" & component.FixWord(AffiliateArray(x)) & "' AND Active='1' AND Deleted='0'")
            ' The function's return value is discarded; only the ByRef payout is used.
            PUB_Affiliate_Five_Level_Sales(AffiliateArray(x), dblAffiliatePayout, 0)
            ' The whole payout is stored as AmountPaid on every inserted invoice row.
            ' ADM_Affiliate_History's SELECT DISTINCT on AffiliateID, DatePaid and AmountPaid
            ' therefore collapses one reset into a single history line.
            strTotal = CStr(dblAffiliatePayout)
            'Add Reset users Invoices
            'Level One
            affDS1 = control.ExecuteSQL(1, "SELECT INV.InvoiceID,M.AffiliateID FROM Members AS M,Invoices AS INV WHERE INV.UserID=M.UserID AND INV.OrderStatus <> '0' AND M.ReferralID='" & component.FixWord(AffiliateArray(x)) & "' AND Deleted='0' AND Active='1'" & PUB_Affiliate_JoinKeys() & " AND INV.InvoiceID NOT IN (SELECT InvoiceID FROM AffiliatePaid WHERE InvoiceID=INV.InvoiceID AND AffiliateID='" & component.FixWord(AffiliateArray(x)) & "')")
            ' The level 1 invoices belong to members referred by this affiliate. Any invoice
            ' already in AffiliatePaid for this affiliate is skipped, whatever its date, so a
            ' repeated reset adds no duplicate rows.
            For Each Lvl1 As DataRow In affDS1.Tables(0).Rows
                ' Each row gets a fresh PaidID from GetIdentity and is credited to the top
                ' affiliate, not to the referring member at this level.
                control.ExecuteSQL(0, "INSERT INTO AffiliatePaid (PaidID,AffiliateID,InvoiceID,DatePaid,AmountPaid) VALUES('" & GetIdentity() & "','" & component.FixWord(AffiliateArray(x)) & "','" & component.openNull(Lvl1("InvoiceID")) & "','" & component.FixWord(strDate) & "','" & component.FixWord(strTotal) & "')")
                'Level Two
                affDS2 = control.ExecuteSQL(1, "SELECT INV.InvoiceID,M.AffiliateID FROM Members AS M,Invoices AS INV WHERE INV.UserID=M.UserID AND INV.OrderStatus <> '0' AND M.ReferralID='" & component.FixWord(component.openNull(Lvl1("AffiliateID"))) & "' AND Deleted='0' AND Active='1'" & PUB_Affiliate_JoinKeys() & " AND INV.InvoiceID NOT IN (SELECT InvoiceID FROM AffiliatePaid WHERE InvoiceID=INV.InvoiceID AND AffiliateID='" & component.FixWord(AffiliateArray(x)) & "')")
                ' Deeper levels follow the level above through each member's AffiliateID, but the
                ' exclusion subquery stays keyed to the top affiliate. Unlike
                ' PUB_Affiliate_Five_Level_Sales, this walk does not check the level percentages
                ' before descending.
                For Each Lvl2 As DataRow In affDS2.Tables(0).Rows
                    control.ExecuteSQL(0, "INSERT INTO AffiliatePaid (PaidID,AffiliateID,InvoiceID,DatePaid,AmountPaid) VALUES('" & GetIdentity() & "','" & component.FixWord(AffiliateArray(x)) & "','" & component.openNull(Lvl2("InvoiceID")) & "','" & component.FixWord(strDate) & "','" & component.FixWord(strTotal) & "')")
                    'Level Three
                    affDS3 = control.ExecuteSQL(1, "SELECT INV.InvoiceID,M.AffiliateID FROM Members AS M,Invoices AS INV WHERE INV.UserID=M.UserID AND INV.OrderStatus <> '0' AND M.ReferralID='" & component.FixWord(component.openNull(Lvl2("AffiliateID"))) & "' AND Deleted='0' AND Active='1'" & PUB_Affiliate_JoinKeys() & " AND INV.InvoiceID NOT IN (SELECT InvoiceID FROM AffiliatePaid WHERE InvoiceID=INV.InvoiceID AND AffiliateID='" & component.FixWord(AffiliateArray(x)) & "')")
                    For Each Lvl3 As DataRow In affDS3.Tables(0).Rows
                        control.ExecuteSQL(0, "INSERT INTO AffiliatePaid (PaidID,AffiliateID,InvoiceID,DatePaid,AmountPaid) VALUES('" & GetIdentity() & "','" & component.FixWord(AffiliateArray(x)) & "','" & component.openNull(Lvl3("InvoiceID")) & "','" & component.FixWord(strDate) & "','" & component.FixWord(strTotal) & "')")
                        'Level Four
                        affDS4 = control.ExecuteSQL(1, "SELECT INV.InvoiceID,M.AffiliateID FROM Members AS M,Invoices AS INV WHERE INV.UserID=M.UserID AND INV.OrderStatus <> '0' AND M.ReferralID='" & component.FixWord(component.openNull(Lvl3("AffiliateID"))) & "' AND Deleted='0' AND Active='1'" & PUB_Affiliate_JoinKeys() & " AND INV.InvoiceID NOT IN (SELECT InvoiceID FROM AffiliatePaid WHERE InvoiceID=INV.InvoiceID AND AffiliateID='" & component.FixWord(AffiliateArray(x)) & "')")
                        For Each Lvl4 As DataRow In affDS4.Tables(0).Rows
                            control.ExecuteSQL(0, "INSERT INTO AffiliatePaid (PaidID,AffiliateID,InvoiceID,DatePaid,AmountPaid) VALUES('" & GetIdentity() & "','" & component.FixWord(AffiliateArray(x)) & "','" & component.openNull(Lvl4("InvoiceID")) & "','" & component.FixWord(strDate) & "','" & component.FixWord(strTotal) & "')")
                            'Level Five
                            affDS5 = control.ExecuteSQL(1, "SELECT INV.InvoiceID,M.AffiliateID FROM Members AS M,Invoices AS INV WHERE INV.UserID=M.UserID AND INV.OrderStatus <> '0' AND M.ReferralID='" & component.FixWord(component.openNull(Lvl4("AffiliateID"))) & "' AND Deleted='0' AND Active='1'" & PUB_Affiliate_JoinKeys() & " AND INV.InvoiceID NOT IN (SELECT InvoiceID FROM AffiliatePaid WHERE InvoiceID=INV.InvoiceID AND AffiliateID='" & component.FixWord(AffiliateArray(x)) & "')")
                            For Each Lvl5 As DataRow In affDS5.Tables(0).Rows
                                control.ExecuteSQL(0, "INSERT INTO AffiliatePaid (PaidID,AffiliateID,InvoiceID,DatePaid,AmountPaid) VALUES('" & GetIdentity() & "','" & component.FixWord(AffiliateArray(x)) & "','" & component.openNull(Lvl5("InvoiceID")) & "','" & component.FixWord(strDate) & "','" & component.FixWord(strTotal) & "')")
                            Next Lvl5
                            affDS5.Dispose()
                        Next Lvl4
                        affDS4.Dispose()
                    Next Lvl3
                    affDS3.Dispose()
                Next Lvl2
                affDS2.Dispose()
            Next Lvl1
            affDS1.Dispose()
        Next x
    End Sub
    ''' <summary>
    ''' A new image, marked by an empty UploadID, is saved through Upload_Save_Record with the
    ''' ImageDir key and the posted portal list. An existing image only has its FileContents portal
    ''' list updated, limited to rows of this module.
    ''' </summary>
    Public Sub ADM_Affiliate_Image_Save()
        If component.Request("UploadID", True) = "" Then
            component.Upload_Save_Record(GetModuleID, "0", "ImageDir", , , , component.Request("PortalIDs", True))
        Else
            control.ExecuteSQL(1, "UPDATE Uploads SET FileContents='" & component.FixWord(component.Request("PortalIDs", True)) & "' WHERE UploadID='" & component.FixWord(component.Request("UploadID", True)) & "' AND ModuleID='" & GetModuleID & "'")
        End If
    End Sub
    ''' <summary>
    ''' Shows the image path given in the ViewImage request value, with a link back to the image
    ''' list for the current portal.
    ''' </summary>
    Public Function ADM_Affiliate_Image_View() As String
        Dim strTotal As String = ""
        '/*Template Setup*/
        Dim sTotal As New StringBlock
        '/*End Template Setup*/
        sTotal.Send("<p align=""center"">" & component.insImage(component.Request("ViewImage", True), "Affiliate Image") & "</p>")
        sTotal.Send("<p align=""center"">" & component.insHref("/cwadmin/admaffiliate.aspx?DoAction=Images&PortalID=" & component.intPortalID, "Go Back") & "</p>")
        strTotal = sTotal.HTMLsource
        Return strTotal
    End Function
    ''' <summary>
    ''' Lists past resets for one affiliate, newest first. Because a reset writes the same date and
    ''' amount on every invoice row, DISTINCT yields one line per reset. Two resets on the same date
    ''' with the same amount would show as a single line.
    ''' </summary>
    Public Function ADM_Affiliate_History() As String
        Dim strSQL As String = ""
        Dim strTotal As String = ""
        Dim DS As New DataSet
        Dim intFlip As Integer = 0
        '/*Template Setup*/
        Dim sTotal As New StringBlock
        '/*End Template Setup*/
        DS = control.ExecuteSQL(1, "SELECT DISTINCT AffiliateID,DatePaid,AmountPaid FROM AffiliatePaid WHERE AffiliateID='" & component.FixWord(component.Request("AffiliateID", True)) & "' ORDER BY DatePaid DESC")
        If DS.Tables(0).Rows.Count = 0 Then
            sTotal.Send("<p class=""errorMsg"">" & component.LangText("This user has never been paid.", True) & "</p>")
        Else
            sTotal.Send(component.startTable(GetModuleID))
            sTotal.Send(component.drawTitleBar("Payment History", "2"))
            sTotal.Send(component.startRow(0))
            sTotal.Send(component.drawColumn(1, 0, "Amount Paid"))
            sTotal.Send(component.drawColumn(2, 0, "Date Paid"))
            sTotal.Send(component.endRow)
            For Each DSx As DataRow In DS.Tables(0).Rows
                intFlip = intFlip + 1
                sTotal.Send(component.startRow(intFlip))
                sTotal.Send(component.drawColumn(1, intFlip, component.Format_Currency(component.openNull(DSx("AmountPaid"))), False))
                sTotal.Send(component.drawColumn(2, intFlip, component.openNull(DSx("DatePaid")), False))
                sTotal.Send(component.endRow())
            Next
            sTotal.Send(component.endTable())
            sTotal.Send(component.endForm())
        End If
        DS.Dispose()
        strTotal = sTotal.HTMLsource
        Return strTotal
    End Function
    ''' <summary>
    ''' Renders the first downline column on the server with the direct referrals of the requested
    ''' AffiliateID. Columns two to five start as empty divs that expandATree fills through
    ''' account_ajax.aspx, one level per click.
    ''' </summary>
    Public Function ADM_Affiliate_Downline() As String
        Dim strTotal As String = ""
        ' A second clsAffiliate instance supplies the same AffiliateJoin access-key filter used on
        ' the list page.
        Dim Affiliate As New clsAffiliate
        Dim DS As New DataSet
        Dim DSType As New DataSet
        Dim intFlip As Long = 0
        Dim strTemp As String = ""
        ' Offset is encoded twice because it appears in two places: as an HTML id attribute and
        ' inside the JavaScript string passed to highlightRow.
        Dim strOffsetAttr As String = System.Web.HttpUtility.HtmlAttributeEncode(component.Request("Offset", True))
        Dim strOffsetScript As String = System.Web.HttpUtility.JavaScriptStringEncode(component.Request("Offset", True))
        Dim sTotal As New StringBlock
        sTotal.Send(PUB_Affiliate_Javascript("/account_ajax.aspx"))
        sTotal.Send("<table width=""90%"">")
        sTotal.Send("<tr>")
        sTotal.Send("<td width=""20%"" valign=""top""><div id=""selDivLVL1"">")
        sTotal.Send("<table class=""Table"" width=""100%"">")
        ''Level One
        DS = control.ExecuteSQL(1, "SELECT AffiliateID,ReferralID,Username,UserID,CreateDate FROM Members WHERE ReferralID='" & component.FixWord(component.Request("AffiliateID", True)) & "' AND Active='1' AND Deleted='0'" & Affiliate.PUB_Affiliate_JoinKeys() & " ORDER BY Username")
        For Each ARowLVL1 As DataRow In DS.Tables(0).Rows
            intFlip = intFlip + 1
            ' Row classes alternate through OffSetRows. The ids RowLVL{Offset}{n} and
            ' InfoLVL{Offset}{n} are the names highlightRow looks up to reset and highlight rows.
            If component.OffSetRows(intFlip) Then
                sTotal.Send("<tr class=""TableBody1"" id=""RowLVL" & strOffsetAttr & intFlip & """>")
            Else
                sTotal.Send("<tr class=""TableBody2"" id=""RowLVL" & strOffsetAttr & intFlip & """>")
            End If
            sTotal.Send("<td width=""100%"" valign=""top"">" & component.openNull(ARowLVL1("Username")) & "</td>")
            sTotal.Send("<td valign=""top"">")
            ' One extra query per member checks whether it has referrals of its own. The Next link
            ' is drawn only when it does, and it loads level 2 for that member's AffiliateID and
            ' highlights this row.
            DSType = control.ExecuteSQL(1, "SELECT AffiliateID FROM Members WHERE ReferralID='" & component.openNull(ARowLVL1("AffiliateID"), True) & "' AND Active='1' AND Deleted='0'" & Affiliate.PUB_Affiliate_JoinKeys() & " ORDER BY Username")
            If DSType.Tables(0).Rows.Count > 0 Then
                sTotal.Send(component.insHref("javascript:expandATree('2','" & component.openNull(ARowLVL1("AffiliateID")) & "')", "Next", , , , "highlightRow('LVL" & strOffsetScript & intFlip & "','" & strOffsetScript & "')", , " style=""text-decoration:none""") & "&nbsp;")
            End If
            DSType.Dispose()
            sTotal.Send("</td>")
            sTotal.Send("</tr>")
            If component.OffSetRows(intFlip) Then
                sTotal.Send("<tr class=""TableBody1"" id=""InfoLVL" & strOffsetAttr & intFlip & """>")
            Else
                sTotal.Send("<tr class=""TableBody2"" id=""InfoLVL" & strOffsetAttr & intFlip & """>")
            End If
            sTotal.Send("<td colspan=""3"">")
            ' The second row of each pair shows the join date, formatted by Format_Date with
            ' arguments 1, 1.
            sTotal.Send(component.LangText("Date Joined:", True) & " " & component.Format_Date(component.openNull(ARowLVL1("CreateDate")), 1, 1) & "<br/>")
            sTotal.Send("</td>")
            sTotal.Send("</tr>")
        Next
        DS.Dispose()
        sTotal.Send("</table>")
        sTotal.Send("</div></td>")
        sTotal.Send("<td width=""20%"" valign=""top""><div id=""selDivLVL2""></div></td>")
        sTotal.Send("<td width=""20%"" valign=""top""><div id=""selDivLVL3""></div></td>")
        sTotal.Send("<td width=""20%"" valign=""top""><div id=""selDivLVL4""></div></td>")
        sTotal.Send("<td width=""20%"" valign=""top""><div id=""selDivLVL5""></div></td>")
        sTotal.Send("</tr>")
        sTotal.Send("</table>")
        strTotal = sTotal.HTMLsource
        Return strTotal
    End Function
    ''' <summary>
    ''' Turns the comma-separated AffiliateJoin security value into an SQL fragment that requires
    ''' AccessKeys to contain at least one key wrapped in pipes. Example: "A,,B" gives " AND
    ''' (AccessKeys LIKE '%|A|%' OR AccessKeys LIKE '%|B|%')". Empty entries are skipped, and an
    ''' empty setting returns an empty string.
    ''' </summary>
    Public Function PUB_Affiliate_JoinKeys(Optional ByVal sPrefix As String = "") As String
        Dim strTotal As String
        Dim strTemp As String
        Dim acTemp As Long = 0
        Dim sTotal As New StringBlock
        Dim UsrKeys As String = component.Security("AffiliateJoin")
        Dim TempArray() As String = Nothing
        Dim x As Integer
        If UsrKeys <> "" Then
            TempArray = Split(UsrKeys, ",")
            sTotal.Send(" AND (")
            For x = 0 To UBound(TempArray)
                If TempArray(x) <> "" Then
                    acTemp = acTemp + 1
                    ' The acTemp counter, rather than x, decides when to add OR, so skipped empty
                    ' entries never produce a leading or doubled OR.
                    If acTemp > 1 Then
                        sTotal.Send(" OR ")
                    End If
                    ' Pipes are stripped from each key so it cannot break the |key| delimiters.
                    ' sPrefix lets a caller qualify the column with a table alias.
                    sTotal.Send(sPrefix & "AccessKeys LIKE '%|" & Replace(TempArray(x), "|", "") & "|%'")
                End If
            Next x
            sTotal.Send(")")
        End If
        strTotal = sTotal.HTMLsource
        Return strTotal
    End Function
    ''' <summary>
    ''' Emits the two client functions used by the downline page. expandATree clears the requested
    ''' column and every deeper one before loading that level into selDivLVL{n} from sPageName.
    ''' highlightRow restores alternating classes on row ids 0 to 20 for one offset, then highlights
    ''' the chosen row pair.
    ''' </summary>
    Public Function PUB_Affiliate_Javascript(ByVal sPageName As String) As String
        Dim strTotal As String
        '/*Template Setup*/
        Dim sTotal As New StringBlock
        '/*End Template Setup*/
        sTotal.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sTotal.Send("function expandATree(nextOffset,strReferral)")
        sTotal.Send("{")
        ' Clearing the deeper columns keeps a previously opened branch from staying visible after
        ' a new member is expanded at a higher level.
        sTotal.Send("if(nextOffset == '2'){document.getElementById('selDivLVL2').innerHTML='';document.getElementById('selDivLVL3').innerHTML='';document.getElementById('selDivLVL4').innerHTML='';document.getElementById('selDivLVL5').innerHTML='';}")
        sTotal.Send("if(nextOffset == '3'){document.getElementById('selDivLVL3').innerHTML='';document.getElementById('selDivLVL4').innerHTML='';document.getElementById('selDivLVL5').innerHTML='';}")
        sTotal.Send("if(nextOffset == '4'){document.getElementById('selDivLVL4').innerHTML='';document.getElementById('selDivLVL5').innerHTML='';}")
        sTotal.Send("if(nextOffset == '5'){document.getElementById('selDivLVL5').innerHTML='';}")
        sTotal.Send("ajaxLoadPage('" & sPageName & "?DoAction=AffiliateTreeDD&Offset='+nextOffset+'&AffiliateID='+strReferral,'selDivLVL'+nextOffset);")
        sTotal.Send("}")
        sTotal.Send("function highlightRow(objElement,strOffset)")
        sTotal.Send("{")
        sTotal.Send("var i=0;")
        ' Only indexes 0 to 20 are restored: even ones get TableBody2 and odd ones TableBody1. The
        ' try/catch skips ids that do not exist on the page.
        sTotal.Send("for (i=0;i<=20;i++){")
        sTotal.Send("try{")
        sTotal.Send("if(i == 0 || i == 2 || i == 4 || i == 6 || i == 8 || i == 10 || i == 12 || i == 14 || i == 16 || i == 18 || i == 20){")
        sTotal.Send("document.getElementById('RowLVL'+strOffset+i).className='TableBody2';")
        sTotal.Send("document.getElementById('InfoLVL'+strOffset+i).className='TableBody2';")
        sTotal.Send("}else{")
        sTotal.Send("document.getElementById('RowLVL'+strOffset+i).className='TableBody1';")
        sTotal.Send("document.getElementById('InfoLVL'+strOffset+i).className='TableBody1';")
        sTotal.Send("}}catch(e){}")
        sTotal.Send("}")
        ' objElement already includes the level and row suffix, so prefixing it with Row and Info
        ' addresses both rows of the clicked member.
        sTotal.Send("document.getElementById('Row'+objElement).className='TableBodyHighlight';")
        sTotal.Send("document.getElementById('Info'+objElement).className='TableBodyHighlight';")
        sTotal.Send("}")
        sTotal.Send("</script>")
        strTotal = sTotal.HTMLsource
        Return strTotal
    End Function
End Class
