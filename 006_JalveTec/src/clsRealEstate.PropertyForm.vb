Option Strict Off
Imports System.Data.SqlClient
Imports System.Web.HttpContext

Partial Public Class clsRealEstate

    ''' <summary>
    ''' Builds the add/edit form for one property as an HTML string, after first carrying out any
    ''' picture action named by DoAction. fromAdmin changes three things: the form and redirect URLs
    ''' point under /cwadmin, the property lookup and default-picture updates drop the owner filter,
    ''' and the points check on adding is skipped. Whether the form adds or edits is decided by
    ''' whether the property query returns a row, not by any request flag.
    ''' </summary>
    Function PUB_RState_Property_Modify(ByVal fromAdmin As Boolean) As String

        ' Collects every HTML fragment in the order it is sent, and the whole page is returned
        ' from HTMLsource at the end. The order of the Send calls below is therefore the order of
        ' the fields on the page.
        Dim SB As New StringBlock
        Dim AgentID As String = "", strPropertyTitle As String = ""
        Dim strPropertyDesc As String = ""
        Dim MLSNumber As String = ""
        ' Stays 0 for a new record. On edit it takes the FileCount column that the upload count
        ' expression adds to the property query, and it is handed to the picture upload block.
        Dim FilesUploadedCount As Long = 0
        Dim yearBuilt As String = ""
        Dim numberBedrooms As String = ""
        Dim numberBathrooms As String = ""
        Dim numberRooms As String = ""
        Dim sqfeet As String = ""
        Dim strDatePosted As String = ""
        Dim strPropertyType As String = "", strType As String = "", strStyle As String = ""
        Dim strMasterSize As String = "", strLivingSize As String = "", strDiningSize As String = "", strKitchenSize As String = "", strLotSize As String = ""
        Dim strGarage As String = "", strHeating As String = ""
        Dim strFeaturesInterior As String = ""
        Dim strFeaturesExterior As String = ""
        Dim strActionTitle As String = "", strAddress As String = "", strCity As String = "", strState As String = "", strPostalCode As String = "", strCounty As String = "", strCountry As String = ""
        Dim strExtra, strPage As String
        Dim MemberID As String = ""
        Dim strID As String = ""
        Dim strNewRec As String = ""
        Dim strNumber As String
        Dim strStatus As String = ""
        ' Defaults to True so that a new property has the For Sale option preselected. On edit it
        ' is replaced by the stored ForSale value.
        Dim bolForSale As Boolean = True
        Dim strPrice As String = ""
        Dim DSRowsEditFields As DataSet
        Dim strFileType As String = ""

        'Can you view this page
        component.RequireLogin("2", False, "", False)
        ' RequireLogin runs first so that a user id is present. MemberID is later bound as @p0 in
        ' the default-picture updates. When fromAdmin is False it also limits the property lookup
        ' to the user's own rows.
        MemberID = component.Session_User_ID()
        'End: Can you view this page

        If component.Request("DoAction", True) = "SavePicture" Then
            ' SavePicture stores the upload against the PropertyID from the request, then
            ' redirects back to this form's Modify action. It passes PropertyID and AddImage along
            ' URL-encoded so the same property reopens. Admin requests return to the /cwadmin page
            ' and others return to realestate.aspx.
            component.Upload_Save_Record(Me.GetModuleID, component.Request("PropertyID", True), "ImageDir", "", "", "", "")
            If fromAdmin Then
                component.Redirect("/cwadmin/admrealestate.aspx?DoAction=Modify&PropertyID=" & clsEncoding.UrlEncode(component.Request("PropertyID", True)) & "&AddImage=" & clsEncoding.UrlEncode(component.Request("AddImage", True)))
            Else
                component.Redirect("realestate.aspx?DoAction=Modify&PropertyID=" & clsEncoding.UrlEncode(component.Request("PropertyID", True)) & "&AddImage=" & clsEncoding.UrlEncode(component.Request("AddImage", True)))
            End If
        End If

        If component.Request("DoAction", True) = "DeletePicture" Then
            ' DeletePicture removes the uploaded file whose UniqueID equals PictureID. Unlike
            ' SavePicture there is no redirect, so the form is built in the same request after the
            ' delete.
            component.Upload_Delete_File("UniqueID", component.Request("PictureID", True), Me.GetModuleID)
        End If

        If component.Request("DoAction", True) = "DefaultPicture" Then
            ' The default picture is set in two steps: first every picture of the property is
            ' cleared to '0', then only the chosen PictureID is set to '1'. Running them in the
            ' other order would clear the picture just chosen. For non-admins both statements add
            ' a subquery that only touches properties whose UserID equals @p0 (MemberID). For
            ' admins the clause is left out and the SQL does not refer to the MemberID argument.
            control.ExecuteSQL(0, "UPDATE RStatePropertyPics SET DefaultPicture='0' WHERE PropertyID='" & component.FixWord(component.Request("PropertyID", True)) & "'" & IIf(fromAdmin = False, " AND PropertyID IN (SELECT PropertyID FROM RStateProperty WHERE UserID=@p0)", ""), MemberID)
            control.ExecuteSQL(0, "UPDATE RStatePropertyPics SET DefaultPicture='1' WHERE PropertyID='" & component.FixWord(component.Request("PropertyID", True)) & "' AND PictureID='" & component.FixWord(component.Request("PictureID", True)) & "'" & IIf(fromAdmin = False, " AND PropertyID IN (SELECT PropertyID FROM RStateProperty WHERE UserID=@p0)", ""), MemberID)
        End If

        'If adding property the user must_have_a associated agent profile To add it
        DSRowsEditFields = New DataSet
        ' Finds the agent record linked to the logged-in user through Members. If none exists,
        ' AgentID stays empty and is posted empty in the hidden AgentID field further down, and
        ' the form is still built.
        DSRowsEditFields = control.ExecuteSQL(1, "SELECT RA.AgentID FROM RStateAgents AS RA,Members AS M WHERE RA.UserID=M.UserID AND M.UserID='" & component.FixWord(component.Session_User_ID()) & "'")
        If DSRowsEditFields.Tables(0).Rows.Count > 0 Then
            ' Only the first row is read, so if the user has several agent records, the first one
            ' returned supplies AgentID.
            AgentID = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("AgentID"), False)
        End If
        ' Disposed before the variable is reused for the property query.
        DSRowsEditFields.Dispose()
        'End: If adding property the user must_have_a associated agent profile To add it

        'Get Property information
        DSRowsEditFields = control.ExecuteSQL(1, "SELECT RP.*," & component.Upload_SQL_Select_Count("RP.PropertyID", Me.GetModuleID, "") & " FROM RStateProperty AS RP WHERE RP.PropertyID='" & component.FixWord(component.Request("PropertyID", True)) & "'" & IIf(fromAdmin = False, " AND RP.UserID='" & component.FixWord(MemberID) & "'", ""))
        ' The property query returns the row plus an upload count column. For non-admins it also
        ' requires UserID to match. A PropertyID owned by someone else therefore returns no rows,
        ' and the code takes the add branch with a fresh ID instead of showing that property.
        If DSRowsEditFields.Tables(0).Rows.Count = 0 Then
            'This record does NOT exist add it
            If fromAdmin Then
                strActionTitle = "Add Property"
            Else
                ' Only non-admin additions go through the points check keyed PostPostProperty. It
                ' runs before any form output is built.
                component.Points_Check_Redirect(Me.GetModuleID, "PostPostProperty")
                strActionTitle = "Post Property"
            End If
            ' A new ID is generated now, before saving, so the picture upload block and the hidden
            ' PropertyID field already refer to it. NewRec 'Y' tells the save routine to treat the
            ' post as an addition, and that routine keeps this posted ID rather than making
            ' another.
            strID = GetIdentity()
            strNewRec = "Y"
            ' Address fields are prefilled from the logged-in user's profile. County has no
            ' profile source here and starts blank.
            strAddress = component.GetUserInformation("StreetAddress", "")
            strCity = component.GetUserInformation("City", "")
            strState = component.GetUserInformation("State", "")
            strPostalCode = component.GetUserInformation("ZipCode", "")
            strCountry = component.GetUserInformation("Country", "")
        Else
            'Update the existing record
            strActionTitle = "Edit Property"
            ' On edit the ID comes from the request, which the query above has just matched to an
            ' existing row.
            strID = component.Request("PropertyID", True)
            ' Every column passes through openNull so that a NULL becomes a string the form
            ' controls can take. ForSale alone goes through openBoolean because it decides which
            ' option is selected.
            FilesUploadedCount = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("FileCount"), False)
            strPropertyTitle = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("Title"), False)
            strPrice = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("Price"), False)
            bolForSale = component.openBoolean(DSRowsEditFields.Tables(0).Rows(0)("ForSale"))
            strPropertyDesc = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("Description"), False)
            strPropertyType = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("PropertyType"), False)
            strStatus = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("Status"), False)
            strAddress = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("StreetAddress"), False)
            strCity = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("City"), False)
            strState = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("State"), False)
            strPostalCode = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("PostalCode"), False)
            strCounty = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("County"), False)
            strCountry = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("Country"), False)
            yearBuilt = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("YearBuilt"), False)
            numberBedrooms = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("NumBedrooms"), False)
            numberBathrooms = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("NumBathrooms"), False)
            numberRooms = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("NumRooms"), False)
            sqfeet = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("SQFeet"), False)
            strType = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("Type"), False)
            strStyle = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("Style"), False)
            strMasterSize = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("SizeMBedroom"), False)
            strLivingSize = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("SizeLivingRoom"), False)
            strDiningSize = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("SizeDiningRoom"), False)
            strKitchenSize = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("SizeKitchen"), False)
            strLotSize = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("SizeLot"), False)
            strGarage = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("Garage"), False)
            strHeating = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("Heating"), False)
            strFeaturesInterior = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("FeatureInterior"), False)
            strFeaturesExterior = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("FeatureExterior"), False)
            strDatePosted = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("DatePosted"), False)
            MLSNumber = component.openNull(DSRowsEditFields.Tables(0).Rows(0)("MLSNumber"), False)
        End If
        ' Disposed once all fields are copied into local strings; nothing below reads the DataSet.
        DSRowsEditFields.Dispose()

        'START form validation code
        '-------------------------------------------------------------------------	
        SB.Send(component.Verify_Form("frmProperty", "Title", "Title", "String", "START", "", "", "Verify", False, "1", False, True))
        SB.Send(component.Verify_Form("frmProperty", "RStateDescription", "Description", "WYSIWYG", "", "", "", "Verify", False, "1", False, True))

        SB.Send(component.Verify_Form("frmProperty", "FeatureInterior", "Interior Features", "WYSIWYG", "", "", "", "Verify", False, "2", False, True))
        SB.Send(component.Verify_Form("frmProperty", "FeatureExterior", "Exterior Features", "WYSIWYG", "END", "", "", "Verify", False, "3", False, True))

        SB.Send(component.CountryJavaScript())

        If fromAdmin Then
            ' The form posts DoAction=SaveProperty. The input names used below (PropertyID,
            ' NewRec, RStateDescription, Price, ForSale and the column fields) are the names
            ' PUB_RState_Property_Save reads back.
            SB.Send(component.startFieldset("/cwadmin/admrealestate.aspx?DoAction=SaveProperty", strActionTitle, "Property", True, False, "", True, ""))
        Else
            SB.Send(component.startFieldset("realestate.aspx?DoAction=SaveProperty", strActionTitle, "Property", True, False, "", True, ""))
        End If
        ' PropertyID and NewRec travel as hidden fields. They tell the save routine which ID to
        ' write and whether the post is an addition (NewRec 'Y') or an edit (empty).
        SB.Send(component.insHidden("PropertyID", strID, ""))
        SB.Send(component.insHidden("NewRec", strNewRec, ""))

        ' Admins carry the list page number through the form so that the list page can be kept
        ' after saving.
        If fromAdmin Then SB.Send(component.insHidden("Page", component.Request("Page", True), ""))

        If strActionTitle <> "Edit Property" Then
            ' Only add forms carry AddImage=Yes; the edit title is the one case that leaves it
            ' out.
            SB.Send(component.insHidden("AddImage", "Yes", ""))
            'Not require the current user to upload a main_picture
            'When the REQUEST("AddImage")="Yes"
        End If
        '---------------------------------------------------------------- Title
        SB.Send(component.makeLabel("Title", True, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("Title", "250", "100", strPropertyTitle, "Textbox", "", "", "", "", "") & "<br/>")
        '---------------------------------------------------------------- Price
        SB.Send(component.makeLabel("Price", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("Price", "100", "70", strPrice, "Textbox", "", "", "", "", "") & " ")
        ' ForSale posts 0 for rent and 1 for sale. The save routine stores the posted value as it
        ' is, and the display page reads it back with openBoolean to choose the label.
        SB.Send("<select name=""ForSale"">")
        SB.Send("<option value=""0""" & IIf(bolForSale = False, " selected=""selected""", "") & ">" & component.LangText("For Rent", True) & "</option>")
        SB.Send("<option value=""1""" & IIf(bolForSale = True, " selected=""selected""", "") & ">" & component.LangText("For Sale", True) & "</option>")
        SB.Send("</select>")
        SB.Send("<br/>")

        SB.Send(component.makeLabel("MLS Number", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("MLSNumber", "250", "50", MLSNumber, "Textbox", "", "", "", "", "") & "<br/>")

        'Images
        SB.Send(component.Upload_Select_Files(FilesUploadedCount, Me.GetModuleID, strID, ""))

        '---------------------------------------------------------------- Long Desc
        SB.Send(component.makeLabel("Description", False, True, False, False, "", "", "") & "<br/>")
        ' The description editor is instance 1, which matches the Verify_Form check on
        ' RStateDescription; it is filled with the stored description text.
        SB.Send(component.insWYSIWYG("RStateDescription", "540", "300", "Property", strPropertyDesc, False, "", "1", False, False, False) & "<br/>")
        '---------------------------------------------------------------------
        SB.Send(component.insHidden("AgentID", AgentID, ""))

        '---------------------------------------------------------------- Property Type
        SB.Send(component.makeLabel("Property Type", False, True, False, False, "", "", ""))
        SB.Send("<select name=""PropertyType"">")

        ' There are two different PropertyType lists, chosen by the CompanyCountry setting. The
        ' same number means different things: 2 is Business in the nz list but Condo in the other.
        ' An option is marked selected when Val of the stored value equals it. On a new record the
        ' value is empty, so Val gives 0, no option matches and the browser shows the first
        ' option.
        If component.Setup(991, "CompanyCountry") = "nz" Then
            SB.Send("<option value=""1""" & IIf(Val(strPropertyType) = 1, " selected=""selected""", "") & ">" & component.LangText("Apartment", True) & "</option>")
            SB.Send("<option value=""2""" & IIf(Val(strPropertyType) = 2, " selected=""selected""", "") & ">" & component.LangText("Business", True) & "</option>")
            SB.Send("<option value=""3""" & IIf(Val(strPropertyType) = 3, " selected=""selected""", "") & ">" & component.LangText("Coastal/Beach", True) & "</option>")
            SB.Send("<option value=""4""" & IIf(Val(strPropertyType) = 4, " selected=""selected""", "") & ">" & component.LangText("Commercial", True) & "</option>")
            SB.Send("<option value=""5""" & IIf(Val(strPropertyType) = 5, " selected=""selected""", "") & ">" & component.LangText("Home & Income", True) & "</option>")
            SB.Send("<option value=""6""" & IIf(Val(strPropertyType) = 6, " selected=""selected""", "") & ">" & component.LangText("House", True) & "</option>")
            SB.Send("<option value=""7""" & IIf(Val(strPropertyType) = 7, " selected=""selected""", "") & ">" & component.LangText("Lake/River", True) & "</option>")
            SB.Send("<option value=""8""" & IIf(Val(strPropertyType) = 8, " selected=""selected""", "") & ">" & component.LangText("Lifestyle", True) & "</option>")
            SB.Send("<option value=""9""" & IIf(Val(strPropertyType) = 9, " selected=""selected""", "") & ">" & component.LangText("Lifestyle Vacant", True) & "</option>")
            SB.Send("<option value=""10""" & IIf(Val(strPropertyType) = 10, " selected=""selected""", "") & ">" & component.LangText("Rural", True) & "</option>")
            SB.Send("<option value=""11""" & IIf(Val(strPropertyType) = 11, " selected=""selected""", "") & ">" & component.LangText("Section", True) & "</option>")
            SB.Send("<option value=""12""" & IIf(Val(strPropertyType) = 12, " selected=""selected""", "") & ">" & component.LangText("Townhouse", True) & "</option>")
            SB.Send("<option value=""13""" & IIf(Val(strPropertyType) = 13, " selected=""selected""", "") & ">" & component.LangText("Townhouse/Unit", True) & "</option>")
            SB.Send("<option value=""14""" & IIf(Val(strPropertyType) = 14, " selected=""selected""", "") & ">" & component.LangText("Unit", True) & "</option>")
        Else
            ' Codes in this list run 1 to 5 and then 11 to 14. A stored value between 6 and 10
            ' therefore leaves no option selected here.
            SB.Send("<option value=""1""" & IIf(Val(strPropertyType) = 1, " selected=""selected""", "") & ">" & component.LangText("Apartment", True) & "</option>")
            SB.Send("<option value=""2""" & IIf(Val(strPropertyType) = 2, " selected=""selected""", "") & ">" & component.LangText("Condo", True) & "</option>")
            SB.Send("<option value=""3""" & IIf(Val(strPropertyType) = 3, " selected=""selected""", "") & ">" & component.LangText("House", True) & "</option>")
            SB.Send("<option value=""4""" & IIf(Val(strPropertyType) = 4, " selected=""selected""", "") & ">" & component.LangText("Land/Lot", True) & "</option>")
            SB.Send("<option value=""5""" & IIf(Val(strPropertyType) = 5, " selected=""selected""", "") & ">" & component.LangText("Town House", True) & "</option>")
            SB.Send("<option value=""11""" & IIf(Val(strPropertyType) = 11, " selected=""selected""", "") & ">" & component.LangText("Commercial Land/Lot", True) & "</option>")
            SB.Send("<option value=""12""" & IIf(Val(strPropertyType) = 12, " selected=""selected""", "") & ">" & component.LangText("Commercial Building (Buy)", True) & "</option>")
            SB.Send("<option value=""13""" & IIf(Val(strPropertyType) = 13, " selected=""selected""", "") & ">" & component.LangText("Commercial Building (Rent)", True) & "</option>")
            SB.Send("<option value=""14""" & IIf(Val(strPropertyType) = 14, " selected=""selected""", "") & ">" & component.LangText("Furnished Rooms (Rent)", True) & "</option>")
        End If

        SB.Send("</select><br/>")

        '---------------------------------------------------------------- Status
        SB.Send(component.makeLabel("Status", False, True, False, False, "", "", ""))
        SB.Send("<select name=""Status"">")
        ' Uses the same Val matching as above. A new record has an empty status, so Available is
        ' shown first and is what gets posted unless it is changed.
        SB.Send("<option value=""1""" & IIf(Val(strStatus) = 1, " selected=""selected""", "") & ">" & component.LangText("Available", True) & "</option>")
        SB.Send("<option value=""2""" & IIf(Val(strStatus) = 2, " selected=""selected""", "") & ">" & component.LangText("Not Available", True) & "</option>")
        SB.Send("<option value=""3""" & IIf(Val(strStatus) = 3, " selected=""selected""", "") & ">" & component.LangText("Available (Show on Site)", True) & "</option>")
        SB.Send("</select><br/>")
        '------------------------------------------------------------ Street Address
        SB.Send(component.makeLabel("Street Address", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("StreetAddress", "200", "100", strAddress, "Textbox", "", "", "", "", "") & "<br/>")
        '---------------------------------------------------------------- City
        Select Case component.Setup(991, "CompanyCountry")
            Case "nz"
                SB.Send(USR_Search_All_Canterbury("frmProperty", True))
            Case "nl"
                SB.Send(component.makeLabel("City", False, True, False, False, "", "", ""))
                SB.Send(component.insTextbox("City", "200", "100", strCity, "Textbox", "", "", "", "", "") & "<br/>")
            Case Else
                SB.Send(component.makeLabel("City", False, True, False, False, "", "", ""))
                SB.Send(component.insTextbox("City", "200", "100", strCity, "Textbox", "", "", "", "", "") & "<br/>")
                '---------------------------------------------------------------- County
                SB.Send(component.makeLabel("County", False, True, False, False, "", "", ""))
                SB.Send(component.insTextbox("County", "200", "100", strCounty, "Textbox", "", "", "", "", "") & "<br/>")
        End Select

        'State Drop Down List
        If component.Setup(GetModuleID, "RStateStateDrop") <> "No" Then
            SB.Send(component.makeLabel("State/Province", False, True, False, False, "", "", ""))
            ' The state list is given the current country as well as the state.
            SB.Send(component.insStateList(strState, strCountry, "200") & "<br/>")
        Else
            SB.Send(component.insHidden("State", strState, ""))
        End If

        '------------------------------------------------------------- Postal Code
        SB.Send(component.makeLabel("Postal Code", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("PostalCode", "50", "20", strPostalCode, "Textbox", "", "", "", "", "") & "<br/>")

        'Country Drop Down List
        If component.Setup(GetModuleID, "RStateCountryDrop") <> "No" Then
            SB.Send(component.makeLabel("Country", False, True, False, False, "", "", ""))
            SB.Send(component.insCountryList(strCountry, "frmProperty", "", "Country") & "<br/>")
        Else
            ' The hidden fallback keeps the stored or profile country in the post when the country
            ' list is turned off.
            SB.Send(component.insHidden("Country", strCountry, ""))
        End If

        '---------------------------------------------------------------- Year Built
        SB.Send(component.makeLabel("Year Built", False, True, False, False, "", "", ""))
        ' Year, room counts and sizes are plain textboxes kept as strings. None of them is among
        ' the fields passed to Verify_Form above.
        SB.Send(component.insTextbox("YearBuilt", "40", "4", yearBuilt, "Textbox", "", "", "", "", "") & "<br/>")
        '---------------------------------------------------------------- Number of Bedrooms 
        SB.Send(component.makeLabel("# of Bedrooms", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("NumBedrooms", "40", "4", numberBedrooms, "Textbox", "", "", "", "", "") & "<br/>")
        '---------------------------------------------------------------- Number of Bathrooms
        SB.Send(component.makeLabel("# of Bathrooms", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("NumBathrooms", "40", "4", numberBathrooms, "Textbox", "", "", "", "", "") & "<br/>")
        '---------------------------------------------------------------- Number of Rooms
        SB.Send(component.makeLabel("# of Rooms", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("NumRooms", "40", "4", numberRooms, "Textbox", "", "", "", "", "") & "<br/>")

        '---------------------------------------------------------------- SQ Feet
        SB.Send(component.makeLabel("SQ Feet", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("SQFeet", "100", "20", sqfeet, "Textbox", "", "", "", "", "") & "<br/>")
        '---------------------------------------------------------------- Type
        SB.Send(component.makeLabel("Type", False, True, False, False, "", "", ""))
        SB.Send("<select name=""Type"">")
        ' The Type and Style selects use the same Val matching as Property Type, so new records
        ' show their first option.
        SB.Send("<option value=""1""" & IIf(Val(strType) = 1, " selected=""selected""", "") & ">" & component.LangText("Ready to Move In", True) & "</option>")
        SB.Send("<option value=""2""" & IIf(Val(strType) = 2, " selected=""selected""", "") & ">" & component.LangText("Fixer-Upper", True) & "</option>")
        SB.Send("<option value=""3""" & IIf(Val(strType) = 3, " selected=""selected""", "") & ">" & component.LangText("Furnished", True) & "</option>")
        SB.Send("</select><br/>")
        '------------------------------------------------------------------ Style
        SB.Send(component.makeLabel("Style", False, True, False, False, "", "", ""))
        SB.Send("<select name=""Style"">")
        SB.Send("<option value=""1""" & IIf(Val(strStyle) = 1, " selected=""selected""", "") & ">" & component.LangText("Beach House", True) & "</option>")
        SB.Send("<option value=""2""" & IIf(Val(strStyle) = 2, " selected=""selected""", "") & ">" & component.LangText("Bungalow", True) & "</option>")
        SB.Send("<option value=""3""" & IIf(Val(strStyle) = 3, " selected=""selected""", "") & ">" & component.LangText("Cabin", True) & "</option>")
        SB.Send("<option value=""4""" & IIf(Val(strStyle) = 4, " selected=""selected""", "") & ">" & component.LangText("Colonial", True) & "</option>")
        SB.Send("<option value=""5""" & IIf(Val(strStyle) = 5, " selected=""selected""", "") & ">" & component.LangText("Commercial", True) & "</option>")
        SB.Send("<option value=""6""" & IIf(Val(strStyle) = 6, " selected=""selected""", "") & ">" & component.LangText("Farmhouse", True) & "</option>")
        SB.Send("<option value=""7""" & IIf(Val(strStyle) = 7, " selected=""selected""", "") & ">" & component.LangText("Multi-Level", True) & "</option>")
        SB.Send("<option value=""8""" & IIf(Val(strStyle) = 8, " selected=""selected""", "") & ">" & component.LangText("Multi-Unit", True) & "</option>")
        SB.Send("<option value=""9""" & IIf(Val(strStyle) = 9, " selected=""selected""", "") & ">" & component.LangText("One-Story", True) & "</option>")
        SB.Send("<option value=""10""" & IIf(Val(strStyle) = 10, " selected=""selected""", "") & ">" & component.LangText("Ranch", True) & "</option>")
        SB.Send("<option value=""11""" & IIf(Val(strStyle) = 11, " selected=""selected""", "") & ">" & component.LangText("Two-Story", True) & "</option>")
        SB.Send("</select><br/>")
        '------------------------------------------------------------- Size of Master 
        SB.Send(component.makeLabel("Master Bedroom Size", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("SizeMBedroom", "100", "20", strMasterSize, "Textbox", "", "", "", "", "") & "<br/>")
        '------------------------------------------------------------- Size of Living
        SB.Send(component.makeLabel("Living Room Size", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("SizeLivingRoom", "100", "20", strLivingSize, "Textbox", "", "", "", "", "") & "<br/>")
        '------------------------------------------------------------- Size of Dining Room
        SB.Send(component.makeLabel("Dining Room Size", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("SizeDiningRoom", "100", "20", strDiningSize, "Textbox", "", "", "", "", "") & "<br/>")
        '-------------------------------------------------------------- Size of Kitchen
        SB.Send(component.makeLabel("Kitchen Size", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("SizeKitchen", "100", "20", strKitchenSize, "Textbox", "", "", "", "", "") & "<br/>")
        '-------------------------------------------------------------- Size of Lot
        SB.Send(component.makeLabel("Land/Lot Size", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("SizeLot", "100", "20", strLotSize, "Textbox", "", "", "", "", "") & "<br/>")

        '--------------------------------------------------------------- Garage
        SB.Send(component.makeLabel("Garage", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("Garage", "200", "40", strGarage, "Textbox", "", "", "", "", "") & "<br/>")

        '--------------------------------------------------------------- Heating
        SB.Send(component.makeLabel("Heating", False, True, False, False, "", "", ""))
        SB.Send(component.insTextbox("Heating", "200", "40", strHeating, "Textbox", "", "", "", "", "") & "<br/>")

        '--------------------------------------------------------------- Features of home Interior
        SB.Send(component.makeLabel("Interior Features", False, True, False, False, "", "", "") & "<br/>")
        ' Instance number 2 ties this editor to the FeatureInterior check in the Verify script.
        SB.Send(component.insWYSIWYG("FeatureInterior", "540", "300", "Property", strFeaturesInterior, False, "", "2", False, False, False) & "<br/>")
        '-------------------------------------------------------------- Features of home Exterior
        SB.Send(component.makeLabel("Exterior Features", False, True, False, False, "", "", "") & "<br/>")
        ' Instance number 3 ties this editor to the FeatureExterior check, which is also the END
        ' call of the Verify script.
        SB.Send(component.insWYSIWYG("FeatureExterior", "540", "300", "Property", strFeaturesExterior, False, "", "3", False, False, False) & "<br/>")

        'Custom Fields
        SB.Send(component.Custom_Fields_User_List("frmProperty", Me.GetModuleID, component.Request("PropertyID", True), MemberID, "", "1m"))

        '-------------------------------------------------------------- buttons
        SB.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        ' Closes the fieldset opened by startFieldset, whose target URL depends on fromAdmin.
        SB.Send(component.endFieldset())
        Return SB.HTMLsource
    End Function

End Class
