' Builds the HTML for a real estate search form and, on a first visit, optional blocks of newest
' listings. USR_RState_Main appends markup to a StringBlock through repeated Send calls and
' returns the accumulated HTMLsource, so it writes nothing to the response itself. The form posts
' to realestate.aspx with DoAction=Search, and Location, Miles and PostalCode are refilled from
' the current request so a redrawn form keeps those choices. component.Setup values decide which
' property-type checkboxes appear, whether the region picker and radius search are shown, and
' which newest-listing blocks follow the form.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI

Partial Public Class clsRealEstate

    ''' <summary>
    ''' Returns the complete markup as one string. Every field name used below becomes a posted key
    ''' for the DoAction=Search request.
    ''' </summary>
    Function USR_RState_Main() As String
        Dim Block As New StringBlock
        ' At most one of these six flags gets the selected attribute. The others stay empty, so
        ' their option tags render unchanged.
        Dim Selected_5 As String = ""
        Dim Selected_10 As String = ""
        Dim Selected_25 As String = ""
        Dim Selected_50 As String = ""
        Dim Selected_100 As String = ""
        Dim Selected_ANY As String = ""

        ' Matching is exact string comparison on the posted Miles value. For example, Miles=25
        ' sets Selected_25, while a missing value, "ANY", "30" or "025" all fall to Case Else and
        ' preselect Any.
        Select Case component.Request("Miles", True)
            Case "5"
                Selected_5 = " selected=""selected"""

            Case "10"
                Selected_10 = " selected=""selected"""

            Case "25"
                Selected_25 = " selected=""selected"""

            Case "50"
                Selected_50 = " selected=""selected"""

            Case "100"
                Selected_100 = " selected=""selected"""

            Case Else
                Selected_ANY = " selected=""selected"""

        End Select

        With Block
            .Send("<center><div style=""text-align:left;width:300px"">")

            ' The form name frmSearchClassifieds is also used by the Search button's javascript
            ' submit and passed to USR_Search_All_Canterbury, so all three must change together.
            .Send(component.startForm("realestate.aspx?DoAction=Search", "frmSearchClassifieds", "post", False, "", ""))

            .Send("<b>" & component.LangText("Location", True) & "</b><br/>")
            ' Prefilling from the request keeps the typed location after a search posts back to
            ' this form.
            .Send(component.insTextbox("Location", "295", "200", component.Request("Location", True), "Textbox", "", "", "", "", "") & "<br/>")

            .Send("<table width=""100%"" cellpadding=""0"" cellspacing=""0""><tr>")
            ' The example hint shows only when the site language is en-us or empty. IIf evaluates
            ' both branches, so LangText runs even when the hint is hidden.
            .Send("<td>" & IIf(UCase(component.GetSiteLanguage()) = "EN-US" Or UCase(component.GetSiteLanguage()) = "", component.LangText("Examples: las vegas, nv 90210", True), "") & "</td>")
            .Send("<td align=""right"">" & component.InsButton("Search", "javascript:document.frmSearchClassifieds.submit()", "", "", "", "", "") & "</td>")
            .Send("</tr></table><br/>")

            .Send("<b>" & component.LangText("Price Range", True) & "</b><br/>")
            ' Both price boxes always render empty, so unlike Location they lose their values
            ' after a search.
            .Send(component.insTextbox("StartPrice", "90", "100", "", "Textbox", "", "", "", "", "") & " " & component.LangText("to", True) & " " & component.insTextbox("EndPrice", "90", "100", "", "Textbox", "", "", "", "", "") & "<br/><br/>")

            .Send("<b>" & component.LangText("Property Types", True) & "</b><br/>")
            ' In nz mode the list shows fourteen checkboxes valued 1 to 14, all checked by
            ' default. Otherwise the Buy and Rent radios head two groups whose checkboxes all
            ' share the name PropertyType, so the posted value lists every checked number
            ' whichever radio is selected.
            If component.Setup(991, "CompanyCountry") = "nz" Then
                .Send(component.insCheckbox("PropertyType", "1", "checked=""checked""", "", "") & " " & component.LangText("Apartment", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "2", "checked=""checked""", "", "") & " " & component.LangText("Business", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "3", "checked=""checked""", "", "") & " " & component.LangText("Coastal/Beach", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "4", "checked=""checked""", "", "") & " " & component.LangText("Commercial", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "5", "checked=""checked""", "", "") & " " & component.LangText("Home & Income", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "6", "checked=""checked""", "", "") & " " & component.LangText("House", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "7", "checked=""checked""", "", "") & " " & component.LangText("Lake/River", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "8", "checked=""checked""", "", "") & " " & component.LangText("Lifestyle", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "9", "checked=""checked""", "", "") & " " & component.LangText("Lifestyle Vacant", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "10", "checked=""checked""", "", "") & " " & component.LangText("Rural", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "11", "checked=""checked""", "", "") & " " & component.LangText("Section", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "12", "checked=""checked""", "", "") & " " & component.LangText("Townhouse", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "13", "checked=""checked""", "", "") & " " & component.LangText("Townhouse/Unit", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "14", "checked=""checked""", "", "") & " " & component.LangText("Unit", True) & "<br/>")

            Else
                ' PType defaults to Buy. It is posted separately from the PropertyType numbers.
                .Send(component.insRadio("PType", "Buy", "checked=""checked""", "") & " " & component.LangText("Buy", True) & "<br/>")

                .Send("<table style=""margin-left:10px;width:100%"">")
                .Send("<tr>")
                .Send("<td width=""50%"">")
                ' Default checked states are fixed here and are not restored from the request
                ' after a search.
                .Send(component.insCheckbox("PropertyType", "2", "checked=""checked""", "", "") & " " & component.LangText("Condo", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "3", "checked=""checked""", "", "") & " " & component.LangText("House", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "4", "", "", "") & " " & component.LangText("Land/Lot", True) & "<br/>")
                .Send("</td><td width=""50%"">")
                .Send(component.insCheckbox("PropertyType", "11", "", "", "") & " " & component.LangText("Commercial Land/Lot", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "12", "", "", "") & " " & component.LangText("Commercial Building", True) & "<br/>")
                .Send("</td>")
                .Send("</tr>")
                .Send("</table>")

                .Send(component.insRadio("PType", "Rent", "", "") & " " & component.LangText("Rent/Lease", True) & "<br/>")

                .Send("<table style=""margin-left:10px;width:100%"">")
                .Send("<tr>")
                .Send("<td width=""50%"">")
                .Send(component.insCheckbox("PropertyType", "1", "checked=""checked""", "", "") & " " & component.LangText("Appartment", True) & "<br/>")
                ' Value 3 also appears in the Buy group, so checking both House boxes posts 3
                ' twice.
                .Send(component.insCheckbox("PropertyType", "3", "checked=""checked""", "", "") & " " & component.LangText("House", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "14", "", "", "") & " " & component.LangText("Furnished Room", True) & "<br/>")
                .Send("</td><td width=""50%"">")
                .Send(component.insCheckbox("PropertyType", "5", "checked=""checked""", "", "") & " " & component.LangText("Town House", True) & "<br/>")
                .Send(component.insCheckbox("PropertyType", "13", "", "", "") & " " & component.LangText("Commercial Building", True) & "<br/>")
                .Send("</td>")
                .Send("</tr>")
                .Send("</table><br/>")
            End If


            ' Both conditions must hold: the country setting must be exactly "nz" and DefaultState
            ' exactly "All Canterbury". The form name is passed so the picker's output belongs to
            ' this form.
            If component.Setup(991, "CompanyCountry") = "nz" And component.Setup(997, "DefaultState") = "All Canterbury" Then
                .Send(USR_Search_All_Canterbury("frmSearchClassifieds", False))
            End If

            .Send("<table>")
            .Send("<tr>")
            .Send("<td><b>" & component.LangText("Beds", True) & "</b></td>")
            .Send("<td><b>" & component.LangText("Baths", True) & "</b></td>")
            .Send("</tr><tr>")
            ' Option values are minimum counts, and 0 stands for Any. No option is marked
            ' selected, so the dropdown resets to Any after each post.
            .Send("<td><select name=""Beds"" style=""width:65px"">")
            .Send("<option value=""0"">" & component.LangText("Any", True) & "</option>")
            .Send("<option value=""1"">" & component.LangText("~~1~~+", True) & "</option>")
            .Send("<option value=""2"">" & component.LangText("~~2~~+", True) & "</option>")
            .Send("<option value=""3"">" & component.LangText("~~3~~+", True) & "</option>")
            .Send("<option value=""4"">" & component.LangText("~~4~~+", True) & "</option>")
            .Send("<option value=""5"">" & component.LangText("~~5~~+", True) & "</option>")
            .Send("</select></td>")
            .Send("<td><select name=""Baths"" style=""width:65px"">")
            .Send("<option value=""0"">" & component.LangText("Any", True) & "</option>")
            .Send("<option value=""1"">" & component.LangText("~~1~~+", True) & "</option>")
            ' Bath values include half steps such as 1.5, so the posted Baths value is not always
            ' a whole number.
            .Send("<option value=""1.5"">" & component.LangText("~~1.5~~+", True) & "</option>")
            .Send("<option value=""2"">" & component.LangText("~~2~~+", True) & "</option>")
            .Send("<option value=""2.5"">" & component.LangText("~~2.5~~+", True) & "</option>")
            .Send("<option value=""3"">" & component.LangText("~~3~~+", True) & "</option>")
            .Send("<option value=""3.5"">" & component.LangText("~~3.5~~+", True) & "</option>")
            .Send("<option value=""4"">" & component.LangText("~~4~~+", True) & "</option>")
            .Send("</select></td>")
            .Send("</tr>")
            .Send("</table><br/>")


            ' The radius block is hidden only when SearchRadius is exactly "No". Any other value,
            ' including an empty one, shows it.
            If component.Setup(3, "SearchRadius") <> "No" Then
                .Send("<b>" & component.LangText("Radius Search (USA ONLY)", True) & "</b><br/>")
                .Send(component.LangText("Within", True) & " <select name=""Miles"" class=""Dropdown"">")
                .Send("<option value=""5""" & Selected_5 & ">5</option>")
                .Send("<option value=""10""" & Selected_10 & ">10</option>")
                .Send("<option value=""25""" & Selected_25 & ">25</option>")
                .Send("<option value=""50""" & Selected_50 & ">50</option>")
                .Send("<option value=""100""" & Selected_100 & ">100</option>")
                .Send("<option value=""ANY""" & Selected_ANY & ">" & component.LangText("Any", True) & "</option>")
                ' If the request carries Keywords, State or PostalCode, the posted PostalCode is
                ' used even when it is empty. Otherwise the user's stored ZipCode fills the box.
                ' For example, a post with State=NV and no PostalCode yields an empty box rather
                ' than the stored zip.
                .Send("</select> " & component.LangText("miles from", True) & " " & component.insTextbox("PostalCode", "100", "12", IIf(component.Request("Keywords", True) <> "" Or component.Request("State", True) <> "" Or component.Request("PostalCode", True) <> "", component.Request("PostalCode", True), component.GetUserInformation("ZipCode", "")), "Textbox", "", "", "", "", ""))
                .Send("<br/><br/>")
            End If

            ' Custom search fields for this module are emitted before endForm so they are
            ' submitted with the form.
            .Send(component.Custom_Fields_Search_Form(GetModuleID))
            .Send(component.endForm())

            .Send("</div></center><br/>")


            ' An empty DoAction marks the initial page rather than a search result, so the newest
            ' blocks appear only then. Each of the three settings is checked independently and
            ' adds its own block, and the third argument is 0, 1 or 2 according to which setting
            ' matched.
            If component.Request("DoAction", True) = "" Then
                If component.Setup(GetModuleID, "RStateDisplayNewest") = "Yes" Then .Send(PUB_RState_Newest(10, False, 0))
                If component.Setup(GetModuleID, "RStateNewestSale") = "Yes" Then .Send(PUB_RState_Newest(10, False, 1))
                If component.Setup(GetModuleID, "RStateNewestRent") = "Yes" Then .Send(PUB_RState_Newest(10, False, 2))
            End If


            ' Returning inside the With block hands back everything sent so far.
            Return .HTMLsource
        End With
    End Function
End Class
