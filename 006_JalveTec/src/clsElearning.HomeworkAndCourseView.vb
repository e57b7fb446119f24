Imports System.Web.HttpContext

Partial Public Class clsElearning


#Region "USER"

    ''' <summary>
    ''' Serves the student pages: the homework list, the homework upload form, and a course page
    ''' that either enrolls the signed-in user at no charge or sends them to the cart. The homework
    ''' list and the upload both require login, use the session user ID, and meet in
    ''' ELearnHomeUsers. The upload inserts one row per submission, and the list uses whether such a
    ''' row exists to move homework from the due table to the submitted table. The course page first
    ''' handles a SaveCourse post, reading prices from the ShopProducts row matched by CourseID,
    ''' course name and module, then renders the course details and a form that posts back to itself
    ''' with DoAction=SaveCourse. Each function returns the HTML collected in a StringBlock.
    ''' </summary>
    Public Function USR_ELearn_Homework() As String
        Dim objStringBlock As New StringBlock
        Dim i As Integer = 0
        Dim rstHome As DataSet
        Dim rstUser As DataSet
        Dim rstSub As DataSet

        component.RequireLogin("2")

        rstHome = New DataSet
        ' Only the first active enrollment row is read, so a student active in several courses
        ' sees homework for just one course, whichever row the query returns first.
        rstHome = control.ExecuteSQL(1, "SELECT * FROM ELearnStudents WHERE UserID='" & component.Session_User_ID & "' AND Active=1")
        If rstHome.Tables(0).Rows.Count > 0 Then
            rstUser = New DataSet
            rstSub = New DataSet

            ' Due homework is limited to a DueDate on or after today, as formatted by
            ' Format_Date(Now(), 6, 0), and is listed latest due date first. FileName comes from
            ' Upload_SQL_Select keyed by HW.HomeID.
            rstUser = control.ExecuteSQL(1, "SELECT HW.*," & component.Upload_SQL_Select("HW.HomeID", GetModuleID, "1", "FileName", "") & _
                                         " FROM ELearnHomework AS HW WHERE HW.CourseID='" & _
                                         component.openNull(rstHome.Tables(0).Rows(0)("CourseID"), True) & "' AND HW.DueDate >= '" & component.Format_Date(Now(), 6, 0) & "' ORDER BY HW.DueDate DESC")
            ' This message appears only when nothing is due at all. If every due item has already
            ' been submitted, the table is still drawn, holding only its header row.
            If rstUser.Tables(0).Rows.Count = 0 Then
                objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("No current homework due.") & "</p>")
            Else
                ' Header cells pass 0 as drawColumn's second argument, while data rows pass the
                ' running counter i, which starts at 1.
                objStringBlock.Send(component.startTable(GetModuleID))
                objStringBlock.Send(component.drawTitleBar("Due Homework", "4"))
                objStringBlock.Send(component.startRow())
                objStringBlock.Send(component.drawColumn(1, 0, "Title", True))
                objStringBlock.Send(component.drawColumn(2, 0, "Description", True))
                objStringBlock.Send(component.drawColumn(3, 0, "Due Date", True))
                objStringBlock.Send(component.drawColumn(4, 0, "Download", True))
                objStringBlock.Send(component.endRow())

                For Each drUser As DataRow In rstUser.Tables(0).Rows
                    ' A homework item counts as submitted as soon as any ELearnHomeUsers row
                    ' exists for this user and HomeID, graded or not. Such items are left out here
                    ' and appear in the second table instead.
                    rstSub = control.ExecuteSQL(1, "SELECT * FROM ELearnHomeUsers WHERE UserID='" & component.Session_User_ID & "' AND HomeID='" & component.openNull(drUser("HomeID"), True) & "'")
                    If rstSub.Tables(0).Rows.Count <= 0 Then
                        i = i + 1
                        objStringBlock.Send(component.startRow)
                        ' The title links to the SubmitHomework action with HomeID and CourseID,
                        ' which USR_ELearn_Homework_Submit copies into hidden fields.
                        objStringBlock.Send(component.drawColumn(1, i, component.insHref("elearning.aspx?DoAction=SubmitHomework&HomeID=" & component.openNull(drUser("HomeID"), False) & _
                                                                                         "&CourseID=" & component.openNull(drUser("CourseID"), False), component.openNull(drUser("HWTitle")), "", False), False))
                        objStringBlock.Send(component.drawColumn(2, i, component.openNull(drUser("Description"), False), False))
                        objStringBlock.Send(component.drawColumn(3, i, component.openNull(drUser("DueDate"), False), False))
                        ' The download URL is the AttachmentDir directory value with the stored
                        ' file name appended.
                        objStringBlock.Send(component.drawColumn(4, i, component.insHref(component.GetDirValue("AttachmentDir", True) & component.openNull(drUser("FileName"), False), "Download", "_blank", True), False))
                        objStringBlock.Send(component.endRow())
                    End If
                    rstSub.Dispose()
                Next
                objStringBlock.Send(component.endTable & "<br/>")
            End If
            rstUser.Dispose()

            'Now show past homework submitted
            rstUser = control.ExecuteSQL(1, "SELECT * FROM ELearnHomework WHERE CourseID='" & component.openNull(rstHome.Tables(0).Rows(0)("CourseID"), True) & "' ORDER BY DueDate DESC")
            If rstUser.Tables(0).Rows.Count > 0 Then
                ' The counter restarts so that the second table's rows are numbered from 1 again.
                i = 0
                objStringBlock.Send(component.startTable(GetModuleID))
                objStringBlock.Send(component.drawTitleBar("Submitted Homework", "3"))
                objStringBlock.Send(component.startRow())
                objStringBlock.Send(component.drawColumn(1, 0, "Title", True))
                objStringBlock.Send(component.drawColumn(2, 0, "Notes", True))
                objStringBlock.Send(component.drawColumn(3, 0, "Grade", True))
                objStringBlock.Send(component.endRow())

                For Each drUser As DataRow In rstUser.Tables(0).Rows
                    rstSub = control.ExecuteSQL(1, "SELECT * FROM ELearnHomeUsers WHERE UserID='" & component.Session_User_ID & "' AND HomeID='" & component.openNull(drUser("HomeID"), True) & "'")
                    If rstSub.Tables(0).Rows.Count > 0 Then
                        i = i + 1
                        objStringBlock.Send(component.startRow)
                        objStringBlock.Send(component.drawColumn(1, i, component.openNull(drUser("HWTitle")), False))
                        ' Empty notes or an empty grade show N/A. A grade is shown with a percent
                        ' sign appended, so a stored 85 reads 85%.
                        If component.openNull(rstSub.Tables(0).Rows(0)("HomeNotes")) <> "" Then
                            objStringBlock.Send(component.drawColumn(2, i, component.openNull(rstSub.Tables(0).Rows(0)("HomeNotes")), False))
                        Else
                            objStringBlock.Send(component.drawColumn(2, i, component.LangText("N/A"), False))
                        End If
                        If component.openNull(rstSub.Tables(0).Rows(0)("Grade")) <> "" Then
                            objStringBlock.Send(component.drawColumn(3, i, component.openNull(rstSub.Tables(0).Rows(0)("Grade")) & "%", False))
                        Else
                            objStringBlock.Send(component.drawColumn(3, i, component.LangText("N/A"), False))
                        End If
                        objStringBlock.Send(component.endRow())
                    End If
                    rstSub.Dispose()
                Next
                objStringBlock.Send(component.endTable)
            End If
            rstUser.Dispose()
        End If
        rstHome.Dispose()

        USR_ELearn_Homework = objStringBlock.HTMLsource

    End Function

    ''' <summary>
    ''' Handles both halves of a homework submission: on DoAction=SaveHomework it records the
    ''' submission and its file, and otherwise it draws the upload form that posts to upload.aspx
    ''' with that action.
    ''' </summary>
    Public Function USR_ELearn_Homework_Submit() As String
        Dim objStringBlock As New StringBlock
        Dim strNewID As String = ""

        component.RequireLogin("2")

        If component.Request("DoAction", True) = "SaveHomework" Then
            ' One new ID is used both as the ELearnHomeUsers key and as the record ID given to
            ' Upload_Save_Record. The grading page's Upload_SQL_Select on E.HUserID finds the file
            ' through this shared ID.
            strNewID = GetIdentity()
            ' The row starts with Approved '0' and the database server's getDate() as DatePosted.
            ' Grade and HomeNotes are left for ADM_ELearn_Assignment_Grade to fill in.
            control.ExecuteSQL(0, "INSERT INTO ELearnHomeUsers (HUserID, HomeID, UserID, Approved, DatePosted) VALUES('" & strNewID & _
                               "','" & component.FixWord(component.Request("HomeID", True)) & "', '" & component.Session_User_ID & _
                               "', '0', getDate())")
            'Save new file uploaded
            component.Upload_Save_Record(GetModuleID, strNewID, "AttachmentDir", "", component.Request("FileName", True), component.Session_User_ID)
            ' Returns to the homework list, where this HomeID now appears in the submitted table.
            component.Redirect("elearning.aspx?DoAction=Homework")
        End If

        'upload form
        objStringBlock.Send(component.Verify_Form("frmHomework", "FileName", "File Upload", "String", "START"))
        objStringBlock.Send(component.Verify_Form("frmHomework", "", "", "", "END"))
        ' The form posts to upload.aspx rather than elearning.aspx and sends the hidden
        ' UploadDirectory, PageName, ModuleID and FileType values. HomeID and CourseID carry the
        ' request's values through to the SaveHomework step.
        objStringBlock.Send(component.startFieldset("upload.aspx?DoAction=SaveHomework", "Submit Homework", "Homework", True, True))
        objStringBlock.Send(component.insHidden("UploadDirectory", "AttachmentDir"))
        objStringBlock.Send(component.insHidden("PageName", "elearning.aspx"))
        objStringBlock.Send(component.insHidden("ModuleID", GetModuleID))
        objStringBlock.Send(component.insHidden("FileType", "All"))
        objStringBlock.Send(component.insHidden("CourseID", component.Request("CourseID", True)))
        objStringBlock.Send(component.insHidden("HomeID", component.Request("HomeID", True)))
        objStringBlock.Send(component.makeLabel("File Name", True))
        objStringBlock.Send(component.insFileUpload("200", "FileName") & "<br/>")
        objStringBlock.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
        objStringBlock.Send(component.endFieldset())

        USR_ELearn_Homework_Submit = objStringBlock.HTMLsource

    End Function

    ''' <summary>
    ''' Shows one course to a visitor and, on a SaveCourse post, enrolls the signed-in user. A free
    ''' course makes the enrollment active at once; otherwise the enrollment is inactive and the
    ''' course goes into the shopping cart.
    ''' </summary>
    Public Function USR_ELearn_Course_View() As String
        Dim objStringBlock As New StringBlock
        Dim rstCourse As DataSet = New DataSet

        'Save Course
        If component.Request("DoAction", True) = "SaveCourse" Then
            ' A visitor without a session name is sent to login. The comebackto value is this
            ' script plus the URL-encoded query string and the posted course, category, active,
            ' item and price fields, so the request can be repeated after login; the function then
            ' returns an empty string.
            If component.Session_User_Name() = "" Then
                component.Redirect("login.aspx?comebackto=" & Current.Request.ServerVariables("SCRIPT_NAME") & "?" & clsEncoding.UrlEncode(Current.Request.ServerVariables("QUERY_STRING") & "&CourseID=" & component.Request("CourseID", True) & "&CatID=" & component.Request("CatID", True) & "&Active=" & component.Request("Active", True) & "&Item=" & component.Request("Item", True) & "&Price=" & component.Request("Price", True) & "&RecurringPrice=" & component.Request("RecurringPrice", True) & "&RecurringCycle=" & component.Request("RecurringCycle", True)))
                Return ""
            End If

            Dim intActive As Integer = 0
            ' Item starts as the posted value but is replaced by the stored CourseName when the
            ' course exists. Prices and the active flag come only from the database, never from
            ' the posted Price, RecurringPrice or Active fields.
            Dim strItem As String = component.Request("Item", True)
            Dim dblPrice As Double = 0
            Dim dblRecurringPrice As Double = 0
            Dim strRecurringCycle As String = ""

            rstCourse = control.ExecuteSQL(1, "SELECT * FROM ELearnCourses WHERE CourseID='" & component.FixWord(component.Request("CourseID", True)) & "'")
            If rstCourse.Tables(0).Rows.Count > 0 Then
                strItem = component.openNull(rstCourse.Tables(0).Rows(0)("CourseName"))
                ' The shop product is matched on ModelNumber equal to CourseID, ProductName equal
                ' to CourseName, and this module's ID; the display section below uses the same
                ' three keys.
                Dim rstShopSave As DataSet = control.ExecuteSQL(1, "SELECT UnitPrice,RecurringPrice,RecurringCycle FROM ShopProducts WHERE ModelNumber='" & component.FixWord(component.Request("CourseID", True)) & "' AND ProductName='" & _
                    component.openNull(rstCourse.Tables(0).Rows(0)("CourseName"), True) & "' AND ModuleID='" & GetModuleID & "'")
                If rstShopSave.Tables(0).Rows.Count > 0 Then
                    dblPrice = Val(component.openNull(rstShopSave.Tables(0).Rows(0)("UnitPrice")))
                    dblRecurringPrice = Val(component.openNull(rstShopSave.Tables(0).Rows(0)("RecurringPrice")))
                    strRecurringCycle = component.openNull(rstShopSave.Tables(0).Rows(0)("RecurringCycle"))
                    ' The enrollment is active at once only when both prices are zero. For
                    ' example, UnitPrice 0 with RecurringPrice 9.95 stays inactive and goes to the
                    ' cart. With no product row, intActive stays 0 and the cart item gets a price
                    ' of 0.
                    If dblPrice = 0 And dblRecurringPrice = 0 Then
                        intActive = 1
                    End If
                End If
                rstShopSave.Dispose()
            End If
            rstCourse.Dispose()

            ' Only an active enrollment stops the insert. An inactive row left by an earlier cart
            ' attempt does not, so each further attempt inserts another row.
            rstCourse = control.ExecuteSQL(1, "SELECT * FROM ELearnStudents WHERE CourseID='" & component.FixWord(component.Request("CourseID", True)) & "' AND UserID='" & _
                component.Session_User_ID & "' AND Active='1'")
            If rstCourse.Tables(0).Rows.Count = 0 Then
                ' The new row takes a fresh GetIdentity ID and today's date, in the same
                ' Format_Date(Now(), 6, 0) form used for the homework due-date filter.
                control.ExecuteSQL(0, "INSERT INTO ELearnStudents (StudentID,CourseID, UserID, DateEnrolled, Active) VALUES('" & GetIdentity() & _
                                   "','" & component.FixWord(component.Request("CourseID", True)) & "', '" & _
                                   component.Session_User_ID & "', '" & component.Format_Date(Now(), 6, 0) & "', '" & _
                                   intActive & "')")
                'redirect kindly
                If intActive = 1 Then
                    component.Redirect("elearning.aspx?DoAction=CourseRegistered&CourseID=" & clsEncoding.UrlEncode(component.Request("CourseID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)))
                Else
                    ' A paid course redirects to the URL returned by Add_Cart_Item for one unit of
                    ' strItem, using the database prices and recurring cycle.
                    component.Redirect(component.Add_Cart_Item(strItem, 1, dblPrice, 0, dblRecurringPrice, strRecurringCycle, GetModuleID))
                End If
            Else
                ' A student who is already active is redirected to CourseExists and is not
                ' enrolled a second time.
                component.Redirect("elearning.aspx?DoAction=CourseExists&CourseID=" & clsEncoding.UrlEncode(component.Request("CourseID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)))
            End If
            rstCourse.Dispose()

        End If

        rstCourse = control.ExecuteSQL(1, "SELECT * FROM ELearnCourses WHERE CourseID='" & component.FixWord(component.Request("CourseID", True)) & "'")
        If rstCourse.Tables(0).Rows.Count = 0 Then
            ' A missing course renders Error_Show(102) and draws no form.
            objStringBlock.Send(component.Error_Show(102))
        Else
            ' The instructor, matched by username against the session name without regard to case,
            ' also gets a Manage Course link that opens the admin ModifyCourse page in a new
            ' window.
            If LCase(component.openNull(rstCourse.Tables(0).Rows(0)("Instructor"))) = LCase(component.Session_User_Name) Then
                objStringBlock.Send("<p align=""center"">" & component.insHref("javascript:OpenWindow('/cwadmin/admelearning.aspx?DoAction=ModifyCourse&CourseID=" & clsEncoding.UrlEncode(component.Request("CourseID", True)) & "&PortalID=" & component.intPortalID & "','_blank','yes','no','650','900','yes','no','no','yes')", "Manage Course") & "</p>")
            End If
            Dim rstPrice As DataSet = New DataSet
            objStringBlock.Send(component.startForm("elearning.aspx?DoAction=SaveCourse", "frmAddCart", "post"))
            objStringBlock.Send(component.insHidden("CatID", component.Request("CatID", True)))
            ' CourseID and Item come from the stored course, not from the request, so the
            ' SaveCourse post names the course as it is stored.
            objStringBlock.Send(component.insHidden("CourseID", component.openNull(rstCourse.Tables(0).Rows(0)("CourseID"))))
            objStringBlock.Send(component.insHidden("Item", component.openNull(rstCourse.Tables(0).Rows(0)("CourseName"))))

            ' The Price fields are posted, but SaveCourse reads prices from ShopProducts again;
            ' the posted values reach only the login comebackto URL.
            rstPrice = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ModelNumber='" & component.openNull(rstCourse.Tables(0).Rows(0)("CourseID"), True) & "' AND ProductName='" & _
                component.openNull(rstCourse.Tables(0).Rows(0)("CourseName"), True) & "' AND ModuleID='" & GetModuleID & "'")
            If rstPrice.Tables(0).Rows.Count > 0 Then
                objStringBlock.Send(component.insHidden("Price", component.openNull(rstPrice.Tables(0).Rows(0)("UnitPrice"))))
                objStringBlock.Send(component.insHidden("RecurringPrice", component.openNull(rstPrice.Tables(0).Rows(0)("RecurringPrice"))))
                objStringBlock.Send(component.insHidden("RecurringCycle", component.openNull(rstPrice.Tables(0).Rows(0)("RecurringCycle"))))
            End If
            rstPrice.Dispose()

            objStringBlock.Send(component.drawHeading(component.openNull(rstCourse.Tables(0).Rows(0)("CourseName"))))
            objStringBlock.Send(component.makeLabel("Instructor"))
            ' rstPrice is reused for the instructor lookup: a Members match shows "LastName,
            ' FirstName", and otherwise the raw Instructor value is shown.
            rstPrice = control.ExecuteSQL(1, "SELECT * FROM Members WHERE Username='" & component.openNull(rstCourse.Tables(0).Rows(0)("Instructor"), True) & "'")
            If rstPrice.Tables(0).Rows.Count = 0 Then
                objStringBlock.Send(component.openNull(rstCourse.Tables(0).Rows(0)("Instructor")) & "<br/>")
            Else
                objStringBlock.Send(component.openNull(rstPrice.Tables(0).Rows(0)("LastName")) & ", " & component.openNull(rstPrice.Tables(0).Rows(0)("FirstName")) & "<br/>")
            End If
            rstPrice.Dispose()
            ' Credits show only when Val is non-zero, so "3" prints while an empty value or "0"
            ' hides the line.
            If Val(component.openNull(rstCourse.Tables(0).Rows(0)("Credits"))) <> 0 Then
                objStringBlock.Send(component.makeLabel("Credits"))
                objStringBlock.Send(component.openNull(rstCourse.Tables(0).Rows(0)("Credits")) & "<br/>")
            End If
            objStringBlock.Send(component.makeLabel("Start Date"))
            objStringBlock.Send(component.openNull(rstCourse.Tables(0).Rows(0)("StartDate")) & "<br/>")
            objStringBlock.Send(component.makeLabel("End Date"))
            objStringBlock.Send(component.openNull(rstCourse.Tables(0).Rows(0)("EndDate")) & "<br/>")

            'get price group
            rstPrice = control.ExecuteSQL(1, "SELECT UnitPrice,RecurringPrice,RecurringCycle,Description FROM ShopProducts WHERE ModelNumber='" & component.openNull(rstCourse.Tables(0).Rows(0)("CourseID"), True) & "' AND ProductName='" & component.openNull(rstCourse.Tables(0).Rows(0)("CourseName"), True) & "' AND ModuleID='" & GetModuleID & "'")
            If rstPrice.Tables(0).Rows.Count > 0 Then
                objStringBlock.Send(component.makeLabel("Pricing"))
                objStringBlock.Send(component.Pricing_Long_Price(Val(component.openNull(rstPrice.Tables(0).Rows(0)("UnitPrice"))), Val(component.openNull(rstPrice.Tables(0).Rows(0)("RecurringPrice"))), component.openNull(rstPrice.Tables(0).Rows(0)("RecurringCycle"))) & "<br/>")
                objStringBlock.Send("<br/>" & component.openNull(rstPrice.Tables(0).Rows(0)("Description")))
            End If
            rstPrice.Dispose()

            ' The Add to Cart or Take Course button appears only for a user who is not actively
            ' enrolled, and only when a ShopProducts row exists. An enrolled user, or a course
            ' with no product row, gets a form with no button.
            rstPrice = control.ExecuteSQL(1, "SELECT * FROM ELearnStudents WHERE UserID='" & component.Session_User_ID & "' AND CourseID='" & component.FixWord(component.Request("CourseID", True)) & "' AND Active='1'")
            If rstPrice.Tables(0).Rows.Count = 0 Then
                Dim rstShop As DataSet = New DataSet
                rstShop = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ModelNumber='" & component.FixWord(component.Request("CourseID", True)) & "' AND ProductName='" & component.openNull(rstCourse.Tables(0).Rows(0)("CourseName"), True) & "' AND ModuleID='" & GetModuleID & "'")
                If rstShop.Tables(0).Rows.Count > 0 Then
                    ' Any non-zero unit or recurring price takes the paid path. The hidden Active
                    ' value mirrors the rule that SaveCourse applies again on the server.
                    If Val(component.openNull(rstShop.Tables(0).Rows(0)("UnitPrice"))) <> 0 Or Val(component.openNull(rstShop.Tables(0).Rows(0)("RecurringPrice"))) <> 0 Then
                        objStringBlock.Send(component.insHidden("Active", "0"))
                        objStringBlock.Send("<p align=""center"">" & component.InsButton("Add to Cart", "javascript:document.frmAddCart.submit()") & "</p>")
                    Else
                        objStringBlock.Send(component.insHidden("Active", "1"))
                        objStringBlock.Send("<p align=""center"">" & component.InsButton("Take Course", "javascript:document.frmAddCart.submit()") & "</p>")
                    End If
                End If
                rstShop.Dispose()
            End If
            rstPrice.Dispose()
            objStringBlock.Send(component.endForm())
        End If
        rstCourse.Dispose()

        USR_ELearn_Course_View = objStringBlock.HTMLsource

    End Function

#End Region

End Class
