Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web

Partial Public Class clsElearning

    ''' <summary>
    ''' Renders an exam as an HTML form for the logged-in user, or grades and stores a submitted
    ''' attempt, for the exam named by the ExamID request value. When DoAction is SaveExam, it
    ''' refuses an exam the user already has answer rows for. Otherwise it walks the exam's
    ''' questions in QuestionNo order, compares each posted answer with the stored RightAnswer,
    ''' writes one ELearnExamUsers row per question and one ELearnExamGrades row, then redirects
    ''' with ExamSuccessfull. The ExamSuccessfull and ExamExists values only produce a status
    ''' message; any other value renders the question table inside a form that posts back with
    ''' SaveExam. The ELearnExamUsers rows for this user and exam are the shared state both paths
    ''' check, so an exam can be submitted once per user. All markup is accumulated in a StringBlock
    ''' and returned as a string.
    ''' </summary>
    Function USR_ELearn_Exams_Take() As String
        Dim tmpStr As String
        ' Collects every HTML fragment for the response; its HTMLsource becomes the return value
        ' on each display branch.
        Dim strBlock As New StringBlock
        Dim uQuestID As String
        ' Per-question outcome written to the CorrectAnswer column: 1 when the posted answer
        ' matches RightAnswer, 2 when it does not, 3 when the question has no RightAnswer to
        ' compare against.
        Dim tmpQuestionType As Long
        Dim tmpExamNumRight As Long
        Dim tmpExamNumWrong As Long
        Dim tmpExamGrade As Long
        ' Despite its name, this counts questions whose RightAnswer is empty, which cannot be
        ' scored automatically; any non-zero count makes the grade row unapproved.
        Dim tmpExamNumQuestsFilled As Long
        Dim tmpExamNumQuests As Long
        ' Counts every question of the exam, scorable or not, and is the divisor of the grade, so
        ' unscorable questions lower the percentage.
        Dim tmpFilledIn As Long
        ' Value stored in the Approved column: 1 only when every question had a RightAnswer,
        ' otherwise 0.
        Dim tmpExam As Long
        Dim MyDataSet As DataSet
        Dim MyDataSet2 As DataSet
        Dim MyDataRow As DataRow
        Dim MyDataRow2 As DataRow

        uQuestID = ""

        tmpQuestionType = 0
        tmpExamNumQuestsFilled = 0
        tmpExamGrade = 0
        tmpExamNumRight = 0
        tmpExamNumWrong = 0
        tmpExamNumQuests = 0
        tmpFilledIn = 0
        tmpExam = 0

        ' Runs before either branch, so Session_User_ID used in every query below comes from a
        ' session that has passed this login requirement.
        component.RequireLogin("2")

        MyDataSet = New DataSet
        MyDataSet2 = New DataSet

        ' Save path, reached when the form built further down is posted back.
        If component.Request("DoAction", True) = "SaveExam" Then

            ' Any existing answer row for this user and exam means the exam was already submitted,
            ' so grading is skipped and the user is sent to the ExamExists message instead of
            ' getting duplicate rows.
            MyDataSet = control.ExecuteSQL(1, "SELECT * FROM ELearnExamUsers WHERE UserID='" & component.Session_User_ID & "' AND ExamID='" & component.FixWord(component.Request("ExamID", True)) & "'")
            If MyDataSet.Tables(0).Rows.Count > 0 Then
                component.Redirect("elearning.aspx?DoAction=ExamExists")
            Else
                ' Same query and ordering as the rendering path, so the questions are walked in
                ' the same order they were shown.
                MyDataSet2 = control.ExecuteSQL(1, "SELECT * FROM ELearnExamQuestions WHERE ExamID='" & component.FixWord(component.Request("ExamID", True)) & "' ORDER BY QuestionNo,QuestionID")
                For Each MyDataRow In MyDataSet2.Tables(0).Rows

                    uQuestID = component.openNull(MyDataRow.Item("QuestionID"))

                    ' Incremented for every question, including ones without a RightAnswer.
                    tmpFilledIn = tmpFilledIn + 1

                    ' Only questions with a stored RightAnswer are scored; the rest fall to type
                    ' 3.
                    If component.openNull(MyDataRow.Item("RightAnswer")) <> "" Then
                        ' Each input on the form is built with the question's QuestionID as its
                        ' first argument, and the posted value is looked up by that same
                        ' QuestionID. Comparison is case-insensitive, so "Paris" matches "paris".
                        ' For radio questions the posted value is the answer text itself, so
                        ' RightAnswer must hold the full option text rather than a letter. A
                        ' question left blank posts nothing and, since RightAnswer is non-empty
                        ' here, counts as wrong.
                        If LCase(HttpContext.Current.Request.Item(component.openNull(MyDataRow.Item("QuestionID")))) = LCase(component.openNull(MyDataRow.Item("RightAnswer"))) Then
                            tmpExamNumRight = tmpExamNumRight + 1
                            tmpQuestionType = 1
                        Else
                            tmpExamNumWrong = tmpExamNumWrong + 1
                            tmpQuestionType = 2
                        End If
                    Else
                        tmpExamNumQuestsFilled = tmpExamNumQuestsFilled + 1
                        tmpQuestionType = 3
                    End If

                    ' One row per question, with a fresh GetIdentity key, the raw posted answer
                    ' passed through FixWord, and the outcome code. These rows are what the
                    ' existence checks on both paths look for.
                    control.ExecuteSQL(0, "INSERT INTO ELearnExamUsers (EUserID, UserID, ExamID, QuestionID, Answer, CorrectAnswer) VALUES('" & GetIdentity() & "','" & component.Session_User_ID & "', '" & component.FixWord(component.Request("ExamID", True)) & "', '" & uQuestID & "', '" & component.FixWord(HttpContext.Current.Request.Item(uQuestID)) & "', '" & tmpQuestionType & "')")

                Next
                MyDataSet2.Dispose()

                ' Right answers divided by all questions, as a percentage. VB's / yields a Double,
                ' and storing it in a Long rounds to the nearest whole number, with halves going
                ' to the even neighbour. Example: 8 questions, 5 right, 2 wrong, 1 without
                ' RightAnswer gives 5 / 8 * 100 = 62.5, stored as 62.
                tmpExamGrade = tmpExamNumRight / tmpFilledIn * 100

                ' With the example above one question lacked a RightAnswer, so Approved is written
                ' as 0; a fully scorable exam is written as 1.
                If tmpExamNumQuestsFilled = 0 Then
                    tmpExam = 1
                Else
                    tmpExam = 0
                End If

                ' Grade and Approved go in unquoted-versus-quoted as built here; Approved is
                ' concatenated without quotes, as a number.
                control.ExecuteSQL(0, "INSERT INTO ELearnExamGrades (GradeID, ExamID, UserID, Grade, Approved) VALUES('" & GetIdentity() & "','" & component.FixWord(component.Request("ExamID", True)) & "', '" & component.Session_User_ID & "', '" & tmpExamGrade & "', " & tmpExam & ")")

                ' The DoAction value here must match the check on the display branch below
                ' exactly, including its spelling.
                component.Redirect("elearning.aspx?DoAction=ExamSuccessfull")

            End If
            MyDataSet.Dispose()

        End If

        ' Status pages reached through the redirects above; they render only a message and no
        ' form.
        If component.Request("DoAction", True) = "ExamSuccessfull" Then
            strBlock.Send("<p class=""successMsg"">" & component.LangText("You have successfully took an exam.") & "</p>")
            tmpStr = strBlock.HTMLsource
        ElseIf component.Request("DoAction", True) = "ExamExists" Then
            strBlock.Send("<p class=""errorMsg"">" & component.LangText("You have already took this exam.") & "</p>")
            tmpStr = strBlock.HTMLsource
        Else

            ' Render path repeats the already-submitted check, so a user who has answer rows sees
            ' the error message instead of the form.
            MyDataSet = control.ExecuteSQL(1, "SELECT * FROM ELearnExamUsers WHERE ExamID='" & component.FixWord(component.Request("ExamID", True)) & "' AND UserID='" & component.Session_User_ID & "'")
            If MyDataSet.Tables(0).Rows.Count = 0 Then

                ' Questions are ordered by QuestionNo, with QuestionID breaking ties, matching the
                ' save loop.
                MyDataSet2 = control.ExecuteSQL(1, "SELECT * FROM ELearnExamQuestions WHERE ExamID='" & component.FixWord(component.Request("ExamID", True)) & "' ORDER BY QuestionNo,QuestionID")
                ' An exam with no questions emits no form at all, and the user gets no message on
                ' this branch.
                If MyDataSet2.Tables(0).Rows.Count > 0 Then

                    ' The form name given here is the one the submit button's script refers to,
                    ' and the action routes the post into the SaveExam branch.
                    strBlock.Send(component.startForm("elearning.aspx?DoAction=SaveExam", "frmSubmitExam"))
                    ' Carries ExamID into the post so the save branch grades the same exam that
                    ' was displayed.
                    strBlock.Send(component.insHidden("ExamID", component.Request("ExamID", True)))
                    strBlock.Send("<table width=""90%"" border=""0"" align=""center"" cellpadding=""1"" cellspacing=""1"">")
                    For Each MyDataRow2 In MyDataSet2.Tables(0).Rows

                        ' Each QuestionType selects a layout. A value matching none of the
                        ' branches renders nothing for that question, though the spacer row below
                        ' is still added and the save loop still records it.
                        If component.openNull(MyDataRow2.Item("QuestionType")) = "MS" Then

                            strBlock.Send("<tr>")
                            strBlock.Send("<td width=""25"">&nbsp;</td>")
                            strBlock.Send("<td width=""15""><b>" & component.openNull(MyDataRow2.Item("QuestionNo")) & "</b></td>")
                            strBlock.Send("<td colspan=""2"" width=""100%"">" & component.openNull(MyDataRow2.Item("QuestionHeader")) & " (")
                            ' Inline layout: up to five radio options sit inside parentheses
                            ' between QuestionHeader and QuestionFooter in one cell. Empty answer
                            ' slots are skipped. Each option's value is its displayed text.
                            If component.openNull(MyDataRow2.Item("Answer1")) <> "" Then strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer1"))) & " " & component.openNull(MyDataRow2.Item("Answer1")))
                            If component.openNull(MyDataRow2.Item("Answer2")) <> "" Then strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer2"))) & " " & component.openNull(MyDataRow2.Item("Answer2")))
                            If component.openNull(MyDataRow2.Item("Answer3")) <> "" Then strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer3"))) & " " & component.openNull(MyDataRow2.Item("Answer3")))
                            If component.openNull(MyDataRow2.Item("Answer4")) <> "" Then strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer4"))) & " " & component.openNull(MyDataRow2.Item("Answer4")))
                            If component.openNull(MyDataRow2.Item("Answer5")) <> "" Then strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer5"))) & " " & component.openNull(MyDataRow2.Item("Answer5")))
                            strBlock.Send(") " & component.openNull(MyDataRow2.Item("QuestionFooter")) & "</td>")
                            strBlock.Send("</tr>")

                        ElseIf component.openNull(MyDataRow2.Item("QuestionType")) = "MC" Then

                            ' Vertical layout: a header row, then one row per non-empty answer
                            ' slot.
                            strBlock.Send("<tr>")
                            strBlock.Send("<td width=""25"">&nbsp;</td>")
                            strBlock.Send("<td width=""15""><b>" & component.openNull(MyDataRow2.Item("QuestionNo")) & "</b></td>")
                            strBlock.Send("<td colspan=""2"">" & component.openNull(MyDataRow2.Item("QuestionHeader")) & "</td>")
                            strBlock.Send("</tr>")

                            If component.openNull(MyDataRow2.Item("Answer1")) <> "" Then
                                strBlock.Send("<tr>")
                                strBlock.Send("<td width=""25"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">&nbsp;</td>")
                                ' The letters are fixed to slot positions, not renumbered. If
                                ' Answer2 is empty, Answer3 is still labelled C and no B row
                                ' appears.
                                strBlock.Send("<td width=""15"">A</td>")
                                strBlock.Send("<td width=""100%"">")
                                strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer1"))) & " " & component.openNull(MyDataRow2.Item("Answer1")) & "<br/>")
                                strBlock.Send("</td>")
                                strBlock.Send("</tr>")
                            End If

                            If component.openNull(MyDataRow2.Item("Answer2")) <> "" Then
                                strBlock.Send("<tr>")
                                strBlock.Send("<td width=""25"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">B</td>")
                                strBlock.Send("<td width=""100%"">")
                                strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer2"))) & " " & component.openNull(MyDataRow2.Item("Answer2")) & "<br/>")
                                strBlock.Send("</td>")
                                strBlock.Send("</tr>")
                            End If

                            If component.openNull(MyDataRow2.Item("Answer3")) <> "" Then
                                strBlock.Send("<tr>")
                                strBlock.Send("<td width=""25"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">C</td>")
                                strBlock.Send("<td width=""100%"">")
                                strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer3"))) & " " & component.openNull(MyDataRow2.Item("Answer3")) & "<br/>")
                                strBlock.Send("</td>")
                                strBlock.Send("</tr>")
                            End If

                            If component.openNull(MyDataRow2.Item("Answer4")) <> "" Then
                                strBlock.Send("<tr>")
                                strBlock.Send("<td width=""25"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">D</td>")
                                strBlock.Send("<td width=""100%"">")
                                strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer4"))) & " " & component.openNull(MyDataRow2.Item("Answer4")) & "<br/>")
                                strBlock.Send("</td>")
                                strBlock.Send("</tr>")
                            End If

                            If component.openNull(MyDataRow2.Item("Answer5")) <> "" Then
                                strBlock.Send("<tr>")
                                strBlock.Send("<td width=""25"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">E</td>")
                                strBlock.Send("<td width=""100%"">")
                                strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer5"))) & " " & component.openNull(MyDataRow2.Item("Answer5")) & "<br/>")
                                strBlock.Send("</td>")
                                strBlock.Send("</tr>")
                            End If

                        ElseIf component.openNull(MyDataRow2.Item("QuestionType")) = "SP" Then

                            ' Free-text question with an instruction line under the header; the
                            ' typed word is what gets compared against RightAnswer.
                            strBlock.Send("<tr>")
                            strBlock.Send("<td width=""25"">&nbsp;</td>")
                            strBlock.Send("<td width=""15"" valign=""top""><b>" & component.openNull(MyDataRow2.Item("QuestionNo")) & "</b></td>")
                            strBlock.Send("<td colspan=""2"" width=""100%"">" & component.openNull(MyDataRow2.Item("QuestionHeader")) & "<br/><i>" & component.LangText("Type the mispelled word in the text field, if any.") & "</i></td>")
                            strBlock.Send("</tr><tr>")
                            strBlock.Send("<td colspan=""3"">&nbsp;</td>")
                            ' The numeric arguments to insTextbox differ between the text-entry
                            ' types (SP, ABV1, ABV2, FB); all of them take QuestionID as the first
                            ' argument so the save loop can read the value back.
                            strBlock.Send("<td width=""100%"">" & component.insTextbox(component.openNull(MyDataRow2.Item("QuestionID")), "250", "25", "", "Textbox") & "</td>")
                            strBlock.Send("</tr>")

                        ElseIf component.openNull(MyDataRow2.Item("QuestionType")) = "ABV1" Then

                            ' Header in the third column and the text field in the fourth, instead
                            ' of a single spanned cell.
                            strBlock.Send("<tr>")
                            strBlock.Send("<td width=""25"">&nbsp;</td>")
                            strBlock.Send("<td width=""15""><b>" & component.openNull(MyDataRow2.Item("QuestionNo")) & "</b></td>")
                            strBlock.Send("<td>" & component.openNull(MyDataRow2.Item("QuestionHeader")) & "</td>")
                            strBlock.Send("<td width=""100%"">" & component.insTextbox(component.openNull(MyDataRow2.Item("QuestionID")), "250", "100", "", "Textbox") & "</td>")
                            strBlock.Send("</tr>")

                        ElseIf component.openNull(MyDataRow2.Item("QuestionType")) = "ABV2" Then

                            ' Same layout as ABV1, with different numeric arguments to insTextbox.
                            strBlock.Send("<tr>")
                            strBlock.Send("<td width=""25"">&nbsp;</td>")
                            strBlock.Send("<td width=""15""><b>" & component.openNull(MyDataRow2.Item("QuestionNo")) & "</b></td>")
                            strBlock.Send("<td>" & component.openNull(MyDataRow2.Item("QuestionHeader")) & "</td>")
                            strBlock.Send("<td width=""100%"">" & component.insTextbox(component.openNull(MyDataRow2.Item("QuestionID")), "120", "10", "", "Textbox") & "</td>")
                            strBlock.Send("</tr>")

                        ElseIf component.openNull(MyDataRow2.Item("QuestionType")) = "FB" Then
                            ' The text field is placed inline between QuestionHeader and
                            ' QuestionFooter, so the blank appears inside the sentence.
                            strBlock.Send("<tr>")
                            strBlock.Send("<td width=""25"">&nbsp;</td>")
                            strBlock.Send("<td width=""15""><b>" & component.openNull(MyDataRow2.Item("QuestionNo")) & "</b></td>")
                            strBlock.Send("<td colspan=""2"" width=""100%"">" & component.openNull(MyDataRow2.Item("QuestionHeader")) & " " & component.insTextbox(component.openNull(MyDataRow2.Item("QuestionID")), "200", "200", "", "Textbox") & " " & component.openNull(MyDataRow2.Item("QuestionFooter")) & "</td>")
                            strBlock.Send("</tr>")

                        ElseIf component.openNull(MyDataRow2.Item("QuestionType")) = "MCB" Then

                            ' Shows the sentence with a drawn blank between header and footer,
                            ' then offers the fill-ins as lettered radio rows like the MC layout.
                            strBlock.Send("<tr>")
                            strBlock.Send("<td width=""25"">&nbsp;</td>")
                            strBlock.Send("<td width=""15""><b>" & component.openNull(MyDataRow2.Item("QuestionNo")) & "</b></td>")
                            strBlock.Send("<td colspan=""2"" width=""100%"">" & component.openNull(MyDataRow2.Item("QuestionHeader")) & " _____________ " & component.openNull(MyDataRow2.Item("QuestionFooter")) & "</td>")
                            strBlock.Send("</tr>")

                            If component.openNull(MyDataRow2.Item("Answer1")) <> "" Then
                                strBlock.Send("<tr>")
                                strBlock.Send("<td width=""25"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">A</td>")
                                strBlock.Send("<td width=""100%"">")
                                strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer1"))) & " " & component.openNull(MyDataRow2.Item("Answer1")) & "<br/>")
                                strBlock.Send("</td>")
                                strBlock.Send("</tr>")
                            End If

                            If component.openNull(MyDataRow2.Item("Answer2")) <> "" Then
                                strBlock.Send("<tr>")
                                strBlock.Send("<td width=""25"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">B</td>")
                                strBlock.Send("<td width=""100%"">")
                                strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer2"))) & " " & component.openNull(MyDataRow2.Item("Answer2")) & "<br/>")
                                strBlock.Send("</td>")
                                strBlock.Send("</tr>")
                            End If

                            If component.openNull(MyDataRow2.Item("Answer3")) <> "" Then
                                strBlock.Send("<tr>")
                                strBlock.Send("<td width=""25"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">C</td>")
                                strBlock.Send("<td width=""100%"">")
                                strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer3"))) & " " & component.openNull(MyDataRow2.Item("Answer3")) & "<br/>")
                                strBlock.Send("</td>")
                                strBlock.Send("</tr>")
                            End If

                            If component.openNull(MyDataRow2.Item("Answer4")) <> "" Then
                                strBlock.Send("<tr>")
                                strBlock.Send("<td width=""25"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">D</td>")
                                strBlock.Send("<td width=""100%"">")
                                strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer4"))) & " " & component.openNull(MyDataRow2.Item("Answer4")) & "<br/>")
                                strBlock.Send("</td>")
                                strBlock.Send("</tr>")
                            End If

                            If component.openNull(MyDataRow2.Item("Answer5")) <> "" Then
                                strBlock.Send("<tr>")
                                strBlock.Send("<td width=""25"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">&nbsp;</td>")
                                strBlock.Send("<td width=""15"">E</td>")
                                strBlock.Send("<td width=""100%"">")
                                strBlock.Send(component.insRadio(component.openNull(MyDataRow2.Item("QuestionID")), component.openNull(MyDataRow2.Item("Answer5"))) & " " & component.openNull(MyDataRow2.Item("Answer5")) & "<br/>")
                                strBlock.Send("</td>")
                                strBlock.Send("</tr>")
                            End If

                        End If

                        ' Spacer row after every question, whatever its type.
                        strBlock.Send("<tr><td>&nbsp;</td></tr>")

                    Next

                    strBlock.Send("<tr>")
                    ' Submits through script by form name, so this name must stay in step with the
                    ' name passed to startForm above.
                    strBlock.Send("<td colspan=""4"" align=""right"">" & component.InsButton("Submit Exam", "javascript:document.frmSubmitExam.submit()") & "</td>")
                    strBlock.Send("</tr></table><br/>")
                    strBlock.Send(component.endForm())

                End If
                MyDataSet2.Dispose()

            Else
                ' Same wording as the ExamExists message from the save path, shown here when the
                ' user already has answer rows for this exam.
                strBlock.Send("<p class=""errorMsg"">" & component.LangText("You have already took this exam.") & "</p>")
            End If
            MyDataSet.Dispose()
            ' The HTML is taken once after all branches of the render path have finished
            ' appending.
            tmpStr = strBlock.HTMLsource

        End If

        ' On every branch that reaches this point tmpStr has been set from strBlock.
        Return tmpStr

    End Function

End Class
