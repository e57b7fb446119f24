Partial Public Class clsElearning

    ''' <summary>
    ''' Lists the logged-in user's active enrolments as a table. The first pass over ELearnStudents
    ''' only decides whether any enrolled course has credits. The second pass re-queries the
    ''' enrolments and draws one row per course found. With no active enrolments the result is an
    ''' empty string.
    ''' </summary>
    Public Function USR_ELearn_Courses() As String
        Dim strOutput As New StringBlock
        Dim lngNumCourses As Long
        Dim lngCredits As Long
        Dim i As Integer
        Dim dsData As DataSet
        Dim dsCourses As DataSet
        Dim dsCourseList As DataSet
        Dim drSteps As DataRow
        Dim drCourses As DataRow
        Dim dsInst As DataSet

        USR_ELearn_Courses = ""

        '-- Configure variables
        lngCredits = 0
        lngNumCourses = 0
        i = 0

        '-- Check login
        component.RequireLogin("2", False, "", False)

        '-get coures they are registered for
        dsData = New DataSet
        dsData = control.ExecuteSQL(1, "SELECT * FROM ELearnStudents WHERE UserID='" & _
            component.Session_User_ID & "' AND Active=1")
        If dsData.Tables(0).Rows.Count > 0 Then
            '-- Get the courses
            For Each drCourses In dsData.Tables(0).Rows
                dsCourses = New DataSet
                dsCourses = control.ExecuteSQL(1, "SELECT * FROM ELearnCourses WHERE CourseID='" & _
                    component.openNull(drCourses.Item("CourseID"), True) & "' ORDER BY CourseName")
                For Each drSteps In dsCourses.Tables(0).Rows
                    ' lngCredits counts courses with non-zero credits; it does not sum them. It is
                    ' used only as a flag. Val turns blank or non-numeric text into 0, so credits
                    ' "3" adds 1 and "" adds nothing.
                    If Val(component.openNull(drSteps.Item("Credits"), False)) <> 0 Then
                        lngCredits += 1
                    End If
                Next
                dsCourses.Dispose()
            Next

            '-- Start a table
            strOutput.Send(component.startTable(GetModuleID))

            'draw the title bar
            strOutput.Send(component.drawTitleBar( _
                "My Courses/Schedule", IIf(lngCredits > 0, "4", "3"), "", True, "", True))

            strOutput.Send(component.startRow(0, "", ""))
            strOutput.Send(component.drawColumn(1, 0, "Course Name", True, "", 0, "", "", "", "", True, "", "", ""))
            strOutput.Send(component.drawColumn(2, 0, "Instructor", True, "", 0, "", "", "", "", True, "", "", ""))
            If lngCredits > 0 Then
                strOutput.Send(component.drawColumn(3, 0, "Credits", True, "", 0, "", "", "", "", True, "", "", ""))
            End If
            strOutput.Send(component.drawColumn(4, 0, "End Date", True, "", 0, "", "", "", "", True, "", "", ""))
            strOutput.Send(component.endRow())

            '-- Get the courses
            dsCourseList = New DataSet
            dsInst = New DataSet
            ' The enrolment query is run again for the drawing pass, so the row set is the same
            ' one the credit flag was computed from.
            dsCourses = control.ExecuteSQL(1, "SELECT * FROM ELearnStudents WHERE UserID='" & _
                component.Session_User_ID & "' AND Active=1")
            For Each drCourses In dsCourses.Tables(0).Rows
                dsCourseList = control.ExecuteSQL(1, "SELECT * FROM ELearnCourses WHERE CourseID='" & _
                    component.openNull(drCourses.Item("CourseID"), True) & "' ORDER BY CourseName")
                For Each drSteps In dsCourseList.Tables(0).Rows
                    ' i numbers data rows across all enrolments and is passed to drawColumn as the
                    ' row index. The header row uses 0.
                    i += 1

                    strOutput.Send(component.startRow(0, "", ""))

                    '-- Col 1
                    strOutput.Send(component.drawColumn(1, i, component.insHref("elearning.aspx?DoAction=ViewCourse&CourseID=" & _
                        component.openNull(drSteps.Item("CourseID"), False) & "&CatID=" & component.openNull(drSteps.Item("CatID"), False), _
                        component.openNull(drSteps.Item("CourseName"), False), "", False, "", "", "", "", "", True, ""), False, "", 0, "", "", "", "", True, "", "", ""))

                    '-- Col 2
                    dsInst = control.ExecuteSQL(1, "SELECT * FROM Members WHERE Username='" & _
                        component.openNull(dsCourseList.Tables(0).Rows(0).Item("Instructor"), True) & "'")
                    If dsInst.Tables(0).Rows.Count = 0 Then
                        strOutput.Send(component.drawColumn(2, i, component.openNull(drSteps.Item("Instructor"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    Else
                        strOutput.Send(component.drawColumn(2, i, component.openNull(dsInst.Tables(0).Rows(0).Item("LastName"), False) & ", " & component.openNull(dsInst.Tables(0).Rows(0).Item("FirstName"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    End If
                    dsInst.Dispose()

                    '-- Col 3
                    If lngCredits > 0 Then
                        strOutput.Send(component.drawColumn(3, i, component.openNull(drSteps.Item("Credits"), False), False, "", 0, "", "", "", "", True, "", "", ""))
                    End If

                    '-- Col 4
                    strOutput.Send(component.drawColumn(4, i, component.openNull(drSteps.Item("EndDate"), False), False, "", 0, "", "", "", "", True, "", "", ""))

                    strOutput.Send(component.endRow())
                Next
                dsCourseList.Dispose()
            Next
            dsCourses.Dispose()

            strOutput.Send(component.endTable())
        End If
        dsData.Dispose()

        USR_ELearn_Courses = strOutput.HTMLsource
    End Function

    ''' <summary>
    ''' Saves a homework item. The key is the posted HomeID, or a new identity when none is posted.
    ''' DueDate is normalised by Format_Date before saving. The record is written first, then the
    ''' uploaded attachment is saved under the same item ID, so the two share a key.
    ''' </summary>
    Public Sub PUB_ELearn_Assignment_Save()
        Dim lngItemID As String = ""

        If component.Request("HomeID", True) <> "" Then
            lngItemID = component.Request("HomeID", True)
        Else
            lngItemID = GetIdentity()
        End If

        component.UpdateRecord("CourseID,HWTitle,Description", "ELearnHomework", "HomeID", lngItemID, _
            "DueDate|$$|" & component.Format_Date(component.Request("DueDate", True), 2, 0), "HomeID|$$|" & lngItemID)

        'save the uploaded attachment
        component.Upload_Save_Record(GetModuleID, lngItemID, "AttachmentDir", "", "", "", "")

    End Sub

    ''' <summary>
    ''' Builds the admin course list: filter controls, a bulk-action selector, one page of rows with
    ''' checkboxes and edit links, and the page links. Courses are read once, sorted by start date,
    ''' end date and ID. Only the slice for the requested page is drawn.
    ''' </summary>
    Public Function ADM_ELearn_Course_Manage() As String
        Dim strOutput As New StringBlock
        Dim galCheckBoxes As ArrayList
        Dim galCBValues As ArrayList
        Dim strPath As String
        Dim lngPageCount As Integer
        Dim lngFirstRec As Integer
        Dim lngLastRec As Integer
        Dim lngMaxRecords As Integer
        Dim lngRecNum As Integer
        Dim lngPageNum As Integer
        Dim lngRowNum As Integer
        Dim intLoop As Integer
        Dim dsCourses As DataSet
        Dim strSQL As String
        Dim strFilterWhere As String

        ADM_ELearn_Course_Manage = ""

        '-- Configure variables
        strFilterWhere = ""
        strSQL = ""
        lngPageCount = 0
        lngFirstRec = 0
        lngLastRec = 0
        lngMaxRecords = 0
        lngRecNum = 0
        lngPageNum = 0
        strPath = ""
        lngRowNum = 0

        '-- Create new arraylists to store checkboxes
        galCheckBoxes = New ArrayList
        galCBValues = New ArrayList

        '-- Get the filtering WHERE clause
        strFilterWhere = component.Filter_Where_Clause(GetModuleID, False, "Mod.")

        '-- Draw the filters
        strOutput.Send(component.Filter_Effect(GetModuleID))

        '-- Read everything from the Module, and Categories table
        dsCourses = New DataSet
        strSQL = "SELECT Mod.* FROM ELearnCourses AS Mod,Categories AS CAT" & _
            component.Category_SQL_Manage_Select(strFilterWhere) & " ORDER BY Mod.StartDate,Mod.EndDate,Mod.CourseID"
        dsCourses = control.ExecuteSQL(1, strSQL)
        If dsCourses.Tables(0).Rows.Count = 0 Then
            strOutput.Send("<p class=""errorMsg"">" & component.LangText("No courses have been added.", True) & "</p>")
        Else

            '-- Draw Filter Form
            strOutput.Send(component.startForm("/cwadmin/admelearning.aspx?PortalID=" & component.intPortalID, "frmCourses", "post", False, "", ""))

            '-- Draw all the Inputs for this form.
            strOutput.Send(component.Filter_Inputs(GetModuleID))

            '-- Add checkbox item
            galCheckBoxes.Add("Delete courses")
            galCBValues.Add("DeleteCourse")
            galCheckBoxes.Add("Copy to category")
            galCBValues.Add("CopyCategory")
            galCheckBoxes.Add("Move to category")
            galCBValues.Add("MoveCategory")

            '-- Draw Action drop down and Next button
            strOutput.Send(component.drawFilterTable(galCheckBoxes, galCBValues, "frmCourses", True, "DoAction"))

            '-- Start a table
            strOutput.Send(component.startTable(GetModuleID))

            'draw the title bar
            strOutput.Send(component.drawTitleBar("Manage Courses", "4", "", True, "", True))

            strOutput.Send(component.startRow(0, "", ""))
            strOutput.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            strOutput.Send(component.drawColumn(2, 0, "Course Name", True, "", 0, "", "", "", "", True, "", "", ""))
            strOutput.Send(component.drawColumn(3, 0, "Start Date", True, "", 0, "", "", "", "", True, "", "", ""))
            strOutput.Send(component.drawColumn(4, 0, "Credits", True, "", 0, "", "", "", "", True, "", "", ""))
            strOutput.Send(component.endRow())

            '-- Get the passed parameters
            lngPageNum = Val(component.Request("Page", True))

            '-- Set RecordNumber Start Point
            lngMaxRecords = Val(component.Setup(992, "RecPerAPage")) - 1

            '-- Get PageCount
            lngRecNum = dsCourses.Tables(0).Rows.Count
            If lngMaxRecords <> 0 Then lngPageCount = lngRecNum / lngMaxRecords
            If (lngRecNum Mod 20) <> 0 Then
                lngPageCount = lngPageCount
            End If

            '-- Assign Last Record
            If lngPageNum <= 1 Then
                lngFirstRec = 0
                lngPageNum = 1
            Else
                lngFirstRec = (lngPageNum * lngMaxRecords) - lngMaxRecords + lngPageNum - 1
            End If

            '-- Get Last Record
            lngLastRec = lngFirstRec + lngMaxRecords

            '-- Check for Last Page
            If lngRecNum < lngLastRec Then
                lngLastRec = lngRecNum - 1
            End If

            '-- Display Records
            lngRowNum = 1
            For intLoop = lngFirstRec To lngLastRec
                ' This catches the case where the row count equals lngLastRec, which the clamp
                ' above does not shorten. For example, 29 rows on page 3 stops at index 28.
                If dsCourses.Tables(0).Rows.Count = intLoop Then Exit For
                lngRowNum = lngRowNum + 1

                ' One edit link is shared by the name, date and credits cells. It carries the
                ' category, course ID, active filters and portal back to ModifyCourse.
                strPath = "/cwadmin/admelearning.aspx?DoAction=ModifyCourse&CatID=" & _
                    clsEncoding.UrlEncode(component.Request("CatID", True)) & "&CourseID=" & _
                    component.openNull(dsCourses.Tables(0).Rows(intLoop).Item("CourseID"), False) & _
                    component.Filter_QueryString(GetModuleID, True) & "&PortalID=" & component.intPortalID

                strOutput.Send(component.startRow(lngRowNum, "", ""))
                ' Each row's checkbox is named CourseID and holds that course's ID, so the checked
                ' rows post their IDs with the chosen bulk action.
                strOutput.Send(component.drawColumn(1, lngRowNum, _
                    component.insCheckbox("CourseID", component.openNull( _
                    dsCourses.Tables(0).Rows(intLoop).Item("CourseID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                strOutput.Send(component.drawColumn(2, lngRowNum, _
                    component.openNull(dsCourses.Tables(0).Rows(intLoop).Item("CourseName"), False), False, "", 0, strPath, "", "", "", True, "", "", ""))
                strOutput.Send(component.drawColumn(3, lngRowNum, _
                    component.openNull(dsCourses.Tables(0).Rows(intLoop).Item("StartDate"), False), False, "", 0, strPath, "", "", "", True, "", "", ""))
                strOutput.Send(component.drawColumn(4, lngRowNum, _
                    component.openNull(dsCourses.Tables(0).Rows(intLoop).Item("Credits"), False), False, "", 0, strPath, "", "", "", True, "", "", ""))
                strOutput.Send(component.endRow())
            Next

            '-- End the table
            strOutput.Send(component.endTable())

            '-- Send these recordsets to be Paged
            strOutput.Send(component.PageList(lngRecNum, lngMaxRecords, lngPageNum, "/cwadmin/admelearning.aspx?DoAction=ManageCourses&PortalID=" _
                & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&", ""))
        End If
        dsCourses.Dispose()

        ADM_ELearn_Course_Manage = strOutput.HTMLsource
    End Function

    ''' <summary>
    ''' Writes the course row, then its ShopProducts row. Both are keyed by the posted CourseID, or
    ''' a new identity when none is posted. CreateDate is set to today on every save, edits
    ''' included.
    ''' </summary>
    Public Sub ADM_ELearn_Course_Save()
        Dim lngCourseID As String = ""

        If component.Request("CourseID", True) <> "" Then
            lngCourseID = component.Request("CourseID", True)
        Else
            lngCourseID = GetIdentity()
        End If

        component.UpdateRecord("CatID,Instructor,CourseName,Credits", "ELearnCourses", "CourseID", lngCourseID, _
            "CreateDate|%|StartDate|%|EndDate|$$|" & component.Format_Date(Today, 2, 0) & "|%|" & component.Format_Date(component.Request("StartDate", True), 2, 0) & "|%|" & component.Format_Date(component.Request("EndDate", True), 2, 0), "CourseID|$$|" & lngCourseID)

        ' The product is keyed by ModelNumber and ModuleID with the values course ID and
        ' GetModuleID, the pair ADM_ELearn_Course_Modify reads back. ProductName, UnitPrice and
        ' Description come from the course name, course price and course description fields. The
        ' three affiliate fields are written as 0. The ProductID key value comes from a further
        ' GetIdentity call.
        component.UpdateRecord("CatID,RecurringPrice,RecurringCycle", "ShopProducts", "ModelNumber,ModuleID", lngCourseID & "," & GetModuleID, _
            "ModelNumber|%|ProductName|%|UnitPrice|%|ModuleID|%|Description|%|AffiliateUnitPrice|%|AffiliateRecurringPrice|%|ExcludeAffiliate|$$|" & lngCourseID & "|%|" & _
            component.Request("CourseName", True) & "|%|" & component.Request("CoursePrice", True) & "|%|" & GetModuleID & "|%|" & _
            component.Request("CourseDescription", True) & "|%|" & "0|%|0|%|0", _
            "ProductID|$$|" & GetIdentity())

    End Sub

End Class
