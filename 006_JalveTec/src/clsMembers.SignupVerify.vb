' Builds the client-side JavaScript that validates the account signup form before it is sent.
' Setup values and session state are read when the method is called, and they decide which fields
' get a required-value check. After the field checks, the emitted script does one of two things.
' If any check failed, it shows the failures in an alert box. Otherwise it posts the credentials
' to an AJAX verification handler and submits the form only when the reply contains "200 Success".
Option Strict Off
Option Explicit On

Imports System.Web
Imports System.Drawing.Drawing2D
Imports System.Net.Mail
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports Facebook

Partial Public Class clsMembers

#Region "2030"
    ''' <summary>
    ''' sAction only changes the success branch: "Membership" also calls doSaveSignup() after
    ''' submitting, and any other value just submits.
    ''' </summary>
    Public Function PUB_Signup_Verify_Form(ByVal sAction As String) As String
        Dim sb As New StringBlock, sReturn As String
        ' If the session has no ReferralID, this is Nothing, and VB string comparison treats
        ' Nothing as equal to "", so the affiliate test below still sees it as empty.
        Dim referralcode As String = System.Web.HttpContext.Current.Session("ReferralID")

        ' The START call is emitted first, and every field check must follow it.
        sb.Send(component.Verify_Form("frmAccount", "", "", "", "START", "", "", "Verify", False))
        ' Username is checked only when the AutoUser setting is blank after trimming.
        If Trim(component.setup(997, "AutoUser")) = "" Then
            sb.Send(component.Verify_Form("frmAccount", "Username", "Username", "String", "", "", "", "Verify", False))
        End If
        sb.Send(component.Verify_Form("frmAccount", "Password", "Password", "String", "", "", "", "Verify", False))
        sb.Send(component.Verify_Form("frmAccount", "PasswordRe", "Re-type Password", "String", "", "", "", "Verify", False))
        sb.Send(component.Verify_Form("frmAccount", "Secret_Question", "Secret Question", "String", "", "", "", "Verify", False))
        sb.Send(component.Verify_Form("frmAccount", "Secret_Answer", "Secret Answer", "String", "", "", "", "Verify", False))
        sb.Send(component.Verify_Form("frmAccount", "FirstName", "First Name", "String", "", "", "", "Verify", False))
        sb.Send(component.Verify_Form("frmAccount", "LastName", "Last Name", "String", "", "", "", "Verify", False))
        sb.Send(component.Verify_Form("frmAccount", "EmailAddress", "Email Address", "Email", "", "", "", "Verify", False))
        ' The agreement checkbox is required only when some agreement text is configured.
        If (component.setup(0, "SignupAgreement")) <> "" Then
            sb.Send(component.Verify_Form("frmAccount", "Agree", "Agree to the Terms and Conditions", "Checkbox", "", "", "", "Verify", False))
        End If

        ' ReferralID is required only when all five conditions hold. For example, a referral
        ' already stored in the session skips it even if affiliate IDs are required. VB And does
        ' not short-circuit, so every setup lookup runs.
        If component.Request("ShowAffiliate", True) = "" And component.setup(39, "AffiliateSignup") = "Yes" And component.setup(39, "AffiliateIDReq") = "Yes" And component.setup(39, "AffiliateEnable") = "Enable" And referralcode = "" Then
            sb.Send(component.Verify_Form("frmAccount", "ReferralID", "Affiliate Options", "String", "", "", "", "Verify", False))
        End If

        ' Address parts are gated twice: ReqAddress must be "Yes", and then each part needs its
        ' own Ask setting.
        If component.setup(0, "ReqAddress") = "Yes" Then
            If component.setup(0, "AskStreetAddress") = "Yes" Then
                sb.Send(component.Verify_Form("frmAccount", "StreetAddress", "Street Address", "String", "", "", "", "Verify", False))
            End If
            If component.setup(0, "AskCity") = "Yes" Then
                sb.Send(component.Verify_Form("frmAccount", "City", "City", "String", "", "", "", "Verify", False))
            End If
            If component.setup(0, "AskState") = "Yes" Then
                sb.Send(component.Verify_Form("frmAccount", "State", "State", "String", "", "", "", "Verify", False))
            End If
            If component.setup(0, "AskZipCode") = "Yes" Then
                sb.Send(component.Verify_Form("frmAccount", "ZipCode", "Postal Code", "String", "", "", "", "Verify", False))
            End If
            If component.setup(0, "AskCountry") = "Yes" Then
                sb.Send(component.Verify_Form("frmAccount", "Country", "Country", "String", "", "", "", "Verify", False))
            End If

        End If
        ' StreetNumber uses setup groups 994 and 997 and sits outside the ReqAddress block, so it
        ' can be required even when address fields are not.
        If component.setup(994, "AskZipCode") = "Yes" And component.setup(997, "Pro6ppAPI") <> "" Then
            sb.Send(component.Verify_Form("frmAccount", "StreetNumber", "Street Number", "String", "", "", "", "Verify", False))
        End If
        ' Gender, birth date, phone and PayPal each need both their Req and Ask settings to be
        ' "Yes".
        If component.setup(0, "ReqGender") = "Yes" And component.setup(0, "AskGender") = "Yes" Then
            sb.Send(component.Verify_Form("frmAccount", "Gender", "Gender", "String", "", "", "", "Verify", False))
        End If
        If component.setup(0, "ReqBirthDate") = "Yes" And component.setup(0, "AskBirthDate") = "Yes" Then
            sb.Send(component.Verify_Form("frmAccount", "BirthMonth", "Birth Month", "String", "", "", "", "Verify", False))
            sb.Send(component.Verify_Form("frmAccount", "BirthDay", "Birth Day", "String", "", "", "", "Verify", False))
            sb.Send(component.Verify_Form("frmAccount", "BirthYear", "Birth Year", "String", "", "", "", "Verify", False))
        End If
        If component.setup(0, "ReqPhoneNumber") = "Yes" And component.setup(0, "AskPhoneNumber") = "Yes" Then
            sb.Send(component.Verify_Form("frmAccount", "PhoneNumber", "Phone Number", "String", "", "", "", "Verify", False))
        End If
        If component.setup(0, "ReqPayPal") = "Yes" And component.setup(0, "AskPayPal") = "Yes" Then
            sb.Send(component.Verify_Form("frmAccount", "PayPal", "PayPal Account", "String", "", "", "", "Verify", False))
        End If
        ' In the emitted script, a non-empty atext means at least one field check failed.
        sb.Send("if (atext != '')")
        sb.Send("{")
        sb.Send(component.Verify_Alert_Box("The Following Fields Are Required:", "atext", True, False, True, True, "400"))
        sb.Send("}")
        sb.Send("else{")
        ' The listed form fields are posted for server-side verification, and any reply without
        ' "200 Success" counts as a failure.
        sb.Send("if(doPostBack('account_ajax.aspx?DoAction=VerifyUser',document.frmAccount,'Password,PasswordRe,rndNumber,Username,EmailAddress,AffiliateOptions,ReferralID').indexOf('200 Success') == -1)")
        sb.Send("{")
        ' The same doPostBack expression is passed as the alert text, so the server's reply is
        ' what the user sees.
        sb.Send(component.Verify_Alert_Box("The Following Fields Are Required:", "doPostBack('account_ajax.aspx?DoAction=VerifyUser',document.frmAccount,'Password,PasswordRe,rndNumber,Username,EmailAddress,AffiliateOptions,ReferralID')", True, False, True, True, "400"))
        sb.Send("} else {")
        If sAction = "Membership" Then
            sb.Send("document.frmAccount.submit();")
            sb.Send("doSaveSignup();")
        Else
            sb.Send("document.frmAccount.submit();")
        End If
        ' These close the success else, the outer else, and one more block opened before the field
        ' checks, so the brace count here must match the START output.
        sb.Send("}}}")
        sb.Send("</script>")

        sReturn = sb.HTMLsource
        Return sReturn
    End Function
#End Region
End Class
