Imports System.Web


Public Class clsLogin
	''' <summary>
	''' Database helper for the whole class: ExecuteSQL(1, sql) is used where a DataSet comes back
	''' and is read, and ExecuteSQL(0, sql) is used for UPDATE and INSERT statements whose result is
	''' not used.
	''' </summary>
	Private control As New clsDBOpen
	''' <summary>
	''' Shared helper for request values, settings, HTML builders, e-mail, redirects and activity
	''' logging; every method here reads and writes the page through it.
	''' </summary>
	Private component As New clsFunctions
	''' <summary>
	''' Module number passed to Activity_Write for the login and password entries, and used as the
	''' settings key for AdminEmailAddress in the reset e-mail.
	''' </summary>
	Private Const GetModuleID As Long = 21

    ''' <summary>
    ''' Builds the HTML for the main login form, which posts to login.aspx?DoAction=Validate where
    ''' USR_Validate_User handles it. Before the form it may show error messages, activate a pending
    ''' account and warn about disabled cookies, in that order.
    ''' </summary>
    Public Function USR_Login_Main() As String
        Dim sb As New StringBlock
        Dim dsUsers As New DataSet
        Dim objectname As Object
        Dim objReplace As New clsReplace
        Dim strToActivate As String = ""

        'Login Error
        If (component.Request("LoginError") = "True") Then
            ' LoginError=True is the flag USR_Validate_User puts on its redirect back here when
            ' the credentials, the login keys or the character checks fail.
            sb.Send(component.Error_Show(301))
        End If

        If (component.Request("Action") = "NoTime") Then
            ' Each of these Action values shows its own numbered error block, and more than one
            ' can appear if several flags are present.
            sb.Send(component.Error_Show(302))
        End If

        If (component.Request("Action") = "NotActive") Then
            sb.Send(component.Error_Show(303))
        End If

        'check to see if a user has just activated their account
        If component.Request("Activate") = "Yes" And component.Request("UserID") <> "" And component.Request("cookieCheck") = "true" Then
            ' Activation only runs when cookieCheck=true is also present, so it happens on the
            ' second pass, after IsCookieDisabled has redirected here carrying Activate and UserID
            ' forward. The row must still have Active='0', so reloading the link after activation
            ' finds no row and does nothing.
            dsUsers = control.ExecuteSQL(1, "SELECT UserID,EmailAddress FROM Members WHERE UserID='" & component.FixWord(component.Request("UserID")) & "' AND Active='0'")

            If dsUsers.Tables(0).Rows.Count > 0 Then
                sb.Send("<p align=""center"">" & component.LangText("Your account is now activated, you may login in the form below") & "</p>")
                ' The UPDATE repeats the Active='0' condition, so a second request that races past
                ' the SELECT changes nothing.
                control.ExecuteSQL(0, "UPDATE Members SET Active='1' WHERE UserID='" & component.FixWord(component.Request("UserID")) & "' AND Active='0'")
                ' Remembered so the hidden Activate field below carries "Yes" only when this very
                ' request activated the account. USR_Validate_User then uses it to send the member
                ' to SignupPage.
                strToActivate = "Yes"
                ' The welcome e-mail is sent only when all three SignupAR settings are non-empty.
                ' Subject and body pass through Replace_Fields with the UserID, and SignupAREmail
                ' is given as both the second and third Send_Email argument.
                If component.Setup(997, "SignupAREmail") <> "" And component.Setup(997, "SignupARSubject") <> "" And component.Setup(997, "SignupARBody") <> "" Then
                    component.Send_Email(component.openNull(dsUsers.Tables(0).Rows(0).Item("EmailAddress")), component.Setup(997, "SignupAREmail"), component.Setup(997, "SignupAREmail"), objReplace.Replace_Fields(component.Setup(997, "SignupARSubject"), component.Request("UserID")), objReplace.Replace_Fields(component.Setup(997, "SignupARBody"), component.Request("UserID")))
                End If
            End If
            dsUsers.Dispose()
        End If

        ' On a first visit this call may set a test cookie and redirect back to this page, so it
        ' must run before any form output matters.
        If (IsCookieDisabled()) Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("Your browser's cookie functionality is turned off.") & " " & component.insHref("login.aspx?DoAction=Cookies", "Click here for help on enabling cookies.", , True) & "</p>")
        End If

        ' Everything from here to endFieldset is one form. The hidden fields must be emitted
        ' inside it so they post with the credentials.
        sb.Send(component.startFieldset("login.aspx?DoAction=Validate", "Login", "Login", True))

        If (component.Request("ComeBackTo") <> "") Then
            'add a remove to prevent a login error loop during validation
            sb.Send(component.insHidden("ComeBackTo", Replace(component.Request("ComeBackTo"), "LoginError=True&", "")))
        End If

        If component.Request("Activate") = "Yes" And component.Request("UserID") <> "" Then
            ' An empty value is written when the activation above did not happen on this request,
            ' so the validator sees no "Yes".
            sb.Send(component.insHidden("Activate", strToActivate))
        End If
        If component.Request("fromAdmin") <> "" Then
            sb.Send(component.insHidden("fromAdmin", component.Request("fromAdmin")))
        End If

        ' Every field of an incoming POST is copied into hidden inputs, HTML-encoded, so data
        ' posted to a page that required login travels on with the login submission.
        For Each objectname In HttpContext.Current.Request.Form
            sb.Send(component.insHidden(objectname, HttpContext.Current.Server.HtmlEncode(HttpContext.Current.Request.Form(objectname))))
        Next objectname

        If (component.Request("ComeBackTo") <> "") Then
            sb.Send("<b>" & component.LangText("You must login to continue.") & "</b><br/><br/>")
        End If

        If (component.Setup(997, "LoginEmail") = "Yes") Then ''This allows admin to change login to Email instead of UserName
            sb.Send(component.makeLabel("Email Address", True, True))
        Else
            sb.Send(component.makeLabel("User Name", True, True))
        End If
        ' Pre-filled from the Username query value that the failed-login redirects append, so the
        ' member does not retype it.
        sb.Send(component.insTextbox("Username", "150", "100", component.Request("Username")) & "<br/>")

        sb.Send(component.makeLabel("Password", True, True))
        sb.Send(component.insPassword("Password", "150", "25") & "<br/>")

        ' The register and recover links are hidden when fromAdmin is exactly "Yes". Both links
        ' carry the return URL URL-encoded so it survives as a single query value.
        If (component.Request("fromAdmin") <> "Yes") Then
            sb.Send("<center>" & component.insHref("signup.aspx?ComeBackTo=" & clsEncoding.UrlEncode(component.Request("ComeBackTo")), "Register Now") & " | " & component.insHref("login.aspx?DoAction=Password&comebackto=" & clsEncoding.UrlEncode(component.Request("comebackto")) & IIf(component.Request("fromAdmin") <> "", "&fromAdmin=" & component.Request("fromAdmin"), ""), "Recover Password") & "</center>")
        End If

        ' An image input is a real submit control, so the form can be submitted from the keyboard.
        ' The visible Login button only calls submit() from script.
        sb.Send("<input type=""image"" src=""" & component.GetMasterDomain(False) & "/images/admin/spacer.gif""/>")
        sb.Send("<div class=""fieldsetButton"">" & component.InsButton("Login", "#", "", "document.frmLogin.submit();") & "</div>")

        sb.Send(component.endFieldset())

        USR_Login_Main = sb.HTMLsource
        Exit Function
    End Function
    ''' <summary>
    ''' Detects disabled cookies with a round trip: on the first visit it sets a test cookie and
    ''' redirects to the same page with cookieCheck=true. On the return visit it reports True when
    ''' the browser lacks cookie support or the test cookie did not come back. It does nothing when
    ''' LoginError is present.
    ''' </summary>
    Private Function IsCookieDisabled() As Boolean
        Dim strPageURL As String = component.GetPageName()

        ' Skipped after a failed login, so a redirect with LoginError=True never triggers another
        ' cookie round trip.
        If component.Request("LoginError") = "" Then
            ' possibly something wrong with their login, and it may be do cookies are disabled,
            ' so they're not able to login successfully

            ' check if they passed through here just to check for cookies
            If (HttpContext.Current.Request.QueryString("cookieCheck") Is Nothing) Then
                ' make sure they have cookies enabled
                ' create cookie
                Try
                    ' The cookie has no expiry set, so it lasts only for the browser session. Only
                    ' its presence on the next request is checked.
                    Dim newCookie As HttpCookie = New HttpCookie("SupportCookies", "true")
                    HttpContext.Current.Response.Cookies.Add(newCookie)

                    ' Picks the separator for the flag. For example, "login.aspx" becomes
                    ' "login.aspx?cookieCheck=true", while "login.aspx?DoAction=x" becomes
                    ' "login.aspx?DoAction=x&cookieCheck=true".
                    If strPageURL.IndexOf("?") > 0 Then
                        strPageURL = strPageURL & "&cookieCheck=true"
                    Else
                        strPageURL = strPageURL & "?cookieCheck=true"
                    End If

                    ' Forwards comebackto, Activate and UserID so the activation block in
                    ' USR_Login_Main, which needs cookieCheck=true, can run on the second pass.
                    strPageURL = strPageURL & "&comebackto=" & clsEncoding.UrlEncode(component.Request("comebackto")) & IIf(component.Request("Activate") = "Yes", "&Activate=Yes", "") & IIf(component.Request("UserID") <> "", "&UserID=" & component.Request("UserID"), "")
                    ' Any exception while building the URL or redirecting is swallowed by the
                    ' empty Catch, and the check below still runs on this request.
                    component.Redirect(strPageURL)
                Catch

                End Try
            End If

            ' Either test alone is enough to report cookies as disabled: the browser capability
            ' flag is false, or the SupportCookies cookie set on the previous request is absent.
            If (Not HttpContext.Current.Request.Browser.Cookies OrElse (HttpContext.Current.Request.Cookies("SupportCookies") Is Nothing)) Then
                Return True
            End If
        End If

        Return False
    End Function
	''' <summary>
	''' Variant of the login form for asynchronous loading. It has no cookie round trip and no
	''' welcome e-mail, always emits the fromAdmin hidden field (empty or not), and does not
	''' pre-fill the username.
	''' </summary>
	Public Function USR_Login_Main_AJAX() As String
		Dim sb As New StringBlock
		Dim dsUsers As New DataSet
		Dim objectname As Object

		'Login Error
		If (component.Request("LoginError") = "True") Then
			sb.Send(component.Error_Show(301))
		End If

		If (component.Request("Action") = "NoTime") Then
			sb.Send(component.Error_Show(302))
		End If
		
        If (component.Request("Action") = "NotActive") Then
            sb.Send(component.Error_Show(303))
        End If

        'check to see if a user has just activated their account
		If component.Request("Activate") = "Yes" And component.Request("UserID") <> "" Then
			' Unlike USR_Login_Main, this activation needs no cookieCheck flag, and it does not
			' record that activation happened. The form below therefore carries no Activate field.
			dsUsers = control.ExecuteSQL(1, "SELECT UserID FROM Members WHERE UserID='" & component.FixWord(component.Request("UserID")) & "' AND Active='0'")

			If dsUsers.Tables(0).Rows.Count > 0 Then
				sb.Send("<p align=""center"">" & component.LangText("Your account is now activated, you may login in the form below") & "</p>")
				control.ExecuteSQL(0, "UPDATE Members SET Active='1' WHERE UserID='" & component.FixWord(component.Request("UserID")) & "' AND Active='0'")
			End If
			dsUsers.Dispose()
		End If
		
		sb.Send(component.startFieldset("login.aspx?DoAction=Validate", "Login", "Login", True))

		If (component.Request("ComeBackTo") <> "") Then
            'add a remove to prevent a login error loop during validation
			sb.Send(component.insHidden("ComeBackTo", Replace(component.Request("ComeBackTo"), "LoginError=True&", "")))
		End If
		' Emitted even when empty, so the posted form always has a fromAdmin value.
		sb.Send(component.insHidden("fromAdmin", component.Request("fromAdmin")))

		For Each objectname In HttpContext.Current.Request.Form
			sb.Send(component.insHidden(objectname, HttpContext.Current.Server.HtmlEncode(HttpContext.Current.Request.Form(objectname))))
		Next objectname

		If (component.Request("ComeBackTo") <> "") Then
			sb.Send("<b>" & component.LangText("You must login to continue.") & "</b><br/><br/>")
        End If
        
        If (component.Setup(997, "LoginEmail") = "Yes") Then ''This allows admin to change login to Email instead of UserName
            sb.Send(component.makeLabel("Email Address", True, True))
        Else
            sb.Send(component.makeLabel("User Name", True, True))
        End If
        ' Left blank, unlike USR_Login_Main, which pre-fills it from the Username request value.
        sb.Send(component.insTextbox("Username", "150", "100") & "<br/>")
		sb.Send(component.makeLabel("Password", True, True))
		sb.Send(component.insPassword("Password", "150", "25") & "<br/>")


        ' Here the Recover Password link always appends "&fromAdmin=", with an empty value when
        ' the request has none.
        If (component.Request("fromAdmin") <> "Yes") Then
            sb.Send("<center>" & component.insHref("signup.aspx?ComeBackTo=" & clsEncoding.UrlEncode(component.Request("ComeBackTo")), "Register Now") & " | " & component.insHref("login.aspx?DoAction=Password&comebackto=" & clsEncoding.UrlEncode(component.Request("comebackto")) & "&fromAdmin=" & component.Request("fromAdmin"), "Recover Password") & "</center>")
        End If

        sb.Send("<div class=""fieldsetButton"">" & component.InsButton("Login", "#", "", "document.frmLogin.submit();") & "</div>")

        sb.Send(component.endFieldset())

        USR_Login_Main_AJAX = sb.HTMLsource
		Exit Function
	End Function
	'Password
    Public Function USR_Forgot_Password() As String
        ' Builds the forgotten-password page. When the form posts DoAction=RequestPassword with a
        ' known e-mail address, it stores a new reset ID and timestamp on the member and e-mails a
        ' link that USR_Password_Reset later checks.
        Dim sb As New StringBlock
        Dim strEmail As String = ""
        Dim strPass As String = ""
        Dim strSubject As String = ""
        Dim strBody As String = ""
        Dim strMessage As String = ""
        ' A fresh reset ID is produced on every call but is stored and mailed only when a matching
        ' member is found.
        Dim strResetID As String = GetIdentity()
        Dim template As New clsTemplate
        Dim strLink As String = ""
        Dim ds As DataSet

        ' Page text block 11 is shown above whatever the request produces.
        sb.Send(template.REP_Page_Text(11))

        If (component.Request("DoAction") = "RequestPassword") Then
            ds = New DataSet
            ' Only active, non-deleted members match, and only the first row is used if several
            ' members share the e-mail address.
            ds = control.ExecuteSQL(1, "SELECT Username,EmailAddress,Password,UserID,PasswordResetID FROM Members WHERE EmailAddress='" & component.FixWord(component.Request("EmailAddress")) & "' AND Active='1' AND Deleted='0'")
            If ds.Tables(0).Rows.Count > 0 Then

                ' The stored reset ID and date are what USR_Password_Reset matches and checks
                ' against its 24-hour window. A new request replaces any earlier ID, so only the
                ' newest link works.
                control.ExecuteSQL(0, "UPDATE Members SET PasswordResetID='" & component.FixWord(strResetID) &
                    "', PasswordResetDate='" & component.Format_Date(Date.Now, clsFunctions.enumFormat_Date.YMD) & "' WHERE UserID='" & component.FixWord(component.openNull(ds.Tables(0).Rows(0).Item("UserID"))) & "'")

                ' The greeting names the member by e-mail address or by user name, following the
                ' same LoginEmail setting that decides which one is used to log in.
                If (component.Setup(997, "LoginEmail") = "Yes") Then ''This allows admin to change login to Email instead of UserName
                    strEmail = component.openNull(ds.Tables(0).Rows(0).Item("EmailAddress"))
                Else
                    strEmail = component.openNull(ds.Tables(0).Rows(0).Item("UserName"))
                End If
                strPass = component.openNull(ds.Tables(0).Rows(0).Item("Password"))

                strSubject = component.LangText("Password Reset Request at ~~" & component.GetSiteName & "~~")
                strBody = component.LangText("Dear ~~" & strEmail & "~~,") & "<br/><br/>"
                strBody = strBody & component.LangText("You have requested a password reset from ~~" & component.GetSiteName & "~~, please click on the link below to complete the Password reset process.") & "<br/>"
                strBody = strBody & component.LangText("NOTE: The link below has a 24 hours expiration; so you must completed this process within 24hours to successfully complete the password reset process.") & "<br/>"
                strBody = strBody & component.LangText("if you do not click the link below withing 24 hours time period, you will need to restart the password reset process.") & "<br/><br/>"
                ' The link carries UserID and ResetID, the two values USR_Password_Reset needs to
                ' find the member row.
                strLink = component.GetSiteDomain() & "login.aspx?DoAction=ResetPassword&UserID=" & component.openNull(ds.Tables(0).Rows(0).Item("UserID")) & "&ResetID=" & strResetID
                strBody = strBody & strLink & "<br/><br/>"
                strBody = strBody & component.LangText("If you have not requested a password reset and you are reading this email, then please contact ~~" & component.GetSiteName & "~~ support immediately") & "<br/>"
                strBody = strBody & component.LangText("Sincerely,") & "<br/>"
                strBody = strBody & component.LangText("~~" & component.GetSiteName & "~~ Support")
                ' The mail goes to the address typed in the form, which matched the stored address
                ' in the query above. The AdminEmailAddress setting is passed as both the second
                ' and third Send_Email argument.
                component.Send_Email(component.Request("EmailAddress"), component.Setup(GetModuleID, "AdminEmailAddress"), component.Setup(GetModuleID, "AdminEmailAddress"), strSubject, strBody)

                sb.Send("<br/><p align=""center"">" & component.LangText("We have sent you an email with a link to reset your password.") & "</p>")

                ' The activity entry records the address the reset link was sent to, against the
                ' member's UserID.
                strMessage = component.LangText("[[Username]] successfully request their password.") & vbCrLf
                strMessage = strMessage & component.LangText("Password sent to: ~~" & component.Request("EmailAddress") & "~~") & vbCrLf
                component.Activity_Write("PASSWORD", strMessage, GetModuleID, "", component.openNull(ds.Tables(0).Rows(0).Item("UserID")))
            Else
                sb.Send("<p class=""errorMsg"">" & component.LangText("No such user found in our database.") & "</p>")
            End If
            ds.Dispose()
        End If

        ' The form posts back to this same page with DoAction=RequestPassword, which triggers the
        ' lookup above.
        sb.Send(component.startFieldset("login.aspx?DoAction=RequestPassword", "Reset Password", "Password", True))
        ' Stored decoded here and encoded again in the Login Form link below, so the return URL
        ' survives the extra round trip.
        sb.Send(component.insHidden("comebackto", clsEncoding.UrlDecode(component.Request("comebackto"))))
        If component.Request("fromAdmin") <> "" Then
            sb.Send(component.insHidden("fromAdmin", component.Request("fromAdmin")))
        End If

        sb.Send(component.makeLabel("Your Email Address", False, True))
        sb.Send(component.insTextbox("EmailAddress", "200", "100") & "<br/>")

        sb.Send("<p align=""center"">" & component.insHref("login.aspx?comebackto=" & clsEncoding.UrlEncode(component.Request("comebackto")) & IIf(component.Request("fromAdmin") <> "", "&fromAdmin=" & component.Request("fromAdmin"), ""), "Login Form") & "</p>")

        sb.Send(component.FieldsetButtons("javascript:document.frmPassword.submit()", False, "Submit"))

        sb.Send(component.endFieldset())

        USR_Forgot_Password = sb.HTMLsource
        Exit Function
    End Function

	''' <summary>
	''' Handles the login form POST. It checks the credentials against Members, then portal login
	''' keys, then stores the member in session. It records the login and redirects to the external
	''' service, a membership plan, a required form, the signup page, the return URL or a configured
	''' landing page, in that order of precedence.
	''' </summary>
	Public Sub USR_Validate_User()
        Dim strSQL As String = ""
        Dim strSessionUsername As String = ""
        Dim strForms As String
        Dim strUsernameSQL As String = "UserName"
        Dim intAccessClass As Integer = 0
        Dim dsLogIn As DataSet
        Dim dsKeys As DataSet
        Dim strSubject As String = ""
        Dim strUsername As String = ""
        Dim strPassword As String = ""
        Dim intPos As Integer = 0
        Dim strActive As String = ""
        Dim intAllowLogin As Boolean = False
        Dim strLoginKeys As String = ""
        Dim strBody As String = ""
        Dim strFormID As String = ""
        Dim strUserID As String = ""

        ' Read up front because the required-form check near the end depends on it.
        strForms = component.Setup(13, "FormsLogin")

        ' The Acc-prefixed field names take precedence over the plain ones, so other forms can
        ' post credentials under those names.
        If component.Request("AccUserName") <> "" Then
            strUsername = component.Request("AccUserName")
        Else
            strUsername = component.Request("UserName")
        End If

        If component.Request("AccPassword") <> "" Then
            strPassword = component.Request("AccPassword")
        Else
            strPassword = component.Request("Password")
        End If

        ' prevent SQL injection attacks
        If InStr(strUsername, """") <> 0 Then
            ' A username or password that contains a double quote, a single quote or an equals
            ' sign is sent back to the login page with LoginError=True. The return URL, fromAdmin
            ' and the typed username are kept.
            component.Redirect("login.aspx?LoginError=True&ComeBackTo=" & clsEncoding.UrlEncode(component.Request("ComeBackTo")) & IIf(component.Request("fromAdmin") <> "", "&fromAdmin=" & component.Request("fromAdmin"), "") & IIf(component.Request("Username") <> "", "&Username=" & clsEncoding.UrlEncode(component.Request("Username")), ""))
        End If
        If InStr(strUsername, "'") <> 0 Then
            component.Redirect("login.aspx?LoginError=True&ComeBackTo=" & clsEncoding.UrlEncode(component.Request("ComeBackTo")) & IIf(component.Request("fromAdmin") <> "", "&fromAdmin=" & component.Request("fromAdmin"), "") & IIf(component.Request("Username") <> "", "&Username=" & clsEncoding.UrlEncode(component.Request("Username")), ""))
        End If
        If InStr(strUsername, "=") <> 0 Then
            component.Redirect("login.aspx?LoginError=True&ComeBackTo=" & clsEncoding.UrlEncode(component.Request("ComeBackTo")) & IIf(component.Request("fromAdmin") <> "", "&fromAdmin=" & component.Request("fromAdmin"), "") & IIf(component.Request("Username") <> "", "&Username=" & clsEncoding.UrlEncode(component.Request("Username")), ""))
        End If
        If InStr(strPassword, """") <> 0 Then
            component.Redirect("login.aspx?LoginError=True&ComeBackTo=" & clsEncoding.UrlEncode(component.Request("ComeBackTo")) & IIf(component.Request("fromAdmin") <> "", "&fromAdmin=" & component.Request("fromAdmin"), "") & IIf(component.Request("Username") <> "", "&Username=" & clsEncoding.UrlEncode(component.Request("Username")), ""))
        End If
        If InStr(strPassword, "'") <> 0 Then
            component.Redirect("login.aspx?LoginError=True&ComeBackTo=" & clsEncoding.UrlEncode(component.Request("ComeBackTo")) & IIf(component.Request("fromAdmin") <> "", "&fromAdmin=" & component.Request("fromAdmin"), "") & IIf(component.Request("Username") <> "", "&Username=" & clsEncoding.UrlEncode(component.Request("Username")), ""))
        End If
        If InStr(strPassword, "=") <> 0 Then
            component.Redirect("login.aspx?LoginError=True&ComeBackTo=" & clsEncoding.UrlEncode(component.Request("ComeBackTo")) & IIf(component.Request("fromAdmin") <> "", "&fromAdmin=" & component.Request("fromAdmin"), "") & IIf(component.Request("Username") <> "", "&Username=" & clsEncoding.UrlEncode(component.Request("Username")), ""))
        End If

        ' When logins use e-mail, the same Username input is matched against the EmailAddress
        ' column instead.
        If (component.Setup(997, "LoginEmail") = "Yes") Then ''This allows admin to change login to Email instead of UserName
            strUsernameSQL = "EmailAddress"
        End If

        dsLogIn = New DataSet
        ' The typed password is hashed with MD5Hash_Encrypt and compared to the stored Password
        ' column, so stored passwords must be hashed the same way. Deleted members never match.
        ' Inactive ones do match, so they can get their own message below.
        strSQL = "SELECT UserID,Username,Password,Active,AccessClass,EmailAddress FROM Members WHERE " & strUsernameSQL & "='" & component.FixWord(strUsername) & "' AND Password='" & component.FixWord(component.MD5Hash_Encrypt(strPassword)) & "' AND Deleted='0'"
        dsLogIn = control.ExecuteSQL(1, strSQL)
        ' Only the first matching row is read.
        If dsLogIn.Tables(0).Rows.Count > 0 Then
            strUserID = component.openNull(dsLogIn.Tables(0).Rows(0).Item("UserID"))
            strSessionUsername = component.openNull(dsLogIn.Tables(0).Rows(0).Item("Username"))
            ' Active is read as a Boolean. A false value sends the member to Action=NotActive,
            ' which USR_Login_Main shows as error 303.
            intAllowLogin = component.openBoolean(dsLogIn.Tables(0).Rows(0).Item("Active"))
            intAccessClass = Val(component.openNull(dsLogIn.Tables(0).Rows(0).Item("AccessClass")))

            ' Make sure the user is not inactive
            If intAllowLogin = False Then
                dsLogIn.Dispose()
                component.Redirect("login.aspx?Action=NotActive&comebackto=" & clsEncoding.UrlEncode(component.Request("comebackto")) & IIf(component.Request("fromAdmin") <> "", "&fromAdmin=" & component.Request("fromAdmin"), "") & IIf(component.Request("Username") <> "", "&Username=" & clsEncoding.UrlEncode(component.Request("Username")), ""))
                Return
            End If


            'Validate Login Keys
            If component.intPortalID > 0 Then
                ' Portal login keys are checked only when intPortalID is above zero and the portal
                ' row exists. A failed CompareKeys sends the member back as a login error.
                dsKeys = New DataSet
                dsKeys = control.ExecuteSQL(1, "SELECT LoginKeys FROM Portals WHERE PortalID='" & component.intPortalID & "'")
                If dsKeys.Tables(0).Rows.Count > 0 Then
                    'Validate Login Keys If We should
                    If component.CompareKeys(component.openNull(dsKeys.Tables(0).Rows(0).Item("LoginKeys")), True, strUserID) = False Then
                        component.Redirect("login.aspx?LoginError=True&ComeBackTo=" & clsEncoding.UrlEncode(component.Request("ComeBackTo")) & IIf(component.Request("fromAdmin") <> "", "&fromAdmin=" & component.Request("fromAdmin"), "") & IIf(component.Request("Username") <> "", "&Username=" & clsEncoding.UrlEncode(component.Request("Username")), ""))
                    End If
                End If
                dsKeys.Dispose()
            End If

            ' Session keys are prefixed with the first five characters of the site name. For
            ' example, a site name of "Shop" gives "ShopUserID", and "MyStore" gives
            ' "MyStoUserID". Other pages must build the same prefix to read these values.
            System.Web.HttpContext.Current.Session(Left(component.GetSiteName(), 5) & "Username") = strSessionUsername
            System.Web.HttpContext.Current.Session(Left(component.GetSiteName(), 5) & "UserID") = strUserID
            System.Web.HttpContext.Current.Session(Left(component.GetSiteName(), 5) & "Password") = strPassword

            'WHMCS Begin
            If (component.Serial_Information(0, clsFunctions.enSerialReturn.isEvbeZo) = "True") Then
                ' This block runs only when Serial_Information returns "True" for the isEvbeZo
                ' item; the external account is then looked up through clsWHMCS using the member's
                ' e-mail address and the typed password.
                Dim whmcs As New clsWHMCS
                Dim strWHMCS_Id As String
                ' An empty result means no external account matched. The external id is saved only
                ' on a match.
                strWHMCS_Id = whmcs.Validate_User(component.openNull(dsLogIn.Tables(0).Rows(0).Item("EmailAddress")), strPassword)
                If (Not strWHMCS_Id = "") Then
                    'update menbers with WHMCS User_Id
                    control.ExecuteSQL(0, "UPDATE Members SET WHMCS_Id='" & component.FixWord(strWHMCS_Id) & "' WHERE UserID='" & component.FixWord(strUserID) & "'")
                    'redirect to WHMCS
                    If (Trim(component.Request("ComeBackTo")) = "") Then
                        ' With no return URL, the member is sent to the external login page and
                        ' the method returns before the local login bookkeeping below.
                        component.Redirect("https://www.support-desk.example/support/dologin.php?username=" & clsEncoding.UrlEncode(component.openNull(dsLogIn.Tables(0).Rows(0).Item("EmailAddress"))) & "&password=" & clsEncoding.UrlEncode(strPassword))
                        Return
                    End If
                End If
            End If
            'WHMCS End

            control.ExecuteSQL(0, "INSERT INTO OnlineUsers(UserID, Location, LoginTime, LastActive, isChatting) VALUES ('" & strUserID & "', 'Login', '" & component.Format_Date(Date.Now, clsFunctions.enumFormat_Date.YMD) & "', '" & component.Format_Date(Date.Now, clsFunctions.enumFormat_Date.YMD) & "', '0')")

            'put the session ID into the database.. may be redundant and can increase overhead..
            If HttpContext.Current.Session("InvoiceID") <> "" Then
                ' A pending invoice held in session is given to the member who just logged in.
                ' This step follows the online-users record and comes before the LastLogin update.
                control.ExecuteSQL(0, "UPDATE Invoices SET UserID='" & component.FixWord(strUserID) & "' WHERE InvoiceID='" & component.FixWord(System.Web.HttpContext.Current.Session("InvoiceID")) & "'")
            End If

            ''Update last login Date Time
            control.ExecuteSQL(0, "UPDATE Members SET LastLogin='" & component.Format_Date(Now, clsFunctions.enumFormat_Date.YMD) & "', IPAddress='" & component.FixWord(component.GetUserIP()) & "' WHERE UserID='" & component.FixWord(strUserID) & "'")

            ''' Note Activity ''
            strBody = component.LangText("[[Username]] successfully logged into your web site.") & vbCrLf
            ' The activity entry uses the "LOGIN" type under this class's module number.
            component.Activity_Write("LOGIN", strBody, GetModuleID, "", strUserID)

        Else
            dsLogIn.Dispose()
            component.Redirect("login.aspx?LoginError=True&ComeBackTo=" & clsEncoding.UrlEncode(component.Request("ComeBackTo")) & IIf(component.Request("fromAdmin") <> "", "&fromAdmin=" & component.Request("fromAdmin"), "") & IIf(component.Request("Username") <> "", "&Username=" & clsEncoding.UrlEncode(component.Request("Username")), ""))
            Return
        End If
        dsLogIn.Dispose()

        ' Members whose AccessClass is 1 are sent to choose a membership plan, but only when at
        ' least one product exists under the module number in this query.
        If (intAccessClass = 1) Then
            dsLogIn = control.ExecuteSQL(1, "SELECT ModelNumber FROM ShopProducts WHERE ModuleID='38' ORDER BY UnitPrice")
            If dsLogIn.Tables(0).Rows.Count > 0 Then
                dsLogIn.Dispose()
                ' Session_User_ID is read here, after the session values above were written, so it
                ' refers to the member who just logged in.
                component.Redirect("memberships.aspx?DoAction=SelectPlan&UserID=" & component.Session_User_ID & "&")
            End If
            dsLogIn.Dispose()
        End If


        '' CHECK FORMSLOGIN only if the forms module is setup and the forms login is not set to zero ''
        If component.Setup(13, "FormsEnable") = "Enable" And strForms <> "" And component.Request("fromAdmin") <> "True" Then
            ' Any exception in the required-form check is swallowed, and login continues to the
            ' redirects below.
            Try
                ' The form is required only if FormsEnable is "Enable", a FormsLogin form id is
                ' set, fromAdmin is not "True", and the form exists with Available='1'.
                dsLogIn = control.ExecuteSQL(1, "SELECT FormID FROM Forms WHERE FormID='" & component.FixWord(strForms) & "' AND Available='1'")
                If dsLogIn.Tables(0).Rows.Count > 0 Then
                    ' chewck to see if they already completed the form
                    dsKeys = New DataSet
                    ' A member with no FormAnswers row for that form has not completed it yet.
                    dsKeys = control.ExecuteSQL(1, "SELECT FormID FROM FormAnswers WHERE FormID='" & component.FixWord(strForms) & "' AND UserID='" & component.Session_User_ID & "'")
                    If dsKeys.Tables(0).Rows.Count = 0 Then
                        ' redirect them to the form
                        dsLogIn.Dispose()
                        dsKeys.Dispose()
                        ' A member who has not completed the required form is sent to it, so the
                        ' return URL and landing page below are skipped.
                        component.Redirect("forms.aspx?DoAction=Display&FormID=" & component.openNull(dsLogIn.Tables(0).Rows(0).Item("FormID")))
                        Exit Sub
                    End If
                    dsKeys.Dispose()
                End If
                dsLogIn.Dispose()
            Catch ex As Exception

            End Try
        End If

        ' Activate is "Yes" only when the login form came from a page that had just activated the
        ' account, so the SignupPage setting applies once, right after activation.
        If (component.Request("Activate") = "Yes" And component.Setup(997, "SignupPage") <> "") Then
            component.Redirect(component.GetMasterDomain(False) & "/" & component.Setup(997, "SignupPage"))
            Exit Sub
        ElseIf (component.Request("ComeBackTo") <> "" AndAlso IsLocalReturnUrl(clsEncoding.UrlDecode(component.Request("ComeBackTo")))) Then
            ' A return URL with a FavoritePageURL parameter is rebuilt so that the nested page URL
            ' stays inside one query value.
            If (InStr(component.Request("ComeBackTo"), "FavoritePageURL=", CompareMethod.Text) > 0) Then
                ' InStr gives a 1-based position. "FavoritePageURL=" is 16 characters long, so
                ' Mid(..., 1, intPos + 15) ends at its "=" and intPos + 16 is where the nested URL
                ' begins.
                intPos = InStr(component.Request("ComeBackTo"), "FavoritePageURL=", CompareMethod.Text)
                ' The prefix is decoded, the tail is URL-encoded and the parameter is renamed. For
                ' example, "fav.aspx?FavoritePageURL=/p.aspx?a=1&b=2" becomes "fav.aspx?PageURL="
                ' followed by "/p.aspx?a=1&b=2" in encoded form, so its "?", "=" and "&" do not
                ' split the outer query.
                component.Redirect(Replace(clsEncoding.UrlDecode(Mid(component.Request("ComeBackTo"), 1, intPos + 15)) & clsEncoding.UrlEncode(Mid(component.Request("ComeBackTo"), intPos + 16, Len(component.Request("ComeBackTo")))), "FavoritePageURL=", "PageURL="))
            Else
                ' IsLocalReturnUrl has already approved this decoded URL in the ElseIf above.
                component.Redirect(clsEncoding.UrlDecode(component.Request("ComeBackTo")))
            End If
            Exit Sub
        Else
            ' With no usable return URL, a non-blank LoginURL setting wins, then PersonalLogin =
            ' "Yes" sends the member to account.aspx, and otherwise to default.aspx.
            If (Trim(component.Setup(33, "LoginURL")) <> "") Then
                component.Redirect(component.Setup(33, "LoginURL"))
            ElseIf component.Setup(33, "PersonalLogin") = "Yes" Then
                component.Redirect("account.aspx")
            Else
                component.Redirect("default.aspx")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decides whether a post-login redirect target stays on this site. It returns True for
    ''' relative paths and for http or https URLs whose host matches the current request, the site
    ''' domain or the master domain. It returns False for everything else.
    ''' </summary>
    Friend Function IsLocalReturnUrl(ByVal strUrl As String) As Boolean
        Dim uriTarget As Uri = Nothing
        Dim uriSite As Uri = Nothing
        Dim strTarget As String = Trim(strUrl)

        ' Paths such as "//host/x", "\x" and "/\x" are turned down before the single-slash rule,
        ' because they can point at another host.
        If strTarget.StartsWith("//") Or strTarget.StartsWith("\") Or strTarget.StartsWith("/\") Then Return False
        ' A single leading slash, as in "/account.aspx", is a path on the current host.
        If strTarget.StartsWith("/") Then Return True
        ' Text that does not parse as an absolute URI, such as "account.aspx?x=1", is treated as
        ' relative to the current page.
        If Not Uri.TryCreate(strTarget, UriKind.Absolute, uriTarget) Then Return True
        ' Absolute URIs with any scheme other than http or https are turned down, whatever their
        ' host.
        If uriTarget.Scheme <> Uri.UriSchemeHttp And uriTarget.Scheme <> Uri.UriSchemeHttps Then Return False
        ' Host names are compared without regard to case. Port and scheme are not compared.
        If String.Equals(uriTarget.Host, HttpContext.Current.Request.Url.Host, StringComparison.OrdinalIgnoreCase) Then Return True
        ' The configured domains are parsed as absolute URIs. A value that does not parse is
        ' skipped rather than treated as a match.
        For Each strDomain As String In New String() {component.GetSiteDomain(), component.GetMasterDomain(False)}
            If Uri.TryCreate(strDomain, UriKind.Absolute, uriSite) AndAlso String.Equals(uriTarget.Host, uriSite.Host, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Handles the link from the reset e-mail in two phases. Without DoAction=SecAns it shows the
    ''' secret question form. With it, it checks the answer and the 24-hour window, then stores the
    ''' new hashed password and clears the reset ID so the same link stops working.
    ''' </summary>
    Public Function USR_Password_Reset() As String
        Dim sb As New StringBlock
        Dim dsStock As New DataSet
        Dim strSQL As String = ""

        ' Missing answer or password fields, an unknown UserID/ResetID pair, a wrong answer or an
        ' expired link all show error 501, and then the question form is rebuilt below.
        If (component.Request("DoAction") = "SecAns") Then
            If (component.Request("Secret_Answer") <> "" And component.Request("Password") <> "") Then
                ' check if whmcs is on
                If (component.Serial_Information(0, clsFunctions.enSerialReturn.isEvbeZo) = "True") Then
                    ' WHMCS_Id is selected only when the integration is on, because only that
                    ' branch reads it after the update.
                    strSQL = "SELECT Secret_Answer,WHMCS_Id,PasswordResetDate FROM Members WHERE Active='1' AND Deleted='0' AND PasswordResetID='" & component.FixWord(component.Request("ResetID")) & "' AND UserID='" & component.FixWord(component.Request("UserID")) & "'"
                Else
                    strSQL = "SELECT Secret_Answer,PasswordResetDate FROM Members WHERE Active='1' AND Deleted='0' AND PasswordResetID='" & component.FixWord(component.Request("ResetID")) & "' AND UserID='" & component.FixWord(component.Request("UserID")) & "'"
                End If

                ' The row must match both the UserID and the current PasswordResetID, so an older
                ' link whose ID was replaced by a newer request finds nothing.
                dsStock = control.ExecuteSQL(1, strSQL)
                If dsStock.Tables(0).Rows.Count = 0 Then
                    sb.Send(component.Error_Show(501))
                Else
                    ' Answers are compared after trimming both sides. The link stays valid for 24
                    ' hours from PasswordResetDate. For example, a reset stored at 10:00 on one
                    ' day is accepted until just before 10:00 the next day.
                    If (Trim(component.openNull(dsStock.Tables(0).Rows(0).Item("Secret_Answer"))) = Trim(component.Request("Secret_Answer"))) AndAlso CType(component.openNull(dsStock.Tables(0).Rows(0).Item("PasswordResetDate")), Date).AddHours(24) > Date.Now Then
                        ' Clearing PasswordResetID here means a repeat of this request, or a later
                        ' visit to the same link, finds no row and gets error 501 or 500.
                        control.ExecuteSQL(0, "UPDATE Members SET Password='" & component.FixWord(component.MD5Hash_Encrypt(component.Request("Password"))) & "',PasswordResetID='' WHERE Active='1' AND Deleted='0' AND PasswordResetID='" & component.FixWord(component.Request("ResetID")) & "' AND UserID='" & component.FixWord(component.Request("UserID")) & "'")

                        'WHMCS Begin
                        If (component.Serial_Information(0, clsFunctions.enSerialReturn.isEvbeZo) = "True") Then
                            Dim whmcs As New clsWHMCS
                            whmcs.Update_User(component.openNull(dsStock.Tables(0).Rows(0).Item("WHMCS_Id")), "", "", "", "", "", "", "", "", "", component.Request("Password"))
                        End If
                        'WHMCS End

                        sb.Send("You have successfully changed your password.")

                        ' On success only the confirmation text is returned, so the question form
                        ' is not rendered again.
                        dsStock.Dispose()
                        USR_Password_Reset = sb.HTMLsource
                        Exit Function
                    Else
                        ' A wrong answer leaves the reset ID in place, so the form below appears
                        ' again while the 24 hours last.
                        sb.Send(component.Error_Show(501))
                    End If
                End If
                dsStock.Dispose()
            Else
                sb.Send(component.Error_Show(501))
            End If
        End If

        ' The same UserID/ResetID pair is looked up again to show the question. No row means an
        ' unknown or already used link, shown as error 500.
        dsStock = control.ExecuteSQL(1, "SELECT Secret_Question,PasswordResetDate FROM Members WHERE Active='1' AND Deleted='0' AND PasswordResetID='" & component.FixWord(component.Request("ResetID")) & "' AND UserID='" & component.FixWord(component.Request("UserID")) & "'")
        If dsStock.Tables(0).Rows.Count = 0 Then
            sb.Send(component.Error_Show(500))
        Else
            ' check to make sure password reset date is not over 24 hours ago.
            If CType(component.openNull(dsStock.Tables(0).Rows(0).Item("PasswordResetDate")), Date).AddHours(24) > Date.Now Then

                ' The START and END calls wrap the per-field checks into one client-side Verify
                ' routine, and the Reset Password button calls it instead of submitting directly.
                sb.Send(component.Verify_Form("frmPasswordReset", "", "", "", "START", ""))
                sb.Send(component.Verify_Form("frmPasswordReset", "Secret_Answer", component.openNull(dsStock.Tables(0).Rows(0).Item("Secret_Question")), "String", , , , "Verify", , "1"))
                sb.Send(component.Verify_Form("frmPasswordReset", "Password", "Password", "String", , , , "Verify", , "1"))
                sb.Send(component.Verify_Form("frmPasswordReset", "PasswordRe", "Re-type Password", "String", , , , "Verify", , "1"))
                ' Added between the generated checks and END, so a password mismatch is reported
                ' together with empty-field errors in the same atext message.
                sb.Send("if(document.frmPasswordReset.Password.value != document.frmPasswordReset.PasswordRe.value){")
                sb.Send("document.frmPasswordReset.Password.className='requiredField';")
                sb.Send("document.frmPasswordReset.PasswordRe.className='requiredField';")
                sb.Send("atext = atext + unescape('" & clsEncoding.EscQuotes(component.LangText("The confirm password does not match the password you have specified.")) & "<br/>');}")
                sb.Send(component.Verify_Form("frmPasswordReset", , , , "END"))

                ' Posts back to login.aspx. The hidden DoAction, UserID and ResetID fields below
                ' are what send the next request into the SecAns branch.
                sb.Send(component.startFieldset("login.aspx", "Reset Password", "PasswordReset", True))
                sb.Send(component.insHidden("DoAction", "SecAns"))
                sb.Send(component.insHidden("UserID", component.Request("UserID")))
                sb.Send(component.insHidden("ResetID", component.Request("ResetID")))

                sb.Send(component.makeLabel(component.openNull(dsStock.Tables(0).Rows(0).Item("Secret_Question")), True, False))
                sb.Send(component.insTextbox("Secret_Answer", "200", "100") & "<br/>")

                sb.Send(component.makeLabel("Password", True, True))
                sb.Send(component.insPassword("Password", "200", "15") & "<br/>")

                sb.Send(component.makeLabel("Re-type Password", True, True))
                sb.Send(component.insPassword("PasswordRe", "200", "15") & "<br/>")

                sb.Send(component.FieldsetButtons("javascript:Verify()", False, "Reset Password"))

                sb.Send(component.endFieldset())
            Else
                sb.Send(component.Error_Show(500))
            End If
        End If
        dsStock.Dispose()

        USR_Password_Reset = sb.HTMLsource
        Exit Function
    End Function
    ''' <summary>
    ''' Returns a static help page on turning browser cookies on, linked from the disabled-cookie
    ''' warning in USR_Login_Main. One toggle script shows or hides each browser's section.
    ''' </summary>
    Public Function USR_Login_Cookies() As String
        Dim sb As New StringBlock

        ' openCookieHelp flips a div between hidden and shown by testing whether its inline
        ' display value is empty.
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sb.Send("function openCookieHelp(divId)")
        sb.Send("{")
        sb.Send("if(document.getElementById(divId).style.display=='')")
        sb.Send("{")
        sb.Send("document.getElementById(divId).style.display='none';")
        sb.Send("} else {")
        sb.Send("document.getElementById(divId).style.display='';")
        sb.Send("}")
        sb.Send("}")
        sb.Send("</script>")
        sb.Send("<p>If you're seeing a message that your browser's cookie functionality is turned off, it's possible that your browser's cookies are not enabled. </p>")
        sb.Send("<p>First-party cookies are cookies that are set by the site domain listed in the address bar. Third-party cookies come from other domain sources that have items, such as ads or images, embedded on the page. Depending on your browser, you can control which types of cookies you allow. </p>")
        sb.Send("<b>Turning cookies on</b>")
        ' This section has no display:none, so it starts open, while the other browser sections
        ' start collapsed.
        sb.Send("<p></p><a href=""#"" onclick=""openCookieHelp('cookieIE');return false;"">Microsoft Internet Explorer</a>")
        sb.Send("<div id=""cookieIE"">")
        sb.Send("<p>To enable cookies in Internet Explorer 7 or 8: </p>")
        sb.Send("<ol>")
        sb.Send("<li>Click <strong>Start</strong> &gt; <strong>Control Panel</strong>. (With Windows XP Classic View, click the Windows <strong>Start</strong> button &gt; <strong>Settings &gt; Control Panel</strong>).</li>")
        sb.Send("<li>Double-click the <strong>Internet Options</strong> icon. </li>")
        sb.Send("<li>Select the <strong>Privacy</strong> tab.</li>")
        sb.Send("<li>Click <strong>Advanced</strong>. </li>")
        sb.Send("<li>Select ""Override automatic cookie handling"" under the ""Cookies"" section in the Advanced Privacy Settings window.</li>")
        sb.Send("<li>Select the ""Accept"" or ""Prompt"" option under ""First-party Cookies."" </li>")
        sb.Send("<li>Select the ""Accept"" or ""Prompt"" option under ""Third-party Cookies."" (If you select the ""Prompt"" option, you'll be asked for approval every time a website attempts to send you a cookie.) </li>")
        sb.Send("<li>In the Internet Options window, click <strong>OK</strong> to exit.</li>")
        sb.Send("</ol>")
        sb.Send("<p>To enable cookies in Internet Explorer 6: </p>")
        sb.Send("<ol>")
        sb.Send("<li>Click <strong>Start</strong> &gt; <strong>Control Panel</strong>. (With Windows XP Classic View, click the Windows <strong>Start</strong> button &gt; <strong>Settings &gt; Control Panel</strong>).</li>")
        sb.Send("<li>Click <strong>Advanced</strong>. </li>")
        sb.Send("<li>Select ""Override Automatic Cookie Handling."" </li>")
        sb.Send("<li>Select the ""Accept"" or ""Prompt"" option under ""First-party Cookies."" </li>")
        sb.Send("<li>Select the ""Accept"" or ""Prompt"" option under ""Third-party Cookies."" (If you select the ""Prompt"" option, you'll be asked for approval every time a website attempts to send you a cookie.) </li>")
        sb.Send("<li>In the Internet Options window, click <strong>OK</strong> to exit.</li>")
        sb.Send("</ol>")
        sb.Send("</div>")
        
        sb.Send("<p></p><a href=""#"" onclick=""openCookieHelp('cookieFF');return false;"">Mozilla Firefox</a>")
        ' Hidden at first. The first click on its link sets display to empty and shows it.
        sb.Send("<div id=""cookieFF"" style=""display:none"">")
        sb.Send("<p>To enable cookies in Mozilla Firefox 3.x for Windows: </p>")
        sb.Send("<ol>")
        sb.Send("<li>Click <strong>Tools > Options</strong>.</li>")
        sb.Send("<li>Click <strong>Privacy</strong> in the top panel.</li>")
        sb.Send("<li>Set ""Firefox will:"" to <strong>Use custom settings for history</strong>.</li>")
        sb.Send("<li>Check the box next to ""Accept cookies from sites"" to enable cookies.</li>")
        sb.Send("<li>Click <strong>OK</strong>.</li>")
        sb.Send("</ol>")
        sb.Send("<p>To enable cookies in Mozilla Firefox 2.x for Windows: </p>")
        sb.Send("<ol>")
        sb.Send("<li>Click <strong>Tools &gt; </strong><strong>Options</strong>.</li>")
        sb.Send("<li>Click <strong>Privacy</strong> in the top panel.</li>")
        sb.Send("<li>Select the checkbox labeled ""Accept cookies from sites."" </li>")
        sb.Send("<li>Click <strong>OK</strong>.</li>")
        sb.Send("</ol>")
        sb.Send("<p>To enable cookies in Mozilla Firefox for Mac: </p>")
        sb.Send("<ol>")
        sb.Send("<li>Go to the <strong>Firefox</strong> drop-down menu.</li>")
        sb.Send("<li>Select <strong>Preferences</strong>.</li>")
        sb.Send("<li>Click <strong>Privacy</strong>.</li>")
        sb.Send("<li>Set ""Firefox will:"" to <strong>Use custom settings for history</strong>. </li>")
        sb.Send("<li>Check the box next to ""Accept cookies from sites"" to enable cookies.</li>")
        sb.Send("<li>Click <strong>OK</strong>.")
        sb.Send("</ol>")
        sb.Send("</div>")
        

        sb.Send("<p></p><a href=""#"" onclick=""openCookieHelp('cookieChrome');return false;"">Chrome</a>")
        sb.Send("<div id=""cookieChrome"" style=""display:none"">")
        sb.Send("<p>To enable cookies in Chrome for Windows: </p>")
        sb.Send("<ol>")
        sb.Send("<li>Click the <strong>Tools</strong> menu.</li>")
        sb.Send("<li>Select <strong>Options</strong>.</li>")
        sb.Send("<li>Click the <strong>Under the Hood</strong> tab.</li>")
        sb.Send("<li>Click <strong>Content settings</strong> in the ""Privacy"" section.</li>")
        sb.Send("<li>Select <strong>Allow local data to be set</strong> to allow both first-party and third-party cookies. If you only want to accept first-party cookies, check the box next to ""Block all third-party cookies without exception."" </li>")
        sb.Send("</ol>")
        sb.Send("<p>To enable cookies in Chrome for Mac:</p>")
        sb.Send("<ol>")
        sb.Send("<li>Select <strong>Chrome > Preferences</strong> on the menu bar.</li>")
        sb.Send("<li>Click the <strong>Under the Hood</strong> tab.</li>")
        sb.Send("<li>Click <strong>Content settings</strong> in the ""Privacy"" section.</li>")
        sb.Send("<li>Select <strong>Allow local data to be set</strong> to allow both first-party and third-party cookies. If you only want to accept first-party cookies, check the box next to ""Block all third-party cookies without exception."" </li>")
        sb.Send("</ol>")
        sb.Send("</div>")

        sb.Send("<p></p><a href=""#"" onclick=""openCookieHelp('cookieSafari');return false;"">Safari</a>")
        sb.Send("<div id=""cookieSafari"" style=""display:none"">")
        sb.Send("<p>To enable cookies in Safari: </p>")
        sb.Send("<ol>")
        sb.Send("<li>Go to the <strong>Safari</strong> drop-down menu.</li>")
        sb.Send("<li>Select <strong>Preferences</strong>.</li>")
        sb.Send("<li>Click <strong>Security</strong> in the top panel.</li>")
        sb.Send("<li>Under ""Accept Cookies"" select <strong>Only from sites you navigate to</strong>.</li>")
        sb.Send("</ol>")
        sb.Send("</div>")

        ' The back link goes one step back in the browser history rather than to a fixed page.
        sb.Send("<p align=""center"">" & component.insHref("javascript:history.back(1)", "Go Back") & "</p>")


        USR_Login_Cookies = sb.HTMLsource
        Exit Function
    End Function

End Class
