Option Strict Off
Imports System.Web.UI.WebControls
''' <summary>
''' Builds the HTML for a category-based discussion forum: the admin topic list and edit form, the
''' public category, thread, post and search pages, and the save handler that writes messages and
''' sends notification mail. Every method collects markup in a StringBlock and returns its
''' HTMLsource, reading and writing the ForumsMessages, Members and Categories tables through the
''' shared control object and rendering with helpers on the shared component object. A top-level
''' topic is stored with ReplyID 0, and each reply stores its parent's TopicID in ReplyID; the
''' category list, thread view, reply counts and search links all find threads this way. The post
''' forms send TopicID, ReplyID, Subject, Message, CatID and EmailReply, which are the fields
''' USR_Forums_Save reads before it redirects back to the thread. Every listing shares the same
''' paging arithmetic, driven by the Page request value and a records-per-page setting.
''' </summary>
Public Class clsForums
    ''' <summary>
    ''' Database helper shared by every method. ExecuteSQL is called with 1 where a DataSet is read
    ''' back and with 0 for the INSERT and UPDATE statements.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper for request values, settings, HTML builders and permission checks.
    ''' Request(name, True) is how each method here reads query or form values.
    ''' </summary>
    Dim component As New clsFunctions

    ''' <summary>
    ''' Module number passed to Setup, the filter and category helpers, uploads and points checks,
    ''' so they use this module's settings and records.
    ''' </summary>
    Const GetModuleID As Long = 12

#Region "Administrator Procedures"
    Public Sub ADM_Forums_Save()

        ' Writes CatID, Subject and Message from the request to the ForumsMessages row whose
        ' TopicID matches the request's TopicID. CatID comes from the category dropdown in
        ' ADM_Forums_Modify, so saving can move a topic to another category. The last argument
        ' joins the text TopicID and the GetIdentity value with "|$$|".
        component.UpdateRecord("CatID,Subject,Message", "ForumsMessages", "TopicID", component.Request("TopicID", True), "", "TopicID|$$|" & GetIdentity)

    End Sub

    ''' <summary>
    ''' Renders the admin edit form for one message: loads its subject and message, then posts to
    ''' admforums.aspx with DoAction=SaveForum and carries CatID and TopicID for ADM_Forums_Save.
    ''' </summary>
    Public Function ADM_Forums_Modify() As String

        Dim returnValue As StringBlock = New StringBlock
        Dim strPoster, strSubject, strMessage As String
        Dim dstForum As DataSet

        strPoster = ""
        strSubject = ""
        strMessage = ""

        dstForum = New DataSet
        ' Inner join with Members: a message whose UserID has no member row returns no row here,
        ' and the form then opens with an empty subject and message.
        dstForum = control.ExecuteSQL(1, "SELECT F.Subject,F.Message,M.Username FROM ForumsMessages AS F,Members AS M " _
         & "WHERE F.UserID=M.UserID AND F.TopicID='" & component.FixWord(component.Request("TopicID", True)) & "'")
        If dstForum.Tables(0).Rows.Count > 0 Then
            strPoster = component.openNull(dstForum.Tables(0).Rows(0).Item("Username"))
            strSubject = component.openNull(dstForum.Tables(0).Rows(0).Item("Subject"))
            strMessage = component.openNull(dstForum.Tables(0).Rows(0).Item("Message"))
        End If
        dstForum.Dispose()
        dstForum = Nothing

        ' This START call and the END call below together build the Verify script for Subject and
        ' Message, and the form's submit button runs javascript:Verify().
        returnValue.Send(component.Verify_Form("frmForums", "Subject", "Subject", "String", "START", "", "", "Verify", False, "1", False, True))
        returnValue.Send(component.Verify_Form("frmForums", "Message", "Message", "WYSIWYG", "END", "", "", "Verify", False, "1", False, True))

        returnValue.Send(component.startFieldset("/cwadmin/admforums.aspx?DoAction=SaveForum&PortalID=" & component.intPortalID, "Edit Topic", "Forums", True, False))
        ' Hidden CatID and TopicID let the save step find the row; Filter_Inputs below carries the
        ' admin list's filter state through the round trip.
        returnValue.Send(component.insHidden("CatID", component.Request("CatID", True)))
        returnValue.Send(component.insHidden("TopicID", component.Request("TopicID", True)))

        returnValue.Send(component.Filter_Inputs(GetModuleID))
        ' Dropdown preselects the category from the request and writes to the CatID field that
        ' ADM_Forums_Save stores.
        returnValue.Send(component.Category_Select_Dropdown(GetModuleID, component.Request("CatID", True), "frmForums", "CatID"))

        returnValue.Send(component.makeLabel("Subject"))
        returnValue.Send(component.insTextbox("Subject", "230", "100", strSubject) & "<br/>")
        returnValue.Send(component.makeLabel("Message", False, True, True) & "<br/>")
        returnValue.Send(component.insWYSIWYG("Message", "540", "300", "Forums", strMessage, True) & "<br/>")

        returnValue.Send(component.FieldsetButtons("javascript:Verify()", True))
        returnValue.Send(component.endFieldset)

        ADM_Forums_Modify = returnValue.HTMLsource

        returnValue = Nothing

    End Function

    ''' <summary>
    ''' Admin list of every message matching the current filter, topics and replies alike, newest
    ''' first, with a checkbox per row for bulk deletion and a link to the edit form, paged like the
    ''' public lists.
    ''' </summary>
    Public Function ADM_Forums_Manage() As String

        Dim returnValue As StringBlock = New StringBlock
        Dim rowColor As Integer = 0
        Dim rowIteration As Integer = 0
        Dim rowStart As Integer = 0
        Dim intEnd As Integer = 0
        Dim intPerPage As Integer = 0
        Dim numberOfPages As Integer = 0
        Dim rowTally As Integer
        Dim linkUrl As String = ""
        Dim dstForum As DataSet
        Dim intPage As Integer
        Dim lngNumber As Long = 0
        Dim lngCounter As Long = 0
        Dim strModule, strDefault, strQuery As String
        Dim arDValues, arDFields As ArrayList
        Dim strSubcategories As String = ""

        arDValues = New ArrayList
        arDFields = New ArrayList

        'SQL Query for Category Management Module
        strQuery = component.Filter_Where_Clause(GetModuleID, , "Mod.")

        returnValue.Send(component.Filter_Effect(GetModuleID))

        dstForum = New DataSet
        ' The filter clause was built with the "Mod." prefix so it matches the ForumsMessages AS
        ' Mod alias; Category_SQL_Manage_Select wraps it together with the Members join condition
        ' into the rest of the query.
        dstForum = control.ExecuteSQL(1, "SELECT Mod.*,M.Username FROM ForumsMessages AS Mod,Members AS M,Categories AS CAT" _
         & component.Category_SQL_Manage_Select(strQuery & " AND Mod.UserID=M.UserID") & " ORDER BY Mod.DatePosted DESC")
        ' With no matching rows only the error message is sent, and neither the form nor the
        ' paging links are drawn.
        If dstForum.Tables(0).Rows.Count = 0 Then
            returnValue.Send("<p class=""errorMsg"">" & component.LangText("No topics have been added.") & "</p>")
        Else
            returnValue.Send(component.startForm("/cwadmin/admforums.aspx?PortalID=" & component.intPortalID, "ForumsList", "post"))

            returnValue.Send(component.Filter_Inputs(GetModuleID))

            ' Action list for the filter table: the label "Delete forums" is paired with the
            ' action name DeleteForum, which works on the TopicID checkboxes in each row.
            arDValues.Add("Delete forums")
            arDFields.Add("DeleteForum")

            'Start Filter
            returnValue.Send(component.drawFilterTable(arDValues, arDFields, "ForumsList", , ))

            returnValue.Send(component.startTable(GetModuleID))
            returnValue.Send(component.drawTitleBar("Manage Forums", "4"))

            'Open Row
            returnValue.Send(component.startRow(0, "", ""))
            ' Header checkbox calls checkAll(this.form) to toggle every row checkbox at once.
            returnValue.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""checkAll(this.form);"""), True, , , , , , , True))
            returnValue.Send(component.drawColumn(2, 0, "Date Posted", True))
            returnValue.Send(component.drawColumn(3, 0, "Username", True))
            returnValue.Send(component.drawColumn(4, 0, "Subject", True))
            'End open Row
            returnValue.Send(component.endRow)

            'Page Number
            intPage = Val(component.Request("Page", True))

            'Records per page
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1

            'Determine total numbers of pages
            rowTally = dstForum.Tables(0).Rows.Count()
            ' intPerPage holds RecPerAPage minus one, which is the index distance from a page's
            ' first row to its last; a setting of 10 gives 9.
            If intPerPage <> 0 Then numberOfPages = CInt(rowTally / intPerPage)
            If rowTally Mod 20 <> 0 Then
                numberOfPages = numberOfPages
            End If

            'User specifies Start Page ( (1) vs (>1) )
            If intPage <= 1 Then
                ' A missing Page, 0 or 1 all show the first page; intPage is set to 1 so PageList
                ' marks the first page as current.
                rowStart = 0
                intPage = 1
            Else
                ' Each page spans intPerPage + 1 rows. With RecPerAPage 10 (intPerPage 9), page 2
                ' gives 18 - 9 + 1 = 10 and page 3 gives 27 - 9 + 2 = 20, so pages start at rows
                ' 0, 10 and 20.
                rowStart = (intPage * intPerPage) - intPerPage + (intPage - 1)
            End If

            ' The end index is inclusive: with intPerPage 9, page 2 covers rows 10 through 19.
            intEnd = rowStart + intPerPage
            ' Shortens the last page: with 15 rows, page 2's end of 19 becomes 14. When the row
            ' count equals intEnd exactly, this clamp does not apply and the Exit For below stops
            ' the loop.
            If rowTally < intEnd Then
                intEnd = rowTally - 1
            End If

            ' Data rows are numbered from 2 upward, since the counter is raised before each row is
            ' drawn, which keeps them apart from the header row drawn with 0.
            rowIteration = 1

            For GetCounter As Integer = rowStart To intEnd
                ' Stops at the index one past the last row, which is reached when the row count
                ' equals intEnd and the clamp above left it in place.
                If dstForum.Tables(0).Rows.Count = GetCounter Then
                    Exit For
                Else

                    rowIteration += 1

                    ' The edit link carries TopicID and CatID for ADM_Forums_Modify, plus the
                    ' current filter query string so the admin's filter survives the round trip.
                    linkUrl = "/cwadmin/admforums.aspx?DoAction=ModifyForum&TopicID=" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("TopicID")) _
                     & "&CatID=" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("CatID")) & component.Filter_QueryString(GetModuleID, True) _
                     & "&PortalID=" & component.intPortalID

                    'Text Format
                    returnValue.Send(component.startRow(rowIteration))
                    ' Each checkbox is named TopicID with the message's id as value, so every
                    ' checked row posts together for the DeleteForum action.
                    returnValue.Send(component.drawColumn(1, rowIteration, component.insCheckbox("TopicID", component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("TopicID"))), False))
                    returnValue.Send(component.drawColumn(2, rowIteration, component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("DatePosted")), False, , , linkUrl))
                    returnValue.Send(component.drawColumn(3, rowIteration, component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("Username")), False, , , linkUrl))
                    returnValue.Send(component.drawColumn(4, rowIteration, component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("Subject")), False, , , linkUrl))
                    returnValue.Send(component.endRow)
                End If

            Next

            returnValue.Send(component.endTable)

            returnValue.Send(component.endForm)

            ' PageList gets the full row count, the per-page value and the current page, and
            ' builds its links on this base URL, which ends with "&" so further parameters can
            ' follow.
            returnValue.Send(component.PageList(rowTally, intPerPage, intPage, "/cwadmin/admforums.aspx?DoAction=DisplayForums&CatID=" _
             & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&"))

        End If

        ' The DataSet is disposed on both the empty and the filled branch.
        dstForum.Dispose()
        dstForum = Nothing

        ADM_Forums_Manage = returnValue.HTMLsource

        returnValue = Nothing

    End Function

#End Region

#Region "User Procedures"
    ''' <summary>
    ''' Forum home: the category layout for this module, followed by the ten newest topics when the
    ''' ForumsDisplayNewest setting is exactly "Yes".
    ''' </summary>
    Public Function USR_Forums_Main() As String

        Dim returnValue As StringBlock = New StringBlock

        returnValue.Send(component.Category_Layout_Load(GetModuleID, "forums.aspx"))
        If component.Setup(GetModuleID, "ForumsDisplayNewest") = "Yes" Then
            ' fromHome False leaves out the "Read More" link that PUB_Forums_Newest adds for the
            ' home page.
            returnValue.Send(PUB_Forums_Newest(10, False))
        End If

        USR_Forums_Main = returnValue.HTMLsource

        returnValue = Nothing

    End Function

    ''' <summary>
    ''' Topic list for one category. The access check runs first, then a title bar with an optional
    ''' New Topic button, then a paged table of top-level topics with date, author, reply count and
    ''' hits.
    ''' </summary>
    Public Function USR_Forums_Category() As String

        Dim returnValue As StringBlock = New StringBlock
        Dim rowColor As Long = 0
        Dim rowIteration, intPage, intPerPage, rowStart, intEnd, numberOfPages, rowCounts As Integer
        Dim lngCounter As Long
        Dim dstForum, dstAuthor, dstReplies As DataSet
        Dim strPostRights, strListUnder, strHideForumPost As String
        Dim bolHideForumPost As Boolean

        dstForum = New DataSet
        dstForum = control.ExecuteSQL(1, "SELECT AccessKeys FROM Categories WHERE CatID='" _
         & component.FixWord(component.Request("CatID", True)) & "'")
        ' Access is refused only when the category exists and CompareKeys rejects its AccessKeys;
        ' an unknown CatID falls through and renders an empty list.
        If dstForum.Tables(0).Rows.Count > 0 Then
            If component.CompareKeys(component.openNull(dstForum.Tables(0).Rows(0).Item("AccessKeys")), True) = False Then
                ' Returns only the error markup; the table below is never built.
                USR_Forums_Category = component.Error_Show(300)
                Exit Function
            End If
        End If
        dstForum.Dispose()

        returnValue.Send("<table width=""95%"" align=""center"" class=""Table"">")
        returnValue.Send("<tr class=""TableTitle"">")

        dstForum = New DataSet
        dstForum = control.ExecuteSQL(1, "SELECT CategoryName, WriteKeys, WriteHide FROM Categories WHERE CatID='" _
          & component.FixWord(component.Request("CatID", True)) & "'")
        If dstForum.Tables(0).Rows.Count > 0 Then
            returnValue.Send("<td colspan=""5""><table width=""96%"" border=""0"" " _
             & "align=""center"" cellpadding=""0"" cellspacing=""0""><tr><td><b>" _
             & component.LangText("Current Topics for") & " <i>" _
             & component.openNull(dstForum.Tables(0).Rows(0).Item("CategoryName")) & "</i></b></td>")
            ' New Topic appears when the user's keys match WriteKeys, or when they don't and
            ' WriteHide is off; only a mismatch with WriteHide on replaces it with an empty cell.
            ' USR_Forums_Display uses the same rule for its buttons.
            If component.CompareKeys(component.openNull(dstForum.Tables(0).Rows(0).Item("WriteKeys")), True) = True Then
                returnValue.Send("<td align=""right"">" & component.InsButton("New Topic", "forums.aspx?DoAction=Post&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), "new-topic.png") & "</td>")
            Else
                If component.openBoolean(dstForum.Tables(0).Rows(0).Item("WriteHide")) = False Then
                    returnValue.Send("<td align=""right"">" & component.InsButton("New Topic", "forums.aspx?DoAction=Post&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), "new-topic.png") & "</td>")
                Else            'show or hide
                    returnValue.Send("<td>&nbsp;</td>")
                End If
            End If
        End If
        dstForum.Dispose()
        returnValue.Send("</tr></table></td>")

        'Open Row
        returnValue.Send("</tr>")

        returnValue.Send("<tr class=""TableHeader"">")
        returnValue.Send("<td><b>" & component.LangText("Subject") & "</b></td>")
        returnValue.Send("<td><b>" & component.LangText("Date / Time") & "</b></td>")
        returnValue.Send("<td width=""100""><b>" & component.LangText("Author") & "</b></td>")
        returnValue.Send("<td width=""50""><b>" & component.LangText("Replies") & "</b></td>")
        returnValue.Send("<td width=""40""><b>" & component.LangText("Hits") & "</b></td>")
        returnValue.Send("</tr>")

        ' Lists only top-level topics: ReplyID '0' and a subject that does not begin with "RE:".
        ' AND binds tighter than OR, so the bracket reads (this category and Sharing 1) or (this
        ' category and Sharing 0 and this portal): shared categories show topics from every
        ' portal, the rest only the current portal's.
        dstForum = control.ExecuteSQL(1, "SELECT F.TopicID,F.DatePosted,F.Subject,F.Message,F.UserID,M.Username,F.Hits,F.CatID FROM ForumsMessages AS F, Members AS M, Categories AS CAT WHERE F.UserID=M.UserID AND " _
         & "F.CatID=CAT.CatID AND ReplyID='0' AND Left(Subject,3) <> 'RE:' AND (F.CatID='" & component.FixWord(component.Request("CatID", True)) _
         & "' AND CAT.Sharing='1' OR F.CatID='" & component.FixWord(component.Request("CatID", True)) & "' AND CAT.Sharing='0' AND F.PortalID='" _
         & component.intPortalID & "') ORDER BY F.DatePosted DESC,Subject")

        intPage = Val(component.Request("Page", True))
        ' Same paging arithmetic as ADM_Forums_Manage: with RecPerAPage 10, page 2 shows rows 10
        ' through 19 of the result.
        intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        rowCounts = dstForum.Tables(0).Rows.Count()
        If intPerPage <> 0 Then numberOfPages = CInt(rowCounts / intPerPage)
        If rowCounts Mod 20 <> 0 Then
            numberOfPages = numberOfPages
        End If
        If intPage <= 1 Then
            rowStart = 0
            intPage = 1
        Else
            rowStart = (intPage * intPerPage) - intPerPage + (intPage - 1)
        End If

        intEnd = rowStart + intPerPage
        If rowCounts < intEnd Then
            intEnd = rowCounts - 1
        End If

        ' With no topics the table keeps only its header rows, and PageList still runs with a
        ' count of zero.
        If dstForum.Tables(0).Rows.Count > 0 Then

            dstReplies = New DataSet

            For GetCounter As Integer = rowStart To intEnd

                If dstForum.Tables(0).Rows.Count = GetCounter Then
                    Exit For
                Else

                    rowIteration += 1

                    ' rowIteration starts at 0 and is 1 for the first topic; OffSetRows on it
                    ' picks TableBody1 or TableBody2 so rows alternate.
                    If component.OffSetRows(rowIteration) Then
                        returnValue.Send("<tr class=""TableBody1"">")
                    Else
                        returnValue.Send("<tr class=""TableBody2"">")
                    End If
                    ' The topic link carries CatID and ListUnder forward so the thread page's Back
                    ' and New Topic buttons lead back to this category.
                    returnValue.Send("<td>" & component.insHref("forums.aspx?DoAction=Display&TopicID=" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("TopicID")) _
                     & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) _
                     , component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("Subject"))) & "</td>")
                    returnValue.Send("<td>" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("DatePosted")) & "</td>")
                    returnValue.Send("<td width=""100"">" _
                     & component.insHref("userinfo.aspx?UserID=" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("UserID")), component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("Username"))) _
                     & "</td>")
                    lngCounter = 0
                    ' One count query per listed topic: its replies are the messages whose ReplyID
                    ' equals this TopicID.
                    dstReplies = control.ExecuteSQL(1, "SELECT Count(TopicID) as Counter FROM ForumsMessages WHERE ReplyID='" _
                     & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("TopicID"), True) & "'")
                    returnValue.Send("<td width=""50"">" & component.openNull(dstReplies.Tables(0).Rows(0).Item("Counter")) & "</td>")
                    dstReplies.Dispose()
                    returnValue.Send("<td width=""40"">" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("Hits")) & "</td>")
                    returnValue.Send("</tr>")
                End If
            Next
        End If
        returnValue.Send("</table>")
        dstForum.Dispose()
        dstForum = Nothing

        returnValue.Send(component.PageList(rowCounts, intPerPage, intPage, "forums.aspx?CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&"))

        USR_Forums_Category = returnValue.HTMLsource

        returnValue = Nothing

    End Function

    ''' <summary>
    ''' Thread page. Loads the opening message and raises its hit count, draws the breadcrumb and
    ''' action buttons, shows the opening post on the first page, lists its replies in pages, and
    ''' ends with a quick-reply form for logged-in users allowed to write.
    ''' </summary>
    Public Function USR_Forums_Display() As String

        Dim returnValue As StringBlock = New StringBlock
        Dim dstForum, dstWrite As DataSet
        Dim strWriteKeys As String = ""
        Dim bolWriteHide As Boolean = False
        Dim lngNumber As Long = 0, lngCounter As Long = 0
        Dim intCount As Integer = 0
        Dim rowStart As Integer = 0
        Dim rowCategory As Integer = 0
        Dim rowIteration As Integer
        Dim checkReply As Boolean = False
        Dim startRow As Integer = 0
        Dim intPerPage As Integer = 0
        Dim intPage As Integer
        Dim rowTally As Integer
        Dim cntRow As Integer
        Dim rowColor As Integer = 0
        Dim intEnd As Integer
        ' Both settings are read once per page; the Compose Message and View Profile buttons on
        ' each post appear only when the value is exactly "Enable".
        Dim strMessengerEnable As String = component.Setup(17, "MessengerEnable")
        Dim strProfilesEnable As String = component.Setup(63, "ProfilesEnable")
        Dim IsMainError As Boolean = False
        Dim strListUnder As String
        Dim intError As Integer

        'Get Post
        dstForum = New DataSet
        dstWrite = New DataSet
        ' Upload_SQL_Select adds two computed columns: one for the member, read below as FileName,
        ' and one for this message, read as Attachment. Because of the Members join, a message
        ' whose author row is missing counts as not found.
        dstForum = control.ExecuteSQL(1, "SELECT F.*,M.Username," & component.Upload_SQL_Select("", 63, "1", "FileName", "M.UserID") & "," & component.Upload_SQL_Select("F.TopicID", GetModuleID, "1", "Attachment", "") & " FROM ForumsMessages AS F,Members AS M WHERE F.UserID=M.UserID AND F.TopicID='" & component.FixWord(component.Request("TopicID", True)) & "'")
        If dstForum.Tables(0).Rows.Count = 0 Then
            ' IsMainError makes the page skip the reply list and quick reply further down, leaving
            ' only the error.
            returnValue.Send(component.Error_Show(102))
            IsMainError = True
        Else

            ' Posted=Y is appended by USR_Forums_Save's redirect, so the success note shows right
            ' after saving.
            If component.Request("Posted", True) = "Y" Then
                returnValue.Send("<p class=""successMsg"">" & component.LangText("Your post has been successfully saved.") & "</p>")
            End If

            ' Runs before any page check, so every view counts, including reloads and paging
            ' through the replies.
            control.ExecuteSQL(0, "UPDATE ForumsMessages SET Hits=Hits+1 WHERE TopicID='" & component.FixWord(component.Request("TopicID", True)) & "'")

            ' The category comes from the stored message's CatID, not the request. When it is
            ' missing, the breadcrumb reads "N/A", strWriteKeys stays empty and bolWriteHide stays
            ' False, so either branch of the checks below still shows the buttons.
            dstWrite = control.ExecuteSQL(1, "SELECT CategoryName, WriteKeys, WriteHide FROM Categories WHERE CatID='" & component.openNull(dstForum.Tables(0).Rows(0).Item("CatID"), True) & "'")
            If dstWrite.Tables(0).Rows.Count <= 0 Then
                returnValue.Send("<table width=""90%"" align=""center""><tr><td><b>" & component.LangText("N/A") & " > " & component.openNull(dstForum.Tables(0).Rows(0).Item("Subject")) & "</b></td></tr></table>")
            Else
                strWriteKeys = component.openNull(dstWrite.Tables(0).Rows(0).Item("WriteKeys"))
                bolWriteHide = component.openBoolean(dstWrite.Tables(0).Rows(0).Item("WriteHide"))
                returnValue.Send("<table width=""90%"" align=""center""><tr><td><b>" _
                    & component.openNull(dstWrite.Tables(0).Rows(0).Item("CategoryName")) _
                    & " > " & component.openNull(dstForum.Tables(0).Rows(0).Item("Subject")) _
                    & "</b></td></tr></table>")
            End If
            dstWrite.Dispose()
            dstWrite = Nothing

            returnValue.Send("<table width=""90%"" align=""center"" class=""Table"">")

            'Open Row
            returnValue.Send("<tr class=""TableHeader"">")
            returnValue.Send("<td width=""165""><b>" & component.LangText("Author") & "</b></td>")
            returnValue.Send("<td><table border=""0"" width=""100%"" cellpadding=""0"" cellspacing=""0""><tr class=""TableHeader"">")
            returnValue.Send("<td align=""left""><b>" & component.LangText("Thread") & "</b></td>")
            returnValue.Send("<td align=""right""><table border=""0"" cellpadding=""2"" cellspacing=""0""><tr class=""TableHeader"">")
            ' Back returns to the category list using the request's CatID and ListUnder.
            returnValue.Send("<td align=""right"">" & component.InsButton("Back", "forums.aspx?DoAction=Category&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), "back.png") & "</td>")

            If component.CompareKeys(strWriteKeys, True) = True Then
                returnValue.Send("<td align=""right"">" & component.InsButton("New Topic", "forums.aspx?DoAction=Post&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), "new-topic.png") & "</td>")
            Else
                If bolWriteHide = False Then
                    returnValue.Send("<td align=""right"">" & component.InsButton("New Topic", "forums.aspx?DoAction=Post&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), "new-topic.png") & "</td>")
                Else
                    returnValue.Send("<td>&nbsp;</td>")
                End If
            End If

            If component.CompareKeys(strWriteKeys, True) = True Then
                ' The reply link passes the topic's subject, so USR_Forums_Post sees both TopicID
                ' and Subject and opens in reply mode.
                returnValue.Send("<td align=""right"">" & component.InsButton("Post Reply", "forums.aspx?DoAction=Post&TopicID=" & clsEncoding.UrlEncode(component.Request("TopicID", True)) & "&Subject=" & clsEncoding.UrlEncode(component.openNull(dstForum.Tables(0).Rows(0).Item("Subject"))) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), "reply.png", , , , "Post_Reply_But") & "</td>")
            Else
                If bolWriteHide = False Then
                    returnValue.Send("<td align=""right"">" & component.InsButton("Post Reply", "forums.aspx?DoAction=Post&TopicID=" & clsEncoding.UrlEncode(component.Request("TopicID", True)) & "&Subject=" & clsEncoding.UrlEncode(component.openNull(dstForum.Tables(0).Rows(0).Item("Subject"))) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)), "reply.png", , , , "Post_Reply_But") & "</td>")
                Else
                    returnValue.Send("<td>&nbsp;</td>")
                End If
            End If
            returnValue.Send("</tr></table></td></tr></table></td>")

            'Close Row
            returnValue.Send("</tr>")

            ' The opening post is drawn only when Page is absent or evaluates to 0; any Page of 1
            ' or more shows the replies alone.
            If Val(component.Request("Page", True)) = 0 Then
                returnValue.Send("<tr class=""TableBody1"">")
                returnValue.Send("<td width=""165"" valign=""top"">")
                returnValue.Send(component.LoadImage(component.openNull(dstForum.Tables(0).Rows(0).Item("FileName")), 63, 1) & "<br/>")
                returnValue.Send("<b>" & component.openNull(dstForum.Tables(0).Rows(0).Item("Username")) & "</b><br/>")
                returnValue.Send("<br/>" & component.LangText("Registered:") & " ")

                ' Join date is shown as the abbreviated month name and year of CreateDate; a
                ' missing member row shows "Unregistered User" instead.
                dstWrite = control.ExecuteSQL(1, "SELECT * FROM Members WHERE UserID='" & component.openNull(dstForum.Tables(0).Rows(0).Item("UserID"), True) & "'")
                If dstWrite.Tables(0).Rows.Count = 0 Then
                    returnValue.Send("<i>" & component.LangText("Unregistered User") & "</i>")
                Else
                    returnValue.Send(MonthName(Month(component.openNull(dstWrite.Tables(0).Rows(0).Item("CreateDate"))), True) _
                     & " " & Year(component.openNull(dstWrite.Tables(0).Rows(0).Item("CreateDate"))))
                End If
                dstWrite.Dispose()

                returnValue.Send("<br/>" & component.LangText("Posts:") & " ")

                ' The post count covers every message by this user, topics and replies, across all
                ' categories and portals.
                dstWrite = control.ExecuteSQL(1, "SELECT Count(TopicID) AS Counter FROM ForumsMessages WHERE UserID='" _
                 & component.openNull(dstForum.Tables(0).Rows(0).Item("UserID"), True) & "'")
                returnValue.Send(component.openNull(dstWrite.Tables(0).Rows(0).Item("Counter")) & "<br/>" & component.LangText("Status:") & " ")
                dstWrite.Dispose()

                ' Online status is only whether OnlineUsers holds a row for this UserID.
                dstWrite = control.ExecuteSQL(1, "SELECT UserID FROM OnlineUsers WHERE UserID='" & component.openNull(dstForum.Tables(0).Rows(0).Item("UserID"), True) & "'")
                If dstWrite.Tables(0).Rows.Count = 0 Then
                    returnValue.Send(component.LangText("offline"))
                Else
                    returnValue.Send(component.LangText("online"))
                End If
                dstWrite.Dispose()

                returnValue.Send("<br/><br/></td>")
                ' The stored message HTML goes through CleanFaces before output.
                returnValue.Send("<td valign=""top"">" & component.CleanFaces(component.openNull(dstForum.Tables(0).Rows(0).Item("Message"))) & "</td>")
                returnValue.Send("</tr>")

                'Attachment
                If component.Setup(GetModuleID, "ForumsAttachment") = "Yes" And component.openNull(dstForum.Tables(0).Rows(0).Item("Attachment")) <> "" Then
                    ' This row appears only when attachments are enabled and this message has one;
                    ' the link opens the file under the AttachmentDir directory in a new window.
                    returnValue.Send("<tr class=""TableBody1"">")
                    returnValue.Send("<td>" & component.LangText("Attachment") & "</td>")
                    returnValue.Send("<td>" & component.insHref(component.GetDirValue("AttachmentDir", True) & component.openNull(dstForum.Tables(0).Rows(0).Item("Attachment")), "View Attachment", "_blank", True) & "</td>")
                    returnValue.Send("</tr>")
                End If

                returnValue.Send("<tr class=""TableBody1"">")
                returnValue.Send("<td>" & component.openNull(dstForum.Tables(0).Rows(0).Item("DatePosted")) & "</td>")
                returnValue.Send("<td><table border=""0"" cellpadding=""2"" cellspacing=""0""><tr>")
                If strMessengerEnable = "Enable" Then
                    returnValue.Send("<td> " & component.InsButton("Compose Message", "messenger.aspx?DoAction=Compose&ToUserID=" & component.openNull(dstForum.Tables(0).Rows(0).Item("UserID")), "compose.png") & "</td>")
                End If
                If strProfilesEnable = "Enable" Then
                    ' With PortalProfiles "Yes", a profile in any portal shows the button;
                    ' otherwise only a profile in the current portal does.
                    dstWrite = control.ExecuteSQL(1, "SELECT UserID FROM Profiles WHERE UserID='" & component.openNull(dstForum.Tables(0).Rows(0).Item("UserID"), True) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND PortalID='" & component.intPortalID & "'"))
                    If dstWrite.Tables(0).Rows.Count > 0 Then
                        returnValue.Send("<td> " & component.InsButton("View Profile", "profiles.aspx?DoAction=ViewProfile&UserID=" & component.openNull(dstWrite.Tables(0).Rows(0).Item("UserID")), "profile.png") & "</td>")
                    End If
                    dstWrite.Dispose()
                End If

                returnValue.Send("<td> " & component.InsButton("User Info", "userinfo.aspx?UserID=" & component.openNull(dstForum.Tables(0).Rows(0).Item("UserID")), "user.png") & "</td>")
                ' Edit Post appears only on the viewer's own message and only when ForumsUsersEdit
                ' is "Yes"; the edit branch of USR_Forums_Save also limits the update to the
                ' session user.
                If component.openNull(dstForum.Tables(0).Rows(0).Item("UserID")) = component.Session_User_ID() And component.Setup(GetModuleID, "ForumsUsersEdit") = "Yes" Then
                    returnValue.Send("<td> " & component.InsButton("Edit Post", "forums.aspx?DoAction=Post&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&TopicID=" & clsEncoding.UrlEncode(component.Request("TopicID", True)), "edit.png") & "</td>")
                End If
                returnValue.Send("</tr></table></td>")
                returnValue.Send("</tr>")
            End If
        End If

        'Child Record/s of Post
        dstForum.Dispose()
        dstForum = Nothing
        If IsMainError = False Then
            ' Replies are the rows whose ReplyID is this topic, oldest first, and they are paged
            ' with the same arithmetic as the category list.
            dstForum = control.ExecuteSQL(1, "SELECT F.*,M.Username," & component.Upload_SQL_Select("", 63, "1", "FileName", "M.UserID") _
             & " FROM ForumsMessages AS F,Members AS M WHERE F.UserID=M.UserID AND F.ReplyID='" _
             & component.FixWord(component.Request("TopicID", True)) & "' ORDER BY F.DatePosted")
            intPage = Val(component.Request("Page", True))
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            rowTally = dstForum.Tables(0).Rows.Count()
            If intPerPage <> 0 Then intCount = CInt(rowTally / intPerPage)
            If rowTally Mod 20 <> 0 Then
                intCount = intCount
            End If
            If intPage <= 1 Then
                rowStart = 0
                intPage = 1
            Else
                rowStart = (intPage * intPerPage) - intPerPage + (intPage - 1)
            End If

            intEnd = rowStart + intPerPage
            If rowTally < intEnd Then
                intEnd = rowTally - 1
            End If

            ' Without replies the table closes right after the opening post, and PageList gets a
            ' count of zero.
            If dstForum.Tables(0).Rows.Count > 0 Then

                For GetCounter As Integer = rowStart To intEnd

                    If dstForum.Tables(0).Rows.Count = GetCounter Then
                        Exit For
                    Else
                        intCount += 1
                        rowIteration += 1
                        ' Class order here is the reverse of USR_Forums_Category's. Each reply
                        ' takes two table rows: message and author details, then date and buttons.
                        If component.OffSetRows(rowIteration) Then
                            returnValue.Send("<tr class=""TableBody2"">")
                        Else
                            returnValue.Send("<tr class=""TableBody1"">")
                        End If
                        returnValue.Send("<td width=""165"" valign=""top"">")
                        returnValue.Send(component.LoadImage(component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("FileName")), 63, 1) & "<br/>")
                        returnValue.Send("<b>" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("Username")) & "</b><br/>")
                        returnValue.Send("<br/>" & component.LangText("Registered:") & " ")

                        dstWrite = control.ExecuteSQL(1, "SELECT CreateDate FROM Members WHERE UserID='" _
                         & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("UserID"), True) & "'")
                        If dstWrite.Tables(0).Rows.Count <= 0 Then
                            returnValue.Send("<i>" & component.LangText("Unregistered User") & "</i>")
                        Else
                            returnValue.Send(MonthName(Month(component.openNull(dstWrite.Tables(0).Rows(0).Item("CreateDate"))), True) _
                             & " " & Year(component.openNull(dstWrite.Tables(0).Rows(0).Item("CreateDate"))))
                        End If
                        dstWrite.Dispose()

                        returnValue.Send("<br/>" & component.LangText("Posts:") & " ")

                        dstWrite = control.ExecuteSQL(1, "SELECT Count(TopicID) AS Counter FROM ForumsMessages " _
                         & "WHERE UserID='" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("UserID"), True) & "'")
                        returnValue.Send(component.openNull(dstWrite.Tables(0).Rows(0).Item("Counter")) & "<br/>" & component.LangText("Status:") & " ")
                        dstWrite.Dispose()
                        dstWrite = control.ExecuteSQL(1, "SELECT UserID FROM OnlineUsers WHERE UserID='" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("UserID"), True) & "'")
                        If dstWrite.Tables(0).Rows.Count = 0 Then
                            returnValue.Send(component.LangText("offline"))
                        Else
                            returnValue.Send(component.LangText("online"))
                        End If
                        dstWrite.Dispose()

                        returnValue.Send("<br/><br/></td>")
                        returnValue.Send("<td valign=""top"">" & component.CleanFaces(component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("Message"))) & "</td>")
                        ' The second row of a reply repeats the first row's class so both rows
                        ' read as one block.
                        If component.OffSetRows(rowIteration) Then
                            returnValue.Send("</tr><tr class=""TableBody2"">")
                        Else
                            returnValue.Send("</tr><tr class=""TableBody1"">")
                        End If
                        returnValue.Send("<td>" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("DatePosted")) & "</td>")
                        returnValue.Send("<td><table border=""0"" cellpadding=""2"" cellspacing=""0""><tr>")
                        If strMessengerEnable = "Enable" Then
                            returnValue.Send("<td> " & component.InsButton("Compose Message", "messenger.aspx?DoAction=Compose&ToUserID=" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("UserID")), "compose.png") & "</td>")
                        End If
                        If strProfilesEnable = "Enable" Then
                            dstWrite = control.ExecuteSQL(1, "SELECT * FROM Profiles WHERE UserID='" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("UserID"), True) & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND PortalID='" & component.intPortalID & "'"))
                            If dstWrite.Tables(0).Rows.Count > 0 Then
                                returnValue.Send("<td> " & component.InsButton("View Profile", "profiles.aspx?DoAction=ViewProfile&UserID=" & component.openNull(dstWrite.Tables(0).Rows(0).Item("UserID")), "profile.png") & "</td>")
                            End If
                            dstWrite.Dispose()
                        End If
                        returnValue.Send("<td> " & component.InsButton("User Info", "userinfo.aspx?UserID=" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("UserID")), "user.png") & "</td>")
                        If component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("UserID")) = component.Session_User_ID() And component.Setup(GetModuleID, "ForumsUsersEdit") = "Yes" Then
                            ' The Edit link uses this reply's own TopicID, so the edit form loads
                            ' the reply rather than the opening post.
                            returnValue.Send("<td> " & component.InsButton("Edit Post", "forums.aspx?DoAction=Post&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&TopicID=" & component.openNull(dstForum.Tables(0).Rows(GetCounter).Item("TopicID")), "edit.png") & "</td>")
                        End If
                        returnValue.Send("</tr></table></td>")
                        returnValue.Send("</tr>")
                    End If
                Next

            End If
            dstForum.Dispose()
            dstForum = Nothing
            returnValue.Send("</table>")

            ' Paging links keep TopicID, CatID and ListUnder so every page stays on the same
            ' thread.
            returnValue.Send(component.PageList(rowTally, intPerPage, intPage, "forums.aspx?DoAction=Display&TopicID=" & clsEncoding.UrlEncode(component.Request("TopicID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&"))

            ' Quick reply needs a session user name and Points_Check_Return returning False, and
            ' it then applies the same write rule as the buttons.
            If component.Session_User_Name() <> "" Then
                If component.Points_Check_Return(GetModuleID, "PostReplyTopic") = False Then
                    dstForum = control.ExecuteSQL(1, "SELECT WriteKeys, WriteHide FROM Categories WHERE CatID='" & component.FixWord(component.Request("CatID", True)) & "'")
                    ' AndAlso keeps the row lookups from running when the request's CatID matches
                    ' no category; in that case no quick reply is shown.
                    If dstForum.Tables(0).Rows.Count > 0 AndAlso (component.CompareKeys(component.openNull(dstForum.Tables(0).Rows(0).Item("WriteKeys")), True) = True Or (component.CompareKeys(component.openNull(dstForum.Tables(0).Rows(0).Item("WriteKeys")), True) = False And component.openBoolean(dstForum.Tables(0).Rows(0).Item("WriteHide")) = False)) Then
                        returnValue.Send(component.Verify_Form("frmForums", "Subject", "Subject", "String", "START", "", "", "Verify", False, "1", False, True))
                        returnValue.Send(component.Verify_Form("frmForums", "Message", "Message", "WYSIWYG", "END", "", "", "Verify", False, "1", False, True))

                        ' Posts straight to SavePost, without the upload form, so attachments can
                        ' only be added from the full post form.
                        returnValue.Send(component.startForm("forums.aspx?DoAction=SavePost", "frmForums"))
                        returnValue.Send(component.insHidden("CatID", component.Request("CatID", True)))
                        returnValue.Send(component.insHidden("ListUnder", component.Request("ListUnder", True)))
                        returnValue.Send(component.insHidden("DoReply", "Reply"))
                        ' The subject is read again by the request's TopicID; if no row matches,
                        ' no Subject field is posted.
                        dstWrite = control.ExecuteSQL(1, "SELECT Subject FROM ForumsMessages WHERE TopicID='" & component.FixWord(component.Request("TopicID", True)) & "'")
                        If dstWrite.Tables(0).Rows.Count > 0 Then
                            returnValue.Send(component.insHidden("Subject", "RE: " & component.openNull(dstWrite.Tables(0).Rows(0).Item("Subject"))))
                        End If
                        dstWrite.Dispose()
                        ' ReplyID and TopicID both hold the thread id, the pair that
                        ' USR_Forums_Save's reply branch tests for; the "RE: " subject also sets
                        ' off its reply notifications.
                        returnValue.Send(component.insHidden("ReplyID", component.Request("TopicID", True)))
                        returnValue.Send(component.insHidden("TopicID", component.Request("TopicID", True)))

                        returnValue.Send("<br/><table align=""center"" class=""Table"">")

                        returnValue.Send("<tr class=""TableHeader"">")
                        returnValue.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Quick Reply") & "</b></td>")
                        returnValue.Send("</tr><tr class=""TableBody1"">")
                        ' EmailReply checkbox with value 1, checked by default; when it is
                        ' unchecked, the save step's Val turns the missing value into 0.
                        returnValue.Send("<td colspan=""2"">" & component.insCheckbox("EmailReply", "1", "checked") & " " & component.LangText("Receive an email when someone replies to this topic.") & "</td>")
                        returnValue.Send("</tr><tr class=""TableBody1"">")
                        returnValue.Send("<td colspan=""2"">")
                        returnValue.Send(component.insWYSIWYG("Message", "540", "300", ""))
                        returnValue.Send("</td>")
                        returnValue.Send("</tr><tr class=""TableBody1"">")
                        returnValue.Send("<td colspan=""2"" align=""center"">" & component.InsButton("Post Reply", "javascript:Verify()", "check.png") & "</td>")
                        returnValue.Send("</tr></table>")

                        returnValue.Send(component.endForm)

                    End If
                    dstForum.Dispose()
                End If
            End If
        End If

        USR_Forums_Display = returnValue.HTMLsource

        returnValue = Nothing

    End Function

    ''' <summary>
    ''' Post form with three modes chosen from the request: TopicID and Subject means a reply,
    ''' TopicID alone means editing an existing message, and neither means a new topic in CatID.
    ''' Each mode runs a points check, emits the validation script and the form start plus its own
    ''' hidden fields, then the shared table follows.
    ''' </summary>
    Public Function USR_Forums_Post() As String

        Dim returnValue As StringBlock = New StringBlock
        Dim returnValue2 As String
        Dim dstForum As DataSet
        Dim strCategory As String = ""
        Dim strSubject As String = ""
        Dim strMessage As String = ""

        ' RequireLogin("2") runs before anything else; a user without an email address gets error
        ' 101 instead of the form.
        component.RequireLogin("2")   'Check if user is logged on
        If component.GetUserInformation("EmailAddress") = "" Then
            USR_Forums_Post = component.Error_Show(101) 'Check if user has a valid email address
            Exit Function
        End If

        dstForum = New DataSet

        If component.Request("TopicID", True) <> "" And component.Request("Subject", True) <> "" Then
            ' Replies and edits check points with the PostReplyTopic action; new topics use
            ' PostPostTopic.
            component.Points_Check_Redirect(GetModuleID, "PostReplyTopic")

            ' Reply and edit forms have no Subject textbox, so this START call names no field and
            ' only Message is validated.
            returnValue.Send(component.Verify_Form("frmForums", "", "", "", "START", "", "", "Verify", False, "1", False, True))
            returnValue.Send(component.Verify_Form("frmForums", "Message", "Message", "WYSIWYG", "END", "", "", "Verify", False, "1", False, True))

            ' With attachments on, the form posts to upload.aspx and carries the directory setting
            ' name, the return page, this module and the allowed file type as hidden fields;
            ' otherwise it posts straight to forums.aspx with SavePost.
            If component.Setup(GetModuleID, "ForumsAttachment") = "Yes" Then
                returnValue.Send(component.startForm("upload.aspx?DoAction=SavePost", "frmForums", "post", True))
                returnValue.Send(component.insHidden("UploadDirectory", "AttachmentDir"))
                returnValue.Send(component.insHidden("PageName", "forums.aspx"))
                returnValue.Send(component.insHidden("ModuleID", GetModuleID))
                returnValue.Send(component.insHidden("FileType", "All"))
            Else
                returnValue.Send(component.startForm("forums.aspx?DoAction=SavePost", "frmForums"))
            End If

            dstForum = control.ExecuteSQL(1, "SELECT * FROM ForumsMessages WHERE TopicID='" & component.FixWord(component.Request("TopicID", True)) & "'")
            If dstForum.Tables(0).Rows.Count > 0 Then
                strSubject = component.openNull(dstForum.Tables(0).Rows(0).Item("Subject"))
            End If
            dstForum.Dispose()
            ' Subject is "RE: " in front of the subject passed in the link, and ReplyID plus
            ' TopicID both hold the parent id, which is the pair USR_Forums_Save's reply branch
            ' tests for.
            returnValue.Send(component.insHidden("Subject", "RE: " & component.Request("Subject", True)))
            returnValue.Send(component.insHidden("ReplyID", component.Request("TopicID", True)))
            returnValue.Send(component.insHidden("TopicID", component.Request("TopicID", True)))
        Else
            ' Edit mode: only TopicID is present.
            If component.Request("TopicID", True) <> "" Then
                component.Points_Check_Redirect(GetModuleID, "PostReplyTopic")

                returnValue.Send(component.Verify_Form("frmForums", "", "", "", "START", "", "", "Verify", False, "1", False, True))
                returnValue.Send(component.Verify_Form("frmForums", "Message", "Message", "WYSIWYG", "END", "", "", "Verify", False, "1", False, True))

                If component.Setup(GetModuleID, "ForumsAttachment") = "Yes" Then
                    returnValue.Send(component.startForm("upload.aspx?DoAction=SavePost", "frmForums", "post", True))
                    returnValue.Send(component.insHidden("UploadDirectory", "AttachmentDir"))
                    returnValue.Send(component.insHidden("PageName", "forums.aspx"))
                    returnValue.Send(component.insHidden("ModuleID", GetModuleID))
                    returnValue.Send(component.insHidden("FileType", "All"))
                Else
                    returnValue.Send(component.startForm("forums.aspx?DoAction=SavePost", "frmForums", "post"))
                End If

                ' The message's subject goes into the hidden Subject field and its body into the
                ' editor below. If no row matches, no TopicID field is written, so saving takes
                ' the new-topic branch.
                dstForum = control.ExecuteSQL(1, "SELECT * FROM ForumsMessages WHERE TopicID='" & component.FixWord(component.Request("TopicID", True)) & "'")
                If dstForum.Tables(0).Rows.Count > 0 Then
                    strSubject = component.openNull(dstForum.Tables(0).Rows(0).Item("Subject"))
                    strMessage = component.openNull(dstForum.Tables(0).Rows(0).Item("Message"))
                    returnValue.Send(component.insHidden("Subject", strSubject))
                    returnValue.Send(component.insHidden("TopicID", component.Request("TopicID", True)))
                End If
                dstForum.Dispose()
            Else

                ' New-topic mode: neither TopicID nor Subject is present.
                component.Points_Check_Redirect(GetModuleID, "PostPostTopic")

                returnValue.Send(component.Verify_Form("frmForums", "Subject", "Subject", "String", "START", "", "", "Verify", False, "1", False, True))
                returnValue.Send(component.Verify_Form("frmForums", "Message", "Message", "WYSIWYG", "END", "", "", "Verify", False, "1", False, True))

                If component.Setup(GetModuleID, "ForumsAttachment") = "Yes" Then
                    returnValue.Send(component.startForm("upload.aspx?DoAction=SavePost", "frmForums", "post", True))
                    returnValue.Send(component.insHidden("UploadDirectory", "AttachmentDir"))
                    returnValue.Send(component.insHidden("PageName", "forums.aspx"))
                    returnValue.Send(component.insHidden("ModuleID", GetModuleID))
                    returnValue.Send(component.insHidden("FileType", "All"))
                Else
                    returnValue.Send(component.startForm("forums.aspx?DoAction=SavePost", "frmForums", "post"))
                End If

            End If
        End If

        ' CatID is posted in every mode. For a new topic it sets the category, and in every mode
        ' USR_Forums_Save uses it for the moderator mail and the redirect.
        returnValue.Send(component.insHidden("CatID", component.Request("CatID", True)))
        returnValue.Send("<table align=""center"" class=""Table"">")

        returnValue.Send("<tr class=""TableHeader"">")
        ' Header follows the same three modes: reply shows the request's Subject, edit shows the
        ' stored subject, and a new topic names the category.
        If component.Request("TopicID", True) <> "" And component.Request("Subject", True) <> "" Then
            returnValue.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Reply to") _
             & " <i>" & component.Request("Subject", True) & "</i></b></td>")
        Else
            If component.Request("TopicID", True) <> "" Then
                returnValue.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Edit") & " <i>" & strSubject & "</i></b></td>")
            Else
                ' If CatID matches no category, the header row is left without a cell.
                dstForum = control.ExecuteSQL(1, "SELECT * FROM Categories WHERE CatID='" _
                 & component.FixWord(component.Request("CatID", True)) & "'")
                If dstForum.Tables(0).Rows.Count > 0 Then
                    strCategory = component.openNull(dstForum.Tables(0).Rows(0).Item("CategoryName"))
                    returnValue.Send("<td colspan=""2"" align=""center""><b>" _
                     & component.LangText("Post a New Topic in") & " <i>" & strCategory & "</i></b></td>")
                End If
                dstForum.Dispose()
            End If
        End If

        returnValue.Send("</tr><tr class=""TableBody1"">")
        returnValue.Send("<td width=""100""><b>" & component.LangText("Username") & "</b></td>")
        returnValue.Send("<td>" & component.Session_User_Name() & "</td>")
        returnValue.Send("</tr><tr class=""TableBody1"">")
        returnValue.Send("<td width=""100""><b>" & component.LangText("Email Address") _
         & "</b></td>")
        returnValue.Send("<td>" & component.GetUserInformation("EmailAddress") & "</td>")
        returnValue.Send("</tr>")

        ' Only new topics get a Subject textbox; replies and edits send Subject as a hidden field.
        If component.Request("TopicID", True) = "" Then
            returnValue.Send("<tr class=""TableBody1"">")
            returnValue.Send("<td width=""100""><b>" & component.LangText("Subject") & "</b></td>")
            returnValue.Send("<td>" & component.insTextbox("Subject", "250", "100") & "</td>")
            returnValue.Send("</tr>")
        End If

        returnValue.Send("<tr class=""TableBody1"">")
        returnValue.Send("<td colspan=""2"">" & component.insCheckbox("EmailReply", "1", "checked") & " " & component.LangText("Receive an email when someone replies to this topic.") & "</td>")
        returnValue.Send("</tr><tr class=""TableBody1"">")
        returnValue.Send("<td colspan=""2"">")
        returnValue.Send(component.insWYSIWYG("Message", "540", "300", "", strMessage))
        returnValue.Send("</td>")
        returnValue.Send("</tr>")

        ' The file input named FileName appears only with attachments enabled, matching the
        ' upload.aspx target chosen above.
        If component.Setup(GetModuleID, "ForumsAttachment") = "Yes" Then
            returnValue.Send("<tr class=""TableBody1"">")
            returnValue.Send("<td width=""100""><b>" & component.LangText("Attachment") & "</b></td>")
            returnValue.Send("<td>" & component.insFileUpload("250", "FileName") & "</td>")
            returnValue.Send("</tr>")
        End If

        'Buttons
        returnValue.Send("<tr class=""TableBody1"">")
        ' Button labels follow the mode: Post Reply, Save or Post Topic, each running Verify();
        ' Cancel goes back one page in history.
        If component.Request("TopicID", True) <> "" And component.Request("Subject", True) <> "" Then
            returnValue.Send("<td colspan=""2"" align=""center"">")
            returnValue.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " ")
            returnValue.Send(component.InsButton("Post Reply", "javascript:Verify()", "check.png") & "</td>")
        Else
            If component.Request("TopicID", True) <> "" Then
                returnValue.Send("<td colspan=""2"" align=""center"">")
                returnValue.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " ")
                returnValue.Send(component.InsButton("Save", "javascript:Verify()") & "</td>")
            Else
                returnValue.Send("<td colspan=""2"" align=""center"">")
                returnValue.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " ")
                returnValue.Send(component.InsButton("Post Topic", "javascript:Verify()", "check.png") & "</td>")
            End If
        End If

        returnValue.Send("</tr></table>")

        returnValue.Send(component.endForm)

        USR_Forums_Post = returnValue.HTMLsource

        returnValue = Nothing

    End Function

    ''' <summary>
    ''' Search page: the keyword form unless TopMenu is "False", then the results from
    ''' PUB_Forums_Search.
    ''' </summary>
    Public Function USR_Forums_Search() As String

        Dim returnValue As StringBlock = New StringBlock
        Dim returnValue2 As String

        ' The text box is prefilled with the current Keywords, so a refined search keeps the
        ' previous terms.
        If component.Request("TopMenu", True) <> "False" Then
            returnValue.Send(component.startForm("forums.aspx?DoAction=Search", "frmForumSearch"))
            returnValue.Send("<p align=""center"">" & component.LangText("Search") & " ")
            returnValue.Send(component.insTextbox("Keywords", "150", "200", component.Request("Keywords", True), , , , , ) & " ")
            returnValue.Send(component.InsButton("Go", "javascript:document.frmForumSearch.submit()") & "</p>")
            returnValue.Send(component.endForm)
        End If
        ' The base URL ends with "&" because PUB_Forums_Search appends Keywords and UserID
        ' directly.
        returnValue.Send(PUB_Forums_Search("forums.aspx?DoAction=Search&"))

        USR_Forums_Search = returnValue.HTMLsource

        returnValue = Nothing

    End Function

    ''' <summary>
    ''' Save handler for the post forms. It picks reply, edit or new topic from TopicID and ReplyID,
    ''' writes the row and an activity record, stores any upload, mails the category moderator and,
    ''' for subjects starting with "RE:", the topic author and earlier repliers, then redirects to
    ''' the thread with Posted=Y.
    ''' </summary>
    Public Sub USR_Forums_Save()

        Dim strEmailSubject As String = ""
        Dim strEmailBody As String = ""
        Dim strFromName As String = ""
        Dim dstCalendar, dstMember As DataSet
        Dim strGetTopicID, strAdminEmail, strLastPoster, strLastEmail, strActivity, strQuery As String

        strFromName = ""
        strEmailSubject = ""
        strEmailBody = ""
        strLastPoster = ""
        strGetTopicID = ""
        strActivity = ""
        ' AdminEmailAddress is the from and reply address of every mail; both reply notifications
        ' below are skipped when it is empty, while the moderator mail is not.
        strAdminEmail = component.Setup(GetModuleID, "AdminEmailAddress")

        If component.Request("TopicID", True) <> "" Then
            strGetTopicID = component.Request("TopicID", True)
        End If

        ' Reply branch: TopicID names the parent, and ReplyID is only tested for presence. The new
        ' row gets a fresh id from GetIdentity and stores the parent's TopicID as its ReplyID.
        If component.Request("TopicID", True) <> "" And component.Request("ReplyID", True) <> "" Then
            strGetTopicID = GetIdentity()
            strActivity = component.LangText("Reply to topic successfully saved") & vbCrLf

            ' The activity record refers to the parent TopicID, not the new reply's id.
            component.Activity_Write("REPLYTOPIC", strActivity, GetModuleID, component.Request("TopicID", True), "")

            ' ExpireDate is now plus ForumsDeleteDays days; Val turns a missing setting into 0,
            ' making the expiry equal to the post date.
            control.ExecuteSQL(0, "INSERT INTO ForumsMessages (TopicID, CatID, DatePosted, ExpireDate, UserID, " _
             & "Subject, Message, ReplyID, Hits, EmailReply, PortalID) VALUES('" _
             & strGetTopicID & "','" & component.FixWord(component.Request("CatID", True)) & "', '" _
             & component.Format_Date(Now, 2, 0) & "', '" _
             & component.Format_Date(DateAdd(DateInterval.Day, Val(component.Setup(GetModuleID, "ForumsDeleteDays")), Now), 2, 0) & "', '" _
             & component.Session_User_ID() & "', '" _
             & component.FixWord(component.Request("Subject", True)) & "', '" _
             & component.FixWord(component.Request("Message", True)) & "','" _
             & component.FixWord(component.Request("TopicID", True)) & "',0,'" _
             & Val(component.Request("EmailReply", True)) & "', '" _
             & component.intPortalID & "')")

            ' Moves the parent's ExpireDate to the same date as the new reply's.
            control.ExecuteSQL(0, "UPDATE ForumsMessages SET ExpireDate='" _
             & component.Format_Date(DateAdd(DateInterval.Day, Val(component.Setup(GetModuleID, "ForumsDeleteDays")), Now), 2, 0) _
             & "' WHERE TopicID='" & component.FixWord(component.Request("TopicID", True)) & "'")

        Else
            ' Edit branch: only Message, EmailReply and PortalID change; subject and category stay
            ' as stored.
            If component.Request("TopicID", True) <> "" Then
                strActivity = component.LangText("Edit topic successfully saved") & vbCrLf

                component.Activity_Write("EDITTOPIC", strActivity, GetModuleID, strGetTopicID, "")

                ' UserID is bound as parameter @p0 to the session user, so an edit aimed at
                ' another user's message matches no row and changes nothing.
                control.ExecuteSQL(0, "UPDATE ForumsMessages SET Message='" _
                 & component.FixWord(component.Request("Message", True)) & "', EmailReply='" _
                 & Val(component.Request("EmailReply", True)) & "', PortalID='" & component.intPortalID & "' WHERE TopicID='" _
                 & component.FixWord(component.Request("TopicID", True)) & "' AND UserID=@p0", component.Session_User_ID())
            Else
                ' New topic: ReplyID 0 and Hits 0 make it show up in USR_Forums_Category's
                ' top-level list.
                strGetTopicID = GetIdentity()
                strActivity = component.LangText("New topic successfully saved") & vbCrLf

                component.Activity_Write("ADDTOPIC", strActivity, GetModuleID, strGetTopicID, "")

                control.ExecuteSQL(0, "INSERT INTO ForumsMessages (TopicID, CatID, DatePosted, ExpireDate, UserID, " _
                 & "Subject, Message, ReplyID, Hits, EmailReply, PortalID) VALUES('" _
                 & strGetTopicID & "','" & component.FixWord(component.Request("CatID", True)) & "', '" _
                 & component.Format_Date(Now, 2, 0) & "', '" _
                 & component.Format_Date(DateAdd(DateInterval.Day, Val(component.Setup(GetModuleID, "ForumsDeleteDays")), Now), 2, 0) & "', '" _
                 & component.Session_User_ID() & "', '" _
                 & component.FixWord(component.Request("Subject", True)) & "', '" _
                 & component.FixWord(component.Request("Message", True)) & "', 0, 0, '" _
                 & Val(component.Request("EmailReply", True)) & "', '" _
                 & component.intPortalID & "')")
            End If
        End If

        ' Runs after every branch with strGetTopicID, which is the new id for replies and new
        ' topics and the request TopicID for edits. It runs before the notification code below can
        ' change strGetTopicID.
        component.Upload_Save_Record(GetModuleID, strGetTopicID, "AttachmentDir")

        'Notify Moderator
        dstCalendar = New DataSet
        dstMember = New DataSet
        ' Moderator mail is sent only when CatID is given and the category has a non-empty
        ' Moderator; the moderator is matched by Username in Members.
        If component.Request("CatID", True) <> "" Then

            dstCalendar = control.ExecuteSQL(1, "SELECT CategoryName,Moderator FROM Categories WHERE CatID='" _
             & component.FixWord(component.Request("CatID", True)) & "' AND Moderator <> ''")

            If dstCalendar.Tables(0).Rows.Count > 0 Then

                strFromName = component.openNull(dstCalendar.Tables(0).Rows(0).Item("CategoryName"))

                dstMember = control.ExecuteSQL(1, "SELECT Username,EmailAddress FROM Members WHERE " _
                 & "Username='" & component.openNull(dstCalendar.Tables(0).Rows(0).Item("Moderator"), True) & "'")

                If dstMember.Tables(0).Rows.Count > 0 Then
                    ' The same subject wording is used for new topics, replies and edits.
                    strEmailSubject = component.Session_User_Name() & " " & component.LangText("has posted a new topic on") _
                     & " " & component.GetSiteName

                    ' Link text and href show the same thread URL; only the href's parameters are
                    ' URL-encoded.
                    strEmailBody = "<b>" & component.LangText("Forum") & "</b> " & strFromName _
                     & "<br/><b>" & component.LangText("Subject") & "</b> " & component.Request("Subject", True) _
                     & "<br/><br/><b>" & component.LangText("Topic Link") & "</b> " & component.insHref(component.GetSiteDomain() _
                     & "forums.aspx?DoAction=Display&TopicID=" & clsEncoding.UrlEncode(strGetTopicID) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) _
                     , component.GetSiteDomain() & "forums.aspx?DoAction=Display&TopicID=" & strGetTopicID _
                     & "&CatID=" & component.Request("CatID", True) & "&ListUnder=" & component.Request("ListUnder", True))

                    strEmailBody &= ""

                    component.Send_Email(component.openNull(dstMember.Tables(0).Rows(0).Item("EmailAddress")), strAdminEmail, strAdminEmail, strEmailSubject, strEmailBody)

                End If

                dstMember.Dispose()
                dstMember = Nothing

            End If

            dstCalendar.Dispose()
            dstCalendar = Nothing

        End If

        'Notify Previous Replies
        If component.Request("TopicID", True) <> "" Then
            ' Reply notices run only when the posted subject begins with "RE:", as the reply forms
            ' set it. Editing a reply also qualifies, because its hidden subject keeps the prefix.
            If Left(component.Request("Subject", True), 3) = "RE:" Then

                ' strFromName becomes the category name, followed by " : " and the ListUnder
                ' category's name when ListUnder matches a category.
                dstCalendar = control.ExecuteSQL(1, "SELECT CategoryName FROM Categories WHERE CatID='" _
                 & component.FixWord(component.Request("CatID", True)) & "'")
                If dstCalendar.Tables(0).Rows.Count > 0 Then
                    strFromName = component.openNull(dstCalendar.Tables(0).Rows(0).Item("CategoryName"))
                End If
                dstCalendar.Dispose()

                dstCalendar = control.ExecuteSQL(1, "SELECT CategoryName FROM Categories WHERE CatID='" & component.FixWord(component.Request("ListUnder", True)) & "'")
                If dstCalendar.Tables(0).Rows.Count > 0 Then
                    strFromName &= " : " & component.openNull(dstCalendar.Tables(0).Rows(0).Item("CategoryName"))
                End If
                dstCalendar.Dispose()

                ' Looks up the message named by the request's TopicID: for a reply that is the
                ' parent, and for an edit it is the edited message itself.
                dstCalendar = control.ExecuteSQL(1, "SELECT ReplyID,UserID,EmailReply FROM ForumsMessages WHERE TopicID='" _
                 & component.FixWord(component.Request("TopicID", True)) & "'")
                If dstCalendar.Tables(0).Rows.Count > 0 Then

                    ' If that message is itself a reply, its ReplyID leads to the thread;
                    ' otherwise the request's TopicID is the thread. strGetTopicID now holds the
                    ' thread id, so the redirect below opens the whole thread.
                    If Val(component.openNull(dstCalendar.Tables(0).Rows(0).Item("ReplyID"))) > 0 Then
                        strGetTopicID = component.openNull(dstCalendar.Tables(0).Rows(0).Item("ReplyID"))
                    Else
                        strGetTopicID = component.Request("TopicID", True)
                    End If

                    ' The author is mailed only when their message has EmailReply set and an admin
                    ' address exists; strLastPoster then holds the author's user name.
                    If component.openBoolean(dstCalendar.Tables(0).Rows(0).Item("EmailReply")) = True And strAdminEmail <> "" Then
                        dstMember = control.ExecuteSQL(1, "SELECT Username,EmailAddress FROM Members WHERE UserID='" _
                         & component.openNull(dstCalendar.Tables(0).Rows(0).Item("UserID"), True) & "'")

                        If dstMember.Tables(0).Rows.Count > 0 Then
                            strLastPoster = component.openNull(dstMember.Tables(0).Rows(0).Item("Username"))
                            strEmailSubject = component.Session_User_Name() & " " & component.LangText("has replied to your post at") _
                             & " " & component.GetSiteName
                            strEmailBody = "<b>" & component.LangText("Forum") & "</b> " & strFromName _
                             & "<br/><b>" & component.LangText("Subject") & "</b> " _
                             & component.Request("Subject", True) & "<br/><br/><b>" & component.LangText("Topic Link") _
                             & "</b> " & component.insHref(component.GetSiteDomain() & "forums.aspx?DoAction=Display&TopicID=" _
                             & clsEncoding.UrlEncode(component.Request("TopicID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) _
                             , component.GetSiteDomain() & "forums.aspx?DoAction=Display&TopicID=" & clsEncoding.UrlEncode(component.Request("TopicID", True)) _
                             & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)))

                            strEmailBody &= ""

                            component.Send_Email(component.openNull(dstMember.Tables(0).Rows(0).Item("EmailAddress")), strAdminEmail, strAdminEmail, strEmailSubject, strEmailBody)

                        End If
                        dstMember.Dispose()
                        dstMember = Nothing

                    End If

                End If
                dstCalendar.Dispose()
                dstCalendar = Nothing

                'Notify people who has post on same thread
                strQuery = "SELECT M.UserID,M.Username,F.EmailReply FROM ForumsMessages AS F,Members AS M WHERE " _
                 & "F.UserID=M.UserID AND F.ReplyID='" & component.FixWord(component.Request("TopicID", True)) & "' ORDER BY M.Username"

                ' Everyone who replied under the request's TopicID, sorted by user name so each
                ' user's rows sit next to each other.
                dstCalendar = control.ExecuteSQL(1, strQuery)
                For Each datRow As DataRow In dstCalendar.Tables(0).Rows
                    ' Each row is compared with the previous row's user name, seeded with the
                    ' author's name when the author was mailed, so a user with several replies in
                    ' a row gets one mail.
                    If strLastPoster <> component.openNull(datRow("Username")) Then
                        If component.openBoolean(datRow("EmailReply")) = True And strAdminEmail <> "" Then
                            dstMember = control.ExecuteSQL(1, "SELECT Username,EmailAddress FROM Members WHERE UserID='" _
                             & component.openNull(datRow("UserID"), True) & "'")

                            If dstMember.Tables(0).Rows.Count > 0 Then
                                If component.openNull(datRow("Username")) <> strLastPoster Then
                                    ' The user name sits between "~~" markers inside the text
                                    ' given to LangText, the same form drawTitleBar gets in
                                    ' PUB_Forums_Newest.
                                    strEmailSubject = component.LangText("~~" & component.Session_User_Name() & "~~ has replied to your post at") & " " & component.GetSiteName
                                    strEmailBody = "<b>" & component.LangText("Forum") & "</b> " & strFromName _
                                     & "<br/><b>" & component.LangText("Subject") & "</b> " _
                                     & component.Request("Subject", True) & "<br/><br/><b>" & component.LangText("Topic Link") _
                                     & "</b> " & component.insHref(component.GetSiteDomain() & "forums.aspx?DoAction=Display&TopicID=" _
                                     & clsEncoding.UrlEncode(component.Request("TopicID", True)) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) _
                                     , component.GetSiteDomain() & "forums.aspx?DoAction=Display&TopicID=" & clsEncoding.UrlEncode(component.Request("TopicID", True)) _
                                     & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)))

                                    strEmailBody &= ""

                                    component.Send_Email(component.openNull(dstMember.Tables(0).Rows(0).Item("EmailAddress")), strAdminEmail, strAdminEmail, strEmailSubject, strEmailBody)

                                End If

                            End If
                            dstMember.Dispose()
                            dstMember = Nothing

                        End If
                    End If
                    ' Updated after every row, whether or not mail was sent, so the next row's
                    ' comparison always uses its direct predecessor.
                    strLastPoster = component.openNull(datRow("Username"))
                Next
                dstCalendar.Dispose()
                dstCalendar = Nothing

            End If
        End If

        ' Redirect target: the thread id for replies and for edits of "RE:" messages, the new id
        ' for a new topic, and the edited message's id otherwise.
        component.Redirect("forums.aspx?DoAction=Display&TopicID=" & clsEncoding.UrlEncode(strGetTopicID) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder", True)) & "&Posted=Y")

    End Sub
#End Region

#Region "Public Procedures"
    ''' <summary>
    ''' Newest-topics table, drawn only when ForumsEnable is "Enable". Data_Table_Reader builds the
    ''' forums query limited by intTop, and each row shows subject, author, reply count and hits,
    ''' with a Read More link added when fromHome is True.
    ''' </summary>
    Public Function PUB_Forums_Newest(ByRef intTop As Long, ByVal fromHome As Boolean) As String

        Dim returnValue As StringBlock = New StringBlock
        Dim rowColor As Integer
        Dim lngReplies As Long
        Dim dstForum, dstForumReplies As DataSet

        rowColor = 0
        lngReplies = 0
        If component.Setup(GetModuleID, "ForumsEnable") = "Enable" Then
            dstForum = New DataSet
            dstForum = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Forums, intTop))

            If dstForum.Tables(0).Rows.Count > 0 Then

                dstForumReplies = New DataSet

                returnValue.Send(component.startTable(GetModuleID))
                ' The count sits between "~~" markers in the title text, and the title bar carries
                ' an RSS link to rss.aspx.
                returnValue.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Forums", "4", "rss.aspx?DoAction=Forums"))

                'Open Row
                returnValue.Send(component.startRow(0, "", ""))
                returnValue.Send(component.drawColumn(1, 0, "Subject", True))
                returnValue.Send(component.drawColumn(2, 0, "Author", True))
                returnValue.Send(component.drawColumn(3, 0, "Replies", True))
                returnValue.Send(component.drawColumn(4, 0, "Hits", True))
                'Close Row
                returnValue.Send(component.endRow)

                For Each datRow As DataRow In dstForum.Tables(0).Rows

                    rowColor += 1

                    ' One count query per topic: its replies are the messages whose ReplyID equals
                    ' its TopicID.
                    dstForumReplies = control.ExecuteSQL(1, "SELECT Count(TopicID) AS Counter FROM ForumsMessages " _
                     & "WHERE ReplyID='" & component.openNull(datRow("TopicID"), True) & "'")

                    If dstForumReplies.Tables(0).Rows.Count > 0 Then
                        lngReplies = component.openNull(dstForumReplies.Tables(0).Rows(0).Item("Counter"))
                    End If
                    dstForumReplies.Dispose()

                    'Text Format
                    'Open Row
                    returnValue.Send(component.startRow())
                    ' Links use the CatID and ListUnder columns of the reader query's row.
                    returnValue.Send(component.drawColumn(1, rowColor, component.insHref("forums.aspx?DoAction=Display&TopicID=" & component.openNull(datRow("TopicID")) _
                     & "&CatID=" & component.openNull(datRow("CatID")) & "&ListUnder=" & component.openNull(datRow("ListUnder")), component.openNull(datRow("Subject"))), False))

                    returnValue.Send(component.drawColumn(2, rowColor, component.insHref("userinfo.aspx?UserID=" _
                     & component.openNull(datRow("UserID")), component.openNull(datRow("UserName"))), False))

                    returnValue.Send(component.drawColumn(3, rowColor, lngReplies, False))
                    returnValue.Send(component.drawColumn(4, rowColor, component.openNull(datRow("Hits")), False))

                    'Column Close Row
                    returnValue.Send(component.endRow)
                Next

                returnValue.Send(component.endTable)

                If fromHome = True Then
                    returnValue.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" _
                     & component.insHref("forums.aspx", "Read More", , True) & "</div>")
                End If

            End If
        End If
        PUB_Forums_Newest = returnValue.HTMLsource
        returnValue = Nothing

    End Function

    ''' <summary>
    ''' Compact variant of PUB_Forums_Newest: same enable setting and query, but only one link per
    ''' topic separated by &lt;br/&gt;, with no counts.
    ''' </summary>
    Public Function PUB_Forums_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean) As String

        Dim returnValue As StringBlock = New StringBlock
        Dim dstForum As DataSet

        If component.Setup(GetModuleID, "ForumsEnable") = "Enable" Then
            dstForum = New DataSet
            dstForum = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Forums, intTop))

            If dstForum.Tables(0).Rows.Count > 0 Then

                For Each datRow As DataRow In dstForum.Tables(0).Rows

                    returnValue.Send(component.insHref("forums.aspx?DoAction=Display&TopicID=" _
                     & component.openNull(datRow("TopicID")) & "&CatID=" & component.openNull(datRow("CatID")) _
                     & "&ListUnder=" & component.openNull(datRow("ListUnder")), component.openNull(datRow("Subject")), , , "NewestSimple") & "<br/>")

                Next

                If fromHome = True Then
                    returnValue.Send(component.insHref("forums.aspx", "Read More", , True, "topmore"))
                End If

            End If
        End If

        PUB_Forums_Newest_Simple = returnValue.HTMLsource

        returnValue = Nothing

    End Function

    ''' <summary>
    ''' Searches the current portal's messages by keyword in subject or message, or by author
    ''' UserID, and renders paged results with a text preview, link and visit count.
    ''' </summary>
    Public Function PUB_Forums_Search(strPageName As String) As String

        Dim returnValue As StringBlock = New StringBlock
        Dim strProfileCat As Integer
        Dim strSearchUrl As String = ""
        Dim rowColor As Integer = 0
        Dim rowIteration, intPage, intPerPage, rowStart, intEnd, numberOfPages, rowCount As Integer
        Dim dstSearch, dstForum As DataSet
        Dim strQuery As String = ""

        ' Nothing is rendered unless Keywords or UserID is given; when both are present, Keywords
        ' wins.
        If component.Request("Keywords", True) <> "" Or component.Request("UserID", True) <> "" Then

            If component.Request("Keywords", True) <> "" Then
                ' OR binds looser than AND, so the join and portal conditions are repeated on each
                ' side: a message matches when its subject or its message contains the keywords
                ' within the current portal. Replies are included.
                strQuery = "SELECT FM.*,M.Username FROM ForumsMessages AS FM,Members AS M WHERE FM.UserID=M.UserID AND " _
                 & "FM.Subject LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' AND FM.PortalID='" & component.intPortalID _
                 & "' OR FM.UserID=M.UserID AND FM.Message LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' AND FM.PortalID='" _
                 & component.intPortalID & "' ORDER BY FM.DatePosted DESC"
            Else
                ' Author search lists every message by that UserID in the current portal, newest
                ' first.
                strQuery = "SELECT FM.*,M.Username FROM ForumsMessages AS FM,Members AS M WHERE FM.UserID=M.UserID AND " _
                 & "FM.UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND FM.PortalID='" _
                 & component.intPortalID & "' ORDER BY FM.DatePosted DESC"
            End If

            dstSearch = New DataSet
            dstSearch = control.ExecuteSQL(1, strQuery)

            intPage = Val(component.Request("Page", True))
            ' Same paging values as the other lists: RecPerAPage minus one, with page 2 starting
            ' at row 10 when the setting is 10.
            intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            rowCount = dstSearch.Tables(0).Rows.Count
            If intPerPage <> 0 Then numberOfPages = CInt(rowCount / intPerPage)

            If rowCount Mod 20 <> 0 Then
                numberOfPages = numberOfPages
            End If

            If intPage <= 1 Then
                rowStart = 0
                intPage = 1
            Else
                rowStart = (intPage * intPerPage) - intPerPage + (intPage - 1)
            End If

            intEnd = rowStart + intPerPage

            ' Uses <= so an exact fit also clamps: 10 rows with intPerPage 9 keep intEnd at 9,
            ' while 9 rows drop it to 8 and the header reads "1 - 9 of about 9".
            If rowCount <= intEnd Then
                intEnd = rowCount - 1
            End If

            If dstSearch.Tables(0).Rows.Count > 0 Then

                dstForum = New DataSet

                ' Row indexes are shown 1-based: page 2 with intPerPage 9 reads "11 - 20".
                returnValue.Send("<div style=""width:100%"" class=""TableTitle"">" _
                 & component.LangText("Search Results") & " " & rowStart + 1 & " - " & intEnd + 1 & " " _
                 & component.LangText("of about") & " " & rowCount & "</div><br/>")


                For GetCounter As Integer = rowStart To intEnd

                    If dstSearch.Tables(0).Rows.Count = GetCounter Then
                        Exit For
                    Else

                        ' Each hit needs its category's ListUnder. Hits whose category row is
                        ' missing are left out of the output, while the header count still
                        ' includes them.
                        dstForum = control.ExecuteSQL(1, "SELECT ListUnder FROM Categories WHERE CatID='" & component.openNull(dstSearch.Tables(0).Rows(GetCounter).Item("CatID"), True) & "'")
                        If dstForum.Tables(0).Rows.Count > 0 Then
                            ' A hit whose subject starts with "RE:" links to its thread through
                            ' ReplyID; other hits link to their own TopicID.
                            If Left(component.openNull(dstSearch.Tables(0).Rows(GetCounter).Item("Subject")), 3) = "RE:" Then
                                strSearchUrl = "forums.aspx?DoAction=Display&TopicID=" & component.openNull(dstSearch.Tables(0).Rows(GetCounter).Item("ReplyID")) _
                                 & "&CatID=" & component.openNull(dstSearch.Tables(0).Rows(GetCounter).Item("CatID")) & "&ListUnder=" & component.openNull(dstForum.Tables(0).Rows(0).Item("ListUnder"))
                            Else
                                strSearchUrl = "forums.aspx?DoAction=Display&TopicID=" & component.openNull(dstSearch.Tables(0).Rows(GetCounter).Item("TopicID")) _
                                 & "&CatID=" & component.openNull(dstSearch.Tables(0).Rows(GetCounter).Item("CatID")) & "&ListUnder=" & component.openNull(dstForum.Tables(0).Rows(0).Item("ListUnder"))
                            End If

                            returnValue.Send("<b>" & component.insHref(strSearchUrl, component.openNull(dstSearch.Tables(0).Rows(GetCounter).Item("Subject")), , , "SearchTitle") & "</b><br/>")

                            If component.openNull(dstSearch.Tables(0).Rows(GetCounter).Item("Message")) <> "" Then
                                ' Preview is the first 500 characters of the message with HTML
                                ' removed, followed by " ..." when the stripped text is longer.
                                returnValue.Send(Left(component.RemoveHTML(component.openNull(dstSearch.Tables(0).Rows(GetCounter).Item("Message"))), 500))
                                If Len(component.RemoveHTML(component.openNull(dstSearch.Tables(0).Rows(GetCounter).Item("Message")))) > 500 Then
                                    returnValue.Send(" ...")
                                End If
                                returnValue.Send("<br/>")
                            Else
                                returnValue.Send(component.LangText("(No Description Available)") & "<br/>")
                            End If

                            ' The displayed URL is the site domain plus the same link, passed
                            ' through FormatHref.
                            returnValue.Send(component.insHref(strSearchUrl, component.FormatHref(component.GetSiteDomain() & strSearchUrl), , , "SearchURL") & "<br/>")
                            returnValue.Send("<span class=""SearchVisits"">" & component.LangText("Visits:") & " " & Val(component.openNull(dstSearch.Tables(0).Rows(GetCounter).Item("Hits"))) & "</span>")
                            returnValue.Send("<br/><br/>")
                        End If
                        dstForum.Dispose()

                        rowIteration += 1

                    End If

                Next

                ' Paging links repeat both Keywords and UserID so the next page runs the same
                ' search.
                returnValue.Send(component.PageList(rowCount, intPerPage, intPage, strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords", True)) & "&UserID=" & clsEncoding.UrlEncode(component.Request("UserID", True)) & "&"))

            Else
                returnValue.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.") & "</p>")
            End If

            dstSearch.Dispose()
            dstSearch = Nothing

        End If

        PUB_Forums_Search = returnValue.HTMLsource

        returnValue = Nothing

    End Function

#End Region

End Class
