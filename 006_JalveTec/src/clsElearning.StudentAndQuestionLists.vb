' Builds two admin listing pages for the e-learning module, one of course enrollments and one of
' the questions in an exam, each returned as a single HTML string. Both follow the same path: run
' one query through control.ExecuteSQL, emit an error paragraph when the first result table has no
' rows, otherwise open a posted form back to admelearning.aspx, add a bulk-delete action bar, draw
' a header row and then one row per record, and close the table and then the form. Every form
' target and row link carries the portal ID, and the row links also carry a DoAction value naming
' the requested operation.
Partial Public Class clsElearning
    
#Region "Admin Functions"

    ''' -----------------------------------------------------------------------------
    ''' Project	 : JalveTec
    ''' Class	 : clsElearning
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Admin for the student enrollment in courses
    ''' </summary>
    ''' <returns>HTML String</returns>
    ''' <history>
    ''' 	[11/29/2012	OS-855	Create Admin section for student enrollment]
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function ADM_ELearn_Student_Manage() As String
        Dim StringBlock As StringBlock = New StringBlock()
        Dim intCount As Integer = 0
        Dim strEditLink As String = ""
        Dim TitleAction As New ArrayList
        Dim LinkAction As New ArrayList
        Dim dsContent As New DataSet
        
        ' The FROM list names four tables, but only the enrollment-to-course and
        ' enrollment-to-member conditions are written here; they are handed to
        ' component.Category_SQL_Manage_Select, whose returned text completes the statement before
        ' the ORDER BY.
        dsContent = control.ExecuteSQL(1, "SELECT E.*,M.Username,M.FirstName,M.LastName FROM ELearnStudents AS E,Members AS M,Categories AS CAT," _
            & "ELearnCourses AS Mod" _
            & component.Category_SQL_Manage_Select("E.CourseID=Mod.CourseID AND E.UserID=M.UserID") _
            & " ORDER BY M.Username")
        
        ' With no rows only the message is returned, without a form or table; the dataset is still
        ' disposed below.
        If dsContent.Tables(0).Rows.Count = 0 Then
            StringBlock.Send("<p class=""errorMsg"">" & component.LangText("No students have enrolled in this course.", True) & "</p>")
        Else
            StringBlock.Send(component.startForm("/cwadmin/admelearning.aspx?PortalID=" & component.intPortalID, "frmStudents", "post", False, "", ""))

            ' TitleAction and LinkAction are filled in step, one label and one action value per
            ' entry, and passed together with the form name and the field name DoAction.
            TitleAction.Add("Delete students")
            LinkAction.Add("DeleteStudent")
            StringBlock.Send(component.drawFilterTable(TitleAction, LinkAction, "frmStudents", False, "DoAction"))

            StringBlock.Send(component.startTable(GetModuleID))
            ' The span "4" matches the four columns drawn below; the question page passes "3" for
            ' its three columns.
            StringBlock.Send(component.drawTitleBar("Manage Students", "4", "", True, "", True))
            StringBlock.Send(component.startRow(0, "", ""))

            ' The header checkbox passes its own checked state, true or false, to the page script
            ' boxcheck along with the whole form.
            StringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            StringBlock.Send(component.drawColumn(2, 0, "Full Name", True, "", 0, "", "", "", "", True, "", "", ""))
            StringBlock.Send(component.drawColumn(3, 0, "Date Enrolled", True, "", 0, "", "", "", "", True, "", "", ""))
            StringBlock.Send(component.drawColumn(4, 0, "Active", True, "", 0, "", "", "", "", True, "", "", ""))

            StringBlock.Send(component.endRow())

            For Each drContent As DataRow In dsContent.Tables(0).Rows
                ' The header row used index 0, so incrementing before each row numbers the data
                ' rows from 1.
                intCount = intCount + 1
                ' The edit link carries both StudentID and CourseID, so a member enrolled in two
                ' courses appears as two rows with different links.
                strEditLink = "/cwadmin/admelearning.aspx?DoAction=ModifyStudent&StudentID=" & component.openNull(drContent("StudentID"), False) & "&CourseID=" & component.openNull(drContent("CourseID"), False) & "&PortalID=" & component.intPortalID
                StringBlock.Send(component.startRow(intCount, "", ""))
                ' Every row checkbox shares the name StudentID, so a post sends all checked values
                ' under that one field for the DeleteStudent action.
                StringBlock.Send(component.drawColumn(1, intCount, component.insCheckbox("StudentID", component.openNull(drContent("StudentID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                StringBlock.Send(component.drawColumn(2, intCount, component.openNull(drContent("FirstName"), False) & " " & component.openNull(drContent("LastName"), False), False, "", 0, strEditLink, "", "", "", True, "", "", ""))
                StringBlock.Send(component.drawColumn(3, intCount, component.openNull(drContent("DateEnrolled"), False), False, "", 0, strEditLink, "", "", "", True, "", "", ""))

                ' The link asks for the opposite of the current state: an active row shows "Yes"
                ' and links with Active=No, an inactive row shows "No" and links with Active=Yes.
                If component.openBoolean(drContent("Active")) Then
                    StringBlock.Send(component.drawColumn(4, intCount, component.insHref("/cwadmin/admelearning.aspx?DoAction=ApproveStudent&Active=No&StudentID=" & component.openNull(drContent("StudentID"), False) & "&CourseID=" & component.openNull(drContent("CourseID"), False) & "&PortalID=" & component.intPortalID, "Yes", "", True, "", "", "", "", "", True, ""), False, "", 0, strEditLink, "", "", "", True, "", "", ""))
                Else
                    StringBlock.Send(component.drawColumn(4, intCount, component.insHref("/cwadmin/admelearning.aspx?DoAction=ApproveStudent&Active=Yes&StudentID=" & component.openNull(drContent("StudentID"), False) & "&CourseID=" & component.openNull(drContent("CourseID"), False) & "&PortalID=" & component.intPortalID, "No", "", True, "", "", "", "", "", True, ""), False, "", 0, strEditLink, "", "", "", True, "", "", ""))
                End If

                StringBlock.Send(component.endRow())
            Next

            StringBlock.Send(component.endTable())
            StringBlock.Send(component.endForm())

        End If
        ' Runs on both branches, after the empty-result message or after the full table.
        dsContent.Dispose()
        Return StringBlock.HTMLsource
        
    End Function
    
    ''' -----------------------------------------------------------------------------
    ''' Project	 : JalveTec
    ''' Class	 : clsElearning
    ''' 
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Admin for the questions in a course exam
    ''' </summary>
    ''' <returns>HTML String</returns>
    ''' <history>
    ''' 	[11/28/2012	OS-855	Create Admin section for questions]
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Function ADM_ELearn_Question_Manage() As String
        Dim StringBlock As StringBlock = New StringBlock()
        Dim intCount As Integer = 0
        Dim strEditLink As String = ""
        Dim TitleAction As New ArrayList
        Dim LinkAction As New ArrayList
        Dim dsContent As New DataSet
        
        ' Rows are limited to the exam named by the ExamID request value and sorted by QuestionNo,
        ' with QuestionHeader ordering questions that share a number.
        dsContent = control.ExecuteSQL(1, "SELECT * FROM ELearnExamQuestions WHERE ExamID='" & component.FixWord(component.Request("ExamID", True)) & "' ORDER BY QuestionNo,QuestionHeader")
        
        If dsContent.Tables(0).Rows.Count = 0 Then
            StringBlock.Send("<p class=""errorMsg"">" & component.LangText("No questions have been added.", True) & "</p>")
        Else
            StringBlock.Send(component.startForm("/cwadmin/admelearning.aspx?PortalID=" & component.intPortalID, "frmQuestions", "post", False, "", ""))

            TitleAction.Add("Delete questions")
            LinkAction.Add("DeleteQuestion")
            StringBlock.Send(component.drawFilterTable(TitleAction, LinkAction, "frmQuestions", False, "DoAction"))

            StringBlock.Send(component.startTable(GetModuleID))
            ' The span "3" matches the checkbox, number and question columns.
            StringBlock.Send(component.drawTitleBar("Manage Questions", "3", "", True, "", True))
            StringBlock.Send(component.startRow(0, "", ""))

            StringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            StringBlock.Send(component.drawColumn(2, 0, "#", True, "", 0, "", "", "", "", True, "", "", ""))
            StringBlock.Send(component.drawColumn(3, 0, "Question", True, "", 0, "", "", "", "", True, "", "", ""))

            StringBlock.Send(component.endRow())

            For Each drContent As DataRow In dsContent.Tables(0).Rows
                intCount = intCount + 1
                ' CourseID and ExamID come from the current request and are URL-encoded, while
                ' QuestionID comes from the row, so the modify page receives the same course and
                ' exam context this list was opened with.
                strEditLink = "/cwadmin/admelearning.aspx?DoAction=ModifyQuestion&CourseID=" & clsEncoding.UrlEncode(component.Request("CourseID", True)) & "&ExamID=" & clsEncoding.UrlEncode(component.Request("ExamID", True)) & "&QuestionID=" & component.openNull(drContent("QuestionID"), False) & "&PortalID=" & component.intPortalID
                StringBlock.Send(component.startRow(intCount, "", ""))
                ' Checkboxes share the name QuestionID so the DeleteQuestion action receives every
                ' checked ID in one field.
                StringBlock.Send(component.drawColumn(1, intCount, component.insCheckbox("QuestionID", component.openNull(drContent("QuestionID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                StringBlock.Send(component.drawColumn(2, intCount, component.openNull(drContent("QuestionNo"), False), False, "", 0, strEditLink, "", "", "", True, "", "", ""))
                ' The question cell shows the header and footer joined by a single space; both
                ' open the edit link.
                StringBlock.Send(component.drawColumn(3, intCount, component.openNull(drContent("QuestionHeader"), False) & " " & component.openNull(drContent("QuestionFooter"), False), False, "", 0, strEditLink, "", "", "", True, "", "", ""))
                StringBlock.Send(component.endRow())
            Next

            StringBlock.Send(component.endTable())
            StringBlock.Send(component.endForm())

        End If
        dsContent.Dispose()
        Return StringBlock.HTMLsource

    End Function

#End Region
    
End Class
