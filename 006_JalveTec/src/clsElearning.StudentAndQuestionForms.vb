Imports System.Web
Partial Public Class clsElearning


#Region "Administration"

#Region "Student"

    ''' <summary>
    ''' Draws the admin add and edit forms for a course student and for an exam question; each posts
    ''' back to admelearning.aspx with its own Save action. Both follow the same sequence. On the
    ''' Save action the posted fields are written through component.UpdateRecord. The record is then
    ''' read by the ID in the request to choose between the Add and Edit titles and to prefill the
    ''' inputs. The question form redirects to the ModifyExam page after saving, while the student
    ''' form draws itself again; each form's Save button calls Verify(), the name passed to its
    ''' Verify_Form START/END pair.
    ''' </summary>
    Function ADM_ELearn_Student_Modify() As String
        Dim strHTML As String

        Dim myBlock As New StringBlock

        'Fields
        Dim DateEnrolled As String = ""
        Dim Active As String
        Dim UserNotes As String = ""


        ' No redirect follows this save, so the same request goes on to draw the form again from
        ' whatever the database now holds for the posted StudentID.
        If component.Request("DoAction", True) = "SaveStudent" Then
            ' The listed names match the form's CourseID, DateEnrolled, Active and UserNotes
            ' inputs, and the record is keyed by the posted StudentID. The typed Username is
            ' converted with GetUserID and passed as UserID in the name|$$|value form, and a fresh
            ' GetIdentity value is passed as StudentID.
            component.UpdateRecord("CourseID,DateEnrolled,Active,UserNotes", "ELearnStudents", "StudentID", component.Request("StudentID", True), "UserID|$$|" & component.GetUserID(component.Request("Username", True)), "StudentID|$$|" & GetIdentity())
        End If

        Dim myData As New DataSet
        ' The join with Members means a student row whose UserID has no member is treated as
        ' missing, and the form falls back to Add Student.
        myData = control.ExecuteSQL(1, "SELECT E.DateEnrolled,E.Active,E.UserNotes,M.Username FROM ELearnStudents AS E,Members AS M WHERE E.UserID=M.UserID AND StudentID='" & component.FixWord(component.Request("StudentID", True)) & "'")
        Dim ActiveYes As String = ""
        Dim ActiveNo As String = ""

        Dim strModify As String = ""
        Dim strUserName As String = ""

        ' In add mode the Username box is prefilled with the signed-in admin's own session name.
        ' Both Active options stay unselected, so the browser shows Yes first.
        If myData.Tables(0).Rows.Count = 0 Then
            strModify = "Add Student"
            strUserName = component.Session_User_Name
        Else
            strModify = "Edit Student"
            strUserName = component.openNull(myData.Tables(0).Rows(0).Item("Username"))
            DateEnrolled = component.openNull(myData.Tables(0).Rows(0).Item("DateEnrolled"))

            ' openBoolean decides the Active dropdown: true selects Yes (1), and anything else
            ' selects No (0).
            If component.openBoolean(myData.Tables(0).Rows(0).Item("Active")) = True Then
                ActiveYes = " selected=""selected"""
            Else
                ActiveNo = " selected=""selected"""
            End If
            UserNotes = component.openNull(myData.Tables(0).Rows(0).Item("UserNotes"))

        End If

        ' All needed values are already copied into locals, so the data set is released before any
        ' HTML is built.
        myData.Dispose()
        myData = Nothing

        ' Username (START) and DateEnrolled (END) are the two checked fields, both as String, and
        ' "Verify" matches the Save button's javascript:Verify().
        myBlock.Send(component.Verify_Form("frmStudent", "Username", "Username", "String", "START", "", "", "Verify", False, , False))
        myBlock.Send(component.Verify_Form("frmStudent", "DateEnrolled", "Date Enrolled", "String", "END", "", "", "Verify", False))

        ' StudentID, CourseID and CatID round-trip as hidden fields so the save writes to the same
        ' student and course; CourseID is also one of the saved columns.
        myBlock.Send(component.startForm("/cwadmin/admelearning.aspx?DoAction=SaveStudent&PortalID=" & component.intPortalID, "frmStudent", "post"))
        myBlock.Send(component.insHidden("StudentID", component.Request("StudentID", True)))
        myBlock.Send(component.insHidden("CourseID", component.Request("CourseID", True)))
        myBlock.Send(component.insHidden("CatID", component.Request("CatID", True)))

        myBlock.Send("<table align=""center"" class=""Table"">")
        myBlock.Send("<tr class=""TableTitle"">")
        myBlock.Send("<td colspan=""2"" align=""center""><b>" & component.LangText(strModify) & "</b></td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Username") & "</b></td>")
        myBlock.Send("<td>" & component.insTextbox("Username", "100", "25", strUserName, "Textbox", , , , , ) & "</td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Date Enrolled") & "</b></td>")
        myBlock.Send("<td>" & component.insTextbox("DateEnrolled", "80", "12", DateEnrolled, "Textbox", , , , , ) & "</td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Active") & "</b></td>")
        myBlock.Send("<td><select name=""Active"" class=""Dropdown"">")
        myBlock.Send("<option value=""1""" & ActiveYes & ">" & component.LangText("Yes") & "</option>")
        myBlock.Send("<option value=""0""" & ActiveNo & ">" & component.LangText("No") & "</option>")
        myBlock.Send("</select></td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("User Notes") & "</b></td>")
        myBlock.Send("<td>" & component.insTextarea("UserNotes", "200", "70", UserNotes) & "</td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td colspan=""2"" align=""center"">")
        myBlock.Send(component.InsButton("Cancel", "javascript:history.back(1)", , , , , ) & " ")
        myBlock.Send(component.InsButton("Save", "javascript:Verify()", , , , , ) & "</td>")
        myBlock.Send("</tr></table>")
        myBlock.Send(component.endForm)

        strHTML = myBlock.HTMLsource()

        Return strHTML
    End Function

#End Region

#Region "Questions"
    ''' <summary>
    ''' Adds or edits one exam question. Its RightAnswer decides whether ADM_ELearn_Exam_Grade stars
    ''' the question as automatically graded.
    ''' </summary>
    Function ADM_ELearn_Question_Modify() As String
        Dim strHTML As String

        Dim myBlock As New StringBlock
        'Fields

        Dim strModify As String
        Dim intQuestionNo As String
        Dim strQuestionHeader As String
        Dim strQuestionFooter As String
        Dim strAnswer1 As String
        Dim strAnswer2 As String
        Dim strAnswer3 As String
        Dim strAnswer4 As String
        Dim strAnswer5 As String
        Dim strRightAnswer As String
        Dim strMC As String
        Dim strMS As String
        Dim strMCB As String
        Dim strSP As String
        Dim strABV1 As String
        Dim strABV2 As String
        Dim strFB As String

        ' Every field starts empty, so the Add form renders blank inputs and no question type is
        ' marked selected.
        strModify = ""
        intQuestionNo = ""
        strQuestionHeader = ""
        strQuestionFooter = ""
        strAnswer1 = ""
        strAnswer2 = ""
        strAnswer3 = ""
        strAnswer4 = ""
        strAnswer5 = ""
        strMC = ""
        strMS = ""
        strMCB = ""
        strSP = ""
        strABV1 = ""
        strABV2 = ""
        strFB = ""
        strRightAnswer = ""

        If component.Request("DoAction", True) = "SaveQuestion" Then
            ' The eleven listed names are both the posted inputs and the ELearnExamQuestions
            ' columns. ExamID comes from the hidden field and the rest from the visible inputs,
            ' and a fresh GetIdentity value is supplied as QuestionID.
            component.UpdateRecord("ExamID,QuestionType,QuestionNo,QuestionHeader,QuestionFooter,Answer1,Answer2,Answer3,Answer4,Answer5,RightAnswer", "ELearnExamQuestions", "QuestionID", component.Request("QuestionID", True), , "QuestionID|$$|" & GetIdentity())
            ' After saving, control returns to the exam's ModifyExam page, with CourseID and
            ' ExamID URL-encoded from the posted hidden fields.
            component.Redirect("/cwadmin/admelearning.aspx?DoAction=ModifyExam&CourseID=" & clsEncoding.UrlEncode(component.Request("CourseID", True)) & "&ExamID=" & clsEncoding.UrlEncode(component.Request("ExamID", True)) & "&PortalID=" & component.intPortalID)
        End If
        Dim myData As New DataSet
        ' A QuestionID that matches no row gives the Add title and blank fields.
        myData = control.ExecuteSQL(1, "SELECT * FROM ELearnExamQuestions WHERE QuestionID='" & component.FixWord(component.Request("QuestionID", True)) & "'")

        If myData.Tables(0).Rows.Count = 0 Then
            strModify = "Add Question"
        Else
            strModify = "Edit Question"
            intQuestionNo = component.openNull(myData.Tables(0).Rows(0).Item("QuestionNo"))
            strQuestionHeader = component.openNull(myData.Tables(0).Rows(0).Item("QuestionHeader"))
            strQuestionFooter = component.openNull(myData.Tables(0).Rows(0).Item("QuestionFooter"))
            strAnswer1 = component.openNull(myData.Tables(0).Rows(0).Item("Answer1"))
            strAnswer2 = component.openNull(myData.Tables(0).Rows(0).Item("Answer2"))
            strAnswer3 = component.openNull(myData.Tables(0).Rows(0).Item("Answer3"))
            strAnswer4 = component.openNull(myData.Tables(0).Rows(0).Item("Answer4"))
            strAnswer5 = component.openNull(myData.Tables(0).Rows(0).Item("Answer5"))
            strRightAnswer = component.openNull(myData.Tables(0).Rows(0).Item("RightAnswer"))
            ' At most one of the seven type flags can be set, by exact comparison. A stored "MCB"
            ' selects Multiple choice fill in the blank, while an unlisted code selects none and
            ' the browser shows MC first.
            If component.openNull(myData.Tables(0).Rows(0).Item("QuestionType")) = "MC" Then
                strMC = " selected=""selected"""
            End If
            If component.openNull(myData.Tables(0).Rows(0).Item("QuestionType")) = "MS" Then
                strMS = " selected=""selected"""
            End If
            If component.openNull(myData.Tables(0).Rows(0).Item("QuestionType")) = "MCB" Then
                strMCB = " selected=""selected"""
            End If
            If component.openNull(myData.Tables(0).Rows(0).Item("QuestionType")) = "SP" Then
                strSP = " selected=""selected"""
            End If
            If component.openNull(myData.Tables(0).Rows(0).Item("QuestionType")) = "ABV1" Then
                strABV1 = " selected=""selected"""
            End If
            If component.openNull(myData.Tables(0).Rows(0).Item("QuestionType")) = "ABV2" Then
                strABV2 = " selected=""selected"""
            End If
            If component.openNull(myData.Tables(0).Rows(0).Item("QuestionType")) = "FB" Then
                strFB = " selected=""selected"""
            End If
        End If

        myData.Dispose()
        myData = Nothing

        ' QuestionNo is checked as an Integer, with an extra "1" argument, and QuestionHeader as a
        ' String; both calls pass the "Verify" function name that the Save button calls.
        myBlock.Send(component.Verify_Form("frmQuestion", "QuestionNo", "Number", "Integer", "START", "", "", "Verify", False, "1", False))
        myBlock.Send(component.Verify_Form("frmQuestion", "QuestionHeader", "Question Header", "String", "END", "", "", "Verify", False))
        myBlock.Send(component.startForm("/cwadmin/admelearning.aspx?DoAction=SaveQuestion&PortalID=" & component.intPortalID, "frmQuestion", "post"))
        ' QuestionID, ExamID and CourseID are hidden so the save updates the right question,
        ' stores it under its exam, and can redirect back to that exam.
        myBlock.Send(component.insHidden("QuestionID", component.Request("QuestionID", True)))
        myBlock.Send(component.insHidden("ExamID", component.Request("ExamID", True)))
        myBlock.Send(component.insHidden("CourseID", component.Request("CourseID", True)))
        myBlock.Send("<table align=""center"" class=""Table"">")
        myBlock.Send("<tr class=""TableTitle"">")
        myBlock.Send("<td colspan=""2"" align=""center""><b>" & component.LangText(strModify) & "</b></td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Question Type") & "</b></td>")
        myBlock.Send("<td><select name=""QuestionType"" class=""Dropdown"">")
        myBlock.Send("<option value=""MC""" & strMC & ">" & component.LangText("Multiple choice") & "</option>")
        myBlock.Send("<option value=""MS""" & strMS & ">" & component.LangText("Multiple choice /w footer") & "</option>")
        myBlock.Send("<option value=""MCB""" & strMCB & ">" & component.LangText("Multiple choice fill in the blank") & "</option>")
        myBlock.Send("<option value=""SP""" & strSP & ">" & component.LangText("Correct the sentence") & "</option>")
        myBlock.Send("<option value=""ABV1""" & strABV1 & ">" & component.LangText("Long abbreviation") & "</option>")
        myBlock.Send("<option value=""ABV2""" & strABV2 & ">" & component.LangText("Short abbreviation") & "</option>")
        myBlock.Send("<option value=""FB""" & strFB & ">" & component.LangText("Fill in the blank") & "</option>")
        myBlock.Send("</select></td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Number") & "</b></td>")
        myBlock.Send("<td>" & component.insTextbox("QuestionNo", "50", "4", intQuestionNo) & "</td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Question Header") & "</b></td>")
        myBlock.Send("<td>" & component.insTextbox("QuestionHeader", "200", "255", strQuestionHeader) & "</td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Question Footer") & "</b></td>")
        myBlock.Send("<td>" & component.insTextbox("QuestionFooter", "200", "255", strQuestionFooter) & "</td>")
        myBlock.Send("</tr><tr class=""TableHeader"">")
        ' Answer1 to Answer5 hold the choices for the multiple-choice types and can stay empty for
        ' the other types.
        myBlock.Send("<td valign=""top"" colspan=""2""><b>" & component.LangText("Fill out the following if you have a multiple choice question.") & "</b></td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Answer 1") & "</b></td>")
        myBlock.Send("<td>" & component.insTextbox("Answer1", "200", "50", strAnswer1) & "</td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Answer 2") & "</b></td>")
        myBlock.Send("<td>" & component.insTextbox("Answer2", "200", "50", strAnswer2) & "</td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Answer 3") & "</b></td>")
        myBlock.Send("<td>" & component.insTextbox("Answer3", "200", "50", strAnswer3) & "</td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Answer 4") & "</b></td>")
        myBlock.Send("<td>" & component.insTextbox("Answer4", "200", "50", strAnswer4) & "</td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Answer 5") & "</b></td>")
        myBlock.Send("<td>" & component.insTextbox("Answer5", "200", "50", strAnswer5) & "</td>")
        myBlock.Send("</tr><tr class=""TableHeader"">")
        myBlock.Send("<td valign=""top"" colspan=""2""><b>" & component.LangText("Required only if theres a right answer.") & "</b></td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td valign=""top""><b>" & component.LangText("Right Answer") & "</b></td>")
        ' RightAnswer stays empty for questions graded by hand; a non-empty value is what puts the
        ' star on the grading page.
        myBlock.Send("<td>" & component.insTextbox("RightAnswer", "200", "50", strRightAnswer) & "</td>")
        myBlock.Send("</tr><tr class=""TableBody1"">")
        myBlock.Send("<td colspan=""2"" align=""center"">")
        myBlock.Send(component.InsButton("Cancel", "javascript:history.back(1)", , , , , ) & " ")
        myBlock.Send(component.InsButton("Save", "javascript:Verify()", , , , , ) & "</td>")
        myBlock.Send("</tr></table>")
        myBlock.Send(component.endForm)

        strHTML = myBlock.HTMLsource()

        Return strHTML
    End Function

#End Region

#End Region

End Class
