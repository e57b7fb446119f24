' Builds the HTML for the advertising module. The public side lists active ad plans, shows an
' order form and saves the ordered ad. The admin side manages plans, which are ShopProducts rows
' under module 2, and the ads themselves, which are Advertisements rows. Each method appends
' markup to its own StringBlock and returns its HTMLsource; SQL goes through the shared control
' object and markup helpers through the shared component object. A plan keeps its targeting in
' ShortDesc as tagged text that ADM_Ads_Pricing_Save writes and ParseXML reads back. The public
' flow runs USR_Advertising_Main, then USR_Advertising_Order loaded into its ajaxBody block, then
' USR_Advertising_Order_Save, which inserts the ad with Status 0 and sends the browser to the
' cart.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext

''' <summary>
''' Holds no per-request state of its own beyond the two helper objects and the module number, so
''' every public method can be called on its own; each one reads its inputs from the request through
''' component.Request.
''' </summary>
Public Class clsAdvertising
    ''' <summary>
    ''' Runs every query in this class. Mode 1 is used where a DataSet is read back, and mode 0 for
    ''' INSERT and DELETE statements whose result is ignored.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Supplies request access, HTML builders, ParseXML, FixWord and date formatting to all methods
    ''' here.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Scopes plans, uploads, filters and cart entries to the advertising module. The zone query in
    ''' ADM_Ads_Modify uses the literal '2', so both must change together.
    ''' </summary>
    Const GetModuleID As Long = 2

#Region "Public Functions (Space Advertising)"
    ''' <summary>
    ''' Lists every active plan as a box with name, price, description, an Order Now button and the
    ''' plan's limits and targets. The plan's ShortDesc is parsed tag by tag, and each ID list in it
    ''' is turned into readable names with one lookup query per ID. When no active plan exists, the
    ''' result is an empty string, because all markup, scripts included, is written inside the
    ''' row-count check.
    ''' </summary>
    Public Function USR_Advertising_Main() As String
        Dim sSQL As String
        Dim StrZone() As String
        Dim StrPage() As String
        Dim StrCategory() As String
        Dim StrPortal() As String
        Dim ctr As Integer
        Dim rstAddata As DataSet
        Dim rstCatData As DataSet
        Dim rstModData As DataSet
        Dim rstPageData As DataSet
        Dim ctr1 As Integer
        Dim ctr2 As Integer
        Dim ctr4 As Integer
        Dim ctr5 As Integer
        Dim dbConf As String
        Dim dbColor As String
        Dim dbType As String
        Dim dbZone As String
        Dim dbPage As String
        Dim dbCat As String
        Dim dbPortal As String
        ' Collects the page in order; the closing tags sent at the end of each branch must stay
        ' paired with the opening ones sent earlier in that branch.
        Dim BodyBlock As New StringBlock

        ctr = 0
        dbConf = ""
        rstAddata = New DataSet

        dbColor = ""
        dbType = ""
        dbZone = ""
        dbPage = ""
        dbCat = ""
        dbPortal = ""
        StrPage = Nothing
        StrZone = Nothing
        StrCategory = Nothing
        StrPortal = Nothing

        '// Load lookup tables
        sSQL = "SELECT * FROM ShopProducts WHERE ModuleID='" & GetModuleID & "' AND Active='1' ORDER BY ProductName"
        ' Only plans with Active='1' are shown here, while ADM_Ads_Pricing_Manage lists inactive
        ' ones as well.
        rstAddata = control.ExecuteSQL(1, sSQL)
        If rstAddata.Tables(0).Rows.Count > 0 Then

            '// Javascript functions
            BodyBlock.Send(component.Verify_Form("frmOrderAd", "WebsiteURL", "Website URL", "String", "START", "", "", "VerifyOrder", False, "1", False, True))
            ' The START and END markers sit on the first and last call of the VerifyOrder group,
            ' so further checks go between them. The order form has no script of its own; its
            ' Process Order button calls the VerifyOrder written here, which still exists after
            ' that form is loaded into this page.
            BodyBlock.Send(component.Verify_Form("frmOrderAd", "FileName", "Upload Ad Image", "String", "END", "", "", "VerifyOrder", False, "1", False, True))
            BodyBlock.Send(component.GetCategoryJavascript)
            ' The Order Now buttons load the order form into this div, replacing the whole plan
            ' list; the matching close is sent after the loop.
            BodyBlock.Send("<div id=""ajaxBody"">")

            For Each row As DataRow In rstAddata.Tables(0).Rows
                ctr = ctr + 1
                ' Null columns go through openNull, so a plan with missing fields still draws a
                ' box, with empty text in those spans.
                BodyBlock.Send("<div class=""AdBox""><span class=""AdPlanName"">" & component.openNull(row("ProductName"), False) & "</span><br/>")
                BodyBlock.Send("<span class=""AdPrice"">" & _
                    component.Pricing_Long_Price(Val(component.openNull(row("UnitPrice"), False)), _
                    Val(component.openNull(row("RecurringPrice"), False)), _
                    component.openNull(row("RecurringCycle"), False)) & "</span><br/>")
                BodyBlock.Send("<span class=""AdDescription"">" & component.openNull(row("Description"), False) & "</span><br/>")
                ' Passes ProductID as PlanID, which the order form sends back as a hidden field
                ' and USR_Advertising_Order_Save uses to look the plan up again.
                BodyBlock.Send("<span class=""AdCartBut"">" & _
                    component.InsButton("Order Now", "javascript:ajaxLoadPage('advertising_ajax.aspx?PlanID=" & _
                    component.openNull(row("ProductID"), False) & "','ajaxBody');return false;", _
                    "", "", "", "", "") & "</span><br/>")

                '// Options
                BodyBlock.Send("<div class=""AdTotals"">")
                ' ShortDesc holds the tagged settings built by ADM_Ads_Pricing_Save. When it is
                ' empty, the box gets only the empty AdTotals div, with no limits or targets.
                dbConf = component.openNull(row("ShortDesc"), False)

                '// Targets
                If dbConf <> "" Then
                    ' dbColor receives the MAXCLICKS value and dbType the MAXEXPOSURES value; each
                    ' is printed only when Val reads it as above zero.
                    dbColor = component.ParseXML("MAXCLICKS", dbConf)
                    dbType = component.ParseXML("MAXEXPOSURES", dbConf)
                    dbZone = component.ParseXML("ZONE", dbConf)
                    dbPage = component.ParseXML("TARGETPAGE", dbConf)
                    dbCat = component.ParseXML("TARGETCAT", dbConf)
                    dbPortal = component.ParseXML("TARGETPORTAL", dbConf)

                    ' A blank or non-numeric limit gives Val 0 and prints nothing, the same "no
                    ' limit" rule PUB_Advertising_Status applies.
                    If Val(dbColor) > 0 Then
                        BodyBlock.Send("Maximum Clicks: " & dbColor & "<br/>")
                    End If

                    If Val(dbType) > 0 Then
                        BodyBlock.Send("Maximum Exposures: " & dbType & "<br/>")
                    End If

                    'check for zone based ads
                    If dbZone <> "" Then
                        '// Display target zones
                        If InStr(dbZone, "|-1|", CompareMethod.Text) = 0 Then
                            ' A zone list that contains "|-1|" anywhere is not listed at all.
                            ' Otherwise each ID gets its own row in the right-hand cell of this
                            ' table.
                            BodyBlock.Send("<table border=""0"" cellpadding=""0"" cellspacing=""0"">")
                            BodyBlock.Send("<tr>")
                            BodyBlock.Send("<td align=""right"" valign=""top"">")
                            BodyBlock.Send(component.LangText("Target Zones:", True))
                            BodyBlock.Send("</td><td valign=""top"" style=""padding-left:5px"">")

                            '//get list of Zones
                            rstModData = New DataSet
                            ' Stored lists look like "|3|,|7|". Removing the pipes gives "3,7",
                            ' and Split gives {"3","7"}, so the loop runs for indexes 0 and 1.
                            StrZone = Split(Replace(dbZone, "|", ""), ",")
                            For ctr2 = 0 To UBound(StrZone)
                                ' One query per ID. An ID with no TargetZones row adds nothing, so
                                ' stale IDs simply drop out of the display.
                                rstModData = control.ExecuteSQL(1, "SELECT ZoneName FROM TargetZones WHERE ZoneID='" & component.FixWord(StrZone(ctr2)) & "'")
                                If rstModData.Tables(0).Rows.Count > 0 Then
                                    BodyBlock.Send(component.openNull(rstModData.Tables(0).Rows(0)("ZoneName"), False) & "<br/>")
                                End If
                                rstModData.Dispose()
                            Next
                            BodyBlock.Send("</td></tr></table>")
                        End If
                    End If

                    'check for page based ads
                    If dbPage <> "" Then
                        '// Display target pages
                        If InStr(dbPage, "|-1|", CompareMethod.Text) = 0 And InStr(dbPage, "|-2|", CompareMethod.Text) = 0 Then
                            ' The page list is skipped when it holds "|-1|" or "|-2|".
                            ' ADM_Ads_Pricing_Save stores "|-2|" in place of the whole list when
                            ' the buyer is to choose a page, so there are no fixed pages to name.
                            BodyBlock.Send("<table border=""0"" cellpadding=""0"" cellspacing=""0"">")
                            BodyBlock.Send("<tr>")
                            BodyBlock.Send("<td align=""right"" valign=""top"">")
                            BodyBlock.Send(component.LangText("Target Pages:", True))
                            BodyBlock.Send("</td><td valign=""top"" style=""padding-left:5px"">")

                            '//get list of pages
                            rstModData = New DataSet
                            rstPageData = New DataSet
                            rstCatData = New DataSet

                            ' Same pipe-and-comma format as the zone list, for example "|12|,|40|"
                            ' becomes {"12","40"}.
                            StrPage = Split(Replace(dbPage, "|", ""), ",")
                            For ctr1 = 0 To UBound(StrPage)

                                ' An ID is resolved in three steps: first as a ModuleID above 0,
                                ' then as a PageID on a row with a user page name, then as a row
                                ' ID. This follows the order form, which stores ModuleID, PageID
                                ' or ID as an option value depending on the row. An ID matched by
                                ' none of the three prints nothing.
                                rstModData = control.ExecuteSQL(1, "SELECT LinkText FROM ModulesNPages WHERE ModuleID > 0 AND ModuleID='" & component.FixWord(StrPage(ctr1)) & "'")
                                If rstModData.Tables(0).Rows.Count = 0 Then
                                    rstPageData = control.ExecuteSQL(1, "SELECT LinkText FROM ModulesNPages WHERE UserPageName <> '' AND PageID='" & component.FixWord(StrPage(ctr1)) & "'")
                                    If rstPageData.Tables(0).Rows.Count = 0 Then
                                        rstCatData = control.ExecuteSQL(1, "SELECT LinkText FROM ModulesNPages WHERE UserPageName <> '' AND ID='" & component.FixWord(StrPage(ctr1)) & "'")
                                        If rstCatData.Tables(0).Rows.Count > 0 Then
                                            BodyBlock.Send(component.openNull(rstCatData.Tables(0).Rows(0)("LinkText"), False) & "<br/>")
                                        End If
                                        rstCatData.Dispose()
                                    Else
                                        BodyBlock.Send(component.openNull(rstPageData.Tables(0).Rows(0)("LinkText"), False) & "<br/>")
                                    End If
                                    rstPageData.Dispose()
                                Else
                                    BodyBlock.Send(component.openNull(rstModData.Tables(0).Rows(0)("LinkText"), False) & "<br/>")
                                End If

                                rstModData.Dispose()

                            Next
                            BodyBlock.Send("</td></tr></table>")
                        End If
                    End If

                    'check for category based ads
                    If dbCat <> "" Then
                        ' Categories use the same skip rule as pages: "|-1|" or "|-2|" anywhere
                        ' suppresses the list.
                        If InStr(dbCat, "|-1|", CompareMethod.Text) = 0 And InStr(dbCat, "|-2|", CompareMethod.Text) = 0 Then
                            BodyBlock.Send("<table border=""0"" cellpadding=""0"" cellspacing=""0"">")
                            BodyBlock.Send("<tr>")
                            BodyBlock.Send("<td align=""right"" valign=""top"">")
                            BodyBlock.Send(component.LangText("Target Categories:", True))
                            BodyBlock.Send("</td><td valign=""top"" style=""padding-left:5px"">")

                            '//get list of categories
                            rstModData = New DataSet
                            ' Each piece is looked up by CatID; unmatched IDs are skipped
                            ' silently.
                            StrCategory = Split(Replace(dbCat, "|", ""), ",")
                            For ctr4 = 0 To UBound(StrCategory)
                                rstModData = control.ExecuteSQL(1, "SELECT CategoryName FROM Categories WHERE CatID='" & component.FixWord(StrCategory(ctr4)) & "'")
                                If rstModData.Tables(0).Rows.Count > 0 Then
                                    BodyBlock.Send(component.openNull(rstModData.Tables(0).Rows(0)("CategoryName"), False) & "<br/>")
                                End If
                                rstModData.Dispose()
                            Next
                            BodyBlock.Send("</td></tr></table>")
                        End If
                    End If

                    'check for portal based ads
                    If dbPortal <> "" And component.Setup(60, "PortalsEnable") = "Enable" Then
                        ' Reached only when portals are enabled in setup 60 and the list is not
                        ' blank. Like zones, a list with "|-1|" is not shown.
                        If InStr(dbPortal, "|-1|", CompareMethod.Text) = 0 Then
                            BodyBlock.Send("<table border=""0"" cellpadding=""0"" cellspacing=""0"">")
                            BodyBlock.Send("<tr>")
                            BodyBlock.Send("<td align=""right"" valign=""top"">")
                            BodyBlock.Send(component.LangText("Target Portals:", True))
                            BodyBlock.Send("</td><td valign=""top"" style=""padding-left:5px"">")

                            '//get list of portals
                            rstModData = New DataSet
                            ' For example "|0|,|4|" becomes {"0","4"}: the first prints the Master
                            ' Portal label and the second is looked up in Portals.
                            StrPortal = Split(Replace(dbPortal, "|", ""), ",")
                            For ctr5 = 0 To UBound(StrPortal)
                                ' Val maps 0, blank or non-numeric pieces to 0, so all of these
                                ' print the Master Portal label and run no query.
                                If Val(StrPortal(ctr5)) = 0 Then
                                    BodyBlock.Send(component.LangText("Master Portal", True) & "<br/>")
                                Else
                                    ' The ID goes into the SQL as Val's numeric result, not as the
                                    ' raw piece.
                                    rstModData = control.ExecuteSQL(1, "SELECT PortalTitle FROM Portals WHERE PortalID='" & Val(StrPortal(ctr5)) & "'")
                                    If rstModData.Tables(0).Rows.Count > 0 Then
                                        BodyBlock.Send(component.openNull(rstModData.Tables(0).Rows(0)("PortalTitle"), False) & "<br/>")
                                    End If
                                    rstModData.Dispose()
                                End If
                            Next

                            BodyBlock.Send("</td></tr></table>")
                        End If
                    End If
                End If

                ' Closes the AdTotals div opened before the targets.
                BodyBlock.Send("</div>")
                ' Closes the AdBox div opened with the plan name. The two breaks space the boxes
                ' apart.
                BodyBlock.Send("</div><br/><br/>")
            Next
            ' Closes ajaxBody after the last plan box.
            BodyBlock.Send("</div>")
        End If

        ' The plan DataSet is disposed after the loop, since every row is read from it inside the
        ' loop.
        rstAddata.Dispose()

        '// Return source
        USR_Advertising_Main = BodyBlock.HTMLsource

    End Function

    ''' <summary>
    ''' Draws the order form for the plan named by the PlanID request value. The URL and image
    ''' inputs are always drawn. Zone, page and category choices come from that plan's ShortDesc,
    ''' and they are shown only when the plan is found as active in module 2. The form posts to the
    ''' ProcessOrder action, which USR_Advertising_Order_Save answers.
    ''' </summary>
    Public Function USR_Advertising_Order()
        Dim rstAddata As DataSet
        Dim rstCatlist As DataSet
        Dim BodyBlock As New StringBlock
        Dim dbZone As String = ""
        Dim StrZone() As String = Nothing
        Dim dbConf As String = ""
        Dim iPlanID As Long = 0
        Dim ctr As Integer

        ' DoAction=ProcessOrder on advertising_ajax.aspx is the post target for this form.
        BodyBlock.Send(component.startFieldset("advertising_ajax.aspx?DoAction=ProcessOrder", "Order Advertisement Space", "OrderAd", True, True, "ajaxpublicframe", True, ""))
        ' The upload directory, page name, module number and file type travel as hidden fields
        ' with the upload. Upload_SaveToDB in the save step later files the upload under module 2
        ' and the new AdID.
        BodyBlock.Send(component.insHidden("UploadDirectory", component.GetDirValue("ImageDir", False), ""))
        BodyBlock.Send(component.insHidden("PageName", "advertising_ajax.aspx", ""))
        BodyBlock.Send(component.insHidden("ModuleID", GetModuleID, ""))
        BodyBlock.Send(component.insHidden("FileType", "Image", ""))
        ' Sends PlanID back unchanged so the save step can reread the same plan row.
        BodyBlock.Send(component.insHidden("PlanID", component.Request("PlanID", True), ""))

        '// Choose Image
        BodyBlock.Send(component.makeLabel("Your Website URL", True, True, False, False, "", "", ""))
        ' WebsiteURL and FileName are the two fields checked by the VerifyOrder script written on
        ' the listing page.
        BodyBlock.Send(component.insTextbox("WebsiteURL", "200", "255", "", "Textbox", "", "", "", "", "") & "<br/>")
        BodyBlock.Send(component.makeLabel("Upload Ad Image", True, True, False, False, "", "", ""))
        BodyBlock.Send(component.insFileUpload("200", "FileName") & "<br/><br/>")

        '// Choose Zone
        rstAddata = New DataSet
        rstCatlist = New DataSet
        ' Requires Active='1' and module 2 as well as the ProductID. An unknown or inactive plan
        ' leaves the form with only the URL and image fields.
        rstAddata = control.ExecuteSQL(1, "SELECT ShortDesc FROM ShopProducts WHERE ModuleID='" & GetModuleID & "' AND Active='1' AND ProductID='" & component.FixWord(component.Request("PlanID", True)) & "'")
        If rstAddata.Tables(0).Rows.Count > 0 Then
            dbConf = component.openNull(rstAddata.Tables(0).Rows(0)("ShortDesc"), False)
            dbZone = component.ParseXML("ZONE", dbConf)

            ' Pipes are removed before splitting, so "|2|,|5|" becomes {"2","5"}.
            StrZone = Split(Replace(dbZone, "|", ""), ",")
            ' The zone select is drawn whenever the plan lists a zone. With none, no ZoneID is
            ' posted and the saved AdType is empty.
            If dbZone <> "" Then

                BodyBlock.Send(component.makeLabel("Target Zone", True, True, False, False, "", "", ""))
                BodyBlock.Send("<select name=""ZoneID"" class=""Dropdown"" style=""width:200px"">")
                For ctr = 0 To UBound(StrZone)
                    ' Each option's value is the zone name, not the ZoneID, so the AdType column
                    ' ends up holding names. ADM_Ads_Manage and ADM_Ads_Modify compare and show
                    ' names too.
                    rstCatlist = control.ExecuteSQL(1, "SELECT ZoneID,ZoneName FROM TargetZones WHERE ZoneID='" & component.FixWord(StrZone(ctr)) & "'")
                    If rstCatlist.Tables(0).Rows.Count > 0 Then
                        BodyBlock.Send("<option value=""" & component.openNull(rstCatlist.Tables(0).Rows(0)("ZoneName"), False) & """>" & _
                            component.openNull(rstCatlist.Tables(0).Rows(0)("ZoneName"), False) & "</option>")
                    End If
                    rstCatlist.Dispose()
                Next
                BodyBlock.Send("</select><br/>")

            End If

            '//user target page
            If InStr(component.ParseXML("TARGETPAGE", dbConf), "|-2|", CompareMethod.Text) > 0 Then
                ' The page select appears only when the plan's TARGETPAGE holds "|-2|", the marker
                ' ADM_Ads_Pricing_Save writes when UserPage is ticked. The save step accepts a
                ' posted PageID only under the same condition.
                BodyBlock.Send(component.makeLabel("Target Page", False, True, False, False, "", "", ""))
                BodyBlock.Send("<select name=""PageID"" class=""Dropdown"" style=""width:200px"">")
                ' Lists rows that have a user page name, plus rows for modules 62, 39 and 3, but
                ' never PageID 201. Rows are ordered by LinkText.
                rstCatlist = control.ExecuteSQL(1, "SELECT LinkText,ID,ModuleID,PageID FROM ModulesNPages WHERE (UserPageName <> '' OR ModuleID='62' OR ModuleID='39' OR ModuleID='3') AND PageID <> '201' ORDER BY LinkText")
                For Each row As DataRow In rstCatlist.Tables(0).Rows
                    ' A row with a ModuleID above 0 posts that ModuleID. This is the first form
                    ' the listing page tries when it resolves a stored page ID.
                    If Val(component.openNull(row("ModuleID"), False)) > 0 Then
                        BodyBlock.Send("<option value=""" & component.openNull(row("ModuleID"), False) & """>" & _
                            component.openNull(row("LinkText"), False) & "</option>")
                    Else
                        ' Without a module, a PageID from 1 to 199 is posted. Otherwise the row ID
                        ' is posted. For example, PageID 150 posts 150, while PageID 0 or 250
                        ' falls back to ID.
                        If Val(component.openNull(row("PageID"), False)) > 0 And Val(component.openNull(row("PageID"), False)) < 200 Then
                            BodyBlock.Send("<option value=""" & component.openNull(row("PageID"), False) & """>" & _
                                component.openNull(row("LinkText"), False) & "</option>")
                        Else
                            BodyBlock.Send("<option value=""" & component.openNull(row("ID"), False) & """>" & _
                                component.openNull(row("LinkText"), False) & "</option>")
                        End If
                    End If
                Next
                rstCatlist.Dispose()
                BodyBlock.Send("</select>")
            End If

            '//user target category
            If InStr(component.ParseXML("TARGETCAT", dbConf), "|-2|", CompareMethod.Text) > 0 Then
                ' Shown only for plans whose TARGETCAT holds "|-2|". The save step reads the
                ' chosen value from the CatID field.
                BodyBlock.Send(component.makeLabel("Target Categories", False, True, False, False, "", "", ""))
                BodyBlock.Send(component.GetCategoryList(""))
            End If
        End If
        ' Disposed after every use of the plan row, including the ParseXML calls on dbConf.
        rstAddata.Dispose()


        ' Calls VerifyOrder from the listing page's script instead of submitting directly.
        BodyBlock.Send(component.FieldsetButtons("javascript:VerifyOrder()", False, "Process Order"))
        BodyBlock.Send(component.endFieldset)
        USR_Advertising_Order = BodyBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Stores an ordered ad for the posted PlanID and then sends the buyer's browser to the cart.
    ''' The ad row is inserted only when the plan is found as active in module 2 and its ShortDesc
    ''' is not empty. Limits and targets are copied from the plan, except that the page and category
    ''' come from the form when the plan allows the buyer to choose them. The row runs for one month
    ''' from today and starts with Status 0 and zero counters.
    ''' </summary>
    Public Function USR_Advertising_Order_Save()
        ' The start date is today and the end date one month on. DateAdd keeps the day of the
        ' month where it can and falls back to the last day of a shorter month.
        Dim dCreateDate As Date = Today.Date
        Dim dExpireDate As DateTime = DateAdd(DateInterval.Month, 1, Today.Date)
        Dim sAdID As String
        Dim sAdSite As String
        Dim sAdSiteURL As String
        Dim sMaxClicks As String
        Dim sMaxExposures As String
        Dim sTargetPage As String
        Dim sTargetCat As String
        Dim sTargetPortal As String
        Dim sZone As String
        Dim sAdType As String
        Dim sDetails As String
        Dim rstAdInfo As DataSet
        Dim BodyBlock As New StringBlock

        sAdID = ""
        sAdSiteURL = ""
        sAdSite = ""
        sDetails = ""
        sMaxClicks = ""
        sMaxExposures = ""
        sZone = ""
        sTargetPage = ""
        sTargetCat = ""
        sTargetPortal = ""
        sAdType = ""
        rstAdInfo = New DataSet

        '// Lookup Ad Plan
        rstAdInfo = control.ExecuteSQL(1, "SELECT ShortDesc FROM ShopProducts WHERE ModuleID='" & GetModuleID & "' AND Active='1' AND ProductID='" & component.FixWord(component.Request("PlanID", True)) & "'")
        ' If no plan row matches, nothing is inserted and sAdID stays empty, but the redirect
        ' below still runs.
        If rstAdInfo.Tables(0).Rows.Count > 0 Then
            sDetails = component.openNull(rstAdInfo.Tables(0).Rows(0)("ShortDesc"), False)
            ' Every value written to the ad comes out of these tags, so a plan with empty settings
            ' produces no ad row.
            If sDetails <> "" Then
                sMaxClicks = component.ParseXML("MAXCLICKS", sDetails)
                sMaxExposures = component.ParseXML("MAXEXPOSURES", sDetails)
                sZone = component.ParseXML("ZONE", sDetails)

                ' A posted PageID wins only when the plan's TARGETPAGE holds "|-2|". The chosen
                ' value is wrapped as "|id|" to match the stored list format; otherwise the plan's
                ' own list is copied.
                If component.Request("PageID", True) <> "" And InStr(component.ParseXML("TARGETPAGE", sDetails), "|-2|", CompareMethod.Text) > 0 Then
                    sTargetPage = "|" & component.Request("PageID", True) & "|"
                Else : sTargetPage = component.ParseXML("TARGETPAGE", sDetails)
                End If

                ' The same rule applies to categories: CatID is used, wrapped in pipes, only for
                ' plans marked "|-2|".
                If component.Request("CatID", True) <> "" And InStr(component.ParseXML("TARGETCAT", sDetails), "|-2|", CompareMethod.Text) > 0 Then
                    sTargetCat = "|" & component.Request("CatID", True) & "|"
                Else : sTargetCat = component.ParseXML("TARGETCAT", sDetails)
                End If

                ' Portals are never chosen by the buyer; the plan's list is always copied.
                sTargetPortal = component.ParseXML("TARGETPORTAL", sDetails)

                ' The new key is shared by the upload record, the Advertisements row and the cart
                ' entry, so it is created before any of them.
                sAdID = GetIdentity()

                If LCase(Left(component.Request("WebsiteURL", True), 7)) <> "http://" And LCase(Left(component.Request("WebsiteURL", True), 8)) <> "https://" Then
                    sAdSite = "http://" & component.Request("WebsiteURL", True)
                Else
                    sAdSite = component.Request("WebsiteURL", True)
                End If

                sAdSiteURL = Replace(Replace(Replace(sAdSite, "https://", "", 1, -1, CompareMethod.Text), "http://", "", 1, -1, CompareMethod.Text), "www.", "")
                ' sAdType carries the zone name chosen on the order form. The INSERT writes it into
                ' the AdType column, while UseHTML is written as 0.
                sAdType = component.Request("ZoneID", True)

                ' Stores the uploaded image under module 2 and this AdID. ADM_Ads_Modify finds it
                ' again by matching Uploads.UniqueID to AdID, and the INSERT below writes the
                ' Advertisements row.
                component.Upload_SaveToDB(GetModuleID, sAdID)

                '// Add ad space to database
                control.ExecuteSQL(0, "INSERT INTO Advertisements (AdID,SiteURL,MaxClicks,MaxExposures,TotalClicks,TotalExposures,HTMLCode,AdType,CatIDs,PortalIDs,StartDate,EndDate,Description,UseHTML,PageIDs,UserID,Status,DatePosted) VALUES('" & component.FixWord(sAdID) & "','" & component.FixWord(sAdSite) & "','" & component.FixWord(sMaxClicks) & "','" & component.FixWord(sMaxExposures) & "','0','0','','" & component.FixWord(sAdType) & "','" & component.FixWord(sTargetCat) & "','" & component.FixWord(sTargetPortal) & "','" & component.FixWord(component.Format_Date(dCreateDate, 1, 0)) & "','" & component.FixWord(component.Format_Date(dExpireDate, 1, 0)) & "','" & component.FixWord(sAdSiteURL) & "','0','" & component.FixWord(sTargetPage) & "','" & component.FixWord(component.Session_User_ID) & "','0','" & component.Format_Date(Date.Now, 2, 0) & "')")
            End If
        End If

        ' Disposed on both paths, whether or not a plan row was found.
        rstAdInfo.Dispose()

        ' The response is only a script: it changes the parent document's location, which takes
        ' the buyer out of the frame the form posted into.
        BodyBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
        ' Add_Cart receives the plan, module and new AdID, so the cart line can be tied back to
        ' this ad row. When no ad was inserted, the AdID passed is empty.
        BodyBlock.Send("parent.document.location.href='" & component.Add_Cart(component.Request("PlanID", True), GetModuleID, sAdID) & "';")
        BodyBlock.Send("</script>")
        USR_Advertising_Order_Save = BodyBlock.HTMLsource

    End Function

#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Returns a two-letter code for one ad: ME (max exposures), MC (max clicks), SD (start date
    ''' not yet reached), ED (end date passed) or AA (active). ADM_Ads_Manage maps these codes to
    ''' icons.
    ''' </summary>
    Public Function PUB_Advertising_Status(ByVal iTotalExposures As Long, ByVal iMaxExposures As Long, ByVal iTotalClicks As Long, ByVal iMaxClicks As Long, ByVal dStartDate As Date, ByVal dEndDate As Date) As String
        '// Return advertisement status

        If iMaxExposures > 0 And iTotalExposures >= iMaxExposures Then
            ' The checks run in this order and the first hit wins: exposures, clicks, start date,
            ' end date. A maximum of 0 or blank (Val gives 0) means no limit.
            PUB_Advertising_Status = "ME"

        ElseIf iMaxClicks > 0 And iTotalClicks >= iMaxClicks Then
            PUB_Advertising_Status = "MC"

        ElseIf DateDiff(DateInterval.Day, Today.Date, component.Format_Date(dStartDate, 1, 1)) > 0 Then
            ' DateDiff counts days from today to the start date. A start date tomorrow gives 1, so
            ' the result is SD; a start date of today gives 0 and falls through.
            PUB_Advertising_Status = "SD"

        ElseIf DateDiff(DateInterval.Day, component.Format_Date(dEndDate, 1, 1), Today.Date) > 0 Then
            ' Here the count runs from the end date to today. An end date of yesterday gives 1, so
            ' the result is ED; an end date of today still counts as running.
            PUB_Advertising_Status = "ED"

        Else
            ' Reached when no limit is hit and today lies between the start and end dates, both
            ' days included.
            PUB_Advertising_Status = "AA"
        End If

    End Function

#End Region

#Region "Administrator Functions"

#Region "Space Advertising"
#Region "Pricing"
    ''' <summary>
    ''' Lists every plan in module 2, active or not, as one row with a checkbox, the name and the
    ''' price. The name and price cells link to ModifyPrice for that ProductID. The checkboxes feed
    ''' the DeletePrice task, which ADM_Ads_Pricing_Delete carries out.
    ''' </summary>
    Public Function ADM_Ads_Pricing_Manage() As String
        Dim arrTasks, arrValue As ArrayList
        Dim rstAddata As DataSet
        Dim BodyBlock As New StringBlock
        Dim ctr As Integer
        Dim sLink As String

        ctr = 0
        sLink = ""
        arrTasks = New ArrayList
        arrValue = New ArrayList
        rstAddata = New DataSet

        '// Lookup Plans
        rstAddata = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ModuleID='" & GetModuleID & "' ORDER BY ProductName")
        ' With no plans, only the message is returned; no form, filter table or delete task is
        ' drawn.
        If rstAddata.Tables(0).Rows.Count = 0 Then
            BodyBlock.Send("<p class=""errorMsg"">" & component.LangText("No advertising pricing plans have been added.", True) & "</p>")
        Else

            ' The form posts back to the admin page, carrying the current PortalID in the query
            ' string.
            BodyBlock.Send(component.startForm("/cwadmin/admadvertising.aspx?PortalID=" & component.intPortalID, "frmPricing", "post", False, "", ""))

            '// Build tasks and values
            arrTasks.Add("Delete pricing")
            ' Tasks and values are parallel lists: the label at index 0 is submitted as DoAction
            ' value DeletePrice.
            arrValue.Add("DeletePrice")

            '// Filters
            BodyBlock.Send(component.drawFilterTable(arrTasks, arrValue, "frmPricing", False, "DoAction"))

            BodyBlock.Send(component.startTable(GetModuleID))

            BodyBlock.Send(component.drawTitleBar("Manage Pricing", "3", "", True, "", True))

            BodyBlock.Send(component.startRow(0, "", ""))
            ' The header checkbox's onclick passes its checked state to boxcheck for the whole
            ' form.
            BodyBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", Chr(32) & "onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            BodyBlock.Send(component.drawColumn(2, 0, "Plan", True, "", 0, "", "", "", "", True, "", "", ""))
            BodyBlock.Send(component.drawColumn(3, 0, "Pricing", True, "", 0, "", "", "", "", True, "", "", ""))

            BodyBlock.Send(component.endRow)

            For Each row As DataRow In rstAddata.Tables(0).Rows
                ctr = ctr + 1
                ' Each row's edit link carries the ProductID as PriceID, which
                ' ADM_Ads_Pricing_Modify uses to load the plan.
                sLink = "/cwadmin/admadvertising.aspx?DoAction=ModifyPrice&PriceID=" & component.openNull(row("ProductID"), False) & "&PortalID=" & component.intPortalID
                BodyBlock.Send(component.startRow(ctr, "", ""))
                ' All row checkboxes share the name PriceID, so several ticked rows reach the
                ' delete routine as one comma-separated PriceID value.
                BodyBlock.Send(component.drawColumn(1, ctr, component.insCheckbox("PriceID", component.openNull(row("ProductID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                BodyBlock.Send(component.drawColumn(2, ctr, component.openNull(row("ProductName"), False), False, "", 0, sLink, "", "", "", True, "", "", ""))
                BodyBlock.Send(component.drawColumn(3, ctr, component.Pricing_Long_Price(Val(component.openNull(row("UnitPrice"), False)), Val(component.openNull(row("RecurringPrice"), False)), component.openNull(row("RecurringCycle"), False)), False, "", 0, sLink, "", "", "", True, "", "", ""))
                BodyBlock.Send(component.endRow)
            Next
            BodyBlock.Send(component.endTable)
            BodyBlock.Send(component.endForm)
        End If

        rstAddata.Dispose()
        ADM_Ads_Pricing_Manage = BodyBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Saves a plan from the ADM_Ads_Pricing_Modify form. The targeting fields are packed into one
    ''' tagged string for ShortDesc, and the columns and values go to UpdateRecord with PriceID as
    ''' the key of the row to update.
    ''' </summary>
    Public Sub ADM_Ads_Pricing_Save()
        Dim sdetails As String
        Dim UID As String
        Dim strSQL2 As String
        Dim strSQL1 As String = ""

        strSQL2 = ""
        UID = ""
        sdetails = ""
        ' A fresh UID is made on every save, whether the plan is new or existing.
        UID = GetIdentity()
        ' Tag names must match those that ParseXML reads in the listing, order, save and modify
        ' methods. ZONE takes the gathered zone IDs as posted.
        sdetails = sdetails & "<ZONE>" & component.Request("SelZonesIDs", True) & "</ZONE>"
        ' A ticked UserPage (value 1) replaces the whole page list with "|-2|", so any pages
        ' picked as well are not stored.
        sdetails = sdetails & "<TARGETPAGE>" & IIf(Val(component.Request("UserPage", True)) = 1, "|-2|", component.Request("SelPageIDs", True)) & "</TARGETPAGE>"
        ' Same rule for categories: UserCat 1 stores "|-2|" instead of the posted CatIDs.
        sdetails = sdetails & "<TARGETCAT>" & IIf(Val(component.Request("UserCat", True)) = 1, "|-2|", component.Request("CatIDs", True)) & "</TARGETCAT>"
        sdetails = sdetails & "<MAXCLICKS>" & component.Request("MaxClicks", True) & "</MAXCLICKS>"
        sdetails = sdetails & "<MAXEXPOSURES>" & component.Request("MaxExposures", True) & "</MAXEXPOSURES>"
        sdetails = sdetails & "<TARGETPORTAL>" & component.Request("PortalIDs", True) & "</TARGETPORTAL>"

        ' Lists column names without values of their own in this call. Each one shares its name
        ' with a field on the plan form (Description, RecurringPrice, RecurringCycle) except
        ' DatePosted.
        strSQL1 = "Description,RecurringPrice,RecurringCycle,DatePosted"
        ' Before "|$$|" come 14 column names and after it 14 values, each list separated by "|%|",
        ' and they pair up by position. The UID goes to ModelNumber, the module number to
        ' ModuleID, Active is 1 and ShortDesc gets the tagged string. Adding a column means adding
        ' a value at the same position.
        strSQL2 = "ModelNumber|%|ProductName|%|UnitPrice|%|CatID|%|PortalID|%|SalePrice|%|ModuleID|%|AffiliateUnitPrice|%|AffiliateRecurringPrice|%|ExcludeAffiliate|%|Active|%|UseInventory|%|Inventory|%|ShortDesc|$$|" & UID & "|%|" & component.Request("PlanName", True) & "|%|" & component.Request("PlanPrice", True) & "|%|0|%|0|%|0|%|" & GetModuleID & "|%|0|%|0|%|0|%|1|%|0|%|0|%|" & sdetails

        ' The key column is ProductID with the posted PriceID, which is empty for a new plan. The
        ' last argument again pairs ProductID with the new UID.
        component.UpdateRecord( _
            strSQL1, _
            "ShopProducts", _
            "ProductID", _
            component.Request("PriceID", True), _
            strSQL2, _
            "ProductID|$$|" & UID)
    End Sub

    ''' <summary>
    ''' Draws the add or edit form for one plan. When the PriceID request value matches a plan in
    ''' module 2, its fields, cycle, limits and targets fill the form under the title "Edit Price";
    ''' otherwise the form is empty under "Add Price". The field names match what
    ''' ADM_Ads_Pricing_Save reads, and the UserPage and UserCat checkboxes are ticked when the
    ''' stored lists hold "|-2|".
    ''' </summary>
    Public Function ADM_Ads_Pricing_Modify() As String
        Dim rstAddata As DataSet
        Dim rstPortals As DataSet
        Dim BodyBlock As New StringBlock
        Dim StrTitle As String = ""
        Dim dbProdName As String = ""
        Dim dbProdDesc As String = ""
        Dim dbPrice As String = ""
        Dim dbRecurPrice As String = ""
        Dim dbCycleSel4 As String = ""
        Dim dbCycleSel1 As String = ""
        Dim dbCycleSel2 As String = ""
        Dim dbCycleSel3 As String = ""
        Dim dbConf As String = ""
        Dim dbZone As String = ""
        Dim dbTargetPage As String = ""
        Dim dbTargetCat As String = ""
        Dim dbMaxClicks As String = ""
        Dim dbMaxExposures As String = ""
        Dim dbTargetPortal As String = ""
        Dim dbTogglePage As String = ""
        Dim dbToggleCat As String = ""

        rstAddata = New DataSet

        '// Lookup for user
        rstAddata = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ProductID='" & component.FixWord(component.Request("PriceID", True)) & "' AND ModuleID='" & GetModuleID & "'")
        ' The lookup also requires module 2, so a PriceID from another module shows an empty Add
        ' Price form.
        If rstAddata.Tables(0).Rows.Count > 0 Then
            StrTitle = "Edit Price"
            dbProdName = component.openNull(rstAddata.Tables(0).Rows(0)("ProductName"), False)
            dbProdDesc = component.openNull(rstAddata.Tables(0).Rows(0)("Description"), False)
            dbPrice = component.openNull(rstAddata.Tables(0).Rows(0)("UnitPrice"), False)
            dbRecurPrice = component.openNull(rstAddata.Tables(0).Rows(0)("RecurringPrice"), False)

            '// Lookup Cycle select
            If component.openNull(rstAddata.Tables(0).Rows(0)("RecurringCycle"), False) = "3m" Then
                ' Only one of the four selection strings is set. "3m", "6m" and "1y" select their
                ' options, while any other stored value, including an empty one, selects the 1
                ' Month option.
                dbCycleSel1 = " selected=""selected"""
            ElseIf component.openNull(rstAddata.Tables(0).Rows(0)("RecurringCycle"), False) = "6m" Then
                dbCycleSel2 = " selected=""selected"""
            ElseIf component.openNull(rstAddata.Tables(0).Rows(0)("RecurringCycle"), False) = "1y" Then
                dbCycleSel3 = " selected=""selected"""
            Else : dbCycleSel4 = " selected=""selected"""
            End If

            'get main description
            dbConf = component.openNull(rstAddata.Tables(0).Rows(0)("ShortDesc"), False)
            dbZone = component.ParseXML("ZONE", dbConf)
            dbTargetPage = component.ParseXML("TARGETPAGE", dbConf)
            ' "|-2|" in TARGETPAGE ticks the UserPage box. Saving with the box still ticked writes
            ' "|-2|" back.
            If InStr(dbTargetPage, "|-2|", CompareMethod.Text) > 0 Then
                dbTogglePage = " checked=""checked"""
            End If
            dbTargetCat = component.ParseXML("TARGETCAT", dbConf)
            If InStr(dbTargetCat, "|-2|", CompareMethod.Text) > 0 Then
                dbToggleCat = " checked=""checked"""
            End If
            dbMaxClicks = component.ParseXML("MAXCLICKS", dbConf)
            dbMaxExposures = component.ParseXML("MAXEXPOSURES", dbConf)
            dbTargetPortal = component.ParseXML("TARGETPORTAL", dbConf)
        Else
            ' For a new plan, every value starts blank and no checkbox is ticked.
            StrTitle = "Add Price"
        End If
        rstAddata.Dispose()

        '// Verification
        BodyBlock.Send(component.GetCategoryJavascript)
        ' Starts the checks for the Verify routine that the Save button calls. PlanName opens the
        ' group and RecurringPrice closes it.
        BodyBlock.Send(component.Verify_Form("frmPrice", "PlanName", "Plan Name", "String", "START", "", "", "Verify", False, "1", False, True))
        ' The SelZonesIDs, SelPageIDs and PortalIDs entries take their values from the SelZones,
        ' SelPages and SelPortals lists through GatherIDs. The save step then reads the resulting
        ' ID strings from these fields.
        BodyBlock.Send(component.Verify_Form("frmPrice", "SelZonesIDs", "", "", "", "SelZones", "GatherIDs", "Verify", False, "1", False, True))
        BodyBlock.Send(component.Verify_Form("frmPrice", "SelPageIDs", "", "", "", "SelPages", "GatherIDs", "Verify", False, "1", False, True))
        BodyBlock.Send(component.Verify_Form("frmPrice", "PortalIDs", "", "", "", "SelPortals", "GatherIDs", "Verify", False, "1", False, True))
        BodyBlock.Send(component.Verify_Form("frmPrice", "Description", "Description", "String", "", "", "", "Verify", False, "1", False, True))
        BodyBlock.Send(component.Verify_Form("frmPrice", "PlanPrice", "One-time Price", "Integer", "", "", "", "Verify", False, "1", False, True))
        BodyBlock.Send(component.Verify_Form("frmPrice", "RecurringPrice", "Recurring Price", "Integer", "END", "", "", "Verify", False, "1", False, True))

        '//draw the page control
        BodyBlock.Send(component.startFieldset("/cwadmin/admadvertising.aspx?DoAction=SavePrice&PortalID=" & component.intPortalID, StrTitle, "Price", True, False, "", True, ""))
        ' The hidden PriceID is empty for a new plan. The save step passes it to UpdateRecord as
        ' the key value.
        BodyBlock.Send(component.insHidden("PriceID", component.Request("PriceID", True), ""))

        '// Controls
        BodyBlock.Send(component.makeLabel("Plan Name", True, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextbox("PlanName", "200", "100", dbProdName, "Textbox", "", "", "", "", "") & "<br/>")
        BodyBlock.Send(component.makeLabel("Description", True, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextarea("Description", "200", "60", dbProdDesc, "") & "<br/>")
        BodyBlock.Send(component.makeLabel("One-time Price", True, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextbox("PlanPrice", "80", "8", dbPrice, "Textbox", "", "", "", "", "") & "<br/>")
        BodyBlock.Send(component.makeLabel("Recurring", True, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextbox("RecurringPrice", "80", "8", dbRecurPrice, "Textbox", "", "", "", "", "") & "<br/>")

        BodyBlock.Send(component.makeLabel("Recurring Cycle", True, True, False, False, "", "", ""))
        BodyBlock.Send("<select name=""RecurringCycle"" class=""Dropdown"">")
        ' The option values "1m", "3m", "6m" and "1y" are the cycle codes this form checks when it
        ' marks the selected option.
        BodyBlock.Send("<option value=""1m""" & dbCycleSel4 & ">1 Month</option>")
        BodyBlock.Send("<option value=""3m""" & dbCycleSel1 & ">3 Months</option>")
        BodyBlock.Send("<option value=""6m""" & dbCycleSel2 & ">6 Months</option>")
        BodyBlock.Send("<option value=""1y""" & dbCycleSel3 & ">1 Year</option>")
        BodyBlock.Send("</select><br/>")

        BodyBlock.Send(component.makeLabel("Maximum Clicks", True, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextbox("MaxClicks", "100", "15", dbMaxClicks, "Textbox", "", "", "", "", "") & "<br/>")
        BodyBlock.Send(component.makeLabel("Maximum Exposures", True, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextbox("MaxExposures", "100", "15", dbMaxExposures, "Textbox", "", "", "", "", "") & "<br/>")
        BodyBlock.Send("<br/>")

        BodyBlock.Send(component.makeLabel("Target Categories", False, True, False, False, "", "", ""))
        BodyBlock.Send(component.GetCategoryList(dbTargetCat) & "<br/>")
        ' Ticking this makes the save step store "|-2|" for categories, which the order form turns
        ' into a buyer's category list.
        BodyBlock.Send(component.insCheckbox("UserCat", "1", dbToggleCat, "", "") & Chr(32) & component.LangText("Have users select a target category", True) & "<br/><br/>")

        BodyBlock.Send(component.makeLabel("Target Options", False, True, True, False, "", "", ""))
        BodyBlock.Send(component.makeLabel("Zones", False, True, False, False, "", "", ""))
        ' Pre-selects the zones stored in the plan, inside the frmPrice form.
        BodyBlock.Send(component.GetZoneList(dbZone, "frmPrice") & "<br/>")

        BodyBlock.Send(component.makeLabel("Modules / Pages", False, True, False, False, "", "", ""))
        BodyBlock.Send(component.GetPagesList(dbTargetPage, "frmPrice", False, True) & "<br/>")
        ' Ticking this makes the save step store "|-2|" for pages, which the order form turns into
        ' a buyer's page select.
        BodyBlock.Send(component.insCheckbox("UserPage", "1", dbTogglePage, "", "") & Chr(32) & component.LangText("Have users select a target page / module", True) & "<br/><br/>")

        '// Portals
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            rstPortals = New DataSet
            ' The portal list is drawn only when portals are enabled and at least one Portals row
            ' exists.
            rstPortals = control.ExecuteSQL(1, "SELECT * FROM Portals ORDER BY PortalTitle")
            If rstPortals.Tables(0).Rows.Count > 0 Then
                BodyBlock.Send(component.makeLabel("Portals", False, True, False, False, "", "", ""))
                BodyBlock.Send(component.GetPortalList(dbTargetPortal, "frmPrice", True) & "<br/>")
            Else
                ' When no portal list is drawn, the hidden field still posts "|0|" as PortalIDs.
                ' The listing page shows that value as the Master Portal.
                BodyBlock.Send(component.insHidden("PortalIDs", "|0|", ""))
            End If
            rstPortals.Dispose()
        Else : BodyBlock.Send(component.insHidden("PortalIDs", "|0|", ""))
        End If

        BodyBlock.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        BodyBlock.Send(component.endFieldset)

        '// Return Source
        ADM_Ads_Pricing_Modify = BodyBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Deletes the ShopProducts rows for every comma-separated ID in PriceID, with one statement
    ''' per ID.
    ''' </summary>
    Public Sub ADM_Ads_Pricing_Delete()
        Dim StrSplit() As String = Nothing
        Dim ctr As Integer

        ' Two ticked boxes posting "5,9" give {"5","9"} and two DELETEs. An empty value gives one
        ' empty piece and one DELETE for ProductID ''.
        StrSplit = Split(component.Request("PriceID", True), ",")
        For ctr = 0 To UBound(StrSplit)
            control.ExecuteSQL(0, "DELETE FROM ShopProducts WHERE ProductID='" & component.FixWord(StrSplit(ctr)) & "'")
        Next
    End Sub


#End Region

#Region "Banner Advertising"
    ''' <summary>
    ''' Shows one page of ads with Status '1', ordered by SiteURL and narrowed by the module's
    ''' filter clause. Each row has a checkbox, site, zone name, description with the HTML removed
    ''' and a status icon, and every cell except the checkbox links to ModifyAd. A legend of the
    ''' icons is added under the table, or under the empty-list message.
    ''' </summary>
    Public Function ADM_Ads_Manage() As String
        Dim arrTasks, arrValue As ArrayList
        Dim sDBSQL As String
        Dim PageNum As Integer
        Dim ctr As Integer
        Dim NumPerPage As Integer
        Dim NumStart As Integer
        Dim LastPos As Integer
        Dim RecordCount As Integer
        Dim iPageCount As Integer
        Dim dbEditLink As String
        Dim sIsActive As String
        Dim rstAdlist As DataSet
        Dim BodyBlock As New StringBlock

        PageNum = 0
        NumStart = 0
        ctr = 0
        NumPerPage = 0
        RecordCount = 0
        iPageCount = 0
        LastPos = 0

        dbEditLink = ""
        sIsActive = ""
        sDBSQL = ""

        arrTasks = New ArrayList
        arrValue = New ArrayList

        ' The filter text is appended right after the Status condition in the SELECT below, so it
        ' adds to that WHERE clause.
        sDBSQL = component.Filter_Where_Clause(GetModuleID, False, "")

        BodyBlock.Send(component.Filter_Effect(GetModuleID))
        rstAdlist = New DataSet

        '// Lookup names
        rstAdlist = control.ExecuteSQL(1, "SELECT * FROM Advertisements WHERE Status='1'" & sDBSQL & " ORDER BY SiteURL")
        ' Rows inserted by USR_Advertising_Order_Save have Status 0 and do not appear here. Saving
        ' an ad through ADM_Ads_Save writes Status 1.
        If rstAdlist.Tables(0).Rows.Count = 0 Then
            BodyBlock.Send("<p class=""errorMsg"">" & component.LangText("No advertisements have been added.", True) & "</p>")
        Else
            BodyBlock.Send(component.startForm("/cwadmin/admadvertising.aspx?PortalID=" & component.intPortalID, "frmBanners", "post", False, "", ""))

            '// Filters
            BodyBlock.Send(component.Filter_Inputs(GetModuleID))

            '// Build tasks and values
            arrTasks.Add("Delete Ads")
            arrValue.Add("DeleteAd")

            BodyBlock.Send(component.drawFilterTable(arrTasks, arrValue, "frmBanners", True, "DoAction"))

            '// Draw table
            BodyBlock.Send(component.startTable(GetModuleID))

            BodyBlock.Send(component.drawTitleBar("Manage Advertisements", "5", "", True, "", True))

            BodyBlock.Send(component.startRow(0, "", ""))
            BodyBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", Chr(32) & "onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            BodyBlock.Send(component.drawColumn(2, 0, "Site URL", True, "", 0, "", "", "", "", True, "", "", ""))
            BodyBlock.Send(component.drawColumn(3, 0, "Zone", True, "", 0, "", "", "", "", True, "", "", ""))
            BodyBlock.Send(component.drawColumn(4, 0, "Description", True, "", 0, "", "", "", "", True, "", "", ""))
            BodyBlock.Send(component.drawColumn(5, 0, "Status", True, "", 0, "", "", "", "center", True, "", "", ""))

            BodyBlock.Send(component.endRow)

            ' A missing or non-numeric Page gives 0, which the branch below treats as page 1.
            PageNum = Val(component.Request("Page", True))
            ' One less than the configured rows per page, because the row loop below includes both
            ' ends.
            NumPerPage = Val(component.Setup(992, "RecPerAPage")) - 1
            RecordCount = rstAdlist.Tables(0).Rows.Count
            ' The division runs only when NumPerPage is not 0, that is, unless RecPerAPage is 1.
            If NumPerPage <> 0 Then iPageCount = RecordCount / NumPerPage

            If RecordCount Mod 20 <> 0 Then
                iPageCount = (iPageCount)
            End If

            If PageNum <= 1 Then
                NumStart = 0
                PageNum = 1
            Else
                ' NumStart is (PageNum - 1) * (NumPerPage + 1). With RecPerAPage 20, NumPerPage
                ' is 19, so page 3 starts at row 40 and the loop below runs from 40 to 59. Both
                ' ends are inclusive, so that is 20 rows.
                NumStart = (PageNum * NumPerPage) - NumPerPage + (PageNum - 1)
            End If

            ' Page 1 with NumPerPage 19 runs from row 0 to row 19.
            LastPos = (NumStart + NumPerPage)

            ' With 45 rows, page 3 starts at 40 and LastPos 59 is cut to 44. When RecordCount
            ' equals LastPos, the cut does not apply, and the row-count check in the loop stops at
            ' the first missing row.
            If RecordCount < LastPos Then
                LastPos = RecordCount - 1
            End If

            ' Starts at 1 and goes up before each row is drawn, so data rows pass 2, 3 and so on
            ' to startRow and drawColumn, while the header uses 0.
            ctr = 1

            For i As Integer = NumStart To LastPos
                ' Stops the loop before it reads past the last row.
                If rstAdlist.Tables(0).Rows.Count = i Then Exit For

                dbEditLink = "/cwadmin/admadvertising.aspx?DoAction=ModifyAd&AdID=" & component.openNull(rstAdlist.Tables(0).Rows(i).Item("AdID"), False) & "&ModuleID=" & GetModuleID & component.Filter_QueryString(GetModuleID, True) & "&PortalID=" & component.intPortalID
                ctr = ctr + 1

                ' The counters and limits go through Val, so blank values become 0, which means no
                ' limit. The dates are passed as the text openNull returns.
                Dim dbStatus As String = PUB_Advertising_Status(Val(component.openNull(rstAdlist.Tables(0).Rows(i).Item("TotalExposures"), False)), Val(component.openNull(rstAdlist.Tables(0).Rows(i).Item("MaxExposures"), False)), Val(component.openNull(rstAdlist.Tables(0).Rows(i).Item("TotalClicks"), False)), Val(component.openNull(rstAdlist.Tables(0).Rows(i).Item("MaxClicks"), False)), component.openNull(rstAdlist.Tables(0).Rows(i).Item("StartDate"), False), component.openNull(rstAdlist.Tables(0).Rows(i).Item("EndDate"), False))
                If dbStatus = "ME" Then
                    sIsActive = component.insImage(component.GetDirValue("ImageDir", True) & "admin/icon_red.png", "Max Exposures Reached", "", "", True, "", "")
                Else
                    If dbStatus = "MC" Then
                        sIsActive = component.insImage(component.GetDirValue("ImageDir", True) & "admin/icon_red.png", "Max Clicks Reached", "", "", True, "", "")
                    Else
                        If dbStatus = "SD" Then
                            sIsActive = component.insImage(component.GetDirValue("ImageDir", True) & "admin/icon_yellow.png", "Start Date", "", "", True, "", "")
                        Else
                            If dbStatus = "ED" Then
                                sIsActive = component.insImage(component.GetDirValue("ImageDir", True) & "admin/icon_orange.png", "End Date Reached", "", "", True, "", "")
                            Else
                                If dbStatus = "AA" Then
                                    sIsActive = component.insImage(component.GetDirValue("ImageDir", True) & "admin/icon_green.png", "Active", "", "", True, "", "")
                                Else
                                    ' Any code other than the four above, AA included, shows the
                                    ' green Active icon.
                                    sIsActive = component.insImage(component.GetDirValue("ImageDir", True) & "admin/icon_green.png", "Active", "", "", True, "", "")
                                End If
                            End If
                        End If
                    End If
                End If

                BodyBlock.Send(component.startRow(ctr, "", ""))
                BodyBlock.Send(component.drawColumn(1, ctr, component.insCheckbox("AdID", component.openNull(rstAdlist.Tables(0).Rows(i).Item("AdID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                BodyBlock.Send(component.drawColumn(2, ctr, component.openNull(rstAdlist.Tables(0).Rows(i).Item("SiteURL"), False), False, "", 0, dbEditLink, "", "", "", True, "", "", ""))
                BodyBlock.Send(component.drawColumn(3, ctr, component.openNull(rstAdlist.Tables(0).Rows(i).Item("AdType"), False), False, "", 0, dbEditLink, "", "", "", True, "", "", ""))
                BodyBlock.Send(component.drawColumn(4, ctr, component.RemoveHTML(component.openNull(rstAdlist.Tables(0).Rows(i).Item("Description"), False)), False, "", 0, dbEditLink, "", "", "", True, "", "", ""))
                BodyBlock.Send(component.drawColumn(5, ctr, sIsActive, False, "", 0, dbEditLink, "", "", "center", True, "", "", ""))
                BodyBlock.Send(component.endRow)
            Next
            BodyBlock.Send(component.endTable)

            BodyBlock.Send(component.endForm)

            ' The page links reuse the admin URL with the current filter in the query string, so
            ' moving between pages keeps the filter.
            BodyBlock.Send(component.PageList(RecordCount, NumPerPage, PageNum, "/cwadmin/admadvertising.aspx?PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&", ""))
        End If
        rstAdlist.Dispose()

        '// Status codes
        BodyBlock.Send("<br/><table align=""center"" width=""270"">")
        ' The legend is drawn even when no ads are listed. Red stands for both the click and the
        ' exposure limits.
        BodyBlock.Send("<tr>")
        BodyBlock.Send("<td colspan=""2""><b>" & component.LangText("Status Legend:", True) & "</b></td>")
        BodyBlock.Send("</tr><tr>")
        BodyBlock.Send("<td width=""20"">" & component.insImage(component.GetDirValue("ImageDir", True) & "admin/icon_green.png", "Active", "", "", True, "", "") & "</td><td width=""250"">" & component.LangText("Ad is currently running (Active)", True) & "</td>")
        BodyBlock.Send("</tr><tr>")
        BodyBlock.Send("<td width=""20"">" & component.insImage(component.GetDirValue("ImageDir", True) & "admin/icon_yellow.png", "Start Date", "", "", True, "", "") & "</td><td width=""250"">" & component.LangText("Start Date not reached (Pending)", True) & "</td>")
        BodyBlock.Send("</tr><tr>")
        BodyBlock.Send("<td width=""20"">" & component.insImage(component.GetDirValue("ImageDir", True) & "admin/icon_red.png", "Max Clicks / Exposures Reached", "", "", True, "", "") & "</td><td width=""250"">" & component.LangText("Max Clicks / Exposures Reached (Ended)", True) & "</td>")
        BodyBlock.Send("</tr><tr>")
        BodyBlock.Send("<td width=""20"">" & component.insImage(component.GetDirValue("ImageDir", True) & "admin/icon_orange.png", "End Date Reached", "", "", True, "", "") & "</td><td width=""250"">" & component.LangText("End Date Reached (Expired)", True) & "</td>")
        BodyBlock.Send("</tr>")
        BodyBlock.Send("</table>")

        '//send the page back
        ADM_Ads_Manage = BodyBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Saves an ad from the ADM_Ads_Modify form. It inserts a new row when AdID is blank and
    ''' updates the row otherwise. Dates fall back to today and one month on when the posted text is
    ''' not a date. Status is always set to 1, so the ad then appears in ADM_Ads_Manage.
    ''' </summary>
    Public Sub ADM_Ads_Save()
        ' These defaults stay in use unless the posted dates pass the IsDate checks below.
        Dim startDay As Date = Now
        Dim expDay As Date = DateAdd(DateInterval.Month, 1, Today)
        Dim Resize As Long = 0
        Dim AdID As String = ""
        Dim Desc As String = ""


        ' The text is formatted with Format_Date and then checked with IsDate, so an empty or
        ' unreadable StartDate keeps the default.
        If IsDate(component.Format_Date(component.Request("StartDate", True), 1, 0)) Then
            startDay = component.Format_Date(component.Request("StartDate", True), 1, 0)
        End If
        If IsDate(component.Format_Date(component.Request("EndDate", True), 1, 0)) Then
            expDay = component.Format_Date(component.Request("EndDate", True), 1, 0)
        End If
        ' UseHTML is stored as 1 whenever any HTML code is posted and as 0 when the field is
        ' empty.
        If component.Request("HTMLCode", True) <> "" Then
            Resize = 1
        Else : Resize = 0
        End If

        ' A blank AdID means a new ad, which gets a new key. That key is also used for the image
        ' upload just below.
        If component.Request("AdID", True) <> "" Then
            AdID = component.Request("AdID", True)
        Else
            AdID = GetIdentity()
        End If

        If component.Request("Description", True) <> "" Then
            Desc = component.Request("Description", True)
        Else : Desc = Replace(Replace(component.Request("SiteURL", True), "http://", ""), "www.", "")
        End If

        'contact component.upload_saveToDB to assign file to advertising
        component.Upload_SaveToDB(GetModuleID, AdID)

        ' Upload_SaveToDB runs first so the image is stored under this AdID before the row is
        ' written. The seven names before "|$$|" pair by position with the seven values after it:
        ' StartDate, EndDate, Description, UseHTML, PageIDs, UserID and Status. The posted
        ' Username is converted to an ID with GetUserID.
        component.UpdateRecord( _
            "SiteURL,MaxClicks,MaxExposures,TotalClicks,TotalExposures,HTMLCode,AdType,CatIDs,PortalIDs,DatePosted", _
            "Advertisements", _
            "AdID", _
            AdID, _
            "StartDate|%|EndDate|%|Description|%|UseHTML|%|PageIDs|%|UserID|%|Status|$$|" & component.Format_Date(startDay, 1, 0) & "|%|" & component.Format_Date(expDay, 1, 0) & "|%|" & Desc & "|%|" & Resize & "|%|" & component.Request("SelPageIDs", True) & "|%|" & component.GetUserID(component.Request("Username", True)) & "|%|1", _
            "AdID|$$|" & AdID)
    End Sub

    ''' <summary>
    ''' Draws the add or edit form for one ad, loading the row and any uploaded image by the AdID
    ''' request value. An existing image is shown with a delete link in place of the file input.
    ''' Field names match what ADM_Ads_Save and the shared UpdateRecord call use.
    ''' </summary>
    Public Function ADM_Ads_Modify() As String
        Dim rstAddata As DataSet
        Dim rstPortals As DataSet
        Dim BodyBlock As New StringBlock
        Dim StrTitle As String = ""
        Dim UserID As String = ""
        Dim AdURL As String = ""
        Dim MaxClicks As String = ""
        Dim MaxExposures As String = ""
        Dim TotalClicks As String = ""
        Dim TotalExposures As String = ""
        Dim AdHTML As String = ""
        Dim startDay As DateTime = Today.Date
        Dim expDay As DateTime = DateAdd(DateInterval.Month, 1, Today.Date)
        Dim AdType As String = ""
        Dim Catids As String = ""
        Dim Pageids As String = ""
        Dim Sel As String = ""
        Dim Portalids As String = ""
        Dim AdImage As String = ""
        Dim Desc As String = ""
        Dim bNewAd As Boolean = True

        rstAddata = New DataSet
        ' The subquery picks up the UploadID stored for this AdID under module 2, which is the
        ' same pairing that Upload_SaveToDB is given in both save methods.
        rstAddata = control.ExecuteSQL(1, "SELECT *,(SELECT UploadID FROM Uploads WHERE UniqueID=AdID AND ModuleID='" & GetModuleID & "') AS UploadID FROM Advertisements WHERE AdID='" & component.FixWord(component.Request("AdID", True)) & "'")
        If rstAddata.Tables(0).Rows.Count > 0 Then
            StrTitle = "Edit Advertisement"
            UserID = component.openNull(rstAddata.Tables(0).Rows(0)("UserID"), False)
            AdURL = component.openNull(rstAddata.Tables(0).Rows(0)("SiteURL"), False)
            MaxClicks = component.openNull(rstAddata.Tables(0).Rows(0)("MaxClicks"), False)
            MaxExposures = component.openNull(rstAddata.Tables(0).Rows(0)("MaxExposures"), False)
            TotalClicks = component.openNull(rstAddata.Tables(0).Rows(0)("TotalClicks"), False)
            TotalExposures = component.openNull(rstAddata.Tables(0).Rows(0)("TotalExposures"), False)
            startDay = component.openNull(rstAddata.Tables(0).Rows(0)("StartDate"), False)
            expDay = component.openNull(rstAddata.Tables(0).Rows(0)("EndDate"), False)
            AdHTML = component.openNull(rstAddata.Tables(0).Rows(0)("HTMLCode"), False)
            AdType = component.openNull(rstAddata.Tables(0).Rows(0)("AdType"), False)
            Catids = component.openNull(rstAddata.Tables(0).Rows(0)("CatIDs"), False)
            Pageids = component.openNull(rstAddata.Tables(0).Rows(0)("PageIDs"), False)
            Portalids = component.openNull(rstAddata.Tables(0).Rows(0)("PortalIDs"), False)
            Desc = component.openNull(rstAddata.Tables(0).Rows(0)("Description"), False)
            AdImage = component.openNull(rstAddata.Tables(0).Rows(0)("UploadID"), False)
            ' bNewAd is false only when an upload exists. An existing ad without an image still
            ' gets the file input.
            If AdImage <> "" Then
                bNewAd = False
            End If
        Else
            StrTitle = "Add Advertisement"
            UserID = component.Session_User_Name
            AdURL = "http://"
            TotalClicks = "0"
            TotalExposures = "0"
            ' "|0|" is the default for both the category and portal lists, in the same
            ' pipe-wrapped format as the stored lists.
            Catids = Chr(124) & "0" & Chr(124)
            Portalids = Chr(124) & "0" & Chr(124)
            bNewAd = True
        End If
        rstAddata.Dispose()

        '//verification
        BodyBlock.Send(component.GetCategoryJavascript)
        ' The SelPageIDs entry opens this form's Verify group and the AdType entry closes it.
        BodyBlock.Send(component.Verify_Form("frmBanner", "SelPageIDs", "", "", "START", "SelPages", "GatherIDs", "Verify", False, "1", False, True))
        BodyBlock.Send(component.Verify_Form("frmBanner", "PortalIDs", "", "", "", "SelPortals", "GatherIDs", "Verify", False, "1", False, True))
        BodyBlock.Send(component.Verify_Form("frmBanner", "Username", "Username", "String", "", "", "", "Verify", False, "1", False, True))
        BodyBlock.Send(component.Verify_Form("frmBanner", "MaxClicks", "Maximum Clicks", "Integer", "", "", "", "Verify", False, "1", False, True))
        BodyBlock.Send(component.Verify_Form("frmBanner", "MaxExposures", "Maximum Exposures", "Integer", "", "", "", "Verify", False, "1", False, True))
        BodyBlock.Send(component.Verify_Form("frmBanner", "TotalClicks", "Total Clicks", "Integer", "", "", "", "Verify", False, "1", False, True))
        BodyBlock.Send(component.Verify_Form("frmBanner", "TotalExposures", "Total Exposures", "Integer", "", "", "", "Verify", False, "1", False, True))
        BodyBlock.Send(component.Verify_Form("frmBanner", "AdType", "Zone", "String", "END", "", "", "Verify", False, "1", False, True))

        '//draw the page control
        BodyBlock.Send(component.startFieldset("/cwadmin/admadvertising.aspx?DoAction=SaveAd&PortalID=" & component.intPortalID, StrTitle, "Banner", True, bNewAd, "", True, ""))
        BodyBlock.Send(component.insHidden("AdID", component.Request("AdID", True), ""))
        BodyBlock.Send(component.Filter_Inputs(GetModuleID))

        BodyBlock.Send(component.makeLabel("Username", True, True, False, False, "", "", ""))
        ' The stored UserID is shown as a name through UserIDRead, and ADM_Ads_Save turns the name
        ' back into an ID through GetUserID.
        BodyBlock.Send(component.insTextbox("Username", "200", "25", component.UserIDRead(UserID), "Textbox", "", "", "", "", "") & "<br/>")

        BodyBlock.Send(component.makeLabel("Site URL", False, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextbox("SiteURL", "200", "255", AdURL, "Textbox", "", "", "", "", "") & "<br/>")

        '//Upload and or set image
        If bNewAd = True Then
            ' The file input is drawn only when no image is stored yet.
            BodyBlock.Send(component.makeLabel("Image", False, True, False, False, "", "", ""))
            BodyBlock.Send(component.insFileUpload("200", "FileName") & "<br/>")
        End If

        BodyBlock.Send(component.makeLabel("Description", False, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextbox("Description", "200", "255", Desc, "Textbox", "", "", "", "", "") & "<br/>")

        BodyBlock.Send(component.makeLabel("Maximum Clicks", True, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextbox("MaxClicks", "80", "8", MaxClicks, "Textbox", "", "", "", "", "") & "<br/>")
        BodyBlock.Send(component.makeLabel("Maximum Exposures", True, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextbox("MaxExposures", "80", "8", MaxExposures, "Textbox", "", "", "", "", "") & "<br/>")
        BodyBlock.Send(component.makeLabel("Total Clicks", True, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextbox("TotalClicks", "80", "8", TotalClicks, "Textbox", "", "", "", "", "") & "<br/>")
        BodyBlock.Send(component.makeLabel("Total Exposures", True, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextbox("TotalExposures", "80", "8", TotalExposures, "Textbox", "", "", "", "", "") & "<br/>")

        BodyBlock.Send(component.makeLabel("Zone", False, True, False, False, "", "", ""))
        BodyBlock.Send("<select name=""AdType"" class=""Dropdown"">")
        ' Option values are zone names, matching the names the order save writes into AdType. The
        ' stored name preselects its option, and a name with no matching zone leaves the browser's
        ' first option selected.
        rstAddata = control.ExecuteSQL(1, "SELECT * FROM TargetZones WHERE ModuleID='2' ORDER BY ZoneName")
        For Each row As DataRow In rstAddata.Tables(0).Rows
            If AdType = component.openNull(row("ZoneName"), False) Then
                Sel = " selected=""selected"""
            Else : Sel = ""
            End If
            BodyBlock.Send("<option value=""" & component.openNull(row("ZoneName"), False) & """" & Sel & ">" & component.openNull(row("ZoneName"), False) & "</option>")
        Next
        rstAddata.Dispose()

        BodyBlock.Send("</select><br/>")

        BodyBlock.Send(component.makeLabel("Start Date", False, True, False, False, "", "", ""))
        ' The dates are written into text boxes, and ADM_Ads_Save reads them back through
        ' Format_Date and IsDate.
        BodyBlock.Send(component.insTextbox("StartDate", "80", "10", startDay, "Textbox", "", "", "", "", "") & "<br/>")
        BodyBlock.Send(component.makeLabel("End Date", False, True, False, False, "", "", ""))
        BodyBlock.Send(component.insTextbox("EndDate", "80", "10", expDay, "Textbox", "", "", "", "", "") & "<br/>")

        BodyBlock.Send(component.makeLabel("HTML Code (Optional)", False, True, False, False, "", "", ""))
        ' Any text left in this box makes ADM_Ads_Save store UseHTML as 1.
        BodyBlock.Send(component.insTextarea("HTMLCode", "250", "75", AdHTML, "") & "<br/>")

        BodyBlock.Send(component.makeLabel("Target Ad to Category", False, True, False, False, "", "", ""))
        BodyBlock.Send(component.GetCategoryList(Catids) & "<br/>")

        BodyBlock.Send(component.makeLabel("Target Ad to Pages", False, True, False, False, "", "", ""))
        BodyBlock.Send(component.GetPagesList(Pageids, "frmBanner", False, True) & "<br/>")

        ' Same rule as the plan form: a portal list only when portals are enabled and exist,
        ' otherwise a hidden "|0|".
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            rstPortals = New DataSet
            rstPortals = control.ExecuteSQL(1, "SELECT * FROM Portals ORDER BY PortalTitle")
            If rstPortals.Tables(0).Rows.Count > 0 Then
                BodyBlock.Send(component.makeLabel("Target Ad to Portals", False, True, False, False, "", "", ""))
                BodyBlock.Send(component.GetPortalList(Portalids, "frmBanner", True) & "<br/>")
            Else
                BodyBlock.Send(component.insHidden("PortalIDs", "|0|", ""))
            End If
            rstPortals.Dispose()
        Else : BodyBlock.Send(component.insHidden("PortalIDs", "|0|", ""))
        End If

        BodyBlock.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        BodyBlock.Send(component.endFieldset)

        '// Image
        If bNewAd = False Then
            ' The image is drawn below the form from getupload.aspx by its UploadID, which is
            ' URL-encoded for the query string.
            BodyBlock.Send("<p align=""center"">" & component.insImage("getupload.aspx?UploadID=" & clsEncoding.UrlEncode(AdImage), "Advertisement", "", "", True, "", "") & "<br/>")
            ' The delete link carries the UploadID, AdID, module and portal so the DeleteAdImage
            ' action can return to this ad.
            BodyBlock.Send(component.insHref("/cwadmin/admadvertising.aspx?DoAction=DeleteAdImage&UploadID=" & clsEncoding.UrlEncode(AdImage) & "&AdID=" & clsEncoding.UrlEncode(component.Request("AdID", True)) & "&ModuleID=" & GetModuleID & "&PortalID=" & component.intPortalID, "Delete Image", "", True, "", "", "", "", "", True, "") & "</p>")
        End If

        '//send the page back
        ADM_Ads_Modify = BodyBlock.HTMLsource

    End Function
#End Region

#End Region

#End Region

End Class
