''' <summary>
''' Builds the admin HTML pages for a shop cart's tax table and payment-gateway settings, and
''' applies edits to both. The constructor creates a database helper (control) and a helper of HTML,
''' request and language utilities (component), and every method shares them. Each page method
''' collects markup in a StringBlock and returns its HTMLsource. Tax rows live in TaxCalculator:
''' ADM_Taxes_Main lists them with edit links and checkboxes, ADM_Taxes_Modify shows or saves one
''' row and then returns the list, and ADM_Taxes_Delete removes each ID in the comma-separated TaxID
''' request value. Gateway settings are stored as one XML string under the script name GATEWAYS and
''' read back to fill the form.
''' </summary>
Public Class clsShopCart

	Private control As clsDBOpen
	Private component As clsFunctions
	''' <summary>
	''' Passed to startTable when the tax list grid is opened.
	''' </summary>
	Private Const GetModuleID As Long = 995

	''' <summary>
	''' Both helpers are built once per instance, so every method reads the request and portal
	''' values through the same component.
	''' </summary>
	Public Sub New()
		control = New clsDBOpen()
		component = New clsFunctions()
	End Sub

    ''' <summary>
    ''' Returns either a localized "no taxes" paragraph or a form holding a four-column grid, with
    ''' rows ordered by State.
    ''' </summary>
    Public Function ADM_Taxes_Main() As String
        Dim blockHTML As StringBlock = New StringBlock
        Dim strHREF As String = ""
        Dim colSearches As New ArrayList
        Dim colSearchesKey As New ArrayList
        Dim intCount As Integer = 0
        Dim data As DataSet = New DataSet
        ' The empty DataSet from the line above is replaced by the query result, and only its
        ' first table is read.
        data = control.ExecuteSQL(1, "SELECT * FROM TaxCalculator ORDER BY State")
        ' When there are no rows, only the message is returned, with no form and no delete option.
        If data.Tables(0).Rows.Count = 0 Then
            blockHTML.Send("<p class=""errorMsg"">" & component.LangText("No taxes have been added.", True) & "</p>")
        Else
            blockHTML.Send(component.startForm("/cwadmin/admshopcart.aspx?PortalID=" & component.intPortalID, "ShopMallList"))
            ' colSearches and colSearchesKey are parallel lists: the label "Delete taxes" at index
            ' 0 pairs with the key "DeleteTaxes" at index 0, so an entry added to one list needs a
            ' matching entry in the other.
            colSearches.Add("Delete taxes")
            colSearchesKey.Add("DeleteTaxes")
            blockHTML.Send(component.drawFilterTable(colSearches, colSearchesKey, "ShopMallList"))
            blockHTML.Send(component.startTable(GetModuleID))
            ' "4" matches the four columns drawn below.
            blockHTML.Send(component.drawTitleBar("Manage Taxes", "4"))
            blockHTML.Send(component.startRow())
            ' The header checkbox calls boxcheck with true or false to set every checkbox in the
            ' form, which includes the TaxID box on each row.
            blockHTML.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            blockHTML.Send(component.drawColumn(2, 0, "Tax Name"))
            blockHTML.Send(component.drawColumn(3, 0, "Percentage"))
            blockHTML.Send(component.drawColumn(4, 0, "State/Province"))
            blockHTML.Send(component.endRow())
            For Each drow As DataRow In data.Tables(0).Rows
                ' The count starts at 0 and is raised before use, so data rows are numbered 1, 2,
                ' 3 while the header row passes 0.
                intCount = intCount + 1
                ' Each text cell links to the TaxModify action for this row's ID and the current
                ' portal. The checkbox cell gets no link.
                strHREF = "/cwadmin/admshopcart.aspx?DoAction=TaxModify&TaxID=" & component.openNull(drow("ID")) & "&PortalID=" & component.intPortalID
                blockHTML.Send(component.startRow(intCount))
                ' All row checkboxes share the name TaxID, which matches the comma split in
                ' ADM_Taxes_Delete.
                blockHTML.Send(component.drawColumn(1, intCount, component.insCheckbox("TaxID", component.openNull(drow("ID"))), False))
                blockHTML.Send(component.drawColumn(2, intCount, component.openNull(drow("TaxName")), False, , , strHREF))
                ' The percent sign is added for display only. The edit form shows the stored value
                ' without it.
                blockHTML.Send(component.drawColumn(3, intCount, component.openNull(drow("TaxPercent")) & "%", False, , , strHREF))
                blockHTML.Send(component.drawColumn(4, intCount, component.openNull(drow("State")), False, , , strHREF))
                blockHTML.Send(component.endRow())
            Next
            blockHTML.Send(component.endTable())
            blockHTML.Send(component.endForm())
        End If
        ' Reached on both branches, so the DataSet is disposed whether or not rows were found.
        data.Dispose()
        Return blockHTML.HTMLsource
    End Function


    ''' <summary>
    ''' When DoAction is GatewaySave, the posted fields are rebuilt into XML and saved before the
    ''' load below, so the form then shows the values just saved.
    ''' </summary>
    Public Function ADM_Gateways_Main() As String
        Dim blockHTML As StringBlock = New StringBlock
        Dim strXML As String = ""
        Dim colSearches As New ArrayList
        Dim colSearchesKey As New ArrayList
        If component.Request("DoAction", True) = "GatewaySave" Then
            ' The string is a run of sibling sections with no single root. Each value is
            ' HTML-encoded so characters such as < or & cannot break the tags that ParseXML reads
            ' later; for example "A&B" is stored as "A&amp;B". The whole string replaces the
            ' earlier one, so a field left blank is saved as empty.
            strXML = "<AuthorizeNet>"
            strXML &= "<Login>" & clsEncoding.HTMLEncode(component.Request("ANLogin", True)) & "</Login>"
            strXML &= "<TransactionKey>" & clsEncoding.HTMLEncode(component.Request("ANTransactionKey", True)) & "</TransactionKey>"
            strXML &= "</AuthorizeNet>"
            ' PayPal
            strXML &= "<PayPal>"
            strXML &= "<EmailAddress>" & clsEncoding.HTMLEncode(component.Request("PPEmail", True)) & "</EmailAddress>"
            strXML &= "</PayPal>"
            ' Google Checkout
            strXML &= "<Google>"
            strXML &= "<MerchantId>" & clsEncoding.HTMLEncode(component.Request("GCMerchantId", True)) & "</MerchantId>"
            strXML &= "</Google>"
            ' eSelect Plus
            strXML &= "<eSelect>"
            strXML &= "<APIToken>" & clsEncoding.HTMLEncode(component.Request("ESPAPI", True)) & "</APIToken>"
            strXML &= "<StoreID>" & clsEncoding.HTMLEncode(component.Request("ESPStoreID", True)) & "</StoreID>"
            strXML &= "</eSelect>"
            ' Check/Money Order
            strXML &= "<CheckPayment>"
            strXML &= "<EmailTo>" & clsEncoding.HTMLEncode(component.Request("CMEmailTo", True)) & "</EmailTo>"
            strXML &= "<Address>" & clsEncoding.HTMLEncode(component.Request("CMAddress", True)) & "</Address>"
            strXML &= "<Instructions>" & clsEncoding.HTMLEncode(component.Request("CMInstructions", True)) & "</Instructions>"
            strXML &= "</CheckPayment>"
            ' SSL
            strXML &= "<SSL>"
            strXML &= "<SSLServer>" & clsEncoding.HTMLEncode(component.Request("SSLServer", True)) & "</SSLServer>"
            strXML &= "<SSLHeader>" & clsEncoding.HTMLEncode(component.Request("SSLHeader", True)) & "</SSLHeader>"
            strXML &= "<SSLFooter>" & clsEncoding.HTMLEncode(component.Request("SSLFooter", True)) & "</SSLFooter>"
            strXML &= "</SSL>"
            ' Multisafepay
            strXML &= "<MultiSafePay>"
            strXML &= "<AccountID>" & clsEncoding.HTMLEncode(component.Request("MSPAccountID", True)) & "</AccountID>"
            strXML &= "<SiteID>" & clsEncoding.HTMLEncode(component.Request("MSPSiteID", True)) & "</SiteID>"
            strXML &= "<SiteCode>" & clsEncoding.HTMLEncode(component.Request("MSPSiteCode", True)) & "</SiteCode>"
            strXML &= "</MultiSafePay>"
            ' Save the XML
            component.Scripts_Save("GATEWAYS", strXML, "Payment Gateways", "", "", "", "|0|")
        End If
        ' Reads the same GATEWAYS key, which on a plain view returns the XML saved on an earlier
        ' visit.
        strXML = component.Load_Script("GATEWAYS")
        blockHTML.Send(component.startFieldset("/cwadmin/admshopcart.aspx?DoAction=GatewaySave", "Payment Gateways", "Gateways"))
        blockHTML.Send(component.makeLabel("PayPal Email"))
        ' ParseXML is nested: the inner call takes a section and the outer call takes the field
        ' inside it, so each field is looked up only within its own section.
        blockHTML.Send(component.insTextbox("PPEmail", "200", "200", component.ParseXML("EmailAddress", component.ParseXML("PayPal", strXML))) & "<br/>")
        blockHTML.Send(component.makeLabel("Authorize.Net Login"))
        blockHTML.Send(component.insTextbox("ANLogin", "200", "200", component.ParseXML("Login", component.ParseXML("AuthorizeNet", strXML))) & "<br/>")
        blockHTML.Send(component.makeLabel("Authorize.Net Transaction Key"))
        blockHTML.Send(component.insTextbox("ANTransactionKey", "200", "200", component.ParseXML("TransactionKey", component.ParseXML("AuthorizeNet", strXML))) & "<br/>")
        blockHTML.Send(component.makeLabel("Google Checkout Merchant ID"))
        blockHTML.Send(component.insTextbox("GCMerchantId", "200", "200", component.ParseXML("MerchantId", component.ParseXML("Google", strXML))) & "<br/>")
        blockHTML.Send(component.makeLabel("eSelect Plus API Token"))
        blockHTML.Send(component.insTextbox("ESPAPI", "200", "200", component.ParseXML("APIToken", component.ParseXML("eSelect", strXML))) & "<br/>")
        blockHTML.Send(component.makeLabel("eSelect Plus Store ID"))
        blockHTML.Send(component.insTextbox("ESPStoreID", "200", "200", component.ParseXML("StoreID", component.ParseXML("eSelect", strXML))) & "<br/>")
        blockHTML.Send(component.makeLabel("Check/Money Order Email Payments To"))
        blockHTML.Send(component.insTextbox("CMEmailTo", "200", "200", component.ParseXML("EmailTo", component.ParseXML("CheckPayment", strXML))) & "<br/>")
        blockHTML.Send(component.makeLabel("Check/Money Order Mail to Address"))
        blockHTML.Send(component.insTextarea("CMAddress", "200", "50", component.ParseXML("Address", component.ParseXML("CheckPayment", strXML))) & "<br/>")
        blockHTML.Send(component.makeLabel("Check/Money Order Payment Instructions"))
        ' Of all the fields, only Instructions goes through HTMLDecode before it is placed in its
        ' textarea. The others go to their controls as read from the XML.
        blockHTML.Send(component.insTextarea("CMInstructions", "200", "50", clsEncoding.HTMLDecode(component.ParseXML("Instructions", component.ParseXML("CheckPayment", strXML)))) & "<br/>")
        ' SSL
        blockHTML.Send(component.makeLabel("SSL Server"))
        blockHTML.Send(component.insTextbox("SSLServer", "200", "200", component.ParseXML("SSLServer", component.ParseXML("SSL", strXML))) & "<br/>")
        blockHTML.Send(component.makeLabel("SSL Server Header"))
        blockHTML.Send(component.insTextarea("SSLHeader", "200", "130", component.ParseXML("SSLHeader", component.ParseXML("SSL", strXML))) & "<br/>")
        blockHTML.Send(component.makeLabel("SSL Server Footer"))
        blockHTML.Send(component.insTextarea("SSLFooter", "200", "130", component.ParseXML("SSLFooter", component.ParseXML("SSL", strXML))) & "<br/>")
        ' Multisafepay
        blockHTML.Send(component.makeLabel("MultiSafepay Account ID"))
        blockHTML.Send(component.insTextbox("MSPAccountID", "200", "200", component.ParseXML("AccountID", component.ParseXML("MultiSafePay", strXML))) & "<br/>")
        blockHTML.Send(component.makeLabel("MultiSafepay Site ID"))
        blockHTML.Send(component.insTextbox("MSPSiteID", "200", "200", component.ParseXML("SiteID", component.ParseXML("MultiSafePay", strXML))) & "<br/>")
        blockHTML.Send(component.makeLabel("MultiSafepay Site Code"))
        blockHTML.Send(component.insTextbox("MSPSiteCode", "200", "200", component.ParseXML("SiteCode", component.ParseXML("MultiSafePay", strXML))) & "<br/>")
        ' The Save button submits frmGateways by script, which posts to the GatewaySave URL given
        ' to startFieldset.
        blockHTML.Send(component.FieldsetButtons("javascript:document.frmGateways.submit()", False, "Save"))
        blockHTML.Send(component.endFieldset())
        Return blockHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Serves both the add/edit form and its save, depending on DoAction.
    ''' </summary>
    Public Function ADM_Taxes_Modify() As String
        Dim blockHTML As StringBlock = New StringBlock
        Dim HTMLout As String = ""
        Dim strTaxName As String = ""
        Dim strTaxPercent As String = ""
        Dim strState As String = ""
        If component.Request("DoAction", True) = "TaxSave" Then
            ' The field list, table name, key column ID and posted TaxID go to UpdateRecord. The
            ' names TaxName and TaxPercent match the form's textboxes. After the save, the list
            ' page is returned instead of the form.
            component.UpdateRecord("TaxName,TaxPercent,State", "TaxCalculator", "ID", component.Request("TaxID", True), "")
            Return ADM_Taxes_Main()
        Else
            Dim data As DataSet = New DataSet
            ' The posted TaxID is passed through FixWord and quoted. A missing or unknown ID gives
            ' no rows, so the form is titled "Add Tax" and its fields start empty.
            data = control.ExecuteSQL(1, "SELECT * FROM TaxCalculator WHERE ID='" & component.FixWord(component.Request("TaxID", True)) & "'")
            If data.Tables(0).Rows.Count = 0 Then
                HTMLout = "Add Tax"
            Else
                HTMLout = "Edit Tax"
                strTaxName = component.openNull(data.Tables(0).Rows(0).Item("TaxName"))
                strTaxPercent = component.openNull(data.Tables(0).Rows(0).Item("TaxPercent"))
                strState = component.openNull(data.Tables(0).Rows(0).Item("State"))
            End If
            data.Dispose()
            ' These two calls build the client-side Verify routine used by the Save button. The
            ' first passes START and checks TaxName as a String, and the second passes END and
            ' checks TaxPercent as an Integer.
            blockHTML.Send(component.Verify_Form("frmTaxes", "TaxName", "Tax Name", "String", "START", "", "", "Verify", False))
            blockHTML.Send(component.Verify_Form("frmTaxes", "TaxPercent", "Percentage", "Integer", "END", "", "", "Verify", False))
            blockHTML.Send(component.startForm("/cwadmin/admshopcart.aspx?DoAction=TaxSave&PortalID=" & component.intPortalID, "frmTaxes"))
            ' The hidden TaxID carries the edited ID through the post, so the save updates that
            ' same row.
            blockHTML.Send(component.insHidden("TaxID", component.Request("TaxID", True)))
            blockHTML.Send("<table align=""center"" class=""Table"">")
            blockHTML.Send("<tr class=""TableTitle"">")
            blockHTML.Send("<td colspan=""2"" align=""center""><b>" & component.LangText(HTMLout, True) & "</b></td>")
            blockHTML.Send("</tr><tr class=""TableBody1"">")
            blockHTML.Send("<td width=""100""><b>" & component.LangText("Tax Name", True) & "</b></td>")
            blockHTML.Send("<td>" & component.insTextbox("TaxName", "200", "50", strTaxName) & "</td>")
            blockHTML.Send("</tr><tr class=""TableBody1"">")
            blockHTML.Send("<td width=""100""><b>" & component.LangText("Percentage", True) & "</b></td>")
            blockHTML.Send("<td>" & component.insTextbox("TaxPercent", "60", "6", strTaxPercent) & "</td>")
            blockHTML.Send("</tr><tr class=""TableBody1"">")
            blockHTML.Send("<td><b>" & component.LangText("State/Province", True) & "</b></td>")
            ' The state list is drawn with the stored state passed in, along with "us" and a width
            ' of "200".
            blockHTML.Send("<td>" & component.insStateList(strState, "us", "200") & "</td>")
            blockHTML.Send("</tr><tr class=""TableBody1"">")
            blockHTML.Send("<td colspan=""2"" align=""center"">")
            blockHTML.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " ")
            blockHTML.Send(component.InsButton("Save", "javascript:Verify()") & "</td>")
            blockHTML.Send("</tr></table>")
            blockHTML.Send(component.endForm())
            Return blockHTML.HTMLsource
        End If
    End Function

    ''' <summary>
    ''' Splits the posted TaxID on commas and runs one DELETE for each element; for example "3,7"
    ''' deletes ID '3' and then ID '7'. An empty value splits into one empty element, which gives
    ''' one DELETE for ID ''.
    ''' </summary>
    Public Sub ADM_Taxes_Delete()
        Dim taxlist() As String = Split(component.Request("TaxID", True), ",")
        For i As Integer = 0 To UBound(taxlist)
            ' ExecuteSQL is called with 0 here and its return value is ignored, unlike the reads
            ' above, which pass 1 and use the DataSet.
            control.ExecuteSQL(0, "DELETE FROM TaxCalculator WHERE ID='" & component.FixWord(taxlist(i)) & "'")
        Next
    End Sub

End Class
