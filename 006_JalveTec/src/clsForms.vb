Imports System.IO
Imports System.Web
Imports JalveTec.FSOScript
Public Class clsForms
    ''' <summary>
    ''' Database helper for the whole class; every query goes through its ExecuteSQL. A first
    ''' argument of 1 is used for reads whose DataSet is inspected, and 0 for INSERT, UPDATE and
    ''' DELETE statements whose result is ignored.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper instance that supplies request values, portal and session data, HTML builders,
    ''' language text and redirects; every method here builds its markup through it.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Module number handed to every helper call that takes a module argument (tables, filters, the
    ''' activity log, the upload form's ModuleID field), so all of them see the same module.
    ''' </summary>
    Const GetModuleID As Long = 13

    ''' <summary>
    ''' Public list of forms, rendered as a three-column table whose Title cells link to forms.aspx
    ''' with DoAction=Display and the row's FormID, the request USR_Forms_Display answers. With no
    ''' matching rows it returns only the "No forms" message instead of a table.
    ''' </summary>
    Public Function USR_Forms_Main() As String
        Dim displayString As New StringBlock
        Dim count As Integer = 0

        Dim sqlCommand As String
        Dim formData As New DataSet()

        ' Filters on the Available flag that ADM_Forms_Availibility sets and on the current
        ' portal, newest DatePosted first.
        sqlCommand = "SELECT * FROM Forms WHERE Available='1' AND PortalID='" & component.intPortalID & "' ORDER BY DatePosted DESC"
        formData = control.ExecuteSQL(1, sqlCommand)
        If formData.Tables(0).Rows.Count = 0 Then
            displayString.Send("<p class=""errorMsg"">" & component.LangText("No forms have been created.") & "</p>")
        Else
            displayString.Send(component.startTable(GetModuleID))
            displayString.Send(component.startRow)
            displayString.Send(component.drawColumn(1, 0, "Date Posted", True))
            displayString.Send(component.drawColumn(2, 0, "Title", True))
            displayString.Send(component.drawColumn(3, 0, "Description", True))
            displayString.Send(component.endRow)

            For Each formRow As DataRow In formData.Tables(0).Rows
                ' count starts at 0 and is raised before each row, so data rows are drawn with
                ' indices 1, 2, 3 while the header row uses 0.
                count = count + 1
                displayString.Send(component.startRow)
                displayString.Send(component.drawColumn(1, count, component.openNull(formRow.Item("DatePosted"), False)))
                displayString.Send(component.drawColumn(2, count, component.insHref("forms.aspx?DoAction=Display&FormID=" & component.openNull(formRow.Item("FormID"), False), component.openNull(formRow.Item("Title"), False), "", False)))
                displayString.Send(component.drawColumn(3, count, component.openNull(formRow.Item("Description"), False)))
                displayString.Send(component.endRow)

            Next

            displayString.Send(component.endTable)
        End If

        formData.Dispose()

        Return displayString.HTMLsource

    End Function
    ''' <summary>
    ''' Both shows a form and saves its submission, switched on DoAction. On Save it checks the
    ''' one-time validation code, writes one FormAnswers row per question, mails the answers with an
    ''' optional uploaded attachment (deleted afterwards) and redirects. Otherwise it builds the
    ''' client-side Verify() script and one input per question, grouped under section headings,
    ''' ending with the validation-code box. Returns the HTML, or an empty string right after a
    ''' completion-URL redirect.
    ''' </summary>
    Public Function USR_Forms_Display() As String
        Dim displayString As New StringBlock
        Dim commandString As String = ""
        Dim authSubject As String = ""
        Dim authBody As String = ""
        Dim vNewSectionID As String = ""
        Dim filePath As String = ""
        Dim objFSO As New FSOScript.FileSystemObject()
        Dim successMsg As String = ""

        Dim vCode As String
        Dim validationCode As New clsVerification
        vCode = validationCode.generateVCode(6)

        ' A fresh code is generated on every call, but it is stored in the session only when the
        ' page is shown, not when it is being saved. This keeps the code issued with the displayed
        ' form in the session until the posted rndNumber is compared against it below. Overwriting
        ' it on Save would make that comparison fail every time.
        If component.Request("DoAction", True) <> "Save" Then
            HttpContext.Current.Session("vcode") = vCode
        End If

        Dim formData As New DataSet()
        Dim sectionData As New DataSet()

        If component.Request("DoAction", True) = "Save" Then

            ' All three tests must hold: the session code equals the posted rndNumber and neither
            ' is empty. An expired session (Nothing compares equal to "") or a blank field
            ' therefore fails. So does a second post of the same page, because the session code is
            ' cleared right after a match; any mismatch goes to the error page.
            If CStr(HttpContext.Current.Session("vcode")) = component.Request("rndNumber", True) And HttpContext.Current.Session("vcode") <> "" And component.Request("rndNumber", True) <> "" Then
                ' Clearing the code before any work makes it single-use, so a resubmission of the
                ' same page cannot write a second set of answers.
                HttpContext.Current.Session("vcode") = ""
                ' An unknown FormID yields no rows; that case skips storing and mailing and goes
                ' straight to the Submitted redirect below.
                formData = control.ExecuteSQL(1, "SELECT * FROM Forms WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "'")
                If formData.Tables(0).Rows.Count > 0 Then
                    successMsg = component.LangText("Form Submission Successfully Saved") & vbCrLf
                    ' Logs the submission with the success text and the form title; this runs
                    ' before any answer is stored.
                    component.Activity_Write("SUBMITFORM", successMsg & component.LangText("Form Name:") & " " & component.openNull(formData.Tables(0).Rows(0).Item("Title"), False) & vbCrLf, GetModuleID, "", "", "")
                    authSubject = component.LangText("New Submission ~~" & component.openNull(formData.Tables(0).Rows(0).Item("Title"), False) & "~~ Form", True)
                    authBody = component.LangText("A new submission has been made to the ~~" & component.openNull(formData.Tables(0).Rows(0).Item("Title"), False) & "~~ Form.") & "<br/><br/>"
                    ' Questions are read in Weight order, so answers are stored and listed in the
                    ' email in that order, which can differ from the SectionID-then-Weight order
                    ' used to draw the page.
                    sectionData = control.ExecuteSQL(1, "SELECT * FROM FormQuestions WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "' ORDER BY Weight, FormID")
                    For Each formRow As DataRow In sectionData.Tables(0).Rows
                        ' Each question's posted value is read from the field named "Q" plus its
                        ' QuestionID, the same name the display branch gives that question's
                        ' input. Every row gets its own id from GetIdentity() but shares the
                        ' submit date, FormID and current user ID.
                        control.ExecuteSQL(0, "INSERT INTO FormAnswers (AnswerID, SubmitDate, FormID, QuestionID, UserID, Answer) VALUES('" & GetIdentity() & "','" & component.Format_Date(Now, 6, 0) & "', '" & component.FixWord(component.Request("FormID", True)) & "', '" & component.openNull(formRow.Item("QuestionID"), True) & "', '" & component.Session_User_ID & "', '" & component.FixWord(component.Request("Q" & component.openNull(formRow.Item("QuestionID"), False), True)) & "')")
                        ' The email body receives the posted values as they arrived, one bold
                        ' question label per line, while the stored copy went through FixWord.
                        authBody = authBody & "<b>" & component.openNull(formRow.Item("Question"), False) & ":</b> " & component.Request("Q" & component.openNull(formRow.Item("QuestionID"), False), True) & "<br/>"
                    Next
                    sectionData.Dispose()
                    'send
                    If IsPlainFileName(component.Request("FileName", True)) Then
                        ' The upload's file name is joined to the AttachmentDir folder only when
                        ' IsPlainFileName accepts it. Names with path separators, or made up only
                        ' of dots, never reach the path; in that case filePath stays empty and
                        ' nothing is attached or deleted.
                        filePath = component.GetDirValue("AttachmentDir", False) & component.Request("FileName", True)
                    End If
                    ' Mails the form's stored Email address, passing the submitter's EmailAddress
                    ' field twice, plus the subject, body and optional attachment path.
                    component.Send_Email(component.openNull(formData.Tables(0).Rows(0).Item("Email"), False), component.Request("EmailAddress", True), component.Request("EmailAddress", True), authSubject, authBody, filePath)
                    ' The attachment is removed after mailing so uploaded files do not pile up in
                    ' the attachment folder; the existence check avoids a failure when the upload
                    ' never arrived.
                    If filePath <> "" Then
                        If FSOScript.FileSystemObject.FileExists(filePath) Then FSOScript.FileSystemObject.DeleteFile(filePath)
                        objFSO = Nothing
                    End If

                    ' A form with a CompletionURL sends the user there and returns an empty string
                    ' at once, skipping the Submitted redirect and all rendering below.
                    If component.openNull(formData.Tables(0).Rows(0).Item("CompletionURL"), False) <> "" Then
                        component.Redirect(component.Get_URL(component.openNull(formData.Tables(0).Rows(0).Item("CompletionURL"), False)))
                        Return commandString
                    End If

                End If
                formData.Dispose()
                ' Reached both after storing a submission without a CompletionURL and when the
                ' FormID matched no form.
                component.Redirect("forms.aspx?DoAction=Submitted")
            Else
                component.Redirect("error.aspx?ErrorID=19519195")
            End If

        End If

        ' Questions are ordered by SectionID, then Weight, so all questions of one section are
        ' adjacent; the heading logic in the loop below relies on that.
        sectionData = control.ExecuteSQL(1, "SELECT * FROM FormQuestions WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "' ORDER BY SectionID,Weight")
        If sectionData.Tables(0).Rows.Count = 0 Then
            ' A form with no questions shows only the error text, even when the form record itself
            ' exists.
            displayString.Send(component.Error_Show(102))
        Else

            ' Unless the request carries Posted=Y, Points_Check_Redirect runs for this module with
            ' the PostSubmitForm key before any form markup is built.
            If component.Request("Posted", True) <> "Y" Then

                'Click Point
                component.Points_Check_Redirect(GetModuleID, "PostSubmitForm")

            End If

            formData = control.ExecuteSQL(1, "SELECT * FROM Forms WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "'")
            If formData.Tables(0).Rows.Count > 0 Then
                Dim requestData As New DataSet
                ' Builds the Verify() script in a fixed order: START opens it with an email check
                ' on EmailAddress, one check is added per mandatory question, the validation-code
                ' test is inserted, and the END call closes it.
                displayString.Send(component.Verify_Form("frmForms", "EmailAddress", "Your Email Address", "Email", "START"))

                ' YN, TF and CB questions are left out of the mandatory checks: the two dropdowns
                ' always post one of their values, and checkboxes can be left unticked.
                requestData = control.ExecuteSQL(1, "SELECT TypeID,QuestionID,Question FROM FormQuestions WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "' AND TypeID <> 'YN' AND TypeID <> 'TF' AND TypeID <> 'CB' AND Mandatory='1'")
                For Each reqRow As DataRow In requestData.Tables(0).Rows
                    If component.openNull(reqRow.Item("TypeID"), False) = "HE" Then
                        displayString.Send(component.Verify_Form("frmForms", "Q" & component.openNull(reqRow.Item("QuestionID"), False), component.openNull(reqRow.Item("Question"), False), "WYSIWYG", "", "", "", "Verify", False, "1", False, False))
                    Else
                        ' File-upload questions are checked on the FileName field, because every
                        ' FU input is rendered with that name rather than "Q" plus the QuestionID.
                        ' All other types are checked as strings on their "Q" field.
                        displayString.Send(component.Verify_Form("frmForms", IIf(component.openNull(reqRow.Item("TypeID"), False) = "FU", "FileName", "Q" & component.openNull(reqRow.Item("QuestionID"), False)), component.openNull(reqRow.Item("Question"), False), "String", "", "", "", "Verify", False, "1", False, False))

                    End If
                Next
                requestData.Dispose()
                ' Raw JavaScript placed between START and END, so it runs inside the generated
                ' check and adds to its atext message when the rndNumber box is empty.
                displayString.Send("if(document.frmForms.rndNumber.value != ''){}else")
                displayString.Send("{atext = atext + '" & component.LangText("Validation Code is incorrect") & "\n';}")

                displayString.Send(component.Verify_Form("frmForms", , , , "END"))

                displayString.Send(component.openNull(formData.Tables(0).Rows(0).Item("Description"), False))

                ' Any FU question switches the whole form to post to upload.aspx instead of
                ' forms.aspx. Hidden fields name the AttachmentDir folder key, the page forms.aspx
                ' and the module. The Save branch above later reads the attachment from the same
                ' AttachmentDir key.
                requestData = control.ExecuteSQL(1, "SELECT TypeID FROM FormQuestions WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "' AND TypeID='FU' ORDER BY SectionID,Weight")
                If requestData.Tables(0).Rows.Count > 0 Then
                    displayString.Send(component.startFieldset("upload.aspx?DoAction=Save", component.openNull(formData.Tables(0).Rows(0).Item("Title"), False), "Forms", False, True))
                    displayString.Send(component.insHidden("UploadDirectory", "AttachmentDir"))
                    displayString.Send(component.insHidden("PageName", "forms.aspx"))
                    displayString.Send(component.insHidden("ModuleID", GetModuleID))
                Else
                    displayString.Send(component.startFieldset("forms.aspx?DoAction=Save", component.openNull(formData.Tables(0).Rows(0).Item("Title"), False), "Forms", False, , , 1))
                End If
                requestData.Dispose()

                ' FormID travels as a hidden field so the Save branch can look up the form and its
                ' questions again.
                displayString.Send(component.insHidden("FormID", component.Request("FormID", True)))
                displayString.Send(component.makeLabel("Your Email Address", 1, 1, 1, 1))
                ' The email box is prefilled from the signed-in user's stored address; it is also
                ' the field the START check validates.
                displayString.Send("&nbsp;&nbsp;&nbsp;" & component.insTextbox("EmailAddress", "250", 100, component.GetUserInformation("EmailAddress"), "Textbox") & "<br/>")

                For Each dsRow As DataRow In sectionData.Tables(0).Rows
                    ' A heading is printed when the SectionID is positive and differs from the
                    ' previous row's. Since rows are sorted by SectionID, each section's name
                    ' appears once above its questions. Example: SectionIDs 0, 0, 3, 3, 5 print
                    ' headings before the third and fifth rows only, while 0 means no section and
                    ' never prints one.
                    If Val(component.openNull(dsRow.Item("SectionID"), False)) > 0 And component.openNull(dsRow.Item("SectionID"), False) <> vNewSectionID Then

                        ' formData is reused for the section lookup; the form record is no longer
                        ' needed once its Description and Title have been written. When no
                        ' FormSections row matches, no heading is printed.
                        formData = control.ExecuteSQL(1, "SELECT * FROM FormSections WHERE SectionID='" & component.openNull(dsRow.Item("SectionID"), True) & "'")
                        If formData.Tables(0).Rows.Count > 0 Then
                            displayString.Send("<b>" & component.openNull(formData.Tables(0).Rows(0).Item("SectionName"), False) & "</b><br/>")
                        End If
                        formData.Dispose()

                    End If

                    ' HE questions get no separate label line here; mandatory questions are marked
                    ' with an asterisk.
                    If component.openNull(dsRow.Item("TypeID"), False) <> "" And component.openNull(dsRow.Item("TypeID"), False) <> "HE" Then
                        displayString.Send("&nbsp;&nbsp;&nbsp;" & IIf(component.openBoolean(dsRow.Item("Mandatory")), "*", "") & " " & component.openNull(dsRow.Item("Question"), False) & "<br/>")
                    End If

                    ' Every input is named "Q" plus the QuestionID except FU, so the Save branch
                    ' can find each answer by that name. YN posts 1 or 0 and TF posts True or
                    ' False, the values ADM_Forms_Submissions_View tests for. CB, RB and DD read
                    ' their choices from FormOptions in OptionValue order, and a TypeID outside
                    ' these nine cases renders no input.
                    Select Case component.openNull(dsRow.Item("TypeID"), False)

                        Case "YN"
                            displayString.Send("&nbsp;&nbsp;&nbsp;<select name=""Q" & component.openNull(dsRow.Item("QuestionID"), False) & """ style=""width:250px"" class=""Dropdown"">")
                            displayString.Send("<option value=""1"">" & component.LangText("Yes") & "</option>")
                            displayString.Send("<option value=""0"">" & component.LangText("No") & "</option>")
                            displayString.Send("</select><br/>")
                        Case "TF"
                            displayString.Send("&nbsp;&nbsp;&nbsp;<SELECT SIZE=""1"" name=""Q" & component.openNull(dsRow.Item("QuestionID"), False) & """ style=""width:250px"" class=""Dropdown"">")
                            displayString.Send("<option value=""True"">" & component.LangText("True") & "</option>")
                            displayString.Send("<option value=""False"">" & component.LangText("False") & "</option>")
                            displayString.Send("</select><br/>")
                        Case "CB"
                            formData = control.ExecuteSQL(1, "SELECT * FROM FormOptions WHERE QuestionID='" & component.openNull(dsRow.Item("QuestionID"), True) & "' ORDER BY OptionValue")
                            For Each formRow As DataRow In formData.Tables(0).Rows
                                ' All checkboxes of one question share the same name, and each
                                ' carries its option text as its value.
                                displayString.Send("&nbsp;&nbsp;&nbsp;" & component.insCheckbox("Q" & component.openNull(dsRow.Item("QuestionID"), False), component.openNull(formRow.Item("OptionValue"), False), , , ) & " " & component.openNull(formRow.Item("OptionValue"), False) & "<br/>")
                            Next
                            formData.Dispose()
                        Case "RB"
                            formData = control.ExecuteSQL(1, "SELECT * FROM FormOptions WHERE QuestionID='" & component.openNull(dsRow.Item("QuestionID"), True) & "' ORDER BY OptionValue")

                            For Each formRow As DataRow In formData.Tables(0).Rows
                                displayString.Send("&nbsp;&nbsp;&nbsp;" & component.insRadio("Q" & component.openNull(dsRow.Item("QuestionID"), False), component.openNull(formRow.Item("OptionValue"), False), , ) & " " & component.openNull(formRow.Item("OptionValue"), False) & "<br/>")
                            Next
                            formData.Dispose()
                        Case "SA"
                            displayString.Send("&nbsp;&nbsp;&nbsp;" & component.insTextbox("Q" & component.openNull(dsRow.Item("QuestionID"), False), "250", "50", , "Textbox") & "<br/>")
                        Case "LA"
                            displayString.Send("&nbsp;&nbsp;&nbsp;" & component.insTextarea("Q" & component.openNull(dsRow.Item("QuestionID"), False), "250", "50", , ) & "<br/>")
                        Case "FU"
                            ' All FU questions share the field name FileName, so a form with
                            ' several file questions still posts a single file name.
                            displayString.Send("&nbsp;&nbsp;&nbsp;" & component.insFileUpload("250", "FileName") & "<br/>")
                        Case "HE"
                            displayString.Send("&nbsp;&nbsp;&nbsp;" & component.insWYSIWYG("Q" & component.openNull(dsRow.Item("QuestionID"), False), "540", "300", "Forms", "", False) & "<br/>")
                        Case "DD"
                            displayString.Send("&nbsp;&nbsp;&nbsp;<select name=""Q" & component.openNull(dsRow.Item("QuestionID"), False) & """>")
                            formData = control.ExecuteSQL(1, "SELECT * FROM FormOptions WHERE QuestionID='" & component.openNull(dsRow.Item("QuestionID"), True) & "' ORDER BY OptionValue")
                            For Each formRow As DataRow In formData.Tables(0).Rows
                                displayString.Send("<option value=""" & component.openNull(formRow.Item("OptionValue"), False) & """>" & component.openNull(formRow.Item("OptionValue"), False) & "</option>")
                            Next
                            formData.Dispose()
                            displayString.Send("</select><br/>")

                    End Select
                    ' Remembers this row's SectionID for the heading test on the next row.
                    vNewSectionID = component.openNull(dsRow.Item("SectionID"), False)
                Next
                displayString.Send(component.LangText("Validation Code") & "<br/>")
                displayString.Send(component.insImage("/signup.aspx?DoAction=Verification", "Verification Image") & "<br/>")
                displayString.Send(component.LangText("Please enter validation code below:") & "<br/>")
                ' The typed code posts as rndNumber and is compared on Save with the session value
                ' stored when this page was built.
                displayString.Send(component.insTextbox("rndNumber", "180", 11, "", "Textbox"))
                displayString.Send("<div class=""fieldsetButton"">")
                displayString.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " ")
                ' Send Form runs the generated Verify() check rather than submitting directly.
                displayString.Send(component.InsButton("Send Form", "javascript:Verify()", "email.png"))
                displayString.Send("</div>")
                displayString.Send(component.endFieldset())

            End If

            formData.Dispose()

        End If

        sectionData.Dispose()

        commandString = displayString.HTMLsource
        Return commandString
    End Function
    ''' <summary>
    ''' Admin list of every form in the current portal, narrowed by the module's filter clause and
    ''' ordered by DatePosted, drawn one page at a time. Checkboxes feed the Delete, Mark available
    ''' and Mark unavailable actions, and each cell links to the ModifyForm page for its FormID.
    ''' </summary>
    Public Function ADM_Admin_Main() As String

        Dim display As New StringBlock
        Dim displayString As String
        Dim formCount As Integer = 0
        Dim pageStart As Integer = 0
        Dim pageLimit As Integer = 0
        Dim pageNumber As Integer = 0
        Dim pageEnd As Integer = 0
        Dim recordCount As Integer = 0
        Dim pageCount As Integer = 0
        Dim filterWhereClause As String = ""
        Dim filterArray As New ArrayList
        Dim actionArray As New ArrayList
        Dim formData As DataSet

        ' The clause is appended straight after the PortalID condition in the query below, so for
        ' valid SQL it must be empty or start with its own connector.
        filterWhereClause = component.Filter_Where_Clause(GetModuleID, False)
        display.Send(component.Filter_Effect(GetModuleID))

        formData = New DataSet()
        formData = control.ExecuteSQL(1, "SELECT * FROM Forms WHERE PortalID='" & component.intPortalID & "'" & filterWhereClause & " ORDER BY DatePosted")
        If formData.Tables(0).Rows.Count = 0 Then
            display.Send("<p class=""errorMsg"">" & component.LangText("No forms have been added.") & "</p>")
        Else

            display.Send(component.startForm("/cwadmin/admforms.aspx?PortalID=" & component.intPortalID, "frmForms", "post"))
            display.Send(component.Filter_Inputs(GetModuleID))


            'Filter/Action Table
            filterArray.Add("Delete forms")
            actionArray.Add("DeleteForm")
            ' Labels and action names are added in pairs at the same index, so drawFilterTable
            ' pairs "Delete forms" with DeleteForm and so on; adding one without the other would
            ' shift every later pair.
            filterArray.Add("Mark available")
            actionArray.Add("MarkAvail")
            filterArray.Add("Mark unavailable")
            actionArray.Add("MarkUnavail")
            display.Send(component.drawFilterTable(filterArray, actionArray, "frmForms", True))

            display.Send(component.startTable(GetModuleID))
            display.Send(component.drawTitleBar("Manage Forms", "4"))

            display.Send(component.startRow)
            ' The header checkbox's inline script calls boxcheck on its own form with true or
            ' false following its state, ticking or clearing the row checkboxes.
            display.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", , , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            display.Send(component.drawColumn(2, 0, "Date Posted", True))
            display.Send(component.drawColumn(3, 0, "Title", True))
            display.Send(component.drawColumn(4, 0, "Availability", True))
            display.Send(component.endRow)

            ' Val turns a missing or non-numeric Page into 0, which the test below treats as page
            ' 1.
            pageNumber = Val(component.Request("Page", True))
            ' pageLimit is one less than the records-per-page setting, because pageStart and
            ' pageEnd below are inclusive row indexes.
            pageLimit = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            recordCount = formData.Tables(0).Rows.Count
            ' The test skips the division when the setting is 1, which makes pageLimit 0.
            If pageLimit <> 0 Then pageCount = recordCount / pageLimit
            If recordCount Mod 20 <> 0 Then
                pageCount = pageCount
            End If
            If pageNumber <= 1 Then
                pageStart = 0
                pageNumber = 1
            Else
                ' Equivalent to (pageNumber - 1) * (pageLimit + 1). Example with 20 per page:
                ' pageLimit is 19, page 3 starts at 3*19 - 19 + 3 - 1 = 40 and pageEnd is 59, so
                ' rows 40 to 59 are shown.
                pageStart = (pageNumber * pageLimit) - pageLimit + pageNumber - 1
            End If
            pageEnd = pageStart + pageLimit
            ' Clamps the last index on the final page: with 45 records, page 3 gets pageEnd 44 and
            ' shows rows 40 to 44.
            If recordCount < pageEnd Then pageEnd = recordCount - 1
            formCount = 1
            For counter As Integer = pageStart To pageEnd
                ' Covers the case the clamp misses, when recordCount equals pageEnd. With 59
                ' records, page 3 keeps pageEnd 59, and the loop stops at index 59 instead of
                ' reading past the last row.
                If formData.Tables(0).Rows.Count = counter Then Exit For
                ' formCount starts at 1 and is raised before each row, so the first data row is
                ' drawn with index 2.
                formCount = formCount + 1
                ' The edit link keeps the current filter query string and PortalID.
                displayString = "/cwadmin/admforms.aspx?DoAction=ModifyForm&FormID=" & component.openNull(formData.Tables(0).Rows(counter).Item("FormID"), False) & component.Filter_QueryString(GetModuleID) & "&PortalID=" & component.intPortalID
                display.Send(component.startRow(formCount))
                display.Send(component.drawColumn(1, formCount, component.insCheckbox("FormID", component.openNull(formData.Tables(0).Rows(counter).Item("FormID"), False))))
                display.Send(component.drawColumn(2, formCount, component.Format_Date(component.openNull(formData.Tables(0).Rows(counter).Item("DatePosted"), False), 1, 1), , , , displayString))
                display.Send(component.drawColumn(3, formCount, component.openNull(formData.Tables(0).Rows(counter).Item("Title"), False), , , , displayString))
                display.Send(component.drawColumn(4, formCount, component.openNull(formData.Tables(0).Rows(counter).Item("Available"), False), , , , displayString))
                display.Send(component.endRow)
            Next
            display.Send(component.endTable)

            display.Send(component.endForm)

            ' PageList gets the same recordCount and pageLimit used above, and a base URL ending
            ' in "&" so a further parameter can be appended.
            display.Send(component.PageList(recordCount, pageLimit, pageNumber, "/cwadmin/admforms.aspx?PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&"))

        End If

        formData.Dispose()

        ADM_Admin_Main = display.HTMLsource

    End Function
    ''' <summary>
    ''' Deletes every form whose ID appears in the comma-separated FormID value posted by the list's
    ''' checkboxes. An empty value still splits into one empty string, so one DELETE with an empty
    ''' FormID runs.
    ''' </summary>
    Public Sub ADM_Forms_Delete()

        Dim deleteArray() As String = Nothing

        deleteArray = Split(component.Request("FormID", True), ",")
        For counter As Integer = 0 To UBound(deleteArray)
            control.ExecuteSQL(0, "DELETE FROM Forms WHERE FormID='" & component.FixWord(deleteArray(counter)) & "'")
        Next

    End Sub
    ''' <summary>
    ''' Sets Available to '1' for every posted FormID when DoAction is MarkAvail, and to '0' for any
    ''' other action, which is how MarkUnavail is handled. USR_Forms_Main lists only forms with
    ''' Available='1'.
    ''' </summary>
    Public Sub ADM_Forms_Availibility()

        Dim availArray() As String = Nothing

        availArray = Split(component.Request("FormID", True), ",")

        If component.Request("DoAction", True) = "MarkAvail" Then
            For counter As Integer = 0 To UBound(availArray)
                control.ExecuteSQL(0, "UPDATE Forms SET Available='1' WHERE FormID='" & component.FixWord(availArray(counter)) & "'")
            Next
        Else
            For counter As Integer = 0 To UBound(availArray)
                control.ExecuteSQL(0, "UPDATE Forms SET Available='0' WHERE FormID='" & component.FixWord(availArray(counter)) & "'")
            Next
        End If

    End Sub
    ''' <summary>
    ''' Saves the ModifyForm page through UpdateRecord. Title, Email, PortalID and CompletionURL
    ''' come from same-named request fields, and Description from the FormDescription editor. The
    ''' last string pairs the names FormID, Available and DatePosted, split from their values by
    ''' "|$$|" and from each other by "|%|", with a new identity, 0 and the current date.
    ''' </summary>
    Public Sub ADM_Forms_Save()

        component.UpdateRecord("Title,Email,PortalID,CompletionURL", "Forms", "FormID", component.Request("FormID", True), "Description|$$|" & component.Request("FormDescription", True), "FormID|%|Available|%|DatePosted|$$|" & GetIdentity() & "|%|0|%|" & component.Format_Date(System.DateTime.Now, 2, 0))

    End Sub
    ''' <summary>
    ''' Builds the add/edit page for one form. A matching FormID prefills title, email, description,
    ''' portal and completion URL; otherwise the fields start empty under "Add Form". The page posts
    ''' to DoAction=SaveForm with FormID hidden, which ADM_Forms_Save stores.
    ''' </summary>
    Public Function ADM_Forms_Modify() As String
        Dim display As New StringBlock
        Dim formTitle, formCaption, formEmail, formDescription, formCompletion, formPortal As String
        Dim formData As New DataSet

        formTitle = ""
        formCaption = ""
        formEmail = ""
        formDescription = ""
        formPortal = ""
        formCompletion = ""

        formData = control.ExecuteSQL(1, "SELECT * FROM Forms WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "'")
        If formData.Tables(0).Rows.Count = 0 Then
            formTitle = "Add Form"
        Else
            formTitle = "Edit Form"
            formCaption = component.openNull(formData.Tables(0).Rows(0).Item("Title"), False)
            formEmail = component.openNull(formData.Tables(0).Rows(0).Item("Email"), False)
            formDescription = component.openNull(formData.Tables(0).Rows(0).Item("Description"), False)
            formPortal = component.openNull(formData.Tables(0).Rows(0).Item("PortalID"), False)
            formCompletion = component.openNull(formData.Tables(0).Rows(0).Item("CompletionURL"), False)
        End If

        formData.Dispose()

        ' Verify() requires a title, description text and a valid email; START and END bracket the
        ' three checks, so they must stay first and last.
        display.Send(component.Verify_Form("frmForms", "Title", "Title", "String", "START"))
        display.Send(component.Verify_Form("frmForms", "FormDescription", "Description", "WYSIWYG"))
        display.Send(component.Verify_Form("frmForms", "Email", "Email Address", "Email", "END"))

        display.Send(component.startForm("/cwadmin/admforms.aspx?DoAction=SaveForm", "frmForms", "post"))
        display.Send(component.insHidden("FormID", component.Request("FormID", True)))
        display.Send(component.Filter_Inputs(GetModuleID))

        display.Send("<table align=""center"" class=""Table"">")

        display.Send("<tr class=""TableTitle"">")
        display.Send("<td colspan=""2"" align=""center""><b>" & component.LangText(formTitle) & "</b></td>")
        display.Send("</tr><tr class=""TableBody1"">")
        display.Send("<td width=""150""><b>" & component.LangText("Title") & "</b></td>")
        display.Send("<td>" & component.insTextbox("Title", "200", "100", formCaption, "Textbox") & "</td>")
        display.Send("</tr>")

        ' With portals disabled, the portal is kept as a hidden field holding the stored value, so
        ' saving leaves it unchanged; for a new form that value is empty.
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            display.Send("<tr class=""TableBody1"">")
            display.Send("<td><b>" & component.LangText("List Under Portal") & "</b></td>")
            display.Send("<td>" & component.insPortalSelect(formPortal, , False, False) & "</td>")
            display.Send("</tr>")
        Else
            display.Send(component.insHidden("PortalID", formPortal))
        End If

        display.Send("<tr class=""TableBody1"">")
        display.Send("<td width=""150""><b>" & component.LangText("Email Address") & "</b><br/>" & "(" & component.LangText("For mailing this form to.") & ")</td>")
        display.Send("<td>" & component.insTextbox("Email", "200", "100", formEmail, "Textbox") & "</td>")
        display.Send("</tr><tr class=""TableHeader"">")
        display.Send("<td colspan=""2""><b>" & component.LangText("Description") & "</b></td>")
        display.Send("</tr><tr class=""TableBody1"">")
        display.Send("<td colspan=""2"">" & component.insWYSIWYG("FormDescription", "540", "300", , formDescription) & "</td>")
        display.Send("</tr><tr class=""TableBody1"">")
        display.Send("<td width=""150""><b>" & component.LangText("Completion URL") & "</b></td>")
        display.Send("<td>" & component.insTextbox("CompletionURL", "200", "200", formCompletion, "Textbox") & "</td>")
        display.Send("</tr><tr class=""TableBody1"">")
        display.Send("<td colspan=""2"" align=""center""><table border=""0""><tr><td>" & component.InsButton("Cancel", "javascript:history.back(1)") & "</td>" & "<td>" & component.InsButton("Save", "javascript:Verify()") & "</td></tr></table></td>")
        display.Send("</tr></table>")

        display.Send(component.endForm())

        Return display.HTMLsource
    End Function
    ''' <summary>
    ''' Lists a form's questions in Weight order with type, mandatory flag, text and an ordering
    ''' control, plus a DeleteQuestions action over the checked QuestionIDs; each row links to
    ''' ModifyQuestion.
    ''' </summary>
    Public Function ADM_Forms_Questions() As String

        Dim display As New StringBlock
        Dim formString As String
        Dim filterArray, actionArray As New ArrayList
        Dim formData As New DataSet
        Dim formCount As Integer = 0
        Dim questionCount As Integer = 0

        formString = ""

        formData = control.ExecuteSQL(1, "SELECT * FROM FormQuestions WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "' ORDER BY Weight,QuestionID")
        If formData.Tables(0).Rows.Count = 0 Then
            display.Send("<p class=""errorMsg"">" & component.LangText("No questions have been added.") & "</p>")
        Else

            ' The total row count is handed to insWeight together with each row's 1-based
            ' position.
            questionCount = formData.Tables(0).Rows.Count

            display.Send(component.startForm("/cwadmin/admforms.aspx?PortalID=" & component.intPortalID, "frmQuestions", "post"))
            display.Send(component.insHidden("FormID", component.Request("FormID", True)))

            filterArray.Add("Delete questions")
            actionArray.Add("DeleteQuestions")
            display.Send(component.drawFilterTable(filterArray, actionArray, "frmQuestions", False))

            display.Send(component.startTable(GetModuleID))
            display.Send(component.drawTitleBar("Manage Questions", "5"))

            display.Send(component.startRow)
            display.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", , , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            display.Send(component.drawColumn(2, 0, "Type", True))
            display.Send(component.drawColumn(3, 0, "Required", True))
            display.Send(component.drawColumn(4, 0, "Question", True))
            display.Send(component.drawColumn(5, 0, "Order", True))
            display.Send(component.endRow)

            For Each formRow As DataRow In formData.Tables(0).Rows
                formCount = formCount + 1
                formString = "/cwadmin/admforms.aspx?DoAction=ModifyQuestion&FormID=" & component.openNull(formRow.Item("FormID"), False) & "&QuestionID=" & component.openNull(formRow.Item("QuestionID"), False) & "&PortalID=" & component.intPortalID
                display.Send(component.startRow(formCount))
                display.Send(component.drawColumn(1, formCount, component.insCheckbox("QuestionID", component.openNull(formRow.Item("QuestionID"), False))))
                display.Send(component.drawColumn(2, formCount, component.openNull(formRow.Item("TypeID"), False), , , , formString))
                display.Send(component.drawColumn(3, formCount, component.openNull(formRow.Item("Mandatory"), False), , , , formString))
                display.Send(component.drawColumn(4, formCount, component.openNull(formRow.Item("Question"), False), , , , formString))
                ' The reorder link carries FormID, PortalID and QuestionID with the action name
                ' UpdateWeight. These are the parameters ADM_Forms_Questions_Weight reads,
                ' together with NewWeight.
                display.Send(component.drawColumn(5, formCount, component.insWeight(questionCount, formCount, "/cwadmin/admforms.aspx?FormID=" & clsEncoding.UrlEncode(component.Request("FormID", True)) & "&PortalID=" & component.intPortalID & "&QuestionID=" & component.openNull(formRow.Item("QuestionID"), False) & "&", "UpdateWeight")))
                display.Send(component.endRow)
            Next

            display.Send(component.endTable)
            display.Send(component.endForm)

        End If

        formData.Dispose()

        ADM_Forms_Questions = display.HTMLsource

    End Function
    ''' <summary>
    ''' Lists submissions across all forms, one table row per run of answer rows by the same user.
    ''' FormAnswers holds one row per answered question, sorted newest first, and a table row is
    ''' drawn only when Username changes from the previous answer row. Each checkbox carries
    ''' FormID||UserID, the format ADM_Forms_Submissions_Delete splits.
    ''' </summary>
    Public Function ADM_Forms_Submissions() As String

        Dim display As New StringBlock
        Dim formString, authorCurrent As String
        authorCurrent = ""
        Dim count As Integer = 0
        Dim filterArray, actionArray As New ArrayList
        Dim username As String = ""
        Dim formData As New DataSet

        ' Username comes from a correlated subquery on Members, so answers whose UserID matches no
        ' member get a null Username.
        formData = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=FormAnswers.UserID) AS Username FROM FormAnswers ORDER BY SubmitDate DESC,AnswerID DESC")
        If formData.Tables(0).Rows.Count = 0 Then
            display.Send("<p class=""errorMsg"">" & component.LangText("No submissions have been made.") & "</p>")
        Else
            display.Send(component.startForm("/cwadmin/admforms.aspx?PortalID=" & component.intPortalID, "frmSubmissions", "post"))
            filterArray.Add("Delete submissions")
            actionArray.Add("DeleteSubmission")
            display.Send(component.drawFilterTable(filterArray, actionArray, "frmSubmissions", False))

            display.Send(component.startTable(GetModuleID))
            display.Send(component.drawTitleBar("Manage Submissions", "3"))
            display.Send(component.startRow)
            display.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", , , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            display.Send(component.drawColumn(2, 0, "Username", True))
            display.Send(component.drawColumn(3, 0, "Submission Date", True))
            display.Send(component.endRow)

            For Each formRow As DataRow In formData.Tables(0).Rows
                username = component.openNull(formRow.Item("Username"), False)
                ' Grouping only compares with the row just before. Example: consecutive rows by
                ' users a, a, b, a produce three table rows, so the same user can appear more than
                ' once.
                If username <> authorCurrent Then
                    count = count + 1
                    ' The view link uses the first answer row met in the run, which under the
                    ' descending sort is that run's newest answer.
                    formString = "/cwadmin/admforms.aspx?DoAction=ViewSubmission&FormID=" & component.openNull(formRow.Item("FormID"), False) & "&UserID=" & component.openNull(formRow.Item("UserID"), False) & "&AnswerID=" & component.openNull(formRow.Item("AnswerID"), False) & "&PortalID=" & component.intPortalID
                    display.Send(component.startRow(count))
                    display.Send(component.drawColumn(1, count, component.insCheckbox("SubmissionID", component.openNull(formRow.Item("FormID"), False) & "||" & component.openNull(formRow.Item("UserID"), False))))
                    display.Send(component.drawColumn(2, count, username, , , , formString))
                    display.Send(component.drawColumn(3, count, component.openNull(formRow.Item("SubmitDate"), False), , , , formString))
                    display.Send(component.endRow)
                End If
                authorCurrent = username
            Next

            display.Send(component.endTable)
            display.Send(component.endForm)
        End If

        formData.Dispose()

        ADM_Forms_Submissions = display.HTMLsource

    End Function
    ''' <summary>
    ''' Stores the question fields through UpdateRecord keyed on QuestionID, which
    ''' ADM_Forms_Questions_Modify already generated for new questions. It then replaces the
    ''' question's options and ends by redirecting to the question list for the form.
    ''' </summary>
    Public Sub ADM_Forms_Questions_Save()

        Dim optionsArray() As String = Nothing

        component.UpdateRecord("FormID,TypeID,Weight,Mandatory,Question,SectionID", "FormQuestions", "QuestionID", component.Request("QuestionID", True), "", "QuestionID|$$|" & component.Request("QuestionID", True))

        ' Existing options are always deleted first, so switching a question to a type without
        ' options also drops its old options. Only DD, CB and RB get options inserted again, and
        ' only when QuestionID and Options are non-empty.
        control.ExecuteSQL(0, "DELETE FROM FormOptions WHERE QuestionID='" & component.FixWord(component.Request("QuestionID", True)) & "'")

        If (component.Request("TypeID", True) = "DD" Or component.Request("TypeID", True) = "CB" Or component.Request("TypeID", True) = "RB") And component.Request("QuestionID", True) <> "" And component.Request("Options", True) <> "" Then
            optionsArray = Split(component.Request("Options", True), "|%|")
            ' Starts at 1 because the Options value is built with a leading separator, so element
            ' 0 is empty. Example: "|%|Red|%|Blue" splits into "", "Red", "Blue" and inserts Red
            ' and Blue.
            For counter As Integer = 1 To UBound(optionsArray)
                control.ExecuteSQL(0, "INSERT INTO FormOptions (OptionID,QuestionID,OptionValue) VALUES('" & GetIdentity() & "','" & component.FixWord(component.Request("QuestionID", True)) & "','" & component.FixWord(optionsArray(counter)) & "')")
            Next
        End If

        component.Redirect("/cwadmin/admforms.aspx?DoAction=ManageQuestions&FormID=" & clsEncoding.UrlEncode(component.Request("FormID", True)) & "&PortalID=" & component.intPortalID)

    End Sub
    ''' <summary>
    ''' Builds the add/edit page for one question. A new question gets a fresh QuestionID and a
    ''' Weight of the form's question count plus one; an existing one loads its type, weight,
    ''' mandatory flag, text, section, form and options. The page carries its own script for editing
    ''' the option list held in the hidden Options field, which ADM_Forms_Questions_Save splits.
    ''' </summary>
    Public Function ADM_Forms_Questions_Modify() As String

        Dim formData, optionData As New DataSet
        Dim formString, formTitle, formQuestion, formFormID, formQuestionID, formOption, formOptions, formSection As String
        Dim formMandatory, formWYSIWYG, formFile, formText, formLarge, formDD, formCB, formRB, formYes, formNo As String
        Dim formCount As Long = 0
        Dim display As New StringBlock

        formTitle = ""
        formOptions = ""
        formCount = 0
        formQuestion = ""
        formSection = ""
        formFormID = ""
        formQuestionID = ""
        formOption = ""
        formMandatory = ""
        formYes = ""
        formNo = ""

        formData = control.ExecuteSQL(1, "SELECT * FROM FormQuestions WHERE QuestionID='" & component.FixWord(component.Request("QuestionID", True)) & "'")
        If formData.Tables(0).Rows.Count = 0 Then
            formTitle = "Add Question"
            ' The ID is fixed now and posted back as a hidden field, so ADM_Forms_Questions_Save
            ' stores the question and its options under the same ID.
            formQuestionID = GetIdentity()
            optionData = New DataSet
            optionData = control.ExecuteSQL(1, "SELECT * FROM FormQuestions WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "'")
            ' Example: a form with 4 questions gives the new one Weight 5, placing it last.
            formCount = optionData.Tables(0).Rows.Count + 1
            optionData.Dispose()
            formFormID = component.Request("FormID", True)
        Else
            formTitle = "Edit Question"
            formQuestionID = component.Request("QuestionID", True)
            ' Each type sets its own variable to the selected marker, and the variable names do
            ' not follow the types. formOption marks TF, formWYSIWYG marks CB, formFile marks RB,
            ' formDD marks FU, formCB marks HE and formRB marks DD. The type dropdown and the
            ' option-panel tests below rely on this mapping.
            If component.openNull(formData.Tables(0).Rows(0).Item("TypeID"), False) = "YN" Then formYes = " selected=""selected"""
            If component.openNull(formData.Tables(0).Rows(0).Item("TypeID"), False) = "TF" Then formOption = " selected=""selected"""
            If component.openNull(formData.Tables(0).Rows(0).Item("TypeID"), False) = "CB" Then formWYSIWYG = " selected=""selected"""
            If component.openNull(formData.Tables(0).Rows(0).Item("TypeID"), False) = "RB" Then formFile = " selected=""selected"""
            If component.openNull(formData.Tables(0).Rows(0).Item("TypeID"), False) = "SA" Then formText = " selected=""selected"""
            If component.openNull(formData.Tables(0).Rows(0).Item("TypeID"), False) = "LA" Then formLarge = " selected=""selected"""
            If component.openNull(formData.Tables(0).Rows(0).Item("TypeID"), False) = "FU" Then formDD = " selected=""selected"""
            If component.openNull(formData.Tables(0).Rows(0).Item("TypeID"), False) = "HE" Then formCB = " selected=""selected"""
            If component.openNull(formData.Tables(0).Rows(0).Item("TypeID"), False) = "DD" Then formRB = " selected=""selected"""
            formCount = component.openNull(formData.Tables(0).Rows(0).Item("Weight"), False)
            ' For an existing question exactly one Mandatory option is preselected. For a new one
            ' neither is, so the browser shows the first option, Yes.
            If component.openBoolean(formData.Tables(0).Rows(0).Item("Mandatory")) Then
                formMandatory = " selected=""selected"""
            Else
                formNo = " selected=""selected"""
            End If
            formQuestion = component.openNull(formData.Tables(0).Rows(0).Item("Question"), False)
            formSection = component.openNull(formData.Tables(0).Rows(0).Item("SectionID"), False)
            formFormID = component.openNull(formData.Tables(0).Rows(0).Item("FormID"), False)
            optionData = New DataSet
            optionData = control.ExecuteSQL(1, "SELECT OptionValue FROM FormOptions WHERE QuestionID='" & component.FixWord(component.Request("QuestionID", True)) & "'")
            For Each formRow As DataRow In optionData.Tables(0).Rows
                ' Rebuilds the same "|%|value|%|value" string the add script produces, so saving
                ' without edits inserts the same options again.
                formOptions = formOptions & "|%|" & component.openNull(formRow.Item("OptionValue"), False)
            Next
            optionData.Dispose()
        End If
        formData.Dispose()

        ' Verify() only requires question text; the END call passes "Verify" as the function name
        ' that the Save button calls.
        display.Send(component.Verify_Form("frmQuestion", "Question", "Question", "WYSIWYG", "START"))
        display.Send(component.Verify_Form("frmQuestion", , , , "END", , , "Verify"))

        display.Send("<script type=""text/javascript"" language=""JavaScript"">")

        display.Send("function addOption()")
        display.Send("{")
        ' addOption appends "|%|" plus the typed text to the hidden field and adds a display line
        ' with its own Delete link. It then clears the input box and shows Delete All.
        display.Send("document.frmQuestion.Options.value=document.frmQuestion.Options.value+'|%|'+document.frmQuestion.AddOption.value;")
        display.Send("document.getElementById('idListOptions').innerHTML=document.getElementById('idListOptions').innerHTML+document.frmQuestion.AddOption.value+")
        display.Send("' " & component.insHref("javascript:deleteOption(\''+document.frmQuestion.AddOption.value+'\')", "Delete", "", True) & "'+")
        display.Send("'<br/>';")
        display.Send("document.frmQuestion.AddOption.value='';")
        display.Send("document.getElementById('idDeleteAll').style.display='';")
        display.Send("}")

        display.Send("function deleteOption(strValue)")
        display.Send("{")
        ' deleteOption removes the "|%|"+value text from the hidden field and the matching line
        ' from the list. A JavaScript replace with a string pattern touches only the first
        ' occurrence, so with duplicate options one click removes one copy.
        display.Send("document.frmQuestion.Options.value=document.frmQuestion.Options.value.replace('|%|'+strValue,'');")
        display.Send("document.getElementById('idListOptions').innerHTML=document.getElementById('idListOptions').innerHTML.replace(strValue+' " & component.insHref("javascript:deleteOption(\''+strValue+'\')", "Delete", "", True) & "<br/>','');")
        display.Send("if(document.getElementById('idListOptions').innerHTML == '')")
        display.Send("{")
        display.Send("document.getElementById('idDeleteAll').style.display='none';")
        display.Send("}")
        display.Send("}")

        ' deleteAll empties both the hidden list and its display, then hides the Delete All link.
        display.Send("function deleteAll()")
        display.Send("{")
        display.Send("document.frmQuestion.Options.value='';")
        display.Send("document.getElementById('idListOptions').innerHTML='';")
        display.Send("document.getElementById('idDeleteAll').style.display='none';")
        display.Send("}")

        ' Shows the option editor only for DD, CB and RB, the same types for which
        ' ADM_Forms_Questions_Save inserts options.
        display.Send("function changeTypeID()")
        display.Send("{")
        display.Send("if(document.frmQuestion.TypeID.value == 'DD' || document.frmQuestion.TypeID.value == 'CB' || document.frmQuestion.TypeID.value == 'RB')")
        display.Send("{")
        display.Send("document.getElementById('idOptions').style.display='';")
        display.Send("}else{")
        display.Send("document.getElementById('idOptions').style.display='none';")
        display.Send("}")
        display.Send("}")
        display.Send("</script>")

        display.Send(component.startFieldset("/cwadmin/admforms.aspx?DoAction=SaveQuestion&PortalID=" & component.intPortalID, formTitle, "Question", True))
        display.Send(component.insHidden("QuestionID", formQuestionID))
        display.Send(component.insHidden("Options", formOptions))
        display.Send(component.makeLabel("Form", 1, 1, False, False))
        display.Send("<select name=""FormID"" class=""Dropdown"">")
        ' Every form from every portal is listed, with the question's form preselected; for a new
        ' question that is the FormID from the request.
        formData = control.ExecuteSQL(1, "SELECT * FROM Forms ORDER BY Title")
        For Each frmRow As DataRow In formData.Tables(0).Rows
            display.Send("<option value=""" & component.openNull(frmRow.Item("FormID"), False) & """" & IIf(component.openNull(frmRow.Item("FormID"), False) = formFormID.ToString, " selected=""selected""", "") & ">" & component.openNull(frmRow.Item("Title"), False) & "</option>")
        Next
        formData.Dispose()
        display.Send("</select><br/>")

        display.Send(component.makeLabel("Question Type", 1, 1, False, False))

        display.Send("<select name=""TypeID"" class=""Dropdown"" onchange=""changeTypeID()"">")
        display.Send("<option value=""YN""" & formYes & ">" & component.LangText("Yes/No") & "</option>")
        display.Send("<option value=""TF""" & formOption & ">" & component.LangText("True/False") & "</option>")
        display.Send("<option value=""CB""" & formWYSIWYG & ">" & component.LangText("Checkbox") & "</option>")
        display.Send("<option value=""RB""" & formFile & ">" & component.LangText("Radio Buttons") & "</option>")
        display.Send("<option value=""SA""" & formText & ">" & component.LangText("Short Answer") & "</option>")
        display.Send("<option value=""LA""" & formLarge & ">" & component.LangText("Long Answer") & "</option>")
        display.Send("<option value=""FU""" & formDD & ">" & component.LangText("File Upload") & "</option>")
        display.Send("<option value=""HE""" & formCB & ">" & component.LangText("HTML Editor") & "</option>")
        display.Send("<option value=""DD""" & formRB & ">" & component.LangText("Dropdown") & "</option>")
        display.Send("</select><br/>")

        ' The panel starts visible when the stored type is DD, CB or RB (the formRB, formWYSIWYG
        ' and formFile markers), matching what changeTypeID would show.
        display.Send("<div id=""idOptions"" style=""" & IIf(formRB = " selected=""selected""" Or formWYSIWYG = " selected=""selected""" Or formFile = " selected=""selected""", "", "Display:none;") & "Margin-left:160px;"">")
        display.Send("<div id=""idListOptions"">")

        ' The visible list is read again here, while the hidden Options field got its values from
        ' the earlier query. Both must list the same text for deleteOption to find and remove a
        ' line.
        optionData = control.ExecuteSQL(1, "SELECT OptionValue FROM FormOptions WHERE QuestionID='" & component.FixWord(component.Request("QuestionID", True)) & "'")
        For Each optionRow As DataRow In optionData.Tables(0).Rows
            display.Send(component.openNull(optionRow.Item("OptionValue"), False) & " " & component.insHref("javascript:deleteOption('" & component.openNull(optionRow.Item("OptionValue"), False) & "')", "Delete", "", True) & "<br/>")
        Next
        optionData.Dispose()

        display.Send("</div>")
        ' Delete All starts hidden unless the stored type takes options and some options already
        ' exist.
        display.Send(component.insHref("#", "Delete All", , True, , "if(confirm('" & component.LangText("Are you sure you want to delete all options?") & "')){deleteAll();}else{return false;}", "idDeleteAll", IIf((formRB = " selected=""selected""" Or formWYSIWYG = " selected=""selected""" Or formFile = " selected=""selected""") And formOptions <> "", "", " style=""Display:none""")) & "<br/>")

        display.Send(component.insTextbox("AddOption", "200", "100", "", "Textbox") & " " & component.InsButton("Add Option", "javascript:addOption()"))
        display.Send("</div>")
        display.Send(component.makeLabel("Question No", 0, 1, False, False))
        ' The weight is fixed on this page: a new question keeps count+1 and an edited one its
        ' stored Weight. Reordering happens through the list's weight controls.
        display.Send(component.insHidden("Weight", formCount))
        display.Send(formCount & "<br/>")

        display.Send(component.makeLabel("Mandatory Question", 1, 1, False, False))
        display.Send("<select name=""Mandatory"" class=""Dropdown"">")
        display.Send("<option value=""1""" & formMandatory & ">" & component.LangText("Yes") & "</option>")
        display.Send("<option value=""0""" & formNo & ">" & component.LangText("No") & "</option>")
        display.Send("</select><br/>")

        display.Send(component.makeLabel("Section", 0, 1, False, False))
        display.Send("<select name=""SectionID"" class=""Dropdown"">")
        ' Value 0 means no section; the display page prints headings only for a SectionID above 0.
        display.Send("<option value=""0"">" & component.LangText("None") & "</option>")
        ' Sections from every form are offered, with the question's SectionID preselected.
        formData = control.ExecuteSQL(1, "SELECT * FROM FormSections ORDER BY SectionName")
        For Each secRow As DataRow In formData.Tables(0).Rows
            display.Send("<option value=""" & component.openNull(secRow.Item("SectionID"), False) & """" & IIf(component.openNull(secRow.Item("SectionID"), False) = formSection.ToString, " selected=""selected""", "") & ">" & component.openNull(secRow.Item("SectionName"), False) & "</option>")
        Next
        formData.Dispose()
        display.Send("</select><br/>")

        display.Send(component.insWYSIWYG("Question", "540", "300", "Question", formQuestion) & "<br/>")


        display.Send(component.FieldsetButtons("javascript:Verify()", True))
        display.Send(component.endFieldset)

        formString = display.HTMLsource

        Return formString

    End Function
    ''' <summary>
    ''' Shows one user's answers to one form, in Weight order, using FormID and UserID from the
    ''' query string. Only YN, TF, CB, SA and LA questions get a row, and every other type is
    ''' skipped. For each question, answers are fetched by QuestionID and UserID, and the first row
    ''' found is used.
    ''' </summary>
    Public Function ADM_Forms_Submissions_View() As String

        Dim display As New StringBlock
        Dim formTitle, formString As String
        Dim formData, answerData As New DataSet

        formTitle = ""
        formString = ""

        formString = "SELECT * FROM Forms WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "'"
        formData = control.ExecuteSQL(1, formString)
        If formData.Tables(0).Rows.Count > 0 Then
            formTitle = component.openNull(formData.Tables(0).Rows(0).Item("Title"), False)
        End If
        formData.Dispose()

        formString = "SELECT * FROM FormQuestions WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "' ORDER BY Weight ASC"
        formData = control.ExecuteSQL(1, formString)
        If formData.Tables(0).Rows.Count > 0 Then

            answerData = New DataSet

            display.Send("<table width=""100%"" align=""left"" class=""Table"">")

            display.Send("<tr class=""TableTitle"">")
            display.Send("<td colspan=""3"" align=""center""><b>" & formTitle & "</b></td>")
            display.Send("</tr><tr class=""TableBody1"">")
            display.Send("<td valign=""top"" width=""20""></td>")
            display.Send("<td valign=""top"" width=""250"">" & component.LangText("Username") & "</td>")

            ' An empty UserIDRead result shows N/A in place of a name.
            If component.UserIDRead(component.Request("UserID", True)) <> "" Then
                display.Send("<td valign=""top"">" & component.UserIDRead(component.Request("UserID", True)) & "</td>")
            Else
                display.Send("<td valign=""top"">" & component.LangText("N/A") & "</td>")
            End If
            display.Send("</tr>")

            For Each formRow As DataRow In formData.Tables(0).Rows

                If component.openNull(formRow.Item("TypeID"), False) = "YN" Then
                    display.Send("<tr class=""TableBody1"">")
                    display.Send("<td valign=""top""><b>" & component.openNull(formRow.Item("Weight"), False) & ". </b></td>")
                    display.Send("<td valign=""top"" width=""250"">" & component.openNull(formRow.Item("Question"), False) & "</td>")
                    ' Answers are matched on QuestionID and UserID only, so where a user submitted
                    ' the form more than once, the first row returned is shown.
                    formString = "SELECT * FROM FormAnswers WHERE QuestionID='" & component.openNull(formRow.Item("QuestionID"), True) & "' AND UserID='" & component.FixWord(component.Request("UserID", True)) & "'"
                    answerData = control.ExecuteSQL(1, formString)
                    ' Shows Yes only for the stored value "1", the value the display page's YN
                    ' dropdown posts for Yes; a missing answer or any other value reads as No.
                    If answerData.Tables(0).Rows.Count > 0 AndAlso component.openNull(answerData.Tables(0).Rows(0).Item("Answer"), False) = "1" Then

                        display.Send("<td valign=""top"">" & component.LangText("Yes") & "</td>")

                    Else

                        display.Send("<td valign=""top"">" & component.LangText("No") & "</td>")

                    End If
                    answerData.Dispose()
                    display.Send("</tr>")
                End If

                If component.openNull(formRow.Item("TypeID"), False) = "TF" Then
                    display.Send("<tr class=""TableBody1"">")
                    display.Send("<td valign=""top""><b>" & component.openNull(formRow.Item("Weight"), False) & ". </b></td>")
                    display.Send("<td valign=""top"" width=""250"">" & component.openNull(formRow.Item("Question"), False) & "</td>")
                    formString = "SELECT * FROM FormAnswers WHERE QuestionID='" & component.openNull(formRow.Item("QuestionID"), True) & "' AND UserID='" & component.FixWord(component.Request("UserID", True)) & "'"
                    answerData = control.ExecuteSQL(1, formString)
                    ' Shows True only for the stored text "True"; a missing answer also shows
                    ' False.
                    If answerData.Tables(0).Rows.Count > 0 AndAlso component.openNull(answerData.Tables(0).Rows(0).Item("Answer"), False) = "True" Then

                        display.Send("<td valign=""top"">" & component.LangText("True") & "</td>")

                    Else

                        display.Send("<td valign=""top"">" & component.LangText("False") & "</td>")

                    End If
                    answerData.Dispose()
                    display.Send("</tr>")
                End If

                If component.openNull(formRow.Item("TypeID"), False) = "CB" Then
                    display.Send("<tr class=""TableBody1"">")
                    display.Send("<td valign=""top""><b>" & component.openNull(formRow.Item("Weight"), False) & ". </b></td>")
                    display.Send("<td valign=""top"" width=""250"">" & component.openNull(formRow.Item("Question"), False) & "</td>")
                    formString = "SELECT * FROM FormAnswers WHERE QuestionID='" & component.openNull(formRow.Item("QuestionID"), True) & "' AND UserID='" & component.FixWord(component.Request("UserID", True)) & "'"
                    answerData = control.ExecuteSQL(1, formString)
                    ' Any non-empty stored answer shows a ticked box with the HTML-encoded answer
                    ' text beside it.
                    If answerData.Tables(0).Rows.Count > 0 AndAlso component.openNull(answerData.Tables(0).Rows(0).Item("Answer"), False) <> "" Then

                        display.Send("<td valign=""top"">" & component.insCheckbox("Answer", "1", "checked") & " " & HttpUtility.HtmlEncode(component.openNull(answerData.Tables(0).Rows(0).Item("Answer"), False)) & "</td>")

                    Else

                        display.Send("<td valign=""top"">" & component.insCheckbox("Answer", "1") & "</td>")

                    End If
                    answerData.Dispose()
                    display.Send("</tr>")
                End If

                If component.openNull(formRow.Item("TypeID"), False) = "SA" Then
                    display.Send("<tr class=""TableBody1"">")
                    display.Send("<td valign=""top""><b>" & component.openNull(formRow.Item("Weight"), False) & ". </b></td>")
                    display.Send("<td valign=""top"" width=""250"">" & component.openNull(formRow.Item("Question"), False) & "</td>")
                    formString = "SELECT * FROM FormAnswers WHERE QuestionID='" & component.openNull(formRow.Item("QuestionID"), True) & "' AND UserID='" & component.FixWord(component.Request("UserID", True)) & "'"
                    answerData = control.ExecuteSQL(1, formString)
                    ' Empty or missing short answers show "No response given."; stored text is
                    ' HTML-encoded before output.
                    If answerData.Tables(0).Rows.Count > 0 AndAlso component.openNull(answerData.Tables(0).Rows(0).Item("Answer"), False) <> "" Then

                        display.Send("<td valign=""top"">" & HttpUtility.HtmlEncode(component.openNull(answerData.Tables(0).Rows(0).Item("Answer"), False)) & "</td>")

                    Else

                        display.Send("<td valign=""top"">" & component.LangText("No response given.") & "</td>")

                    End If
                    answerData.Dispose()
                    display.Send("</tr>")
                End If

                If component.openNull(formRow.Item("TypeID"), False) = "LA" Then
                    display.Send("<tr class=""TableBody1"">")
                    display.Send("<td valign=""top""><b>" & component.openNull(formRow.Item("Weight"), False) & ". </b></td>")
                    display.Send("<td valign=""top"" width=""250"">" & component.openNull(formRow.Item("Question"), False) & "</td>")
                    formString = "SELECT * FROM FormAnswers WHERE QuestionID='" & component.openNull(formRow.Item("QuestionID"), True) & "' AND UserID='" & component.FixWord(component.Request("UserID", True)) & "'"
                    answerData = control.ExecuteSQL(1, formString)
                    If answerData.Tables(0).Rows.Count > 0 AndAlso component.openNull(answerData.Tables(0).Rows(0).Item("Answer"), False) <> "" Then

                        display.Send("<td valign=""top"">" & HttpUtility.HtmlEncode(component.openNull(answerData.Tables(0).Rows(0).Item("Answer"), False)) & "</td>")

                    Else

                        display.Send("<td valign=""top"">" & component.LangText("No response given.") & "</td>")

                    End If
                    answerData.Dispose()
                    display.Send("</tr>")
                End If

            Next

            display.Send("<tr class=""TableBody1"">")
            display.Send("<td colspan=""3"" align=""center"">" & component.InsButton("Go Back", "javascript:history.back(1)") & "</td>")
            display.Send("</tr>")
            display.Send("</table>")

        End If

        formData.Dispose()

        ADM_Forms_Submissions_View = display.HTMLsource

    End Function
    ''' <summary>
    ''' Moves one question to NewWeight within its form in three steps. First all other questions
    ''' are renumbered 1, 2, 3... in their current order; then the moved question gets NewWeight;
    ''' then every other question at or above NewWeight is renumbered from NewWeight+1 upward.
    ''' Example: A1 B2 C3 D4 with D moved to 2 gives A1 B2 C3, then D2, then B3 C4, ending A1 D2 B3
    ''' C4.
    ''' </summary>
    Public Sub ADM_Forms_Questions_Weight()

        Dim formData As New DataSet
        Dim formString As String
        Dim iWeight As Long = 0
        formString = ""
        Dim formCount, formSecond As DataRow

        ' Leaving the moved question out of this first pass closes the gap it leaves, so the later
        ' passes can insert it without duplicate weights.
        formString = "SELECT QuestionID,Weight FROM FormQuestions WHERE QuestionID <> '" & component.FixWord(component.Request("QuestionID", True)) & "' AND FormID='" & component.FixWord(component.Request("FormID", True)) & "' ORDER BY Weight, QuestionID"
        formData = control.ExecuteSQL(1, formString)
        If formData.Tables(0).Rows.Count > 0 Then
            For Each formCount In formData.Tables(0).Rows
                iWeight = iWeight + 1
                control.ExecuteSQL(0, "UPDATE FormQuestions SET Weight='" & iWeight & "' WHERE QuestionID='" & component.openNull(formCount.Item("QuestionID"), True) & "' AND FormID='" & component.FixWord(component.Request("FormID", True)) & "'")
            Next
        End If

        formData.Dispose()

        control.ExecuteSQL(0, "UPDATE FormQuestions SET Weight='" & component.FixWord(component.Request("NewWeight", True)) & "' WHERE QuestionID='" & component.FixWord(component.Request("QuestionID", True)) & "' AND FormID='" & component.FixWord(component.Request("FormID", True)) & "'")

        formString = "SELECT QuestionID,Weight FROM FormQuestions WHERE QuestionID <> '" & component.FixWord(component.Request("QuestionID", True)) & "' AND Weight >= '" & component.FixWord(component.Request("NewWeight", True)) & "' AND FormID='" & component.FixWord(component.Request("FormID", True)) & "' ORDER BY Weight, QuestionID"
        formData = control.ExecuteSQL(1, formString)
        If formData.Tables(0).Rows.Count > 0 Then
            ' Val of the posted NewWeight is the starting point, and each shifted row gets the
            ' next number.
            iWeight = Val(component.Request("NewWeight", True))
            For Each formSecond In formData.Tables(0).Rows
                iWeight = iWeight + 1
                control.ExecuteSQL(0, "UPDATE FormQuestions SET Weight='" & iWeight & "' WHERE QuestionID='" & component.openNull(formSecond.Item("QuestionID"), True) & "' AND FormID='" & component.FixWord(component.Request("FormID", True)) & "'")
            Next
        End If

        formData.Dispose()

    End Sub
    ''' <summary>
    ''' The same three-step reorder as ADM_Forms_Questions_Weight, applied to the sections of a
    ''' form, with each update matching on SectionID alone.
    ''' </summary>
    Public Sub ADM_Forms_Sections_Weight()

        Dim formData As New DataSet
        Dim formString As String
        Dim iWeight As Long = 0
        formString = ""
        Dim formCount, formSecond As DataRow

        formString = "SELECT SectionID,Weight FROM FormSections WHERE SectionID <> '" & component.FixWord(component.Request("SectionID", True)) & "' AND FormID='" & component.FixWord(component.Request("FormID", True)) & "' ORDER BY Weight, SectionID"
        formData = control.ExecuteSQL(1, formString)
        If formData.Tables(0).Rows.Count > 0 Then
            For Each formCount In formData.Tables(0).Rows
                iWeight = iWeight + 1
                control.ExecuteSQL(0, "UPDATE FormSections SET Weight='" & iWeight & "' WHERE SectionID='" & component.openNull(formCount.Item("SectionID"), True) & "'")
            Next
        End If

        formData.Dispose()

        control.ExecuteSQL(0, "UPDATE FormSections SET Weight='" & component.FixWord(component.Request("NewWeight", True)) & "' WHERE SectionID='" & component.FixWord(component.Request("SectionID", True)) & "'")

        formString = "SELECT SectionID,Weight FROM FormSections WHERE SectionID <> '" & component.FixWord(component.Request("SectionID", True)) & "' AND Weight >= '" & component.FixWord(component.Request("NewWeight", True)) & "' AND FormID='" & component.FixWord(component.Request("FormID", True)) & "' ORDER BY Weight, SectionID"
        formData = control.ExecuteSQL(1, formString)
        If formData.Tables(0).Rows.Count > 0 Then
            iWeight = Val(component.Request("NewWeight", True))
            For Each formSecond In formData.Tables(0).Rows
                iWeight = iWeight + 1
                control.ExecuteSQL(0, "UPDATE FormSections SET Weight='" & iWeight & "' WHERE SectionID='" & component.openNull(formSecond.Item("SectionID"), True) & "'")
            Next
        End If

        formData.Dispose()

    End Sub
    ''' <summary>
    ''' Deletes each comma-separated QuestionID; an empty value still runs one DELETE with an empty
    ''' ID.
    ''' </summary>
    Public Sub ADM_Forms_Questions_Delete()

        Dim questionArray() As String = Nothing
        questionArray = Split(component.Request("QuestionID", True), ",")
        For counter As Integer = 0 To UBound(questionArray)
            control.ExecuteSQL(0, "DELETE FROM FormQuestions WHERE QuestionID='" & component.FixWord(questionArray(counter)) & "'")
        Next

    End Sub
    ''' <summary>
    ''' Lists a form's sections in Weight order with name and ordering control, a DeleteSections
    ''' action over the checked SectionIDs, and links to ModifySection.
    ''' </summary>
    Public Function ADM_Forms_Sections() As String

        Dim display As New StringBlock
        Dim formString, sqlCommand As String
        Dim filterArray, actionArray As New ArrayList
        Dim formData As New DataSet
        Dim formCount As Integer = 0
        Dim formLast As Integer = 0

        formString = ""
        sqlCommand = ""

        sqlCommand = "SELECT * FROM FormSections WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "' ORDER BY Weight,SectionID"
        formData = control.ExecuteSQL(1, sqlCommand)
        If formData.Tables(0).Rows.Count = 0 Then
            display.Send("<p class=""errorMsg"">" & component.LangText("No sections have been added.") & "</p>")
        Else

            ' The section count is passed to insWeight with each row's 1-based position. Its links
            ' carry the UpdateSectionWeight action plus the SectionID and FormID that
            ' ADM_Forms_Sections_Weight reads.
            formLast = formData.Tables(0).Rows.Count

            display.Send(component.startForm("/cwadmin/admforms.aspx?PortalID=" & component.intPortalID, "frmSection", "post"))
            display.Send(component.insHidden("FormID", component.Request("FormID", True)))

            filterArray.Add("Delete sections")
            actionArray.Add("DeleteSections")
            display.Send(component.drawFilterTable(filterArray, actionArray, "frmSection", False))

            display.Send(component.startTable(GetModuleID))
            display.Send(component.drawTitleBar("Manage Sections", "3"))

            display.Send(component.startRow)
            display.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", , , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
            display.Send(component.drawColumn(2, 0, "Section Name", True))
            display.Send(component.drawColumn(3, 0, "Order", True))
            display.Send(component.endRow)

            For Each formRow As DataRow In formData.Tables(0).Rows
                formCount = formCount + 1
                formString = "/cwadmin/admforms.aspx?DoAction=ModifySection&FormID=" & component.openNull(formRow.Item("FormID"), False) & "&SectionID=" & component.openNull(formRow.Item("SectionID"), False) & "&PortalID=" & component.intPortalID
                display.Send(component.startRow(formCount))
                display.Send(component.drawColumn(1, formCount, component.insCheckbox("SectionID", component.openNull(formRow.Item("SectionID"), False))))
                display.Send(component.drawColumn(2, formCount, component.openNull(formRow.Item("SectionName"), False), , , , formString))
                display.Send(component.drawColumn(3, formCount, component.insWeight(formLast, formCount, "/cwadmin/admforms.aspx?PortalID=" & component.intPortalID & "&SectionID=" & component.openNull(formRow.Item("SectionID"), False) & "&FormID=" & component.openNull(formRow.Item("FormID"), False) & "&", "UpdateSectionWeight")))
                display.Send(component.endRow)
            Next

            display.Send(component.endTable)
            display.Send(component.endForm)

        End If

        formData.Dispose()

        ADM_Forms_Sections = display.HTMLsource

    End Function
    ''' <summary>
    ''' Saves FormID, Weight and SectionName keyed on the posted SectionID, passing a freshly
    ''' generated SectionID in the last argument. It then redirects back to the section list of the
    ''' same form.
    ''' </summary>
    Public Sub ADM_Forms_Sections_Save()

        component.UpdateRecord("FormID,Weight,SectionName", "FormSections", "SectionID", component.Request("SectionID", True), "", "SectionID|$$|" & GetIdentity())

        component.Redirect("/cwadmin/admforms.aspx?DoAction=ManageSections&FormID=" & clsEncoding.UrlEncode(component.Request("FormID", True)) & "&PortalID=" & component.intPortalID)

    End Sub
    ''' <summary>
    ''' Add/edit page for a section. A new section gets a Weight of the form's section count plus
    ''' one, and an existing one shows its stored Weight and name. FormID and SectionID from the
    ''' request are kept as hidden fields for ADM_Forms_Sections_Save.
    ''' </summary>
    Public Function ADM_Forms_Sections_Modify() As String

        Dim formData, optionData As New DataSet
        Dim formString, formTitle, formSection As String
        Dim formCount As Long = 0
        Dim display As New StringBlock

        formTitle = ""
        formCount = 0
        formSection = ""

        formData = control.ExecuteSQL(1, "SELECT * FROM FormSections WHERE SectionID='" & component.FixWord(component.Request("SectionID", True)) & "'")
        If formData.Tables(0).Rows.Count = 0 Then
            formTitle = "Add Section"
            optionData = New DataSet
            optionData = control.ExecuteSQL(1, "SELECT * FROM FormSections WHERE FormID='" & component.FixWord(component.Request("FormID", True)) & "'")
            ' Example: a form with 2 sections gives the new section Weight 3.
            formCount = optionData.Tables(0).Rows.Count + 1
            optionData.Dispose()
        Else
            formTitle = "Edit Section"
            formCount = component.openNull(formData.Tables(0).Rows(0).Item("Weight"), False)
            formSection = component.openNull(formData.Tables(0).Rows(0).Item("SectionName"), False)
        End If
        formData.Dispose()
        display.Send(component.Verify_Form("frmSection", "SectionName", "Section Name", "String", "START"))
        display.Send(component.Verify_Form("frmSection", , , , "END", , , "Verify"))
        display.Send(component.startForm("/cwadmin/admforms.aspx?DoAction=SaveSection&PortalID=" & component.intPortalID, "frmSection", "post"))
        display.Send(component.insHidden("FormID", component.Request("FormID", True)))
        display.Send(component.insHidden("SectionID", component.Request("SectionID", True)))

        display.Send("<table align=""center"" class=""Table"">")

        display.Send("<tr class=""TableTitle"">")
        display.Send("<td colspan=""2"" align=""center""><b>" & component.LangText(formTitle) & "</b></td>")
        display.Send("</tr><tr class=""TableBody1"">")
        display.Send("<td width=""150""><b>" & component.LangText("Question No") & "</b></td>")
        display.Send(component.insHidden("Weight", formCount))
        display.Send("<td>" & formCount & "</td>")
        display.Send("</tr><tr class=""TableBody1"">")
        display.Send("<td width=""150""><b>" & component.LangText("Section Name") & "</b></td>")
        display.Send("<td>" & component.insTextbox("SectionName", "150", "100", formSection, "Textbox") & "</td>")
        display.Send("</tr><tr class=""TableBody1"">")
        display.Send("<td colspan=""2"" align=""center""><table border=""0""><tr><td>" & component.InsButton("Cancel", "javascript:history.back(1)") & "</td>" & "<td>" & component.InsButton("Save", "javascript:Verify()") & "</td></tr></table></td>")
        display.Send("</tr></table>")

        formString = display.HTMLsource
        Return formString

    End Function
    ''' <summary>
    ''' Deletes each comma-separated SectionID. Questions still pointing at a deleted SectionID keep
    ''' that value, and on the display page the heading lookup then finds no row and prints no
    ''' heading.
    ''' </summary>
    Public Sub ADM_Forms_Sections_Delete()

        Dim sectionArray() As String = Nothing
        sectionArray = Split(component.Request("SectionID", True), ",")
        For counter As Integer = 0 To UBound(sectionArray)
            control.ExecuteSQL(0, "DELETE FROM FormSections WHERE SectionID='" & component.FixWord(sectionArray(counter)) & "'")
        Next

    End Sub
    ''' <summary>
    ''' Each posted SubmissionID has the form FormID||UserID, as built by ADM_Forms_Submissions. One
    ''' statement deletes all of that user's answers to that form, across every one of their
    ''' submissions.
    ''' </summary>
    Public Sub ADM_Forms_Submissions_Delete()

        Dim answerArray() As String = Nothing
        Dim submissionArray() As String = Nothing

        submissionArray = Split(component.Request("SubmissionID", True), ",")
        For counter As Integer = 0 To UBound(submissionArray)
            answerArray = Split(submissionArray(counter), "||")
            ' Guarantees that index 1 exists: a value without "||", such as "12", becomes "12" and
            ' Nothing instead of causing an index error.
            ReDim Preserve answerArray(1)
            control.ExecuteSQL(0, "DELETE FROM FormAnswers WHERE FormID='" & component.FixWord(answerArray(0)) & "' AND UserID='" & component.FixWord(answerArray(1)) & "'")
        Next

    End Sub
    ''' <summary>
    ''' Accepts only a bare file name. Null or empty is rejected, and so is any character from
    ''' Path.GetInvalidFileNameChars, which on Windows includes \, / and :. A name made only of
    ''' dots, such as "." or "..", leaves nothing after trimming dots and is rejected too. Example:
    ''' "report.pdf" passes, while "..\report.pdf" and ".." fail.
    ''' </summary>
    Private Function IsPlainFileName(ByVal fileName As String) As Boolean
        If String.IsNullOrEmpty(fileName) Then Return False
        If fileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Return fileName.Trim("."c) <> ""
    End Function

End Class
