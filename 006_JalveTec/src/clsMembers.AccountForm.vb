Imports System.Web
Imports System.Web.HttpContext

Partial Public Class clsMembers

#Region "Administration ------------------------------------------------------"

#Region "Public ---------------------------------------------------------------"

    ''' <summary>
    ''' Builds the whole signup page as one HTML string. A visitor who is already signed in is sent
    ''' to account.aspx. If the startup class has a priced product, the visitor gets the membership
    ''' confirmation screen. A private site or a full demo gets a short message. Every other visitor
    ''' gets the registration form, which is pre-filled from the values the last submit posted back.
    ''' </summary>
    Public Function ADM_Members_Account_Form() As String

        ' Every fragment is appended through Send. Each exit path returns sb.HTMLsource, so an
        ' early exit still returns whatever was sent before it.
        Dim sb As New StringBlock
        Dim objInfo As DataSet = New DataSet
        Dim objInfo2 As DataSet = New DataSet
        Dim strCountry As String = ""
        Dim strState As String = ""
        Dim lngAge As Long = 0
        Dim strUsername As String = ""
        Dim strPassword As String = ""
        Dim strSecret_Question As String = ""
        Dim strSecret_Answer As String = ""
        Dim strEmailAddress As String = ""
        Dim strFirstName As String = ""
        Dim strLastName As String = ""
        Dim strAddress As String = ""
        Dim strCity As String = ""
        Dim strZipCode As String = ""
        Dim strGender1 As String = ""
        Dim strGender0 As String = ""
        Dim strBirthDate As String = ""
        Dim strPhone As String = ""
        Dim strPayPal As String = ""
        ' These two hold the selected attribute for the Yes and No friends options. Only
        ' strFriends1 is ever set (for a new visitor), so Yes starts selected.
        Dim strFriends1 As String = ""
        Dim strFriends2 As String = ""
        Dim lngMemberLevel As Long = 0
        Dim strMSN As String = ""
        Dim strSkinFolder As String = ""
        Dim strReferralID As String = ""
        Dim strAffiliateOptions As String = ""
        Dim strLang As String = ""
        ' The default membership class. It is used for the paid-product check and for the free
        ' startup row in the membership list.
        Dim lngStartupClass As Long = 0D

        ' Val gives 0 for empty or non-numeric text, so an unset value leaves the startup class at
        ' 0.
        lngStartupClass = Val(component.Setup(997, "StartupClass"))

        Dim x As Integer = 0
        Dim strRequired As String = ""

        ' The portal value replaces the global one only when it is positive. For example, global
        ' "3" with portal "5" gives 5, while global "3" with portal "" stays 3.
        If component.intPortalID > 0 Then
            If Val(component.PortalSetup("StartClass")) > 0 Then lngStartupClass = Val(component.PortalSetup("StartClass"))
        End If


        ' A referral passed in the query is stored in the session so it survives later requests.
        ' It is read back below to pre-fill or hide the referral fields.
        If Not component.Request("AffiliateID", True) = "" Then
            HttpContext.Current.Session("ReferralID") = component.Request("AffiliateID", True)
        End If

        ' Looks up the member row for the session user. No row, no user name or no user id means
        ' the visitor is not signed in, and only then is the form built.
        objInfo = control.ExecuteSQL(1, "SELECT * FROM Members WHERE UserID='" & component.Session_User_ID() & "'")
        ' Or is not short-circuited, so all three tests run even after one is already true.
        If objInfo.Tables(0).Rows.Count = 0 Or component.Session_User_Name() = "" Or component.Session_User_ID() = "" Then

            strUsername = component.Request("Username", True)
            strPayPal = component.Request("PayPal", True)
            strState = component.Request("State", True)
            ' The date is rebuilt as year-month-day from three fields. On a first visit all three
            ' are empty, which gives "--", and that value is handed to insAgeSelect further down.
            strBirthDate = component.Request("BirthYear", True) & "-" & component.Request("BirthMonth", True) & "-" & component.Request("BirthDay", True)
            strPassword = component.Request("Password", True)
            strSecret_Question = component.Request("Secret_Question", True)
            strSecret_Answer = component.Request("Secret_Answer", True)
            strEmailAddress = component.Request("EmailAddress", True)
            strFirstName = component.Request("FirstName", True)
            strLastName = component.Request("LastName", True)
            strAddress = component.Request("StreetAddress", True)
            strCity = component.Request("City", True)
            strZipCode = component.Request("ZipCode", True)

            strLang = component.Request("Lang", True)
            ' Falls back to the company country setting, so the country list and the state list
            ' always have a starting country.
            If Not component.Request("Country", True) = "" Then
                strCountry = component.Request("Country", True)
            Else
                strCountry = component.Setup(991, "CompanyCountry")
            End If

            ' The skin folder comes first from the request, then from the portal layout, then from
            ' the global layout.
            If Not component.Request("SkinFolder", True) = "" Then
                strSkinFolder = component.Request("SkinFolder", True)
            ElseIf component.intPortalID > 0 Then
                strSkinFolder = component.PortalSetup("WEBSITELAYOUT")
            Else
                strSkinFolder = component.Setup(993, "WebsiteLayout")
            End If

            ' Empty gender together with a username means a resubmitted form where gender was
            ' never picked, so neither radio is checked. "0" checks Female. Anything else checks
            ' Male, including a first visit where both values are empty.
            If component.Request("Gender", True) = "" And Not component.Request("Username", True) = "" Then
                'do nothing
            ElseIf component.Request("Gender", True) = "0" Then
                strGender0 = " checked=""checked"""
            Else
                strGender1 = " checked=""checked"""
            End If
            strPhone = component.Request("PhoneNumber", True)

            ' The session value is Nothing when no referral was ever stored. VB compares Nothing
            ' equal to "", so the empty test below still works.
            strReferralID = HttpContext.Current.Session("ReferralID")
            strFriends1 = " selected=""selected"""

            ' Resolves a stored referral by trying username first, then email, and otherwise
            ' treating it as an affiliate ID. strAffiliateOptions records which lookup matched,
            ' and the options list and the hidden field use it later.
            If Not strReferralID = "" Then
                objInfo2 = control.ExecuteSQL(1, "SELECT Username FROM Members WHERE UserName='" & component.FixWord(strReferralID) & "'")
                If objInfo2.Tables(0).Rows.Count > 0 Then
                    strAffiliateOptions = "UserName"
                    ' Replaces the referral text with the spelling stored in the database.
                    strReferralID = component.openNull(objInfo2.Tables(0).Rows(0).Item("Username"), False)
                End If
                objInfo2.Dispose()

                If strAffiliateOptions = "" Then
                    ' Runs only when the username lookup found nothing, so a value that matches
                    ' both a username and an email is treated as a username.
                    objInfo2 = control.ExecuteSQL(1, "SELECT EmailAddress FROM Members WHERE EmailAddress='" & component.FixWord(strReferralID) & "'")
                    If objInfo2.Tables(0).Rows.Count > 0 Then
                        strAffiliateOptions = "EmailAddress"
                        strReferralID = component.openNull(objInfo2.Tables(0).Rows(0).Item("EmailAddress"), False)
                    End If
                    objInfo2.Dispose()
                End If

                ' An unmatched referral is kept as typed and labelled as an affiliate ID.
                If strAffiliateOptions = "" Then strAffiliateOptions = "AffiliateID"
            End If
        Else
            ' Signed-in members do not get a second signup form.
            component.Redirect("account.aspx")
        End If
        objInfo.Dispose()


        ' This check is skipped in the in-cart membership flow. Otherwise it looks for a product
        ' with model number "1-<startup class>" in module 38. A non-zero unit or recurring price
        ' replaces the form with the progress bar and the membership chooser. For example, class 4
        ' with UnitPrice 0 and RecurringPrice 9.95 shows the chooser.
        If Not component.Request("DoAction", True) = "Membership" Then

            objInfo = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ModelNumber='1-" & component.FixWord(lngStartupClass) & "' AND ModuleID='38'")
            If objInfo.Tables(0).Rows.Count > 0 Then
                If Not Val(component.openNull(objInfo.Tables(0).Rows(0).Item("UnitPrice"), False)) = 0 Or Not Val(component.openNull(objInfo.Tables(0).Rows(0).Item("RecurringPrice"), False)) = 0 Then
                    Dim objAccount As New clsAccount
                    Dim objViewCart As New clsViewCart
                    sb.Send(objViewCart.PUB_Progress_Bar("Confirm Membership", True, True))
                    sb.Send(objAccount.USR_Memberships())
                    ADM_Members_Account_Form = sb.HTMLsource
                    Exit Function
                End If
            End If
            objInfo.Dispose()

        End If

        ' The country script and the verification form are sent before the private-site and demo
        ' checks, so they appear in the output even when those checks stop early.
        sb.Send(component.CountryJavaScript())
        sb.Send(PUB_Signup_Verify_Form(""))

        ' On a private site only the message is returned and no fields are rendered.
        If component.CheckPriSite() Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("This website is only for private members.", True) & "</p>")
            ADM_Members_Account_Form = sb.HTMLsource
            Exit Function
        End If

        ' Serial_Information returns the text "True" in demo mode. Every member row is then
        ' counted, and more than 50 stops signup; for example, 51 existing members block a new
        ' one.
        If component.Serial_Information(0, clsFunctions.enSerialReturn.isDemo, "") = "True" Then
            objInfo = control.ExecuteSQL(1, "SELECT UserID FROM Members ORDER BY Username")
            If objInfo.Tables(0).Rows.Count > 50 Then
                sb.Send("<p align=""center"">" & component.LangText("The maximum number of users have signed up in demo mode.", True) & "</p>")
                ADM_Members_Account_Form = sb.HTMLsource
                Exit Function
            End If
            objInfo.Dispose()
        End If

        ' The membership flow posts into the ajaxpublicframe target and uses a different fieldset
        ' title. Both variants post to the same SaveSignup action.
        If component.Request("DoAction", True) = "Membership" Then
            sb.Send(component.startFieldset("signup.aspx?DoAction=SaveSignup", "Your Information", "Account", True, False, "ajaxpublicframe", True, ""))
        Else
            sb.Send(component.startFieldset("signup.aspx?DoAction=SaveSignup", "Register Now", "Account", True, False, "", True, ""))
        End If

        ' Carries the return address through the post unchanged.
        sb.Send(component.insHidden("ComeBackTo", component.Request("ComeBackTo", True), ""))

        ' Title and description are stored encoded and are decoded into live HTML. A line break
        ' goes between them only when both exist.
        If Trim(component.Setup(997, "SignupSecTitle")) <> "" Then
            sb.Send(clsEncoding.HTMLDecode(component.Setup(997, "SignupSecTitle")))
        End If
        If Trim(component.Setup(997, "SignupSecDesc")) <> "" Then
            If Trim(component.Setup(997, "SignupSecTitle")) <> "" Then
                sb.Send("<br/>")
            End If
            sb.Send(clsEncoding.HTMLDecode(component.Setup(997, "SignupSecDesc")))
        End If

        ' Two breaks follow when either text was shown, which separates them from the fields
        ' below.
        If Not Trim(component.Setup(997, "SignupSecTitle")) = "" Or Not Trim(component.Setup(997, "SignupSecDesc")) = "" Then
            sb.Send("<br/><br/>")
        End If


        Dim lngMemID As Long = 0D
        Dim strMemChecked As String = ""
        Dim objLink As New DataSet
        Dim strModelParts As String()
        Dim strMemVal As String = ""
        Dim lngMemModNumb As Long = 0D
        Dim lngMemdModNumb1 As Long = 0D
        Dim strMemClassID As String = ""
        Dim strMemClassName As String = ""
        Dim strMemDescription As String = ""

        ' There are two ways to list classes. With SignupSelMem set to Yes, public classes other
        ' than IDs 1 and 2 are listed, and only those without any module 38 product appear, each
        ' marked FREE. Otherwise the list comes from the products linked to classes.
        If Trim(component.Setup(997, "SignupSelMem")) = "Yes" Then
            ' PortalIDs is pipe-delimited, for example "|3|5|". LIKE '%|3|%' matches portal 3, and
            ' '|-1|' marks a class that belongs to every portal.
            objInfo = control.ExecuteSQL(1, "SELECT ID,ClassName,Description FROM AccessClasses WHERE ID <> '1' AND ID <> '2' AND PrivateClass='0' AND (PortalIDs LIKE '%|" & component.intPortalID & "|%' OR PortalIDs LIKE '%|-1|%') ORDER BY ClassName")
            If objInfo.Tables(0).Rows.Count > 0 Then

                sb.Send(component.makeLabel("Select a Membership", False, True, False, False, "", "", ""))
                sb.Send("<table>")

                For Each R As DataRow In objInfo.Tables(0).Rows
                    ' The counter rises for every class row read, including rows skipped below.
                    ' The checked attribute goes only to the first row read.
                    lngMemID += 1
                    If lngMemID = 1 Then
                        strMemChecked = " checked=""checked"""
                    Else
                        strMemChecked = ""
                    End If

                    ' A product belongs to a class when its model number ends in "-<class ID>";
                    ' for example, '%-4' matches "1-4". Any such product leaves the class out of
                    ' this free list.
                    objInfo2 = control.ExecuteSQL(1, "SELECT UnitPrice,RecurringPrice,RecurringCycle FROM ShopProducts WHERE ModuleID='38' AND ModelNumber LIKE '%-" & component.FixWord(Val(component.openNull(R.Item("ID"), False))) & "' ORDER BY UnitPrice")
                    If objInfo2.Tables(0).Rows.Count = 0 Then

                        sb.Send("<tr>")

                        sb.Send("<td>" & component.insRadio("UserClass", component.openNull(R.Item("ID"), False), strMemChecked, "") & "</td>")

                        If Not component.openNull(R.Item("Description"), False) = "" Then
                            sb.Send("<td>" & component.insHref("#", component.openNull(R.Item("ClassName"), False), "", False, "", component.Verify_Alert_Box(component.openNull(R.Item("ClassName"), False), component.openNull(R.Item("Description"), False), False, False, False, True, "600", "400"), "", "", "", True, "") & "</td>")
                        Else
                            sb.Send("<td>" & component.openNull(R.Item("ClassName"), False) & "</td>")
                        End If

                        sb.Send("<td>" & component.LangText("FREE", True) & "</td>")

                        sb.Send("</tr>")

                    End If
                    objInfo2.Dispose()

                Next
                sb.Send("</table>")
            End If
            objInfo.Dispose()

        Else

            ' Joins each class to every module 38 product whose model number ends in "-<class ID>"
            ' and whose name starts with "Class Name", limited to this portal. A class with
            ' several products yields several rows.
            objInfo = control.ExecuteSQL(1, "SELECT AC.ID,SP.ProductID,SP.ModelNumber,SP.ProductName,SP.UnitPrice,SP.RecurringPrice,SP.RecurringCycle,SP.Description FROM AccessClasses AS AC,ShopProducts AS SP WHERE SP.ModuleID='38' AND SP.ModelNumber LIKE '%-'+Cast(AC.ID AS varchar) AND SP.ProductName LIKE 'Class Name%' AND (AC.PortalIDs LIKE '%|" & component.intPortalID & "|%' OR AC.PortalIDs LIKE '%|-1|%')")
            If objInfo.Tables(0).Rows.Count > 0 Then

                sb.Send(component.makeLabel("Select a Membership", False, True, False, False, "", "", ""))
                sb.Send("<table>")

                'First grab current product
                objInfo2 = control.ExecuteSQL(1, "SELECT ID,ClassName,Description FROM AccessClasses WHERE ID='" & Val(lngStartupClass) & "' AND (PortalIDs LIKE '%|" & component.intPortalID & "|%' OR PortalIDs LIKE '%|-1|%')")
                If objInfo2.Tables(0).Rows.Count > 0 Then
                    strMemClassID = component.openNull(objInfo2.Tables(0).Rows(0).Item("ID"), False)
                    strMemClassName = component.openNull(objInfo2.Tables(0).Rows(0).Item("ClassName"), False)
                    strMemDescription = component.openNull(objInfo2.Tables(0).Rows(0).Item("Description"), False)
                End If
                objInfo2.Dispose()
                ' Checks whether the startup class has a priced product of its own. With zero rows
                ' it gets a FREE row here, because the loop below would never list it.
                objInfo2 = control.ExecuteSQL(1, "SELECT AC.ID FROM AccessClasses AS AC,ShopProducts AS SP WHERE SP.ModuleID='38' AND SP.ModelNumber LIKE '%-'+Cast(AC.ID AS varchar) AND SP.ProductName LIKE 'Class Name%' AND AC.ID='" & Val(lngStartupClass) & "' AND (AC.PortalIDs LIKE '%|" & component.intPortalID & "|%' OR AC.PortalIDs LIKE '%|-1|%')")
                If objInfo2.Tables(0).Rows.Count = 0 Then
                    ' Nothing has been counted yet at this point, so this row, when added, is
                    ' always the checked one.
                    lngMemID += 1
                    If lngMemID = 1 Then
                        strMemChecked = " checked=""checked"""
                    Else
                        strMemChecked = ""
                    End If
                    sb.Send("<tr>")

                    sb.Send("<td>" & component.insRadio("UserClass", strMemClassID, strMemChecked, "") & "</td>")
                    If strMemDescription <> "" Then
                        sb.Send("<td>" & component.insHref("#", strMemClassName, "", False, "", component.Verify_Alert_Box(strMemClassName, strMemDescription, False, False, False, True, "600", "400"), "", "", "", True, "") & "</td>")
                    Else
                        sb.Send("<td>" & strMemClassName & "</td>")
                    End If

                    sb.Send("<td>" & component.LangText("FREE", True) & "</td>")

                    sb.Send("</tr>")
                End If
                objInfo2.Dispose()

                For Each R As DataRow In objInfo.Tables(0).Rows
                    ' Splits the model number on dashes; "1-4" gives {"1","4"}. ReDim Preserve
                    ' forces exactly two slots, so index 1 exists even with no dash ("abc" gives
                    ' {"abc", Nothing}), and extra parts such as "1-4-x" are dropped.
                    strModelParts = Split(component.openNull(R.Item("ModelNumber"), False), "-", -1, CompareMethod.Binary)
                    ReDim Preserve strModelParts(1)
                    ' strMemVal holds the class ID from the previous row. Only back-to-back rows
                    ' for the same class collapse into one radio.
                    If Not strMemVal = strModelParts(1) Then
                        ' Private classes are skipped here. The portal filter was already applied
                        ' by the join.
                        objInfo2 = control.ExecuteSQL(1, "SELECT ID,ClassName,Description FROM AccessClasses WHERE ID='" & component.FixWord(strModelParts(1)) & "' AND PrivateClass='0'")
                        If objInfo2.Tables(0).Rows.Count > 0 Then
                            lngMemID += 1
                            If lngMemID = 1 Then
                                strMemChecked = " checked=""checked"""
                            Else
                                strMemChecked = ""
                            End If

                            sb.Send("<tr>")

                            sb.Send("<td>" & component.insRadio("UserClass", component.openNull(objInfo2.Tables(0).Rows(0).Item("ID"), False), strMemChecked, "") & "</td>")

                            If Not component.openNull(objInfo2.Tables(0).Rows(0).Item("Description"), False) = "" Then
                                sb.Send("<td>" & component.insHref("#", component.openNull(objInfo2.Tables(0).Rows(0).Item("ClassName"), False), "", False, "", component.Verify_Alert_Box(component.openNull(objInfo2.Tables(0).Rows(0).Item("ClassName"), False), component.openNull(objInfo2.Tables(0).Rows(0).Item("Description"), False), False, False, False, True, "600", "400"), "", "", "", True, "") & "</td>")
                            Else
                                sb.Send("<td>" & component.openNull(objInfo2.Tables(0).Rows(0).Item("ClassName"), False) & "</td>")
                            End If

                            ' The price cell uses the unit price, recurring price and cycle of the
                            ' first product row of each run for that class.
                            sb.Send("<td>" & USR_Memberships_Pricing(component.Format_Double(component.openNull(R.Item("UnitPrice"), False)), component.Format_Double(component.openNull(R.Item("RecurringPrice"), False)), component.openNull(R.Item("RecurringCycle"), False)) & "</td>")

                            sb.Send("</tr>")
                        End If
                        objInfo2.Dispose()
                    End If
                    ' Updated after every row, whether it was rendered or not, so the duplicate
                    ' check always compares with the row just before.
                    strMemVal = strModelParts(1)
                Next

                sb.Send("</table>")
            End If
            objInfo.Dispose()

        End If

        ' A username box appears only when AutoUser is empty; otherwise no username field is sent.
        If Trim(component.Setup(997, "AutoUser")) = "" Then
            sb.Send(component.makeLabel("Username", True, True, False, False, "", "", ""))
            sb.Send(component.insTextbox("Username", "200", "25", strUsername, "Textbox", "", "", "", "", "") & "<br/>")
        End If

        sb.Send(component.makeLabel("Password", True, True, False, False, "", "", ""))
        ' Both password boxes are refilled with the posted password, so a failed submit does not
        ' force retyping.
        sb.Send(component.insPassword("Password", "200", "15", strPassword, "Textbox", "") & "<br/>")
        sb.Send(component.makeLabel("Re-type Password", True, True, False, False, "", "", ""))
        sb.Send(component.insPassword("PasswordRe", "200", "15", strPassword, "Textbox", "") & "<br/>")
        sb.Send(component.makeLabel("Secret Question", True, True, False, False, "", "", ""))
        ' questions(8) declares nine slots, 0 to 8. The selected option is matched on the
        ' translated text, so a question posted in another language selects nothing.
        Dim questions(8) As String
        questions(0) = component.LangText("Name of your favorite pet?", True)
        questions(1) = component.LangText("In what city were you born?", True)
        questions(2) = component.LangText("What high school did you attend?", True)
        questions(3) = component.LangText("Your favorite movie?", True)
        questions(4) = component.LangText("Your mother's maiden name?", True)
        questions(5) = component.LangText("What street did you grow up on?", True)
        questions(6) = component.LangText("Make of your first car?", True)
        questions(7) = component.LangText("When is your anniversary?", True)
        questions(8) = component.LangText("What is your favorite color?", True)
        sb.Send("<select name=""Secret_Question"" style=""width:200px"">")
        Dim i As Integer
        For i = LBound(questions) To UBound(questions)
            sb.Send("<option value=""" & questions(i) & """" & IIf(strSecret_Question = questions(i), " selected=""selected""", "") & ">" & questions(i) & "</option>")
        Next
        sb.Send("</select><br/>")

        sb.Send(component.makeLabel("Secret Answer", True, True, False, False, "", "", ""))
        sb.Send(component.insTextbox("Secret_Answer", "200", "100", strSecret_Answer, "Textbox", "", "", "", "", "") & "<br/>")
        sb.Send(component.makeLabel("Email Address", True, True, False, False, "", "", ""))
        sb.Send(component.insTextbox("EmailAddress", "200", "100", strEmailAddress, "Textbox", "", "", "", "", "") & "<br/>")
        sb.Send(component.makeLabel("First, Last Name", True, True, False, False, "", "", ""))
        sb.Send(component.insTextbox("FirstName", "95", "50", strFirstName, "Textbox", "", "", "", "", "") & " " & component.insTextbox("LastName", "95", "50", strLastName, "Textbox", "", "", "", "", "") & "<br/>")

        ' When the country is not asked, a hidden "us" is posted, so the Country field always
        ' arrives with the submit.
        If component.Setup(994, "AskCountry") = "Yes" Then
            sb.Send(component.makeLabel("Country", IIf(component.Setup(0D, "ReqAddress") = "Yes", True, False), True, False, False, "", "", ""))
            sb.Send(component.insCountryList(strCountry, "frmAccount", "", "Country") & "<br/>")
        Else
            sb.Send(component.insHidden("Country", "us", ""))
        End If

        ' With a postal lookup key set, the postcode box comes before the street fields. Changing
        ' it loads account_ajax.aspx into the ajaxpublicframe iframe with the typed code. A street
        ' number box is added as well.
        If component.Setup(994, "AskZipCode") = "Yes" And Not component.Setup(997, "Pro6ppAPI") = "" Then
            sb.Send(component.makeLabel("Postal Code", IIf(component.Setup(994, "ReqAddress") = "Yes", True, False), True, False, False, "", "", ""))
            sb.Send(component.insTextbox("ZipCode", "100", "10", strZipCode, "Textbox", "document.getElementById('ajaxpublicframe').src='account_ajax.aspx?DoAction=Pro6pp&PostalCode='+this.value;", "", "", "", "") & "<br/>")
            sb.Send(component.makeLabel("Street Number", IIf(component.Setup(994, "ReqAddress") = "Yes", True, False), True, False, False, "", "", ""))
            sb.Send(component.insTextbox("StreetNumber", "200", "100", "", "Textbox", "", "", "", "", "") & "<br/>")
        End If

        If component.Setup(994, "AskStreetAddress") = "Yes" Then
            sb.Send(component.makeLabel("Street Address", IIf(component.Setup(0D, "ReqAddress") = "Yes", True, False), True, False, False, "", "", ""))
            sb.Send(component.insTextbox("StreetAddress", "200", "100", strAddress, "Textbox", "", "", "", "", "") & "<br/>")
        Else
            sb.Send(component.insHidden("StreetAddress", "", ""))
        End If

        If component.Setup(994, "AskCity") = "Yes" Then
            sb.Send(component.makeLabel("City/Town", IIf(component.Setup(994, "ReqAddress") = "Yes", True, False), True, False, False, "", "", ""))
            sb.Send(component.insTextbox("City", "200", "40", strCity, "Textbox", "", "", "", "", "") & "<br/>")
        Else
            sb.Send(component.insHidden("City", "", ""))
        End If

        ' The state list is filtered by the starting country. No hidden State field is sent when
        ' the state is not asked.
        If component.Setup(994, "AskState") = "Yes" Then
            sb.Send(component.makeLabel("State/Province", IIf(component.Setup(994, "ReqAddress") = "Yes", True, False), True, False, False, "", "", ""))
            sb.Send(component.insStateList(strState, strCountry, "") & "<br/>")
        End If

        ' This is the plain postcode box, used when no lookup key is set. Together with the block
        ' above, AskZipCode=Yes always yields exactly one ZipCode field.
        If component.Setup(994, "AskZipCode") = "Yes" And component.Setup(997, "Pro6ppAPI") = "" Then
            sb.Send(component.makeLabel("Postal Code", IIf(component.Setup(0D, "ReqAddress") = "Yes", True, False), True, False, False, "", "", ""))
            sb.Send(component.insTextbox("ZipCode", "100", "10", strZipCode, "Textbox", "", "", "", "", "") & "<br/>")
        End If
        If component.Setup(994, "AskGender") = "Yes" Then
            sb.Send(component.makeLabel("Gender", IIf(component.Setup(994, "ReqGender") = "Yes", True, False), True, False, False, "", "", ""))
            sb.Send(component.insRadio("Gender", "1", strGender1, "") & " " & component.LangText("Male", True) & " " & component.insRadio("Gender", "0", strGender0, "") & " " & component.LangText("Female", True) & "<br/>")
        Else
            ' Gender defaults to "0" when it is not asked.
            sb.Send(component.insHidden("Gender", "0", ""))
        End If
        If component.Setup(994, "AskBirthDate") = "Yes" Then
            sb.Send(component.makeLabel("Birth Date", IIf(component.Setup(994, "ReqBirthDate") = "Yes", True, False), True, False, False, "", "", ""))
            sb.Send(component.insAgeSelect(strBirthDate, 0) & "<br/>")
        Else
            ' When the birth date is not asked, today's month, day and year are posted, so the
            ' three birth fields always arrive.
            sb.Send(component.insHidden("BirthMonth", Month(Today()).ToString, ""))
            sb.Send(component.insHidden("BirthDay", Day(Today()).ToString, ""))
            sb.Send(component.insHidden("BirthYear", Year(Today()).ToString, ""))
        End If
        If component.Setup(994, "AskPhoneNumber") = "Yes" Then
            sb.Send(component.makeLabel("Phone Number", IIf(component.Setup(994, "ReqPhoneNumber") = "Yes", True, False), True, False, False, "", "", ""))
            sb.Send(component.insTextbox("PhoneNumber", "200", "12", strPhone, "Textbox", "", "", "", "", "") & "<br/>")
        End If
        ' An empty AskFriends counts as asking. Only an explicit "No" hides the choice, and then
        ' "No" is posted.
        If component.Setup(62, "FriendsEnable") = "Yes" And Not component.Setup(994, "AskFriends") = "No" Then
            sb.Send(component.LangText("Approval before a user can add you to their friends list.", True))
            sb.Send("<select name=""Friends"" class=""Dropdown"">")
            sb.Send("<option value=""Yes""" & strFriends1 & ">" & component.LangText("Yes", True) & "</option>")
            sb.Send("<option value=""No""" & strFriends2 & ">" & component.LangText("No", True) & "</option>")
            sb.Send("</select><br/>")
        Else
            sb.Send(component.insHidden("Friends", "No", ""))
        End If
        If component.Setup(994, "AskPayPal") = "Yes" Then
            sb.Send(component.makeLabel("PayPal Email", IIf(component.Setup(994, "ReqPayPal") = "Yes", True, False), True, False, False, "", "", ""))
            sb.Send(component.insTextbox("PayPal", "200", "100", strPayPal, "Textbox", "", "", "", "", "") & "<br/>")
        End If
        ' The referral inputs appear only when ShowAffiliate is absent, affiliate signup and
        ' affiliates are both on, and no referral is known yet. Otherwise the hidden fields carry
        ' the resolved referral and its type.
        If component.Request("ShowAffiliate", True) = "" And component.Setup(39, "AffiliateSignup") = "Yes" And strReferralID = "" And component.Setup(39, "AffiliateEnable") = "Enable" Then
            sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
            ' The client function rewrites the element with id idReferralUser to name the chosen
            ' referral type, keeping the required star.
            sb.Send("function updateAffiliate(objField){")
            sb.Send("var objText = document.getElementById('idReferralUser');")
            ' Inside this branch the other three terms are already true, so only AffiliateIDReq
            ' decides whether the star is shown.
            If component.Setup(39, "AffiliateSignup") = "Yes" And component.Setup(39, "AffiliateIDReq") = "Yes" And component.Setup(39, "AffiliateEnable") = "Enable" And strReferralID = "" Then
                strRequired = "*"
            End If
            sb.Send("if(objField == 'AffiliateID'){")
            sb.Send("objText.innerHTML = '" & strRequired & " " & component.LangText("Referral ID Number", True) & "';")
            sb.Send("}else{")
            sb.Send("if(objField == 'Username'){")
            sb.Send("objText.innerHTML = '" & strRequired & " " & component.LangText("Referral Username", True) & "';")
            sb.Send("}else{")
            sb.Send("if(objField == 'EmailAddress'){")
            sb.Send("objText.innerHTML = '" & strRequired & " " & component.LangText("Referral Email Address", True) & "';")
            sb.Send("}else{")
            sb.Send("}}}")
            sb.Send("}</script>")

            If component.Setup(39, "AffiliateSignup") = "Yes" And component.Setup(39, "AffiliateIDReq") = "Yes" And component.Setup(39, "AffiliateEnable") = "Enable" And strReferralID = "" Then
                sb.Send(component.makeLabel("Referral Options", True, True, False, False, "", "", ""))
            Else
                sb.Send(component.makeLabel("Referral Options", False, True, False, False, "", "", ""))
            End If

            ' Each change passes the selected option value to updateAffiliate.
            sb.Send("<select name=""AffiliateOptions"" id=""AffiliateOptions"" onchange=""updateAffiliate(document.getElementById('AffiliateOptions').value)"">")
            sb.Send("<option value=""Username""" & IIf(strAffiliateOptions = "Username", " selected=""selected""", "") & ">" & component.LangText("Referral Username", True) & "</option>")
            sb.Send("<option value=""AffiliateID""" & IIf(strAffiliateOptions = "AffiliateID", " selected=""selected""", "") & ">" & component.LangText("Referral ID Number", True) & "</option>")
            sb.Send("<option value=""EmailAddress""" & IIf(strAffiliateOptions = "EmailAddress", " selected=""selected""", "") & ">" & component.LangText("Referral Email Address", True) & "</option>")
            sb.Send("</select><br/>")
            If component.Setup(39, "AffiliateSignup") = "Yes" And component.Setup(39, "AffiliateIDReq") = "Yes" And component.Setup(39, "AffiliateEnable") = "Enable" And strReferralID = "" Then
                sb.Send(component.makeLabel("Referral Username", True, True, False, False, "", "", ""))
            Else
                sb.Send(component.makeLabel("Referral Username", False, True, False, False, "", "", ""))
            End If
            ' strReferralID is always empty here, because this branch requires no known referral.
            sb.Send(component.insTextbox("ReferralID", "200", "50", strReferralID, "Textbox", "", "", "", "", "") & "<br/>")
        Else
            sb.Send(component.insHidden("AffiliateOptions", strAffiliateOptions, ""))
            sb.Send(component.insHidden("ReferralID", strReferralID, ""))
        End If


        ' The custom user fields are rendered with a freshly generated GUID on each call.
        sb.Send(component.Custom_Fields_User_List("frmAccount", 29, "29", modIdentity.Generate_GUID(), "", "1m"))

        ' A single newsletter gets one checkbox with its name in the text. Several newsletters are
        ' laid out two per row.
        If component.Setup(24, "NewsLetEnable") = "Enable" Then
            objInfo2 = control.ExecuteSQL(1, "SELECT * FROM Newsletters WHERE PortalIDs LIKE '%|" & component.intPortalID & "|%' OR PortalIDs LIKE '%|-1|%' ORDER BY NewsletName")
            If objInfo2.Tables(0).Rows.Count > 0 Then
                If objInfo2.Tables(0).Rows.Count = 1 Then
                    ' The checkbox is named after LetterID, so each newsletter posts under its own
                    ' ID.
                    sb.Send("<br/>" & component.insCheckbox(component.openNull(objInfo2.Tables(0).Rows(0).Item("LetterID"), False), "1", "", "", "") & " " & component.LangText("Join the ""~~" & component.openNull(objInfo2.Tables(0).Rows(0).Item("NewsletName"), False) & "~~"" newsletter.", True))
                Else
                    sb.Send("<br/>" & component.LangText("Select the Newsletters you wish to join", True) & "<br/>")
                    sb.Send("<table width=""90%"" border=""0"" align=""center"">")
                    ' x advances by one or two per row. With an odd count the last row is padded;
                    ' with three newsletters, row 1 holds 0 and 1, and row 2 holds 2 plus an empty
                    ' cell.
                    Do While objInfo2.Tables(0).Rows.Count > x
                        sb.Send("<tr>")

                        sb.Send("<td width=""50%"">" & component.insCheckbox(component.openNull(objInfo2.Tables(0).Rows(x).Item("LetterID"), False), "1", "", "", "") & " " & component.openNull(objInfo2.Tables(0).Rows(x).Item("NewsletName"), False) & "</td>")
                        x += 1
                        If objInfo2.Tables(0).Rows.Count <= x Then
                            sb.Send("<td>&nbsp;</td></tr>")
                        Else
                            sb.Send("<td width=""50%"">" & component.insCheckbox(component.openNull(objInfo2.Tables(0).Rows(x).Item("LetterID"), False), "1", "", "", "") & " " & component.openNull(objInfo2.Tables(0).Rows(x).Item("NewsletName"), False) & "</td>")
                            sb.Send("</tr>")
                            x += 1
                        End If
                    Loop
                    sb.Send("</table>")
                End If
            End If
            objInfo2.Dispose()
        End If

        ' When an agreement exists, SignupAgreeNew=Yes shows a link that opens it in a popup, and
        ' any other value shows it inline in an iframe. Without an agreement, Agree is posted as
        ' "Disabled".
        If Not component.Setup(0D, "SignupAgreement") = "" Then
            If Not component.Setup(0D, "SignupAgreeNew") = "Yes" Then
                sb.Send("<br/>" & component.LangText("Signup Agreement", True))
                sb.Send("<br/><iframe style=""width:430px;height:110px;"" name=""sAgreement"" id=""sAgreement"" src=""agreement.aspx""></iframe>")
                sb.Send("<br/>" & component.LangText("I agree to the terms and conditions above.", True) & " " & component.insCheckbox("Agree", "1", "", "", "") & "<br/>")
            Else
                sb.Send(component.makeLabel("I agree to the", False, True, False, False, "", "", "") & " " & component.insHref("javascript:OpenWindow('agreement.aspx','_blank','yes','no','300','500','yes','no','no','yes')", "terms and conditions", "", True, "", "", "", "", "", True, "") & " " & component.insCheckbox("Agree", "1", "", "", ""))
            End If
        Else
            sb.Send(component.insHidden("Agree", "Disabled", ""))
        End If

        sb.Send("<br/>" & component.LangText("Validation Code", True))
        ' The image is served by signup.aspx?DoAction=Verification, and the visitor types its code
        ' into rndNumber.
        sb.Send("<br/>" & component.insImage("signup.aspx?DoAction=Verification", "Verification Image", "", "", True, "", "") & "<br/>")
        sb.Send(component.LangText("Please enter validation code below:", True) & "<br/>")
        sb.Send(component.insTextbox("rndNumber", "180", "11", "", "Textbox", "", "", "", "", ""))

        ' In the membership flow, Go Back reloads the cart user-info view into "updateinfo" with
        ' the URL-encoded ContinueURL and shows the cart table and buttons again. Continue and
        ' Register Now both call Verify().
        If component.Request("DoAction", True) = "Membership" Then
            sb.Send("<div class=""fieldsetButton"">" & component.InsButton("Go Back", "javascript:ajaxLoadPage('viewcart.aspx?DoAction=UserInfoMain&ContinueURL=" & clsEncoding.UrlEncode(component.Request("ContinueURL", True)) & "','updateinfo');document.getElementById('tblCart').style.display='';document.getElementById('cartButtons').style.display='';", "", "", "", "", "") & " " & component.InsButton("Continue", "javascript:Verify();", "", "", "", "", "") & "</div>")
        Else
            sb.Send("<div class=""fieldsetButton"">" & component.InsButton("Register Now", "javascript:Verify()", "", "", "", "", "") & "</div>")
        End If

        sb.Send(component.endFieldset())
        ' Runs after the fieldset closes so the Country and State elements exist. The try block
        ' silences the error when no State list was rendered or when Country is only a hidden
        ' field.
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sb.Send("try{StateBox(document.frmAccount.Country,document.frmAccount.State, arrItems1, arrItemsGrp1);}catch(e){}")
        sb.Send("</script>")

        ADM_Members_Account_Form = sb.HTMLsource
    End Function

#End Region

#End Region

End Class
