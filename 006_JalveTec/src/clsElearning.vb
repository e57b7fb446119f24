Partial Public Class clsElearning
    ''' <summary>
    ''' Database access object. Every query in this class goes through its ExecuteSQL with a first
    ''' argument of 1, and only Tables(0) of the returned DataSet is read.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Helper object that supplies request values, language text, HTML widgets, currency formatting
    ''' and conversion of null fields through openNull.
    ''' </summary>
    Dim component As New clsFunctions

    ''' <summary>
    ''' Returns only the module's category layout, with links aimed at elearning.aspx. No course
    ''' data is queried here.
    ''' </summary>
    Public Function USR_ELearn_Main() As String
        Dim output As New StringBlock
        output.Send(component.Category_Layout_Load(GetModuleID, "elearning.aspx"))
        Return output.HTMLsource
    End Function

    ''' <summary>
    ''' Draws a search form that posts back to elearning.aspx?DoAction=Search. When SearchText is
    ''' non-empty, it lists the courses whose names contain that text. The matches are walked twice:
    ''' the first pass only counts, and the second renders, so the Credits and Price header cells
    ''' appear only when at least one row needs them.
    ''' </summary>
    Public Function USR_ELearn_Search() As String
        Dim output As New StringBlock
        ' Counts matched courses whose first shop product has a non-zero unit or recurring price.
        ' Only whether it is above zero matters.
        Dim myProductCount As Long = 0
        ' Counts matched courses with non-zero Credits. Like myProductCount, it only decides
        ' whether a column is drawn.
        Dim myCourseCount As Long = 0

        output.Send(component.startForm("elearning.aspx?DoAction=Search", "frmSearchElearning"))
        output.Send("<p align=""center"">")
        ' The textbox is refilled with the submitted SearchText, so the search terms stay visible
        ' on the results page.
        output.Send(component.LangText("Search") & "</b> " & component.insTextbox("SearchText", "150", "200", component.Request("SearchText")) & " ")
        ' The button submits by form name, so the name here must match the one given to startForm.
        output.Send(component.InsButton("Go", "javascript:document.frmSearchElearning.submit()") & "</p>")
        output.Send(component.endForm())

        '*************************************
        '*****  DISPLAY SEARCH RESULTS  ******
        '*************************************
        If component.Request("SearchText") <> ""

            'First get all courses with a matching name
            Dim DS As New DataSet
            ' The % on both sides matches the text anywhere in the name; for example, "web"
            ' matches "Intro to Web Design". The sort by CourseName fixes the row order that both
            ' passes share.
            DS = control.ExecuteSQL(1, "SELECT * FROM ELearnCourses WHERE CourseName LIKE '%" & component.FixWord(component.Request("SearchText")) & "%' ORDER BY CourseName")

            ' When nothing matches, no table is written, only the form.
            If DS.Tables(0).Rows.Count > 0

                Dim DS_Our As New DataSet
                Dim DS_Product As New DataSet
                Dim DR As DataRow

                '***********************
                '***** SHOW CONTENT
                '***********************
                output.Send("<table width=""95%"" align=""center"" class=""Table"">")
                output.Send("<tr class=""TableTitle"">")
                ' The search text is HTML-encoded before it is echoed into the title row.
                output.Send("<td colspan=""5""><b>" & component.LangText("Current Courses matching") & " <i>" & System.Web.HttpUtility.HtmlEncode(component.Request("SearchText")) & "</i></b></td>")
                output.Send("</tr><tr class=""TableHeader"">")
                output.Send("<td><b>" & component.LangText("Course Name") & "</b></td>")
                output.Send("<td><b>" & component.LangText("Instructor") & "</b></td>")

                'Figure out whether there is a cost associated with any course in this category
                For Each DR In DS.Tables(0).Rows
                    ' Val gives 0 for empty or non-numeric text, so such courses are not counted.
                    ' Any non-zero value counts, negatives included.
                    If Val(component.openNull(DR("Credits"))) <> 0

                        myCourseCount += 1
                    End If

                    'Need to get all products associated with the courseID
                    DS_Product = control.ExecuteSQL(1, "SELECT UnitPrice, RecurringPrice FROM ShopProducts WHERE ModelNumber='" & component.openNull(DR("CourseID")) & "' AND ProductName='" & component.openNull(DR("CourseName"), True) & "' AND ModuleID='" & GetModuleID & "'")

                    'If there is a result
                    If DS_Product.Tables(0).Rows.Count > 0

                        'If there IS a price
                        If Val(component.openNull(DS_Product.Tables(0).Rows(0).Item("UnitPrice"))) <> 0 Or Val(component.openNull(DS_Product.Tables(0).Rows(0).Item("RecurringPrice"))) <> 0

                            ' Either price alone is enough. UnitPrice 0 with RecurringPrice 25
                            ' still counts, and only the first product row is examined.
                            myProductCount += 1
                        End If
                    End If
                    ' A new DataSet is assigned on every iteration, so each one is disposed before
                    ' the next query replaces it.
                    DS_Product.Dispose()
                Next

                ' The header cells are conditional on the first-pass counts, and the body cells
                ' below test the same counts so the columns line up.
                If myCourseCount > 0
                    output.Send("<td width=""40"" align=""center""><b>" & component.LangText("Credits") & "</b></td>")
                End If
                If myProductCount > 0
                    output.Send("<td width=""60""><b>" & component.LangText("Price") & "</b></td>")
                End If
                output.Send("<td width=""135""><b>" & component.LangText("Start/End Date") & "</b></td>")
                output.Send("</tr>")

                ' Second pass, over the same rows in the same order, writing one table row per
                ' course.
                For Each DR In DS.Tables(0).Rows
                    output.Send("<tr class=""TableBody1"">")
                    ' The course link carries both CourseID and CatID taken from the course row
                    ' itself.
                    output.Send("<td valign=""top"">" & component.insHref("elearning.aspx?DoAction=ViewCourse&CourseID=" & component.openNull(DR("CourseID")) & "&CatID=" & component.openNull(DR("CatID")), component.openNull(DR("CourseName"))) & "</td>")

                    ' The stored Instructor value is looked up as a member Username.
                    DS_Our = control.ExecuteSQL(1, "SELECT * FROM Members WHERE Username='" & component.openNull(DR("Instructor"), True) & "'")
                    ' With no matching member, the raw Instructor value is shown. Otherwise the
                    ' cell reads "LastName, FirstName" from the first member row.
                    If DS_Our.Tables(0).Rows.Count = 0

                        output.Send("<td valign=""top"">" & component.openNull(DR("Instructor")) & "</td>")

                    Else

                        output.Send("<td valign=""top"">" & component.openNull(DS_Our.Tables(0).Rows(0).Item("LastName")) & ", " & component.openNull(DS_Our.Tables(0).Rows(0).Item("FirstName")) & "</td>")
                    End If
                    DS_Our.Dispose()

                    ' While the Credits column exists, every row writes a cell even for zero or
                    ' blank credits, keeping the table aligned.
                    If myCourseCount > 0
                        output.Send("<td width=""40"" align=""center"" valign=""top"">" & component.openNull(DR("Credits")) & "</td>")

                    ElseIf Val(component.openNull(DR("Credits"))) <> 0
                        output.Send("<td width=""40"" align=""center"" valign=""top"">" & component.openNull(DR("Credits")) & "</td>")
                    End If

                    ' The product is fetched again with the same filter as the first pass, this
                    ' time for its price fields.
                    DS_Our = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ModelNumber='" & component.openNull(DR("CourseID")) & "' AND ProductName='" & component.openNull(DR("CourseName"), True) & "' AND ModuleID='" & GetModuleID & "'")
                    If DS_Our.Tables(0).Rows.Count > 0
                        If myProductCount > 0

                            output.Send("<td width=""150"" valign=""top"">")

                            ' UnitPrice alone prints just that amount. UnitPrice with
                            ' RecurringPrice prints a "Setup" line and then a "Monthly" line. For
                            ' example, 50 and 10 give "Setup 50", a line break, then "Monthly 10".
                            ' RecurringPrice alone prints only the Monthly part.
                            If Val(component.openNull(DS_Our.Tables(0).Rows(0).Item("UnitPrice"))) <> 0
                                If Val(component.openNull(DS_Our.Tables(0).Rows(0).Item("RecurringPrice"))) <> 0
                                    output.Send("<b>" & component.LangText("Setup") & "</b> " & component.Format_Currency(component.openNull(DS_Our.Tables(0).Rows(0).Item("UnitPrice"))) & "<br/>")

                                Else
                                    output.Send(component.Format_Currency(component.openNull(DS_Our.Tables(0).Rows(0).Item("UnitPrice"))))
                                End If
                            End If

                            If Val(component.openNull(DS_Our.Tables(0).Rows(0).Item("RecurringPrice"))) <> 0
                                output.Send("<b>" & component.LangText("Monthly") & "</b> " & component.Format_Currency(component.openNull(DS_Our.Tables(0).Rows(0).Item("RecurringPrice"))))
                            End If
                            output.Send("</td>")
                        End If
                    ElseIf myProductCount > 0
                        ' A course with no product gets an empty cell, so the row stays aligned
                        ' whenever the Price column is present.
                        output.Send("<td width=""150"" valign=""top""></td>")
                    End If
                    DS_Our.Dispose()

                    ' Start and end dates are shown as stored, joined by a dash.
                    output.Send("<td width=""135"" valign=""top"">" & component.openNull(DR("StartDate")) & " - " & component.openNull(DR("EndDate")) & "</td>")

                    output.Send("</tr>")

                Next
                output.Send("</table>")
            End If
            ' The outer course DataSet is disposed once both passes are finished.
            DS.Dispose()

        End If

        Return output.HTMLsource
    End Function

    ''' <summary>
    ''' Writes the category layout, then the courses whose CatID equals the request's CatID. The
    ''' course list is queried twice: once to count which optional columns are needed, then again to
    ''' render them.
    ''' </summary>
    Public Function USR_ELearn_Category() As String
        Dim output As New StringBlock
        Dim myProductCount As Long = 0
        Dim myCourseCount As Long = 0
        ' Row number handed to drawColumn for body cells. Header cells use 0.
        Dim iRowCount As Integer = 0

        output.Send(component.Category_Layout_Load(GetModuleID, "elearning.aspx"))

        ' First get the classes for our site
        Dim DS_Our As New DataSet
        Dim DS_Product As New DataSet

        ' CatID passes through FixWord before it is placed in the query.
        DS_Our = control.ExecuteSQL(1, "SELECT * FROM ELearnCourses WHERE CatID='" & component.FixWord(component.Request("CatID")) & "' ORDER BY CourseName")

        If DS_Our.Tables(0).Rows.Count > 0
            ' The header row is opened here but ended only after the second query, so Credits,
            ' Price and date headers are appended to this same row.
            output.Send(component.startTable(GetModuleID))
            output.Send(component.startRow)
            output.Send(component.drawColumn(1, 0, "Course Name", True))
            output.Send(component.drawColumn(2, 0, "Instructor", True))

            'Figure out whether there is a cost associated with any course in this category
            Dim DR As DataRow
            For Each DR In DS_Our.Tables(0).Rows
                ' Unlike the search, only credits above zero count here.
                If Val(component.openNull(DR("Credits"))) > 0
                    myCourseCount += 1
                End If

                'Need to get all products associated with the courseID
                DS_Product = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ModelNumber='" & component.openNull(DR("CourseID")) & "' AND ModuleID='" & GetModuleID & "'")

                'If there is a result
                If DS_Product.Tables(0).Rows.Count > 0
                    'If there IS a price
                    If Val(component.openNull(DS_Product.Tables(0).Rows(0).Item("UnitPrice"))) <> 0 Or Val(component.openNull(DS_Product.Tables(0).Rows(0).Item("RecurringPrice"))) <> 0
                        ' Products are matched by ModelNumber and ModuleID only, without comparing
                        ' the product name as the search does.
                        myProductCount += 1
                    End If
                End If
                DS_Product.Dispose()
            Next
        End If
        ' This set is released here, and the same course query is run again below for rendering.
        DS_Our.Dispose()

        ' Now show the results
        DS_Our = control.ExecuteSQL(1, "SELECT * FROM ELearnCourses WHERE CatID='" & component.FixWord(component.Request("CatID")) & "' ORDER BY CourseName")

        ' The header row is finished only when the second query also returns rows.
        If DS_Our.Tables(0).Rows.Count > 0
            If myCourseCount > 0
                output.Send(component.drawColumn(3, 0, "Credits", True))
            End If
            If myProductCount > 0
                output.Send(component.drawColumn(4, 0, "Price", True))
            End If
            output.Send(component.drawColumn(5, 0, "Start/End Date", True))
            output.Send(component.endRow())

            Dim DR As DataRow
            For Each DR In DS_Our.Tables(0).Rows
                iRowCount += 1

                output.Send(component.startRow)

                ' The link's CatID comes from the request, URL-encoded, rather than from the
                ' course row.
                output.Send(component.drawColumn(1, iRowCount, component.insHref("elearning.aspx?DoAction=ViewCourse&CourseID=" & component.openNull(DR("CourseID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")), component.openNull(DR("CourseName")))))
                ' DS_Product is reused here for the instructor's member lookup before it is
                ' reassigned to the product query.
                DS_Product = control.ExecuteSQL(1, "SELECT * FROM Members WHERE Username='" & component.openNull(DR("Instructor"), True) & "'")
                If DS_Product.Tables(0).Rows.Count = 0

                    output.Send(component.drawColumn(2, iRowCount, component.openNull(DR("Instructor"))))

                Else

                    output.Send(component.drawColumn(2, iRowCount, component.openNull(DS_Product.Tables(0).Rows(0).Item("LastName")) & ", " & component.openNull(DS_Product.Tables(0).Rows(0).Item("FirstName"))))
                End If
                DS_Product.Dispose()

                ' The Credits cell is written only when the header included that column.
                If myCourseCount > 0
                    output.Send(component.drawColumn(3, iRowCount, component.openNull(DR("Credits"))))
                End If

                'Need to get all products associated with the courseID
                DS_Product = control.ExecuteSQL(1, "SELECT * FROM ShopProducts WHERE ModelNumber='" & component.openNull(DR("CourseID")) & "' AND ModuleID='" & GetModuleID & "'")

                'If there is a result
                If DS_Product.Tables(0).Rows.Count > 0
                    If myProductCount > 0
                        ' Pricing_Long_Price builds the price text from the unit price, recurring
                        ' price and RecurringCycle. Val turns empty or non-numeric prices into 0.
                        output.Send(component.drawColumn(3, iRowCount, component.Pricing_Long_Price(Val(component.openNull(DS_Product.Tables(0).Rows(0).Item("UnitPrice"))), Val(component.openNull(DS_Product.Tables(0).Rows(0).Item("RecurringPrice"))), component.openNull(DS_Product.Tables(0).Rows(0).Item("RecurringCycle")))))
                    End If
                ElseIf myProductCount > 0
                    ' A blank price cell keeps courses without a product aligned under the Price
                    ' header.
                    output.Send(component.drawColumn(3, iRowCount, ""))
                End If
                DS_Product.Dispose()

                ' Start and end dates are written as stored, separated by a dash.
                output.Send(component.drawColumn(3, iRowCount, component.openNull(DR("StartDate")) & " - " & component.openNull(DR("EndDate"))))

                output.Send(component.endRow())
            Next

            ' endTable is written only inside the branch that called startTable, so the tags stay
            ' paired.
            output.Send(component.endTable)
        End If
        DS_Our.Dispose()
        ' With no courses in the category, the result is just the category layout.
        Return output.HTMLsource
    End Function

End Class
