''' <summary>
''' Builds the HTML for a refer-a-friend page and returns it as a string, choosing between two paths
''' by the DoAction request value. On a "Send" post it checks the typed validation code against
''' Session("vcode") and clears that session value either way. If the code matches, each of five
''' friend address fields that contains both "@" and "." gets a ReferralAddresses row and an email
''' carrying a link back to the posted URL. Otherwise it renders the form, with client-side checks,
''' a hidden return URL and a validation image served by signup.aspx.
''' </summary>
Public Class clsRefer

       Dim control As New clsDBOpen

       Dim component As New clsFunctions
       Const GetModuleID As Long = 0

       ''' <summary>
       ''' Returns either the confirmation markup or the form markup; a failed code check never
       ''' returns here because it redirects back to refer.aspx.
       ''' </summary>
       Public Function USR_Refer_Main() As String

           Dim StringBlock As New StringBlock
           Dim modCheck As New clsVerification
           Dim code As String
           code = modCheck.generateVCode(6)

           If component.Request("DoAction", True) = "Send" Then

               ' The two empty-string checks stop a pair of blanks from counting as a match: with
               ' session "" and rndNumber "", the equality clause is False, but rndNumber = "" is
               ' True, so the post is rejected.
               If Not (CStr(System.Web.HttpContext.Current.Session("vcode")) = component.Request("rndNumber", True)) Or component.Request("rndNumber", True) = "" Or CStr(System.Web.HttpContext.Current.Session("vcode")) = "" Then
                   ' The code is cleared before redirecting, so a wrong guess cannot be followed
                   ' by a retry of the same code. The return URL is URL-encoded again so it
                   ' survives as a query parameter when the form is redrawn with the error.
                   System.Web.HttpContext.Current.Session.Item("vcode") = ""
                   component.Redirect("refer.aspx?Error=InvalidCode&URL=" & clsEncoding.UrlEncode(component.Request("URL", True)))
               Else
                   ' Clearing on success as well lets one entered code send exactly one batch;
                   ' reposting the same form then fails the check above.
                   System.Web.HttpContext.Current.Session.Item("vcode") = ""

                   If InStr(component.Request("ToEmailAddress1", True), "@", CompareMethod.Text) > 0 And InStr(component.Request("ToEmailAddress1", True), ".", CompareMethod.Text) > 0 Then
                       ' The referral row is inserted before the email is sent, with Visited
                       ' stored as '0'.
                       control.ExecuteSQL(0, "INSERT INTO ReferralAddresses (ToEmailAddress,FromEmailAddress,Visited) VALUES('" & component.FixWord(component.Request("ToEmailAddress1", True)) & "','" & component.FixWord(component.Request("FromEmailAddress", True)) & "','0')")
                       component.Send_Email(component.Request("ToEmailAddress1", True), component.Setup(991, "AdminEmailAddress"), component.Request("FromEmailAddress", True), component.Request("Subject", True), System.Web.HttpUtility.HtmlEncode(component.Request("EmailBody", True)) & "<br/><br/>" & component.insHref("http://" & System.Web.HttpContext.Current.Request.Url.Host & component.Request("URL", True), "http://" & System.Web.HttpContext.Current.Request.Url.Host & component.Request("URL", True), "", False, "", "", "", "", "", True))
                   End If
                   ' Slots 2 to 5 repeat slot 1 independently, so an address typed into two slots
                   ' is stored and mailed twice.
                   If InStr(component.Request("ToEmailAddress2", True), "@", CompareMethod.Text) > 0 And InStr(component.Request("ToEmailAddress2", True), ".", CompareMethod.Text) > 0 Then
                       control.ExecuteSQL(0, "INSERT INTO ReferralAddresses (ToEmailAddress,FromEmailAddress,Visited) VALUES('" & component.FixWord(component.Request("ToEmailAddress2", True)) & "','" & component.FixWord(component.Request("FromEmailAddress", True)) & "','0')")
                       component.Send_Email(component.Request("ToEmailAddress2", True), component.Setup(991, "AdminEmailAddress"), component.Request("FromEmailAddress", True), component.Request("Subject", True), System.Web.HttpUtility.HtmlEncode(component.Request("EmailBody", True)) & "<br/><br/>" & component.insHref("http://" & System.Web.HttpContext.Current.Request.Url.Host & component.Request("URL", True), "http://" & System.Web.HttpContext.Current.Request.Url.Host & component.Request("URL", True), "", False, "", "", "", "", "", True))
                   End If
                   If InStr(component.Request("ToEmailAddress3", True), "@", CompareMethod.Text) > 0 And InStr(component.Request("ToEmailAddress3", True), ".", CompareMethod.Text) > 0 Then
                       control.ExecuteSQL(0, "INSERT INTO ReferralAddresses (ToEmailAddress,FromEmailAddress,Visited) VALUES('" & component.FixWord(component.Request("ToEmailAddress3", True)) & "','" & component.FixWord(component.Request("FromEmailAddress", True)) & "','0')")
                       component.Send_Email(component.Request("ToEmailAddress3", True), component.Setup(991, "AdminEmailAddress"), component.Request("FromEmailAddress", True), component.Request("Subject", True), System.Web.HttpUtility.HtmlEncode(component.Request("EmailBody", True)) & "<br/><br/>" & component.insHref("http://" & System.Web.HttpContext.Current.Request.Url.Host & component.Request("URL", True), "http://" & System.Web.HttpContext.Current.Request.Url.Host & component.Request("URL", True), "", False, "", "", "", "", "", True))
                   End If
                   If InStr(component.Request("ToEmailAddress4", True), "@", CompareMethod.Text) > 0 And InStr(component.Request("ToEmailAddress4", True), ".", CompareMethod.Text) > 0 Then
                       control.ExecuteSQL(0, "INSERT INTO ReferralAddresses (ToEmailAddress,FromEmailAddress,Visited) VALUES('" & component.FixWord(component.Request("ToEmailAddress4", True)) & "','" & component.FixWord(component.Request("FromEmailAddress", True)) & "','0')")
                       component.Send_Email(component.Request("ToEmailAddress4", True), component.Setup(991, "AdminEmailAddress"), component.Request("FromEmailAddress", True), component.Request("Subject", True), System.Web.HttpUtility.HtmlEncode(component.Request("EmailBody", True)) & "<br/><br/>" & component.insHref("http://" & System.Web.HttpContext.Current.Request.Url.Host & component.Request("URL", True), "http://" & System.Web.HttpContext.Current.Request.Url.Host & component.Request("URL", True), "", False, "", "", "", "", "", True))
                   End If
                   If InStr(component.Request("ToEmailAddress5", True), "@", CompareMethod.Text) > 0 And InStr(component.Request("ToEmailAddress5", True), ".", CompareMethod.Text) > 0 Then
                       control.ExecuteSQL(0, "INSERT INTO ReferralAddresses (ToEmailAddress,FromEmailAddress,Visited) VALUES('" & component.FixWord(component.Request("ToEmailAddress5", True)) & "','" & component.FixWord(component.Request("FromEmailAddress", True)) & "','0')")
                       component.Send_Email(component.Request("ToEmailAddress5", True), component.Setup(991, "AdminEmailAddress"), component.Request("FromEmailAddress", True), component.Request("Subject", True), System.Web.HttpUtility.HtmlEncode(component.Request("EmailBody", True)) & "<br/><br/>" & component.insHref("http://" & System.Web.HttpContext.Current.Request.Url.Host & component.Request("URL", True), "http://" & System.Web.HttpContext.Current.Request.Url.Host & component.Request("URL", True), "", False, "", "", "", "", "", True))
                   End If

                   ' This message is shown whenever the code matched, even if no address passed
                   ' the "@" and "." check and nothing was sent.
                   StringBlock.Send("<p class=""successMsg"">" & component.LangText("You have successfully sent an email to your friend.", True) & "</p>")
                   ' The Go Back link uses the relative URL as posted, not the absolute form put
                   ' into the email.
                   StringBlock.Send("<p align=""center"">" & component.insHref(component.Request("URL", True), "Go Back", "", True, "", "", "", "", "", True) & "</p>")
               End If

               Return StringBlock.HTMLsource
           Else

               ' "START" on the first call and "END" on the last bracket the generated checks.
               ' Only the four fields whose labels are marked required get a check, and the button
               ' below calls the resulting Verify() function.
               StringBlock.Send(component.Verify_Form("frmRefer", "FromEmailAddress", "Your Email Address", "String", "START", "", "", "Verify", False, "1", False, True))
               StringBlock.Send(component.Verify_Form("frmRefer", "ToEmailAddress1", "Friend's Email 1", "String", "", "", "", "Verify", False, "1", False, True))
               StringBlock.Send(component.Verify_Form("frmRefer", "Subject", "Email Subject", "String", "", "", "", "Verify", False, "1", False, True))
               StringBlock.Send(component.Verify_Form("frmRefer", "EmailBody", "Email Body", "String", "END", "", "", "Verify", False, "1", False, True))

               ' InvalidCode arrives only through the redirect made when the validation code did
               ' not match.
               If component.Request("Error", True) = "InvalidCode" Then
                   StringBlock.Send("<p class=""errorMsg"">" & component.LangText("You have entered an invalid validation code.", True) & "</p>")
               End If

               ' The fieldset posts back to this page with DoAction=Send, which sends the next
               ' request down the sending path above.
               StringBlock.Send(component.startFieldset("refer.aspx?DoAction=Send", "Refer a Friend", "Refer", True))

               ' Print-view parameters are removed so the emailed link opens the normal page:
               ' "/a.aspx?view=Print" becomes "/a.aspx" and "/a.aspx?id=1&view=Print" becomes
               ' "/a.aspx?id=1".
               StringBlock.Send(component.insHidden("URL", Replace(Replace(component.Request("URL", True), "?view=Print", ""), "&view=Print", ""), ""))
               StringBlock.Send(component.makeLabel("Your Email Address", True, True, False))
               ' The sender address is prefilled from the current user's stored EmailAddress, and
               ' the user can edit it.
               StringBlock.Send(component.insTextbox("FromEmailAddress", "250", "100", component.GetUserInformation("EmailAddress", "")) & "<br/>")
               StringBlock.Send(component.makeLabel("Friend's Email 1", True, True, False))
               StringBlock.Send(component.insTextbox("ToEmailAddress1", "250", "100", "") & "<br/>")
               StringBlock.Send(component.makeLabel("Friend's Email 2", False, True, False))
               StringBlock.Send(component.insTextbox("ToEmailAddress2", "250", "100", "") & "<br/>")
               StringBlock.Send(component.makeLabel("Friend's Email 3", False, True, False))
               StringBlock.Send(component.insTextbox("ToEmailAddress3", "250", "100", "") & "<br/>")
               StringBlock.Send(component.makeLabel("Friend's Email 4", False, True, False))
               StringBlock.Send(component.insTextbox("ToEmailAddress4", "250", "100", "") & "<br/>")
               StringBlock.Send(component.makeLabel("Friend's Email 5", False, True, False))
               StringBlock.Send(component.insTextbox("ToEmailAddress5", "250", "100", "") & "<br/>")
               StringBlock.Send(component.makeLabel("Email Subject", True, True, False))
               ' The configured subject is used when it is non-blank after trimming; otherwise the
               ' translated default is used. IIf evaluates both branches, so Setup and LangText
               ' are both called every time.
               StringBlock.Send(component.insTextbox("Subject", "250", "100", IIf(Trim(component.Setup(43, "ReferEmailSubject")) <> "", component.Setup(43, "ReferEmailSubject"), component.LangText("Check this link out", True))) & "<br/>")
               StringBlock.Send(component.makeLabel("Email Body", True, True, False))
               ' The body default follows the same rule as the subject, using the ReferEmailBody
               ' setting.
               StringBlock.Send(component.insTextarea("EmailBody", "400", "50", IIf(Trim(component.Setup(43, "ReferEmailBody")) <> "", component.Setup(43, "ReferEmailBody"), component.LangText("I just found a link that I thought you would be interested in.", True)), "") & "<br/>")
               StringBlock.Send("<br/>" & component.LangText("Validation Code", True))
               ' The validation image is requested from signup.aspx, while the comparison on
               ' submit reads only Session("vcode").
               StringBlock.Send("<br/>" & component.insImage("signup.aspx?DoAction=Verification", "Verification Image", "", "", True) & "<br/>")
               StringBlock.Send(component.LangText("Please enter validation code below:", True) & "<br/>")
               ' This rndNumber field is the value compared against Session("vcode") when the form
               ' is posted.
               StringBlock.Send(component.insTextbox("rndNumber", "180", "11", ""))
               ' The button runs the Verify() script emitted above instead of submitting directly,
               ' so the required-field checks run first.
               StringBlock.Send("<div class=""fieldsetButton"">" & component.InsButton("Send Email", "javascript:Verify()") & "</div>")
               StringBlock.Send(component.endFieldset())
               Return StringBlock.HTMLsource
           End If
       End Function

   End Class
