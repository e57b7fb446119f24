Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Mail
Imports System.IO
Imports System.Security.Cryptography
Imports System.Drawing

Partial Public Class clsElearning

#Region "Exams - Admin"

    ''' <summary>
    ''' Builds the admin pages for grading one student's exam answers and one student's homework
    ''' submission, and reads every identifier from the request. The exam grader walks the exam's
    ''' questions in QuestionNo order and pairs each one with the student's stored answer. It emits
    ''' a form that posts back with DoAction=SaveExamGrade and holds one dropdown for each answered
    ''' question, named by that answer row's EUserID. The assignment grader runs in two passes on
    ''' the same page: the first call shows the submission with Grade and notes inputs, and the post
    ''' back with DoAction=SaveGradeAssignment writes those inputs to ELearnHomeUsers and returns
    ''' ADM_ELearn_Assignment_Modify's HTML instead. Both collect their markup in a StringBlock and
    ''' return its HTMLsource.
    ''' </summary>
    Public Function ADM_ELearn_Exam_Grade() As String
        Dim StrBlk As New StringBlock
        Dim strOutput, sql As String
        Dim rstBlock As DataSet
        Dim rstExam, rstQuestion As DataSet
        Dim dr As DataRow
        Dim blnSelected1, blnSelected2, blnSelected3 As String

        blnSelected1 = ""
        blnSelected2 = ""
        blnSelected3 = ""
        sql = ""


        'grade each question
        rstBlock = New DataSet
        ' Questions come back in QuestionNo order, so the grading rows below follow the exam's
        ' numbering; this first query also decides whether a form is drawn at all.
        sql = "SELECT * FROM ELearnExamQuestions WHERE ExamID='" & component.FixWord(component.Request("ExamID", True)) & "' ORDER BY QuestionNo"
        rstBlock = control.ExecuteSQL(1, sql)

        ' Reached when the exam has no question rows; only the message is written and no form is
        ' drawn.
        If rstBlock.Tables(0).Rows.Count = 0 Then
            StrBlk.Send("<p class=""errorMsg"">" & component.LangText("No students have taken this exam.", True) & "</p>")
        Else
            ' The hidden UserID, ExamID and CourseID carry this page's request values into the
            ' SaveExamGrade post, so the save request names the same student, exam and course.
            StrBlk.Send(component.startForm("/cwadmin/admelearning.aspx?DoAction=SaveExamGrade&PortalID=" & component.intPortalID, "frmGradeExam", "post"))
            StrBlk.Send(component.insHidden("UserID", component.Request("UserID", True)))
            StrBlk.Send(component.insHidden("ExamID", component.Request("ExamID", True)))
            StrBlk.Send(component.insHidden("CourseID", component.Request("CourseID", True)))

            StrBlk.Send("<table width=""90%"" align=""center"" class=""Table"">")
            StrBlk.Send("<tr class=""TableTitle"">")
            StrBlk.Send("<td colspan=""5"" align=""center""><b>" & component.LangText("Grade Exam", True) & "</b></td>")
            StrBlk.Send("</tr><tr class=""TableHeader"">")

            StrBlk.Send("<td width=""5"" align=""center"" valign=""top"">&nbsp;</td>")
            StrBlk.Send("<td width=""15"" valign=""top""><b>#</b></td>")
            StrBlk.Send("<td valign=""top""><b>" & component.LangText("Question", True) & "</b></td>")
            StrBlk.Send("<td valign=""top""><b>" & component.LangText("Answer", True) & "</b></td>")
            StrBlk.Send("<td valign=""top""><b>" & component.LangText("Grade", True) & "</b></td>")
            StrBlk.Send("</tr>")

            rstExam = New DataSet
            rstQuestion = New DataSet
            For Each dr In rstBlock.Tables(0).Rows
                ' The answer table's QuestionNo column is matched against the question's
                ' QuestionID, not its QuestionNo; a question with no answer row for this student
                ' is skipped and produces no table row.
                sql = "SELECT * FROM ELearnExamUsers WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND ExamID='" & component.FixWord(component.Request("ExamID", True)) & "' AND QuestionNo='" & component.openNull(dr("QuestionID"), True) & "'"
                rstExam = control.ExecuteSQL(1, sql)

                If rstExam.Tables(0).Rows.Count > 0 Then
                    rstQuestion = New DataSet

                    ' Reads the same question again by ExamID and QuestionID to get RightAnswer,
                    ' header and footer; if no row comes back, the answer is skipped as well.
                    sql = "SELECT * FROM ELearnExamQuestions WHERE ExamID='" & component.FixWord(component.Request("ExamID", True)) & "' AND QuestionID='" & component.openNull(dr("QuestionID"), True) & "'"
                    rstQuestion = control.ExecuteSQL(1, sql)

                    If rstQuestion.Tables(0).Rows.Count > 0 Then
                        StrBlk.Send("<tr class=""TableBody1"">")
                        ' A non-empty RightAnswer, entered in ADM_ELearn_Question_Modify, marks
                        ' the row with the star that the note under the form explains.
                        If component.openNull(rstQuestion.Tables(0).Rows(0)("RightAnswer"), False) <> "" Then
                            StrBlk.Send("<td width=""5"" align=""center"" valign=""top""><b>*</b></td>")
                        Else
                            StrBlk.Send("<td width=""5"" align=""center"" valign=""top"">&nbsp;</td>")
                        End If
                        StrBlk.Send("<td width=""15"" valign=""top""><b>" & component.openNull(dr("QuestionNo"), False) & "</b></td>")
                        ' Header and footer are joined with a space and written as stored, while
                        ' the student's answer on the next line is HTML-encoded.
                        StrBlk.Send("<td valign=""top"">" & component.openNull(rstQuestion.Tables(0).Rows(0)("QuestionHeader"), False) & " " & component.openNull(rstQuestion.Tables(0).Rows(0)("QuestionFooter"), False) & "</td>")
                        StrBlk.Send("<td valign=""top"">" & HttpUtility.HtmlEncode(component.openNull(rstExam.Tables(0).Rows(0)("Answer"), False)) & "</td>")
                        ' Each dropdown is named by the answer row's EUserID, so the posted form
                        ' carries one field per answered question, keyed by that ID, with value 1,
                        ' 2 or 3.
                        StrBlk.Send("<td valign=""top""><select name=""" & component.openNull(rstExam.Tables(0).Rows(0)("EUserID"), False) & """ class=""Dropdown"">")
                        ' The flags are reset for every question so that one row's selection does
                        ' not carry over to the next.
                        blnSelected1 = ""
                        blnSelected2 = ""
                        blnSelected3 = ""
                        ' CorrectAnswer maps 1 to Correct, 2 to Incorrect and 3 to Not Graded, so
                        ' a stored "2" selects Incorrect. An empty or other value gives Val 0, no
                        ' option is marked, and the browser shows the first option, Correct.
                        If Val(component.openNull(rstExam.Tables(0).Rows(0)("CorrectAnswer"), False)) = 1 Then
                            blnSelected1 = " selected=""selected"""
                        End If
                        If Val(component.openNull(rstExam.Tables(0).Rows(0)("CorrectAnswer"), False)) = 2 Then
                            blnSelected2 = " selected=""selected"""
                        End If
                        If Val(component.openNull(rstExam.Tables(0).Rows(0)("CorrectAnswer"), False)) = 3 Then
                            blnSelected3 = " selected=""selected"""
                        End If
                        StrBlk.Send("<option value=""1""" & blnSelected1 & ">" & component.LangText("Correct", True) & "</option>")
                        StrBlk.Send("<option value=""2""" & blnSelected2 & ">" & component.LangText("Incorrect", True) & "</option>")
                        StrBlk.Send("<option value=""3""" & blnSelected3 & ">" & component.LangText("Not Graded", True) & "</option>")
                        StrBlk.Send("</select></td>")
                        StrBlk.Send("</tr>")
                    End If
                    ' rstQuestion is disposed only inside the answered branch, where it was
                    ' filled; rstExam is disposed for every question.
                    rstQuestion.Dispose()
                End If
                rstExam.Dispose()
            Next


            ' The notes box appears only when an ELearnExamGrades row already exists for this user
            ' and exam; otherwise no UserNotes field is posted.
            sql = "SELECT * FROM ELearnExamGrades WHERE ExamID='" & component.FixWord(component.Request("ExamID", True)) & "' AND UserID='" & component.FixWord(component.Request("UserID", True)) & "'"
            rstExam = control.ExecuteSQL(1, sql)
            If rstExam.Tables(0).Rows.Count > 0 Then
                StrBlk.Send("<tr class=""TableBody1"">")
                StrBlk.Send("<td colspan=""5""><b>" & component.LangText("User Notes", True) & "</b><br/>")
                StrBlk.Send(component.insTextarea("UserNotes", "200", "70", component.openNull(rstExam.Tables(0).Rows(0)("UserNotes"), False), "") & "</td>")
                StrBlk.Send("</tr>")
            End If
            rstExam.Dispose()

            StrBlk.Send("<tr class=""TableBody1"">")
            StrBlk.Send("<td colspan=""5"" align=""center"">")
            StrBlk.Send(component.InsButton("Cancel", "javascript:history.back(1)", "", "") & " ")
            ' Save calls the client-side Verify() function instead of submitting the form
            ' directly.
            StrBlk.Send(component.InsButton("Save", "javascript:Verify()", "", "") & "</td>")
            StrBlk.Send("</tr></table>")

            StrBlk.Send(component.endForm())

            ' The star note is printed whenever the form is drawn, even when no row carries a
            ' star.
            StrBlk.Send("<p align=""center""><b>* " & component.LangText("This answer has automatically been graded.", True) & "</b></p>")

        End If
        rstBlock.Dispose()

        strOutput = StrBlk.HTMLsource

        Return strOutput
    End Function

#End Region


#Region "Assignments - Admin"

    Function ADM_ELearn_Assignment_Grade() As String
        Dim StrBlk As New StringBlock
        Dim rst As DataSet
        Dim strOutput As String

        ' The form below posts back to this same method, and the DoAction value decides whether it
        ' saves or shows.
        If component.Request("DoAction", True) = "SaveGradeAssignment" Then

            ' Writes the posted Grade and HomeNotes onto the one submission named by HUserID.
            ' Grade is stored exactly as typed, and USR_ELearn_Homework later shows it with a
            ' percent sign appended.
            control.ExecuteSQL(0, "UPDATE ELearnHomeUsers SET Grade='" & component.FixWord(component.Request("Grade", True)) & "',HomeNotes='" & component.FixWord(component.Request("HomeNotes", True)) & "' WHERE HUserID='" & component.FixWord(component.Request("HUserID", True)) & "'")
            ' After saving, the method returns ADM_ELearn_Assignment_Modify's HTML in place of the
            ' grading form.
            StrBlk.Send(ADM_ELearn_Assignment_Modify())

            strOutput = StrBlk.HTMLsource
            Return strOutput
        End If


        rst = New DataSet
        ' Joins the submission to Members for the username and adds a FileName column from
        ' Upload_SQL_Select keyed by E.HUserID. USR_ELearn_Homework_Submit saves the upload record
        ' under that same ID.
        rst = control.ExecuteSQL(1, "SELECT E.*,M.Username," & component.Upload_SQL_Select("E.HUserID", GetModuleID, "1", "FileName", "M.UserID") & " FROM ELearnHomeUsers AS E,Members AS M WHERE E.UserID=M.UserID AND E.HUserID='" & component.FixWord(component.Request("HUserID", True)) & "'")
        ' An HUserID with no matching submission yields only the error line.
        If rst.Tables(0).Rows.Count = 0 Then
            StrBlk.Send("<p class=""errorMsg"">" & component.LangText("Invalid Assignment", True) & "</p>")
        Else
            ' HUserID must round-trip because the UPDATE above keys on it; UserID, HomeID and
            ' CourseID are passed along unchanged.
            StrBlk.Send(component.startForm("/cwadmin/admelearning.aspx?DoAction=SaveGradeAssignment&PortalID=" & component.intPortalID, "frmAssignment", "post"))
            StrBlk.Send(component.insHidden("UserID", component.Request("UserID", True)))
            StrBlk.Send(component.insHidden("HomeID", component.Request("HomeID", True)))
            StrBlk.Send(component.insHidden("HUserID", component.Request("HUserID", True)))
            StrBlk.Send(component.insHidden("CourseID", component.Request("CourseID", True)))

            StrBlk.Send("<table align=""center"" class=""Table"">")
            StrBlk.Send("<tr class=""TableTitle"">")
            StrBlk.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Grade Assignment", True) & "</b></td>")
            StrBlk.Send("</tr><tr class=""TableBody1"">")
            StrBlk.Send("<td valign=""top""><b>" & component.LangText("File Name", True) & "</b></td>")
            ' The stored file name is URL-encoded for the download_file.aspx query, which names
            ' AttachmentDir as the directory, and is also used as the link text.
            StrBlk.Send("<td valign=""top"">" & component.insHref("/cwadmin/download_file.aspx?Dir=AttachmentDir&Name=" & clsEncoding.UrlEncode(component.openNull(rst.Tables(0).Rows(0)("FileName"), False)), component.openNull(rst.Tables(0).Rows(0)("FileName"), False), "", False, "", "", "", "", "", True, "") & "</td>")
            StrBlk.Send("</tr><tr class=""TableBody1"">")
            StrBlk.Send("<td valign=""top""><b>" & component.LangText("Username", True) & "</b></td>")
            StrBlk.Send("<td valign=""top"">" & HttpUtility.HtmlEncode(component.openNull(rst.Tables(0).Rows(0)("Username"), False)) & "</td>")
            StrBlk.Send("</tr><tr class=""TableBody1"">")
            StrBlk.Send("<td valign=""top""><b>" & component.LangText("Grade", True) & "</b></td>")
            StrBlk.Send("<td valign=""top"">" & component.insTextbox("Grade", "100", "10", component.openNull(rst.Tables(0).Rows(0)("Grade"), False), "Textbox", "", "", "", "", "") & "</td>")
            StrBlk.Send("</tr><tr class=""TableBody1"">")
            StrBlk.Send("<td colspan=""2""><b>" & component.LangText("User Notes", True) & "</b><br/>")
            StrBlk.Send(component.insTextarea("HomeNotes", "200", "70", component.openNull(rst.Tables(0).Rows(0)("HomeNotes"), False), "") & "</td>")
            StrBlk.Send("</tr><tr class=""TableBody1"">")
            StrBlk.Send("<td colspan=""2"" align=""center"">")
            StrBlk.Send(component.InsButton("Cancel", "javascript:history.back(1)", "", "") & " ")
            ' Save submits frmAssignment straight away, with no Verify() step like the one on the
            ' exam form.
            StrBlk.Send(component.InsButton("Save", "javascript:document.frmAssignment.submit()", "", ""))
            StrBlk.Send("</tr></table>")

            StrBlk.Send(component.endForm())
        End If
        rst.Dispose()

        strOutput = StrBlk.HTMLsource
        Return strOutput
    End Function


#End Region

End Class
