Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class clsElearning

    Private Const GetModuleID As Long = 37


    Function ADM_ELearn_Course_Modify(ByVal fromAdmin As Boolean) As String
        Dim output As New StringBlock
        Dim strHTML As String
        Dim oTitle, oCategoryID, oPortalID, oInstructor, oCourseName As String
        Dim oStartDate As Date
        Dim oEndDate As Date
        Dim oCredits, oPrice, oPriceRecurring As String
        Dim oSelect1m, oSelect3m, oSelect6m, oSelect1y As String
        Dim oDescription, strSQL As String
        Dim objRS, objRS2 As DataSet
        oTitle = ""
        oCategoryID = ""
        oPortalID = ""
        oInstructor = ""
        oCourseName = ""
        oStartDate = Now
        oEndDate = Now
        oCredits = ""
        oPrice = ""
        oPriceRecurring = ""
        oSelect1m = ""
        oSelect3m = ""
        oSelect6m = ""
        oSelect1y = ""
        oDescription = ""
        strSQL = ""
        objRS = New DataSet
        strSQL = "SELECT * FROM ELearnCourses WHERE CourseID='" & component.FixWord(component.Request("CourseID", True)) & "'"
        objRS = control.ExecuteSQL(1, strSQL)
        If objRS.Tables(0).Rows.Count = 0 Then
            oTitle = "Add Course"
            oPortalID = component.intPortalID.ToString
            oInstructor = component.Session_User_Name
            ' A new course defaults to a 90-day run starting today. For example, opened on the 1st
            ' of a month, the end date is 90 days after that day.
            oStartDate = Today()
            oEndDate = DateAdd("d", 90, Today)
            oCredits = "0"
            oPrice = "0"
            oPriceRecurring = "0"
        Else
            oTitle = "Edit Course"
            oCategoryID = component.openNull(objRS.Tables(0).Rows(0).Item("CatID"))
            oPortalID = component.openNull(objRS.Tables(0).Rows(0).Item("PortalID"))
            oInstructor = component.openNull(objRS.Tables(0).Rows(0).Item("Instructor"))
            oCourseName = component.openNull(objRS.Tables(0).Rows(0).Item("CourseName"))
            ' CDate raises an exception if the stored text cannot be read as a date, so both date
            ' columns must hold parsable values for the edit form to open.
            oStartDate = CDate(component.openNull(objRS.Tables(0).Rows(0).Item("StartDate")))
            oEndDate = CDate(component.openNull(objRS.Tables(0).Rows(0).Item("EndDate")))
            oCredits = component.openNull(objRS.Tables(0).Rows(0).Item("Credits"))
            objRS2 = New DataSet
            ' The course's prices live in ShopProducts, not ELearnCourses. They are found by the
            ' pair ModelNumber = CourseID and ModuleID = GetModuleID, which is the same pair
            ' ADM_ELearn_Course_Save writes.
            strSQL = "SELECT * FROM ShopProducts WHERE ModelNumber='" & component.openNull(objRS.Tables(0).Rows(0).Item("CourseID"), True) & "' AND ModuleID='" & GetModuleID & "'"
            objRS2 = control.ExecuteSQL(1, strSQL)
            ' When no product row matches, price, recurring price and description stay blank, not
            ' "0". No cycle option gets marked, so the browser shows the first option, 1 Month.
            If objRS2.Tables(0).Rows.Count > 0 Then
                oPrice = component.openNull(objRS2.Tables(0).Rows(0).Item("UnitPrice"))
                oPriceRecurring = component.openNull(objRS2.Tables(0).Rows(0).Item("RecurringPrice"))
                ' Only the option whose code equals the stored RecurringCycle gets the selected
                ' attribute. A value other than 1m, 3m, 6m or 1y leaves every option unmarked.
                If component.openNull(objRS2.Tables(0).Rows(0).Item("RecurringCycle")) = "1m" Then
                    oSelect1m = " selected=" & Chr(34) & "selected" & Chr(34)
                End If
                If component.openNull(objRS2.Tables(0).Rows(0).Item("RecurringCycle")) = "3m" Then
                    oSelect3m = " selected=" & Chr(34) & "selected" & Chr(34)
                End If
                If component.openNull(objRS2.Tables(0).Rows(0).Item("RecurringCycle")) = "6m" Then
                    oSelect6m = " selected=" & Chr(34) & "selected" & Chr(34)
                End If
                If component.openNull(objRS2.Tables(0).Rows(0).Item("RecurringCycle")) = "1y" Then
                    oSelect1y = " selected=" & Chr(34) & "selected" & Chr(34)
                End If
                oDescription = component.openNull(objRS2.Tables(0).Rows(0).Item("Description"))
            End If
            ' objRS2 is created and disposed only in the edit branch, because add mode never
            ' queries ShopProducts.
            objRS2.Dispose()
        End If
        objRS.Dispose()

        ' These calls build the client-side checks for frmCourse. The first call passes START and
        ' the last passes END, so new checks belong between them. The "Verify" name is the
        ' function the form buttons call through javascript:Verify().
        output.Send(component.Verify_Form("frmCourse", "CatID", "Category", "String", "START", "", "", "Verify", False))
        output.Send(component.Verify_Form("frmCourse", "Instructor", "Instructor", "String", "", "", "", "Verify", False))
        output.Send(component.Verify_Form("frmCourse", "CourseName", "Course Name", "String", "", "", "", "Verify", False))
        output.Send(component.Verify_Form("frmCourse", "StartDate", "Start Date", "Date", "", "", "", "Verify", False))
        output.Send(component.Verify_Form("frmCourse", "EndDate", "End Date", "Date", "", "", "", "Verify", False))
        output.Send(component.Verify_Form("frmCourse", "Credits", "Credits", "Integer", "", "", "", "Verify", False))
        output.Send(component.Verify_Form("frmCourse", "CoursePrice", "Course Price", "Integer", "", "", "", "Verify", False))
        output.Send(component.Verify_Form("frmCourse", "RecurringPrice", "Recurring Price", "Integer", "", "", "", "Verify", False))
        output.Send(component.Verify_Form("frmCourse", "CourseDescription", "Description", "WYSIWYG", "END", "", "", "Verify", False))

        ' Each date field gets two calendar bindings: one opens from the textbox and one from the
        ' image beside it. The ids StartDate, imgStartDate, EndDate and imgEndDate must match the
        ' textbox and image names emitted below. Binding waits for window load, so those elements
        ' already exist.
        output.Send("<script type=""text/javascript"" language=""JavaScript"">")
        output.Send("function setupCalendars()")
        output.Send("{")
        output.Send("Calendar.setup({dateField: 'StartDate',triggerElement: 'StartDate',dateFormat: '" & component.GetDateFormat & "'})")

        output.Send("Calendar.setup({dateField: 'StartDate',triggerElement: 'imgStartDate',dateFormat: '" & component.GetDateFormat & "'})")
        output.Send("Calendar.setup({dateField: 'EndDate',triggerElement: 'EndDate',dateFormat: '" & component.GetDateFormat & "'})")
        output.Send("Calendar.setup({dateField: 'EndDate',triggerElement: 'imgEndDate',dateFormat: '" & component.GetDateFormat & "'})")
        output.Send("}")
        output.Send("Event.observe(window, 'load', function() { setupCalendars() })")
        output.Send("</script>")


        ' The form posts to DoAction=SaveCourse. Its field names (CatID, Instructor, CourseName,
        ' Credits, StartDate, EndDate, CoursePrice, RecurringPrice, RecurringCycle,
        ' CourseDescription) are the ones ADM_ELearn_Course_Save reads from the request.
        output.Send(component.startFieldset("admelearning.aspx?DoAction=SaveCourse", component.LangText(oTitle, True), "Course"))
        ' The hidden CatID holds the stored category and shares the frmCourse/CatID names given to
        ' Category_Select_Dropdown below.
        output.Send(component.insHidden("CatID", oCategoryID))
        ' The hidden CourseID echoes the request value, which is blank when adding.
        ' ADM_ELearn_Course_Save then takes a new identity instead.
        output.Send(component.insHidden("CourseID", component.Request("CourseID", True)))
        output.Send(component.Filter_Inputs(GetModuleID))
        output.Send(component.Category_Select_Dropdown(GetModuleID, oCategoryID, "frmCourse", "CatID", 0, "", "", False))
        ' The portal picker appears only when portals are enabled in setup and the caller passed
        ' fromAdmin. Otherwise the portal ID is carried unchanged as a hidden field.
        If component.Setup(60, "PortalsEnable") = "Enable" And fromAdmin Then
            output.Send(component.makeLabel("List Under Portal", True))
            output.Send(component.insPortalSelect(oPortalID) & "<br/>")
        Else
            output.Send(component.insHidden("PortalID", oPortalID))

        End If
        output.Send(component.makeLabel("Instructor", True))
        output.Send(component.insTextbox("Instructor", "200", "25", oInstructor, "Textbox", "", "", "", "") & "<br/>")
        output.Send(component.makeLabel("Course Name", True))
        output.Send(component.insTextbox("CourseName", "200", "100", oCourseName, "Textbox", "", "", "", "") & "<br/>")
        output.Send(component.makeLabel("Start Date", True))
        output.Send(component.insTextbox("StartDate", "80", "12", CStr(oStartDate), "Textbox", "", "", "", "", ""))
        output.Send(component.insImage("/images/admin/calendar.gif", "Select Date", "", "", True, "imgStartDate"))
        output.Send("<br/>")

        output.Send(component.makeLabel("End Date", True))
        output.Send(component.insTextbox("EndDate", "80", "12", CStr(oEndDate), "Textbox", "", "", "", "", ""))
        output.Send(component.insImage("/images/admin/calendar.gif", "Select Date", "", "", True, "imgEndDate"))
        output.Send("<br/>")

        output.Send(component.makeLabel("Credits", True))
        output.Send(component.insTextbox("Credits", "30", "3", oCredits, "Textbox", "", "", "", "") & "<br/>")

        output.Send("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0""><tr>")
        output.Send("<td><b>" & component.LangText("Course Price", True) & "</b></td>")
        output.Send("<td>" & component.insTextbox("CoursePrice", "100", "8", oPrice, "Textbox", "", "", "", "") & "</td>")
        output.Send("<td><b>" & component.LangText("Recurring Price", True) & "</b></td>")
        output.Send("<td>" & component.insTextbox("RecurringPrice", "100", "8", oPriceRecurring, "Textbox", "", "", "", "") & "</td>")
        output.Send("<td><b>" & component.LangText("Recurring Cycle", True) & "</b></td>")
        ' The option codes 1m, 3m, 6m and 1y are the same codes the edit branch compares against.
        ' The chosen code is saved as RecurringCycle on the ShopProducts row.
        output.Send("<td><select name=""RecurringCycle"" class=""Dropdown"">")
        output.Send("<option value=""1m""" & oSelect1m & ">" & component.LangText("1 Month", True) & "</option>")
        output.Send("<option value=""3m""" & oSelect3m & ">" & component.LangText("3 Months", True) & "</option>")
        output.Send("<option value=""6m""" & oSelect6m & ">" & component.LangText("6 Months", True) & "</option>")
        output.Send("<option value=""1y""" & oSelect1y & ">" & component.LangText("1 Year", True) & "</option>")
        output.Send("</select></td>")
        output.Send("</tr></table>")

        ' The description edited here is stored on the ShopProducts row, not on the course row.
        output.Send(component.insWYSIWYG("CourseDescription", "540", "300", "Course", oDescription) & "<br/>")
        output.Send(component.FieldsetButtons("javascript:Verify()", True))
        output.Send(component.endFieldset())
        strHTML = output.HTMLsource
        Return strHTML

    End Function


    ''' <summary>
    ''' The key is the posted ExamID, or a fresh GetIdentity value when none is posted. The fifth
    ''' argument packs extra column names joined by |%|, then |$$|, then their values in the same
    ''' order. Here that is both dates after Format_Date normalises them.
    ''' </summary>
    Sub PUB_ELearn_Exam_Save()
        Dim strKey As String = ""
        If component.Request("ExamID", True) <> "" Then
            strKey = component.Request("ExamID", True)
        Else
            strKey = GetIdentity()
        End If
        component.UpdateRecord("CourseID,ExamName,Description", "ELearnExams", "ExamID", strKey, "StartDate|%|EndDate|$$|" & component.Format_Date(component.Request("StartDate", True), 2, 0) & "|%|" & component.Format_Date(component.Request("EndDate", True), 2, 0), "ExamID|$$|" & strKey)
    End Sub


    ''' <summary>
    ''' Builds the add or edit form for an exam. A missing or unknown ExamID gives add mode, with a
    ''' 7-day default window starting today. Otherwise the stored exam fields are loaded. The course
    ''' list must not be empty, or an error message replaces the form. When an ExamID is in the
    ''' request, an Add Question link and the question list from ADM_ELearn_Question_Manage are
    ''' appended.
    ''' </summary>
    Function ADM_ELearn_Exam_Modify() As String
        Dim output As New StringBlock
        Dim strHTML As String
        Dim strSQL As String
        Dim objRS As DataSet
        Dim oTitle, oCourseID, oExamName, oDescription As String
        Dim oStartDate As Date
        Dim oEndDate As Date
        oTitle = ""
        oCourseID = ""
        oExamName = ""
        oStartDate = Now
        oEndDate = Now
        oDescription = ""
        objRS = New DataSet
        strSQL = "SELECT * FROM ELearnExams WHERE ExamID='" & component.FixWord(component.Request("ExamID", True)) & "'"
        objRS = control.ExecuteSQL(1, strSQL)
        If objRS.Tables(0).Rows.Count = 0 Then
            oTitle = "Add Exam"
            oStartDate = Today()
            oEndDate = DateAdd("d", 7, Today)
        Else
            oTitle = "Edit Exam"
            oCourseID = component.openNull(objRS.Tables(0).Rows(0).Item("CourseID"))
            oExamName = component.openNull(objRS.Tables(0).Rows(0).Item("ExamName"))
            oStartDate = CDate(component.openNull(objRS.Tables(0).Rows(0).Item("StartDate")))
            oEndDate = CDate(component.openNull(objRS.Tables(0).Rows(0).Item("EndDate")))
            oDescription = component.openNull(objRS.Tables(0).Rows(0).Item("Description"))
        End If
        objRS.Dispose()
        ' objRS is reused for the course list after the exam lookup has been disposed. Courses are
        ' ordered by name, so in add mode the first alphabetical course is shown selected by
        ' default.
        objRS = control.ExecuteSQL(1, "SELECT * FROM ELearnCourses ORDER BY CourseName")
        Dim row As DataRow
        If objRS.Tables(0).Rows.Count = 0 Then
            output.Send("<p class=""errorMsg"">" & component.LangText("You must add a course before adding an exam.", True) & "</p>")
        Else
            output.Send(component.Verify_Form("frmExam", "ExamName", "Exam Name", "String", "START", "", "", "Verify", False))
            output.Send(component.Verify_Form("frmExam", "StartDate", "Start Date", "Date", "", "", "", "Verify", False))
            output.Send(component.Verify_Form("frmExam", "EndDate", "End Date", "Date", "", "", "", "Verify", False))
            output.Send(component.Verify_Form("frmExam", "Description", "Description", "String", "END", "", "", "Verify", False))
            output.Send(component.startFieldset("admelearning.aspx?DoAction=SaveExam", component.LangText(oTitle, True), "Exam"))
            output.Send(component.insHidden("ExamID", component.Request("ExamID", True)))
            output.Send(component.makeLabel("Course", True))
            output.Send("<select name=""CourseID"" style=""width:200px"">")
            For Each row In objRS.Tables(0).Rows
                ' Only the course whose CourseID string equals the exam's CourseID gets selected.
                ' In add mode oCourseID is blank, so none is marked.
                output.Send("<option value=""" & component.openNull(row.Item("CourseID")) & """" & IIf(oCourseID.ToString = component.openNull(row.Item("CourseID")).ToString, " selected=""selected""", "") & ">" & component.openNull(row.Item("CourseName")) & "</option>")
            Next
            output.Send("</select><br/>")
            output.Send(component.makeLabel("Exam Name", True))
            output.Send(component.insTextbox("ExamName", "200", "100", oExamName, "Textbox", "", "", "", "") & "<br/>")
            output.Send(component.makeLabel("Start Date", True))
            output.Send(component.insTextbox("StartDate", "80", "12", CStr(oStartDate), "Textbox", "", "", "", "") & "<br/>")
            output.Send(component.makeLabel("End Date", True))
            output.Send(component.insTextbox("EndDate", "80", "12", CStr(oEndDate), "Textbox", "", "", "", "") & "<br/>")
            output.Send(component.makeLabel("Description", True))
            output.Send(component.insTextarea("Description", "200", "70", oDescription) & "<br/>")
            output.Send(component.FieldsetButtons("javascript:Verify()", True))
            output.Send(component.endFieldset())
        End If

        objRS.Dispose()
        ' This section depends only on the request's ExamID, so it also appears when no courses
        ' exist and the form above was replaced by the error.
        If component.Request("ExamID", True) <> "" Then
            ' ExamID and CourseID are URL-encoded into the link to ModifyQuestion. The current
            ' portal ID is added so the question screen stays in the same portal.
            output.Send("<p align=""center"">" & component.insHref("/cwadmin/admelearning.aspx?DoAction=ModifyQuestion&ExamID=" & clsEncoding.UrlEncode(component.Request("ExamID", True)) & "&CourseID=" & clsEncoding.UrlEncode(component.Request("CourseID", True)) & "&PortalID=" & CStr(component.intPortalID), "Add Question", "", True) & "</p>")
            output.Send(ADM_ELearn_Question_Manage())
        End If ' EXAM ID

        strHTML = output.HTMLsource
        Return strHTML
    End Function


End Class
