Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Web.Security
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Drawing.Imaging

Imports System.Net
Imports System.Web.Script.Serialization

Public Class clsSignup
    ''' <summary>
    ''' Runs every query in the class through ExecuteSQL; reads come back as a DataSet whose
    ''' Tables(0) is inspected.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Supplies request values, setup lookups, language text, HTML stripping, e-mail sending and
    ''' redirects to every method here.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Module id passed to Activity_Write, Custom_Fields_Answers_Save and several Setup lookups, so
    ''' signup activity and settings are filed under one module.
    ''' </summary>
    Private Const GetModuleID As Long = 29
    ''' <summary>
    ''' Shared across all instances so that, within one process, only one signup at a time reads and
    ''' bumps the auto-username counter row.
    ''' </summary>
    Private Shared ReadOnly AutoUserLock As New Object

    ''' <summary>
    ''' The agreement text is stored HTML-encoded in setup and is decoded here before being returned
    ''' for display.
    ''' </summary>
    Public Function Signup_Load_Agreement() As String
        Signup_Load_Agreement = clsEncoding.HTMLDecode(component.Setup(997, "SignupAgreement"))
    End Function

    ''' <summary>
    ''' The posted AffiliateOptions value is used as a column name in the affiliate lookups, so it
    ''' is accepted only when it looks like a plain identifier.
    ''' </summary>
    Private Function AffiliateColumn() As String
        Dim sColumn As String = component.Request("AffiliateOptions", True)
        ' A letter or underscore must come first, followed by letters, digits or underscores; for
        ' example "AffiliateID" passes, while "ID;x" or an empty string fails and throws.
        If Not Regex.IsMatch(sColumn, "^[A-Za-z_][A-Za-z0-9_]*$") Then
            Throw New ArgumentException("Invalid affiliate option.")
        End If
        Return sColumn
    End Function

    ''' <summary>
    ''' Returns all validation failures joined by vbNewLine, or an empty string when the signup may
    ''' proceed; the caller turns the newlines into line breaks for display. fromFacebook skips the
    ''' captcha and password-confirmation checks, because the Facebook form supplies neither
    ''' rndNumber nor PasswordRe.
    ''' </summary>
    Public Function PUB_Verify_Signup(ByVal sUsername As String, ByVal sEmail As String, ByVal fromFacebook As Boolean) As String
        Dim InvalidCharacter As Boolean = False
        Dim sMsg = ""
        Dim dsC As New DataSet
        ' Check for invalid characters
        If Trim(component.Setup(997, "AutoUser")) = "" Then
            ' Each test below sets the same flag, so a username with several forbidden characters
            ' still yields a single message; the space test means "john smith" is rejected.
            If InStr(sUsername, "~", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "`", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "!", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "@", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "#", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "$", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "%", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "^", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "&", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "*", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "(", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, ")", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "+", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "=", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "{", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "}", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "|", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "[", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "]", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "\", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, ":", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, """", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, ";", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "'", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "<", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, ">", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "?", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, ",", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, ".", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, "/", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            If InStr(sUsername, " ", CompareMethod.Text) > 0 Then
                InvalidCharacter = True
            End If
            ' One message for any number of bad characters, added before the empty-username
            ' message so both can appear together.
            If InvalidCharacter Then
                sMsg = sMsg & component.LangText("You have an invalid character in your username.", True) & vbNewLine
            End If
            ' Trim means a username of only spaces counts as missing; such a name was also already
            ' flagged above for containing a space.
            If Trim(sUsername) = "" Then
                sMsg = sMsg & component.LangText("You must specify a username.", True) & vbNewLine
            End If
        End If

        ' The affiliate is checked only when the form names an affiliate column; ReferralID is
        ' matched against that column among members that are not deleted.
        If component.Request("AffiliateOptions", True) <> "" Then
            Try
                dsC = control.ExecuteSQL(1, "SELECT AffiliateID,Username,UserID FROM Members WHERE " & component.FixWord(AffiliateColumn()) & "='" & component.FixWord(component.Request("ReferralID", True)) & "' AND Deleted='0'")
                ' A missing referrer is an error only when affiliate signup is on, affiliates are
                ' enabled and an affiliate id is required; otherwise an unknown referrer is
                ' silently allowed.
                If dsC.Tables(0).Rows.Count = 0 And component.Setup(39, "AffiliateSignup") = "Yes" And component.Setup(39, "AffiliateEnable") = "Enable" And component.Setup(39, "AffiliateIDReq") = "Yes" Then
                    sMsg = sMsg & component.LangText("You have entered an invalid affiliate.", True) & vbNewLine
                End If
                dsC.Dispose()
            Catch ex As Exception
                sMsg = sMsg & component.LangText("You have entered an invalid affiliate.", True) & vbNewLine
            End Try
        End If

        ' Check to see if user ID or username exists
        dsC = control.ExecuteSQL(1, "SELECT UserID FROM Members WHERE EmailAddress='" & component.FixWord(sEmail) & "' AND Deleted='0'")
        ' Any existing non-deleted member with this e-mail blocks the signup, and the message
        ' points the user to password recovery instead.
        If dsC.Tables(0).Rows.Count > 0 Then
            sMsg = sMsg & component.LangText("The email address (""~~" & sEmail & "~~"") already exists in our system.", True) & vbNewLine & component.LangText("Please use the Forgot Password to recover your password to login.", True) & vbNewLine
        End If
        dsC.Dispose()
        ' Duplicate-username checking is skipped for generated usernames, whose uniqueness rests
        ' on the counter in PUB_Signup_Save.
        If Trim(component.Setup(997, "AutoUser")) = "" Then
            dsC = control.ExecuteSQL(1, "SELECT UserID FROM Members WHERE Username='" & component.FixWord(sUsername) & "' AND Deleted='0'")
            If dsC.Tables(0).Rows.Count > 0 Then
                sMsg = sMsg & component.LangText("The username (""~~" & sUsername & "~~"") already exist in our system.", True) & vbNewLine
            End If
            dsC.Dispose()
        End If

        ' Check validation code
        If fromFacebook = False Then
            ' Compares the code saved in the session when the captcha was drawn with the posted
            ' rndNumber; PUB_Signup_Save clears the session value after a successful insert.
            If CStr(HttpContext.Current.Session("vcode")) <> component.Request("rndNumber", True) Then
                sMsg = sMsg & component.LangText("You have entered an invalid validation code.", True) & vbNewLine
            End If

            ' Only equality is checked here; no length or strength rule is applied to the
            ' password.
            If component.Request("Password", True) <> component.Request("PasswordRe", True) Then
                sMsg = sMsg & component.LangText("The confirm password does not match the password you have specified.", True) & vbNewLine
            End If
        End If

        ' An empty result is the signal to proceed; any text means at least one rule failed.
        Return sMsg
    End Function

    ''' <summary>
    ''' Maps the posted form fields one-to-one onto PUB_Signup_Save; the birth date is passed empty
    ''' so the save assembles it from the BirthMonth, BirthDay and BirthYear fields.
    ''' </summary>
    Public Function USR_Signup_Save() As String
        Return PUB_Signup_Save(component.Request("Username", True), component.Request("Password", True), component.Request("EmailAddress", True), component.Request("FirstName", True), component.Request("LastName", True), component.Request("StreetNumber", True), component.Request("StreetAddress", True), component.Request("City", True), component.Request("ZipCode", True), component.Request("State", True), component.Request("Country", True), component.Request("Gender", True), component.Request("PhoneNumber", True), "", component.Request("PayPal", True), False)
    End Function

    ''' <summary>
    ''' Returns a block of script tags rather than page HTML; the tags write into parent.document,
    ''' so the output is meant to load in a frame of the signup page.
    ''' </summary>
    Public Function USR_Pro6pp() As String
        Dim Sb As New StringBlock
        Dim sKey As String
        Dim sPostalCode As String
        sKey = component.Setup(997, "Pro6ppAPI")
        ' Spaces are stripped before the lookup, so "1234 AB" is sent as "1234AB".
        sPostalCode = Replace(component.Request("PostalCode", True), " ", "")

        'Retrieve data
        Dim streetnumber As String = ""
        ' The API key from setup and the encoded postal code go into the query string;
        ' streetnumber is always sent empty here.
        Dim Url As String = "http://api.pro6pp.nl/v1/autocomplete"
        Url += String.Format("?auth_key={0}&nl_sixpp={1}&streetnumber={2}", _
          sKey, HttpUtility.UrlEncode(sPostalCode), streetnumber)
        ' A synchronous GET; the call blocks until the service answers, and a failed request
        ' raises an exception out of this method.
        Dim Request As HttpWebRequest = WebRequest.Create(Url)
        Request.Method = "GET"
        Request.ContentType = "text/xml; encoding='utf-8'"

        Dim Response As HttpWebResponse = Request.GetResponse
        Dim Reader As New StreamReader(Response.GetResponseStream())

        ' Create JSON Response Object
        Dim ResponseString As String = Reader.ReadToEnd
        Reader.Close()
        Dim Serializer As New JavaScriptSerializer
        ' The JSON body is mapped onto APIResponse, whose status and results members drive the
        ' output below.
        Dim APIResponse As APIResponse = Serializer.Deserialize(Of APIResponse)(ResponseString)

        ' Only the exact status "ok" counts as success; any other status produces the not-found
        ' alert.
        If APIResponse.status = "ok" Then
            ' Each result writes to the same two parent fields, so when several results come back
            ' the last street and city are the ones left showing.
            For Each result As APIResult In APIResponse.results
                Sb.Send("<script>try{parent.document.getElementById('StreetAddress').value=unescape('" & clsEncoding.EscQuotes(result.street) & "')}catch(e){}</script>")
                Sb.Send("<script>try{parent.document.getElementById('City').value=unescape('" & clsEncoding.EscQuotes(result.city) & "')}catch(e){}</script>")
            Next
        Else
            ' The message is escaped with EscQuotes and wrapped in unescape() so it can sit inside
            ' a single-quoted JavaScript string.
            Sb.Send("<script>alert(unescape('" & clsEncoding.EscQuotes(component.LangText("Postal Code does not exist.", True)) & "'))</script>")
        End If
        Return Sb.HTMLsource
    End Function
    ''' <summary>
    ''' Creates the account and returns the HTML to show, or redirects and returns an empty block.
    ''' Validation failures re-render the signup form with the messages above it. Once the insert
    ''' succeeds, the first matching branch wins: cart return, paid class, verification or login,
    ''' signup form, required profile, custom signup page, and finally a thank-you message.
    ''' </summary>
    Public Function PUB_Signup_Save(ByVal sUsername As String, ByVal sPassword As String, ByVal sEmail As String, ByVal sFirstName As String, ByVal sLastName As String, ByVal sStreetNumber As String, ByVal sStreetAddress As String, ByVal sCity As String, ByVal sPostalCode As String, ByVal sState As String, ByVal sCountry As String, ByVal sGender As String, ByVal sPhoneNumber As String, ByVal sBirthDate As String, ByVal sPayPal As String, ByVal fromFacebook As Boolean)
        ' Any runtime error makes execution continue at the next statement, so failures below are
        ' invisible unless Err is checked, as is done only around the Members insert.
        On Error Resume Next
        Dim Sb As New StringBlock
        Dim objReplace As New clsReplace
        Dim ds As New DataSet
        Dim ds2 As New DataSet
        Dim AccessClass As String = ""
        Dim PurchaseProduct As Boolean = False
        Dim ProductID As String = ""

        Dim vErrorMsg As String
        Dim BirthDateNew As Date = Now
        Dim PortalID As String = ""
        Dim ApprovedUser As Long = 0
        Dim UserPoints As Long = 0
        Dim ActivityLog As String = ""
        Dim useEmailSend As String
        Dim EmailAdmin As String = ""
        Dim EmailAdminS As String = ""
        Dim EmailMember As String = ""
        Dim EmailSendTitle As String = ""
        ' The new member's UserID is fixed up front so the activity log, custom fields,
        ' newsletters and the activation link all refer to the same id.
        Dim UserID As String = Generate_GUID()
        Dim strAutoUser As String = ""
        Dim ReturnURL As String = ""
        Dim LicenseDemo As Boolean = False
        Dim UserCount As Long = 0
        Dim UserCheck As Boolean
        Dim AccessKeys As String = ""
        Dim QuestionID As String = ""
        Dim AffiliateID As String = ""
        Dim objVTiger As clsVTiger
        Dim objMembers As clsMembers
        Dim PostBack As String
        Dim StartupClass As Long
        Dim StartClass As String
        Dim PaymentLink As String
        Dim sSQL As String

        objMembers = New clsMembers
        objVTiger = New clsVTiger
        ' Validation runs before anything is written; newlines become <br/> so the messages can be
        ' placed inside one paragraph.
        PostBack = Replace(PUB_Verify_Signup(sUsername, sEmail, fromFacebook), vbNewLine, "<br/>")

        ' The default access class comes from setup; a portal's own StartClass and then a valid
        ' posted UserClass can override it, in that order.
        StartupClass = Val(component.Setup(997, "StartupClass"))
        StartClass = ""
        PaymentLink = ""

        ' Val makes a missing or non-numeric points setting count as 0 starting points.
        UserPoints = Val(component.Points_Setup("GetCreateAccount"))

        ' Only the first letter counts, case-insensitively: "Male" or "m" gives "1", "female"
        ' gives "0", an empty value defaults to "1", and any other text stays as it is and becomes
        ' Val(...) = 0 in the insert.
        If UCase(Left(sGender, 1)) = "M" Then sGender = "1"
        If UCase(Left(sGender, 1)) = "F" Then sGender = "0"
        If sGender = "" Then sGender = "1"


        ' Portal 0 is the main site; only a portal with a positive StartClass overrides the
        ' default class.
        If component.intPortalID > 0 Then
            If Val(component.PortalSetup("StartClass")) > 0 Then
                StartupClass = Val(component.PortalSetup("StartClass"))
            End If
        End If

        ' A class chosen by the user is accepted only if this query returns it, otherwise
        ' StartupClass keeps the value it had.
        If component.Request("UserClass", True) <> "" Then
            ' The class must exist, not be private, and be listed for this portal or for all
            ' portals (|-1|). It must also either be selectable (SignupSelMem = "Yes") and not
            ' class 1 or 2, or have a module-38 shop product whose ModelNumber ends in "-" plus
            ' the class id, for example "MEM-5" for class 5.
            ds = control.ExecuteSQL(1, "SELECT AC.ID FROM AccessClasses AS AC WHERE AC.ID=@p0 AND AC.PrivateClass=0 AND (AC.PortalIDs LIKE @p1 OR AC.PortalIDs LIKE '%|-1|%') AND ((@p2='Yes' AND AC.ID<>1 AND AC.ID<>2) OR EXISTS (SELECT ProductID FROM ShopProducts WHERE ModuleID='38' AND ModelNumber LIKE '%-'+CAST(AC.ID AS varchar)))", CLng(Val(component.Request("UserClass", True))), "%|" & component.intPortalID & "|%", Trim(component.Setup(997, "SignupSelMem")))
            ' Val of the returned ID replaces the default only when the query found the class.
            If ds.Tables(0).Rows.Count > 0 Then StartupClass = Val(component.openNull(ds.Tables(0).Rows(0)("ID")))
            ds.Dispose()
        End If

        ' On validation failure nothing is written; the errors are shown above a fresh form, the
        ' Facebook iframe for Facebook signups or the members account form otherwise.
        If PostBack <> "" Then
            Sb.Send("<p class=""errorMsg"">" & PostBack & "</p>")
            If fromFacebook Then
                Sb.Send(USR_Facebook_Signup())
            Else
                Sb.Send(objMembers.ADM_Members_Account_Form())
            End If
            PUB_Signup_Save = Sb.HTMLsource
            Exit Function
        End If

        ' Repeats the affiliate lookup to get the referrer's row, since PUB_Verify_Signup only
        ' reports errors and returns no data.
        If component.Request("AffiliateOptions", True) <> "" Then
            ' AffiliateColumn runs its identifier check again here, so the column name is
            ' validated on both paths.
            ds = control.ExecuteSQL(1, "SELECT AffiliateID,Username,UserID FROM Members WHERE " & AffiliateColumn() & "='" & component.FixWord(component.Request("ReferralID", True)) & "'")
            If ds.Tables(0).Rows.Count = 0 And component.Setup(39, "AffiliateSignup") = "Yes" And component.Setup(39, "AffiliateEnable") = "Enable" And component.Setup(39, "AffiliateIDReq") = "Yes" Then
                Sb.Send("<p class=""errorMsg"">" & component.LangText("You have entered an invalid affiliate.", True) & "</p>")
                Sb.Send(objMembers.ADM_Members_Account_Form())
                PUB_Signup_Save = Sb.HTMLsource
                Exit Function
            End If
            ' The referrer's AffiliateID is later stored in the new member's ReferralID column,
            ' linking the two accounts.
            AffiliateID = component.openNull(ds.Tables(0).Rows(0)("AffiliateID"))
            ' The activity entry is written under the referrer's UserID, so the referral appears
            ' in the referrer's activity.
            ActivityLog = component.LangText("~~" & component.openNull(ds.Tables(0).Rows(0)("Username")) & "~~ has referred user to your web site.", True) & vbNewLine
            component.Activity_Write("AFFILIATEREFERRAL", ActivityLog, GetModuleID, AffiliateID, component.openNull(ds.Tables(0).Rows(0)("UserID")), "")
            ds.Dispose()
        End If

        ' Check to see if it will cost to activate account
        ds = control.ExecuteSQL(1, "SELECT ProductID FROM ShopProducts WHERE ModuleID='38' AND ModelNumber LIKE '%-" & component.FixWord(StartupClass) & "'")
        ' An access class is paid when a module-38 shop product's ModelNumber ends in "-" plus the
        ' class number; the first matching product is the one later added to the cart.
        If ds.Tables(0).Rows.Count > 0 Then
            PurchaseProduct = True
            ProductID = component.openNull(ds.Tables(0).Rows(0)("ProductID"))
        End If
        ds.Dispose()

        ' A paid class is not granted at signup: the account starts inactive with class "1" and
        ' key "1", and the user is sent to buy the product.
        If PurchaseProduct Then
            ApprovedUser = 0
            AccessKeys = "1"
            AccessClass = "1"
        Else
            ' A free class is active at once and receives that class's KeyIDs, or key "1" if the
            ' class row is missing.
            ApprovedUser = 1
            ds = control.ExecuteSQL(1, "SELECT KeyIDs FROM AccessClasses WHERE ID='" & component.FixWord(StartupClass) & "'")
            If ds.Tables(0).Rows.Count = 0 Then
                AccessKeys = "1"
            Else
                AccessKeys = component.openNull(ds.Tables(0).Rows(0)("KeyIDs"))
            End If
            ds.Dispose()

            ' Class 2 is never assigned at signup; it is stored as class 1, while its keys, if the
            ' row exists, were still read above.
            If StartupClass = 2 Then
                AccessClass = "1"
            Else
                AccessClass = StartupClass
            End If
        End If

        ' A birth date passed in (Facebook path) wins; otherwise the three posted parts are joined
        ' in the site's date order and checked with IsDate.
        If IsDate(sBirthDate) Then
            BirthDateNew = sBirthDate
        Else
            ' US sites build month/day/year and others day-month-year, so posted 3, 4 and 1990
            ' gives "3/4/1990" or "4-3-1990", both meaning the same day under the matching
            ' culture.
            If component.isUSDate Then
                If IsDate(component.Request("BirthMonth", True) & "/" & component.Request("BirthDay", True) & "/" & component.Request("BirthYear", True)) Then
                    BirthDateNew = component.Request("BirthMonth", True) & "/" & component.Request("BirthDay", True) & "/" & component.Request("BirthYear", True)
                Else
                    ' When no valid date can be built, the birth date defaults to exactly 21 years
                    ' before today.
                    BirthDateNew = DateAdd(DateInterval.Year, -21, CDate(Today.Date))
                End If
            Else
                If IsDate(component.Request("BirthDay", True) & "-" & component.Request("BirthMonth", True) & "-" & component.Request("BirthYear", True)) Then
                    BirthDateNew = component.Request("BirthDay", True) & "-" & component.Request("BirthMonth", True) & "-" & component.Request("BirthYear", True)
                Else
                    BirthDateNew = DateAdd(DateInterval.Year, -21, CDate(Today.Date))
                End If
            End If
        End If

        ' Admin approval and e-mail verification both force an inactive account, overriding the
        ' earlier free-class approval.
        If component.Setup(997, "SignupAdminApp") = "Yes" Then ApprovedUser = 0
        If component.Setup(GetModuleID, "SignupVerify") = "Yes" Then ApprovedUser = 0

        ' In demo mode a count of more than 50 existing member rows stops account creation and
        ' shows only the licence-limit message at the end.
        If component.Serial_Information(0, clsFunctions.enSerialReturn.isDemo, "") = "True" Then
            ds = control.ExecuteSQL(1, "SELECT UserID FROM Members")
            If ds.Tables(0).Rows.Count > 50 Then
                UserCheck = True
            End If
            ds.Dispose()
        End If

        ' Everything from here to the else branch runs only when the demo limit was not hit.
        If UserCheck = False Then
            ActivityLog = component.LangText("Account successfully created", True) & vbNewLine
            component.Activity_Write("SIGNUP", ActivityLog, GetModuleID, "", UserID, "")
            ' With an AutoUser prefix configured, the typed username is replaced by prefix + two
            ' year digits + a four-digit counter.
            If Trim(component.Setup(997, "AutoUser")) <> "" Then
                ' The counter is read, incremented and written back while the lock is held, so two
                ' signups in this process cannot get the same number.
                Threading.Monitor.Enter(AutoUserLock)
                ds = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='SignupAutoUser'")
                If ds.Tables(0).Rows.Count = 0 Then
                    control.ExecuteSQL(0, "INSERT INTO Scripts (ScriptType,Description,ScriptText,DatePosted,ModuleIDs,CatIDs,UserID,PortalIDs) VALUES('SignupAutoUser','Signup Auto-Generated User','1','" & Date.Now & "','0','0','0','0')")
                    strAutoUser = "0001"
                Else
                    ' Val of the stored text plus one; for example stored "41" becomes 42.
                    strAutoUser = Val(component.openNull(ds.Tables(0).Rows(0)("ScriptText"))) + 1
                    ' The unpadded number is saved ("42"), so Val reads it back correctly on the
                    ' next signup.
                    control.ExecuteSQL(0, "UPDATE Scripts SET ScriptText='" & strAutoUser & "' WHERE ScriptType='SignupAutoUser'")
                    ' Pads to four digits, turning 42 into "0042"; numbers of five or more digits
                    ' are left unpadded.
                    If Len(strAutoUser) = 1 Then strAutoUser = "000" & strAutoUser
                    If Len(strAutoUser) = 2 Then strAutoUser = "00" & strAutoUser
                    If Len(strAutoUser) = 3 Then strAutoUser = "0" & strAutoUser
                End If
                Threading.Monitor.Exit(AutoUserLock)
                ds.Dispose()
                ' With prefix "AU", year digits "24" and counter "0042" the username becomes
                ' "AU240042".
                sUsername = Trim(component.Setup(997, "AutoUser")) & Right(Year(Today.Date), 2) & strAutoUser
            Else
                ' Typed usernames lose any HTML and are cut to 25 characters before being trimmed.
                sUsername = Trim(Left(component.RemoveHTML(sUsername), 25))
            End If

            ' Err is cleared right before the insert so the check after it reflects only this
            ' statement, not earlier errors skipped by Resume Next.
            Err.Clear()
            ' Each text field is HTML-stripped and cut to a fixed length before FixWord. The
            ' AffiliateID column gets a fresh GetIdentity value as this member's own affiliate
            ' code, and ReferralID gets the referrer's code. Friends, SkinFolder, Lang and the
            ' secret question and answer fall back to "Yes", "Default", "EN", a translated e-mail
            ' question and the e-mail address itself.
            control.ExecuteSQL(0, "INSERT INTO Members " _
            & "(UserID, UserName, Password, EmailAddress, FirstName, LastName, StreetNumber, StreetAddress, City, State, ZipCode, Country, Male, BirthDate, PhoneNumber, AccessClass, AccessKeys, CreateDate, LastLogin, ClassChanged, Active, PortalID, PayPal, ApproveFriends, IPAddress, SkinFolder, Lang, AffiliateID, ReferralID, Deleted, UserPoints, Secret_Question, Secret_Answer) " _
            & "VALUES('" & component.FixWord(UserID) & "', '" & component.FixWord(sUsername) & "', '" _
        & Trim(component.FixWord(component.MD5Hash_Encrypt(component.RemoveHTML(sPassword)))) & "', '" _
        & component.FixWord(Left(component.RemoveHTML(sEmail), 100)) & "', '" _
        & component.FixWord(Left(component.RemoveHTML(sFirstName), 50)) & "', '" _
        & component.FixWord(Left(component.RemoveHTML(sLastName), 50)) & "', '" _
        & component.FixWord(Left(component.RemoveHTML(sStreetNumber), 20)) & "', '" _
        & component.FixWord(Left(component.RemoveHTML(sStreetAddress), 100)) & "', '" _
        & component.FixWord(Left(component.RemoveHTML(sCity), 50)) & "', '" _
        & component.FixWord(Left(component.RemoveHTML(sState), 50)) & "', '" _
        & component.FixWord(Left(component.RemoveHTML(sPostalCode), 10)) & "', '" _
        & component.FixWord(Left(component.RemoveHTML(sCountry), 2)) & "', '" _
        & Val(sGender) & "', '" _
        & component.Format_Date(BirthDateNew, 2) & "', '" _
        & component.FixWord(Left(component.RemoveHTML(sPhoneNumber), 30)) & "', '" _
        & AccessClass & "', '" _
        & AccessKeys & "', '" _
        & component.Format_Date(Now, 2) & "', '" _
        & component.Format_Date(Now, 2) & "', '" _
        & component.Format_Date(Now, 2) & "', '" _
        & ApprovedUser & "', '" _
        & component.intPortalID & "', '" _
        & component.FixWord(Left(component.RemoveHTML(sPayPal), 100)) & "', '" _
        & Left(IIf(component.Request("Friends", True) <> "", component.Request("Friends", True), "Yes"), 3) & "', '" _
        & component.FixWord(component.GetUserIP) & "', '" _
        & component.FixWord(IIf(component.Request("SkinFolder", True) <> "", component.Request("SkinFolder", True), "Default")) & "', '" _
        & component.FixWord(IIf(component.Request("Lang", True) <> "", component.Request("Lang", True), "EN")) & "','" _
        & GetIdentity() & "','" _
        & AffiliateID & "', '0', '" _
        & component.FixWord(UserPoints) & "', '" _
        & component.FixWord(Left(component.RemoveHTML(IIf(component.Request("Secret_Question", True) <> "", component.Request("Secret_Question", True), component.LangText("What is your Email Address?", True))), 255)) & "', '" _
        & component.FixWord(Left(component.RemoveHTML(IIf(component.Request("Secret_Answer", True) <> "", component.Request("Secret_Answer", True), sEmail)), 100)) _
        & "')")
            ' A failed insert stops here before any e-mail, session or redirect work, so no
            ' half-created user is logged in.
            If Err.Number <> 0 Then
                Sb.Send("<p class=""errorMsg"">" & component.LangText("Your account could not be created. Please try again later.", True) & "</p>")
                PUB_Signup_Save = Sb.HTMLsource
                Exit Function
            End If
            ' Clearing the stored code after success means the same captcha answer cannot be
            ' submitted again for a second account.
            HttpContext.Current.Session("vcode") = ""

            ' The user is added to objVTiger only when that integration is enabled, has admin
            ' credentials and is set to act on signup.
            If component.Setup(53, "vTigerEnable") = "Enable" And component.Setup(53, "vTigerAdmin") <> "" And component.Setup(53, "vTigerPass") <> "" And component.Setup(53, "vTigerSignup") = "Yes" Then
                objVTiger.PUB_CRM_Lead_Add(UserID)
            End If
            ' Saves any custom signup-field answers for module 29 against the new UserID.
            component.Custom_Fields_Answers_Save(GetModuleID, "29", UserID, "")

            ' Every newsletter is offered; a posted field named by its LetterID with value 1 means
            ' the user opted in.
            ds = control.ExecuteSQL(1, "SELECT LetterID FROM Newsletters ORDER BY NewsletName")
            For Each dRow As DataRow In ds.Tables(0).Rows
                ' The request field name is the LetterID itself, so the form must name its
                ' checkboxes by letter id.
                If Val(HttpContext.Current.Request(component.openNull(dRow("LetterID")))) = 1 Then
                    ds2 = control.ExecuteSQL(1, "SELECT * FROM NewslettersUsers WHERE EmailAddress='" & component.FixWord(component.Request("EmailAddress", True)) & "' AND LetterID='" & component.openNull(dRow("LetterID"), True) & "'")
                    ' Skips letters this e-mail is already subscribed to, so a re-signup with a
                    ' known address adds no duplicate row.
                    If ds2.Tables(0).Rows.Count = 0 Then
                        control.ExecuteSQL(1, "INSERT INTO NewslettersUsers (NUserID, LetterID, UserID, EmailAddress) VALUES('" & GetIdentity() & "','" & component.openNull(dRow("LetterID"), True) & "','" & component.FixWord(UserID) & "','" & component.FixWord(component.RemoveHTML(component.Request("EmailAddress", True))) & "')")
                    End If
                    ds2.Dispose()
                End If
            Next
            ds.Dispose()

            ' A signup started from the cart takes over any session invoice and logs the user
            ' straight in, even when approval or verification is pending.
            If component.Request("ComeBackTo", True) = "viewcart.aspx" Then
                If CStr(HttpContext.Current.Session("InvoiceID")) <> "" Then
                    control.ExecuteSQL(0, "UPDATE Invoices SET UserID='" & component.FixWord(UserID) & "' WHERE InvoiceID='" & component.FixWord(CStr(HttpContext.Current.Session("InvoiceID"))) & "'")
                End If
                ' The session login keys are the first five characters of the WebsiteName setting
                ' plus "Username" or "UserID"; "MySiteOnline" gives "MySitUsername".
                HttpContext.Current.Session(Left(component.Setup(992, "WebsiteName"), 5) & "Username") = sUsername
                HttpContext.Current.Session(Left(component.Setup(992, "WebsiteName"), 5) & "UserID") = UserID
                control.ExecuteSQL(0, "INSERT INTO OnlineUsers(UserID, Location, LoginTime, LastActive, isChatting) VALUES ('" & component.FixWord(UserID) & "', 'Login', '" & component.Format_Date(Now, 2) & "', '" & component.Format_Date(Now, 2) & "', '0')")
                component.Redirect("viewcart.aspx")
                PUB_Signup_Save = Sb.HTMLsource
                Exit Function
            End If

            ' For a paid class the user is logged in and sent to the cart with the class product,
            ' module 38, already added.
            If PurchaseProduct Then
                HttpContext.Current.Session(Left(component.Setup(992, "WebsiteName"), 5) & "Username") = sUsername
                HttpContext.Current.Session(Left(component.Setup(992, "WebsiteName"), 5) & "UserID") = UserID
                ' Add_Cart's return value is used as the redirect target.
                component.Redirect(component.Add_Cart(ProductID, 38))
                PUB_Signup_Save = Sb.HTMLsource
                Exit Function
            End If

            ' With admin approval on, a pending-approval notice naming the username is sent
            ' between the admin or portal address and the member's address.
            If component.Setup(997, "SignupAdminApp") = "Yes" Then
                EmailSendTitle = component.LangText("Account waiting for approval at ~~" & component.GetSiteName & "~~", True)
                EmailMember = component.LangText("The following account information is waiting approval.", True) & "<br/><br/><b>" & component.LangText("Username", True) & "</b> " & sUsername & "<br/><br/>" & component.LangText("If you have any questions regarding this email or your account, please feel free to email us by responding to this message.", True)


                component.Send_Email(IIf(component.intPortalID = 0, component.Setup(GetModuleID, "AdminEmailAddress"), component.PortalSetup("EmailAddress")), component.Request("EmailAddress", True), component.Request("EmailAddress", True), EmailSendTitle, EmailMember)

            End If

            ' The configured autoresponder goes out only when sender, subject and body are all set
            ' and verification is off; Replace_Fields fills placeholders for the new UserID.
            If component.Setup(997, "SignupAREmail") <> "" And component.Setup(997, "SignupARSubject") <> "" And component.Setup(997, "SignupARBody") <> "" And component.Setup(997, "SignupVerify") <> "Yes" Then
                component.Send_Email(component.Request("EmailAddress", True), component.Setup(997, "SignupAREmail"), component.Setup(997, "SignupAREmail"), objReplace.Replace_Fields(component.Setup(997, "SignupARSubject"), UserID, "", False), objReplace.Replace_Fields(component.Setup(997, "SignupARBody"), UserID, "", False))
            End If


            ' Admins are told of each new signup when a notification address is set; on a portal
            ' the portal's own address is used instead.
            If component.Setup(GetModuleID, "EmailAdminNew") <> "" Then
                If component.intPortalID = 0 Then
                    useEmailSend = component.Setup(GetModuleID, "EmailAdminNew")
                Else
                    useEmailSend = component.PortalSetup("EMAILADDRESS")
                End If
                EmailAdminS = component.Request("EmailAddress", True)
                EmailSendTitle = component.LangText("New user has signed up at", True) & " " & component.GetSiteName
                EmailAdmin = component.LangText("A new user has signed up with the following information", True) & "<br/><b>" & component.LangText("Username", True) & "</b> " & sUsername & "<br/><b>" & component.LangText("Email Address", True) & "</b> " & component.Request("EmailAddress", True) & "<br/><b>" & component.LangText("Full Name", True) & "</b> " & component.Request("FirstName", True) & " " & component.Request("LastName", True)

                component.Send_Email(useEmailSend, component.Request("EmailAddress", True), component.Request("EmailAddress", True), EmailSendTitle, EmailAdmin)
            End If

            ' Verification mails an activation link and leaves the user logged out; without
            ' verification, or when admin approval is on, the else branch logs the user in now.
            If component.Setup(GetModuleID, "SignupVerify") = "Yes" And component.Setup(997, "SignupAdminApp") <> "Yes" Then
                If component.intPortalID = 0 Then
                    If component.Setup(997, "EmailAdminNew") <> "" Then
                        EmailAdminS = component.Setup(997, "EmailAdminNew")
                    Else
                        EmailAdminS = component.Setup(991, "AdminEmailAddress")
                    End If
                Else
                    EmailAdminS = component.PortalSetup("EmailAddress")
                End If

                EmailMember = component.Request("EmailAddress", True)
                EmailSendTitle = component.LangText("Login information for", True) & " " & component.GetSiteName

                ' The link points at the main site, the portal's own domain when set, or the
                ' portal folder under the master domain; portal 3 without a domain gives master +
                ' "/portals/3/login.aspx?Activate=Yes&UserID=...".
                If component.intPortalID = 0 Then
                    ReturnURL = component.GetSiteDomain & "login.aspx?Activate=Yes&UserID=" & clsEncoding.UrlEncode(UserID)
                Else
                    ' A portal with no Portals row falls back to the main site domain.
                    ds = control.ExecuteSQL(1, "SELECT DomainName FROM Portals WHERE PortalID='" & component.FixWord(component.intPortalID) & "'")
                    If ds.Tables(0).Rows.Count = 0 Then
                        ReturnURL = component.GetSiteDomain & "login.aspx?Activate=Yes&UserID=" & clsEncoding.UrlEncode(UserID)
                    Else
                        If component.openNull(ds.Tables(0).Rows(0)("DomainName")) <> "" Then
                            ReturnURL = "http://" & component.openNull(ds.Tables(0).Rows(0)("DomainName")) & "/login.aspx?Activate=Yes&UserID=" & clsEncoding.UrlEncode(UserID)
                        Else
                            ReturnURL = component.GetMasterDomain(False) & "/portals/" & component.intPortalID & "/login.aspx?Activate=Yes&UserID=" & clsEncoding.UrlEncode(UserID)
                        End If
                    End If
                    ds.Dispose()
                End If


                ' The same URL is passed as both link target and link text, so it can be copied
                ' even where the mail client won't follow links.
                EmailMember = component.LangText("Thank you for registering with us! The process is almost complete - all you need to do is click the link below. If you cannot click links within your email, you may need to copy and paste the link to the address bar of your web browser. This process will confirm your registration with our website, after which you will be able to login.", True) & "<br/><br/>" & component.insHref(ReturnURL, ReturnURL, "", False, "", "", "", "", "", True) & "<br/><br/>"

                ' The mail names whichever identifier the site logs in with: the e-mail address
                ' when LoginEmail is "Yes", otherwise the username.
                If component.Setup(991, "LoginEmail") = "Yes" Then
                    EmailMember = EmailMember & "<b>" & component.LangText("Email Address", True) & "</b> " & component.Request("EmailAddress", True)
                Else
                    EmailMember = EmailMember & "<b>" & component.LangText("Username", True) & "</b> " & sUsername
                End If

                EmailMember = EmailMember & "<br/><br/>" & component.LangText("If you have any questions regarding this email or your account, please feel free to email us by responding to this message.", True)

                component.Send_Email(component.Request("EmailAddress", True), EmailAdminS, EmailAdminS, EmailSendTitle, EmailMember)
            Else
                ' These session keys use GetSiteName rather than the WebsiteName setting used for
                ' the cart and paid-class logins above.
                HttpContext.Current.Session(Left(component.GetSiteName, 5) & "Username") = sUsername
                HttpContext.Current.Session(Left(component.GetSiteName, 5) & "UserID") = UserID
                control.ExecuteSQL(0, "INSERT INTO OnlineUsers(UserID, Location, LoginTime, LastActive, isChatting) VALUES ('" & component.FixWord(UserID) & "', 'Login', '" & component.Format_Date(Now, 2) & "', '" & component.Format_Date(Now, 2) & "', '0')")
                ' ComeBackTo is followed only when non-empty and accepted by IsLocalReturnUrl;
                ' otherwise processing falls through to the checks below.
                If component.Request("ComeBackTo", True) <> "" AndAlso New clsLogin().IsLocalReturnUrl(component.Request("ComeBackTo", True)) Then
                    component.Redirect(component.Request("ComeBackTo", True))
                    PUB_Signup_Save = Sb.HTMLsource
                    Exit Function
                End If
            End If

            ' A configured, available signup form is shown next, unless this user already has
            ' answers for it.
            If component.Setup(13, "FormsEnable") = "Enable" And component.Setup(13, "FormsSignup") <> "" Then
                ds = control.ExecuteSQL(1, "SELECT FormID FROM Forms WHERE FormID='" & component.FixWord(component.Setup(13, "FormsSignup")) & "' AND Available='1'")
                If ds.Tables(0).Rows.Count > 0 Then
                    ds2 = control.ExecuteSQL(1, "SELECT FormID FROM FormAnswers WHERE FormID='" & component.FixWord(component.Setup(13, "FormsSignup")) & "' AND UserID='" & component.FixWord(UserID) & "'")
                    ' ds2 is disposed only on the path that does not redirect.
                    If ds2.Tables(0).Rows.Count = 0 Then
                        component.Redirect("forms.aspx?DoAction=Display&FormID=" & component.openNull(ds.Tables(0).Rows(0)("FormID")))
                        PUB_Signup_Save = Sb.HTMLsource
                        Exit Function
                    End If
                    ds2.Dispose()
                End If
                ds.Dispose()
            End If

            ' A required profile logs the user in and sends them to the profile page, but not when
            ' admin approval is pending, and only if profile editing is enabled and permitted.
            If component.Setup(63, "ProfileRequired") = "Yes" And Not component.Setup(997, "SignupAdminApp") = "Yes" And component.CompareKeys(component.Security("ProfilesModify"), True) And component.Setup(63, "ProfilesEnable") = "Enable" Then
                HttpContext.Current.Session(Left(component.GetSiteName, 5) & "Username") = sUsername
                HttpContext.Current.Session(Left(component.GetSiteName, 5) & "UserID") = UserID
                control.ExecuteSQL(0, "INSERT INTO OnlineUsers(UserID, Location, LoginTime, LastActive, isChatting) VALUES ('" & component.FixWord(UserID) & "', 'Login', '" & component.Format_Date(Now, 2) & "', '" & component.Format_Date(Now, 2) & "', '0')")
                component.Redirect("profiles.aspx?DoAction=Profile")
                PUB_Signup_Save = Sb.HTMLsource
                Exit Function
            End If

            ' A custom landing page replaces the thank-you message, except under verification,
            ' where the user must first read the activation mail.
            If component.Setup(997, "SignupPage") <> "" And component.Setup(GetModuleID, "SignupVerify") <> "Yes" Then
                component.Redirect(component.GetMasterDomain(False) & "/" & component.Setup(997, "SignupPage"))
                PUB_Signup_Save = Sb.HTMLsource
                Exit Function
            End If

            ' Reached only when no redirect was taken; the notes below explain what the user must
            ' wait for or do next.
            Sb.Send("<p class=""successMsg"">" & component.LangText("Thank you for joining our website.", True) & "</p>")

            ' Admin approval takes priority over verification, matching the e-mail branch above,
            ' so only one of the two notes is shown.
            If component.Setup(997, "SignupAdminApp") = "Yes" Then
                Sb.Send("<p align=""center"">" & component.LangText("You will receive an email once your account has been approved by the administrator.", True) & "</p>")
            ElseIf component.Setup(GetModuleID, "SignupVerify") = "Yes" Then
                Sb.Send("<p align=""center"">" & component.LangText("We have sent a message to the email address you provided. After checking your email, you will need to retrieve your username and password by clicking the link at the bottom of the email message before you can login.", True) & "<br/><br/><b>" & component.LangText("Note:", True) & "</b> " & component.LangText("If you do not receive our email then please check your spam folder.", True) & "</p>")
            End If

            ' Profile completion is suggested as a link here, as opposed to the forced redirect
            ' above.
            If component.Setup(63, "ProfilesEnable") = "Enable" And component.Setup(GetModuleID, "ProfilesAskSignup") = "Yes" And component.CompareKeys(component.Security("ProfilesModify"), True) Then
                Sb.Send("<p align=""center"">" & component.insHref("profiles.aspx?DoAction=Profile", "Don't forget to fill out your profile.", "", True, "", "", "", "", "", True) & "</p>")
            End If
        Else
            ' Shown instead of creating the account when the demo member limit was exceeded.
            Sb.Send("<p align=""center"">" & component.insHref("http://www.vendor.example/", "The maximum number of users has succeeded. Please purchase a license to have more then 50 members on your web site.", "_blank", True, "", "", "", "", "", True) & "</p>")
        End If

        PUB_Signup_Save = Sb.HTMLsource
    End Function
    ''' <summary>
    ''' Builds the signup from the registration object in the current Facebook signed request and
    ''' saves it as a Facebook signup, which skips the captcha and password-match checks.
    ''' </summary>
    Public Function USR_Facebook_Signup_Save()
        Dim signedRequest As Facebook.FacebookSignedRequest = Facebook.Web.FacebookWebContext.Current.SignedRequest
        ' Data and registration are read late-bound through Object, so a missing field shows up
        ' only at run time.
        Dim dynamicObj As Object = signedRequest.Data
        Dim FBRegInfo As Object = dynamicObj.registration
        Dim debug As New clsDebug
        ' Logs the main registration values through clsDebug before the save.
        debug.Debug_Log("Name: " & FBRegInfo.name)
        debug.Debug_Log("email: " & FBRegInfo.email)
        debug.Debug_Log("gender: " & FBRegInfo.gender)
        debug.Debug_Log("birthday: " & FBRegInfo.birthday)
        debug.Debug_Log("phone: " & FBRegInfo.phone)

        Dim newUserFirstName As String = ""
        Dim newUserLastName As String = ""
        Dim tmpNameParts As String() = Nothing
        ' Splitting on single spaces makes the first word the first name and the last word the
        ' last name: "Ann Marie Lee" gives "Ann" and "Lee", and a one-word name fills both.
        tmpNameParts = Split(FBRegInfo.name, " ")
        ' An empty name still gives a one-element array from Split, so both parts become empty
        ' rather than failing.
        newUserFirstName = tmpNameParts(0)
        newUserLastName = tmpNameParts(UBound(tmpNameParts))

        ' Fields are passed in PUB_Signup_Save's parameter order, with fromFacebook True; the name
        ' is taken from the split above instead of separate first and last name fields.
        Return PUB_Signup_Save(FBRegInfo.username, FBRegInfo.password, _
                                            FBRegInfo.email, _
                                            newUserFirstName, _
                                            newUserLastName, _
                                            FBRegInfo.streetnumber, _
                                            FBRegInfo.streetaddress, _
                                            FBRegInfo.city, _
                                            FBRegInfo.postalcode, _
                                            FBRegInfo.state, _
                                            FBRegInfo.country, _
                                            FBRegInfo.gender, _
                                            FBRegInfo.phonenumber, _
                                            FBRegInfo.birthdate, _
                                            FBRegInfo.paypal, True)
    End Function

    ''' <summary>
    ''' Returns an iframe of the Facebook registration plugin whose fields follow the same Ask*
    ''' setup switches as the normal form, and whose submission returns to signup.aspx with
    ''' DoAction=SaveFacebook.
    ''' </summary>
    Public Function USR_Facebook_Signup()
        Dim AppID As String = "YOUR_FACEBOOK_APP_ID"
        Dim websiteURL As String = "http://beta.vendor.example"
        Dim signupFormURL As String
        Dim FbSignupFields As String = ""

        ' Builds the plugin's fields parameter as a JSON array by string concatenation; labels
        ' come from LangText and are inserted without JSON escaping.
        FbSignupFields = FbSignupFields & "["
        FbSignupFields = FbSignupFields & "{""name"":""name""},"
        FbSignupFields = FbSignupFields & "{""name"":""username"",""description"":""" & component.LangText("Username", True) & """,""type"":""text""},"
        FbSignupFields = FbSignupFields & "{""name"":""password"",""view"":""prefilled""},"
        FbSignupFields = FbSignupFields & "{""name"":""email""},"
        ' Each optional field is added only when its setup switch is "Yes" and ends with a comma,
        ' since captcha is always appended last.
        If component.Setup(994, "AskStreetAddress") = "Yes" Then
            FbSignupFields = FbSignupFields & "{""name"":""streetaddress"",""description"":""" & component.LangText("Street Address", True) & """,""type"":""text""},"
        End If
        If component.Setup(994, "AskCity") = "Yes" Then
            FbSignupFields = FbSignupFields & "{""name"":""city"",""description"":""" & component.LangText("City", True) & """,""type"":""text""},"
        End If
        If component.Setup(994, "AskState") = "Yes" Then
            FbSignupFields = FbSignupFields & "{""name"":""state"",""description"":""" & component.LangText("State", True) & """,""type"":""text""},"
        End If
        If component.Setup(994, "AskZipCode") = "Yes" Then
            FbSignupFields = FbSignupFields & "{""name"":""postalcode"",""description"":""" & component.LangText("Postal Code", True) & """,""type"":""text""},"
        End If
        If component.Setup(994, "AskCountry") = "Yes" Then
            FbSignupFields = FbSignupFields & "{""name"":""country"",""description"":""" & component.LangText("Country", True) & """,""type"":""text""},"
        End If
        If component.Setup(994, "AskGender") = "Yes" Then
            FbSignupFields = FbSignupFields & "{""name"":""gender""},"
        End If
        If component.Setup(994, "AskBirthDate") = "Yes" Then
            FbSignupFields = FbSignupFields & "{""name"":""birthday""},"
        End If
        If component.Setup(994, "AskPhoneNumber") = "Yes" Then
            FbSignupFields = FbSignupFields & "{""name"":""phone"",""description"":""" & component.LangText("Phone Number", True) & """,""type"":""text""},"
        End If
        If component.Setup(994, "AskPayPal") = "Yes" Then
            FbSignupFields = FbSignupFields & "{""name"":""paypal"",""description"":""" & component.LangText("PayPal Email", True) & """,""type"":""text""},"
        End If
        ' The captcha entry carries no trailing comma, so it closes the array correctly whichever
        ' optional fields were included.
        FbSignupFields = FbSignupFields & "{""name"":""captcha""}"
        FbSignupFields = FbSignupFields & "]"

        ' The redirect URI and the field list are URL-encoded separately so their own ? and &
        ' characters do not break the plugin URL.
        signupFormURL = String.Format("http://www.facebook.com/plugins/registration.php?client_id={0}&redirect_uri={1}&fields={2}", _
        AppID, HttpUtility.UrlEncode(websiteURL & "/signup.aspx?DoAction=SaveFacebook"), HttpUtility.UrlEncode(FbSignupFields))

        ' The iframe spans the full width with a fixed height of 600 pixels and no border.
        Return "<iframe src=""" & signupFormURL & """ scrolling=""auto"" frameborder=""no"" style=""border:none"" allowTransparency=""true"" width=""100%"" height=""600""> </iframe>"
    End Function
End Class
