Option Strict Off
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class clsElearning

    ''' <summary>
    ''' Builds the student's exam page as two HTML tables: first the exams open today that the user
    ''' has no grade row for, then the exams the user has an approved grade for. Each section looks
    ''' up the user's active student row on its own and uses the CourseID of the first row only. If
    ''' the user has no active student row, that section emits nothing at all, not even its
    ''' empty-list message.
    ''' </summary>
    Public Function USR_ELearn_Exams() As String
        Dim sSource As New StringBlock
        Dim PageData As String

        Dim iRow As Integer

        iRow = 0

        component.RequireLogin("2")

        Dim rsStudent As New DataSet
        Dim rsCourseExams As New DataSet
        Dim rsGrade As New DataSet

        rsStudent = control.ExecuteSQL(1, "SELECT * FROM ELearnStudents WHERE UserID='" & component.Session_User_ID & "' AND Active='1'")

        If rsStudent.Tables(0).Rows.Count > 0 Then
            ' Today's date, formatted with Format_Date style 6, is checked against both StartDate
            ' and EndDate with inclusive bounds, so an exam whose EndDate equals today is still
            ' listed.
            rsCourseExams = control.ExecuteSQL(1, "SELECT * FROM ELearnExams WHERE CourseID='" & component.openNull(rsStudent.Tables(0).Rows(0).Item("CourseID"), False) & "' AND StartDate <= '" & component.Format_Date(Now(), 6) & "' AND EndDate >= '" & component.Format_Date(Now(), 6) & "' ORDER BY ExamName")

            If rsCourseExams.Tables(0).Rows.Count = 0 Then
                ' Shown only when the course has no exam in today's window; if every open exam
                ' already has a grade row, an empty table with just its header row is drawn
                ' instead.
                sSource.Send("<p class=""errorMsg"">" & component.LangText("There currently aren't any exams due.", True) & "</p>")
            Else
                sSource.Send(component.startTable(GetModuleID))

                sSource.Send(component.drawTitleBar("Exams that are Due", "3", "", True, "", True))

                sSource.Send(component.startRow())
                sSource.Send(component.drawColumn(1, 0, "Exam Name", True, "", 0, "", "", "", "", True))
                sSource.Send(component.drawColumn(2, 0, "Description", True, "", 0, "", "", "", "", True))
                sSource.Send(component.drawColumn(3, 0, "End Date", True, "", 0, "", "", "", "", True))
                sSource.Send(component.endRow())

                ' Any grade row for this user hides the exam, approved or not. An exam that has
                ' been submitted but not yet approved therefore drops out of this table and stays
                ' out of the second table until Approved is '1'.
                For Each objRow As DataRow In rsCourseExams.Tables(0).Rows
                    rsGrade = control.ExecuteSQL(1, "SELECT * FROM ELearnExamGrades WHERE UserID='" & component.Session_User_ID & "' AND ExamID='" & component.openNull(objRow.Item("ExamID"), False) & "'")

                    If rsGrade.Tables(0).Rows.Count = 0 Then
                        ' iRow counts only the rows actually drawn and is handed to drawColumn,
                        ' while the header row uses 0. Hidden exams leave no gap: if the second of
                        ' three exams is graded, the rows drawn are numbered 1 and 2.
                        iRow += 1
                        sSource.Send(component.startRow())
                        ' The link passes both ExamID and CourseID to the TakeExam action, and the
                        ' exam name is the link text.
                        sSource.Send(component.drawColumn(1, iRow, component.insHref("elearning.aspx?DoAction=TakeExam&ExamID=" & component.openNull(objRow.Item("ExamID"), False) & "&CourseID=" & component.openNull(objRow.Item("CourseID"), False), component.openNull(objRow.Item("ExamName"), False), "", False, "", "", "", "", "", True, ""), False, "", 0, "", "", "", "", True, ""))
                        sSource.Send(component.drawColumn(2, iRow, component.openNull(objRow.Item("Description"), False), False, "", 0, "", "", "", "", True))
                        sSource.Send(component.drawColumn(3, iRow, component.openNull(objRow.Item("EndDate"), False), False, "", 0, "", "", "", "", True))
                        sSource.Send(component.endRow())
                    End If
                    ' rsGrade is reassigned on the next pass, so each result set is disposed
                    ' inside the loop rather than once at the end.
                    rsGrade.Dispose()
                Next
                ' The trailing line break separates this table from the graded-exams table that
                ' follows.
                sSource.Send(component.endTable & "<br/>")
            End If
            rsCourseExams.Dispose()
        End If
        rsStudent.Dispose()

        ' rsStudent was disposed above, so it is queried again before its first row is read.
        rsStudent = control.ExecuteSQL(1, "SELECT * FROM ELearnStudents WHERE UserID='" & component.Session_User_ID & "' AND Active='1'")

        If rsStudent.Tables(0).Rows.Count > 0 Then
            ' Unlike the first query, this one has no date filter, so exams past their EndDate
            ' still appear once they are graded.
            rsCourseExams = control.ExecuteSQL(1, "SELECT * FROM ELearnExams WHERE CourseID='" & component.openNull(rsStudent.Tables(0).Rows(0).Item("CourseID"), False) & "' ORDER BY ExamName")

            If rsCourseExams.Tables(0).Rows.Count = 0 Then
                ' Shown only when the course has no exams at all. A course that has exams but no
                ' approved grades gets an empty table with only its header row.
                sSource.Send("<p class=""errorMsg"">" & component.LangText("There currently aren't any graded exams.", True) & "</p>")
            Else
                ' Resets the counter so numbering in this table starts again at 1 rather than
                ' continuing from the first table.
                iRow = 0
                sSource.Send(component.startTable(GetModuleID))

                sSource.Send(component.drawTitleBar("Exams You Took", "3", "", True, "", True))

                sSource.Send(component.startRow())
                sSource.Send(component.drawColumn(1, 0, "Exam Name", True, "", 0, "", "", "", "", True))
                sSource.Send(component.drawColumn(2, 0, "Notes", True, "", 0, "", "", "", "", True))
                sSource.Send(component.drawColumn(3, 0, "Grade", True, "", 0, "", "", "", "", True))
                sSource.Send(component.endRow())

                For Each objRow As DataRow In rsCourseExams.Tables(0).Rows
                    rsGrade = control.ExecuteSQL(1, "SELECT * FROM ELearnExamGrades WHERE UserID='" & component.Session_User_ID & "' AND Approved='1' AND ExamID='" & component.openNull(objRow.Item("ExamID"), False) & "'")

                    ' When several approved grade rows match, the notes and grade come from the
                    ' first row only.
                    If rsGrade.Tables(0).Rows.Count > 0 Then
                        iRow += 1
                        sSource.Send(component.startRow())
                        sSource.Send(component.drawColumn(1, iRow, component.insHref("elearning.aspx?DoAction=ViewExam&ExamID=" & component.openNull(objRow.Item("ExamID"), False) & "&CourseID=" & component.openNull(objRow.Item("CourseID"), False), component.openNull(objRow.Item("ExamName"), False), "", False, "", "", "", "", "", True, ""), False, "", 0, "", "", "", "", True, ""))
                        If component.openNull(rsGrade.Tables(0).Rows(0).Item("UserNotes"), False) <> "" Then
                            ' UserNotes are HTML-encoded before display, while exam names and
                            ' descriptions elsewhere in this method are passed through as stored.
                            sSource.Send(component.drawColumn(2, iRow, HttpUtility.HtmlEncode(component.openNull(rsGrade.Tables(0).Rows(0).Item("UserNotes"), False)), False, "", 0, "", "", "", "", True))
                        Else
                            sSource.Send(component.drawColumn(2, iRow, component.LangText("N/A", True), False, "", 0, "", "", "", "", True))
                        End If
                        ' A percent sign is appended to the stored grade text, so a stored 85
                        ' shows as "85%".
                        sSource.Send(component.drawColumn(3, iRow, component.openNull(rsGrade.Tables(0).Rows(0).Item("Grade"), False) & "%", False, "", 0, "", "", "", "", True))
                        sSource.Send(component.endRow())
                    End If
                    rsGrade.Dispose()
                Next
                sSource.Send(component.endTable)
            End If
            rsCourseExams.Dispose()
        End If
        rsStudent.Dispose()

        Return sSource.HTMLsource
    End Function

    ''' <summary>
    ''' Lists each question of the exam given by the ExamID request value, run through FixWord, next
    ''' to the current user's stored answer. A question is drawn only if an answer row exists for
    ''' it, so unanswered questions are omitted. If the exam has no questions, the method returns an
    ''' empty string.
    ''' </summary>
    Public Function USR_ELearn_Exams_View() As String
        Dim sSource As New StringBlock
        Dim PageData As String

        Dim iRow As Integer

        iRow = 0

        component.RequireLogin("2")

        Dim rsQuestions As New DataSet
        Dim rsAnswers As DataSet
        ' Sorting by QuestionNo fixes the display order, and that QuestionNo is shown in the first
        ' column.
        rsQuestions = control.ExecuteSQL(1, "SELECT * FROM ELearnExamQuestions WHERE ExamID='" & component.FixWord(component.Request("ExamID", True)) & "' ORDER BY QuestionNo")

        If rsQuestions.Tables(0).Rows.Count > 0 Then
            sSource.Send(component.startTable(GetModuleID))

            sSource.Send(component.drawTitleBar("View Exam", "3", "", True, "", True))

            sSource.Send(component.startRow())
            sSource.Send(component.drawColumn(1, 0, "#", True, "", 0, "", "", "", "", True))
            sSource.Send(component.drawColumn(2, 0, "Question", True, "", 0, "", "", "", "", True))
            sSource.Send(component.drawColumn(3, 0, "Answer", True, "", 0, "", "", "", "", True))
            sSource.Send(component.endRow())

            ' This empty DataSet is replaced by the first query inside the loop; every later
            ' result set is disposed at the end of its own pass.
            rsAnswers = New DataSet
            For Each objRow As DataRow In rsQuestions.Tables(0).Rows
                rsAnswers = control.ExecuteSQL(1, "SELECT * FROM ELearnExamUsers WHERE UserID='" & component.Session_User_ID & "' AND ExamID='" & component.FixWord(component.Request("ExamID", True)) & "' AND QuestionID='" & component.openNull(objRow.Item("QuestionID"), False) & "'")

                If rsAnswers.Tables(0).Rows.Count > 0 Then
                    iRow += 1
                    sSource.Send(component.startRow())
                    sSource.Send(component.drawColumn(1, iRow, component.openNull(objRow.Item("QuestionNo"), False), False, "", 0, "", "", "", "", True))
                    ' Val reads the leading number of CorrectAnswer, so only a value of 2 prefixes
                    ' "X - " to the question header. Any other value, including empty or
                    ' non-numeric text, which Val reads as 0, shows the header unchanged.
                    If Val(component.openNull(rsAnswers.Tables(0).Rows(0).Item("CorrectAnswer"), False)) = 2 Then
                        sSource.Send(component.drawColumn(2, iRow, "X - " & component.openNull(objRow.Item("QuestionHeader"), False), False, "", 0, "", "", "", "", True))
                    Else
                        sSource.Send(component.drawColumn(2, iRow, component.openNull(objRow.Item("QuestionHeader"), False), False, "", 0, "", "", "", "", True))
                    End If
                    ' The user's answer is HTML-encoded, while QuestionHeader and QuestionNo are
                    ' written as stored.
                    sSource.Send(component.drawColumn(3, iRow, HttpUtility.HtmlEncode(component.openNull(rsAnswers.Tables(0).Rows(0).Item("Answer"), False)), False, "", 0, "", "", "", "", True))
                    sSource.Send(component.endRow())
                End If
                rsAnswers.Dispose()
            Next
            sSource.Send(component.endTable)
        End If
        ' rsQuestions is disposed whether or not any rows were found, because the disposal sits
        ' outside the If block.
        rsQuestions.Dispose()


        Return sSource.HTMLsource
    End Function

End Class
