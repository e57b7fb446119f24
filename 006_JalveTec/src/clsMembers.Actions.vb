Imports System.Web

Partial Public Class clsMembers

    ''' <summary>
    ''' Soft-deletes each member in the comma-separated UserID request value and removes that
    ''' member's rows from the related content tables. Nothing runs unless CompareKeys on the
    ''' AdminAccess security value returns True, because the Then branch is empty and all the work
    ''' is in Else. For an ID with no Members row, no table is touched.
    ''' </summary>
    Public Sub ADM_Members_Delete()
        Dim sSql As String, sValue() As String, i As Integer
        Dim rsSQL As New DataSet, fso As New FSOScript.FileSystemObject

        Dim fr_mysql, strBody, sUsername As String
        fr_mysql = "" : sUsername = "" : sValue = Nothing : strBody = ""

        ' The empty Then branch is the refusal path: without admin access the method returns with
        ' no output and no changes.
        If component.CompareKeys(component.Security("AdminAccess"), True, "") <> True Then
        Else
            ' Split on "," turns a value such as "12,15" into two IDs, which are processed in
            ' order. An empty request value still yields one empty ID, so the loop body runs once.
            sValue = Split(component.Request("UserID", True), ",")
            For i = 0 To UBound(sValue)
                ' The member row is read before any change, so the username and IP address used
                ' later come from the row as it was before deletion.
                sSql = "SELECT IPAddress,Username,ReferralID FROM Members WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                rsSQL = control.ExecuteSQL(1, sSql)
                If rsSQL.Tables(0).Rows.Count > 0 Then
                    ' sUsername is kept after the row block ends because the folder removal after
                    ' the Dispose call needs it.
                    sUsername = component.openNull(rsSQL.Tables(0).Rows(0)("Username"), False)
                    ' A ban is only logged when the form asked for it with BanIP = "Yes" and the
                    ' member has a stored IP address. An empty IPAddress column skips logging but
                    ' does not stop the deletion.
                    If component.Request("BanIP", True) = "Yes" And component.openNull(rsSQL.Tables(0).Rows(0)("IPAddress"), False) <> "" Then
                        ' The ~~ markers wrap the variable part of each line passed to LangText.
                        ' The three lines are joined with CRLF to form the activity text.
                        strBody = component.LangText("User has been banned from your web site", True) & vbCrLf
                        strBody = strBody & component.LangText("Username: ~~" & sUsername & "~~", True) & vbCrLf
                        strBody = strBody & component.LangText("IP Address: ~~" & component.openNull(rsSQL.Tables(0).Rows(0)("IPAddress"), False) & "~~", True) & vbCrLf
                        ' The ban is recorded as a "BANNEDIP" activity carrying the member's
                        ' UserID and IP address. This happens before the Activities delete below,
                        ' and that delete matches on UserID, so the order decides whether this new
                        ' record survives.
                        component.Activity_Write("BANNEDIP", strBody, 999, "", sValue(i), component.openNull(rsSQL.Tables(0).Rows(0)("IPAddress"), False))
                    End If
                    ' The Members row is only flagged Deleted='1', not removed. The dependent rows
                    ' in the statements that follow are hard-deleted.
                    sSql = "UPDATE Members SET Deleted='1' WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Activities WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Advertisements WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Articles WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM AuctionAds WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    ' Only feedback received by the member (ToUserID) is removed here. Feedback
                    ' the member gave to others is not matched.
                    sSql = "DELETE FROM AuctionFeedback WHERE ToUserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Blog WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM BusinessListings WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM ClassifiedsAds WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    ' As with auction feedback, only rows addressed to the member through ToUserID
                    ' are deleted.
                    sSql = "DELETE FROM ClassifiedsFeedback WHERE ToUserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Comments WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM CustomFieldUsers WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM ELearnExamGrades WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM ELearnExamUsers WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM ELearnHomeUsers WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM ELearnStudents WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM EventCalendar WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Favorites WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM FormAnswers WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM ForumsMessages WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    ' FriendsList is cleared in both directions: first the member's own list, then
                    ' every entry where the member was added by someone else.
                    sSql = "DELETE FROM FriendsList WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM FriendsList WHERE AddedUserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Guestbook WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM JobListCompanies WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM JobListings WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM JobListResumes WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM LibrariesFiles WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM LibraryRatings WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    ' This table is matched on its UniqueID column, not on UserID, using the same
                    ' member ID value.
                    sSql = "DELETE FROM LinksWebsites WHERE UniqueID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM LiveChat WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM LiveChatLogs WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM LiveChatUsers WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM MatchMaker WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    ' Messenger rows are removed both where the member is the recipient and, in
                    ' the next statement, where the member is the sender.
                    sSql = "DELETE FROM Messenger WHERE ToUserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Messenger WHERE FromUserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    ' Block entries are removed both where this member did the blocking (UserID)
                    ' and, in the next statement, where this member is the blocked sender
                    ' (FromUserID).
                    sSql = "DELETE FROM MessengerBlocked WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM MessengerBlocked WHERE FromUserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    ' Sent-message copies are removed for both recipient and sender so no
                    ' half-conversation is left behind.
                    sSql = "DELETE FROM MessengerSent WHERE ToUserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM MessengerSent WHERE FromUserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM NewslettersUsers WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM OnlineUsers WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM PhotoAlbums WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM RStateBrokers WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM RStateAgents WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM RStateProperty WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Stocks WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Profiles WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM ReviewsUsers WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Ratings WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Scripts WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM UPagesGuestbook WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM UPagesSites WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM UPagesPages WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                    sSql = "DELETE FROM Uploads WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                    control.ExecuteSQL(0, sSql)
                End If
                ' rsSQL is disposed on every pass because the next ID's SELECT replaces it with a
                ' new DataSet from ExecuteSQL.
                rsSQL.Dispose()
                ' The members directory path is joined directly to the username. The folder is
                ' only deleted when a username was found and FolderExists reports the folder is
                ' present.
                If sUsername <> "" AndAlso fso.FolderExists(component.GetDirValue("MembersDir", False) & sUsername) = True Then fso.DeleteFolder(component.GetDirValue("MembersDir", False) & sUsername)
            Next
            fso = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sets Active='1' for each ID in the comma-separated UserID request value. When the
    ''' SignupAdminApp setting is "Yes", it first emails the member that the account was approved,
    ''' with the admin address as both sender and reply address.
    ''' </summary>
    Public Sub ADM_Members_Mark_Active()
        Dim rsSQL As New DataSet, sSql As String, adminMail, strBody As String
        Dim sValue() As String, i As Integer
        sSql = "" : sValue = Nothing : strBody = ""

        ' The admin address is read once, before the loop, and reused for every email sent in it.
        adminMail = component.Setup(991, "AdminEmailAddress")
        sValue = Split(component.Request("UserID", True), ",")
        For i = 0 To UBound(sValue)
            ' The setting is checked on each pass. If it is not "Yes", members are activated
            ' silently.
            If component.Setup(997, "SignupAdminApp") = "Yes" Then 'Admin approval needed... Email User
                ' Username and EmailAddress are fetched only to build the approval email. A
                ' missing row means no email, but the UPDATE below still runs.
                sSql = "SELECT Username,EmailAddress FROM Members WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                rsSQL = control.ExecuteSQL(1, sSql)
                If rsSQL.Tables(0).Rows.Count > 0 Then
                    strBody = component.LangText("Thank you for registering with us!", True) & "<br/><br/>"
                    strBody = strBody & component.LangText("Username", True) & ": " & component.openNull(rsSQL.Tables(0).Rows(0)("Username"), False) & "<br/>"
                    ' The password is never included in the email. The message only refers the
                    ' member to the password they chose.
                    strBody = strBody & component.LangText("Password", True) & ": " & component.LangText("The password you chose when registering", True)
                    strBody = strBody & "<br/><br/>" & component.LangText("If you have any questions regarding this email or your account, please feel free to email us by responding to this message.", True)
                    component.Send_Email(component.openNull(rsSQL.Tables(0).Rows(0)("EmailAddress"), False), adminMail, adminMail, component.LangText("Your account has been approved", True), strBody, "")
                End If
                rsSQL.Dispose()
            End If

            ' Activation runs for every ID whether or not an email was sent, so the email and the
            ' flag can disagree only when the SELECT returned no row.
            sSql = "UPDATE Members SET Active='1' WHERE UserID='" & component.FixWord(sValue(i)) & "'"
            control.ExecuteSQL(0, sSql)
        Next
    End Sub

    ''' <summary>
    ''' Sets Active='0' for each ID in the comma-separated UserID request value, except any whose
    ''' numeric value is 1.
    ''' </summary>
    Public Sub ADM_Members_Mark_Not_Active()
        Dim sSql As String, sValue() As String, i As Integer
        sSql = "" : sValue = Nothing

        sValue = Split(component.Request("UserID", True), ",")
        For i = 0 To UBound(sValue)
            ' Val reads the leading number, so "1" and "01" are both skipped, while "12" or a
            ' non-numeric "abc" (Val 0) are deactivated.
            If Val(sValue(i)) <> 1 Then
                sSql = "UPDATE Members SET Active='0' WHERE UserID='" & component.FixWord(sValue(i)) & "'"
                control.ExecuteSQL(0, sSql)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the HTML for the admin "email one member" screen. It runs in one of two modes chosen
    ''' by DoAction. SendEmail sends the posted subject and body and returns only a success message.
    ''' Otherwise it builds the compose form, optionally prefilled from a chosen template.
    ''' </summary>
    Public Function ADM_Members_Email_User() As String
        Dim S As New StringBlock, rsSQL As New DataSet, strSubject, strBody As String, rsRow As DataRow
        Dim xReplace As New clsReplace
        strSubject = "" : strBody = ""

        ' In send mode the form is not rebuilt. The function exits right after producing the
        ' success message.
        If component.Request("DoAction", True) = "SendEmail" Then
            rsSQL = control.ExecuteSQL(1, "SELECT EmailAddress FROM Members WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'")
            ' When no Members row matches, no email is sent, yet the success message below is
            ' still returned.
            If rsSQL.Tables(0).Rows.Count > 0 Then component.Send_Email(component.openNull(rsSQL.Tables(0).Rows(0)("EmailAddress"), False), component.Setup(992, "AdminEmailAddress"), component.Setup(992, "AdminEmailAddress"), component.Request("Subject", True), component.Request("EmailBody", True), "")
            rsSQL.Dispose()
            S.Send("<p class=""successMsg"">" & component.LangText("Email has been sent successfully", True) & "</p>")
            ADM_Members_Email_User = S.HTMLsource : Exit Function
        End If

        ' The script posts the form back to the same admin page with DoAction=ChangeTemplate
        ' whenever a non-empty template is chosen. That request re-enters this function and fills
        ' the subject and body from the template.
        S.Send("<script type=""text/javascript"" language=""JavaScript"">")
        S.Send("function changeTemplate()")
        S.Send("{")
        S.Send("if(document.frmContact.EmailTemplate.value != ''){")
        ' The page name depends on intPortalID: 0 targets admmembers.aspx, any other value targets
        ' admportals.aspx. The raw UserID is URL-encoded so it survives inside the query string.
        S.Send("document.frmContact.action='/cwadmin/" & IIf(component.intPortalID = 0, "admmembers", "admportals") & ".aspx?DoAction=ChangeTemplate&UserID=" & clsEncoding.UrlEncode(HttpContext.Current.Request("UserID")) & "&PortalID=" & component.intPortalID & "';")
        S.Send("document.frmContact.submit();")
        S.Send("}}")
        S.Send("</script>")

        ' The two Verify_Form calls are a START/END pair that together produce the Verify() check
        ' used by the Send Email button. Subject is a plain string field and EmailBody is a
        ' WYSIWYG field.
        S.Send(component.Verify_Form("frmContact", "Subject", "Email Subject", "String", "START", "", "", "Verify", False, "1", False, True))
        S.Send(component.Verify_Form("frmContact", "EmailBody", "Email Body", "WYSIWYG", "END", "", "", "Verify", False, "1", False, True))

        ' Template prefill only happens on a ChangeTemplate postback with a template chosen. On a
        ' first visit, strSubject and strBody stay empty.
        If component.Request("EmailTemplate", True) <> "" And component.Request("DoAction", True) = "ChangeTemplate" Then
            rsSQL = control.ExecuteSQL(1, "SELECT EmailSubject,EmailBody FROM EmailTemplates WHERE TemplateID='" & component.FixWord(component.Request("EmailTemplate", True)) & "'")
            ' The template subject is used as stored. The body is passed through Replace_Fields
            ' with this member's UserID before it is shown in the editor.
            If rsSQL.Tables(0).Rows.Count > 0 Then strSubject = component.openNull(rsSQL.Tables(0).Rows(0)("EmailSubject"), False) : strBody = xReplace.Replace_Fields(component.openNull(rsSQL.Tables(0).Rows(0)("EmailBody"), False), component.Request("UserID", True), "", False)
            rsSQL.Dispose()
        End If

        S.Send(component.startFieldset("" & IIf(component.intPortalID = 0, "admmembers", "admportals") & ".aspx?DoAction=SendEmail", "Email User", "Contact", True, False, "", True, ""))

        S.Send(component.insHidden("UserID", component.Request("UserID", True), ""))
        S.Send(component.insHidden("PortalID", component.intPortalID, ""))

        ' The template drop-down is only rendered when at least one template exists. Otherwise the
        ' form has just subject and body.
        rsSQL = control.ExecuteSQL(1, "SELECT TemplateID,TemplateName FROM EmailTemplates ORDER BY TemplateName")
        If rsSQL.Tables(0).Rows.Count > 0 Then
            S.Send(component.makeLabel("Select a Template", False, True, False, False, "", "", ""))
            S.Send("<select name=""EmailTemplate"" style=""width:200px"" onchange=""changeTemplate()"">")
            S.Send("<option value="""">" & component.LangText("--- Select a Template ---", True) & "</option>")
            For Each rsRow In rsSQL.Tables(0).Rows
                ' The option whose TemplateID equals the posted EmailTemplate is marked selected,
                ' so the choice stays visible after the ChangeTemplate postback.
                S.Send("<option value=""" & component.openNull(rsRow("TemplateID"), False) & """" & IIf(component.Request("EmailTemplate", True) = component.openNull(rsRow("TemplateID"), False), " selected=""selected""", "") & ">" & component.openNull(rsRow("TemplateName"), False) & "</option>")
            Next
            S.Send("</select><br/>")
        End If
        rsSQL.Dispose()

        S.Send(component.makeLabel("Email Subject", True, True, False, False, "", "", ""))
        S.Send(component.insTextbox("Subject", "250", "100", strSubject, "Textbox", "", "", "", "", "") & "<br/>")

        S.Send(component.insWYSIWYG("EmailBody", "540", "300", "Contact", strBody, True, "", "1", False, False, False))

        S.Send("<div class=""fieldsetButton"">" & component.InsButton("Send Email", "javascript:Verify()", "", "", "", "", "") & "</div>")

        S.Send(component.endFieldset())

        ADM_Members_Email_User = S.HTMLsource
    End Function

    ''' <summary>
    ''' Returns the HTML for a member's admin notes screen. On a SaveNote post it first prepends the
    ''' new note to the stored notes, then shows an entry form plus the full notes history.
    ''' </summary>
    Public Function ADM_Members_Notes() As String
        Dim S As New StringBlock, rsSQL As New DataSet, currentNotes As String = ""
        ' The existing notes are read before saving because the new value is built as the new note
        ' followed by the old text.
        rsSQL = control.ExecuteSQL(1, "SELECT UserNotes FROM Members WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'")
        If rsSQL.Tables(0).Rows.Count > 0 Then currentNotes = component.openNull(rsSQL.Tables(0).Rows(0)("UserNotes"), False)
        rsSQL.Dispose()

        If component.Request("DoAction", True) = "SaveNote" Then
            ' The value is built with a header giving the admin username and current date, then
            ' the posted text, then a blank line, then the previous notes. For example, old notes
            ' "A" and new text "B" become header, "B", blank line, "A", so the newest note is at
            ' the top. The "UserNotes|$$|" prefix pairs the column name with its value for
            ' UpdateRecord.
            component.UpdateRecord("", "Members", "UserID", component.Request("UserID", True), "UserNotes|$$|*** " & component.LangText("Added by username:", True) & " " & component.Session_User_Name() & " ***" & vbCrLf & "*** " & component.LangText("Date added:", True) & " " & component.Format_Date(Now(), 6, 0) & " ***" & vbCrLf & component.Request("UserNotes", True) & vbCrLf & vbCrLf & currentNotes, "")
        End If

        ' The notes are read a second time so that the history shown below includes a note saved
        ' in this same request.
        rsSQL = control.ExecuteSQL(1, "SELECT UserNotes FROM Members WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "'")
        If rsSQL.Tables(0).Rows.Count > 0 Then currentNotes = component.openNull(rsSQL.Tables(0).Rows(0)("UserNotes"), False)
        rsSQL.Dispose()

        S.Send(component.Verify_Form("frmNotes", "UserNotes", "Notes", "String", "START", "", "", "Verify", False, "1", False, True))
        S.Send(component.Verify_Form("frmNotes", "", "", "", "END", "", "", "Verify", False, "1", False, True))

        S.Send(component.startFieldset("" & IIf(component.intPortalID = 0, "admmembers", "admportals") & ".aspx?DoAction=SaveNote", "Add Note", "Notes", True, False, "", True, ""))
        S.Send(component.insHidden("UserID", component.Request("UserID", True), ""))
        S.Send(component.insHidden("PortalID", component.intPortalID, ""))

        S.Send(component.makeLabel("Notes", True, True, False, False, "", "", ""))
        ' The entry box is always rendered empty, so each save adds a fresh note instead of
        ' editing earlier text.
        S.Send(component.insTextarea("UserNotes", "250", "100", "", "") & "<br/>")

        S.Send("<div class=""fieldsetButton"">" & component.InsButton("Save", "javascript:Verify()", "", "", "", "", "") & "</div>")

        S.Send(component.endFieldset())

        ' The full history is rendered after endFieldset, separate from the entry box above it.
        S.Send(component.insTextarea("UserNotes", "98%", "250", currentNotes, ""))

        ADM_Members_Notes = S.HTMLsource
    End Function

    ''' <summary>
    ''' Returns the HTML for the affiliate tree, along with the script it needs, for the member
    ''' given by UserID.
    ''' </summary>
    Public Function ADM_Members_Affiliate() As String
        Dim S As New StringBlock, xAccount As New clsAccount
        Dim xAffiliate As New clsAffiliate

        ' The affiliate script block, pointed at /account_ajax.aspx, is emitted before the tree
        ' markup.
        S.Send(xAffiliate.PUB_Affiliate_Javascript("/account_ajax.aspx"))

        S.Send(xAccount.USR_Affiliate_Tree())
        ' After a delay of 1000 ms, expandATree is called with "1" and the member's AffiliateID
        ' from GetUserInformation. The delay lets the tree markup load before expansion.
        S.Send("<script type=""text/javascript"" language=""JavaScript"">setTimeout('expandATree(\'1\',\'" & component.GetUserInformation("AffiliateID", component.Request("UserID", True)) & "\')',1000)</script>")

        ADM_Members_Affiliate = S.HTMLsource
    End Function

    ''' <summary>
    ''' Each ID in the comma-separated UserID request value is passed one at a time to the clsPCR
    ''' export, with one call per ID.
    ''' </summary>
    Public Sub ADM_Members_Export_PCR()
        Dim xPCR As New clsPCR, sValue() As String, i As Integer
        sValue = Nothing : sValue = Split(component.Request("UserID", True), ",")
        For i = 0 To UBound(sValue)
            xPCR.PUB_PCR_Export(sValue(i))
        Next
    End Sub

    ''' <summary>
    ''' Each ID in the comma-separated UserID request value is passed one at a time to the SugarCRM
    ''' export, with one call per ID.
    ''' </summary>
    Public Sub ADM_Members_Export_SugarCRM()
        Dim xSugar As New clsSugarCRM, sValue() As String, i As Integer
        sValue = Nothing : sValue = Split(component.Request("UserID", True), ",")
        For i = 0 To UBound(sValue)
            xSugar.PUB_CRM_Export(sValue(i))
        Next
    End Sub

    ''' <summary>
    ''' Each ID in the comma-separated UserID request value is added as a vTiger contact, with one
    ''' call per ID.
    ''' </summary>
    Public Sub ADM_Members_Export_vTiger()
        Dim xvTiger As New clsVTiger, sValue() As String, i As Integer
        sValue = Nothing : sValue = Split(component.Request("UserID", True), ",")
        For i = 0 To UBound(sValue)
            xvTiger.PUB_CRM_Contact_Add(sValue(i))
        Next
    End Sub

End Class
