Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

''' <summary>
''' Builds the HTML for a reseller area: public pages that show module pricing, support options,
''' enterprise options and packages, an order form, and admin screens that list, edit and save those
''' items and the module price table. Products are rows in ShopProducts scoped by GetModuleID, and
''' each kind is told apart by a fixed ModelNumber ("Addon6", "Enter6", "Support6", "Package6"). The
''' same ModelNumber is used by the matching list query, modify form and save routine. Per-module
''' prices live in one tag-style text stored in Scripts under ScriptType 'VARPRC', and
''' ADM_Default_Pricing_XML supplies that text when no row exists. Every page method collects markup
''' in a StringBlock and returns its HTMLsource, using the shared control (queries) and component
''' (settings, request values, markup helpers) fields.
''' </summary>
Public Class clsVAR
#Region "Modules"
    ''' <summary>
    ''' Database helper shared by every method; its ExecuteSQL returns a DataSet, and the callers
    ''' here read only Tables(0).
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Helper object used for settings (Setup), request values (Request), null-to-string conversion
    ''' (openNull), tag lookups (ParseXML) and all the table, form and field markup builders.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Module ID used to read this area's settings, to filter and stamp ShopProducts rows, to tag
    ''' the saved pricing script and to key cart additions and the main table.
    ''' </summary>
    Const GetModuleID As Long = 6

    ''' <summary>
    ''' Public pricing table. Row 1 is the baseline package: its price cells come from the
    ''' VARASPPrice and VARSIPrice settings and its name cell lists the baseline module names.
    ''' Further rows, one per additional module, are added only when VARIndMods is not "No", with
    ''' prices looked up in the pricing text. A price column is drawn only when its setting parses
    ''' to a non-zero number.
    ''' </summary>
    Public Function USR_VAR_Main() As String
        Dim objStringBlock As New StringBlock
        Dim strHeader As String
        Dim strPriceHosted As String
        Dim strPriceSelf As String
        Dim intCount As Integer
        Dim strMod As String()
        Dim strName As String()
        Dim strBase As String()
        Dim dtsData As DataSet

        Dim strPricing As String = ""

        Dim strBasePackage As System.Text.StringBuilder

        strMod = Nothing
        strName = Nothing
        strBase = Nothing


        strBasePackage = New System.Text.StringBuilder
        intCount = 0

        '--- Get VAR Module Pricing
        strPriceHosted = component.Setup(GetModuleID, "VARASPPrice")
        ' Both prices stay strings; Val() below turns blank or non-numeric text into 0, which
        ' hides that column in the header and in every row.
        strPriceSelf = component.Setup(GetModuleID, "VARSIPrice")

        '--- Parse Modules
        strMod = Split(component.GetModuleArray("Additional", "IDs"), ",")
        ' IDs and names are split separately and read by the same index later, so GetModuleArray
        ' must return both lists in the same order and with the same count. Split of an empty
        ' string gives one empty element, so the loops still run once.
        strName = Split(component.GetModuleArray("Additional", "Names"), ",")
        ' Only the names of baseline modules are needed; they are shown as a list inside the
        ' single baseline row, not as priced rows.
        strBase = Split(component.GetModuleArray("Baseline", "Names"), ",")

        dtsData = New DataSet

        ' Takes the first row's ScriptText as the pricing text; this same query and fallback are
        ' repeated in ADM_VAR_Module_Pricing and USR_VAR_Purchase, so all three read the same
        ' prices.
        dtsData = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='VARPRC'")
        ' With no stored row the built-in defaults are used, so the public table still shows
        ' prices before an admin has saved any.
        If dtsData.Tables(0).Rows.Count = 0 Then
            strPricing = ADM_Default_Pricing_XML()
        Else
            strPricing = component.openNull(dtsData.Tables(0).Rows(0).Item("ScriptText"))
        End If
        dtsData.Dispose()

        '--- Start Baseline Package
        For P = 0 To UBound(strBase)
            ' Each baseline module becomes one "... name" line; the collected text is placed under
            ' the translated "Baseline Package" title in the first data row.
            strBasePackage.Append("... " & strBase(P) & "<br/>")
        Next

        '--- Start Additional Modules
        With objStringBlock
            ' The same GetModuleID is passed to startTable here as in the other public tables of
            ' this area.
            .Send(component.startTable(GetModuleID))
            .Send(component.drawTitleBar("Module Pricing", "3", "", True, "", True))

            .Send(component.startRow(0, "", ""))
            .Send(component.drawColumn(1, 0, "Module Name", True, "", 0, "", "", "", "", True))
            ' Header cells use row 0; data rows use intCount, which starts at 1 for the baseline
            ' row and rises by one for each module row.
            If Val(strPriceHosted) <> 0 Then .Send(component.drawColumn(2, 0, "ASP Price / Month", True, "", 0, "", "", "", "", True))
            If Val(strPriceSelf) <> 0 Then .Send(component.drawColumn(3, 0, "Self Installed Pricing", True, "", 0, "", "", "", "", True))
            .Send(component.endRow())

            '--- Add Baseline Package here
            intCount = intCount + 1
            ' intCount is 1 here, so the baseline package is always the first data row and module
            ' rows start at 2.
            .Send(component.startRow(0, "", ""))
            .Send(component.drawColumn(1, intCount, component.LangText("Baseline Package") & "<br/>" & strBasePackage.ToString, , , , , , , , True))
            If Val(strPriceHosted) <> 0 Then .Send(component.drawColumn(2, intCount, component.Format_Currency(strPriceHosted), , , , , , , , True))
            If Val(strPriceSelf) <> 0 Then .Send(component.drawColumn(3, intCount, component.Format_Currency(strPriceSelf), , , , , , , , True))
            .Send(component.endRow())
            ' Any value other than exactly "No" (including an empty setting) shows the per-module
            ' rows; the order form's price script checks the same setting.
            If component.Setup(GetModuleID, "VARIndMods") <> "No" Then
                ' strMod(Y) gives the tag suffix for the pricing lookups and strName(Y) the
                ' visible label, so both arrays must line up index for index.
                For Y = 0 To UBound(strMod)
                    intCount = intCount + 1
                    .Send(component.startRow(0, "", ""))
                    ' When the module's Info tag holds a non-empty value it is used as the link
                    ' target around the module name; otherwise the name is shown as plain text.
                    ' The lookup runs twice because the value is not kept in a variable.
                    If component.ParseXML("Info" & strMod(Y), strPricing) <> "" Then
                        .Send(component.drawColumn(1, intCount, "<a href=""" & component.ParseXML("Info" & strMod(Y), strPricing) & """>" & strName(Y) & "</a>", , , , , , , , True))
                    Else
                        .Send(component.drawColumn(1, intCount, strName(Y), , , , , , , , True))
                    End If
                    ' A module whose Hosted or Self tag is absent from the pricing text gets
                    ' whatever Format_Currency makes of an empty lookup; the column itself still
                    ' appears because visibility depends only on the baseline setting.
                    If Val(strPriceHosted) <> 0 Then .Send(component.drawColumn(2, intCount, component.Format_Currency(component.ParseXML("Hosted" & strMod(Y), strPricing)), , , , , , , , True))
                    If Val(strPriceSelf) <> 0 Then .Send(component.drawColumn(3, intCount, component.Format_Currency(component.ParseXML("Self" & strMod(Y), strPricing)), , , , , , , , True))
                    .Send(component.endRow())
                Next
            End If
            .Send(component.endTable())

            ' The With block returns from inside itself; no markup is added after endTable.
            strHeader = objStringBlock.HTMLsource

            Return strHeader
        End With

    End Function

    ''' <summary>
    ''' Admin editor for the pricing text. When the request carries DoAction=SavePricing it rebuilds
    ''' the whole text from posted fields and stores it before loading, so the form that follows
    ''' always shows what was just stored. Each additional module gets three text boxes named
    ''' Hosted&lt;ID&gt;, Self&lt;ID&gt; and Info&lt;ID&gt;; these names match both the tag names
    ''' read back through ParseXML and the request keys read by the save loop, which is what makes
    ''' the round trip work.
    ''' </summary>
    Public Function ADM_VAR_Module_Pricing() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim strMod As String()
        Dim strName As String()
        Dim strPricing As String = ""
        Dim strColor As String

        strMod = Nothing
        strName = Nothing

        strMod = Split(component.GetModuleArray("Additional", "IDs"), ",")
        strName = Split(component.GetModuleArray("Additional", "Names"), ",")

        ' Saving happens before the load below on purpose; reversing the order would show the old
        ' prices after a save.
        If component.Request("DoAction", True) = "SavePricing" Then
            strPricing = ""
            ' Three passes write all Hosted tags, then all Self tags, then all Info tags, one per
            ' line. Example: module IDs 7 and 9 with Hosted values 8 and 4 give
            ' "<Hosted7>8</Hosted7>" and "<Hosted9>4</Hosted9>" before any Self tag. Posted values
            ' go into the text as they arrive.
            For P = 0 To UBound(strMod)
                strPricing = strPricing & "<Hosted" & strMod(P) & ">" & component.Request("Hosted" & strMod(P), True) & "</Hosted" & strMod(P) & ">" & vbNewLine
            Next
            For P = 0 To UBound(strMod)
                strPricing = strPricing & "<Self" & strMod(P) & ">" & component.Request("Self" & strMod(P), True) & "</Self" & strMod(P) & ">" & vbNewLine
            Next
            For P = 0 To UBound(strMod)
                strPricing = strPricing & "<Info" & strMod(P) & ">" & component.Request("Info" & strMod(P), True) & "</Info" & strMod(P) & ">" & vbNewLine
            Next
            ' The record is located by ScriptType "VARPRC" and ScriptText gets the new text. The
            ' last argument lists names and values split by "|%|" around a "|$$|" divider;
            ' ModuleIDs receives the ID wrapped in pipes, so with GetModuleID 6 it becomes "|6|".
            component.UpdateRecord("", "Scripts", "ScriptType", "VARPRC", "ScriptText|$$|" & strPricing, "ModuleIDs|%|ScriptType|%|Description|%|DatePosted|$$||" & GetModuleID & "||%|" & "VARPRC" & "|%|" & "Module Pricing" & "|%|" & Now())
        End If

        Dim dtsData As New DataSet
        ' Reloads from the table even right after a save, falling back to the defaults when no row
        ' exists yet, so fields are pre-filled either way.
        dtsData = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='VARPRC'")
        If dtsData.Tables(0).Rows.Count = 0 Then
            strPricing = ADM_Default_Pricing_XML()
        Else
            strPricing = component.openNull(dtsData.Tables(0).Rows(0).Item("ScriptText"))
        End If
        dtsData.Dispose()

        '--- Start Display
        With objStringBlock
            ' The form posts back to admvar.aspx with DoAction=SavePricing, which triggers the
            ' save branch above on the next request.
            .Send(component.startFieldset("admvar.aspx?DoAction=SavePricing", "Module Pricing", "Pricing", True, False, , True))
            .Send(component.makeLabel("Module Name", False, True, False, False))
            .Send(component.LangText("Hosted / Self Installed / More Info URL") & "<br/>")
            For Y = 0 To UBound(strMod)
                .Send(component.makeLabel(strName(Y), False, True, False, False))
                ' Every module gets its three boxes on one line in Hosted / Self / Info order,
                ' matching the translated heading sent above; each box is pre-filled from the tag
                ' of the same name.
                .Send(component.insTextbox("Hosted" & strMod(Y), "50", "5", component.ParseXML("Hosted" & strMod(Y), strPricing), "Textbox") & " " & component.insTextbox("Self" & strMod(Y), "50", "5", component.ParseXML("Self" & strMod(Y), strPricing), "Textbox") & " " & component.insTextbox("Info" & strMod(Y), "120", "255", component.ParseXML("Info" & strMod(Y), strPricing), "Textbox") & "<br/>")
            Next
            ' The button script submits document.frmPricing, so it relies on the form name that
            ' startFieldset builds from "Pricing".
            .Send(component.FieldsetButtons("javascript:document.frmPricing.submit()", False))
            .Send(component.endFieldset())
            strContent = objStringBlock.HTMLsource
            Return strContent
        End With
    End Function
    ''' <summary>
    ''' Admin list of addon products (ModelNumber "Addon6"), one page at a time. Each row has a
    ''' ProductID checkbox for the "Delete addons" filter action and links to DoAction=ModifyAddon
    ''' for that product. Paging uses the RecPerAPage setting and the Page request value; the same
    ''' paging code is repeated in the enterprise, support and package lists.
    ''' </summary>
    Public Function ADM_VAR_Addons() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim intPage As Integer = 0
        Dim intCount As Integer = 0
        Dim intRecPerPage As Integer = 0
        Dim intObjectID As Integer
        Dim intPages As Integer = 0
        Dim intRecords As Integer = 0
        Dim intEnd As Integer = 0
        Dim strLink As String = ""
        Dim arrFilter As New ArrayList()
        Dim arrFilterValue As New ArrayList()
        Dim dtsData As New DataSet
        ' Rows come sorted by ProductName, so row indexes, and therefore page contents, follow
        ' name order.
        dtsData = control.ExecuteSQL(1, "SELECT ProductID,ProductName,UnitPrice,RecurringPrice FROM ShopProducts WHERE ModuleID='" & GetModuleID & "' AND ModelNumber='Addon6' ORDER BY ProductName")
        ' With no rows only the translated message is returned: no form, table or page list.
        If dtsData.Tables(0).Rows.Count = 0 Then
            objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("No addons have been added.") & "</p>")
        Else
            ' The form posts to admvar.aspx with the portal ID; the chosen filter action travels
            ' in the DoAction field set up by drawFilterTable.
            objStringBlock.Send(component.startForm("/cwadmin/admvar.aspx?PortalID=" & component.intPortalID, "Addons", "post"))
            arrFilter.Add("Delete addons")
            arrFilterValue.Add("DeleteAddons")
            ' The single filter option posts DoAction=DeleteAddons together with the checked
            ' ProductID boxes drawn in each row.
            objStringBlock.Send(component.drawFilterTable(arrFilter, arrFilterValue, "Addons", False, "DoAction"))

            objStringBlock.Send(component.startTable(6))
            objStringBlock.Send(component.drawTitleBar("Manage Addons", "4", "", True, "", True))
            objStringBlock.Send(component.startRow())
            ' The header checkbox calls a client-side boxcheck(form, state) function to tick or
            ' clear every box in the form; that function comes from outside this class.
            objStringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            objStringBlock.Send(component.drawColumn(2, 0, "Description", True))
            objStringBlock.Send(component.drawColumn(3, 0, "Unit Price", True))
            objStringBlock.Send(component.drawColumn(4, 0, "Recurring Price", True))
            objStringBlock.Send(component.endRow())

            ' Val turns a missing or non-numeric Page value into 0, which the check below treats
            ' as page 1.
            intPage = Val(component.Request("Page", True))
            ' The loop below runs from intObjectID to intObjectID + intRecPerPage inclusive, so
            ' subtracting 1 here makes a page hold RecPerAPage rows. A setting of 20 gives 19. A
            ' blank or 0 setting gives -1, and the loop then draws no rows.
            intRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intRecords = dtsData.Tables(0).Rows.Count
            intPages = If(intRecPerPage > 0, intRecords / intRecPerPage, 0)
            If intRecords Mod 20 <> 0 Then intPages = intPages
            ' Pages 0 and 1 (and negative values) all start at the first row, and intPage is set
            ' to 1 so PageList marks the first page.
            If intPage <= 1 Then
                intObjectID = 0 : intPage = 1
            Else
                ' Same as (page - 1) * (intRecPerPage + 1). With RecPerAPage 20 (intRecPerPage
                ' 19), page 2 starts at 2*19 - 19 + 1 = 20 and page 3 at 3*19 - 19 + 2 = 40, so
                ' pages follow on without overlap.
                intObjectID = (intPage * intRecPerPage) - intRecPerPage + (intPage - 1)
            End If
            ' Last row index of the page, inclusive: a start of 20 with intRecPerPage 19 ends at
            ' 39, giving rows 20 to 39.
            intEnd = intObjectID + intRecPerPage
            ' Cuts the end back to the last existing row when the record count is below the
            ' computed end. Example: 35 records on page 2 ends at 34 instead of 39.
            If intRecords < intEnd Then intEnd = intRecords - 1
            ' Row numbers handed to startRow/drawColumn start at 2 for the first data row, because
            ' the increment comes before each row; the header uses 0.
            intCount = 1
            For X = intObjectID To intEnd
                ' The clamp above does not fire when the record count equals the computed end
                ' exactly (for example 39 records on page 2), so X can reach Rows.Count; leaving
                ' here stops before reading a row that does not exist.
                If dtsData.Tables(0).Rows.Count = X Then Exit For
                intCount = intCount + 1
                ' Every cell except the checkbox links to the modify screen for this product, so
                ' the whole row opens the editor.
                strLink = "/cwadmin/admvar.aspx?DoAction=ModifyAddon&ProductID=" & component.openNull(dtsData.Tables(0).Rows(X).Item("ProductID")) & "&PortalID=" & component.intPortalID
                objStringBlock.Send(component.startRow(intCount))
                ' All row checkboxes share the name ProductID, so checked IDs post together as one
                ' field.
                objStringBlock.Send(component.drawColumn(1, intCount, component.insCheckbox("ProductID", component.openNull(dtsData.Tables(0).Rows(X).Item("ProductID")))))
                objStringBlock.Send(component.drawColumn(2, intCount, component.openNull(dtsData.Tables(0).Rows(X).Item("ProductName")), , , , strLink))
                objStringBlock.Send(component.drawColumn(3, intCount, component.Format_Currency(component.openNull(dtsData.Tables(0).Rows(X).Item("UnitPrice"))), , , , strLink))
                objStringBlock.Send(component.drawColumn(4, intCount, component.Format_Currency(component.openNull(dtsData.Tables(0).Rows(X).Item("RecurringPrice"))), , , , strLink))
                objStringBlock.Send(component.endRow())
            Next
            objStringBlock.Send(component.endTable())
            objStringBlock.Send(component.endForm())
            ' PageList receives the total count, rows-per-page minus one and the current page; its
            ' base link keeps DoAction=ManageAddons and ends in "&" so a page parameter can be
            ' appended.
            objStringBlock.Send(component.PageList(intRecords, intRecPerPage, intPage, "/cwadmin/admvar.aspx?DoAction=ManageAddons&PortalID=" & component.intPortalID & "&", ""))
        End If
        dtsData.Dispose()
        strContent = objStringBlock.HTMLsource
        Return strContent
    End Function
    ''' <summary>
    ''' Admin list of enterprise options (ModelNumber "Enter6") with the same layout and paging as
    ''' ADM_VAR_Addons; rows link to DoAction=ModifyEnterprise and the delete action is
    ''' DeleteOptions.
    ''' </summary>
    Public Function ADM_VAR_Enterprise() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim intPage As Integer = 0
        Dim intCount As Integer = 0
        Dim intRecPerPage As Integer = 0
        Dim intObjectID As Integer
        Dim intPages As Integer = 0
        Dim intRecords As Integer = 0
        Dim intEnd As Integer = 0
        Dim strLink As String = ""
        Dim arrFilter As New ArrayList()
        Dim arrFilterValue As New ArrayList()
        Dim dtsData As New DataSet
        ' Only products of this module with ModelNumber "Enter6" are listed, the same value
        ' ADM_VAR_Enterprise_Save writes.
        dtsData = control.ExecuteSQL(1, "SELECT ProductID,ProductName,UnitPrice,RecurringPrice FROM ShopProducts WHERE ModuleID='" & GetModuleID & "' AND ModelNumber='Enter6' ORDER BY ProductName")
        If dtsData.Tables(0).Rows.Count = 0 Then
            objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("No enterprise options have been added.") & "</p>")
        Else
            objStringBlock.Send(component.startForm("/cwadmin/admvar.aspx?PortalID=" & component.intPortalID, "Enterprise", "post"))
            arrFilter.Add("Delete options")
            arrFilterValue.Add("DeleteOptions")
            ' Posts DoAction=DeleteOptions with the checked ProductID boxes.
            objStringBlock.Send(component.drawFilterTable(arrFilter, arrFilterValue, "Enterprise", False, "DoAction"))

            objStringBlock.Send(component.startTable(6))
            objStringBlock.Send(component.drawTitleBar("Manage Enterprise Options", "4", "", True, "", True))

            objStringBlock.Send(component.startRow())
            objStringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            objStringBlock.Send(component.drawColumn(2, 0, "Description", True))
            objStringBlock.Send(component.drawColumn(3, 0, "Unit Price", True))
            objStringBlock.Send(component.drawColumn(4, 0, "Recurring Price", True))
            objStringBlock.Send(component.endRow())
            intPage = Val(component.Request("Page", True))
            ' Same paging setup as the addon list: a page holds RecPerAPage rows because the loop
            ' end is inclusive.
            intRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intRecords = dtsData.Tables(0).Rows.Count
            intPages = If(intRecPerPage > 0, intRecords / intRecPerPage, 0)
            If intRecords Mod 20 <> 0 Then intPages = intPages
            If intPage <= 1 Then
                intObjectID = 0 : intPage = 1
            Else
                ' Start index is (page - 1) * RecPerAPage; page 2 with RecPerAPage 20 starts at
                ' row 20.
                intObjectID = (intPage * intRecPerPage) - intRecPerPage + (intPage - 1)
            End If
            intEnd = intObjectID + intRecPerPage
            If intRecords < intEnd Then intEnd = intRecords - 1
            intCount = 1
            For X = intObjectID To intEnd
                ' Stops when X reaches the row count, which happens when the count equals the
                ' computed end exactly.
                If dtsData.Tables(0).Rows.Count = X Then Exit For
                intCount = intCount + 1
                strLink = "/cwadmin/admvar.aspx?DoAction=ModifyEnterprise&ProductID=" & component.openNull(dtsData.Tables(0).Rows(X).Item("ProductID")) & "&PortalID=" & component.intPortalID
                objStringBlock.Send(component.startRow(intCount))
                objStringBlock.Send(component.drawColumn(1, intCount, component.insCheckbox("ProductID", component.openNull(dtsData.Tables(0).Rows(X).Item("ProductID")))))
                objStringBlock.Send(component.drawColumn(2, intCount, component.openNull(dtsData.Tables(0).Rows(X).Item("ProductName")), False, , , strLink))
                objStringBlock.Send(component.drawColumn(3, intCount, component.Format_Currency(component.openNull(dtsData.Tables(0).Rows(X).Item("UnitPrice"))), , , , strLink))
                objStringBlock.Send(component.drawColumn(4, intCount, component.Format_Currency(component.openNull(dtsData.Tables(0).Rows(X).Item("RecurringPrice"))), , , , strLink))

                objStringBlock.Send(component.endRow())
            Next
            objStringBlock.Send(component.endTable())
            objStringBlock.Send(component.endForm())
            ' Page links keep DoAction=ManageEnterprise so paging returns to this list.
            objStringBlock.Send(component.PageList(intRecords, intRecPerPage, intPage, "/cwadmin/admvar.aspx?DoAction=ManageEnterprise&PortalID=" & component.intPortalID & "&", ""))
        End If
        dtsData.Dispose()
        strContent = objStringBlock.HTMLsource
        Return strContent
    End Function
    ''' <summary>
    ''' Admin list of support options (ModelNumber "Support6"), built like ADM_VAR_Addons; rows open
    ''' DoAction=ModifySupport and the delete action is DeleteSupport.
    ''' </summary>
    Public Function ADM_VAR_Support() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim intPage As Integer = 0
        Dim intCount As Integer = 0
        Dim intRecPerPage As Integer = 0
        Dim intObjectID As Integer
        Dim intPages As Integer = 0
        Dim intRecords As Integer = 0
        Dim intEnd As Integer = 0
        Dim strLink As String = ""
        Dim arrFilter As New ArrayList()
        Dim arrFilterValue As New ArrayList()
        Dim dtsData As New DataSet
        ' The "Support6" ModelNumber ties this list to ADM_VAR_Support_Save and USR_VAR_Support.
        dtsData = control.ExecuteSQL(1, "SELECT ProductID,ProductName,UnitPrice,RecurringPrice FROM ShopProducts WHERE ModuleID='" & GetModuleID & "' AND ModelNumber='Support6' ORDER BY ProductName")
        If dtsData.Tables(0).Rows.Count = 0 Then
            objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("No support options have been added.") & "</p>")
        Else
            objStringBlock.Send(component.startForm("/cwadmin/admvar.aspx?PortalID=" & component.intPortalID, "Support", "post"))
            arrFilter.Add("Delete support")
            arrFilterValue.Add("DeleteSupport")
            ' Posts DoAction=DeleteSupport with the checked ProductID boxes.
            objStringBlock.Send(component.drawFilterTable(arrFilter, arrFilterValue, "Support", False, "DoAction"))

            objStringBlock.Send(component.startTable(6))
            objStringBlock.Send(component.drawTitleBar("Manage Support Options", "4", "", True, "", True))
            objStringBlock.Send(component.startRow())
            objStringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            objStringBlock.Send(component.drawColumn(2, 0, "Description", True))
            objStringBlock.Send(component.drawColumn(3, 0, "Unit Price", True))
            objStringBlock.Send(component.drawColumn(4, 0, "Recurring Price", True))
            objStringBlock.Send(component.endRow())

            intPage = Val(component.Request("Page", True))
            ' RecPerAPage minus one, because the inclusive loop end adds the extra row back.
            intRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intRecords = dtsData.Tables(0).Rows.Count
            intPages = If(intRecPerPage > 0, intRecords / intRecPerPage, 0)
            If intRecords Mod 20 <> 0 Then intPages = intPages
            If intPage <= 1 Then
                intObjectID = 0 : intPage = 1
            Else
                ' With RecPerAPage 10 (intRecPerPage 9), page 4 starts at 4*9 - 9 + 3 = 30.
                intObjectID = (intPage * intRecPerPage) - intRecPerPage + (intPage - 1)
            End If
            intEnd = intObjectID + intRecPerPage
            If intRecords < intEnd Then intEnd = intRecords - 1
            intCount = 1
            For X = intObjectID To intEnd
                If dtsData.Tables(0).Rows.Count = X Then Exit For
                intCount = intCount + 1
                strLink = "/cwadmin/admvar.aspx?DoAction=ModifySupport&ProductID=" & component.openNull(dtsData.Tables(0).Rows(X).Item("ProductID")) & "&PortalID=" & component.intPortalID
                objStringBlock.Send(component.startRow(intCount))
                objStringBlock.Send(component.drawColumn(1, intCount, component.insCheckbox("ProductID", component.openNull(dtsData.Tables(0).Rows(X).Item("ProductID")))))
                objStringBlock.Send(component.drawColumn(2, intCount, component.openNull(dtsData.Tables(0).Rows(X).Item("ProductName")), , , , strLink))
                objStringBlock.Send(component.drawColumn(3, intCount, component.Format_Currency(component.openNull(dtsData.Tables(0).Rows(X).Item("UnitPrice"))), , , , strLink))
                objStringBlock.Send(component.drawColumn(4, intCount, component.Format_Currency(component.openNull(dtsData.Tables(0).Rows(X).Item("RecurringPrice"))), , , , strLink))
                objStringBlock.Send(component.endRow())
            Next
            objStringBlock.Send(component.endTable())
            objStringBlock.Send(component.endForm())
            ' Page links keep DoAction=ManageSupport.
            objStringBlock.Send(component.PageList(intRecords, intRecPerPage, intPage, "/cwadmin/admvar.aspx?DoAction=ManageSupport&PortalID=" & component.intPortalID & "&", ""))
        End If
        dtsData.Dispose()
        strContent = objStringBlock.HTMLsource
        Return strContent
    End Function
    ''' <summary>
    ''' Admin list of packages (ModelNumber "Package6"), built like ADM_VAR_Addons; rows open
    ''' DoAction=ModifyPackage and the delete action is DeletePackage.
    ''' </summary>
    Public Function ADM_VAR_Packages() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim intPage As Integer = 0
        Dim intCount As Integer = 0
        Dim intRecPerPage As Integer = 0
        Dim intObjectID As Integer
        Dim intPages As Integer = 0
        Dim intRecords As Integer = 0
        Dim intEnd As Integer = 0
        Dim strLink As String = ""
        Dim arrFilter As New ArrayList()
        Dim arrFilterValue As New ArrayList()
        Dim dtsData As New DataSet
        ' "Package6" matches what ADM_VAR_Packages_Save writes and what USR_VAR_Packages reads.
        dtsData = control.ExecuteSQL(1, "SELECT ProductID,ProductName,UnitPrice,RecurringPrice FROM ShopProducts WHERE ModuleID='" & GetModuleID & "' AND ModelNumber='Package6' ORDER BY ProductName")
        If dtsData.Tables(0).Rows.Count = 0 Then
            objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("No packages have been added.") & "</p>")
        Else
            objStringBlock.Send(component.startForm("/cwadmin/admvar.aspx?PortalID=" & component.intPortalID, "Package", "post"))
            arrFilter.Add("Delete package")
            arrFilterValue.Add("DeletePackage")
            ' Posts DoAction=DeletePackage with the checked ProductID boxes.
            objStringBlock.Send(component.drawFilterTable(arrFilter, arrFilterValue, "Package", False, "DoAction"))

            objStringBlock.Send(component.startTable(6))
            objStringBlock.Send(component.drawTitleBar("Manage Packages", "4", "", True, "", True))
            objStringBlock.Send(component.startRow())
            objStringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            objStringBlock.Send(component.drawColumn(2, 0, "Description", True))
            objStringBlock.Send(component.drawColumn(3, 0, "Unit Price", True))
            objStringBlock.Send(component.drawColumn(4, 0, "Recurring Price", True))
            objStringBlock.Send(component.endRow())

            intPage = Val(component.Request("Page", True))
            ' Paging values follow the same arithmetic as the addon list.
            intRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            intRecords = dtsData.Tables(0).Rows.Count
            intPages = If(intRecPerPage > 0, intRecords / intRecPerPage, 0)
            If intRecords Mod 20 <> 0 Then intPages = intPages
            If intPage <= 1 Then
                intObjectID = 0 : intPage = 1
            Else
                ' Start index is (page - 1) * RecPerAPage, as in the other lists.
                intObjectID = (intPage * intRecPerPage) - intRecPerPage + (intPage - 1)
            End If
            intEnd = intObjectID + intRecPerPage
            If intRecords < intEnd Then intEnd = intRecords - 1
            intCount = 1
            For X = intObjectID To intEnd
                ' Guards the case where the computed end equals the row count exactly.
                If dtsData.Tables(0).Rows.Count = X Then Exit For
                intCount = intCount + 1
                strLink = "/cwadmin/admvar.aspx?DoAction=ModifyPackage&ProductID=" & component.openNull(dtsData.Tables(0).Rows(X).Item("ProductID")) & "&PortalID=" & component.intPortalID
                objStringBlock.Send(component.startRow(intCount))
                objStringBlock.Send(component.drawColumn(1, intCount, component.insCheckbox("ProductID", component.openNull(dtsData.Tables(0).Rows(X).Item("ProductID")))))
                objStringBlock.Send(component.drawColumn(2, intCount, component.openNull(dtsData.Tables(0).Rows(X).Item("ProductName")), False, , , strLink))
                objStringBlock.Send(component.drawColumn(3, intCount, component.Format_Currency(component.openNull(dtsData.Tables(0).Rows(X).Item("UnitPrice"))), , , , strLink))
                objStringBlock.Send(component.drawColumn(4, intCount, component.Format_Currency(component.openNull(dtsData.Tables(0).Rows(X).Item("RecurringPrice"))), , , , strLink))
                objStringBlock.Send(component.endRow())
            Next
            objStringBlock.Send(component.endTable())
            objStringBlock.Send(component.endForm())
            ' Page links keep DoAction=ManagePackages.
            objStringBlock.Send(component.PageList(intRecords, intRecPerPage, intPage, "/cwadmin/admvar.aspx?DoAction=ManagePackages&PortalID=" & component.intPortalID & "&", ""))
        End If
        dtsData.Dispose()
        strContent = objStringBlock.HTMLsource
        Return strContent
    End Function
    ''' <summary>
    ''' Default pricing text used whenever Scripts has no 'VARPRC' row. Each entry is a
    ''' Hosted&lt;ID&gt; or Self&lt;ID&gt; tag, the same form the pricing save loop writes, and no
    ''' Info tags are included, so no module gets a more-info link until an admin saves URLs. Module
    ''' IDs with no tag here get an empty lookup.
    ''' </summary>
    Public Function ADM_Default_Pricing_XML() As String
        Dim objStringBlock As New StringBlock

        ' Hosted prices: one tag per module ID; the order of tags does not matter to a tag lookup.
        objStringBlock.Send("<Hosted49>4</Hosted49>")
        objStringBlock.Send("<Hosted35>6</Hosted35>")
        objStringBlock.Send("<Hosted31>9</Hosted31>")
        objStringBlock.Send("<Hosted61>5</Hosted61>")
        objStringBlock.Send("<Hosted20>8</Hosted20>")
        objStringBlock.Send("<Hosted44>9</Hosted44>")
        objStringBlock.Send("<Hosted37>10</Hosted37>")
        objStringBlock.Send("<Hosted46>5</Hosted46>")
        objStringBlock.Send("<Hosted9>4</Hosted9>")
        objStringBlock.Send("<Hosted13>5</Hosted13>")
        objStringBlock.Send("<Hosted14>4</Hosted14>")
        objStringBlock.Send("<Hosted57>4</Hosted57>")
        objStringBlock.Send("<Hosted40>5</Hosted40>")
        objStringBlock.Send("<Hosted56>4</Hosted56>")
        objStringBlock.Send("<Hosted48>7</Hosted48>")
        objStringBlock.Send("<Hosted19>3</Hosted19>")
        objStringBlock.Send("<Hosted27>7</Hosted27>")
        objStringBlock.Send("<Hosted18>7</Hosted18>")
        objStringBlock.Send("<Hosted47>4</Hosted47>")
        objStringBlock.Send("<Hosted28>7</Hosted28>")
        objStringBlock.Send("<Hosted52>6</Hosted52>")
        objStringBlock.Send("<Hosted60>20</Hosted60>")
        objStringBlock.Send("<Hosted51>4</Hosted51>")
        objStringBlock.Send("<Hosted32>11</Hosted32>")
        objStringBlock.Send("<Hosted43>2</Hosted43>")
        objStringBlock.Send("<Hosted50>4</Hosted50>")
        objStringBlock.Send("<Hosted45>6</Hosted45>")
        objStringBlock.Send("<Hosted7>8</Hosted7>")
        objStringBlock.Send("<Hosted36>5</Hosted36>")
        objStringBlock.Send("<Hosted55>4</Hosted55>")

        ' Self-installed prices for the same module IDs as the Hosted block above.
        objStringBlock.Send("<Self49>59</Self49>")
        objStringBlock.Send("<Self35>79</Self35>")
        objStringBlock.Send("<Self31>109</Self31>")
        objStringBlock.Send("<Self61>69</Self61>")
        objStringBlock.Send("<Self20>99</Self20>")
        objStringBlock.Send("<Self44>109</Self44>")
        objStringBlock.Send("<Self37>119</Self37>")
        objStringBlock.Send("<Self46>69</Self46>")
        objStringBlock.Send("<Self9>59</Self9>")
        objStringBlock.Send("<Self13>69</Self13>")
        objStringBlock.Send("<Self14>59</Self14>")
        objStringBlock.Send("<Self57>59</Self57>")
        objStringBlock.Send("<Self40>69</Self40>")
        objStringBlock.Send("<Self56>59</Self56>")
        objStringBlock.Send("<Self48>89</Self48>")
        objStringBlock.Send("<Self19>49</Self19>")
        objStringBlock.Send("<Self27>89</Self27>")
        objStringBlock.Send("<Self18>89</Self18>")
        objStringBlock.Send("<Self47>59</Self47>")
        objStringBlock.Send("<Self28>89</Self28>")
        objStringBlock.Send("<Self52>79</Self52>")
        objStringBlock.Send("<Self60>219</Self60>")
        objStringBlock.Send("<Self51>59</Self51>")
        objStringBlock.Send("<Self32>129</Self32>")
        objStringBlock.Send("<Self43>39</Self43>")
        objStringBlock.Send("<Self50>59</Self50>")
        objStringBlock.Send("<Self45>79</Self45>")
        objStringBlock.Send("<Self7>99</Self7>")
        objStringBlock.Send("<Self36>69</Self36>")
        objStringBlock.Send("<Self55>59</Self55>")
        ' The tags are returned back to back with nothing between them, unlike the saved text,
        ' which puts one tag per line.
        Return objStringBlock.HTMLsource
    End Function
    ''' <summary>
    ''' Add/edit form for a package. With a stored ProductID the fields are filled from that row;
    ''' otherwise the heading reads "Add Package" and the fields start blank. Besides name, setup
    ''' price, recurring price and cycle, a package stores its included modules in Description,
    ''' picked through GetModuleList and posted as ModuleIDs to DoAction=SavePackage.
    ''' </summary>
    Public Function ADM_VAR_Packages_Modify() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim strActHead As String = ""
        Dim strName As String = ""
        Dim strUnit As String = ""
        Dim strRecur As String = ""
        Dim strDesc As String = ""
        Dim strSel1 As String = ""
        Dim strSel3 As String = ""
        Dim strSel6 As String = ""
        Dim strSel12 As String = ""
        Dim dtsData As New DataSet
        ' The row is matched on ProductID and module only, not on ModelNumber; the ProductID value
        ' passes through FixWord before it is placed in the query.
        dtsData = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ProductID='" & component.FixWord(component.Request("ProductID", True)) & "' AND ModuleID='" & GetModuleID & "'")
        ' No matching row (including an empty or new ProductID) means add mode, and all field
        ' values stay as empty strings.
        If dtsData.Tables(0).Rows.Count = 0 Then
            strActHead = "Add Package"
        Else
            strActHead = "Edit Package"
            strName = component.openNull(dtsData.Tables(0).Rows(0).Item("ProductName"))
            strUnit = component.openNull(dtsData.Tables(0).Rows(0).Item("UnitPrice"))
            strRecur = component.openNull(dtsData.Tables(0).Rows(0).Item("RecurringPrice"))
            strDesc = component.openNull(dtsData.Tables(0).Rows(0).Item("Description"))
            ' Marks the stored billing cycle as selected. "1y", "6m" and "3m" match their options;
            ' anything else, including "1m", empty or null, selects "1 Month", so exactly one
            ' option is marked in edit mode.
            Select Case component.openNull(dtsData.Tables(0).Rows(0).Item("RecurringCycle"))
                Case "1y" : strSel12 = " selected=""selected"""
                Case "6m" : strSel6 = " selected=""selected"""
                Case "3m" : strSel3 = " selected=""selected"""
                Case Else : strSel1 = " selected=""selected"""
            End Select
        End If
        dtsData.Dispose()
        ' Verify_Form calls build one client-side check: the first call passes "START" and the
        ' last "END", so new checks must go between them or the generated Verify() will be
        ' incomplete.
        objStringBlock.Send(component.Verify_Form("frmPackages", "ProductName", "Package Name", "String", "START"))
        objStringBlock.Send(component.Verify_Form("frmPackages", "UnitPrice", "Recurring Price", "Integer", , , , , , , , True))
        ' Adds a step to the check using SelModules and GatherIDs for the ModuleIDs field; the
        ' module picker added by GetModuleList below has to match it.
        objStringBlock.Send(component.Verify_Form("frmPackages", "ModuleIDs", "", "", "", "SelModules", "GatherIDs"))
        ' "END" closes the check script; FieldsetButtons below calls Verify(), so the button
        ' depends on this sequence being complete.
        objStringBlock.Send(component.Verify_Form("frmPackages", "RecurringPrice", "Setup Price", "Integer", "END", , , , , , , True))
        objStringBlock.Send(component.startFieldset("/cwadmin/admvar.aspx?DoAction=SavePackage&PortalID=" & component.intPortalID, strActHead, "Packages"))
        ' Sends back the ProductID from the request as posted; an empty value makes the save
        ' routine obtain a new ID.
        objStringBlock.Send(component.insHidden("ProductID", component.Request("ProductID", True)))
        objStringBlock.Send(component.makeLabel("Package Name", True))
        objStringBlock.Send(component.insTextbox("ProductName", "200", "50", strName) & "<br/>")

        objStringBlock.Send(component.makeLabel("Setup Price"))
        objStringBlock.Send(component.insTextbox("UnitPrice", "200", "50", strUnit) & "<br/>")

        objStringBlock.Send(component.makeLabel("Recurring Price"))
        ' The cycle drop-down is written inline; its option values (1m, 3m, 6m, 1y) are the codes
        ' the Select Case above recognises.
        objStringBlock.Send(component.insTextbox("RecurringPrice", "80", "8", strRecur) & " " & component.LangText("every") & " <select name=""RecurringCycle"" class=""Dropdown"">")
        objStringBlock.Send("<option value=""1m""" & strSel1 & ">" & component.LangText("1 Month") & "</option>")
        objStringBlock.Send("<option value=""3m""" & strSel3 & ">" & component.LangText("3 Months") & "</option>")
        objStringBlock.Send("<option value=""6m""" & strSel6 & ">" & component.LangText("6 Months") & "</option>")
        objStringBlock.Send("<option value=""1y""" & strSel12 & ">" & component.LangText("1 Year") & "</option>")
        objStringBlock.Send("</select><br/>")

        objStringBlock.Send(component.makeLabel("Select additional modules included in this package", , , True, True))
        ' The stored Description is handed to the module picker so modules already in the package
        ' appear pre-selected.
        objStringBlock.Send(component.GetModuleList("Additional", strDesc, "frmPackages") & "<br/>")
        ' The submit button runs the Verify() function generated by the Verify_Form calls.
        objStringBlock.Send(component.FieldsetButtons("javascript:Verify()"))
        objStringBlock.Send(component.endFieldset())
        strContent = objStringBlock.HTMLsource
        Return strContent
    End Function
    ''' <summary>
    ''' Add/edit form for a support option: name, setup price and recurring price with cycle, posted
    ''' to DoAction=SaveSupport. It follows the package form without the module picker and without a
    ''' description field.
    ''' </summary>
    Public Function ADM_VAR_Support_Modify() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim strActHead As String = ""
        Dim strName As String = ""
        Dim strUnit As String = ""
        Dim strRecur As String = ""
        Dim strDesc As String = ""
        Dim strSel1 As String = ""
        Dim strSel3 As String = ""
        Dim strSel6 As String = ""
        Dim strSel12 As String = ""
        Dim dtsData As New DataSet
        ' Looks up by ProductID (passed through FixWord) and module only; ModelNumber is not
        ' checked here.
        dtsData = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ProductID='" & component.FixWord(component.Request("ProductID", True)) & "' AND ModuleID='" & GetModuleID & "'")
        If dtsData.Tables(0).Rows.Count = 0 Then
            strActHead = "Add Support Option"
        Else
            strActHead = "Edit Support Option"
            strName = component.openNull(dtsData.Tables(0).Rows(0).Item("ProductName"))
            strUnit = component.openNull(dtsData.Tables(0).Rows(0).Item("UnitPrice"))
            strRecur = component.openNull(dtsData.Tables(0).Rows(0).Item("RecurringPrice"))
            ' Same cycle mapping as the package form: unknown or empty codes fall to "1 Month".
            Select Case component.openNull(dtsData.Tables(0).Rows(0).Item("RecurringCycle"))
                Case "1y" : strSel12 = " selected=""selected"""
                Case "6m" : strSel6 = " selected=""selected"""
                Case "3m" : strSel3 = " selected=""selected"""
                Case Else : strSel1 = " selected=""selected"""
            End Select
        End If
        dtsData.Dispose()
        ' Three checks are generated, the first marked "START" and the last "END", forming the
        ' Verify() function the button calls.
        objStringBlock.Send(component.Verify_Form("frmSupport", "ProductName", "Plan Name", "String", "START"))
        objStringBlock.Send(component.Verify_Form("frmSupport", "UnitPrice", "Recurring Price", "Integer"))
        objStringBlock.Send(component.Verify_Form("frmSupport", "RecurringPrice", "Setup Price", "Integer", "END"))
        objStringBlock.Send(component.startFieldset("/cwadmin/admvar.aspx?DoAction=SaveSupport&PortalID=" & component.intPortalID, strActHead, "Support"))
        ' The posted ProductID, even if empty, is carried into the save request unchanged.
        objStringBlock.Send(component.insHidden("ProductID", component.Request("ProductID", True)))
        objStringBlock.Send(component.makeLabel("Plan Name", True))
        objStringBlock.Send(component.insTextbox("ProductName", "200", "50", strName) & "<br/>")

        objStringBlock.Send(component.makeLabel("Setup Price"))
        objStringBlock.Send(component.insTextbox("UnitPrice", "200", "50", strUnit) & "<br/>")

        objStringBlock.Send(component.makeLabel("Recurring Price"))
        objStringBlock.Send(component.insTextbox("RecurringPrice", "80", "8", strRecur) & " " & component.LangText("every") & " <select name=""RecurringCycle"" class=""Dropdown"">")
        objStringBlock.Send("<option value=""1m""" & strSel1 & ">" & component.LangText("1 Month") & "</option>")
        objStringBlock.Send("<option value=""3m""" & strSel3 & ">" & component.LangText("3 Months") & "</option>")
        objStringBlock.Send("<option value=""6m""" & strSel6 & ">" & component.LangText("6 Months") & "</option>")
        objStringBlock.Send("<option value=""1y""" & strSel12 & ">" & component.LangText("1 Year") & "</option>")
        ' The select is closed without a line break because the buttons follow straight after.
        objStringBlock.Send("</select>")
        objStringBlock.Send(component.FieldsetButtons("javascript:Verify()"))
        objStringBlock.Send(component.endFieldset())
        strContent = objStringBlock.HTMLsource
        Return strContent
    End Function
    ''' <summary>
    ''' Add/edit form for an enterprise option. Like the support form, but with a WYSIWYG
    ''' Description field named ProductDescription, pre-filled from the stored row and saved by
    ''' ADM_VAR_Enterprise_Save. Posts to DoAction=SaveEnterprise.
    ''' </summary>
    Public Function ADM_VAR_Enterprise_Modify() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim strActHead As String = ""
        Dim strName As String = ""
        Dim strUnit As String = ""
        Dim strRecur As String = ""
        Dim strDesc As String = ""
        Dim strSel1 As String = ""
        Dim strSel3 As String = ""
        Dim strSel6 As String = ""
        Dim strSel12 As String = ""
        Dim dtsData As New DataSet
        dtsData = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ProductID='" & component.FixWord(component.Request("ProductID", True)) & "' AND ModuleID='" & GetModuleID & "'")
        If dtsData.Tables(0).Rows.Count = 0 Then
            strActHead = "Add Enterprise Option"
        Else
            strActHead = "Edit Enterprise Option"
            strName = component.openNull(dtsData.Tables(0).Rows(0).Item("ProductName"))
            strUnit = component.openNull(dtsData.Tables(0).Rows(0).Item("UnitPrice"))
            strRecur = component.openNull(dtsData.Tables(0).Rows(0).Item("RecurringPrice"))
            ' Description is read only in edit mode; in add mode the editor starts empty.
            strDesc = component.openNull(dtsData.Tables(0).Rows(0).Item("Description"))
            Select Case component.openNull(dtsData.Tables(0).Rows(0).Item("RecurringCycle"))
                Case "1y" : strSel12 = " selected=""selected"""
                Case "6m" : strSel6 = " selected=""selected"""
                Case "3m" : strSel3 = " selected=""selected"""
                Case Else : strSel1 = " selected=""selected"""
            End Select
        End If
        dtsData.Dispose()
        objStringBlock.Send(component.Verify_Form("frmEnterprise", "ProductName", "Name", "String", "START"))
        objStringBlock.Send(component.Verify_Form("frmEnterprise", "UnitPrice", "Recurring Price", "Integer", , , , , , , , True))
        ' Adds a check on the WYSIWYG field between the START and END calls.
        objStringBlock.Send(component.Verify_Form("frmEnterprise", "ProductDescription", "Description", "WYSIWYG", , , , , , , , True))
        objStringBlock.Send(component.Verify_Form("frmEnterprise", "RecurringPrice", "Setup Price", "Integer", "END", , , , , , , True))
        objStringBlock.Send(component.startFieldset("/cwadmin/admvar.aspx?DoAction=SaveEnterprise&PortalID=" & component.intPortalID, strActHead, "Enterprise"))
        objStringBlock.Send(component.insHidden("ProductID", component.Request("ProductID", True)))

        objStringBlock.Send(component.makeLabel("Name", True))
        objStringBlock.Send(component.insTextbox("ProductName", "200", "50", strName) & "<br/>")

        objStringBlock.Send(component.makeLabel("Setup Price"))
        objStringBlock.Send(component.insTextbox("UnitPrice", "200", "50", strUnit) & "<br/>")

        objStringBlock.Send(component.makeLabel("Recurring Price"))
        objStringBlock.Send(component.insTextbox("RecurringPrice", "80", "8", strRecur) & " " & component.LangText("every") & " <select name=""RecurringCycle"" class=""Dropdown"">")
        objStringBlock.Send("<option value=""1m""" & strSel1 & ">" & component.LangText("1 Month") & "</option>")
        objStringBlock.Send("<option value=""3m""" & strSel3 & ">" & component.LangText("3 Months") & "</option>")
        objStringBlock.Send("<option value=""6m""" & strSel6 & ">" & component.LangText("6 Months") & "</option>")
        objStringBlock.Send("<option value=""1y""" & strSel12 & ">" & component.LangText("1 Year") & "</option>")
        objStringBlock.Send("</select><br/>")

        objStringBlock.Send(component.makeLabel("Description", , , True, True))
        ' The editor field is named ProductDescription, which is the request key the enterprise
        ' save reads into Description.
        objStringBlock.Send(component.insWYSIWYG("ProductDescription", "540", "300", "Enterprise", strDesc, True) & "<br/>")
        objStringBlock.Send(component.FieldsetButtons("javascript:Verify()"))
        objStringBlock.Send(component.endFieldset())

        strContent = objStringBlock.HTMLsource
        Return strContent
    End Function
    ''' <summary>
    ''' Add/edit form for an addon: name, setup price and recurring price with cycle, posted to
    ''' DoAction=SaveAddon. The layout matches the support form.
    ''' </summary>
    Public Function ADM_VAR_Addon_Modify() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim strActHead As String = ""
        Dim strName As String = ""
        Dim strUnit As String = ""
        Dim strRecur As String = ""
        Dim strDesc As String = ""
        Dim strSel1 As String = ""
        Dim strSel3 As String = ""
        Dim strSel6 As String = ""
        Dim strSel12 As String = ""
        Dim dtsData As New DataSet
        dtsData = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ProductID='" & component.FixWord(component.Request("ProductID", True)) & "' AND ModuleID='" & GetModuleID & "'")
        If dtsData.Tables(0).Rows.Count = 0 Then
            strActHead = "Add Addon"
        Else
            strActHead = "Edit Addon"
            strName = component.openNull(dtsData.Tables(0).Rows(0).Item("ProductName"))
            strUnit = component.openNull(dtsData.Tables(0).Rows(0).Item("UnitPrice"))
            strRecur = component.openNull(dtsData.Tables(0).Rows(0).Item("RecurringPrice"))
            Select Case component.openNull(dtsData.Tables(0).Rows(0).Item("RecurringCycle"))
                Case "1y" : strSel12 = " selected=""selected"""
                Case "6m" : strSel6 = " selected=""selected"""
                Case "3m" : strSel3 = " selected=""selected"""
                Case Else : strSel1 = " selected=""selected"""
            End Select
        End If
        dtsData.Dispose()
        ' Three generated checks, "START" first and "END" last; the button runs the resulting
        ' Verify().
        objStringBlock.Send(component.Verify_Form("frmAddon", "ProductName", "Addon Name", "String", "START"))
        objStringBlock.Send(component.Verify_Form("frmAddon", "UnitPrice", "Recurring Price", "Integer"))
        objStringBlock.Send(component.Verify_Form("frmAddon", "RecurringPrice", "Setup Price", "Integer", "END"))
        objStringBlock.Send(component.startFieldset("/cwadmin/admvar.aspx?DoAction=SaveAddon&PortalID=" & component.intPortalID, strActHead, "Addon"))
        ' An empty ProductID here leads the save routine to create a new ID.
        objStringBlock.Send(component.insHidden("ProductID", component.Request("ProductID", True)))
        objStringBlock.Send(component.makeLabel("Addon Name", True))
        objStringBlock.Send(component.insTextbox("ProductName", "200", "50", strName) & "<br/>")

        objStringBlock.Send(component.makeLabel("Setup Price"))
        objStringBlock.Send(component.insTextbox("UnitPrice", "200", "50", strUnit) & "<br/>")

        objStringBlock.Send(component.makeLabel("Recurring Price"))
        objStringBlock.Send(component.insTextbox("RecurringPrice", "80", "8", strRecur) & " " & component.LangText("every") & " <select name=""RecurringCycle"" class=""Dropdown"">")
        objStringBlock.Send("<option value=""1m""" & strSel1 & ">" & component.LangText("1 Month") & "</option>")
        objStringBlock.Send("<option value=""3m""" & strSel3 & ">" & component.LangText("3 Months") & "</option>")
        objStringBlock.Send("<option value=""6m""" & strSel6 & ">" & component.LangText("6 Months") & "</option>")
        objStringBlock.Send("<option value=""1y""" & strSel12 & ">" & component.LangText("1 Year") & "</option>")
        objStringBlock.Send("</select>")
        objStringBlock.Send(component.FieldsetButtons("javascript:Verify()"))
        objStringBlock.Send(component.endFieldset())
        strContent = objStringBlock.HTMLsource
        Return strContent
    End Function
    ''' <summary>
    ''' Saves a package from the posted form. A posted ProductID is reused; an empty one is replaced
    ''' by GetIdentity(). The record is keyed by ProductID plus ModelNumber "Package6", so the list
    ''' and the public page pick it up. Description is set from the posted ModuleIDs.
    ''' </summary>
    Public Sub ADM_VAR_Packages_Save()
        Dim strProductID As String = ""
        ' Request is read twice; any non-empty value, including one of only spaces, counts as an
        ' existing ID.
        If component.Request("ProductID", True) <> "" Then
            strProductID = component.Request("ProductID", True)
        Else
            ' The new ID is used both as the key and in the name/value set, so the record is
            ' written under it.
            strProductID = GetIdentity()
        End If
        ' The first argument names the fields filled from the request (ProductName, UnitPrice,
        ' RecurringPrice, RecurringCycle, PortalID). The next lists field names and values split
        ' by "|%|" around "|$$|": Description takes ModuleIDs, ModuleID takes GetModuleID, and
        ' CatID, SalePrice, the affiliate prices and ExcludeAffiliate take 0. The last set repeats
        ' ProductID and ModelNumber and adds DatePosted.
        component.UpdateRecord("ProductName,UnitPrice,RecurringPrice,RecurringCycle,PortalID", "ShopProducts", "ProductID,ModelNumber", strProductID & ",Package6", "Description|%|CatID|%|ModuleID|%|SalePrice|%|AffiliateUnitPrice|%|AffiliateRecurringPrice|%|ExcludeAffiliate|$$|" & component.Request("ModuleIDs", True) & "|%|0|%|" & GetModuleID & "|%|0|%|0|%|0|%|0", "ProductID|%|ModelNumber|%|DatePosted|$$|" & strProductID & "|%|Package6|%|" & Now())
    End Sub
    ''' <summary>
    ''' Saves a support option under ModelNumber "Support6"; the ID is reused or obtained from
    ''' GetIdentity() as in the package save.
    ''' </summary>
    Public Sub ADM_VAR_Support_Save()
        Dim strProductID As String = ""
        If component.Request("ProductID", True) <> "" Then
            strProductID = component.Request("ProductID", True)
        Else
            strProductID = GetIdentity()
        End If
        ' Same argument layout as the package save but without Description, so the support form
        ' has no description to store.
        component.UpdateRecord("ProductName,UnitPrice,RecurringPrice,RecurringCycle,PortalID", "ShopProducts", "ProductID,ModelNumber", strProductID & ",Support6", "CatID|%|ModuleID|%|SalePrice|%|AffiliateUnitPrice|%|AffiliateRecurringPrice|%|ExcludeAffiliate|$$|0|%|" & GetModuleID & "|%|0|%|0|%|0|%|0", "ProductID|%|ModelNumber|%|DatePosted|$$|" & strProductID & "|%|Support6|%|" & Now())
    End Sub
    ''' <summary>
    ''' Saves an enterprise option under ModelNumber "Enter6", reusing or creating the ID as the
    ''' other save routines do.
    ''' </summary>
    Public Sub ADM_VAR_Enterprise_Save()
        Dim strProductID As String = ""
        If component.Request("ProductID", True) <> "" Then
            strProductID = component.Request("ProductID", True)
        Else
            strProductID = GetIdentity()
        End If
        ' Description takes the posted ProductDescription from the WYSIWYG field; the other fixed
        ' values match the package save.
        component.UpdateRecord("ProductName,UnitPrice,RecurringPrice,RecurringCycle,PortalID", "ShopProducts", "ProductID,ModelNumber", strProductID & ",Enter6", "Description|%|CatID|%|ModuleID|%|SalePrice|%|AffiliateUnitPrice|%|AffiliateRecurringPrice|%|ExcludeAffiliate|$$|" & component.Request("ProductDescription", True) & "|%|0|%|" & GetModuleID & "|%|0|%|0|%|0|%|0", "ProductID|%|ModelNumber|%|DatePosted|$$|" & strProductID & "|%|Enter6|%|" & Now())
    End Sub
    ''' <summary>
    ''' Saves an addon under ModelNumber "Addon6", reusing or creating the ID as the other save
    ''' routines do.
    ''' </summary>
    Public Sub ADM_VAR_Addon_Save()
        Dim strProductID As String = ""
        If component.Request("ProductID", True) <> "" Then
            strProductID = component.Request("ProductID", True)
        Else
            strProductID = GetIdentity()
        End If
        ' No Description is written; the fixed fields and the DatePosted set match the support
        ' save.
        component.UpdateRecord("ProductName,UnitPrice,RecurringPrice,RecurringCycle,PortalID", "ShopProducts", "ProductID,ModelNumber", strProductID & ",Addon6", "CatID|%|ModuleID|%|SalePrice|%|AffiliateUnitPrice|%|AffiliateRecurringPrice|%|ExcludeAffiliate|$$|0|%|" & GetModuleID & "|%|0|%|0|%|0|%|0", "ProductID|%|ModelNumber|%|DatePosted|$$|" & strProductID & "|%|Addon6|%|" & Now())
    End Sub
    ''' <summary>
    ''' Public table of support options with name, long price text and an add-to-cart button per
    ''' row. Returns an empty string when there are no "Support6" products.
    ''' </summary>
    Public Function USR_VAR_Support() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim intCount As Integer = 0
        Dim dtsData As New DataSet
        dtsData = control.ExecuteSQL(1, "SELECT ProductID,ProductName,UnitPrice,RecurringCycle,RecurringPrice FROM ShopProducts WHERE ModuleID='" & GetModuleID & "' AND ModelNumber='Support6' ORDER BY ProductName")
        ' The whole table is drawn only when rows exist, so the page shows nothing rather than an
        ' empty table.
        If dtsData.Tables(0).Rows.Count > 0 Then
            objStringBlock.Send(component.startTable(GetModuleID))
            objStringBlock.Send(component.startRow())
            objStringBlock.Send(component.drawColumn(1, 0, "Product Name", True))
            objStringBlock.Send(component.drawColumn(2, 0, "Pricing", True))
            objStringBlock.Send(component.drawColumn(3, 0, "Add to Cart", True))
            objStringBlock.Send(component.endRow())
            For Each DR As DataRow In dtsData.Tables(0).Rows
                objStringBlock.Send(component.startRow())
                ' intCount is never changed in this method, so every data row passes 0 as its row
                ' number.
                objStringBlock.Send(component.drawColumn(1, intCount, component.openNull(DR("ProductName")), , , , , , , , True))
                ' Pricing_Long_Price gets the setup price, the recurring price and the cycle code;
                ' Val turns null or blank prices into 0.
                objStringBlock.Send(component.drawColumn(2, intCount, component.Pricing_Long_Price(Val(component.openNull(DR("UnitPrice"))), Val(component.openNull(DR("RecurringPrice"))), component.openNull(DR("RecurringCycle"))), , , , , , , , True))
                ' Add_Cart builds the button target from the product ID and GetModuleID.
                objStringBlock.Send(component.drawColumn(3, intCount, component.InsButton("Add to Cart", component.Add_Cart(component.openNull(DR("ProductID")), GetModuleID)), , , , , , , , True))
                objStringBlock.Send(component.endRow())
            Next
            objStringBlock.Send(component.endTable())
        End If
        dtsData.Dispose()
        strContent = objStringBlock.HTMLsource
        Return strContent
    End Function
    ''' <summary>
    ''' Public grid of enterprise options, two per table row, each cell showing name, price text,
    ''' description and an add-to-cart button. Returns an empty string when there are no "Enter6"
    ''' products.
    ''' </summary>
    Public Function USR_VAR_Enterprise() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim intCount As Integer = 0
        Dim dtsData As New DataSet
        dtsData = control.ExecuteSQL(1, "SELECT ProductID,ProductName,UnitPrice,RecurringPrice,RecurringCycle,Description FROM ShopProducts WHERE ModuleID='" & GetModuleID & "' AND ModelNumber='Enter6' ORDER BY ProductName")
        If dtsData.Tables(0).Rows.Count > 0 Then
            ' Plain table markup is written here instead of the startTable helper, so the
            ' two-per-row layout can be controlled by hand.
            objStringBlock.Send("<table width=""350"">")
            For Each DR As DataRow In dtsData.Tables(0).Rows
                ' Even positions (0, 2, 4...) open a new row, so each row holds two cells.
                If intCount Mod 2 = 0 Then objStringBlock.Send("<tr class=""TableBody1"">")
                objStringBlock.Send("<td valign=""top"" width=""275"">")
                objStringBlock.Send("<b>" & component.openNull(DR("ProductName")) & "</b><br/>")
                objStringBlock.Send(component.Pricing_Long_Price(Val(component.openNull(DR("UnitPrice"))), Val(component.openNull(DR("RecurringPrice"))), component.openNull(DR("RecurringCycle"))))
                ' Description is emitted as stored, which keeps the HTML produced by the WYSIWYG
                ' editor.
                objStringBlock.Send("<br/>" & component.openNull(DR("Description")))
                objStringBlock.Send("<br/>" & component.InsButton("Add to Cart", component.Add_Cart(component.openNull(DR("ProductID")), GetModuleID)))
                objStringBlock.Send("</td>")
                ' Odd positions close the row after their cell, pairing it with the cell before.
                If intCount Mod 2 = 1 Then objStringBlock.Send("</tr>")
                intCount = intCount + 1
            Next
            ' With an odd item count the last row has one cell and was never closed. Example: 3
            ' items open rows at 0 and 2, close after 1, end with intCount 3, and this line closes
            ' the second row.
            If intCount Mod 2 = 1 Then objStringBlock.Send("</tr>")
            objStringBlock.Send("</table>")
            objStringBlock.Send("<br/>")
        End If
        dtsData.Dispose()
        strContent = objStringBlock.HTMLsource
        Return strContent
    End Function
    ''' <summary>
    ''' Public grid of packages in the same two-per-row layout as USR_VAR_Enterprise. Instead of
    ''' showing Description as text, it treats it as the comma-separated list of included module IDs
    ''' and prints each module's translated name.
    ''' </summary>
    Public Function USR_VAR_Packages() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim intCount As Integer = 0
        Dim strModArr As String()
        Dim strDesc As String = ""
        Dim dtsData As New DataSet
        strModArr = Nothing
        dtsData = control.ExecuteSQL(1, "SELECT ProductID,ProductName,UnitPrice,RecurringCycle,RecurringPrice,Description FROM ShopProducts WHERE ModuleID='" & GetModuleID & "' AND ModelNumber='Package6' ORDER BY ProductName")
        If dtsData.Tables(0).Rows.Count > 0 Then
            objStringBlock.Send("<table width=""350"" class=""Table"">")
            For Each DR As DataRow In dtsData.Tables(0).Rows
                If intCount Mod 2 = 0 Then objStringBlock.Send("<tr class=""TableBody1"">")
                strDesc = ""
                ' Description holds the module list saved from ModuleIDs; an empty Description
                ' splits into one empty element.
                strModArr = Split(component.openNull(DR("Description")), ",")
                For F = 0 To UBound(strModArr)
                    ' Pipes are removed and the rest parsed with Val before the name lookup.
                    ' Example: "|12|,|30|" becomes 12 and 30, giving two translated names with a
                    ' line break after each. An empty element becomes 0.
                    strDesc = strDesc & component.LangText(component.Get_Mod_Name(Val(Replace(strModArr(F), "|", "")))) & "<br/>"
                Next
                objStringBlock.Send("<td valign=""top"" width=""275"">")
                objStringBlock.Send("<b>" & component.openNull(DR("ProductName")) & "</b><br/>")
                objStringBlock.Send(component.Pricing_Long_Price(Val(component.openNull(DR("UnitPrice"))), Val(component.openNull(DR("RecurringPrice"))), component.openNull(DR("RecurringCycle"))))
                ' strDesc is reset for each package above, so names do not carry over between
                ' cells.
                objStringBlock.Send("<br/>" & strDesc)
                objStringBlock.Send("<br/>" & component.InsButton("Add to Cart", component.Add_Cart(component.openNull(DR("ProductID")), GetModuleID)))
                objStringBlock.Send("</td>")
                If intCount Mod 2 = 1 Then objStringBlock.Send("</tr>")
                intCount = intCount + 1
            Next
            If intCount Mod 2 = 1 Then objStringBlock.Send("</tr>")
            objStringBlock.Send("</table>")
            objStringBlock.Send("<br/>")
        End If
        dtsData.Dispose()
        strContent = objStringBlock.HTMLsource
        Return strContent
    End Function
    ''' <summary>
    ''' Order form for a reseller package. It builds client-side checks, personal and site fields
    ''' pre-filled from the current user, a choice between self-installed and hosted pricing, and
    ''' one checkbox per additional module whose value holds both of its prices. Embedded script
    ''' keeps the hidden Price field and the visible total in step with the choices, and the
    ''' Continue button sets DoAction=AddPortal before posting to addcart.aspx.
    ''' </summary>
    Public Function USR_VAR_Purchase() As String
        Dim objStringBlock As New StringBlock
        Dim strContent As String
        Dim strMod As String()
        Dim strName As String()
        Dim strPricing As String = ""
        Dim intCount As Integer = 0
        Dim intMid As Integer = 0
        strMod = Nothing
        strName = Nothing
        ' IDs and names must line up index for index: the names build the checkbox names and
        ' labels, and the IDs select the price tags.
        strMod = Split(component.GetModuleArray("Additional", "IDs"), ",")
        strName = Split(component.GetModuleArray("Additional", "Names"), ",")
        Dim dtsData As New DataSet
        ' Same pricing text source and default fallback as the public pricing table, so the
        ' checkbox prices match what that table shows.
        dtsData = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='VARPRC'")
        If dtsData.Tables(0).Rows.Count = 0 Then
            strPricing = ADM_Default_Pricing_XML()
        Else
            strPricing = component.openNull(dtsData.Tables(0).Rows(0).Item("ScriptText"))
        End If
        dtsData.Dispose()
        '--- Start Form
        objStringBlock.Send(component.Verify_Form("frmCreditCard", "Username", "Username", , "START"))
        ' The Username check passed "START" just above; the field checks continue here and the
        ' DomainName check at the end passes "END".
        objStringBlock.Send(component.Verify_Form("frmCreditCard", "Password", "Password"))
        objStringBlock.Send(component.Verify_Form("frmCreditCard", "PasswordRe", "Confirm Password"))
        objStringBlock.Send(component.Verify_Form("frmCreditCard", "FirstName", "First Name"))
        objStringBlock.Send(component.Verify_Form("frmCreditCard", "LastName", "Last Name"))
        objStringBlock.Send(component.Verify_Form("frmCreditCard", "StreetAddress", "Street Address"))
        objStringBlock.Send(component.Verify_Form("frmCreditCard", "City", "City"))
        objStringBlock.Send(component.Verify_Form("frmCreditCard", "PostalCode", "Postal Code"))
        objStringBlock.Send(component.Verify_Form("frmCreditCard", "PhoneNumber", "Phone Number"))
        objStringBlock.Send(component.Verify_Form("frmCreditCard", "EmailAddress", "Email Address", "Email"))
        ' "END" completes the Verify() script that the Continue button calls before submitting.
        objStringBlock.Send(component.Verify_Form("frmCreditCard", "DomainName", "Domain Name", "Domain", "END", , , , , , True, True))
        ' The form is named frmCreditCard; the generated script and the Verify_Form calls all
        ' refer to fields by that name.
        objStringBlock.Send(component.startForm("addcart.aspx", "frmCreditCard"))
        ' DoAction starts without a value and is set to "AddPortal" by the Continue button only
        ' after Verify() passes.
        objStringBlock.Send(component.insHidden("DoAction"))

        objStringBlock.Send("<table width=""90%"" border=""0"" align=""center"" cellpadding=""2"" cellspacing=""1"" class=""Table"">")
        objStringBlock.Send("<tr class=""TableTitle"">")
        objStringBlock.Send("<td align=""center"" colspan=""2""><b>" & component.LangText("Personal Information") & "</b></td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("Username") & "</b></td>")
        objStringBlock.Send("<td>" & component.insTextbox("Username", "200", "100") & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("Password") & "</b></td>")
        objStringBlock.Send("<td>" & component.insPassword("Password", "200", "100") & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("Confirm Password") & "</b></td>")
        objStringBlock.Send("<td>" & component.insPassword("PasswordRe", "200", "100") & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("First Name") & "</b></td>")
        objStringBlock.Send("<td>" & component.insTextbox("FirstName", "200", "100", component.GetUserInformation("FirstName")) & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("Last Name") & "</b></td>")
        objStringBlock.Send("<td>" & component.insTextbox("LastName", "200", "100", component.GetUserInformation("LastName")) & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("Email Address") & "</b></td>")
        objStringBlock.Send("<td>" & component.insTextbox("EmailAddress", "200", "100", component.GetUserInformation("EmailAddress")) & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("Street Address") & "</b></td>")
        objStringBlock.Send("<td>" & component.insTextbox("StreetAddress", "200", "100", component.GetUserInformation("StreetAddress")) & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("City/Town") & "</b></td>")
        objStringBlock.Send("<td>" & component.insTextbox("City", "200", "100", component.GetUserInformation("City")) & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("State/Province") & "</b></td>")
        objStringBlock.Send("<td>" & component.insStateList(component.GetUserInformation("State"), component.GetUserInformation("Country"), "200") & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("Postal Code") & "</b></td>")
        objStringBlock.Send("<td>" & component.insTextbox("PostalCode", "200", "100", component.GetUserInformation("ZipCode")) & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("Country") & "</b></td>")
        objStringBlock.Send("<td>" & component.insCountryList(component.GetUserInformation("Country"), "frmCreditCard", "200", "Country") & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("Phone Number") & "</b></td>")
        objStringBlock.Send("<td>" & component.insTextbox("PhoneNumber", "200", "100", component.GetUserInformation("PhoneNumber")) & "</td>")
        objStringBlock.Send("</tr><tr class=""TableTitle"">")
        objStringBlock.Send("<td align=""center"" colspan=""2""><b>" & component.LangText("Website Information") & "</b></td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("Domain Name") & "</b></td>")
        ' The domain field is pre-filled from a DomainName request value, so a domain chosen on an
        ' earlier page carries over.
        objStringBlock.Send("<td>" & component.insTextbox("DomainName", "200", "100", component.Request("DomainName", True)) & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138""><b>" & component.LangText("Self-Installed / ASP") & "</b></td>")
        ' Each radio's value is the base price itself (Val of the setting), not an option code;
        ' the script tells the two apart by comparing the checked value with the hosted price.
        objStringBlock.Send("<td>" & component.insRadio("SASP", CStr(Val(component.Setup(GetModuleID, "VARSIPrice"))), "", " onclick=""updateInstall('SELF')""") & " " & component.LangText("Self-Installed") & "<br/>")
        ' Hosted is checked at first, matching the initial total and the Price hidden field, which
        ' both start at the hosted price.
        objStringBlock.Send(component.insRadio("SASP", CStr(Val(component.Setup(GetModuleID, "VARASPPrice"))), " checked=""checked""", " onclick=""updateInstall('ASP')""") & " " & component.LangText("ASP / Hosted") & "</td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td colspan=""2""><table width=""100%""><tr><td width=""50%"">")
        ' Index of the last module; the modules are shared between two columns around intMid.
        intCount = UBound(strMod)
        ' "/" gives a fraction and the assignment rounds it to an Integer, with halves going to
        ' the even number. With 30 modules the last index is 29, 14.5 rounds to 14, and each
        ' column gets 15 modules; a last index of 7 gives 3.5, which rounds to 4.
        intMid = intCount / 2
        For X = 0 To intMid
            ' The checkbox name is the module name with spaces and hyphens changed to underscores
            ' and then passed through ReplaceSpecial. Its value is "self,hosted", for example
            ' "59,4", and the script reads index 0 or 1 of that pair.
            objStringBlock.Send(component.insCheckbox(component.ReplaceSpecial(Replace(Replace(strName(X), " ", "_"), "-", "_")), Val(component.ParseXML("Self" & strMod(X), strPricing)) & "," & Val(component.ParseXML("Hosted" & strMod(X), strPricing)), , , " onclick=""updatePrice()""") & " " & strName(X) & "<br/>")
        Next
        objStringBlock.Send("</td><td width=""50%"">")
        ' Right column starts after intMid, so every module appears in exactly one column.
        For Y = intMid + 1 To intCount
            objStringBlock.Send(component.insCheckbox(component.ReplaceSpecial(Replace(Replace(strName(Y), " ", "_"), "-", "_")), Val(component.ParseXML("Self" & strMod(Y), strPricing)) & "," & Val(component.ParseXML("Hosted" & strMod(Y), strPricing)), , , " onclick=""updatePrice()""") & " " & strName(Y) & "<br/>")
        Next
        objStringBlock.Send("</td></tr></table></td>")
        objStringBlock.Send("</tr><tr class=""TableBody2"">")
        objStringBlock.Send("<td valign=""top"" align=""right"" width=""138"">")
        ' The setup-price label is written only when both the hosted price and the VARASPSETUP
        ' setting are above zero; the script toggles it through idSetup1.
        If Val(component.Setup(GetModuleID, "VARASPPrice")) > 0 And Val(component.Setup(GetModuleID, "VARASPSETUP")) > 0 Then
            objStringBlock.Send("<span id=""idSetup1""><b>" & component.LangText("Setup Price") & "</b><br/></span>")
        End If
        objStringBlock.Send("<b>" & component.LangText("Total Price") & "</b></td>")
        objStringBlock.Send("<td>")
        If Val(component.Setup(GetModuleID, "VARASPPrice")) > 0 And Val(component.Setup(GetModuleID, "VARASPSETUP")) > 0 Then
            objStringBlock.Send("<span id=""idSetup2"">" & component.Format_Currency(component.Setup(GetModuleID, "VARASPSETUP")) & "<br/></span>")
        End If
        ' The starting total shows the hosted monthly price, which matches the default radio
        ' choice; the formatted price is wrapped in "~~" inside the text given to LangText.
        objStringBlock.Send("<span id=""idTotal"">" & component.LangText("~~" & component.Format_Currency(component.Setup(GetModuleID, "VARASPPrice")) & "~~ / month") & "</span></td>")
        objStringBlock.Send("</tr><tr>")
        ' Submits only when Verify() returns true, and sets DoAction first so addcart.aspx
        ' receives "AddPortal".
        objStringBlock.Send("<td colspan=""2"" align=""center"">" & component.InsButton("Continue", "javascript:if(Verify()){document.frmCreditCard.DoAction.value='AddPortal';document.frmCreditCard.submit()}") & "</td>")
        objStringBlock.Send("</tr></table>")
        ' SetupPrice is posted as the number parsed from VARASPSETUP whichever install type is
        ' chosen.
        objStringBlock.Send(component.insHidden("SetupPrice", CStr(Val(component.Setup(GetModuleID, "VARASPSETUP")))))
        ' Price starts at the hosted price and is rewritten by the script; Item and ModuleID tell
        ' addcart.aspx what is being bought.
        objStringBlock.Send(component.insHidden("Price", CStr(Val(component.Setup(GetModuleID, "VARASPPrice")))) & component.insHidden("Item", "Reseller Package") & component.insHidden("ModuleID", CStr(GetModuleID)))
        objStringBlock.Send(component.endForm())
        objStringBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")

        '---- Function to calculate and update the prices
        objStringBlock.Send("var x;")
        objStringBlock.Send("var arrMods=new Array();")
        ' The module array is filled only when VARIndMods is not "No"; otherwise it stays empty
        ' and ticking modules does not change the total.
        If component.Setup(GetModuleID, "VARIndMods") <> "No" Then
            For F = 0 To UBound(strMod)
                ' Each entry points at the checkbox built above for the same index, using the same
                ' name conversion, so names must stay in step between the two places.
                objStringBlock.Send("arrMods[" & F & "]=document.frmCreditCard." & component.ReplaceSpecial(Replace(Replace(strName(F), " ", "_"), "-", "_")) & ";")
            Next
        End If
        ' Returns the value of the checked radio in a group, the value of a lone radio if it is
        ' checked, or "" when nothing is checked or the object is absent.
        objStringBlock.Send("function getCheckedValue(radioObj) {")
        objStringBlock.Send("if(!radioObj)")
        objStringBlock.Send("return """";")
        objStringBlock.Send("var radioLength = radioObj.length;")
        objStringBlock.Send("if(radioLength == undefined)")
        objStringBlock.Send("if(radioObj.checked)")
        objStringBlock.Send("return radioObj.value;")
        objStringBlock.Send("else")
        objStringBlock.Send("return """";")
        objStringBlock.Send("for(var i = 0; i < radioLength; i++) {")
        objStringBlock.Send("if(radioObj[i].checked) {")
        objStringBlock.Send("return radioObj[i].value;")
        objStringBlock.Send("}")
        objStringBlock.Send("}")
        objStringBlock.Send("return """";")
        objStringBlock.Send("}")
        ' Recomputes the total: start from the chosen base price, then add each ticked module's
        ' self or hosted price, store the sum in Price and refresh the display.
        objStringBlock.Send("function updatePrice(){")
        objStringBlock.Send("var arrPrice = '';")
        ' The base price is the checked SASP radio's value, which is the numeric price itself.
        objStringBlock.Send("var intTotPrice = parseInt(getCheckedValue(document.frmCreditCard.SASP));")
        objStringBlock.Send("var doASP = '0';")
        ' The hosted price is written into the script as a literal; a base equal to it selects
        ' index 1 (hosted) of each module's price pair, anything else selects index 0 (self).
        objStringBlock.Send("if(intTotPrice == '" & Val(component.Setup(GetModuleID, "VARASPPrice")) & "'){doASP = '1'}else{doASP = '0'}")
        ' Hosted hides nothing; self-installed hides the setup-price label and amount. Each call
        ' sits in try/catch because the spans exist only when a setup price was rendered.
        objStringBlock.Send("if(doASP == '0'){")
        objStringBlock.Send("try{document.getElementById('idSetup1').style.display='none';}catch(e){}")
        objStringBlock.Send("try{document.getElementById('idSetup2').style.display='none';}catch(e){}")
        objStringBlock.Send("}else{")
        objStringBlock.Send("try{document.getElementById('idSetup1').style.display='';}catch(e){}")
        objStringBlock.Send("try{document.getElementById('idSetup2').style.display='';}catch(e){}")
        objStringBlock.Send("}")
        ' Walks every module checkbox reference; only ticked ones add to the total.
        objStringBlock.Send("for (x in arrMods)")
        objStringBlock.Send("{")
        objStringBlock.Send("if(arrMods[x].checked == true)")
        objStringBlock.Send("{")
        ' Splits the "self,hosted" value, for example "59,4", into two strings.
        objStringBlock.Send("arrPrice = arrMods[x].value.split(',');")
        ' Example: hosted base 30 and a ticked module "59,4" give 30 + 4 = 34; with the
        ' self-installed base 199 the same module gives 199 + 59 = 258.
        objStringBlock.Send("intTotPrice=(parseInt(intTotPrice)+parseInt(arrPrice[doASP]));")
        objStringBlock.Send("}}")
        ' The computed total goes into the hidden Price field, so the posted price follows the
        ' ticked modules.
        objStringBlock.Send("document.frmCreditCard.Price.value=intTotPrice;")
        objStringBlock.Send("updateTotals();")
        objStringBlock.Send("}")

        ' Shows Price as "$" + value + ".00", adding " / month" only when the hosted radio is
        ' checked.
        objStringBlock.Send("function updateTotals(){")
        objStringBlock.Send("document.getElementById('idTotal').innerHTML='$'+document.frmCreditCard.Price.value+'.00';")
        ' Same comparison with the literal hosted price as updatePrice uses to decide which price
        ' list applies.
        objStringBlock.Send("if(getCheckedValue(document.frmCreditCard.SASP)=='" & Val(component.Setup(GetModuleID, "VARASPPrice")) & "'){document.getElementById('idTotal').innerHTML='$'+document.frmCreditCard.Price.value+'.00 / month';}")
        objStringBlock.Send("}")

        ' Runs when the install radio changes: sets Price to that option's base price, then
        ' updatePrice recomputes the total with the ticked modules so the display matches the new
        ' choice.
        objStringBlock.Send("function updateInstall(strOpt){")
        objStringBlock.Send("if(strOpt == 'ASP')")
        objStringBlock.Send("{")
        objStringBlock.Send("document.frmCreditCard.Price.value='" & Val(component.Setup(GetModuleID, "VARASPPrice")) & "';")
        objStringBlock.Send("}")
        objStringBlock.Send("if(strOpt == 'SELF')")
        objStringBlock.Send("{")
        objStringBlock.Send("document.frmCreditCard.Price.value='" & Val(component.Setup(GetModuleID, "VARSIPrice")) & "';")
        objStringBlock.Send("}")
        ' updatePrice reads the base from the radio, not from Price, so the value written just
        ' above is replaced by the full total straight away.
        objStringBlock.Send("updatePrice();")
        objStringBlock.Send("}</script>")

        strContent = objStringBlock.HTMLsource
        Return strContent
    End Function
#End Region

End Class
