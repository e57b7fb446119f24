''' <summary>
''' Renders the HTML pages of a postcard module. On the visitor side, a user picks a category,
''' browses its cards, previews one, writes a message, reviews it and sends it by email. On the
''' admin side, staff list, add, edit and delete categories and cards for the current portal. Each
''' method builds its markup in a StringBlock and returns HTMLsource, reading request values,
''' security and widgets through the shared clsFunctions instance and querying through the shared
''' clsDBOpen instance. The visitor flow moves by DoAction values carried in links and forms:
''' SelectCard, then Selected or Preview, then PreviewSend, then SendCard, and last a redirect
''' carrying CardSent. Most visitor pages start with the category dropdown, so the category can be
''' changed at any step.
''' </summary>
Public Class clsPostcards

    ''' <summary>
    ''' Database helper shared by every method; calls pass 1 for SELECTs whose DataSet is read and 0
    ''' for UPDATE and DELETE statements whose result is ignored.
    ''' </summary>
    Private control As New clsDBOpen()
    ''' <summary>
    ''' Helper shared by every method for request values, language text, security checks, uploads,
    ''' images, setup values and the HTML widgets used below.
    ''' </summary>
    Private component As New clsFunctions()

    ''' <summary>
    ''' Module id passed to the upload, image, setup, points, activity and delete helpers so they
    ''' resolve this module's records; the admin pager reads its page size from module 992 instead.
    ''' </summary>
    Private Const GetModuleID As Long = 51

    ''' <summary>
    ''' Landing page: the category dropdown, plus a success message when the request carries
    ''' DoAction=CardSent, which is where USR_Postcards_Send_Card redirects after sending.
    ''' </summary>
    Public Function USR_Postcards_Main() As String

        Dim sb As New StringBlock

        sb.Send(USR_Postcards_Categories())

        If component.Request("DoAction", True) = "CardSent" Then
            sb.Send("<p class=""successMsg"">" & component.LangText("You have successfully sent a postcard") & "</p>")
        End If

        Return sb.HTMLsource

    End Function

    ' Next area is for the control

    Public Function USR_Postcards_Categories() As String

        ' Builds a GET form whose dropdown submits DoAction=SelectCard and the chosen CatID, so
        ' picking a category leads to USR_Postcards_Select_Card; when the category table is empty
        ' no form is written at all.
        Dim sb As New StringBlock
        Dim rs As New DataSet
        rs = control.ExecuteSQL(1, "SELECT * FROM PostCardsCat ORDER BY CategoryName")
        If rs.Tables(0).Rows.Count > 0 Then
            sb.Send(component.startForm("postcards.aspx", "Category", "get"))
            sb.Send(component.insHidden("DoAction", "SelectCard"))
            ' The onchange script refers to document.Category, so it depends on the form being
            ' created with the name Category in the startForm call above.
            sb.Send("<p align=""center""><select name=""CatID"" onchange=""document.Category.submit()"" class=""Dropdown"">")
            ' The first option has an empty value, so it is what shows when no category has been
            ' chosen yet.
            sb.Send("<option value="""">---- " & component.LangText("Select a Category") & " ----</option>")
            For Each CategoryRow As DataRow In rs.Tables(0).Rows
                ' The option whose CatID matches the request's CatID is marked selected, so every
                ' page that embeds this dropdown keeps showing the category the user is in.
                sb.Send("<option value=""" & component.openNull(CategoryRow.Item("CatID")) & """" & IIf(component.openNull(CategoryRow.Item("CatID"), False) = component.Request("CatID", True), " selected=""selected""", "") & ">" & component.openNull(CategoryRow.Item("CategoryName")) & "</option>")
            Next
            sb.Send("</select></p>")
            sb.Send(component.endForm)
            ' Shows the same success message as the landing page, but keyed on a parameter named
            ' Action instead of DoAction.
            If component.Request("Action", True) = "CardSent" Then
                sb.Send("<p class=""successMsg"">" & component.LangText("You have successfully sent a postcard") & "</p>")
            End If
        End If
        rs.Dispose()

        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Lists the cards of the requested CatID as a table with two cards per row, each cell giving a
    ''' thumbnail link and a Send link to DoAction=Selected, plus a link to DoAction=Preview.
    ''' </summary>
    Public Function USR_Postcards_Select_Card() As String

        Dim sb As New StringBlock
        ' Despite its name, this holds the index of the next result row to render, not a column
        ' count.
        Dim columns As Integer = 0

        sb.Send(USR_Postcards_Categories)

        sb.Send("<p align=""center"">" & component.LangText("Click on a thumbnail to send the postcard to a user"))
        sb.Send("<br/>")
        sb.Send(component.LangText("or click on Preview to see the full size of the card.") & "</p>")

        Dim rs As New DataSet
        ' The CatID from the request goes through FixWord before it is placed inside the quoted
        ' literal, and Upload_SQL_Select adds the upload columns for each card, from which
        ' FileName is read below.
        rs = control.ExecuteSQL(1, "SELECT PC.*," & component.Upload_SQL_Select("PC.CardID", GetModuleID, "1") & " FROM PostCards AS PC WHERE PC.CatID='" & component.FixWord(component.Request("CatID", True)) & "'")
        ' A category with no cards, or a request with no CatID, ends here with the message instead
        ' of a table.
        If rs.Tables(0).Rows.Count = 0 Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("The Administrator has not configured any postcards.") & "</p>")
        Else
            sb.Send("<table width=""100%"" border=""0"" align=""center"" cellpadding=""5"" cellspacing=""5"">")

            ' Each pass writes up to two cards into one table row. Example with 3 cards: the first
            ' pass writes cards 0 and 1 and leaves the index at 2; the second pass writes card 2,
            ' sees the end, closes the row with an empty cell and leaves the index at 4, which
            ' ends the loop.
            While rs.Tables(0).Rows.Count > columns
                sb.Send("<tr>")
                ' CatID is URL-encoded into the link, but CardID is inserted as read from the
                ' database.
                sb.Send("<td width=""33%"" align=""center"" valign=""bottom"">" & component.insHref("postcards.aspx?DoAction=Selected&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&CardID=" & component.openNull(rs.Tables(0).Rows(columns).Item("CardID")), component.LoadImage(component.openNull(rs.Tables(0).Rows(columns).Item("FileName")), GetModuleID, 2), "", False) & "<br/>")
                sb.Send(component.insHref("postcards.aspx?DoAction=Selected&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&CardID=" & component.openNull(rs.Tables(0).Rows(columns).Item("CardID")), "Send this Card") & " | " & component.insHref("postcards.aspx?DoAction=Preview&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&CardID=" & component.openNull(rs.Tables(0).Rows(columns).Item("CardID")), "Preview") & "</td>")

                columns += 1
                ' When the first cell held the last card, an empty cell fills the row's second
                ' slot before the row is closed.
                If rs.Tables(0).Rows.Count = columns Then
                    sb.Send("<td></td></tr>")
                Else
                    sb.Send("<td width=""33%"" align=""center"" valign=""bottom"">" & component.insHref("postcards.aspx?DoAction=Selected&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&CardID=" & component.openNull(rs.Tables(0).Rows(columns).Item("CardID")), component.LoadImage(component.openNull(rs.Tables(0).Rows(columns).Item("FileName")), GetModuleID, 2), "", False) & "<br/>")
                    sb.Send(component.insHref("postcards.aspx?DoAction=Selected&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&CardID=" & component.openNull(rs.Tables(0).Rows(columns).Item("CardID")), "Send this Card") & " | " & component.insHref("postcards.aspx?DoAction=Preview&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&CardID=" & component.openNull(rs.Tables(0).Rows(columns).Item("CardID")), "Preview") & "</td>")
                    sb.Send("</tr>")
                End If
                ' This second increment moves past the card written in the second cell, so each
                ' pass advances by two rows.
                columns += 1
            End While
            sb.Send("</table><br/>")
        End If
        rs.Dispose()

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Shows the card image found by CardID through Upload_Open_File, with a Go Back link to the
    ''' card list of the same CatID; the card is not looked up in the PostCards table here.
    ''' </summary>
    Public Function USR_Postcards_Preview() As String

        Dim sb As New StringBlock

        sb.Send(USR_Postcards_Categories)

        sb.Send("<p align=""center"">" & component.LoadImage(component.Upload_Open_File(component.Request("CardID", True), GetModuleID), GetModuleID, 3) & "</p>")
        sb.Send("<p align=""center"">" & component.insHref("postcards.aspx?DoAction=SelectCard&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "", "Go Back") & "</p>")

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Compose step. After the login and permission checks it shows the full-size card and a form
    ''' that posts to DoAction=PreviewSend, carrying the category, card and sender details as hidden
    ''' fields with the four fields the user types.
    ''' </summary>
    Public Function USR_Postcards_Selected() As String

        Dim sb As New StringBlock

        ' RequireLogin runs first; if CompareKeys then fails for the PostcardsSend key, the method
        ' returns the error page markup instead of the form.
        component.RequireLogin(component.Security("PostcardsSend"))

        If Not component.CompareKeys(component.Security("PostcardsSend"), True) Then Return component.Error_Show(300)

        sb.Send(USR_Postcards_Categories)

        Dim rs As New DataSet
        ' The card must exist in PostCards; an unknown or empty CardID gets the invalid-card
        ' message and no form.
        rs = control.ExecuteSQL(1, "SELECT PC.*," & component.Upload_SQL_Select("PC.CardID", GetModuleID, "1") & " FROM PostCards AS PC WHERE PC.CardID='" & component.FixWord(component.Request("CardID", True)) & "'")
        If rs.Tables(0).Rows.Count = 0 Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("That is an invalid card.") & "</p>")
        Else
            ' The four Verify_Form calls build the Verify() script for frmPostcards; START on the
            ' first and END on the last bracket the checks, so new fields must go between them.
            ' FriendsEmail is checked as an Email type.
            sb.Send(component.Verify_Form("frmPostcards", "HeaderText", "Header Text", "String", "START", "", "", "Verify"))
            sb.Send(component.Verify_Form("frmPostcards", "Message", "Message", "String", "", "", "", "Verify"))
            sb.Send(component.Verify_Form("frmPostcards", "FriendsName", "Friend's Name", "String", "", "", "", "Verify"))
            sb.Send(component.Verify_Form("frmPostcards", "FriendsEmail", "Friend's Email", "Email", "END", "", "", "Verify"))

            sb.Send("<p align=""center""><b>" & component.LangText("Below is the full size of your postcard.") & "</b></p>")
            sb.Send("<p align=""center"">" & component.LoadImage(component.openNull(rs.Tables(0).Rows(0).Item("FileName")), GetModuleID, 3) & "</p>")

            sb.Send(component.startFieldset("postcards.aspx?DoAction=PreviewSend", "Send Postcard", "Postcards"))
            sb.Send(component.insHidden("CatID", component.Request("CatID", True)))
            sb.Send(component.insHidden("CardID", component.Request("CardID", True)))
            ' The sender's name and email go out as hidden fields so the preview step can pass
            ' them on; USR_Postcards_Send_Card reads the sender address from GetUserInformation
            ' again rather than from this field.
            sb.Send(component.insHidden("UserFirstName", component.GetUserInformation("FirstName")))
            sb.Send(component.insHidden("UserEmailAddress", component.GetUserInformation("EmailAddress")))

            sb.Send(component.makeLabel("Header Text", True, True))
            sb.Send(component.insTextbox("HeaderText", "250", "50", "", "Textbox") & "<br/>")

            sb.Send(component.makeLabel("Email Message", True, True))
            sb.Send(component.insTextarea("Message", "250", "70") & "<br/>")

            sb.Send(component.makeLabel("Friend's Name", True, True))
            sb.Send(component.insTextbox("FriendsName", "250", "50", "", "Textbox") & "<br/>")

            sb.Send(component.makeLabel("Friend's Email", True, True))
            sb.Send(component.insTextbox("FriendsEmail", "250", "50", "", "Textbox") & "<br/>")

            ' The button calls the Verify() script built above rather than submitting directly.
            sb.Send("<div class=""fieldsetButton"">" & component.InsButton("Send Postcard", "javascript:Verify()") & "</div>")

            sb.Send(component.endFieldset)
        End If
        rs.Dispose()

        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Review step. It re-emits every posted value as a hidden field in frmPostcards, which posts
    ''' to DoAction=SendCard, so the final step gets the same data without the user typing it again,
    ''' and it renders the card as the recipient will see it.
    ''' </summary>
    Public Function USR_Postcards_Preview_Send() As String

        Dim sb As New StringBlock

        component.RequireLogin(component.Security("PostcardsSend"))

        If Not component.CompareKeys(component.Security("PostcardsSend"), True) Then Return component.Error_Show(300)

        sb.Send(USR_Postcards_Categories())

        Dim rs As New DataSet
        rs = control.ExecuteSQL(1, "SELECT PC.*," & component.Upload_SQL_Select("PC.CardID", GetModuleID, "1") & " FROM PostCards AS PC WHERE PC.CardID='" & component.FixWord(component.Request("CardID", True)) & "'")
        If rs.Tables(0).Rows.Count = 0 Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("You have selected an invalid card.") & "</p>")
        Else
            sb.Send(component.startForm("postcards.aspx?DoAction=SendCard", "frmPostcards", "post"))
            sb.Send(component.insHidden("CatID", component.Request("CatID", True)))
            sb.Send(component.insHidden("CardID", component.Request("CardID", True)))
            sb.Send(component.insHidden("UserFirstName", component.GetUserInformation("FirstName")))
            sb.Send(component.insHidden("UserEmailAddress", component.GetUserInformation("EmailAddress")))
            sb.Send(component.insHidden("HeaderText", component.Request("HeaderText", True)))
            sb.Send(component.insHidden("Message", component.Request("Message", True)))
            sb.Send(component.insHidden("FriendsName", component.Request("FriendsName", True)))
            sb.Send(component.insHidden("FriendsEmail", component.Request("FriendsEmail", True)))
            ' The friend's name, header and message are HTML-encoded in this preview, the same way
            ' the email body encodes them.
            sb.Send("<p align=""center""><b>" & System.Web.HttpUtility.HtmlEncode(component.Request("FriendsName", True)) & ", " & component.LangText("you've been sent a postcard!") & "</b></p>")
            sb.Send("<table border=""0"" align=""center""><tr>")
            sb.Send("<td valign=""top"">" & System.Web.HttpUtility.HtmlEncode(component.Request("HeaderText", True)) & "</td>")
            sb.Send("</tr><tr>")
            sb.Send("<td valign=""top"">" & component.LoadImage(component.openNull(rs.Tables(0).Rows(0).Item("FileName")), GetModuleID, 4) & "</td>")
            sb.Send("</tr><tr>")
            sb.Send("<td valign=""top"">" & System.Web.HttpUtility.HtmlEncode(component.Request("Message", True)) & "</td>")
            sb.Send("</tr><tr>")
            sb.Send("<td colspan=""2"" align=""center"">")
            sb.Send(component.InsButton("Edit Card", "javascript:history.back(1)") & " ")
            ' Send Card submits through document.frmPostcards, so it depends on the form name
            ' given to startForm above.
            sb.Send(component.InsButton("Send Card", "javascript:document.frmPostcards.submit()") & "</td>")
            sb.Send("</tr></table>")
            sb.Send(component.endForm)
        End If
        rs.Dispose()

        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Final step. After the permission checks it raises the card's SentCount, writes an activity
    ''' entry, builds and sends the email, and then redirects to DoAction=CardSent, which the
    ''' landing page turns into a success message.
    ''' </summary>
    Public Function USR_Postcards_Send_Card() As String

        Dim sb As New StringBlock
        Dim FromEmail As String = ""
        Dim ToEmail As String = ""
        Dim Subject As String = ""
        Dim Body As String = ""
        Dim count As Double = 0
        Dim strAct As String = ""

        component.RequireLogin(component.Security("PostcardsSend"))

        If Not component.CompareKeys(component.Security("PostcardsSend"), True) Then Return component.Error_Show(300)

        Dim rs As New DataSet
        ' This first query only confirms the card exists and reads SentCount; the card's upload
        ' columns are fetched separately below.
        rs = control.ExecuteSQL(1, "SELECT SentCount FROM PostCards WHERE CardID='" & component.FixWord(component.Request("CardID", True)) & "'")
        If rs.Tables(0).Rows.Count > 0 Then

            ' The points check for PostSendPostcard runs only when the card exists, and before
            ' SentCount is changed.
            component.Points_Check_Redirect(GetModuleID, "PostSendPostcard")

            ' The counter is raised by one inside the UPDATE statement itself.
            ' Example: SentCount 4 is stored as 5.
            count = CLng(component.openNull(rs.Tables(0).Rows(0).Item("SentCount"))) + 1
            control.ExecuteSQL(0, "UPDATE PostCards SET SentCount=SentCount+1 WHERE CardID='" & component.FixWord(component.Request("CardID", True)) & "'")
        End If
        rs.Dispose()

        ' Second lookup of the same card, this time with the upload columns needed for FileName.
        ' If CardID matched nothing, no activity or email is written, but the redirect below still
        ' runs.
        rs = control.ExecuteSQL(1, "SELECT PC.*," & component.Upload_SQL_Select("PC.CardID", GetModuleID, "1") & " FROM PostCards AS PC WHERE PC.CardID='" & component.FixWord(component.Request("CardID", True)) & "'")

        If rs.Tables(0).Rows.Count > 0 Then
            ' The activity text has three lines joined by vbNewLine: a status line, then the
            ' recipient address and the sender address.
            strAct = component.LangText("Postcard successfully sent") & vbNewLine
            strAct &= component.LangText("To Email Address: ~~" & component.Request("FriendsEmail", True) & "~~") & vbNewLine
            strAct &= component.LangText("From Email Address: ~~" & component.GetUserInformation("EmailAddress") & "~~") & vbNewLine
            component.Activity_Write("POSTCARDSENT", strAct, GetModuleID)

            FromEmail = component.GetUserInformation("EmailAddress")
            ToEmail = component.Request("FriendsEmail", True)
            Subject = component.LangText("~~" & component.Request("FriendsName", True) & "~~, you've been sent a postcard!")
            ' The email body sits between the module's PostcardsHeader and PostcardsFooter setup
            ' values, with the card content in the middle.
            Body = component.Setup(GetModuleID, "PostcardsHeader")
            Body &= "<p align=""center""><b>" & System.Web.HttpUtility.HtmlEncode(component.Request("FriendsName", True)) & ", " & component.LangText("you've been sent a postcard!") & "</b></p>"
            Body &= "<table border=""0"" align=""center""><tr>"
            Body &= "<td valign='Top'>" & System.Web.HttpUtility.HtmlEncode(component.Request("HeaderText", True)) & "</td>"
            Body &= "</tr><tr>"
            ' The email uses insImage with a path built from the ImageDir value, the slarge_
            ' prefix and FileName, rather than LoadImage as the pages do.
            Body &= "<td valign=""top"">" & component.insImage(component.GetDirValue("ImageDir", True) & "slarge_" & component.openNull(rs.Tables(0).Rows(0).Item("FileName")), "Postcard Image") & "</td>"
            Body &= "</tr><tr>"
            Body &= "<td valign=""top"">" & System.Web.HttpUtility.HtmlEncode(component.Request("Message", True)) & "</td>"
            Body &= "</tr></table>"
            Body &= component.Setup(GetModuleID, "PostcardsFooter")

            ' The user's address is passed as both the second and third arguments.
            component.Send_Email(ToEmail, FromEmail, FromEmail, Subject, Body)
        End If
        rs.Dispose()

        ' The redirect target carries DoAction=CardSent, which USR_Postcards_Main checks.
        component.Redirect("postcards.aspx?DoAction=CardSent")

        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Shows the card image for the requested CardID under the category dropdown, like the preview
    ''' page but without the Go Back link.
    ''' </summary>
    Public Function USR_Postcards_View_Card() As String

        Dim sb As New StringBlock

        sb.Send(USR_Postcards_Categories)

        sb.Send("<p align=""center"">" & component.LoadImage(component.Upload_Open_File(component.Request("CardID", True), GetModuleID), GetModuleID, 3) & "</p>")

        Return sb.HTMLsource

    End Function

    ' Next area is for the admin section

    Public Function ADM_Postcards_Categories() As String

        Dim sb As New StringBlock
        Dim action As String
        Dim recPerPage As Integer = 0
        Dim pageCount As Integer = 0
        Dim pagenum As Integer = 0
        Dim start As Integer
        Dim finish As Integer
        Dim rs_count As Integer
        Dim i As Integer
        Dim ending As Integer
        Dim SpName As String = ""
        Dim EditLink As String = ""
        Dim titlearray As New ArrayList
        Dim SQLarray As New ArrayList
        Dim rs As New DataSet
        rs = control.ExecuteSQL(1, "SELECT * FROM PostCardsCat WHERE PortalID='" & component.intPortalID & "' ORDER By CategoryName")
        If rs.Tables(0).Rows.Count = 0 Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("There have been no categories created.") & "</p>")
        Else
            sb.Send(component.startForm("/cwadmin/admpostcards.aspx?PortalID=" & component.intPortalID, "frmCategory"))
            sb.Send(component.insHidden("Page", component.Request("Page", True)))

            titlearray.Add("Delete categories")
            SQLarray.Add("DeleteCategories")

            ' drawFilterTable takes two parallel lists: each title at an index goes with the
            ' action name at the same index.
            sb.Send(component.drawFilterTable(titlearray, SQLarray, "frmCategory"))

            sb.Send(component.startTable(GetModuleID))
            sb.Send(component.drawTitleBar("Manage Postcards", "2"))

            sb.Send(component.startRow(0))
            ' The checkall box passes its checked state to boxcheck for the whole form, so one
            ' click ticks or clears every row's checkbox.
            sb.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            sb.Send(component.drawColumn(2, 0, "Category Name"))
            sb.Send(component.endRow)

            ' Val turns a missing or non-numeric Page into 0, which the check below treats as page
            ' 1.
            pagenum = Val(component.Request("Page", True))
            ' recPerPage is one less than the configured records per page, so it is the offset of the
            ' last row on a page. Example: RecPerAPage 10 gives recPerPage 9.
            recPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            rs_count = rs.Tables(0).Rows.Count
            pageCount = If(recPerPage > 0, CInt(rs_count / recPerPage), 0)

            If pagenum <= 1 Then
                start = 0
                pagenum = 1
            Else
                ' This works out to (pagenum - 1) * (recPerPage + 1). Example: page 3 with recPerPage 9
                ' gives 27 - 9 + 2 = 20, so the page starts at row 20.
                start = (pagenum * recPerPage) - recPerPage + (pagenum - 1)
            End If

            ' The end index is inclusive, so a page holds recPerPage + 1 rows. Example: start 20
            ' with recPerPage 9 gives rows 20 to 29, ten rows.
            ending = start + recPerPage
            ' Clamps the last page to the last real row. Example: 25 rows on page 3 gives start 20
            ' and ending 29, cut down to 24. When rs_count equals ending, the Exit For below stops
            ' at the row index that does not exist.
            If rs_count < ending Then ending = rs_count - 1

            ' The header row used index 0, and i is raised before each use, so data rows are
            ' numbered from 2.
            i = 1
            For columns = start To ending
                If rs.Tables(0).Rows.Count = columns Then Exit For
                i += 1

                ' The edit link carries the current Page so the edit screen can pass it back.
                EditLink = "/cwadmin/admpostcards.aspx?DoAction=ModifyCategory&CatID=" & component.openNull(rs.Tables(0).Rows(columns).Item("CatID")) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID

                sb.Send(component.startRow(i))
                sb.Send(component.drawColumn(1, i, component.insCheckbox("CatID", component.openNull(rs.Tables(0).Rows(columns).Item("CatID"))), False))
                sb.Send(component.drawColumn(2, i, component.openNull(rs.Tables(0).Rows(columns).Item("CategoryName")), False, , , EditLink, , , , True))
                sb.Send(component.endRow)
            Next

            sb.Send(component.endTable)
            sb.Send(component.endForm)

            ' PageList receives the reduced recPerPage, not the raw RecPerAPage value.
            sb.Send(component.PageList(rs_count, recPerPage, pagenum, "/cwadmin/admpostcards.aspx?PortalID=" & component.intPortalID & "&"))
        End If
        rs.Dispose()

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Adds a postcard. When DoAction is SavePostcard it saves the record and the upload, then
    ''' redirects to the card list for the posted CatID. Otherwise it renders an upload form that
    ''' posts to upload.aspx with that DoAction.
    ''' </summary>
    Public Function ADM_Postcards_Modify() As String

        Dim sb As New StringBlock
        Dim CardID As String = ""

        If component.Request("DoAction", True) = "SavePostcard" Then
            ' An existing CardID is reused; without one, a new id comes from GetIdentity().
            If component.Request("CardID", True) <> "" Then
                CardID = component.Request("CardID", True)
            Else
                CardID = GetIdentity()
            End If
            ' The two pipe strings list field names before |$$| and their values after it, with
            ' |%| between items. Example: DateAdded and SentCount pair with today's formatted date
            ' and 0, and CardID and PortalID pair with the id and the portal.
            component.UpdateRecord("CatID", "Postcards", "CardID", CardID, "DateAdded|%|SentCount|$$|" & component.Format_Date(Now(), 6) & "|%|0", "CardID|%|PortalID|$$|" & CardID & "|%|" & component.intPortalID)
            ' Ties the uploaded file to the same CardID under the ImageDir directory, which is how
            ' Upload_SQL_Select and Upload_Open_File later find the file.
            component.Upload_Save_Record(GetModuleID, CardID, "ImageDir")
            component.Redirect("/cwadmin/admpostcards.aspx?DoAction=ManagePostcards&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)) & "&PortalID=" & component.intPortalID)
        End If

        ' Only FileName is checked; the END call with no field closes the Verify() script that the
        ' Save button calls.
        sb.Send(component.Verify_Form("frmPostcards", "FileName", "Postcard", "String", "START", , , "Verify"))
        sb.Send(component.Verify_Form("frmPostcards", , , , "END", , , "Verify"))

        sb.Send(component.startForm("upload.aspx?DoAction=SavePostcard", "frmPostcards", "post", True))
        ' Hidden fields send the portal, the upload directory key, the page name, the module id
        ' and the current Page along with the file.
        sb.Send(component.insHidden("PortalID", component.intPortalID))
        sb.Send(component.insHidden("UploadDirectory", "ImageDir"))
        sb.Send(component.insHidden("PageName", "/cwadmin/admpostcards.aspx"))
        sb.Send(component.insHidden("ModuleID", GetModuleID))
        sb.Send(component.insHidden("Page", component.Request("Page", True)))
        sb.Send("<table align=""center"" class=""Table"">")
        sb.Send("<tr class=""TableTitle"">")
        sb.Send("<td width=""100%"" colspan=""2"" align=""center""><b>" & component.LangText("Add Postcard") & "</b></td>")
        sb.Send("</tr><tr class=""TableBody1"">")
        sb.Send("<td valign=""top"" width=""120""><b>" & component.LangText("Category") & "</b></td>")

        Dim rs As New DataSet
        ' Only the current portal's categories are offered, and no option is marked selected, so
        ' the first category by name is the default.
        rs = control.ExecuteSQL(1, "SELECT * FROM PostCardsCat WHERE PortalID='" & component.intPortalID & "' ORDER BY CategoryName")
        sb.Send("<td><select name=""CatID"" style=""width:200px"">")
        For Each CategoryRow As DataRow In rs.Tables(0).Rows
            sb.Send("<option value=""" & component.openNull(CategoryRow.Item("CatID")) & """>" & component.openNull(CategoryRow.Item("CategoryName")) & "</option>")
        Next
        rs.Dispose()
        sb.Send("</select></td>")
        sb.Send("</tr><tr class=""TableBody1"">")
        sb.Send("<td valign=""top""><b>" & component.LangText("Postcard") & "</b></td>")
        sb.Send("<td>" & component.insFileUpload("200", "FileName") & "</td>")
        sb.Send("</tr><tr class=""TableBody1"">")
        sb.Send("<td colspan=""2"" align=""center"">")
        sb.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " ")
        sb.Send(component.InsButton("Save", "javascript:Verify()") & "</td>")
        sb.Send("</tr></table>")
        sb.Send(component.endForm)

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Deletes the categories whose ids arrive comma-separated in CatID, one per checked box (for
    ''' example 3,7 removes two), and for each one asks Module_Delete_Associated to remove the
    ''' Postcards records under it. The method writes no markup.
    ''' </summary>
    Public Function ADM_Postcards_Category_Delete() As String

        Dim sb As New StringBlock
        Dim CatIDs() As String = Nothing
        CatIDs = Split(component.Request("CatID", True), ",")
        For catIndex As Integer = 0 To UBound(CatIDs)
            control.ExecuteSQL(0, "DELETE FROM PostcardsCat WHERE CatID='" & component.FixWord(CatIDs(catIndex)) & "'")
            component.Module_Delete_Associated("Postcards", "CatID", CatIDs(catIndex), GetModuleID)
        Next

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' One page serves both adding and editing a category. When DoAction is SaveCategory it saves
    ''' and redirects to the category list; otherwise a lookup by CatID decides the title and the
    ''' prefilled name.
    ''' </summary>
    Public Function ADM_Postcards_Category_Modify() As String

        Dim sb As New StringBlock
        Dim titletext As String = ""
        Dim GetTitleName As String = ""

        If component.Request("DoAction", True) = "SaveCategory" Then
            ' The save is keyed by the posted CatID, and the pipe string pairs CatID and PortalID
            ' with a GetIdentity() value and the current portal.
            component.UpdateRecord("CategoryName", "PostcardsCat", "CatID", component.Request("CatID", True), , "CatID|%|PortalID|$$|" & GetIdentity() & "|%|" & component.intPortalID)
            component.Redirect("/cwadmin/admpostcards.aspx?DoAction=ManageCategories&PortalID=" & component.intPortalID)
        End If

        sb.Send(component.Verify_Form("frmCategory", "CategoryName", "Category Name", "String", "START", , , "Verify"))
        sb.Send(component.Verify_Form("frmCategory", , , , "END", , , "Verify"))

        Dim rs As New DataSet
        rs = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CatID='" & component.FixWord(component.Request("CatID", True)) & "'")
        ' No matching row means Add mode with an empty name box; a match means Edit mode with the
        ' stored name filled in.
        If rs.Tables(0).Rows.Count = 0 Then
            titletext = "Add Category"
        Else
            titletext = "Edit Category"
            GetTitleName = component.openNull(rs.Tables(0).Rows(0).Item("CategoryName"))
        End If
        rs.Dispose()

        sb.Send(component.startForm("/cwadmin/admpostcards.aspx?DoAction=SaveCategory&PortalID=" & component.intPortalID, "frmCategory"))
        ' The CatID goes back as a hidden field so the save step updates the same category it was
        ' opened for.
        sb.Send(component.insHidden("CatID", component.Request("CatID", True)))
        sb.Send(component.insHidden("Page", component.Request("Page", True)))
        sb.Send("<table align=""center"" class=""Table"">")

        sb.Send("<tr class=""TableTitle"">")
        sb.Send("<td colspan=""2"" align=""center""><b>" & component.LangText(titletext) & "</b></td>")
        sb.Send("</tr><tr class=""TableBody1"">")
        sb.Send("<td width=""100""><b>" & component.LangText("Category Name") & "</b></td>")
        sb.Send("<td>" & component.insTextbox("CategoryName", "200", "50", GetTitleName, "Textbox") & "</td>")
        sb.Send("</tr><tr class=""TableBody1"">")
        sb.Send("<td colspan=""2"" align=""center"">")
        sb.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " ")
        sb.Send(component.InsButton("Save", "javascript:Verify()") & "</td>")
        sb.Send("</tr></table>")
        sb.Send(component.endForm)

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Lists the current portal's postcards, ordered by DateAdded and then CatID, using the same
    ''' paging as the category list. The date and the image path both link to ViewPostcard, and the
    ''' checked CardIDs feed the DeletePostcards action.
    ''' </summary>
    Public Function ADM_Postcards_Manage() As String

        Dim sb As New StringBlock
        Dim action As String
        Dim recPerPage As Integer = 0
        Dim pageCount As Integer = 0
        Dim pagenum As Integer = 0
        Dim start As Integer
        Dim finish As Integer
        Dim rs_count As Integer
        Dim i As Integer
        Dim ending As Integer
        Dim SpName As String = ""
        Dim EditLink As String = ""
        Dim titlearray As New ArrayList
        Dim SQLarray As New ArrayList

        Dim rs As New DataSet
        rs = control.ExecuteSQL(1, "SELECT PC.*," & component.Upload_SQL_Select("PC.CardID", GetModuleID, "1") & " FROM PostCards AS PC WHERE PC.PortalID='" & component.intPortalID & "' ORDER BY PC.DateAdded,PC.CatID")

        If rs.Tables(0).Rows.Count = 0 Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("There have been no postcards created.") & "</p>")
        Else
            sb.Send(component.startForm("/cwadmin/admpostcards.aspx?PortalID=" & component.intPortalID & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID", True)), "frmPostcards"))
            sb.Send(component.insHidden("Page", component.Request("Page", True)))

            titlearray.Add("Delete postcards")
            SQLarray.Add("DeletePostcards")
            sb.Send(component.drawFilterTable(titlearray, SQLarray, "frmPostcards"))

            sb.Send(component.startTable(GetModuleID))
            sb.Send(component.drawTitleBar("Manage Postcards", "3"))

            sb.Send(component.startRow(0))
            sb.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            sb.Send(component.drawColumn(2, 0, "Date Posted"))
            sb.Send(component.drawColumn(3, 0, "Image URL"))
            sb.Send(component.endRow)

            pagenum = Val(component.Request("Page", True))
            recPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            rs_count = rs.Tables(0).Rows.Count
            pageCount = If(recPerPage > 0, CInt(rs_count / recPerPage), 0)

            If pagenum <= 1 Then
                start = 0
                pagenum = 1
            Else
                ' Same start formula as the category list: (pagenum - 1) * (recPerPage + 1).
                start = (pagenum * recPerPage) - recPerPage + (pagenum - 1)
            End If

            ending = start + recPerPage
            ' Same clamp as the category list: a short last page ends at rs_count - 1.
            If rs_count < ending Then ending = rs_count - 1

            i = 1
            For columns = start To ending
                If rs.Tables(0).Rows.Count = columns Then Exit For
                i += 1

                EditLink = "/cwadmin/admpostcards.aspx?DoAction=ViewPostcard&CardID=" & component.openNull(rs.Tables(0).Rows(columns).Item("CardID")) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID

                sb.Send(component.startRow(i))
                sb.Send(component.drawColumn(1, i, component.insCheckbox("CardID", component.openNull(rs.Tables(0).Rows(columns).Item("CardID"))), False))
                sb.Send(component.drawColumn(2, i, component.openNull(rs.Tables(0).Rows(columns).Item("DateAdded")), False, , , EditLink, , , , True))
                ' The displayed image path is the ImageDir value followed directly by the stored
                ' FileName.
                sb.Send(component.drawColumn(3, i, component.GetDirValue("ImageDir", True) & component.openNull(rs.Tables(0).Rows(columns).Item("FileName")), False, , , EditLink, , , , True))
                sb.Send(component.endRow)
            Next

            sb.Send(component.endTable)
            sb.Send(component.endForm)

            ' Builds the pager from the total row count, the reduced recPerPage and the current
            ' page, with links back to this admin page for the portal.
            sb.Send(component.PageList(rs_count, recPerPage, pagenum, "/cwadmin/admpostcards.aspx?PortalID=" & component.intPortalID & "&"))
        End If
        rs.Dispose()

        Return sb.HTMLsource

    End Function

    ''' <summary>
    ''' Shows the admin-size image for the requested CardID, found through Upload_Open_File, with a
    ''' Go Back button that returns through browser history.
    ''' </summary>
    Public Function ADM_Postcards_View() As String

        Dim sb As New StringBlock

        sb.Send("<p align=""center"">" & component.LoadImage(component.Upload_Open_File(component.Request("CardID", True), GetModuleID), GetModuleID, 1) & "</p>")
        sb.Send("<p align=""center"">" & component.InsButton("Go Back", "javascript:history.back(1)") & "</p>")

        Return sb.HTMLsource

    End Function

End Class
