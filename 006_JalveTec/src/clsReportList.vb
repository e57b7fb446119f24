''' <summary>
''' Report Listing (reportlist.aspx, the button of a business listing and of a hot-or-not picture): the visitor's
''' address and reason, mailed to the site's admin address with the listing's address, module and id.
''' </summary>
Public Class clsReportList

    Dim component As New clsFunctions

    Public Function USR_Report_Main() As String
        Dim StringBlock As New StringBlock
        Dim message As String
        ' The mailed link is absolute: the master domain followed by the URL value from the
        ' request. Both the form and the send step rebuild it from the same URL value, which the
        ' form carries in a hidden field.
        Dim strURL As String = component.GetMasterDomain() & component.Request("URL", True)

        ' One method serves both steps. With DoAction=Send it checks the input and mails the
        ' report. Otherwise it draws the form, which posts back to reportlist.aspx?DoAction=Send.
        If component.Request("DoAction", True) = "Send" Then
            ' The address check only asks for an "@" and a "." anywhere in the text. "a@b" is
            ' refused, while "x.y@z" passes. On a refusal only the error paragraph is returned and
            ' nothing is mailed.
            If InStr(component.Request("EmailAddress", True), "@") = 0 Or InStr(component.Request("EmailAddress", True), ".") = 0 Then Return "<p class=""errorMsg"">" & component.LangText("Please enter a valid email address.", True) & "</p>"
            ' A reason made only of spaces counts as empty, because it is trimmed before the test.
            If Trim(component.Request("Reason", True)) = "" Then Return "<p class=""errorMsg"">" & component.LangText("Reason", True) & ": " & component.LangText("Required field.", True) & "</p>"

            message = component.LangText("Listing", True) & " " & component.insHref(strURL, strURL, "", False) & "<br/>"
            ' Val turns the ModuleID into a number for the part in parentheses, so "12abc" shows
            ' as 12 and a non-numeric value shows as 0.
            message = message & component.LangText("Module", True) & " " & HttpUtility.HtmlEncode(component.Get_Mod_Name(component.Request("ModuleID", True)) & " (" & Val(component.Request("ModuleID", True)) & ")") & "<br/>"
            message = message & component.LangText("ID", True) & " " & HttpUtility.HtmlEncode(component.Request("UniqueID", True)) & "<br/>"
            message = message & component.LangText("Email Address", True) & " " & HttpUtility.HtmlEncode(component.Request("EmailAddress", True)) & "<br/><br/>"
            ' The reason is HTML-encoded before line feeds become "<br/>". In this order the added
            ' tags stay markup while anything the visitor typed is escaped.
            message = message & Replace(HttpUtility.HtmlEncode(component.Request("Reason", True)), vbLf, "<br/>")
            ' The report goes to the AdminEmailAddress setting. The subject is "Report Listing: "
            ' followed by the absolute listing address.
            component.Send_Email(component.Setup(991, "AdminEmailAddress"), component.Request("EmailAddress", True), component.Request("EmailAddress", True), component.LangText("Report Listing", True) & ": " & strURL, message)

            StringBlock.Send("<p class=""successMsg"">" & component.LangText("Thank you, your report has been sent.", True) & "</p>")
            ' The Go Back link uses the raw URL value, not the absolute address built above.
            StringBlock.Send("<p align=""center"">" & component.insHref(component.Request("URL", True), "Go Back", "", True) & "</p>")
            Return StringBlock.HTMLsource
        End If

        ' The two Verify_Form calls are passed START and END for the form frmReport, and the Send
        ' button below runs javascript:Verify().
        StringBlock.Send(component.Verify_Form("frmReport", "EmailAddress", "Your Email Address", "Email", "START", "", "", "Verify", False, "1", False, True))
        StringBlock.Send(component.Verify_Form("frmReport", "Reason", "Reason", "String", "END", "", "", "Verify", False, "1", False, True))

        StringBlock.Send(component.startFieldset("reportlist.aspx?DoAction=Send", "Report Listing", "Report", True))
        ' The hidden URL, UniqueID and ModuleID fields carry the reported listing into the send
        ' step, which reads them again from the request.
        StringBlock.Send(component.insHidden("URL", component.Request("URL", True)))
        StringBlock.Send(component.insHidden("UniqueID", component.Request("UniqueID", True)))
        StringBlock.Send(component.insHidden("ModuleID", component.Request("ModuleID", True)))
        StringBlock.Send("<p>" & component.insHref(strURL, strURL, "", False) & "</p>")
        StringBlock.Send(component.makeLabel("Your Email Address", True, True, False))
        ' A signed-in member's stored e-mail address fills the box in advance.
        StringBlock.Send(component.insTextbox("EmailAddress", "250", "100", component.GetUserInformation("EmailAddress", "")) & "<br/>")
        StringBlock.Send(component.makeLabel("Reason", True, True, False))
        StringBlock.Send(component.insTextarea("Reason", "400", "100", "") & "<br/>")
        StringBlock.Send("<div class=""fieldsetButton"">" & component.InsButton("Send", "javascript:Verify()") & "</div>")
        StringBlock.Send(component.endFieldset())
        Return StringBlock.HTMLsource
    End Function

End Class
