''' <summary>
''' The contact page (module 4, contactus.aspx): a form asking what the module's settings name, sent to
''' the contact address (the admin's when none is set); the visitor gets the settings' reply.
''' </summary>
Public Class clsContactUs

    ''' <summary>
    ''' Every setting lookup, form helper, request read and email in this class goes through this
    ''' one helper instance.
    ''' </summary>
    Dim component As New clsFunctions
    Private Const GetModuleID As Long = 4

    Public Function USR_Contact_Main() As String
        Dim sOut As New StringBlock

        ' Only the exact value "Enable" shows the form. Any other value, including an empty
        ' setting, returns error 200 instead.
        If component.Setup(GetModuleID, "ContactEnable") <> "Enable" Then Return component.Error_Show(200)

        ' As on the assignment form, the START call opens the Verify() script and the END call
        ' closes it, so these three calls stay in order. Only name, email and comments are
        ' checked, and the Send button runs javascript:Verify().
        sOut.Send(component.Verify_Form("frmContact", "FullName", "Full Name", "String", "START", "", "", "Verify", False, "1", False, True))
        sOut.Send(component.Verify_Form("frmContact", "EmailAddress", "Email Address", "Email", "", "", "", "Verify", False, "1", False, True))
        sOut.Send(component.Verify_Form("frmContact", "Comments", "Comments", "String", "END", "", "", "Verify", False, "1", False, True))

        ' The form posts back with DoAction=Send, and every field name used below must match a
        ' Request name that USR_Contact_Send reads.
        sOut.Send(component.startFieldset("contactus.aspx?DoAction=Send", "Contact Us", "Contact", True))
        sOut.Send(component.makeLabel("Full Name", True, True, False))
        ' The field is prefilled with the signed-in user's name. Trim removes the joining space
        ' when both parts are empty, so " " becomes "".
        sOut.Send(component.insTextbox("FullName", "250", "100", Trim(component.GetUserInformation("FirstName", "") & " " & component.GetUserInformation("LastName", ""))) & "<br/>")
        sOut.Send(component.makeLabel("Email Address", True, True, False))
        sOut.Send(component.insTextbox("EmailAddress", "250", "100", component.GetUserInformation("EmailAddress", "")) & "<br/>")
        ' Each optional field appears only when its setting is exactly "Yes". The sent message
        ' still includes a line for every optional field, left empty when the field was hidden.
        If component.Setup(GetModuleID, "ContactStreetAddress") = "Yes" Then
            sOut.Send(component.makeLabel("Street Address", False, True, False))
            sOut.Send(component.insTextbox("StreetAddress", "250", "100", "") & "<br/>")
        End If
        If component.Setup(GetModuleID, "ContactAddress") = "Yes" Then
            sOut.Send(component.makeLabel("City, State, Zip", False, True, False))
            sOut.Send(component.insTextbox("City", "110", "100", "") & " " & component.insTextbox("State", "30", "2", "") & " " & component.insTextbox("ZipCode", "100", "10", "") & "<br/>")
        End If
        If component.Setup(GetModuleID, "ContactPhoneNumber") = "Yes" Then
            sOut.Send(component.makeLabel("Phone Number", False, True, False))
            sOut.Send(component.insTextbox("PhoneNumber", "250", "100", "") & "<br/>")
        End If
        If component.Setup(GetModuleID, "ContactFaxNumber") = "Yes" Then
            sOut.Send(component.makeLabel("Fax Number", False, True, False))
            sOut.Send(component.insTextbox("FaxNumber", "250", "100", "") & "<br/>")
        End If
        sOut.Send(component.makeLabel("Comments", True, True, False))
        sOut.Send(component.insTextarea("Comments", "400", "100", "") & "<br/>")
        sOut.Send("<div class=""fieldsetButton"">" & component.InsButton("Send", "javascript:Verify()") & "</div>")
        sOut.Send(component.endFieldset())

        Return sOut.HTMLsource
    End Function

    'Send the form to the contact address and the reply to the visitor
    Public Function USR_Contact_Send() As String
        Dim message As String
        Dim emailaddress As String = component.Setup(GetModuleID, "ContactEmail")

        ' The enable check is repeated here because a post can reach this function without the
        ' form ever being shown.
        If component.Setup(GetModuleID, "ContactEnable") <> "Enable" Then Return component.Error_Show(200)
        ' The only test is that an "@" is present, so "a@" passes and "abc" fails. On failure,
        ' nothing is sent.
        If InStr(component.Request("EmailAddress", True), "@") = 0 Then Return "<p class=""errorMsg"">" & component.LangText("Please enter a valid email address.", True) & "</p>"
        If Trim(emailaddress) = "" Then emailaddress = component.Setup(991, "AdminEmailAddress")

        ' Each submitted value is HTML-encoded before it is placed in the HTML body. The label
        ' text is not encoded.
        message = component.LangText("Full Name", True) & " " & HttpUtility.HtmlEncode(component.Request("FullName", True)) & "<br/>"
        message = message & component.LangText("Email Address", True) & " " & HttpUtility.HtmlEncode(component.Request("EmailAddress", True)) & "<br/>"
        message = message & component.LangText("Street Address", True) & " " & HttpUtility.HtmlEncode(component.Request("StreetAddress", True)) & "<br/>"
        message = message & component.LangText("City, State/Province, Zip", True) & " " & HttpUtility.HtmlEncode(component.Request("City", True) & ", " & component.Request("State", True) & " " & component.Request("ZipCode", True)) & "<br/>"
        message = message & component.LangText("Phone Number", True) & " " & HttpUtility.HtmlEncode(component.Request("PhoneNumber", True)) & "<br/>"
        message = message & component.LangText("Fax Number", True) & " " & HttpUtility.HtmlEncode(component.Request("FaxNumber", True)) & "<br/><br/>"
        ' Line feeds become <br/> after encoding, so these tags stay markup while any tags the
        ' visitor typed are shown as text.
        message = message & Replace(HttpUtility.HtmlEncode(component.Request("Comments", True)), vbLf, "<br/>")

        component.Send_Email(emailaddress, component.Request("EmailAddress", True), component.Request("EmailAddress", True), component.LangText("Contact Us", True) & ": " & component.Request("FullName", True), message, "")
        ' The first two address arguments are swapped from the call above. In the reply body, each
        ' carriage return becomes <br/>, so a CR LF pair leaves its LF after the tag.
        component.Send_Email(component.Request("EmailAddress", True), emailaddress, emailaddress, component.Setup(GetModuleID, "ContactEmailSubject"), Replace(component.Setup(GetModuleID, "ContactEmailBody"), vbCr, "<br/>"), "")

        Return "<p class=""successMsg"">" & component.LangText("Thank you, your message has been sent.", True) & "</p>"
    End Function

End Class
