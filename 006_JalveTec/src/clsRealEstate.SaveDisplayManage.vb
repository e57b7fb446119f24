Partial Public Class clsRealEstate

#Region "Public Routines"

    ''' <summary>
    ''' Saves a posted property form. For non-admins it first stops if the PropertyID belongs to
    ''' another user. It then picks the ID, writes an activity entry, writes the row through
    ''' UpdateRecord, and moves temporary uploads and custom field answers to that ID. Finally it
    ''' redirects non-admins to their property list with Posted=Y, which the list turns into a
    ''' success message. Admin callers get no redirect.
    ''' </summary>
    Public Sub PUB_RState_Property_Save(ByVal isAdmin As Boolean)
        Dim PropertyID As String = ""
        Dim strDetails As String = ""
        ' Column list for UpdateRecord. Apart from PortalID, these names are the input names on
        ' the property form. Description, Price and ForSale are not in it and are passed
        ' separately below.
        Dim strFld As String = "AgentID,PortalID,Title,MLSNumber,PropertyType,Status,StreetAddress,City,State,PostalCode,County,Country,YearBuilt,NumBedrooms,NumBathrooms,NumRooms,SQFeet,Type,Style,SizeMBedroom,SizeLivingRoom,SizeDiningRoom,SizeKitchen,SizeLot,Garage,Heating,FeatureInterior,FeatureExterior"
        Dim strSQL As String

        ' The ownership check runs before anything is logged or written. When it matches, the sub
        ' returns silently with no redirect.
        If isAdmin = False AndAlso component.Record_Owned_By_Other("RStateProperty", "PropertyID", component.Request("PropertyID", True)) Then Exit Sub

        ' Anything other than NewRec 'Y' is treated as an edit of the posted PropertyID. The
        ' activity entry is written before the record itself.
        If component.Request("NewRec", True) <> "Y" Then
            PropertyID = component.Request("PropertyID", True)
            strDetails = component.LangText("Real estate property successfully edited", True) & vbCrLf
            component.Activity_Write("EDITPROPERTY", strDetails, GetModuleID, PropertyID, "", "")
        Else
            ' For an addition the ID generated by the form is kept, so pictures already uploaded
            ' against it stay attached. A new identity is made only when the post carries none.
            If component.Request("PropertyID", True) <> "" Then
                PropertyID = component.Request("PropertyID", True)
            Else
                PropertyID = GetIdentity()
            End If
            strDetails = component.LangText("Real estate property successfully added", True) & vbCrLf
            component.Activity_Write("ADDPROPERTY", strDetails, GetModuleID, PropertyID, "", "")
        End If

        ' Second argument format: the column names joined by |%|, then |$$|, then the values in
        ' the same order. For example, a description of <p>Hi</p> with ForSale 1 gives
        ' Description|%|Price|%|ForSale|$$|<p>Hi</p>|%|(formatted price)|%|1. Price goes through
        ' Format_Double, while ForSale is stored as posted.
        strSQL = "Description|%|" & _
                 "Price|%|" & _
                 "ForSale|$$|" & component.Request("RStateDescription", True) & "|%|" & component.Format_Double(component.Request("Price", True)) & "|%|" & component.Request("ForSale", True)
        ' The last argument uses the same names |$$| values layout for PropertyID, UserID, Visits,
        ' ListingID and DatePosted. Their values are the chosen ID, the current user, 0, a newly
        ' generated identity and the current date through Format_Date.
        component.UpdateRecord(strFld, "RStateProperty", "PropertyID", PropertyID, strSQL, "PropertyID|%|" & _
                 "UserID|%|" & _
                 "Visits|%|" & _
                 "ListingID|%|" & _
                 "DatePosted|$$|" & PropertyID & "|%|" & component.Session_User_ID() & "|%|0|%|" & GetIdentity() & "|%|" & component.Format_Date(CStr(Date.Now), 2, 0))

        ' Runs after UpdateRecord so that temporary uploads and custom field answers are stored
        ' against the final PropertyID.
        component.Upload_Save_Temp(GetModuleID, PropertyID, "")
        component.Custom_Fields_Answers_Save(GetModuleID, PropertyID, component.Session_User_ID(), "")

        ' Admin callers continue rendering in the same request instead of being sent to the list.
        If isAdmin = False Then
            component.Redirect("realestate.aspx?DoAction=ManageProperties&Posted=Y")
        End If
    End Sub

    ''' <summary>
    ''' Renders one property's public page. It shows a heading with title, sale or rent and price, a
    ''' location line, a Basic Features table with an optional map, the pictures, the description
    ''' and the interior and exterior features. Each view that finds the row also adds one to Visits
    ''' and writes a VIEWPROPERTY activity entry.
    ''' </summary>
    Public Function USR_RState_Display() As String
        Dim strDetails As String
        Dim strAddress As String
        Dim objCF As StringBlock
        Dim objFeatureTable As StringBlock
        Dim objBodyTable As StringBlock
        Dim thisData As DataSet

        objCF = New StringBlock
        objFeatureTable = New StringBlock
        objBodyTable = New StringBlock

        strDetails = ""
        strAddress = ""
        thisData = New DataSet
        ' There is no owner filter, so any PropertyID in the request is shown.
        thisData = control.ExecuteSQL(1, "SELECT * FROM RStateProperty WHERE PropertyID='" & component.FixWord(component.Request("PropertyID", True)) & "'")

        If thisData.Tables(0).Rows.Count = 0 Then
            ' An unknown PropertyID produces only error 102 and skips the visit count and the
            ' activity entry.
            objCF.Send(component.Error_Show(102))
        Else
            ' The points check is skipped when Posted=Y is on the request.
            If component.Request("Posted", True) <> "Y" Then
                component.Points_Check_Redirect(GetModuleID, "PostViewProperty")
            End If
            ' Visits is incremented on every render that finds the row.
            control.ExecuteSQL(0, "UPDATE RStateProperty SET Visits=Visits+1 WHERE PropertyID='" & component.FixWord(component.Request("PropertyID", True)) & "'")

            strDetails = component.LangText("[[Username]] has viewed a property", True) & vbCrLf
            strDetails &= component.LangText("Title: ~~" & component.openNull(thisData.Tables(0).Rows(0)("Title"), False) & "~~", True) & vbCrLf
            component.Activity_Write("VIEWPROPERTY", strDetails, GetModuleID, component.Request("PropertyID", True), "", "")

            ' Heading example: title Beach Cottage, ForSale true and price 250000 give Beach
            ' Cottage / For Sale / followed by Format_Currency of 250000.
            objCF.Send(component.drawHeading(component.openNull(thisData.Tables(0).Rows(0)("Title"), False) & " / " & IIf(component.openBoolean(thisData.Tables(0).Rows(0)("ForSale")), component.LangText("For Sale", True), component.LangText("For Rent", True)) & " / " & component.Format_Currency(component.openNull(thisData.Tables(0).Rows(0)("Price"), False)), False))
            objCF.Send("<p align=""center"">")

            ' The location line appears when any of City, State or PostalCode is set, and State
            ' gets a leading comma only when present. Example: City Springfield, no State and
            ' PostalCode 12345 give Springfield 12345.
            If component.openNull(thisData.Tables(0).Rows(0)("City"), False) <> "" Or component.openNull(thisData.Tables(0).Rows(0)("State"), False) <> "" Or component.openNull(thisData.Tables(0).Rows(0)("PostalCode"), False) <> "" Then
                objCF.Send(component.openNull(thisData.Tables(0).Rows(0)("City"), False) & CStr(IIf(component.openNull(thisData.Tables(0).Rows(0)("State"), False) <> "", ", " & component.openNull(thisData.Tables(0).Rows(0)("State"), False), "")) & " " & component.openNull(thisData.Tables(0).Rows(0)("PostalCode"), False) & "<br/>")
            End If

            ' strAddress, which drives the map, is built only when street, city, state and postal
            ' code are all non-empty. Country is appended even when empty, and the trailing space
            ' that leaves is trimmed before use.
            If component.openNull(thisData.Tables(0).Rows(0)("StreetAddress"), False) <> "" And component.openNull(thisData.Tables(0).Rows(0)("City"), False) <> "" And component.openNull(thisData.Tables(0).Rows(0)("State"), False) <> "" And component.openNull(thisData.Tables(0).Rows(0)("PostalCode"), False) <> "" Then
                strAddress = component.openNull(thisData.Tables(0).Rows(0)("StreetAddress"), False) & " " & component.openNull(thisData.Tables(0).Rows(0)("City"), False) & ", " & component.openNull(thisData.Tables(0).Rows(0)("State"), False) & " " & component.openNull(thisData.Tables(0).Rows(0)("PostalCode"), False) & " " & component.openNull(thisData.Tables(0).Rows(0)("Country"), False)
            End If

            objCF.Send(component.LangText("MLS Number", True) & " " & component.openNull(thisData.Tables(0).Rows(0)("MLSNumber"), False) & "</p>")

            ' Rooms, bathrooms and lot size go into the first row set; bedrooms, dining room and
            ' year built go into the second. Each optional row is sent only when its column is
            ' non-empty.
            If component.openNull(thisData.Tables(0).Rows(0)("NumRooms"), False) <> "" Then
                objFeatureTable.Send("<tr>")
                objFeatureTable.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Total Rooms", True) & "</b></td>")
                objFeatureTable.Send("<td>" & component.openNull(thisData.Tables(0).Rows(0)("NumRooms"), False) & "</td>")
                objFeatureTable.Send("</tr>")
            End If

            If component.openNull(thisData.Tables(0).Rows(0)("NumBathrooms"), False) <> "" Then
                objFeatureTable.Send("<tr>")
                objFeatureTable.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Bathrooms", True) & "</b></td>")
                objFeatureTable.Send("<td>" & component.openNull(thisData.Tables(0).Rows(0)("NumBathrooms"), False) & "</td>")
                objFeatureTable.Send("</tr>")
            End If

            If component.openNull(thisData.Tables(0).Rows(0)("SizeLot"), False) <> "" Then
                objFeatureTable.Send("<tr>")
                objFeatureTable.Send("<td width=""100"" valign=""top""><b>" & component.LangText("Lot Size", True) & "</b></td>")
                objFeatureTable.Send("<td>" & component.openNull(thisData.Tables(0).Rows(0)("SizeLot"), False) & "</td>")
                objFeatureTable.Send("</tr>")
            End If

            If component.openNull(thisData.Tables(0).Rows(0)("NumBedrooms"), False) <> "" Then
                objBodyTable.Send("<tr>")
                objBodyTable.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Bedrooms", True) & "</b></td>")
                objBodyTable.Send("<td>" & component.openNull(thisData.Tables(0).Rows(0)("NumBedrooms"), False) & "</td>")
                objBodyTable.Send("</tr>")
            End If

            ' The Dining Room row is always present and shows Yes or No depending on whether
            ' SizeDiningRoom holds any text. The second row set is therefore never empty.
            objBodyTable.Send("<tr>")
            objBodyTable.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Dining Room", True) & "</b></td>")
            objBodyTable.Send("<td>" & CStr(IIf(component.openNull(thisData.Tables(0).Rows(0)("SizeDiningRoom"), False) <> "", component.LangText("Yes", True), component.LangText("No", True))) & "</td>")
            objBodyTable.Send("</tr>")

            If component.openNull(thisData.Tables(0).Rows(0)("YearBuilt"), False) <> "" Then
                objBodyTable.Send("<tr>")
                objBodyTable.Send("<td width=""100"" valign=""top""><b>" & component.LangText("Year Built", True) & "</b></td>")
                objBodyTable.Send("<td>" & component.openNull(thisData.Tables(0).Rows(0)("YearBuilt"), False) & "</td>")
                objBodyTable.Send("</tr>")
            End If

            ' With a full address, both row sets share the left cell and the map div fills the
            ' right cell. Without one, the second row set moves into the right cell instead.
            objCF.Send("<table width=""100%"" border=""0"" align=""center"" cellpadding=""2"" cellspacing=""0"">")
            objCF.Send("<tr class=""TableHeader"">")
            objCF.Send("<td colspan=""2""><b>" & component.LangText("Basic Features", True) & "</b></td>")
            objCF.Send("</tr><tr>")
            objCF.Send("<td valign=""top""><table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"">")
            objCF.Send(objFeatureTable.HTMLsource)
            If (strAddress <> "") Then objCF.Send(objBodyTable.HTMLsource)
            objCF.Send("</table></td>")
            If (strAddress <> "") Then
                objCF.Send("<td valign=""top"" align=""right""><div id=""idGoogleMapDiv""></div></td>")
                ' The address is placed in a single-quoted JavaScript string. Backslashes are
                ' doubled first and quotes escaped after, so the backslash added before a quote is
                ' not doubled again. The < character becomes \x3C so the text cannot form a
                ' closing script tag. Example: O'Neil St becomes O\'Neil St.
                objCF.Send("<script type=""text/javascript"">GoogleMap('idGoogleMapDiv','" & Replace(Replace(Replace(Trim(strAddress), "\", "\\"), "'", "\'"), "<", "\x3C") & "');</script>")
            Else
                objCF.Send("<td valign=""top""><table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"">")
                objCF.Send(objBodyTable.HTMLsource)
                objCF.Send("</table></td>")
            End If
            objCF.Send("</tr></table><br/>")
            objCF.Send(component.Upload_Image_Display(component.openNull(thisData.Tables(0).Rows(0)("PropertyID"), False), GetModuleID, "", False, False))
            objCF.Send(component.openNull(thisData.Tables(0).Rows(0)("Description"), False))

            ' Feature sections and their headings appear only when the trimmed text is non-empty.
            If Trim(component.openNull(thisData.Tables(0).Rows(0)("FeatureInterior"), False)) <> "" Then
                objCF.Send(component.drawHeading("Interior Features", True))
                objCF.Send(component.openNull(thisData.Tables(0).Rows(0)("FeatureInterior"), False) & "<br/>")
            End If

            If Trim(component.openNull(thisData.Tables(0).Rows(0)("FeatureExterior"), False)) <> "" Then
                objCF.Send(component.drawHeading("Exterior Features", True))
                objCF.Send(component.openNull(thisData.Tables(0).Rows(0)("FeatureExterior"), False) & "<br/>")
            End If
        End If
        thisData.Dispose()

        USR_RState_Display = objCF.HTMLsource
    End Function

    ''' <summary>
    ''' Lists the properties a user may manage, with checkboxes for bulk delete, one page of rows at
    ''' a time. Admins see every property joined to a member and can delete any posted IDs. Other
    ''' users see and delete only their own.
    ''' </summary>
    Public Function PUB_RState_Property_Manage(ByVal fromAdmin As Boolean) As String
        Dim objCF As New StringBlock
        Dim lngStart As Integer = 0, lngEnd As Integer = 0, lngCounter As Integer = 0, lngPerPage As Integer = 0, lngTotalPages As Integer = 0, lngMax As Integer = 0, lngLastPosition As Integer = 0
        Dim strEditUrl As String = ""
        Dim arrLinks() As String = Nothing
        Dim strSQL As String = ""
        Dim arrName As ArrayList = New ArrayList
        Dim arrValue As ArrayList = New ArrayList

        component.RequireLogin("2", False, "", False)

        If component.Request("DoAction", True) = "DeleteProperty" Then
            ' The checkboxes share the name PropertyID, so several IDs arrive comma-separated. For
            ' non-admins each ID is checked with a parameterised owner query and only owned ones
            ' are kept. Posting '12, 15,20' when the user owns 12 and 20 leaves '12,20'.
            Dim strDelIDs As String = component.Request("PropertyID", True)
            If fromAdmin = False Then
                Dim strOwned As String = ""
                For Each strID As String In Split(strDelIDs, ",")
                    Dim ownData As DataSet = control.ExecuteSQL(1, "SELECT PropertyID FROM RStateProperty WHERE PropertyID=@p0 AND UserID=@p1", Trim(strID), component.Session_User_ID())
                    If ownData.Tables(0).Rows.Count > 0 Then strOwned &= CStr(IIf(strOwned <> "", ",", "")) & Trim(strID)
                    ownData.Dispose()
                Next
                strDelIDs = strOwned
            End If
            ' A non-admin whose list ends up empty deletes nothing, while admins pass the posted
            ' list on unfiltered.
            If fromAdmin = True Or strDelIDs <> "" Then
                component.Module_Delete_Associated("RStateProperty", "PropertyID", strDelIDs, GetModuleID)
            End If
        End If

        ' Posted=Y is added by the redirect at the end of the save routine.
        If component.Request("Posted", True) = "Y" Then
            objCF.Send("<p class=""successMsg"">" & component.LangText("You have successfully posted a property to our website.", True) & "</p>")
        End If

        If fromAdmin = True Then
            ' Both queries join Members, so properties without a matching member row are not
            ' listed. Rows are ordered by DatePosted.
            strSQL = "SELECT RS.PropertyID,RS.Title,RS.PropertyType,RS.City,RS.State FROM RStateProperty AS RS,Members AS M WHERE M.UserID=RS.UserID ORDER BY DatePosted"
        Else
            strSQL = "SELECT RS.PropertyID,RS.Title,RS.PropertyType,RS.City,RS.State FROM RStateProperty AS RS,Members AS M WHERE M.UserID=RS.UserID AND M.UserID='" & component.Session_User_ID() & "' ORDER BY DatePosted"
        End If

        Dim thisData As New DataSet
        thisData = control.ExecuteSQL(1, strSQL)

        If thisData.Tables(0).Rows.Count = 0 Then
            objCF.Send("<p class=""errorMsg"">" & component.LangText("No properties have been added.", True) & "</p>")
        Else
            If fromAdmin = True Then
                objCF.Send(component.startForm("/cwadmin/admrealestate.aspx", "frmProperties", "post", False, "", ""))
                objCF.Send(component.insHidden("Page", component.Request("Page", True), ""))
            Else

                objCF.Send(component.startForm("realestate.aspx", "frmProperties", "post", False, "", ""))
            End If
            arrName.Add("Delete properties")
            arrValue.Add("DeleteProperty")
            objCF.Send(component.drawFilterTable(arrName, arrValue, "frmProperties", False, "DoAction"))

            objCF.Send(component.startTable(GetModuleID))
            objCF.Send(component.drawTitleBar("Manage Properties", "4", "", True, "", True))

            objCF.Send(component.startRow(0, "", ""))
            objCF.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            objCF.Send(component.drawColumn(2, 0, "Title", True, "", 0, "", "", "", "", True, "", "", ""))
            objCF.Send(component.drawColumn(3, 0, "Property Type", True, "", 0, "", "", "", "", True, "", "", ""))
            objCF.Send(component.drawColumn(4, 0, "City/State", True, "", 0, "", "", "", "", True, "", "", ""))
            objCF.Send(component.endRow())

            ' Paging works like this: lngPerPage is one less than the RecPerAPage setting, and
            ' lngEnd is the first row index. With RecPerAPage 10, lngPerPage is 9. Page 1 runs
            ' rows 0 to 9. Page 2 gives lngEnd = 18 - 9 + 2 - 1 = 10 and runs rows 10 to 19, and
            ' page 3 starts at 20. A missing page or page 0 or 1 counts as page 1. lngTotalPages
            ' holds the row count, not a page count.
            lngStart = CInt(Val(component.Request("Page", True)))
            lngPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            lngTotalPages = thisData.Tables(0).Rows.Count
            lngMax = If(lngPerPage > 0, CInt(lngTotalPages / lngPerPage), 0)
            If (lngTotalPages Mod 20) <> 0 Then lngMax = lngMax

            If lngStart <= 1 Then
                lngEnd = 0
                lngStart = 1
            Else
                lngEnd = (lngStart * lngPerPage) - lngPerPage + lngStart - 1
            End If

            lngLastPosition = lngEnd + lngPerPage
            ' The last index is capped at count - 1 when the page would run past the end. When it
            ' lands exactly on the count, the check at the top of the loop stops it.
            If lngTotalPages < lngLastPosition Then
                lngLastPosition = lngTotalPages - 1
            End If

            ' Data rows are numbered from 2 because the counter is raised before each row, while
            ' the header row used 0.
            lngCounter = 1

            For lngLoop As Integer = lngEnd To lngLastPosition
                If thisData.Tables(0).Rows.Count = lngLoop Then Exit For

                lngCounter = lngCounter + 1

                If fromAdmin = True Then
                    ' Admin edit links also carry the current Page and the portal ID.
                    strEditUrl = "/cwadmin/admrealestate.aspx?DoAction=ModifyProperty&PropertyID=" & component.openNull(thisData.Tables(0).Rows(lngLoop)("PropertyID"), False) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID
                Else
                    strEditUrl = "realestate.aspx?DoAction=ModifyProperty&PropertyID=" & component.openNull(thisData.Tables(0).Rows(lngLoop)("PropertyID"), False)
                End If

                objCF.Send(component.startRow(lngCounter, "", ""))
                objCF.Send(component.drawColumn(1, lngCounter, component.insCheckbox("PropertyID", component.openNull(thisData.Tables(0).Rows(lngLoop)("PropertyID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                objCF.Send(component.drawColumn(2, lngCounter, component.openNull(thisData.Tables(0).Rows(lngLoop)("Title"), False), False, "", 0, strEditUrl, "", "", "", True, "", "", ""))
                ' PropertyType is converted with CLng before the label lookup, so the column must
                ' hold a number; CLng throws on an empty string.
                objCF.Send(component.drawColumn(3, lngCounter, PUB_RState_Property_Types(CLng(component.openNull(thisData.Tables(0).Rows(lngLoop)("PropertyType"), False))), False, "", 0, strEditUrl, "", "", "", True, "", "", ""))
                objCF.Send(component.drawColumn(4, lngCounter, component.openNull(thisData.Tables(0).Rows(lngLoop)("City"), False) & "/" & component.openNull(thisData.Tables(0).Rows(lngLoop)("State"), False), False, "", 0, strEditUrl, "", "", "", True, "", "", ""))
                objCF.Send(component.endRow())
            Next

            objCF.Send(component.endTable())
            objCF.Send(component.endForm())
            ' PageList is given the row count, the per-page value and the current page. Its base
            ' URL ends in & so more parameters can be appended.
            objCF.Send(component.PageList(lngTotalPages, lngPerPage, lngStart, CStr(IIf(fromAdmin, "/cwadmin/admrealestate.aspx", "realestate.aspx")) & "?DoAction=ManageProperties&", ""))
        End If
        thisData.Dispose()

        PUB_RState_Property_Manage = objCF.HTMLsource
    End Function

#End Region


End Class
