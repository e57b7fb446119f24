' Builds the admin HTML for the e-learning module and toggles a student's active flag. The screens
' are an add/edit form for a homework assignment with its list of student submissions, plus list
' tables for exams and for assignments. Each rendering function queries through
' control.ExecuteSQL, appends markup to a StringBlock, disposes each DataSet once its rows are
' rendered, and returns SB.HTMLsource. Row links and checkbox forms post back to
' /cwadmin/admelearning.aspx with a DoAction value, so the list pages lead into the modify and
' grade pages. Request values such as HomeID, CourseID and StudentID choose which records are read
' or updated.
Imports System.Web
Imports System.Web.UI

Imports System.Data

Partial Public Class clsElearning

    ''' <summary>
    ''' Whether the request's HomeID matches a homework row decides add or edit mode. The function
    ''' then renders the form, runs any pending submission delete, and lists the submissions for
    ''' that HomeID.
    ''' </summary>
    Function ADM_ELearn_Assignment_Modify() As String
        Dim AccessParams As ArrayList
        Dim AccessCaptions As ArrayList
        Dim strCourseName As String
        Dim strFileName As String
        Dim myForm As String
        Dim myTitle As String
        Dim myDueDate As Date
        Dim strDescription As String
        Dim rowCount As Long
        Dim pageLinks As String
        Dim DS As DataSet
        Dim dataLine As DataRow
        Dim SB As New StringBlock

        strFileName = ""
        myForm = ""
        strCourseName = ""
        myTitle = ""
        ' Placeholder only: both branches of the first query's If overwrite it.
        myDueDate = Now
        strDescription = ""
        rowCount = 0
        AccessParams = New ArrayList
        AccessCaptions = New ArrayList
        pageLinks = ""
        ' The new DataSet is replaced by the ExecuteSQL result on the next line; calls with 1
        ' return a DataSet, while the UPDATE calls at the end pass 0 and ignore the result.
        DS = New DataSet

        ' Upload_SQL_Select adds a FileName column for the upload whose UniqueID is this HomeID,
        ' with type "1" and this module's ID. The request HomeID passes through FixWord before
        ' being placed inside the quotes.
        DS = control.ExecuteSQL(1, "SELECT EH.*," & component.Upload_SQL_Select("EH.HomeID", GetModuleID, "1", "FileName", "") & " FROM ELearnHomework AS EH WHERE EH.HomeID='" & component.FixWord(component.Request("HomeID", True)) & "'")
        ' No matching row means add mode, with a default due date seven days after today: a
        ' request on day 10 of a month shows day 17.
        If DS.Tables(0).Rows.Count = 0 Then
            myForm = "Add Assignment"
            myDueDate = DateAdd("d", 7, Today())
        Else
            myForm = "Edit Assignment"
            strCourseName = component.openNull(DS.Tables(0).Rows(0)("CourseID"), False)
            strFileName = component.openNull(DS.Tables(0).Rows(0)("FileName"), False)
            myTitle = component.openNull(DS.Tables(0).Rows(0)("HWTitle"), False)
            ' CDate parses the text that openNull returns, so a stored DueDate that cannot be read
            ' as a date throws here.
            myDueDate = CDate(component.openNull(DS.Tables(0).Rows(0)("DueDate"), False))
            strDescription = component.openNull(DS.Tables(0).Rows(0)("Description"), False)
        End If
        ' Disposed before DS is reassigned to the course query.
        DS.Dispose()

        ' The course list fills the Course dropdown; with no courses, the whole form is replaced
        ' by the error message.
        DS = control.ExecuteSQL(1, "SELECT * FROM ELearnCourses ORDER BY CourseName")
        If DS.Tables(0).Rows.Count = 0 Then
            SB.Send("<p class=""errorMsg"">" & component.LangText("You must add a course before adding an exam.", True) & "</p>")
        Else
            ' The START and END arguments on the first and last of these three calls bracket the
            ' field checks into one Verify script, which the Save button at the bottom calls
            ' through javascript:Verify().
            SB.Send(component.Verify_Form("frmAssignment", "HWTitle", "Title", "String", "START", "", "", "Verify", False, "1", False, True))
            SB.Send(component.Verify_Form("frmAssignment", "DueDate", "Due Date", "Date", "", "", "", "Verify", False, "1", False, True))
            SB.Send(component.Verify_Form("frmAssignment", "Description", "Description", "String", "END", "", "", "Verify", False, "1", False, True))

            ' Edit mode posts straight to SaveAssignment. Add mode posts through upload.aspx, and
            ' the hidden UploadDirectory, PageName, FileType and ModuleID fields go with the file,
            ' because only add mode renders a file input.
            If myForm = "Edit Assignment" Then
                SB.Send(component.startFieldset("/cwadmin/admelearning.aspx?DoAction=SaveAssignment&PortalID=" & component.intPortalID, component.LangText(myForm, True), "Assignment", True, False, "", True, ""))
            Else
                SB.Send(component.startFieldset("/cwadmin/upload.aspx?DoAction=SaveAssignment&PortalID=" & component.intPortalID, component.LangText(myForm, True), "Assignment", True, True, "", True, ""))
                SB.Send(component.insHidden("UploadDirectory", "AttachmentDir", ""))
                SB.Send(component.insHidden("PageName", "/cwadmin/admelearning.aspx", ""))
                SB.Send(component.insHidden("FileType", "All", ""))
                SB.Send(component.insHidden("ModuleID", GetModuleID, ""))
            End If

            ' Both modes carry the request's HomeID so the save action can tell an existing
            ' assignment from a new one.
            SB.Send(component.insHidden("HomeID", component.Request("HomeID", True), ""))

            SB.Send(component.makeLabel("Course", True, True, False, False, "", "", ""))
            SB.Send("<select name=""CourseID"" style=""width:200px"">")
            For Each dataLine In DS.Tables(0).Rows
                ' An option gets selected="selected" when its CourseID text equals the CourseID
                ' read from the homework row in edit mode.
                SB.Send("<option value=""" & component.openNull(dataLine("CourseID"), False) & """" & CStr(IIf(strCourseName.ToString() = component.openNull(dataLine("CourseID"), False).ToString(), " selected=""selected""", "")) & ">" & component.openNull(dataLine("CourseName"), False) & "</option>")
            Next
            SB.Send("</select><br/>")

            SB.Send(component.makeLabel("Title", True, True, False, False, "", "", ""))
            SB.Send(component.insTextbox("HWTitle", "200", "50", myTitle, "Textbox", "", "", "", "", "") & "<br/>")

            SB.Send(component.makeLabel("Due Date", True, True, False, False, "", "", ""))
            ' CStr formats the date with the current culture. The add-mode default comes from
            ' Today() and so has no time part in its text.
            SB.Send(component.insTextbox("DueDate", "80", "12", CStr(myDueDate), "Textbox", "", "", "", "", "") & "<br/>")

            SB.Send(component.makeLabel("Description", True, True, False, False, "", "", ""))
            SB.Send(component.insTextarea("Description", "200", "70", strDescription, "") & "<br/>")

            ' Edit mode only links to the stored attachment under /attachments/ and offers no
            ' replacement; add mode renders an upload field named FileName.
            If myForm = "Edit Assignment" Then
                SB.Send(component.makeLabel("Attachment", True, True, False, False, "", "", ""))
                SB.Send(component.insHref("/attachments/" & strFileName, strFileName, "_blank", False, "", "", "", "", "", True, "") & "<br/>")
            Else
                SB.Send(component.makeLabel("Attachment", True, True, False, False, "", "", ""))
                SB.Send(component.insFileUpload("200", "FileName") & "<br/>")
            End If

            SB.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
            SB.Send(component.endFieldset())
        End If
        ' Disposes the course DataSet, whether or not the form was drawn.
        DS.Dispose()

        ' The delete runs before the submissions query, so rows removed by this request are
        ' already missing from the list below. AssignAction comes from the filter table drawn at
        ' the submissions form, and HUserID carries the ticked checkbox values.
        If component.Request("AssignAction", True) = "DeleteAssignment" Then
            component.Module_Delete_Associated("ELearnHomeUsers", "HUserID", component.Request("HUserID", True), GetModuleID)
        End If

        ' The query joins each submission to Members for the username and takes its file name from
        ' Uploads by HUserID, type '1' and this module. Rows are sorted by username in descending
        ' order.
        DS = control.ExecuteSQL(1, "SELECT HW.*,M.Username,(SELECT FileName FROM Uploads WHERE UniqueID=HW.HUserID AND pType='1' AND ModuleID='" & GetModuleID & "') AS FileName FROM ELearnHomeUsers AS HW,Members AS M WHERE HW.UserID=M.UserID AND HW.HomeID='" & component.FixWord(component.Request("HomeID", True)) & "' ORDER BY M.Username DESC")
        ' With no submissions, nothing is rendered here and no message is shown.
        If DS.Tables(0).Rows.Count > 0 Then
            SB.Send(component.startForm("/cwadmin/admelearning.aspx?PortalID=" & component.intPortalID, "frmAssignments", "post", False, "", ""))
            ' The hidden DoAction brings the post back to this page, where the AssignAction branch
            ' above performs the delete.
            SB.Send(component.insHidden("DoAction", "ModifyAssignment", ""))
            SB.Send(component.insHidden("CourseID", component.Request("CourseID", True), ""))
            SB.Send(component.insHidden("HomeID", component.Request("HomeID", True), ""))

            AccessParams.Add("Delete assignments")
            AccessCaptions.Add("DeleteAssignment")
            ' The filter table writes its choice to AssignAction rather than DoAction, so it does
            ' not replace the ModifyAssignment action.
            SB.Send(component.drawFilterTable(AccessParams, AccessCaptions, "frmAssignments", False, "AssignAction"))

            SB.Send(component.startTable(GetModuleID))
            SB.Send(component.drawTitleBar("Manage Submitted Homework", "4", "", True, "", True))
            SB.Send(component.startRow(0, "", ""))
            ' Header row 0; the checkall box passes its checked state to boxcheck for the whole
            ' form.
            SB.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            SB.Send(component.drawColumn(2, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
            SB.Send(component.drawColumn(3, 0, "Submit Date", True, "", 0, "", "", "", "", True, "", "", ""))
            SB.Send(component.drawColumn(4, 0, "Download", True, "", 0, "", "", "", "", True, "", "", ""))
            SB.Send(component.endRow())

            For Each dataLine In DS.Tables(0).Rows
                ' Submissions without an uploaded file are skipped and do not advance rowCount.
                ' With three rows where the middle one has no file, the rendered rows get indexes
                ' 1 and 2.
                If component.openNull(dataLine("FileName"), False) <> "" Then
                    rowCount = rowCount + 1

                    ' The grade link carries the request's CourseID (URL-encoded) and the row's
                    ' HUserID, UserID and HomeID.
                    pageLinks = "/cwadmin/admelearning.aspx?DoAction=GradeAssignment&CourseID=" & clsEncoding.UrlEncode(component.Request("CourseID", True)) & "&HUserID=" & component.openNull(dataLine("HUserID"), False) & "&UserID=" & component.openNull(dataLine("UserID"), False) & "&HomeID=" & component.openNull(dataLine("HomeID"), False) & "&PortalID=" & component.intPortalID

                    SB.Send(component.startRow(rowCount, "", ""))
                    SB.Send(component.drawColumn(1, rowCount, component.insCheckbox("HUserID", component.openNull(dataLine("HUserID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                    SB.Send(component.drawColumn(2, rowCount, component.openNull(dataLine("Username"), False), False, "", 0, pageLinks, "", "", "", True, "", "", ""))
                    SB.Send(component.drawColumn(3, rowCount, component.openNull(dataLine("DatePosted"), False), False, "", 0, pageLinks, "", "", "", True, "", "", ""))
                    ' The Dir value AttachmentDir matches the UploadDirectory hidden field used
                    ' when files are added, and the file name is URL-encoded for the query string.
                    SB.Send(component.drawColumn(4, rowCount, "<a href=""/cwadmin/download_file.aspx?Dir=AttachmentDir&Name=" & clsEncoding.UrlEncode(component.openNull(dataLine("FileName"), False)) & """>" & component.LangText("Download", True) & "</a>", False, "", 0, "", "", "", "", True, "", "", ""))
                    SB.Send(component.endRow())
                End If
            Next
            SB.Send(component.endTable())
            SB.Send(component.endForm())
        End If
        DS.Dispose()

        Return SB.HTMLsource
    End Function

    ''' <summary>
    ''' Lists the exams that the category filter admits, with a DoAction checkbox form for deleting
    ''' them and links to the modify page.
    ''' </summary>
    Function ADM_ELearn_Exam_Manage() As String
        Dim AccessParams As ArrayList, AccessCaptions As ArrayList
        Dim pageLinks As String
        Dim dataLine As DataRow
        Dim rowCount As Integer
        Dim SB As New StringBlock
        Dim DS As DataSet

        rowCount = 0
        pageLinks = ""
        AccessParams = New ArrayList
        AccessCaptions = New ArrayList
        DS = New DataSet

        'Search
        DS = control.ExecuteSQL(1, "SELECT EE.* FROM ELearnExams AS EE,Categories AS CAT,ELearnCourses AS Mod" & component.Category_SQL_Manage_Select("EE.CourseID=Mod.CourseID") & " ORDER BY EE.StartDate,EE.EndDate,EE.ExamID")
        If DS.Tables(0).Rows.Count = 0 Then
            SB.Send("<p class=""errorMsg"">" & component.LangText("No exams have been added.", True) & "</p>")
        Else
            SB.Send(component.startForm("/cwadmin/admelearning.aspx?PortalID=" & component.intPortalID, "frmExams", "post", False, "", ""))

            AccessParams.Add("Delete exams")
            AccessCaptions.Add("DeleteExam")
            ' Here the filter table writes to DoAction directly, so choosing delete posts
            ' DoAction=DeleteExam with the ticked ExamID values.
            SB.Send(component.drawFilterTable(AccessParams, AccessCaptions, "frmExams", False, "DoAction"))

            SB.Send(component.startTable(GetModuleID))
            ' The "4" passed here matches the four columns drawn below; the assignment list passes
            ' "3" for its three.
            SB.Send(component.drawTitleBar("Manage Exams", "4", "", True, "", True))
            SB.Send(component.startRow(0, "", ""))
            SB.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            SB.Send(component.drawColumn(2, 0, "Exam Name", True, "", 0, "", "", "", "", True, "", "", ""))
            SB.Send(component.drawColumn(3, 0, "Start Date", True, "", 0, "", "", "", "", True, "", "", ""))
            SB.Send(component.drawColumn(4, 0, "End Date", True, "", 0, "", "", "", "", True, "", "", ""))
            SB.Send(component.endRow())
            For Each dataLine In DS.Tables(0).Rows
                rowCount = rowCount + 1

                ' The edit link takes CourseID from the exam row itself.
                pageLinks = "/cwadmin/admelearning.aspx?DoAction=ModifyExam&CourseID=" & component.openNull(dataLine("CourseID"), False) & "&ExamID=" & component.openNull(dataLine("ExamID"), False) & "&PortalID=" & component.intPortalID

                SB.Send(component.startRow(rowCount, "", ""))
                SB.Send(component.drawColumn(1, rowCount, component.insCheckbox("ExamID", component.openNull(dataLine("ExamID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                SB.Send(component.drawColumn(2, rowCount, component.openNull(dataLine("ExamName"), False), False, "", 0, pageLinks, "", "", "", True, "", "", ""))
                SB.Send(component.drawColumn(3, rowCount, component.openNull(dataLine("StartDate"), False), False, "", 0, pageLinks, "", "", "", True, "", "", ""))
                SB.Send(component.drawColumn(4, rowCount, component.openNull(dataLine("EndDate"), False), False, "", 0, pageLinks, "", "", "", True, "", "", ""))
                SB.Send(component.endRow())
            Next
            SB.Send(component.endTable())
            SB.Send(component.endForm())
        End If
        DS.Dispose()

        Return SB.HTMLsource
    End Function

    ''' <summary>
    ''' Lists the homework assignments that the category filter admits, newest due date first, with
    ''' a delete form and links into ADM_ELearn_Assignment_Modify.
    ''' </summary>
    Function ADM_ELearn_Assignment_Manage() As String
        Dim AccessParams As ArrayList, AccessCaptions As ArrayList
        Dim pageLinks As String
        Dim dataLine As DataRow
        Dim rowCount As Integer
        Dim SB As New StringBlock
        Dim DS As DataSet

        rowCount = 0
        pageLinks = ""
        AccessParams = New ArrayList
        AccessCaptions = New ArrayList
        DS = New DataSet

        'Search
        DS = control.ExecuteSQL(1, "SELECT EH.* FROM ELearnHomework AS EH,Categories AS CAT,ELearnCourses AS Mod" & component.Category_SQL_Manage_Select("EH.CourseID=Mod.CourseID") & " ORDER BY EH.DueDate DESC")
        If DS.Tables(0).Rows.Count = 0 Then
            SB.Send("<p class=""errorMsg"">" & component.LangText("No assignments have been added.", True) & "</p>")
        Else
            SB.Send(component.startForm("/cwadmin/admelearning.aspx?PortalID=" & component.intPortalID, "frmAssignments", "post", False, "", ""))

            AccessParams.Add("Delete assignments")
            AccessCaptions.Add("DeleteAssignment")
            ' DoAction receives DeleteAssignment, and the ticked HomeID checkboxes name the
            ' assignments.
            SB.Send(component.drawFilterTable(AccessParams, AccessCaptions, "frmAssignments", False, "DoAction"))

            SB.Send(component.startTable(GetModuleID))
            SB.Send(component.drawTitleBar("Manage Assignments", "3", "", True, "", True))
            SB.Send(component.startRow(0, "", ""))
            SB.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            SB.Send(component.drawColumn(2, 0, "Title", True, "", 0, "", "", "", "", True, "", "", ""))
            SB.Send(component.drawColumn(3, 0, "Due Date", True, "", 0, "", "", "", "", True, "", "", ""))
            SB.Send(component.endRow())
            For Each dataLine In DS.Tables(0).Rows
                rowCount = rowCount + 1

                ' Unlike the exam list, CourseID in this link is copied from the current request,
                ' URL-encoded, and not read from the row.
                pageLinks = "/cwadmin/admelearning.aspx?DoAction=ModifyAssignment&CourseID=" & clsEncoding.UrlEncode(component.Request("CourseID", True)) & "&HomeID=" & component.openNull(dataLine("HomeID"), False) & "&PortalID=" & component.intPortalID

                SB.Send(component.startRow(rowCount, "", ""))
                SB.Send(component.drawColumn(1, rowCount, component.insCheckbox("HomeID", component.openNull(dataLine("HomeID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                SB.Send(component.drawColumn(2, rowCount, component.openNull(dataLine("HWTitle"), False), False, "", 0, pageLinks, "", "", "", True, "", "", ""))
                SB.Send(component.drawColumn(3, rowCount, component.openNull(dataLine("DueDate"), False), False, "", 0, pageLinks, "", "", "", True, "", "", ""))
                SB.Send(component.endRow())
            Next
            SB.Send(component.endTable())
            SB.Send(component.endForm())
        End If
        DS.Dispose()

        Return SB.HTMLsource
    End Function

    ''' <summary>
    ''' Sets the student's Active column to '0' only when the request's Active value is exactly
    ''' "No". Any other value, including none, sets it to '1'. StudentID passes through FixWord
    ''' before being quoted.
    ''' </summary>
    Sub ADM_ELearn_Student_Approve()
        If component.Request("Active", True) = "No" Then
            control.ExecuteSQL(0, "UPDATE ELearnStudents SET Active='0' WHERE StudentID='" & component.FixWord(component.Request("StudentID", True)) & "'")
        Else
            control.ExecuteSQL(0, "UPDATE ELearnStudents SET Active='1' WHERE StudentID='" & component.FixWord(component.Request("StudentID", True)) & "'")
        End If
    End Sub

End Class
