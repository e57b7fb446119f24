' Builds the HTML for a module's filter panel, which sits inside a parent page and pushes its
' values into that page's frmApplyFilter form. Filter_Layout reads the module's comma-separated
' list of filter field names and walks it twice. The first pass writes a client-side applyFilter
' script that copies each field into the parent form and submits it to the module page. The second
' pass writes the matching input controls in frmFilter. Both passes switch on the same names, so
' each value the script reads has a control behind it, and Filter_Label supplies captions for
' plain text boxes.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI

Public Class clsFilters
	Private component As clsFunctions = New clsFunctions

	Public Function Filter_Layout(ByVal iModuleID As Long, ByVal strTitle As String) As String
		Dim sb As New StringBlock
		Dim strModulePage As String = ""
		Dim iCount As Integer
		Dim filterfields() As String = Nothing

		' The login check runs before the field list is read or any markup is built.
		component.RequireLogin("2")
		' The order of names in this list sets the order of both the script assignments and the
		' rendered controls.
		filterfields = Split(component.Filter_Module_Array(iModuleID), ",")
		strModulePage = component.Filter_Module_Page(iModuleID)

		sb.Send(component.GetCategoryJavascript)
		sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
		sb.Send("function applyFilter()")
		sb.Send("{")

		' First pass: one JavaScript assignment per field, copying from frmFilter into the
		' parent's frmApplyFilter.
		For iCount = 0 To UBound(filterfields)
			If filterfields(iCount) = "fPortalIDs" Then
				' Portal, page and activity pickers are multi-selects, so their values go through
				' GatherIDs instead of a single .value.
				sb.Send("parent.document.frmApplyFilter.fPortalIDs.value = GatherIDs(document.frmFilter.PortalIDs);")
			ElseIf filterfields(iCount) = "fPageIDs" Then
				sb.Send("parent.document.frmApplyFilter.fPageIDs.value = GatherIDs(document.frmFilter.SelPages);")
			ElseIf filterfields(iCount) = "fCatID" Then
				sb.Send("parent.document.frmApplyFilter.fCatID.value = document.frmFilter.fCatID.value;")
			ElseIf filterfields(iCount) = "fActType" Then
                   sb.Send("parent.document.frmApplyFilter.fActType.value = GatherIDs(document.frmFilter.SelActType);")
               ElseIf filterfields(iCount) = "fDateRange" Or filterfields(iCount) = "fOrderDate" Then
                   ' Date fields come from two boxes named with suffixes 1 and 2, joined with
                   ' '||'; for example, fOrderDate1 = "a" and fOrderDate2 = "b" give "a||b".
                   sb.Send("parent.document.frmApplyFilter." & filterfields(iCount) & ".value = document.frmFilter." & filterfields(iCount) & "1.value+'||'+document.frmFilter." & filterfields(iCount) & "2.value;")
			Else
                   ' Any name not handled above is copied from a frmFilter control with exactly
                   ' the same name, so the second pass must render one under that name.
                   sb.Send("parent.document.frmApplyFilter." & filterfields(iCount) & ".value = document.frmFilter." & filterfields(iCount) & ".value;")
			End If
		Next

           ' PortalID is appended with "&" rather than "?", so the module page string must already
           ' carry a query part.
           sb.Send("parent.document.frmApplyFilter.action='" & strModulePage & "&PortalID=" & component.intPortalID & "';")
		sb.Send("parent.document.frmApplyFilter.submit();")
		sb.Send("}")
		sb.Send("</script>")
		sb.Send("<table width=""100%"" cellpadding=""0"" cellspacing=""0"">")
		sb.Send("<tr class=""TableTitle"">")
		sb.Send("<td>" & component.LangText(strTitle) & "</td>")
		' The close icon empties the parent's filterDropdown element, which removes this panel
		' from the page.
		sb.Send("<td align=""right""><img align=""absmiddle"" style=""cursor:Pointer"" src=""" & component.GetDirValue("ImageDir", True) & "admin/close.gif"" onclick=""parent.document.getElementById('filterDropdown').innerHTML=''""></td>")
		sb.Send("</tr>")
		sb.Send("</table>")
           sb.Send("<br/>")
           ' The form action is "#" because frmFilter is never submitted itself; applyFilter
           ' submits the parent form instead.
           sb.Send(component.startForm("#", "frmFilter", "post"))

		' Second pass: renders the control each script line above expects, using the same names.
		For iCount = 0 To UBound(filterfields)
			If filterfields(iCount) = "fPortalIDs" Then
				sb.Send(component.insHidden("fPortalIDs", ""))
				sb.Send(component.GetPortalList("|0|", "frmFilter", True) & "<br/>")
			ElseIf filterfields(iCount) = "fPageIDs" Then
				sb.Send(component.insHidden("fPageIDs", ""))
				sb.Send(component.GetPagesList("", "frmFilter") & "<br/>")
			ElseIf filterfields(iCount) = "fCatIDs" Then
				sb.Send(component.makeLabel("Category Search"))
				sb.Send(component.insHidden("fCatIDs", ""))
				sb.Send(component.GetCategoryList("") & "<br/>")
			ElseIf filterfields(iCount) = "fCatID" Then
				sb.Send(component.insHidden("fCatID", ""))
				sb.Send(component.Category_Select_Dropdown(iModuleID, "", "frmFilter", "fCatID"))
			ElseIf filterfields(iCount) = "fApproved" Or filterfields(iCount) = "fAvailable" Then
				sb.Send(component.makeLabel("Approved"))
				sb.Send("<select name=""" & filterfields(iCount) & """ style=""width:150px;"">")
				sb.Send("<option value=""1"">" & component.LangText("Yes") & "</option>")
				sb.Send("<option value=""0"">" & component.LangText("No") & "</option>")
				sb.Send("</select><br/>")
               ElseIf filterfields(iCount) = "fOrderStatus" Then
                   sb.Send(component.makeLabel("Order Status"))
                   sb.Send("<select name=""" & filterfields(iCount) & """ style=""width:150px;"">")
                   ' The empty-valued "All" option is first, so it is selected by default.
                   sb.Send("<option value="""">" & component.LangText("All") & "</option>")
                   sb.Send("<option value=""0"">" & component.LangText("Not Paid") & "</option>")
                   sb.Send("<option value=""1"">" & component.LangText("Paid") & "</option>")
                   sb.Send("<option value=""2"">" & component.LangText("Shipped (All)") & "</option>")
                   sb.Send("<option value=""3"">" & component.LangText("Shipped (Partial)") & "</option>")
                   sb.Send("<option value=""4"">" & component.LangText("Shipped (Multiple Packages)") & "</option>")
                   sb.Send("<option value=""5"">" & component.LangText("Temporarity Out of Stock") & "</option>")
                   sb.Send("<option value=""6"">" & component.LangText("Shipment Returned") & "</option>")
                   sb.Send("<option value=""7"">" & component.LangText("Back Order") & "</option>")
                   sb.Send("<option value=""8"">" & component.LangText("Voided") & "</option>")
                   sb.Send("</select><br/>")
               ElseIf filterfields(iCount) = "fDateRange" Or filterfields(iCount) = "fOrderDate" Then
                   sb.Send(component.makeLabel("Date Range"))
                   ' The suffixes 1 and 2 here match the names the date script line reads.
                   sb.Send(component.insTextbox(filterfields(iCount) & "1", "80", "20") & " " & component.insTextbox(filterfields(iCount) & "2", "80", "20") & "<br/>")
               ElseIf filterfields(iCount) = "fActType" Then
                   sb.Send(component.insHidden("fActType", ""))
                   sb.Send(component.Activity_List_Selection("", "frmFilter") & "<br/>")
               Else
                   ' Fallback: a captioned 150-wide text box whose name equals the field name,
                   ' which the script's default branch reads.
                   sb.Send(component.makeLabel(Filter_Label(filterfields(iCount))))
                   sb.Send(component.insTextbox(filterfields(iCount), "150", "100") & "<br/>")
               End If
           Next

           sb.Send("<p align=""center"">" & component.InsButton("Apply", "javascript:applyFilter()") & "</p>")
           sb.Send(component.endForm)
           Filter_Layout = sb.HTMLsource()
       End Function

       ''' <summary>
       ''' Maps known field names to captions; any other name loses its first character, so "fCity"
       ''' becomes "City", and a name of length 0 or 1 yields an empty caption.
       ''' </summary>
       Private Function Filter_Label(ByVal strFieldName As String) As String
           Dim strTemp As String = ""

           Select Case strFieldName
               Case "fCatID" : strTemp = "Category"
               Case "fPageID" : strTemp = "Page"
               Case "fPortalIDs" : strTemp = "Portal"
               Case "fPostalCode" : strTemp = "Postal Code"
               Case "fFirstName" : strTemp = "First Name"
               Case "fLastName" : strTemp = "Last Name"
               Case "fEmailAddress" : strTemp = "Email Address"
               Case "fTypeID" : strTemp = "Type"
               Case "fPayPal" : strTemp = "PayPal Email"
               Case "fWebsiteURL" : strTemp = "Website URL"
               Case "fSiteURL" : strTemp = "Site URL"
               Case "fCompanyName" : strTemp = "Company Name"
               Case "fLinkName" : strTemp = "Link Name"
               Case "fProductName" : strTemp = "Product Name"
               Case "fBlogName" : strTemp = "Blog Name"
               Case "fDatePosted" : strTemp = "Date Posted"
               Case "fBusinessName" : strTemp = "Business Name"
               Case "fCourseName" : strTemp = "Course Name"
               Case "fNewsletName" : strTemp = "Newsletter Name"
               Case "fListName" : strTemp = "List Name"
               Case "fUserID" : strTemp = "User Name"
               Case Else
                   If Len(strFieldName) > 1 Then
                       strTemp = Microsoft.VisualBasic.Right(strFieldName, Len(strFieldName) - 1)
                   End If
           End Select

           Filter_Label = strTemp
       End Function
   End Class
