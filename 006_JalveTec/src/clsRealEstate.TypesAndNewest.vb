' Turns numeric property-type codes into translated labels and builds HTML lists of the newest
' real-estate listings. The type lookup picks one of two code tables depending on the company
' country setting. Both listing functions follow the same path: check the module's enable setting,
' build a query with Data_Table_Reader limited by intTop and optionally filtered on ForSale, run
' it through control.ExecuteSQL, then append markup for each returned row to a StringBlock and
' return its HTMLsource. The full view renders a detail table per property, while the simple view
' renders one link per property.
Option Strict Off

Partial Public Class clsRealEstate

    ' ------------------------------------------------------------------------
    ' Real Estate Property Type Function
    '
    ' 14 property types
    ' ------------------------------------------------------------------------
    Public Function PUB_RState_Property_Types(ByVal intType As Long) As String
        ' Codes that no case matches leave this empty default, so the caller gets an empty label
        ' for unknown types.
        Dim strOutput As String = ""
        ' Only the value "nz" selects this table; any other country value falls through to the
        ' second table.
        If component.Setup(991, "CompanyCountry") = "nz" Then
            Select Case intType
                Case 1
                    strOutput = component.LangText("Apartment", True)
                Case 2
                    strOutput = component.LangText("Business", True)
                Case 3
                    strOutput = component.LangText("Coastal/Beach", True)
                Case 4
                    strOutput = component.LangText("Commercial", True)
                Case 5
                    strOutput = component.LangText("Home & Income", True)
                Case 6
                    strOutput = component.LangText("House", True)
                Case 7
                    strOutput = component.LangText("Lake/River", True)
                Case 8
                    strOutput = component.LangText("Lifestyle", True)
                Case 9
                    strOutput = component.LangText("Lifestyle Vacant", True)
                Case 10
                    strOutput = component.LangText("Rural", True)
                Case 11
                    strOutput = component.LangText("Section", True)
                Case 12
                    strOutput = component.LangText("Townhouse", True)
                Case 13
                    strOutput = component.LangText("Townhouse/Unit", True)
                Case 14
                    strOutput = component.LangText("Unit", True)
            End Select
        Else
            ' This table has no labels for codes 6 to 10, so those return the empty default. The
            ' same code means different things in the two tables (3 is Coastal/Beach under nz but
            ' House otherwise), so a stored code is only meaningful together with the country
            ' setting.
            Select Case intType
                Case 1
                    strOutput = component.LangText("Apartment", True)
                Case 2
                    strOutput = component.LangText("Condo", True)
                Case 3
                    strOutput = component.LangText("House", True)
                Case 4
                    strOutput = component.LangText("Land/Lot", True)
                Case 5
                    strOutput = component.LangText("Town House", True)
                Case 11
                    strOutput = component.LangText("Commercial Land/Lot", True)
                Case 12
                    strOutput = component.LangText("Commercial Building (Buy)", True)
                Case 13
                    strOutput = component.LangText("Commercial Building (Rent)", True)
                Case 14
                    strOutput = component.LangText("Furnished Rooms (Rent)", True)
            End Select
        End If
        Return strOutput
    End Function

    ' --------------------------------------------------------------------------
    '   Real Estate Newest Listing Function (Home and Overview Page)
    ' --------------------------------------------------------------------------
    Public Function PUB_RState_Newest(ByRef intTop As Long, ByVal fromHome As Boolean, Optional ByVal intType As Long = 0) As String

        ' Fragments are appended with Send and the whole block is returned through HTMLsource at
        ' the end.
        Dim strOutput As New StringBlock
        Dim dsCurrent As DataSet
        Dim drCurrent As DataRow
        Dim intIndex As Integer = 0
        Dim strTitle As String = ""
        Dim strURL As String = ""
        Dim strSQL As String = ""

        ' When the setting is anything but "Enable", no query runs and nothing is appended to the
        ' block.
        If component.Setup(44, "RStateEnable") = "Enable" Then

            ' intType values other than 0, 1 and 2 match no case, so strSQL stays unset when it
            ' reaches ExecuteSQL and strTitle stays empty.
            Select Case intType
                Case 0
                    strSQL = component.Data_Table_Reader(clsFunctions.enTable.RealEstate, intTop, "", "")
                    strTitle = "Newest Real Estate Listings"
                Case 1
                    ' The clause starts with AND and uses the RE prefix, so it has to fit into the
                    ' query text that Data_Table_Reader builds.
                    strSQL = component.Data_Table_Reader(clsFunctions.enTable.RealEstate, intTop, " AND RE.ForSale='1'", "")
                    strTitle = "Newest Real Estate Listings for Sale"
                Case 2
                    strSQL = component.Data_Table_Reader(clsFunctions.enTable.RealEstate, intTop, " AND RE.ForSale='0'", "")
                    strTitle = "Newest Real Estate Listings for Rent"
            End Select

            dsCurrent = New DataSet
            ' The DataSet created on the line above is replaced by the one ExecuteSQL returns, and
            ' only its first table is read.
            dsCurrent = control.ExecuteSQL(1, strSQL)

            If dsCurrent.Tables(0).Rows.Count > 0 Then

                ' The heading table is written once, ahead of all listings, and only when rows
                ' exist. strTitle holds the English key, which LangText translates here.
                strOutput.Send("<table width=""95%"" align=""center"" class=""Table"">")
                strOutput.Send("<tr class=""TableTitle"">")
                strOutput.Send("<td width=""100%""><b>" & component.LangText(strTitle, True) & "</b></td>")
                strOutput.Send("</tr>")
                strOutput.Send("</table>")

                ' Each row becomes its own centered table: a header with the title and sale or
                ' rent status, then an image cell beside a nested detail table whose rows
                ' alternate between the TableBody1 and TableBody2 classes.
                For Each drCurrent In dsCurrent.Tables(0).Rows

                    strURL = "realestate.aspx?DoAction=Display&PropertyID=" & component.openNull(drCurrent("PropertyID"), False)

                    strOutput.Send("<table width=""95%"" align=""center"" class=""Table"">")
                    strOutput.Send("<tr class=""TableHeader"">")
                    ' The title is HTML-encoded, and openBoolean on ForSale chooses between the
                    ' translated "For Sale" and "For Rent" labels.
                    strOutput.Send("<td colspan=""2""><span style=""padding-left:150px;"">" & System.Web.HttpUtility.HtmlEncode(component.openNull(drCurrent("Title"), False)) & " / " & _
                                        IIf(component.openBoolean(drCurrent("ForSale")), component.LangText("For Sale", True), component.LangText("For Rent", True)) & "</span></td>")
                    strOutput.Send("</tr><tr>")
                    strOutput.Send("<td colspan=""2""><table border=""0"" width=""100%"" cellpadding=""0"" cellspacing=""0""><tr>")
                    strOutput.Send("<td valign=""top"">")
                    strOutput.Send(component.LoadImage(component.openNull(drCurrent("FileName"), False), GetModuleID, 1, False, "left", ""))
                    strOutput.Send("</td>")
                    strOutput.Send("<td width=""100%"" valign=""top""><table border=""0"" width=""100%"" cellpadding=""0"" cellspacing=""0"">")
                    strOutput.Send("<tr class=""TableBody1"">")
                    strOutput.Send("<td width=""80"">" & component.LangText("Price", True) & "</td>")
                    ' The price goes through openNull as text before Format_Currency formats it.
                    strOutput.Send("<td>" & component.Format_Currency(component.openNull(drCurrent("Price"), False)) & "</td>")
                    strOutput.Send("</tr><tr class=""TableBody2"">")
                    strOutput.Send("<td width=""80"">" & component.LangText("Location", True) & "</td>")
                    ' The comma and state are added only when State is non-empty. For example,
                    ' City "Springfield" with State "IL" gives "Springfield, IL", and with an
                    ' empty State gives just "Springfield". Both parts are HTML-encoded.
                    strOutput.Send("<td>" & System.Web.HttpUtility.HtmlEncode(component.openNull(drCurrent("City"), False)) & CStr(IIf(Not component.openNull(drCurrent("State"), False) = "", ", " & System.Web.HttpUtility.HtmlEncode(component.openNull(drCurrent("State"), False)), "")) & "</td>")
                    strOutput.Send("</tr><tr class=""TableBody1"">")
                    strOutput.Send("<td width=""80"">" & component.LangText("Beds", True) & "</td>")
                    strOutput.Send("<td>" & component.openNull(drCurrent("NumBedrooms"), False) & "</td>")
                    strOutput.Send("</tr><tr class=""TableBody2"">")
                    strOutput.Send("<td width=""80"">" & component.LangText("Baths", True) & "</td>")
                    strOutput.Send("<td>" & component.openNull(drCurrent("NumBathrooms"), False) & "</td>")
                    strOutput.Send("</tr>")
                    strOutput.Send("</table></td>")
                    ' This closes the nested tables and adds a right-aligned Details link to the
                    ' display page for this row's PropertyID.
                    strOutput.Send("</tr></table><div align=""right"">" & component.insHref("realestate.aspx?DoAction=Display&PropertyID=" & component.openNull(drCurrent("PropertyID"), False), "Details", "", True, "", "", "", "", "", True, "") & "</div></td>")
                    intIndex += 1
                    strOutput.Send("</tr></table><br/>")
                Next

                ' The Read More link back to the main real-estate page appears only in the
                ' home-page rendering.
                If fromHome Then
                    strOutput.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("realestate.aspx", "Read More", "", True, "", "", "", "", "", True, "") & "</div>")
                End If

            End If

            ' Dispose is called inside the enable check because dsCurrent is only assigned there.
            dsCurrent.Dispose()

        End If

        ' Assigning to the function name sets the return value, so a disabled module or an empty
        ' result returns whatever the untouched block yields.
        PUB_RState_Newest = strOutput.HTMLsource

    End Function

    ' --------------------------------------------------------------------------
    '   Real Estate Newest Listing Function (Home and Overview Page)
    ' --------------------------------------------------------------------------
    Public Function PUB_RState_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean, Optional ByVal intType As Long = 0) As String

        Dim strOutput As New StringBlock
        Dim strTitle As String = ""
        Dim strURL As String = ""
        Dim strSQL As String = ""
        Dim dsCurrent As DataSet
        Dim drCurrent As DataRow

        ' This uses the same enable gate as the full view, so the two views switch on and off
        ' together.
        If component.Setup(44, "RStateEnable") = "Enable" Then

            ' The title and row limit are picked the same way as in the full view. The filters for
            ' sale and rent test the ForSale column, so the two views list the same rows.
            Select Case intType
                Case 0
                    strSQL = component.Data_Table_Reader(clsFunctions.enTable.RealEstate, intTop, "", "")
                    strTitle = "Newest Real Estate Listings"
                Case 1
                    strSQL = component.Data_Table_Reader(clsFunctions.enTable.RealEstate, intTop, " AND RE.ForSale='1'", "")
                    strTitle = "Newest Real Estate Listings for Sale"
                Case 2
                    strSQL = component.Data_Table_Reader(clsFunctions.enTable.RealEstate, intTop, " AND RE.ForSale='0'", "")
                    strTitle = "Newest Real Estate Listings for Rent"
            End Select

            dsCurrent = New DataSet
            dsCurrent = control.ExecuteSQL(1, strSQL)

            ' This view writes no heading row, so strTitle only mirrors the full view's selection
            ' and never reaches the output.
            If dsCurrent.Tables(0).Rows.Count > 0 Then

                For Each drCurrent In dsCurrent.Tables(0).Rows

                    strURL = "realestate.aspx?DoAction=Display&PropertyID=" & component.openNull(drCurrent("PropertyID"), False)

                    ' Each row becomes a single link to its display page. The HTML-encoded Title
                    ' is the link text, the argument "NewestSimple" is passed, and a line break
                    ' follows the link.
                    strOutput.Send(component.insHref("realestate.aspx?DoAction=Display&PropertyID=" & component.openNull(drCurrent("PropertyID"), False), System.Web.HttpUtility.HtmlEncode(component.openNull(drCurrent("Title"), False)), "", False, "NewestSimple", "", "", "", "", True, "") & "<br/>")

                Next

                If fromHome Then
                    ' Unlike the full view, the Read More link is not wrapped in a div. The
                    ' argument "topmore" is passed straight to insHref, and no break follows the
                    ' link.
                    strOutput.Send(component.insHref("realestate.aspx", "Read More", "", True, "topmore", "", "", "", "", True, ""))
                End If

            End If

            ' Dispose is called inside the enable check for the same reason as in the full view.
            dsCurrent.Dispose()

        End If

        ' With nothing sent, the result is the block's initial output, just as in the full view.
        PUB_RState_Newest_Simple = strOutput.HTMLsource

    End Function

End Class
