Imports System.IO
Imports System.Web

''' <summary>
''' Renders, saves, lists and deletes comments and ratings attached to an item, where each item is
''' keyed by a module ID plus a unique ID string. USR_Comments_Main reads DoAction from the request
''' and routes to the other methods. It stores the resolved module ID in the GetModuleID field,
''' which PUB_Comments_Post and PUB_Comments_Manage read later, so Main must run first on the same
''' instance. A verification code kept in Session("vcode") ties the image shown by the Verification
''' action to the rndNumber checks made when guests save through View or AJAX. Markup is built in a
''' StringBlock and returned as HTML, and data comes from the Comments and Members tables through
''' clsDBOpen.
''' </summary>
Public Class clsComments

    Dim control As New clsDBOpen
    Dim component As New clsFunctions
    Private clsVerification As New clsVerification
    ''' <summary>
    ''' Field initializers run in declaration order, so the clsVerification instance above already
    ''' exists here. Each new clsComments generates its own code, but Main stores it in the session
    ''' only when the session has none, so one code stays in force for the whole session.
    ''' </summary>
    Dim code As String = clsVerification.generateVCode(6)
    ''' <summary>
    ''' Zero until USR_Comments_Main resolves the item type from the request; PUB_Comments_Post and
    ''' PUB_Comments_Manage read it afterwards.
    ''' </summary>
    Dim GetModuleID As Long = 0

    'Main function.
    'Function Name: USR_Comments_Main
    'Description: Main function
    'Parameters: sPageName [String]
    Function USR_Comments_Main(ByVal sPageName As String) As String

        Dim sb As New StringBlock
        Dim sUniqueID As String = ""

        ' CStr of a missing session entry gives an empty string, so both "never set" and "set to
        ' empty" lead to a new code being stored.
        If CStr(HttpContext.Current.Session("vcode")) = "" Then
            HttpContext.Current.Session("vcode") = code
        End If

        ' Verification and AJAX requests return here, before the login check and before the module
        ' ID is resolved, so guests can fetch the image and load or post reviews.
        If component.Request("DoAction") = "Verification" Then

            sb.Send(clsVerification.GenerateVCodeImage(CStr(HttpContext.Current.Session("vcode"))))
            Return sb.HTMLsource

        ElseIf component.Request("DoAction") = "AJAX" Then

            sb.Send(PUB_Comments_AJAX())
            Return sb.HTMLsource

        End If

        ' Every action except Comments, ViewComments and the two handled above requires a
        ' logged-in user, including SaveComment and DeleteSComment.
        If component.Request("DoAction") <> "Comments" And component.Request("DoAction") <> "ViewComments" Then
            component.RequireLogin("2")
        End If

        ' The first non-empty ID key wins, in the order Business, Article, Blog, File, Profile.
        ' For example a request carrying both BusinessID and ArticleID resolves to module 20 with
        ' the BusinessID value.
        If component.Request("BusinessID") <> "" Then
            GetModuleID = 20
            sUniqueID = component.Request("BusinessID")
        ElseIf component.Request("ArticleID") <> "" Then
            GetModuleID = 35
            sUniqueID = component.Request("ArticleID")
        ElseIf component.Request("BlogID") <> "" Then
            GetModuleID = 61
            sUniqueID = component.Request("BlogID")
        ElseIf component.Request("FileID") <> "" Then
            GetModuleID = 10
            sUniqueID = component.Request("FileID")
        ElseIf component.Request("ProfileID") <> "" Then
            GetModuleID = 63
            sUniqueID = component.Request("ProfileID")
        Else
            ' Fallback for generic items; Val turns a missing or non-numeric ModuleID into 0.
            GetModuleID = Val(component.Request("ModuleID"))
            sUniqueID = component.Request("UniqueID")
        End If

        Select Case component.Request("DoAction")
            Case "DeleteSComment"
                ' Deletes by CommentID and then redirects to the URL parameter, so no markup from
                ' this call is returned.
                PUB_Comments_Delete_Single()
            Case "ViewComments"
                sb.Send(PUB_Comments_Show_Posts(GetModuleID, sUniqueID, component.Request("UserID")))
                Return sb.HTMLsource
        End Select

        If component.Request("DoAction") = "Comments" Then
            ' Uses the raw UniqueID and ModuleID request values rather than the ones resolved
            ' above, so this action needs those two keys in the query.
            sb.Send(PUB_Comments_View(component.Request("UniqueID"), Val(component.Request("ModuleID")), True, ""))
            sb.Send("<p align=""center"">" & component.insHref("javascript:history.back(1)", "Go Back") & "</p>")
            Return sb.HTMLsource
        End If

        If component.Request("DoAction") = "SaveComment" Then

            ' Saves first and then sends the user back to the page that owns the item. The IDs in
            ' each redirect are URL-encoded from the original request. A module ID with no case
            ' here has no redirect, and execution continues on to render the post form.
            PUB_Comments_Save(sUniqueID, GetModuleID)

            Select Case GetModuleID
                Case 63
                    component.Redirect("profiles.aspx?DoAction=ViewProfile&UserID=" & clsEncoding.UrlEncode(component.Request("UserID")))
                Case 61
                    component.Redirect("blogs.aspx?DoAction=BlogRead&UserID=" & clsEncoding.UrlEncode(component.Request("UserID")) & "&BlogID=" & clsEncoding.UrlEncode(component.Request("BlogID")))
                Case 10
                    ' FileAction comes from the hidden field PUB_Comments_Post writes, so the
                    ' library page reopens with the DoAction it was showing before.
                    component.Redirect("library.aspx?DoAction=" & clsEncoding.UrlEncode(component.Request("FileAction")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder")) & "&FileID=" & clsEncoding.UrlEncode(component.Request("FileID")))
                Case 20
                    component.Redirect("businesses.aspx?DoAction=Display&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder")) & "&BusinessID=" & clsEncoding.UrlEncode(component.Request("BusinessID")))
                Case 35
                    component.Redirect("articles.aspx?DoAction=Display&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&ListUnder=" & clsEncoding.UrlEncode(component.Request("ListUnder")) & "&ArticleID=" & clsEncoding.UrlEncode(component.Request("ArticleID")))
                Case 7
                    component.Redirect("userpages.aspx")
            End Select

        End If

        ' Each return URL ends in "&" so PUB_Comments_Post can append "DoAction=SaveComment". Blog
        ' and Profile items fall to the generic branch. For example BlogID=5 gives
        ' "page?UniqueID=5&ModuleID=61&".
        If component.Request("BusinessID") <> "" Then
            sb.Send(PUB_Comments_Post(sPageName & "?CatID=" & component.Request("CatID") & "&ListUnder=" & component.Request("ListUnder") & "&BusinessID=" & component.Request("BusinessID") & "&"))
        ElseIf component.Request("ArticleID") <> "" Then
            sb.Send(PUB_Comments_Post(sPageName & "?CatID=" & component.Request("CatID") & "&ListUnder=" & component.Request("ListUnder") & "&ArticleID=" & component.Request("ArticleID") & "&"))
        ElseIf component.Request("FileID") <> "" Then
            sb.Send(PUB_Comments_Post(sPageName & "?CatID=" & component.Request("CatID") & "&ListUnder=" & component.Request("ListUnder") & "&FileID=" & component.Request("FileID") & "&"))
        Else
            sb.Send(PUB_Comments_Post(sPageName & "?UniqueID=" & sUniqueID & "&ModuleID=" & GetModuleID & "&"))
        End If

        Return sb.HTMLsource

    End Function

    'Function Name: PUB_Comments_Save
    'Description: Saves a Comment
    'Parameters: intUniqueID [String] / intModuleID [Long]
    Sub PUB_Comments_Save(ByVal intUniqueID As String, ByVal intModuleID As Long)

        ' Field names and values are paired by position. The six names before "|$$|" match the six
        ' "|%|"-separated values after it, so adding a column means adding it at the same index in
        ' both lists. The date goes in the separate "DatePosted|$$|" argument.
        component.UpdateRecord("Message", "Comments", "", "", "UniqueID|%|UserID|%|ModuleID|%|Stars|%|FullName|%|IPAddress|$$|" & _
         intUniqueID & "|%|" & component.Session_User_ID() & "|%|" & intModuleID & _
        "|%|" & component.Request("Rating") & "|%|" & component.Request("FullName") & "|%|" & component.GetUserIP(), _
        "DatePosted|$$|" & component.Format_Date(Date.Now(), 2))

        ' Writes an activity entry that holds the fixed text plus the posted message, split by CR
        ' LF, under the same module ID.
        component.Activity_Write("ADDCOMMENT", component.LangText("User has posted a new comment.") & Chr(13) & Chr(10) & _
            component.Request("Message") & Chr(13) & Chr(10), intModuleID)

    End Sub


    'Function Name: PUB_Comments_Show_Posts
    'Description: View/Manage all comments registered under a User
    'Parameters: intModuleID [Long] / intUniqueID [String] / sUserID [String]
    Function PUB_Comments_Show_Posts(ByVal intModuleID As Long, ByVal intUniqueID As String, ByVal sUserID As String) As String

        Dim sb As New StringBlock
        Dim i As Integer = 0
        Dim x As Integer = 0
        Dim LastRec As Integer = 0
        Dim TotalItems As Integer = 0
        Dim Page As Integer = 0
        Dim Ending As Integer = 0
        Dim TotalPages As Integer = 0
        Dim rsCount As Integer = 0

        Dim rsData As New DataSet

        ' The join with Members keeps only comments whose UserID matches a member, so guest
        ' reviews saved with an empty UserID are not listed here.
        rsData = control.ExecuteSQL(1, "SELECT C.ID,C.Message,C.Stars,C.DatePosted,C.UserID,M.Username FROM Comments AS C,Members AS M WHERE C.UserID=M.UserID AND C.ModuleID='" & intModuleID & "' AND C.UniqueID='" & component.FixWord(intUniqueID) & "'")

        'start page data and number of pages data
        Page = Val(component.Request("Page"))
        ' Page-size base. With the start formula below, each page shows LastRec + 1 rows.
        LastRec = 9
        TotalItems = rsData.Tables(0).Rows.Count
        TotalPages = TotalItems / LastRec
        If TotalItems Mod 20 <> 0 Then
            TotalPages = TotalPages
        End If

        If Page <= 1 Then
            x = 0
            Page = 1
        Else
            ' Page 2 gives 2*9 - 9 + 2 - 1 = 10, so page 1 covers rows 0 to 9 and page 2 starts at
            ' row 10. Page values of 0, 1 or any negative number all count as page 1.
            x = Page * LastRec - LastRec + Page - 1
        End If

        Ending = x + LastRec

        If TotalItems < Ending Then
            ' Clamps the last index when the list is short. For example with 15 rows on page 2,
            ' Ending goes from 19 to 14 and rows 10 to 14 are shown.
            Ending = TotalItems - 1
        End If

        If rsData.Tables(0).Rows.Count > 0 Then

            sb.Send("<span>" & component.LangText("View Comments") & "</span>")
            sb.Send("<hr width=""98%"">")

            For i = x To Ending

                ' Handles the case the clamp misses. When TotalItems equals Ending, for example 19
                ' rows on page 2, the loop would reach index 19, so it stops once the index equals
                ' the row count.
                If rsData.Tables(0).Rows.Count = i Then Exit For

                sb.Send(component.insHref("userinfo.aspx?UserID=" & component.openNull(rsData.Tables(0).Rows(i).Item("UserID")), component.openNull(rsData.Tables(0).Rows(i).Item("Username")), , False) & " (" & component.Time_Long_Difference(component.openNull(rsData.Tables(0).Rows(i).Item("DatePosted"))) & ")")

                If sUserID = component.Session_User_ID() Then
                    ' The delete link sends the URL request value back through, so
                    ' PUB_Comments_Delete_Single can redirect to the page the list is embedded in.
                    ' The onclick returns false when the user cancels the confirm box, which stops
                    ' the navigation.
                    sb.Send(" " & component.insHref("comment_ajax.aspx?DoAction=DeleteSComment&CommentID=" & component.openNull(rsData.Tables(0).Rows(i).Item("ID")) & "&UserID=" & component.openNull(rsData.Tables(0).Rows(i).Item("UserID")) & "&URL=" & clsEncoding.UrlEncode(component.Request("URL")), "Delete", , , , "if(confirm(unescape('" & clsEncoding.EscQuotes(component.LangText("Are you sure you want to delete this comment?")) & "'))) return true; else return false;"))
                End If

                sb.Send("<br/>")
                sb.Send(component.openNull(rsData.Tables(0).Rows(i).Item("Message")) & "<br/><br/>")
                sb.Send(component.LangText("Rated:") & " " & component.GetRateStars(component.openNull(rsData.Tables(0).Rows(i).Item("Stars")), ""))
                sb.Send("<hr width=""98%"">")
            Next

            ' Page links reload this list through the parent frame's idCommentShow element and
            ' keep the same module and item.
            sb.Send(component.PageList(TotalItems, LastRec, Page, "comment.aspx?DoAction=ViewComments&ModuleID=" & intModuleID & "&UniqueID=" & clsEncoding.UrlEncode(intUniqueID) & "&", "parent.idCommentShow"))

        End If

        rsData.Dispose()

        Return sb.HTMLsource

    End Function

    'Function Name: PUB_Comments_View
    'Description: View/Manage Comments
    'Parameters: intUniqueID [String] / intModuleID [Long] / ShowAll [Boolean] / sUserID [String]
    Function PUB_Comments_View(ByVal intUniqueID As String, ByVal intModuleID As Long, Optional ByVal ShowAll As Boolean = False, Optional ByVal sUserID As String = "") As String

        Dim sb As New StringBlock
        Dim rsCount As Integer = 0
        Dim rsData As New DataSet
        ' Rebuilds the current page's relative address plus query string so the comment list can
        ' send the user back here after a delete.
        Dim file As String = Path.GetFileName(HttpContext.Current.Request.ServerVariables("SCRIPT_NAME"))
        Dim query As String = HttpContext.Current.Request.ServerVariables("QUERY_STRING")
        Dim sURL As String = file & "?" & query

        sb.Send("<div id=""idCommentShow"" style=""overflow:hidden""></div>")
        ' The page gets only an empty container. The list itself is loaded later by ajaxLoadPage
        ' from the ViewComments action, which calls PUB_Comments_Show_Posts.
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('comment_ajax.aspx?DoAction=ViewComments&ModuleID=" & intModuleID & "&UniqueID=" & clsEncoding.UrlEncode(intUniqueID) & "&UserID=" & clsEncoding.UrlEncode(sUserID) & "&URL=" & clsEncoding.UrlEncode(sURL) & "','idCommentShow')</script>")

        ' VB gives And a higher precedence than Or, so the save runs when Save is "Yes" and either
        ' a user is logged in or rndNumber is non-empty and equal to the session code. These
        ' operators do not short-circuit, so every part is evaluated.
        If component.Request("Save") = "Yes" And (component.Session_User_ID() <> "" Or component.Request("rndNumber") <> "" And component.Request("rndNumber") = CStr(HttpContext.Current.Session("vcode"))) Then

            PUB_Comments_Save(component.Request("UniqueID"), Val(component.Request("ModuleID")))

        End If

        Return sb.HTMLsource

    End Function

    'Function Name: PUB_Comments_Total
    'Description: Gets all Comments within an item
    'Parameters: intModuleID [Long] / intUniqueID [String]
    Function PUB_Comments_Total(ByVal intModuleID As Long, ByVal intUniqueID As String) As Long

        Dim rsData As New DataSet
        Dim rsCount As Long = 0

        ' Counts every comment for the item, guest comments included, because there is no join
        ' here.
        rsData = control.ExecuteSQL(1, "SELECT UniqueID FROM Comments WHERE ModuleID='" & intModuleID & "' AND UniqueID='" & component.FixWord(intUniqueID) & "'")
        rsCount = rsData.Tables(0).Rows.Count

        Return rsCount

    End Function

    'Function Name: PUB_Comments_Check
    'Description: Checks a user or IP in order to avoid spamming
    'Parameters: intModuleID [Long] / intUniqueID [String]
    Function PUB_Comments_Check(ByVal intModuleID As Long, ByVal intUniqueID As String) As Boolean

        Dim rsData As New DataSet

        ' Matches rows posted by the current user or from the current IP on this item. The "<> ''"
        ' tests stop an empty user ID or IP from matching every guest row.
        rsData = control.ExecuteSQL(1, "SELECT UserID FROM Comments WHERE ((UserID='" & component.Session_User_ID() & "' AND UserID <> '') OR (IPAddress='" & component.FixWord(component.GetUserIP()) & "' AND IPAddress <> '')) AND ModuleID='" & intModuleID & "' AND UniqueID='" & component.FixWord(intUniqueID) & "'")

        ' True means more than 20 earlier posts, for example 21, and PUB_Comments_Feedback then
        ' hides the review form. Twenty or fewer still allows posting.
        If rsData.Tables(0).Rows.Count > 20 Then
            Return True
        Else
            Return False
        End If

    End Function

    'Function Name: PUB_Comments_Post
    'Description: Allows a user to post a Comment
    'Parameters: strPageName [String]
    Function PUB_Comments_Post(ByVal strPageName As String) As String

        Dim sb As New StringBlock

        If component.Session_User_ID() <> "" Then

            ' Uses the GetModuleID field, so the points check applies to the module resolved by
            ' USR_Comments_Main, or to 0 if Main has not run.
            component.Points_Check_Redirect(GetModuleID, "PostLeaveComment")
            ' The START and END calls surround the client-side VerifyComment script, which the
            ' Save button below calls before it submits.
            sb.Send(component.Verify_Form("frmComments", "Message", "Comments", "String", "START", "", "", "VerifyComment", False, "1", False, True))
            sb.Send(component.Verify_Form("frmComments", "", "", "", "END", "", "", "VerifyComment", False, "1", False, True))
            sb.Send(component.startForm(strPageName & "DoAction=SaveComment", "frmComments", "post", False))
            ' Carries the current DoAction through the post so the SaveComment redirect for module
            ' 10 can send the user back to the same library view.
            sb.Send(component.insHidden("FileAction", component.Request("DoAction")))
            sb.Send("<br/><table align=""center"" class=""Table"">")
            sb.Send("<tr class=""TableHeader"">")
            sb.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Leave a Comment") & "</b></td>")
            sb.Send("</tr><tr class=""TableBody1"">")
            sb.Send("<td>" & component.LangText("Your Rating") & "</td>")
            sb.Send("<td align=""right"">")
            sb.Send(component.Rating_Dropdown())
            sb.Send("</td>")
            sb.Send("</tr><tr class=""TableBody1"">")
            sb.Send("<td colspan=""2"">" & component.insTextarea("Message", "300", "70") & "</td>")
            sb.Send("</tr><tr class=""TableBody1"">")
            sb.Send("<td colspan=""2"" align=""center"">" & component.InsButton("Save", "javascript:VerifyComment()") & "</td>")
            sb.Send("</tr></table>")
            sb.Send(component.endForm())

        Else
            ' Guests get a login link instead of the form. ComeBackTo encodes the current page and
            ' query string so login can return here.
            sb.Send(component.insHref("login.aspx?ComeBackTo=" & clsEncoding.UrlEncode(component.GetPageName() & "?" & HttpContext.Current.Request.ServerVariables("QUERY_STRING")), "Login to leave a comment.", , True))
        End If

        Return sb.HTMLsource

    End Function

    'Function Name: PUB_Comments_AJAX
    'Description: Handles all AJAX calls for Comments
    'Parameters: none
    Function PUB_Comments_AJAX() As String

        Dim sb As New StringBlock
        Dim rsData As New DataSet
        Dim i As Integer = 0
        Dim x As Integer = 0
        Dim LastRec As Integer = 0
        Dim TotalItems As Integer = 0
        Dim Page As Integer = 0
        Dim Ending As Integer = 0
        Dim TotalPages As Integer = 0

        Select Case component.Request("Show")

            Case "RateStars"

                If component.Request("Save") = "Yes" Then
                    ' Saves the posted rating for the module and item before the stars are drawn,
                    ' so the returned stars already include the new vote.
                    component.Rating_Save(Val(component.Request("ModuleID")), component.Request("UniqueID"))
                End If

                sb.Send(component.Rating_Stars(Val(component.Request("ModuleID")), component.Request("UniqueID")))

            Case "Comments"

                If component.Request("Save") = "Yes" Then

                    ' Unlike PUB_Comments_View, a logged-in session is no substitute here; the
                    ' typed code must equal the session code.
                    If component.Request("rndNumber") = CStr(HttpContext.Current.Session("vcode")) Then
                        PUB_Comments_Save(component.Request("UniqueID"), Val(component.Request("ModuleID")))
                    Else
                        sb.Send("<p><b>" & component.LangText("Invalid Validation Code") & "</b></p>")
                        sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
                        ' Shows the commentShow form element again, which the Add review button in
                        ' PUB_Comments_Feedback hid before sending, so the user can retry.
                        sb.Send("document.getElementById('commentShow').style.display='';")
                        sb.Send("</script>")
                    End If

                End If

                ' The subselect keeps comments with no member match, and their Username comes back
                ' null. Newest comments come first.
                rsData = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=Comments.UserID) AS Username FROM Comments WHERE ModuleID='" & component.FixWord(component.Request("ModuleID")) & "' AND UniqueID='" & component.FixWord(component.Request("UniqueID")) & "' ORDER BY DatePosted DESC")

                If rsData.Tables(0).Rows.Count > 0 Then

                    'start page data and number of pages data
                    Page = Val(component.Request("Page"))
                    ' With the start formula below, each page shows LastRec + 1 rows. Page 1
                    ' covers rows 0 to 4, and page 2 starts at 2*4 - 4 + 2 - 1 = 5 and covers rows
                    ' 5 to 9.
                    LastRec = 4
                    TotalItems = rsData.Tables(0).Rows.Count
                    TotalPages = TotalItems / LastRec
                    If TotalItems Mod 20 <> 0 Then
                        TotalPages = TotalPages
                    End If

                    If Page <= 1 Then
                        x = 0
                        Page = 1
                    Else
                        x = Page * LastRec - LastRec + Page - 1
                    End If

                    Ending = x + LastRec
                    If TotalItems < Ending Then
                        Ending = TotalItems - 1
                    End If

                    i = 1

                    For x = x To Ending

                        ' Stops when the index reaches the row count, the case the clamp above
                        ' does not cover when TotalItems equals Ending.
                        If rsData.Tables(0).Rows.Count = x Then Exit For

                        sb.Send(component.LangText("Author:") & " ")

                        ' Member comments link to the user's info page. Guest comments show the
                        ' FullName typed in the review form.
                        If component.openNull(rsData.Tables(0).Rows(x).Item("UserID")) <> "" Then
                            sb.Send(component.insHref("userinfo.aspx?UserID=" & component.openNull(rsData.Tables(0).Rows(x).Item("UserID")), component.openNull(rsData.Tables(0).Rows(x).Item("Username")), , False))
                        Else
                            sb.Send(component.openNull(rsData.Tables(0).Rows(x).Item("FullName")))
                        End If

                        sb.Send(" (" & component.Time_Long_Difference(component.openNull(rsData.Tables(0).Rows(x).Item("DatePosted"))) & ")<br/>")
                        sb.Send(component.openNull(rsData.Tables(0).Rows(x).Item("Message")) & "<br/><br/>")

                    Next

                    ' Page links call this AJAX action again and replace the contents of
                    ' idCommentShow.
                    sb.Send(component.PageList(TotalItems, LastRec, Page, "comment.aspx?DoAction=AJAX&Show=Comments&ModuleID=" & clsEncoding.UrlEncode(component.Request("ModuleID")) & "&UniqueID=" & clsEncoding.UrlEncode(component.Request("UniqueID")) & "&", "idCommentShow"))

                End If

                rsData.Dispose()

        End Select

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Builds the rating and customer-review block for an item. Each section appears only when its
    ''' setting under Setup(8, ...) is "Yes", and the review list is filled in by AJAX after load.
    ''' </summary>
    Function PUB_Comments_Feedback(ByVal iModuleID As Long, ByVal sUniqueID As String, ByVal sHeader As String, ByVal sItem As String) As String

        Dim sb As New StringBlock
        Dim i As Integer = 0

        sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sb.Send("function rateProduct()")
        sb.Send("{")
        ' Reads the chosen value from the ProductRating dropdown and hides the voting row so the
        ' same page cannot vote twice. It then saves the rating through the RateStars AJAX action,
        ' whose reply replaces the RateStars div.
        sb.Send("var sRate = document.getElementById('ProductRating').value;")
        sb.Send("document.getElementById('ratingRow').style.display='none';")
        sb.Send("ajaxLoadPage('comment_ajax.aspx?DoAction=AJAX&Show=RateStars&ModuleID=" & iModuleID & "&UniqueID=" & clsEncoding.UrlEncode(sUniqueID) & "&Save=Yes&Rating='+sRate,'RateStars','no','no');")
        sb.Send("}")
        sb.Send("</script>")

        component.Points_Check_Redirect(iModuleID, "PostLeaveComment")

        If component.Setup(8, "CNRREnable") = "Yes" Or component.Setup(8, "CNRCEnable") = "Yes" Then

            sb.Send("<br/>" & component.drawHeading(sHeader, True))
            sb.Send("<table width=""100%"" align=""center"">")

            If component.Setup(8, "CNRREnable") = "Yes" Then

                sb.Send("<tr>")
                sb.Send("<td colspan=""2""><br/><span class=""DetailCaption"">" & component.LangText(sItem & " Rating") & "</span><br/>")
                sb.Send("<hr width=""100%"" size=""1""/></td>")
                sb.Send("</tr><tr>")
                sb.Send("<td width=""30%"">" & component.LangText(sItem & " rating") & "</td>")
                sb.Send("<td width=""70%""><div id=""RateStars"">")
                sb.Send(component.Rating_Stars(iModuleID, sUniqueID))
                sb.Send("</div></td>")
                sb.Send("</tr>")

                ' The voting row appears only when Rating_Check returns False for this item.
                If component.Rating_Check(iModuleID, sUniqueID) = False And component.Setup(8, "CNRREnable") = "Yes" Then
                    sb.Send("<tr id=""ratingRow"">")
                    sb.Send("<td width=""30%"">" & component.LangText("Voting") & "</td>")
                    sb.Send("<td width=""70%"">")
                    sb.Send(component.Rating_Dropdown("ProductRating"))
                    sb.Send(" " & component.InsButton("Rate It", "javascript:rateProduct()"))
                    sb.Send("</td>")
                    sb.Send("</tr>")
                End If

            End If

            If component.Setup(8, "CNRCEnable") = "Yes" Then

                sb.Send("<tr>")
                sb.Send("<td colspan=""2""><br/><span class=""DetailCaption"">" & component.LangText("Customer Reviews") & "</span><br/>")
                sb.Send("<hr width=""100%"" size=""1""/></td>")
                sb.Send("</tr><tr>")
                sb.Send("<td colspan=""2"">")
                sb.Send("<div id=""idCommentShow""></div>")
                sb.Send(component.Verify_Form("frmComments", "FullName", "Your Name", "String", "START", "", "", "VerifyComment", False))
                sb.Send(component.Verify_Form("frmComments", "Message", "Comments", "String", "END", "", "", "VerifyComment", False, , True))

                ' Hides the whole review form once PUB_Comments_Check finds more than 20 earlier
                ' posts by this user or IP on the item.
                If PUB_Comments_Check(iModuleID, sUniqueID) = False Then

                    sb.Send(component.startForm("comment.aspx?DoAction=ViewComments", "frmComments", "post", False))
                    sb.Send("<br/><table width=""100%"" id=""commentShow"">")
                    sb.Send("<tr>")
                    sb.Send("<td colspan=""2"">" & component.LangText("Add your review here") & "</td>")
                    sb.Send("</tr><tr>")
                    sb.Send("<td width=""30%"" valign=""top"">" & component.LangText("Your name") & "</td>")
                    sb.Send("<td width=""70%"" valign=""top"">" & component.insTextbox("FullName", "250", "100", component.Session_User_Name()) & "</td>")
                    sb.Send("</tr><tr>")
                    sb.Send("<td width=""30%"" valign=""top"">" & component.LangText("Your message") & "</td>")
                    sb.Send("<td width=""70%"" valign=""top"">" & component.insTextarea("Message", "250", "70") & "</td>")
                    sb.Send("</tr><tr>")
                    sb.Send("<td colspan=""2""><br/>" & component.LangText("Type the characters you see in the picture.") & "<br/>")
                    ' The image is served by the Verification action of USR_Comments_Main and
                    ' drawn from the same session code that rndNumber is later compared with.
                    sb.Send(component.insImage("comment.aspx?DoAction=Verification", "Verification Image") & " ")
                    sb.Send(component.insTextbox("rndNumber", "100", "7"))
                    sb.Send("</td>")
                    sb.Send("</tr><tr>")
                    ' Posts nothing through the form. It sends the encoded fields to the Comments
                    ' AJAX action only after VerifyComment passes, puts the reply into
                    ' idCommentShow, and hides the form; a wrong code makes the reply show the
                    ' form again.
                    sb.Send("<td colspan=""2"">" & component.InsButton("Add review", "javascript:if(VerifyComment() == true){ajaxLoadPage('comment.aspx?DoAction=AJAX&Show=Comments&&ModuleID=" & iModuleID & "&UniqueID=" & clsEncoding.UrlEncode(sUniqueID) & "&Save=Yes&Message='+encodeURIComponent(document.frmComments.Message.value)+'&FullName='+encodeURIComponent(document.frmComments.FullName.value)+'&rndNumber='+encodeURIComponent(document.frmComments.rndNumber.value),'idCommentShow');document.getElementById('commentShow').style.display='none';}") & "</td>")
                    sb.Send("</tr></table>")
                    sb.Send(component.endForm())

                End If

                sb.Send("</td>")
                sb.Send("</tr>")

            End If

            sb.Send("</table>")
            sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
            ' Loads the current review list into idCommentShow one second after the page is
            ' parsed. Any script error is caught so the rest of the page keeps working.
            sb.Send("try{setTimeout('ajaxLoadPage(\'comment.aspx?DoAction=AJAX&Show=Comments&ModuleID=" & iModuleID & "&UniqueID=" & clsEncoding.UrlEncode(sUniqueID) & "\',\'idCommentShow\')', 1000);}catch(e){}")
            sb.Send("</script>")

        End If

        Return sb.HTMLsource

    End Function

    'Function Name: PUB_Comments_Manage
    'Description: Manages Comments from the User Center
    'Parameters: intModuleID [Long] / intUniqueID [String] / strPageName [String]
    Function PUB_Comments_Manage(ByVal intModuleID As Long, ByVal intUniqueID As String, ByVal strPageName As String) As String

        Dim sb As New StringBlock
        Dim y As Integer = 0
        Dim arTitles As New ArrayList
        Dim arName As New ArrayList
        Dim rsData As New DataSet
        Dim DataRow As DataRow

        ' Lists only the current user's comments on this item, newest first, so users can manage
        ' only what they posted.
        rsData = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=Comments.UserID) AS Username FROM Comments WHERE UserID='" & component.Session_User_ID() & "' AND ModuleID='" & intModuleID & "' AND UniqueID='" & component.FixWord(intUniqueID) & "' ORDER BY DatePosted DESC")

        If rsData.Tables(0).Rows.Count > 0 Then

            sb.Send(component.startForm(strPageName, "frmComments", "post"))

            Select Case intModuleID

                Case 20

                    ' Business items get their ID as a hidden field so the post back still
                    ' identifies the item.
                    sb.Send(component.insHidden("BusinessID", intUniqueID))

            End Select

            arTitles.Add("Delete comment")
            arName.Add("DeleteComment")
            sb.Send(component.drawFilterTable(arTitles, arName, "frmComments"))
            sb.Send(component.startTable(GetModuleID))
            sb.Send(component.drawTitleBar("Manage Comments", "2", , True))
            sb.Send(component.startRow())
            ' The header checkbox calls boxcheck with the box's new state, so all row checkboxes
            ' follow it.
            sb.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", , , " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            sb.Send(component.drawColumn(2, 0, "Entry"))
            sb.Send(component.endRow())

            For Each DataRow In rsData.Tables(0).Rows
                y = y + 1
                sb.Send(component.startRow())
                ' Every row checkbox shares the name CommentID. ASP.NET returns several checked
                ' values joined by commas, which PUB_Comments_Delete splits apart.
                sb.Send(component.drawColumn(1, y, component.insCheckbox("CommentID", component.openNull(DataRow("ID"))), False))
                sb.Send(component.drawColumn(2, y, component.LangText("Posted by") & " " & component.openNull(DataRow("Username")) & " " & component.LangText("on") & " " & component.Format_Date(component.openNull(DataRow("DatePosted")), 1, 1) & "<br/>" & component.openNull(DataRow("Message")), False))
                sb.Send(component.endRow())
            Next

            sb.Send(component.endTable())
            sb.Send(component.endForm())

        End If

        rsData.Dispose()

        Return sb.HTMLsource

    End Function

    'Function Name: PUB_Comments_Delete
    'Description: Deletes a Comment from the User Center
    'Parameters: intModuleID [Long] / intUniqueID [String]
    Sub PUB_Comments_Delete(ByVal intModuleID As Long, ByVal intUniqueID As String)

        Dim strArray() As String = Nothing
        Dim i As Integer

        ' With no CommentID value, Split returns one empty element, so one DELETE still runs,
        ' matching ID=''.
        strArray = Split(component.Request("CommentID"), ",")

        For i = 0 To UBound(strArray)
            ' Each delete is also limited to the session user, module and item, so an ID from
            ' another user or another item removes nothing.
            control.ExecuteSQL(0, "DELETE FROM Comments WHERE UserID='" & component.Session_User_ID() & "' AND ID='" & component.FixWord(strArray(i)) & "' AND ModuleID='" & intModuleID & "' AND UniqueID='" & component.FixWord(intUniqueID) & "'")
        Next

    End Sub

    'Function Name: PUB_Comments_Delete_Single
    'Description: Delete a single Comment
    'Parameters: none
    Sub PUB_Comments_Delete_Single()

        ' Removes the comment if the session user wrote it or owns the profile the comment sits on
        ' (module 63). The session user ID is passed as the @p0 parameter and used in both tests.
        ' It then returns to the URL the comment list passed along.
        control.ExecuteSQL(0, "DELETE FROM Comments WHERE (UserID=@p0 OR ModuleID='63' AND UniqueID IN (SELECT ProfileID FROM Profiles WHERE UserID=@p0)) AND ID='" & component.FixWord(component.FixWord(component.Request("CommentID"))) & "'", component.Session_User_ID())
        component.Redirect(component.Request("URL"))

    End Sub

End Class
