Imports System.Web

''' <summary>
''' Builds the HTML for the review screens, both the admin pages and the public pages, and writes
''' review data to three tables. UserReviewQuestions holds the questions and UserReviewCustomOptions
''' holds the dropdown choices for custom questions. UserReviewAnswers holds one row per answer plus
''' one title row per review, marked by QuestionID '0'. Each screen method collects its markup in a
''' StringBlock and returns HTMLsource. Save and delete methods write through control and then
''' redirect through component.
''' </summary>
Public Class clsReviews
    ''' <summary>
    ''' Every database call goes through this object. Mode 0 is used for DELETE and INSERT
    ''' statements whose result is ignored. Mode 1 is used for SELECTs whose returned DataSet is
    ''' read. Each DataSet is disposed once the method has finished reading it.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Supplies request values, setup values, language text, HTML building helpers, redirects and
    ''' the current portal and user ids that every method here reads.
    ''' </summary>
    Private component As New clsFunctions
    ''' <summary>
    ''' The module number passed to the category, table, points and activity helpers, so they act on
    ''' the review module.
    ''' </summary>
    Private Const GetModuleID As Long = 36
    
    '*****************************************
    '*               ADMIN REVIEWS           *
    '*****************************************
    Public Function ADM_Reviews_Question_Modify() As String
        ' Handles both saving and showing a question. When DoAction is SaveQuestion, the posted
        ' fields are written and the page redirects. Otherwise the question named by QuestionID is
        ' loaded, or blank defaults are used, and the add/edit form is returned. The form posts
        ' back to this same action.
        Dim strOutput As New StringBlock
        Dim formTitle As String = ""
        Dim formQuestion As String = ""
        Dim formCustom As String = ""
        ' The form* strings hold attribute fragments such as ' selected="selected"' or '
        ' checked="checked"', spliced straight into the option and checkbox tags. An empty string
        ' leaves that choice unmarked. The *Selected and plain pair for each dropdown decides
        ' which of Yes or No is preselected.
        Dim formCustomSelected As String = ""
        Dim formRating As String = ""
        Dim formRatingSelected As String = ""
        Dim formTextareaBox As String = ""
        Dim formSharedQuestion As String = ""
        Dim formPortalID As String = ""
        Dim formRequired As String = ""
        Dim formQuestionID As String = ""
        If component.Request("DoAction", True) = "SaveQuestion" Then
            ' A posted QuestionID means an existing question is being edited. An empty one means a
            ' new question, so a fresh identity becomes its key.
            If component.Request("QuestionID", True) <> "" Then
                formQuestionID = component.Request("QuestionID", True)
            Else
                formQuestionID = modIdentity.GetIdentity
            End If
            ' Saves the listed question columns into UserReviewQuestions, keyed on QuestionID. The
            ' last argument passes the QuestionID column and value as a name|$$|value pair.
            component.UpdateRecord("CatID,Questions,Custom,Rating,TextareaBox,SharedQuestion,PortalID,Required", "UserReviewQuestions", "QuestionID", formQuestionID, "", "QuestionID|$$|" & formQuestionID)
            ' Reads up to ten option boxes, Option1 to Option10, and adds a row for each one that
            ' is not empty. The edit form shows only Option1 to Option5 when options already
            ' exist, so in that case boxes 6 to 10 are simply absent and skipped. Each added
            ' option gets its own new OptionID.
            For count1 As Integer = 1 To 10
                If component.Request("Option" & count1, True) <> "" Then
                    ' The extra-field argument lists the column names separated by |%|, then |$$|,
                    ' then the values in the same order separated by |%|. Here that gives
                    ' OptionName and QuestionID with their two values.
                    component.UpdateRecord("CatID", "UserReviewCustomOptions", "", "", "OptionName|%|QuestionID|$$|" & component.Request("Option" & count1, True) & "|%|" & formQuestionID, "OptionID|$$|" & modIdentity.GetIdentity)
                End If
            Next
            ' Runs after the option loop. When Custom is No, every option of the question is
            ' deleted, including any typed into the same post. This statement passes the id as
            ' parameter @p0 rather than concatenating it.
            If component.Request("Custom", True) = "No" Then
                control.ExecuteSQL(0, "DELETE FROM UserReviewCustomOptions WHERE QuestionID=@p0", formQuestionID)
            End If
            ' Checks the request again instead of formQuestionID, because formQuestionID is always
            ' filled by now. An edited question returns to its own edit form. A new one returns to
            ' the question list of its category.
            If component.Request("QuestionID", True) <> "" Then
                component.Redirect("/cwadmin/admreviews.aspx?DoAction=ModifyQuestion&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&QuestionID=" & clsEncoding.UrlEncode(component.Request("QuestionID", True)) & "&PortalID=" & component.intPortalID & "")
            Else
                component.Redirect("/cwadmin/admreviews.aspx?DoAction=ManageQuestions&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&PortalID=" & component.intPortalID & "")
            End If
        End If
        ' An empty or unknown QuestionID matches no row, which selects the Add branch below.
        Dim rsData As New DataSet
        rsData = control.ExecuteSQL(1, "SELECT * FROM UserReviewQuestions WHERE QuestionID='" & component.FixWord(component.Request("QuestionID", True)) & "'")
        ' Defaults for a new question: Custom set to No, Rating set to Yes, and Share ticked.
        If rsData.Tables(0).Rows.Count = 0 Then
            formTitle = "Add Question"
            formCustom = " selected=""selected"""
            formRatingSelected = " selected=""selected"""
            formSharedQuestion = " checked=""checked"""
        Else
            formTitle = "Edit Question"
            formQuestion = component.openNull(rsData.Tables(0).Rows(0).Item("Questions"))
            ' Custom and Rating are stored as the text Yes or No. Any value other than exactly
            ' "Yes" preselects No.
            If component.openNull(rsData.Tables(0).Rows(0).Item("Custom")) = "Yes" Then
                formCustomSelected = " selected=""selected"""
            Else
                formCustom = " selected=""selected"""
            End If
            If component.openNull(rsData.Tables(0).Rows(0).Item("Rating")) = "Yes" Then
                formRatingSelected = " selected=""selected"""
            Else
                formRating = " selected=""selected"""
            End If
            ' TextareaBox, SharedQuestion and Required are flag columns read through openBoolean,
            ' and only a true value ticks the box.
            If component.openBoolean(rsData.Tables(0).Rows(0).Item("TextareaBox")) = True Then
                formTextareaBox = " checked=""checked"""
            End If
            If component.openBoolean(rsData.Tables(0).Rows(0).Item("SharedQuestion")) = True Then
                formSharedQuestion = " checked=""checked"""
            End If
            ' Stays empty for a new question. It feeds either the portal dropdown or the hidden
            ' PortalID field further down.
            formPortalID = component.openNull(rsData.Tables(0).Rows(0).Item("PortalID"))
            If component.openBoolean(rsData.Tables(0).Rows(0).Item("Required")) = True Then
                formRequired = " checked=""checked"""
            End If
        End If
        rsData.Dispose()
        '*****************************************
        '**             DRAW FORM               **
        '*****************************************
        strOutput.Send(component.Verify_Form("frmReviews", "Questions", "Question", "String", "START", "", "", "Verify", False, "1"))
        strOutput.Send(component.Verify_Form("frmReviews", "", "", "", "END", "", "", "Verify", False, "1"))
        ' clearfields shows the idCustoms block when the Custom dropdown is Yes and hides it
        ' otherwise. It is bound to that dropdown's onchange.
        strOutput.Send("<script type=""text/javascript"" language=""JavaScript"">")
        strOutput.Send("function clearfields(){")
        strOutput.Send("if(document.frmReviews.Custom.options[document.frmReviews.Custom.selectedIndex].value == 'Yes'){")
        strOutput.Send("document.getElementById('idCustoms').style.display='';")
        strOutput.Send("}else{")
        strOutput.Send("document.getElementById('idCustoms').style.display='none';")
        strOutput.Send("}}")
        strOutput.Send("</script>")
        ' The form posts back with DoAction=SaveQuestion, which the save branch at the top of this
        ' method handles.
        strOutput.Send(component.startFieldset("/cwadmin/admreviews.aspx?DoAction=SaveQuestion", formTitle, "Reviews"))
        ' The hidden CatID and QuestionID carry the context through the post. An empty QuestionID
        ' makes the save create a new question.
        strOutput.Send(component.insHidden("CatID", component.Request("CatID", True), ""))
        strOutput.Send(component.insHidden("QuestionID", component.Request("QuestionID", True), ""))
        ' The category dropdown for this module is preselected with the CatID from the request.
        strOutput.Send(component.Category_Select_Dropdown(GetModuleID, component.Request("CatID", True)))
        ' Setup 60 decides whether portals are in use. When they are not, the stored PortalID
        ' still travels through a hidden field, so it is not lost on save.
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            strOutput.Send(component.makeLabel("List Under Portal", False))
            strOutput.Send(component.insPortalSelect(formPortalID) & "<br/>")
        Else
            strOutput.Send(component.insHidden("PortalID", formPortalID))
        End If
        strOutput.Send(component.makeLabel("Question", True))
        strOutput.Send(component.insTextbox("Questions", "230", "100", formQuestion) & "<br/>")
        strOutput.Send(component.makeLabel("Custom Options", False))
        ' The name "Custom" is the field the save branch tests and the one clearfields reads in
        ' the browser.
        strOutput.Send("<select name=""Custom"" onchange=""clearfields()"" class=""Dropdown"">")
        strOutput.Send("<option value=""Yes""" & formCustomSelected & ">" & component.LangText("Yes") & "</option>")
        strOutput.Send("<option value=""No""" & formCustom & ">" & component.LangText("No") & "</option>")
        strOutput.Send("</select><br/>")
        strOutput.Send("<div id=""idCustoms"" style=""display:none"">")
        Dim rsData2 As New DataSet
        ' Loads the options already stored for this question. For a new question this returns no
        ' rows.
        rsData2 = control.ExecuteSQL(1, "SELECT * FROM UserReviewCustomOptions WHERE QuestionID='" & component.FixWord(component.Request("QuestionID", True)) & "'")
        ' With no options yet, ten blank boxes are shown, matching the ten names the save loop
        ' reads.
        If rsData2.Tables(0).Rows.Count = 0 Then
            strOutput.Send(component.makeLabel("Option Selection", False, True, True, True))
            For count1 As Integer = 1 To 10
                strOutput.Send(component.makeLabel("Option " & count1, False))
                strOutput.Send(component.insTextbox("Option" & count1, "250", "50") & "<br/>")
            Next
        Else
            ' With options present, each one is listed with a Delete button, followed by five more
            ' blank boxes named Option1 to Option5.
            strOutput.Send(component.makeLabel("Option Selection", False) & "</BR>")
            For Each rsRow2 As DataRow In rsData2.Tables(0).Rows
                ' The delete link carries OptionID, QuestionID and DoAction=DeleteOption. It leads
                ' to ADM_Reviews_Option_Delete, which removes one option by its OptionID.
                strOutput.Send(component.InsButton("Delete", "/cwadmin/admreviews.aspx?OptionID=" & component.openNull(rsRow2.Item("OptionID")) & "&QuestionID=" & clsEncoding.UrlEncode(component.Request("QuestionID", True)) & "&DoAction=DeleteOption&PortalID=" & component.intPortalID))
                strOutput.Send(component.openNull(rsRow2.Item("OptionName")) & "<br/>")
            Next
            For count1 As Integer = 1 To 5
                strOutput.Send(component.LangText("Option " & count1))
                strOutput.Send(component.insTextbox("Option" & count1, "250", "50") & "<br/>")
            Next
        End If
        rsData2.Dispose()
        strOutput.Send("</div>")
        strOutput.Send(component.makeLabel("Rating", False))
        strOutput.Send("<select name=""Rating"" class=""Dropdown"">")
        strOutput.Send("<option value=""Yes""" & formRatingSelected & ">" & component.LangText("Yes") & "</option>")
        strOutput.Send("<option value=""No""" & formRating & ">" & component.LangText("No") & "</option>")
        strOutput.Send("</select><br/>")
        strOutput.Send(component.makeLabel("Textarea", False))
        ' Each checkbox posts the value 1 when ticked, which is the value the flag columns are
        ' read back from.
        strOutput.Send(component.insCheckbox("TextareaBox", "1", formTextareaBox) & "<br/>")
        strOutput.Send(component.insCheckbox("Required", "1", formRequired) & " " & component.LangText("Required question?") & "<br/>")
        strOutput.Send(component.insCheckbox("SharedQuestion", "1", formSharedQuestion) & " " & component.LangText("Share question between all categories.") & "<br/>")
        strOutput.Send(component.FieldsetButtons("javascript:Verify()", True))
        strOutput.Send(component.endFieldset)
        Return strOutput.HTMLsource
    End Function
    
    ''' <summary>
    ''' Deletes the single custom option whose OptionID is in the request. The Delete buttons on the
    ''' question form link here, and nothing is returned.
    ''' </summary>
    Public Sub ADM_Reviews_Option_Delete()
        control.ExecuteSQL(0, "DELETE FROM UserReviewCustomOptions WHERE OptionID='" & component.FixWord(component.Request("OptionID", True)) & "'")
    End Sub
    
    ''' <summary>
    ''' Lists every question of the current portal in QuestionNumber order, one page at a time. Each
    ''' row has a checkbox for bulk deletion and links to the edit form.
    ''' </summary>
    Public Function ADM_Reviews_Question_Manage() As String
        Dim strOutput As New StringBlock
        Dim strLink As String = ""
        Dim rstPage As Integer = 0
        Dim rstRecPerPage As Integer = Nothing
        Dim rstPageCount As Integer
        Dim i As Integer
        Dim rstCount As Integer = 0
        Dim rstCountFrom As Integer = 0
        Dim rstCountTo As Integer = 0
        Dim color1 As Integer = 0
        Dim rsData As New DataSet
        ' Filters by portal only, so questions from every category appear together.
        rsData = control.ExecuteSQL(1, "SELECT * FROM UserReviewQuestions WHERE PortalID='" & component.intPortalID & "' ORDER BY QuestionNumber")
        If rsData.Tables(0).Rows.Count = 0 Then
            strOutput.Send("<p class=""errorMsg"">" & component.LangText("No questions have been added.") & "</p>")
        Else
            '*****************************************
            '**             DRAW FORM               **
            '*****************************************
            strOutput.Send(component.startForm("/cwadmin/admreviews.aspx?PortalID=" & component.intPortalID, "ReviewsList", "post"))
            ' aList holds the labels and bList the action values, matched by position. Here
            ' "Delete questions" posts DeleteQuestion for the ticked rows.
            Dim aList As New ArrayList
            Dim bList As New ArrayList
            aList.Add("Delete questions")
            bList.Add("DeleteQuestion")
            strOutput.Send(component.drawFilterTable(aList, bList, "ReviewsList"))
            strOutput.Send(component.startTable(GetModuleID))
            strOutput.Send(component.drawTitleBar("Manage Questions", "4"))
            strOutput.Send(component.startRow())
            ' The header checkbox passes true or false to boxcheck, which ticks or clears every
            ' box in the form.
            strOutput.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            strOutput.Send(component.drawColumn(2, 0, "Question"))
            strOutput.Send(component.drawColumn(3, 0, "Custom Options"))
            strOutput.Send(component.drawColumn(4, 0, "Rating"))
            strOutput.Send(component.endRow)
            ' Val returns 0 for a missing or non-numeric Page value, which the test below treats
            ' as page 1.
            rstPage = CInt(Val(component.Request("Page", True)))
            ' One is subtracted because the loop bounds are inclusive. For example, a setting of
            ' 20 gives 19, and page 1 runs from index 0 to 19, which is 20 rows.
            rstRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            rstCount = rsData.Tables(0).Rows.Count
            rstPageCount = If(rstRecPerPage > 0, CInt((rstCount / rstRecPerPage)), 0)
            If rstCount Mod 20 <> 0 Then
                rstPageCount = rstPageCount
            End If
            If rstPage <= 1 Then
                rstCountFrom = 0
                rstPage = 1
            Else
                ' Works out to (page - 1) * (rstRecPerPage + 1). With rstRecPerPage 19, page 2
                ' starts at 2*19-19+2-1 = 20 and page 3 at 40, so pages follow on without overlap.
                rstCountFrom = rstPage * rstRecPerPage - rstRecPerPage + rstPage - 1
            End If
            ' For example, 25 questions on page 2 give from 20 to 39. Because 25 is less than 39,
            ' the end is cut to 24, the last index.
            rstCountTo = rstCountFrom + rstRecPerPage
            ' When rstCount equals rstCountTo the end is not cut, so the loop can reach index
            ' rstCount. The guard inside the loop stops it there.
            If rstCount < rstCountTo Then rstCountTo = rstCount - 1
            color1 = 1
            For i = rstCountFrom To rstCountTo
                ' Leaves the loop before reading past the last row.
                If rsData.Tables(0).Rows.Count = i Then
                    Exit For
                End If
                ' color1 starts at 1 and rises before each row, so data rows use 2, 3 and so on.
                ' The header row uses 0. The value is passed to the row and column helpers for row
                ' styling.
                color1 += 1
                strLink = "/cwadmin/admreviews.aspx?DoAction=ModifyQuestion&QuestionID=" & component.openNull(rsData.Tables(0).Rows(i).Item("QuestionID")) & "&CatID=" & component.openNull(rsData.Tables(0).Rows(i).Item("CatID")) & "&PortalID=" & component.intPortalID
                strOutput.Send(component.startRow(color1))
                ' Each checkbox is named QuestionID and carries that row's id, so the posted form
                ' lists the ticked questions for the DeleteQuestion action.
                strOutput.Send(component.drawColumn(1, color1, component.insCheckbox("QuestionID", component.openNull(rsData.Tables(0).Rows(i).Item("QuestionID"))), False))
                strOutput.Send(component.drawColumn(2, color1, component.openNull(rsData.Tables(0).Rows(i).Item("Questions")), False,,, strLink))
                strOutput.Send(component.drawColumn(3, color1, component.openNull(rsData.Tables(0).Rows(i).Item("Custom")), False,,, strLink))
                strOutput.Send(component.drawColumn(4, color1, component.openNull(rsData.Tables(0).Rows(i).Item("Rating")), False,,, strLink))
                strOutput.Send(component.endRow)
            Next
            strOutput.Send(component.endTable)
            strOutput.Send(component.endForm)
            ' The pager receives the reduced per-page count, the same figure used for the page
            ' arithmetic above.
            strOutput.Send(component.PageList(rstCount, rstRecPerPage, rstPage, "/cwadmin/admreviews.aspx?PortalID=" & component.intPortalID & "&"))
        End If
        rsData.Dispose()
        Return strOutput.HTMLsource
    End Function

    
    ''' <summary>
    ''' Lists submitted reviews for the current portal, one row per review. Each row shows the
    ''' review title and the poster's username, with a checkbox for bulk deletion and a link to the
    ''' full review.
    ''' </summary>
    Public Function ADM_Reviews_User_Manage() As String
        Dim strOutput As New StringBlock
        Dim strLink As String = ""
        Dim rstPage As Integer = 0
        Dim rstRecPerPage As Integer = Nothing
        Dim rstPageCount As Integer
        Dim i As Integer
        Dim rstCount As Integer = 0
        Dim rstCountFrom As Integer = 0
        Dim rstCountTo As Integer = 0
        Dim color1 As Integer = 0
        Dim NumberOfQuestions As Long = 0
        Dim rsData As New DataSet
        ' The join ties each question to its category. The first OR branch takes questions of the
        ' requested category or shared questions. The second takes the same, limited to sharing
        ' categories mapped to this portal or to portal -1. Only the row count is kept.
        rsData = control.ExecuteSQL(1, "SELECT UR.QuestionID FROM UserReviewQuestions AS UR, Categories AS CAT WHERE UR.CatID=CAT.CatID AND (UR.CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR UR.SharedQuestion='1') OR UR.CatID=CAT.CatID AND (CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID) AND CAT.Sharing='1') AND (UR.CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR UR.SharedQuestion='1')")
        NumberOfQuestions = rsData.Tables(0).Rows.Count
        rsData.Dispose()
        ' Each saved review writes one title row with QuestionID '0', so these rows stand for
        ' whole reviews. Ordering by ReviewID keeps paging stable.
        rsData = control.ExecuteSQL(1, "SELECT DISTINCT ReviewID,AnswerID FROM UserReviewAnswers WHERE QuestionID='0' AND PortalID='" & component.intPortalID & "' ORDER BY ReviewID")
        If rsData.Tables(0).Rows.Count = 0 Then
            strOutput.Send("<p class=""errorMsg"">" & component.LangText("No user reviews have been added.") & "</p>")
        Else
            '*****************************************
            '**             DRAW FORM               **
            '*****************************************
            strOutput.Send(component.startForm("/cwadmin/admreviews.aspx?PortalID=" & component.intPortalID, "ReviewsList", "post"))
            ' Keeps the category in the posted form so the delete action can return to the same
            ' list.
            strOutput.Send(component.insHidden("CatID", component.Request("CatID", True)))
            Dim aList As New ArrayList
            Dim bList As New ArrayList
            aList.Add("Delete reviews")
            bList.Add("DeleteReview")
            strOutput.Send(component.drawFilterTable(aList, bList, "ReviewsList"))
            strOutput.Send(component.startTable(GetModuleID))
            strOutput.Send(component.drawTitleBar("Manage User Reviews", "3"))
            strOutput.Send(component.startRow())
            strOutput.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);""")))
            strOutput.Send(component.drawColumn(2, 0, "Review Title"))
            strOutput.Send(component.drawColumn(3, 0, "Username"))
            strOutput.Send(component.endRow)
            ' Paging works as in ADM_Reviews_Question_Manage. Pages hold the setting's value in
            ' rows, and the start index is (page - 1) * (rstRecPerPage + 1).
            rstPage = CInt(Val(component.Request("Page", True)))
            rstRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            rstCount = rsData.Tables(0).Rows.Count
            rstPageCount = If(rstRecPerPage > 0, CInt((rstCount / rstRecPerPage)), 0)
            If rstCount Mod 20 <> 0 Then
                rstPageCount = rstPageCount
            End If
            If rstPage <= 1 Then
                rstCountFrom = 0
                rstPage = 1
            Else
                rstCountFrom = rstPage * rstRecPerPage - rstRecPerPage + rstPage - 1
            End If
            rstCountTo = rstCountFrom + rstRecPerPage
            If rstCount < rstCountTo Then rstCountTo = rstCount - 1
            color1 = 1
            Dim rsData2 As New DataSet
            For i = rstCountFrom To rstCountTo
                If rsData.Tables(0).Rows.Count = i Then
                    Exit For
                End If    
                    ' One extra query per listed review loads the full title row. The username is
                    ' fetched through a subquery on Members matched by UserID.
                    rsData2 = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=UserReviewAnswers.UserID) AS Username FROM UserReviewAnswers WHERE AnswerID='" & component.openNull(rsData.Tables(0).Rows(i).Item("AnswerID"), True) & "'")
                    ' When the title row is missing, nothing is drawn and color1 does not advance,
                    ' so the striping stays even.
                    If rsData2.Tables(0).Rows.Count > 0 Then
                        color1 += 1
                        ' The edit link carries ReviewID plus the current CatID and ListUnder, so
                        ' the review view can filter its questions by category.
                        strLink = "/cwadmin/admreviews.aspx?DoAction=ModifyReview&ReviewID=" & component.openNull(rsData2.Tables(0).Rows(0).Item("ReviewID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&PortalID=" & component.intPortalID
                        strOutput.Send(component.startRow(color1))
                        strOutput.Send(component.drawColumn(1, color1, component.insCheckbox("ReviewID", component.openNull(rsData2.Tables(0).Rows(0).Item("ReviewID"))), False))
                        ' The Answer column of a title row holds the review title that was saved
                        ' from the ReviewTitle box.
                        strOutput.Send(component.drawColumn(2, color1, component.openNull(rsData2.Tables(0).Rows(0).Item("Answer")), False,,, strLink))
                        strOutput.Send(component.drawColumn(3, color1, component.openNull(rsData2.Tables(0).Rows(0).Item("Username")), False,,, strLink))
                        strOutput.Send(component.endRow)
                    End If
                    rsData2.Dispose()
            Next
            strOutput.Send(component.endTable)
            strOutput.Send(component.endForm)
            strOutput.Send(component.PageList(rstCount, rstRecPerPage, rstPage, "/cwadmin/admreviews.aspx?DoAction=ModifyReview&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&PortalID=" & component.intPortalID & "&"))
        End If
        rsData.Dispose()
        Return strOutput.HTMLsource
    End Function
    
    ''' <summary>
    ''' Shows every answer of one review in a table. The table starts with a header holding the
    ''' title and the poster, followed by one row per question with the answer and either a star
    ''' rating or N/A.
    ''' </summary>
    Public Function ADM_Reviews_User_Modify() As String
        Dim strOutput As New StringBlock
        Dim rsData As New DataSet
        Dim rsData2 As DataSet
        Dim HoldQuestion As String = ""
        Dim c As Integer = 0
        ' OpenReviewStats opens the rating statistics page for one question and category in a
        ' small popup. StatsLink builds the calls to it.
        strOutput.Send("<script type=""text/javascript"" language=""JavaScript"">")
        strOutput.Send("function OpenReviewStats(QuestionID,CatID){")
        strOutput.Send("window.open('/reviews.aspx?DoAction=Stats&QuestionID=' + QuestionID + '&CatID=' + CatID + '','Chart','height=350,width=550,left=80,top=80,scrollbars=no,menu=no,navbar=no,sizeable=yes');}")
        strOutput.Send("</script>")
        ' Fetches every row of the review, including its title row, with the poster's username
        ' attached. The rows are sorted by UserID descending, then AnswerID.
        rsData = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=UserReviewAnswers.UserID) AS Username FROM UserReviewAnswers WHERE ReviewID='" & component.FixWord(component.Request("ReviewID", True)) & "' ORDER BY UserID DESC, AnswerID")
        If rsData.Tables(0).Rows.Count > 0 Then
            rsData2 = New DataSet
            ' This opening tag is closed right away on the first row, where the header table is
            ' started. The final closing tag after the loop pairs with that table.
            strOutput.Send("<table width=""80%"" align=""center"" class=""Table"">")
            For Each rsRow As DataRow In rsData.Tables(0).Rows
                HoldQuestion = component.openNull(rsRow.Item("QuestionID"))
                ' c is 0 only on the first row, so the header is built once, using the first row's
                ' ReviewID and UserID.
                If c = 0 Then
                    strOutput.Send("</table><br/>")
                    strOutput.Send("<table width=""80%"" align=""center"" class=""Table"">")
                    ' Looks up the title row of this review for that user to use as the heading.
                    rsData2 = control.ExecuteSQL(1, "SELECT * FROM UserReviewAnswers WHERE QuestionID='0' AND ReviewID='" & component.openNull(rsRow.Item("ReviewID"), True) & "' AND UserID='" & component.openNull(rsRow.Item("UserID"), True) & "'")
                    strOutput.Send("<tr class=""TableHeader"">")
                    ' When no title row exists, "No Title" is shown in place of the heading.
                    If rsData2.Tables(0).Rows.Count = 0 Then
                        strOutput.Send("<td colspan=""3""><table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0""><tr class=""TableHeader""><td><b>" & component.LangText("No Title") & "</b></td><td align=""right""><b>" & component.LangText("Posted by:") & "</b> " & component.openNull(rsRow.Item("Username")) & "</td></tr></table></td>")
                    Else
                        strOutput.Send("<td colspan=""3""><table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0""><tr class=""TableHeader""><td><b>" & component.openNull(rsData2.Tables(0).Rows(0).Item("Answer")) & "</b></td><td align=""right""><b>" & component.LangText("Posted by:") & "</b> " & component.openNull(rsRow.Item("Username")) & "</td></tr></table></td>")
                    End If
                    rsData2.Dispose()
                    strOutput.Send("</tr>")
                End If
                ' Finds the question only when it is visible here. Its category must either be
                ' non-sharing in this portal, or sharing and mapped to this portal or to -1. In
                ' both cases the category must match CatID, or the question must be shared. An
                ' answer whose question fails this filter is left out.
                rsData2 = control.ExecuteSQL(1, "SELECT UR.Questions,UR.Rating FROM UserReviewQuestions AS UR, Categories AS CAT WHERE UR.CatID=CAT.CatID AND UR.PortalID='" & component.intPortalID & "' AND CAT.Sharing='0' AND UR.QuestionID='" & component.FixWord(HoldQuestion) & "' AND (CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR UR.SharedQuestion='1') OR UR.CatID=CAT.CatID AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID) AND CAT.Sharing='1' AND UR.QuestionID='" & component.FixWord(HoldQuestion) & "' AND (CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR UR.SharedQuestion='1') ORDER BY QuestionID")
                If rsData2.Tables(0).Rows.Count > 0 Then
                    strOutput.Send("<tr class=""TableBody1"">")
                    strOutput.Send("<td width=""150""><b>" & component.openNull(rsData2.Tables(0).Rows(0).Item("Questions")) & ":</b></td>")
                    strOutput.Send("<td>" & component.openNull(rsRow.Item("Answer")) & "</td>")
                    ' Rated questions show stars from GetRateStars, linked to the stats popup for
                    ' that question. Unrated questions show N/A.
                    If component.openNull(rsData2.Tables(0).Rows(0).Item("Rating")) = "Yes" Then
                        strOutput.Send("<td width=""90"" align=""center"">" & component.GetRateStars(Val(component.openNull(rsRow.Item("Rating"))), StatsLink(HoldQuestion, component.Request("CatID", True))) & "</td>")
                    Else
                        strOutput.Send("<td width=""90"" align=""center"">" & component.LangText("N/A") & "</td>")
                    End If
                    strOutput.Send("</tr>")
                End If
                rsData2.Dispose()
                c += 1
            Next
            strOutput.Send("</table><br/>")
        End If
        rsData.Dispose()
        ' The back link uses the browser history, so it returns to whichever list opened this
        ' review.
        strOutput.Send("<p align=""center"">" & component.insHref("javascript:history.back(1)", "Go Back") & "</p>")
        Return strOutput.HTMLsource
    End Function
    		
    '*****************************************
    '*             USER - USER REVIEWS       *
    '*****************************************
    Public Function USR_Review_Main() As String
        ' The public entry page simply returns the module's category layout, with links based on
        ' reviews.aspx.
        Dim strOutput As New StringBlock
        strOutput.Send(component.Category_Layout_Load(GetModuleID, "reviews.aspx"))
        Return strOutput.HTMLsource
    End Function
    
    ''' <summary>
    ''' The public category page. It shows a thank-you after posting, an average of all rated
    ''' answers, and the paged reviews for CatID or its ListUnder parent. Each review is drawn as
    ''' its own table: a title and poster header, then one row per answered question with its star
    ''' rating.
    ''' </summary>
    Public Function USR_Review_Category() As String
        Dim strOutput As New StringBlock
        Dim lngTotalRecords As Integer = 0
        Dim intPage As Integer = Nothing
        Dim intPageCount As Integer = Nothing
        Dim intPerPage As Integer = Nothing
        Dim intLastRec As Integer = Nothing
        Dim intRecordNumber As Integer = Nothing
        Dim strPreviousReview As String = ""
        Dim intName As Integer = 0
        Dim TotalVotes As Long = 0
        Dim TotalRating As Long = 0
        Dim HoldQuestion As String = ""
        Dim NumberOfQuestions As Long = 0
        Dim rsData As DataSet
        Dim rsData2 As DataSet
        Dim rsData3 As DataSet
        Dim rsRow As DataRow
        Dim i As Integer
        ' Unlike the admin version, the popup URL is relative, so it resolves against the current
        ' page.
        strOutput.Send("<script type=""text/javascript"" language=""JavaScript"">")
        strOutput.Send("function OpenReviewStats(QuestionID,CatID){")
        strOutput.Send("window.open('reviews.aspx?DoAction=Stats&QuestionID=' + QuestionID + '&CatID=' + CatID + '','Chart','height=350,width=550,left=80,top=80,scrollbars=no,menu=no,navbar=no,sizeable=yes');}")
        strOutput.Send("</script>")
        rsData = New DataSet
        rsData2 = New DataSet
        rsData3 = New DataSet
        '******************************
        '**       GET NUMBER OF COLUMNS      **
        '******************************
        rsData = control.ExecuteSQL(1, "SELECT UR.QuestionID FROM UserReviewQuestions AS UR, Categories AS CAT WHERE UR.CatID=CAT.CatID AND UR.PortalID='" & component.intPortalID & "' AND CAT.Sharing='0' AND (UR.CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR UR.CatID='" & component.FixWord(component.Request("ListUnder", True)) & "' OR UR.SharedQuestion='1') OR UR.CatID=CAT.CatID AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID) AND CAT.Sharing='1' AND (UR.CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR UR.CatID='" & component.FixWord(component.Request("ListUnder", True)) & "' OR UR.SharedQuestion='1')")
        NumberOfQuestions = rsData.Tables(0).Rows.Count
        rsData.Dispose()
        ' Posted=Y is added by USR_Review_Save when it redirects here.
        If component.Request("Posted", True) = "Y" Then
            strOutput.Send("<p class=""successMsg"">" & component.LangText("Thank you for taking the time to write a review.") & "</p>")
        End If
        '**********************************
        '**       GET SUM OF RATINGS     **
        '**********************************
        rsData = control.ExecuteSQL(1, "SELECT * FROM UserReviewAnswers WHERE QuestionID <> '0' AND (CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR CatID='" & component.FixWord(component.Request("ListUnder", True)) & "') ORDER BY ReviewID DESC, AnswerID")
        If rsData.Tables(0).Rows.Count > 0 Then
            For Each rsRow In rsData.Tables(0).Rows
                HoldQuestion = component.openNull(rsRow.Item("QuestionID"))
                ' One question lookup per answer, so only answers to questions with Rating set to
                ' Yes are counted as votes.
                rsData2 = control.ExecuteSQL(1, "SELECT * FROM UserReviewQuestions WHERE QuestionID='" & component.FixWord(HoldQuestion) & "'")
                If rsData2.Tables(0).Rows.Count > 0 Then
                    If component.openNull(rsData2.Tables(0).Rows(0).Item("Rating")) = "Yes" Then
                        TotalVotes += 1
                        ' The stored rating comes from the 1 to 5 dropdown on the post form.
                        TotalRating += CLng(component.openNull(rsRow.Item("Rating")))
                    End If
                End If
                rsData2.Dispose()
            Next
            ' Shown only when both totals are non-zero, which also avoids dividing by zero. For
            ' example, ratings 5, 4 and 3 give 12 / 3 = 4, which is passed to GetRateStars.
            If TotalRating <> 0 And TotalVotes <> 0 Then
                strOutput.Send("<p align=""center""><b>" & component.LangText("Total Ratings") & "</b> " & component.GetRateStars(Val(CDbl(TotalRating / TotalVotes))) & "</p>")
            End If
        End If    
        rsData.Dispose()
        '**********************************
        '**       GET TOTAL RECORDS     **
        '**********************************
        rsData = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=UserReviewAnswers.UserID) AS Username FROM UserReviewAnswers WHERE QuestionID <> '0' AND (CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR CatID='" & component.FixWord(component.Request("ListUnder", True)) & "') ORDER BY ReviewID DESC, AnswerID")
        ' When no questions are visible, nothing is listed, even if answers exist.
        If rsData.Tables(0).Rows.Count > 0 And NumberOfQuestions > 0 Then
            intPage = CInt(Val(component.Request("Page", True)))
            ' The page size is counted in answer rows. For example, a setting of 10 with 3
            ' questions gives 9 * 3 = 27, and the inclusive loop then covers 28 rows.
            intPerPage = (CInt(Val(component.Setup(992, "RecPerAPage"))) - 1) * NumberOfQuestions
            lngTotalRecords = rsData.Tables(0).Rows.Count
            intPageCount = If(intPerPage > 0, CInt((lngTotalRecords / intPerPage)), 0)
            If lngTotalRecords Mod 20 <> 0 Then
                intPageCount = intPageCount
            End If
            If intPage <= 1 Then
                intLastRec = 0
                intPage = 1
            Else
                ' Same arithmetic as the admin lists. With intPerPage 27, page 2 starts at
                ' 2*27-27+2-1 = 28, so each page follows on from the last.
                intLastRec = intPage * intPerPage - intPerPage + intPage - 1
            End If
            intRecordNumber = intLastRec + intPerPage
            ' Keeps the last index inside the table. The Exit For below covers the case where the
            ' two are equal.
            If lngTotalRecords < intRecordNumber Then intRecordNumber = lngTotalRecords - 1
        
            strOutput.Send("<table width=""80%"" align=""center"" class=""Table"">")
            For i = intLastRec To intRecordNumber
                If rsData.Tables(0).Rows.Count = i Then
                    Exit For
                End If
                If intName <= intPerPage Then
                    '******************
                    '** START SCRAPE **
                    '******************
                    HoldQuestion = component.openNull(rsData.Tables(0).Rows(i).Item("QuestionID"))
                    ' Rows are sorted by ReviewID, so a change in ReviewID marks the start of a
                    ' new review. strPreviousReview starts empty, so the first row on every page
                    ' begins a new header, even if the page break fell inside a review.
                    If component.openNull(rsData.Tables(0).Rows(i).Item("ReviewID")) <> strPreviousReview Then
                        strPreviousReview = component.openNull(rsData.Tables(0).Rows(i).Item("ReviewID"))
                        ' The first closing tag ends the table opened before the loop. After that,
                        ' each review gets its own table.
                        strOutput.Send("</table><br/>")
                        strOutput.Send("<table width=""80%"" align=""center"" class=""Table"">")
                        ' Fetches the review's title row for that user, to use in the header.
                        rsData3 = control.ExecuteSQL(1, "SELECT * FROM UserReviewAnswers WHERE QuestionID='0' AND ReviewID='" & component.FixWord(strPreviousReview) & "' AND UserID='" & component.openNull(rsData.Tables(0).Rows(i).Item("UserID"), True) & "'")
                        strOutput.Send("<tr class=""TableHeader"">")
                        If rsData3.Tables(0).Rows.Count = 0 Then
                            strOutput.Send("<td colspan=""3"">" & _
                                           "<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"">" & _
                                           "<tr class=""TableHeader"">" & _
                                           "<td><b>" & component.LangText("No Title") & "</b></td>" & _
                                           "<td align=""right""><b>" & component.LangText("Posted by:") & "</b> " & component.openNull(rsData.Tables(0).Rows(i).Item("Username")) & "</td>" & _
                                           "</tr></table></td>")
                        Else
                            strOutput.Send("<td colspan=""3"">" & _
                                           "<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"">" & _
                                           "<tr class=""TableHeader"">" & _
                                           "<td><b>" & component.openNull(rsData3.Tables(0).Rows(0).Item("Answer")) & "</b></td>" & _
                                           "<td align=""right""><b>" & component.LangText("Posted by:") & "</b> " & component.openNull(rsData.Tables(0).Rows(i).Item("Username")) & "</td>" & _
                                           "</tr></table></td>")
                        End If
                        rsData3.Dispose()
                        strOutput.Send("</tr>")
                    End If
                    ' Same visibility rules as the admin review view, with ListUnder also accepted
                    ' as a category. When the question is not found, the answer row is skipped.
                    rsData2 = control.ExecuteSQL(1, "SELECT UR.Questions,UR.Rating FROM UserReviewQuestions AS UR, Categories AS CAT WHERE UR.CatID=CAT.CatID AND UR.PortalID='" & component.intPortalID & "' AND CAT.Sharing='0' AND UR.QuestionID='" & component.FixWord(HoldQuestion) & "' AND (CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR CAT.CatID='" & component.FixWord(component.Request("ListUnder", True)) & "' OR UR.SharedQuestion='1') OR UR.CatID=CAT.CatID AND CAT.CatID IN (SELECT CatID FROM CategoriesPortals WHERE (PortalID='" & component.intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID) AND CAT.Sharing='1' AND UR.QuestionID='" & component.FixWord(HoldQuestion) & "' AND (CAT.CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR CAT.CatID='" & component.FixWord(component.Request("ListUnder", True)) & "' OR UR.SharedQuestion='1') ORDER BY QuestionNumber,QuestionID")
                    If rsData2.Tables(0).Rows.Count > 0 Then
                        strOutput.Send("<tr class=""TableBody1"">")
                        strOutput.Send("<td width=""150""><b>" & component.openNull(rsData2.Tables(0).Rows(0).Item("Questions")) & ":</b></td>")
                        strOutput.Send("<td>" & component.openNull(rsData.Tables(0).Rows(i).Item("Answer")) & "</td>")
                        If component.openNull(rsData2.Tables(0).Rows(0).Item("Rating")) = "Yes" Then
                            ' A rating of n draws n star1 images followed by 5 - n star2 images,
                            ' all linked to the stats popup. For example, 3 gives three star1 and
                            ' two star2. Any value other than 1 to 4, including 5, draws five
                            ' star1 images.
                            If Val(component.openNull(rsData.Tables(0).Rows(i).Item("Rating"))) = 1 Then
                                strOutput.Send("<td width=""90"" align=""center"">" & component.insHref(StatsLink(HoldQuestion, component.Request("CatID", True)), component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star2.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star2.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star2.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star2.gif", "Star"), "", False) & "</td>")
                            ElseIf Val(component.openNull(rsData.Tables(0).Rows(i).Item("Rating"))) = 2 Then
                                strOutput.Send("<td width=""90"" align=""center"">" & component.insHref(StatsLink(HoldQuestion, component.Request("CatID", True)), component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star2.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star2.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star2.gif", "Star"), "", False) & "</td>")
                            ElseIf Val(component.openNull(rsData.Tables(0).Rows(i).Item("Rating"))) = 3 Then
                                strOutput.Send("<td width=""90"" align=""center"">" & component.insHref(StatsLink(HoldQuestion, component.Request("CatID", True)), component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star2.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star2.gif", "Star"), "", False) & "</td>")
                            ElseIf Val(component.openNull(rsData.Tables(0).Rows(i).Item("Rating"))) = 4 Then
                                strOutput.Send("<td width=""90"" align=""center"">" & component.insHref(StatsLink(HoldQuestion, component.Request("CatID", True)), component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star2.gif", "Star"), "", False) & "</td>")
                            Else
                                strOutput.Send("<td width=""90"" align=""center"">" & component.insHref(StatsLink(HoldQuestion, component.Request("CatID", True)), component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star") & component.insImage(component.GetDirValue("ImageDir") & "admin/star1.gif", "Star"), "", False) & "</td>")
                            End If
                        Else
                            ' Unrated questions get an empty cell, which keeps the three-column
                            ' layout.
                            strOutput.Send("<td width=""90"" align=""center""></td>")
                        End If
                        strOutput.Send("</tr>")
                    End If
                    rsData2.Dispose()
                    '****************
                    '** END SCRAPE **
                    '****************
                End If
                intName += 1
            Next
            ' Closes the last review's table.
            strOutput.Send("</table><br/>")
            ' Page links keep CatID and ListUnder. The pager receives the answer-row page size,
            ' not a count of reviews.
            strOutput.Send(component.PageList(lngTotalRecords, intPerPage, intPage, "reviews.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&") & "</p>")
        End If
        rsData.Dispose()
        Return strOutput.HTMLsource
    End Function
    
    ''' <summary>
    ''' Builds the form for posting a review in the requested category. The user must be logged in
    ''' and pass the points check. Each question gets a dropdown, textarea or textbox, plus a 1 to 5
    ''' star dropdown when it is rated.
    ''' </summary>
    Public Function USR_Review_Post() As String
        Dim strOutput As New StringBlock
        '*****************************************
        '**             CHECK PERMISSIONS       **
        '*****************************************
        component.RequireLogin("2")
        component.Points_Check_Redirect(GetModuleID, "PostPostReview")
        Dim rsData2 As New DataSet
        ' ReviewTitle is always required. The loop below adds one check per required question,
        ' using the same Question<ID> names that the inputs receive.
        strOutput.Send(component.Verify_Form("frmReview", "ReviewTitle", "Review Title", "String", "START"))
        Dim rsData As New DataSet
        ' Questions that are required and belong to CatID or ListUnder, or are shared. There is no
        ' portal filter here.
        rsData = control.ExecuteSQL(1, "SELECT *  FROM UserReviewQuestions WHERE (CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR CatID='" & component.FixWord(component.Request("ListUnder", True)) & "' OR SharedQuestion='1') AND Required='1' ORDER BY QuestionNumber,QuestionID")
        For Each rsRow As DataRow In rsData.Tables(0).Rows
            strOutput.Send(component.Verify_Form("frmReview", "Question" & component.openNull(rsRow.Item("QuestionID")), component.openNull(rsRow.Item("Questions")), "String"))
        Next
        rsData.Dispose()
        strOutput.Send(component.Verify_Form("frmReview", "", "", "", "END"))
        ' Every question in that same set, whether required or not. USR_Review_Save reads back the
        ' same set.
        rsData = control.ExecuteSQL(1, "SELECT * FROM UserReviewQuestions WHERE CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR CatID='" & component.FixWord(component.Request("ListUnder", True)) & "' OR SharedQuestion='1' ORDER BY QuestionNumber,QuestionID")
        ' With no questions at all, only a message is returned and no form is drawn.
        If rsData.Tables(0).Rows.Count = 0 Then
            strOutput.Send("<p class=""errorMsg"">" & component.LangText("Sorry, there aren't any reviews in this category.") & "</p>")
        Else
            rsData2 = New DataSet
            ' The form posts to SaveReview. The hidden CatID and ListUnder let the save find the
            ' same questions again.
            strOutput.Send(component.startFieldset("reviews.aspx?DoAction=SaveReview", "Post a Review", "Review"))
            strOutput.Send(component.insHidden("CatID", component.Request("CatID", True)))
            strOutput.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))
            strOutput.Send(component.makeLabel("Review Title", True, True, True))
            strOutput.Send(component.insTextbox("ReviewTitle", "300", "100") & "<br/>")
            For Each rsRow As DataRow In rsData.Tables(0).Rows
                strOutput.Send(component.makeLabel(component.openNull(rsRow.Item("Questions")), IIf(component.openBoolean(rsRow.Item("Required")) = True, True, False), False, True))
                ' Custom takes precedence over TextAreaBox. A custom question always becomes a
                ' dropdown of its stored options, whatever its textarea flag says.
                If component.openNull(rsRow.Item("Custom")) = "Yes" Then
                    strOutput.Send("<select name=""Question" & component.openNull(rsRow.Item("QuestionID")) & """ class=""Dropdown"" style=""width:300px"">")
                    rsData2 = control.ExecuteSQL(1, "SELECT *  FROM UserReviewCustomOptions WHERE QuestionID='" & component.openNull(rsRow.Item("QuestionID"), True) & "'")
                    For Each rsRow2 As DataRow In rsData2.Tables(0).Rows
                        ' Each option's value is its own name, so the chosen text itself is stored
                        ' as the answer.
                        strOutput.Send("<option value=""" & component.openNull(rsRow2.Item("OptionName")) & """>" & component.openNull(rsRow2.Item("OptionName")) & "</option>")
                    Next
                    rsData2.Dispose()
                    strOutput.Send("</select>")
                ElseIf component.openBoolean(rsRow.Item("TextAreaBox")) = True Then
                    strOutput.Send(component.insTextarea("Question" & component.openNull(rsRow.Item("QuestionID")), "300", "70"))
                Else
                    strOutput.Send(component.insTextbox("Question" & component.openNull(rsRow.Item("QuestionID")), "300", "50"))
                End If
                If component.openNull(rsRow.Item("Rating")) = "Yes" Then
                    ' Named Rating<ID>, which is the name the save reads. 5 Stars is listed first,
                    ' so it is preselected.
                    strOutput.Send(component.LangText("Rate") & " <select name=""Rating" & component.openNull(rsRow.Item("QuestionID")) & """ class=""Dropdown"">")
                    strOutput.Send("<option value=""5"">" & component.LangText("5 Stars") & "</option>")
                    strOutput.Send("<option value=""4"">" & component.LangText("4 Stars") & "</option>")
                    strOutput.Send("<option value=""3"">" & component.LangText("3 Stars") & "</option>")
                    strOutput.Send("<option value=""2"">" & component.LangText("2 Stars") & "</option>")
                    strOutput.Send("<option value=""1"">" & component.LangText("1 Star") & "</option>")
                    strOutput.Send("</select>")
                End If
                strOutput.Send("<br/>")
            Next
            strOutput.Send("<div class=""fieldsetButton"">" & component.InsButton("Post Review", "javascript:Verify()") & "</div>")
            strOutput.Send(component.endFieldset())
        End If
        rsData.Dispose()
        Return strOutput.HTMLsource
    End Function
    
    ''' <summary>
    ''' Stores one posted review. A new ReviewID groups a title row with one answer row per
    ''' question, and the page then redirects to the category listing with Posted=Y.
    ''' </summary>
    Public Sub USR_Review_Save()
        Dim rsData As DataSet
        Dim rsRow As DataRow
        Dim lngRating As Long = Nothing
        ' Every row of this review shares this ReviewID. Each row still gets its own AnswerID from
        ' a separate GetIdentity call.
        Dim strReviewID As String = GetIdentity()
        Dim strMessage As String = ""
        Dim strQuestions() As String = Nothing
        strMessage = component.LangText("[[Username]] has posted a review") & vbCrLf
        ' The activity entry is written before any insert and refers to the new ReviewID.
        component.Activity_Write("ADDUSERREVIEW", strMessage, GetModuleID, strReviewID)
        ' The title row: QuestionID '0', Rating 0, and the ReviewTitle with its HTML removed as
        ' the answer. The lists and headers find reviews through this row.
        control.ExecuteSQL(0, "INSERT INTO UserReviewAnswers (ReviewID, AnswerID, CatID, QuestionID, Answer, Rating, UserID, PortalID) VALUES('" & component.FixWord(strReviewID) & "','" & GetIdentity() & "','" & component.FixWord(component.Request("CatID", True)) & "', '0', '" & component.FixWord(component.RemoveHTML(component.Request("ReviewTitle", True))) & "', '0','" & component.Session_User_ID & "', '" & component.intPortalID & "')")
        rsData = New DataSet
        ' Same question set as the post form, so every field it drew is read back. The order is
        ' not needed here.
        rsData = control.ExecuteSQL(1, "SELECT * FROM UserReviewQuestions WHERE SharedQuestion='1' OR CatID='" & component.FixWord(component.Request("CatID", True)) & "' OR CatID='" & component.FixWord(component.Request("ListUnder", True)) & "'")
        For Each rsRow In rsData.Tables(0).Rows
            If component.openNull(rsRow.Item("Rating")) = "Yes" Then
                ' Val gives 0 when the rating field is missing, so the stored rating becomes 0.
                lngRating = CLng(Val(component.Request("Rating" & component.openNull(rsRow.Item("QuestionID")), True)))
            Else
                lngRating = 0
            End If
            strQuestions = New String() {component.RemoveHTML(component.Request("Question" & component.openNull(rsRow.Item("QuestionID")), True))}
            ' The answer row always records the request's CatID, never ListUnder. The listing
            ' queries accept either one when matching.
            control.ExecuteSQL(0, "INSERT INTO UserReviewAnswers (ReviewID, AnswerID, CatID, QuestionID, Answer, Rating, UserID, PortalID) VALUES('" & component.FixWord(strReviewID) & "','" & GetIdentity() & "','" & component.FixWord(component.Request("CatID", True)) & "', '" & component.FixWord(component.openNull(rsRow.Item("QuestionID"))) & "', '" & component.FixWord(strQuestions(0)) & "', '" & lngRating & "','" & component.Session_User_ID & "','" & component.intPortalID & "')")
        Next
        rsData.Dispose()		
        ' Posted=Y makes the category page show its thank-you message.
        component.Redirect("reviews.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&Posted=Y")
    End Sub
    
    ''' <summary>
    ''' Returns the popup content for one question: the question text and the average rating of its
    ''' answers. When CatID is given, only answers from that category are counted.
    ''' </summary>
    Public Function USR_Review_Stats() As String
        Dim strOutput As New StringBlock
        Dim rsData As DataSet
        Dim rsRow As DataRow
        Dim TotalRating As Long = 0
        Dim DisplayRatingStars As Double = 0
        Dim TotalVotes As Long = 0
        rsData = New DataSet
        rsData = control.ExecuteSQL(1, "SELECT * FROM UserReviewQuestions WHERE QuestionID='" & component.FixWord(component.Request("QuestionID", True)) & "'")
        If rsData.Tables(0).Rows.Count > 0 Then
            strOutput.Send("<br/>&nbsp;&nbsp;&nbsp;<b>" & component.openNull(rsData.Tables(0).Rows(0).Item("Questions")) & "</b><br/><br/>")
        End If
        rsData.Dispose()
        ' The CatID condition is added only when CatID is not empty. Both values are always
        ' passed, so @p1 goes unused when the condition is left out.
        rsData = control.ExecuteSQL(1, "SELECT * FROM UserReviewAnswers WHERE QuestionID=@p0" & IIf(component.Request("CatID", True) <> "", " AND CatID=@p1", "").ToString() & " ORDER BY AnswerID", component.Request("QuestionID", True), component.Request("CatID", True))
        ' The message text shown when no answers match.
        If rsData.Tables(0).Rows.Count <= 0 Then
            strOutput.Send("<p class=""errorMsg"">" & component.LangText("No one has wrote any reviews in this category.") & "</p>")
        Else
            For Each rsRow In rsData.Tables(0).Rows
                ' Every answer row counts as a vote, whatever its rating. For example, ratings 5,
                ' 3 and 4 give TotalRating 12 and TotalVotes 3.
                TotalRating = CLng(Val(component.openNull(rsRow.Item("Rating"))) + TotalRating * 1)
                TotalVotes += 1
            Next
            ' TotalVotes is at least 1 in this branch. With the numbers above the average is 12 /
            ' 3 = 4, which GetRateStars draws.
            DisplayRatingStars = Val(CDbl(TotalRating / TotalVotes))
            strOutput.Send("<table border=""0"" align=""center"" cellpadding=""1"" cellspacing=""1"">")
            strOutput.Send("<tr>")
            strOutput.Send("<td><b>" & component.LangText("Total Rating") & "</b></td>")
            strOutput.Send("<td>" & component.GetRateStars(DisplayRatingStars) & "</td>")
            strOutput.Send("</tr>")
            strOutput.Send("</table><br/>")
        End If
        rsData.Dispose()
        Return strOutput.HTMLsource
    End Function
    
    ''' <summary>
    ''' Builds the javascript: URL that calls OpenReviewStats with the question and category. Each
    ''' value is first escaped for a single-quoted JavaScript string, then encoded for an HTML
    ''' attribute. That order matches how the browser reads it: the attribute is decoded first, then
    ''' the script runs.
    ''' </summary>
    Private Function StatsLink(ByVal QuestionID As String, ByVal CatID As String) As String
        Return "javascript:OpenReviewStats('" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(QuestionID)) & "','" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(CatID)) & "')"
    End Function
    
End Class
