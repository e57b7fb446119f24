Imports System.Data

''' <summary>
''' Renders the public Speaker's Bureau pages and the admin pages for speakers, topics and speeches
''' as HTML strings built in a StringBlock. Every query and delete filters on component.intPortalID,
''' so each portal works only on its own Speakers, SpeakTopics and SpeakSpeeches rows. The public
''' pages start with USR_Main_Top, whose forms send TopicID, SpeakerID or DoAction=Search back to
''' speaker.aspx, and the matching function reads those values on the next request.
''' </summary>
Public Class clsSpeakers

    ''' <summary>
    ''' Runs the SQL for every method: ExecuteSQL is called with 1 where a DataSet is read through
    ''' Tables(0), and with 0 for the DELETE statements.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Gives every method its request values, language text, HTML helpers and settings, and its
    ''' intPortalID is part of each query.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Module number passed to the upload save, Upload_SQL_Select, LoadImage, the admin table and
    ''' the AdminEmailAddress setup lookup. Because of this, a photo saved in
    ''' ADM_Speakers_Speakers_Save is found again under the same value.
    ''' </summary>
    Private Const GetModuleID As Long = 50

#Region "Public Funtions"

    ''' <summary>
    ''' Builds the public landing page under the shared header from USR_Main_Top. The TopicID and
    ''' SpeakerID blocks are independent, so a request carrying both shows the topic's speech list
    ''' followed by the speaker's profile. A request with neither shows only the header and an empty
    ''' table.
    ''' </summary>
    Public Function USR_Speaker_Main() As String
        Dim sOut As New StringBlock
        Dim Speaker As DataSet
        Dim topics As DataSet
        Dim row As DataRow
        Dim topicrow As DataRow

        sOut.Send(USR_Main_Top())

        Speaker = New DataSet

        sOut.Send("<table width=""90%"" border=""0"" align=""center"">")
        ' The topic dropdown's placeholder option posts "0", which is not empty, so choosing it
        ' still runs this block with TopicID '0'.
        If component.Request("TopicID", True) <> "" Then

            sOut.Send("<tr>")
            sOut.Send("<td>")

            ' Each speech row links to speaker.aspx by its SpeakerID, with the speech subject as
            ' the link text, so the list leads to the speaker who gives the speech rather than to
            ' the speech itself.
            Speaker = control.ExecuteSQL(1, "SELECT * FROM SpeakSpeeches WHERE TopicID='" & component.FixWord(component.Request("TopicID", True)) & "' AND PortalID='" & component.intPortalID & "'")
            For Each row In Speaker.Tables(0).Rows
                sOut.Send(component.insHref("speaker.aspx?SpeakerID=" & component.openNull(row("SpeakerID"), False), component.openNull(row("Subject"), False), "", False, "", "", "", "", "", True, "") & "<br/>")
            Next

            Speaker.Dispose()

            sOut.Send("</td>")
            sOut.Send("</tr>")
        End If

        ' This condition is tested twice: the first block only adds the header row, and the second
        ' adds the profile itself.
        If component.Request("SpeakerID", True) <> "" Then
            sOut.Send("<tr>")
            sOut.Send("<td class=""TableHeader""><b>" & component.LangText("Speakers", True) & "</b></td>")
            sOut.Send("</tr>")
        End If

        If component.Request("SpeakerID", True) <> "" Then
            sOut.Send("<tr>")
            sOut.Send("<td>")
            ' Upload_SQL_Select adds a FileName column to SELECT SP.*, so the speaker's photo name
            ' comes back in the same row as the speaker fields and is read below with openNull.
            Speaker = control.ExecuteSQL(1, "SELECT SP.*," & _
                component.Upload_SQL_Select("SP.SpeakerID", GetModuleID, "1", "FileName", "") & " FROM Speakers AS SP WHERE SP.SpeakerID='" & _
                component.FixWord(component.Request("SpeakerID", True)) & "' AND SP.PortalID='" & component.intPortalID & "'")
            ' When no speaker matches the id for this portal, the outer row and cell are still
            ' written but left empty.
            If Speaker.Tables(0).Rows.Count > 0 Then
                sOut.Send("<table width=""95%"" border=""0"" align=""center""><tr>")
                sOut.Send("<td valign=""top"">")
                ' The image is only loaded when FileName is non-empty, so speakers without an
                ' uploaded photo show text only. The "left" argument places the image beside the
                ' name and bio.
                If component.openNull(Speaker.Tables(0).Rows(0)("FileName"), False) <> "" Then
                    sOut.Send(component.LoadImage(component.openNull(Speaker.Tables(0).Rows(0)("FileName"), False), GetModuleID, 1, False, "left", ""))
                End If

                topics = New DataSet

                ' Title, names and Cred are joined with single spaces, so an empty Title leaves a
                ' leading space. For example, "", "Ann", "Lee" and "PhD" render " Ann Lee PhD".
                sOut.Send("<b>" & component.openNull(Speaker.Tables(0).Rows(0)("Title"), False) & " " & component.openNull(Speaker.Tables(0).Rows(0)("FirstName"), False) & " " & component.openNull(Speaker.Tables(0).Rows(0)("LastName"), False) & " " & component.openNull(Speaker.Tables(0).Rows(0)("Cred"), False) & "</b>" & "<br/><br/>")
                ' Lists every subject the speaker has in SpeakSpeeches across all topics, because
                ' the query filters only on SpeakerID and portal, not on the topic chosen in the
                ' dropdown.
                topics = control.ExecuteSQL(1, "SELECT * FROM SpeakSpeeches WHERE SpeakerID='" & component.FixWord(component.Request("SpeakerID", True)) & "' AND PortalID='" & component.intPortalID & "'")
                For Each topicrow In topics.Tables(0).Rows
                    sOut.Send("<b>" & component.LangText("Subject", True) & "</b> " & component.openNull(topicrow("Subject"), False) & "<br/>")
                Next

                topics.Dispose()

                ' The request link carries DoAction=Request and this SpeakerID, and
                ' USR_Speaker_Request reads that id to build the booking form.
                sOut.Send("<br/>" & component.openNull(Speaker.Tables(0).Rows(0)("Bio"), False) & "<br/><br/>" & component.insHref("speaker.aspx?DoAction=Request&SpeakerID=" & component.openNull(Speaker.Tables(0).Rows(0)("SpeakerID"), False), "Request this Speaker", "", True, "", "", "", "", "", True, "") & "</td>")
                sOut.Send("</tr></table>")
            End If

            Speaker.Dispose()

            sOut.Send("</td>")
            sOut.Send("</tr>")
        End If

        sOut.Send("</table>")

        USR_Speaker_Main = sOut.HTMLsource()

    End Function

    'Request the selected  speaker
    Public Function USR_Speaker_Request() As String
        ' Builds the booking form for the speaker named by SpeakerID. The form is only offered
        ' when the speaker has at least one speech, because its Subject dropdown is filled from
        ' those speeches. Otherwise an error and a history.back link are returned.
        Dim sOut As New StringBlock
        Dim Speaker As New DataSet
        Dim speakers As DataSet
        Dim row As DataRow

        Speaker = control.ExecuteSQL(1, "SELECT * FROM SpeakSpeeches WHERE SpeakerID='" & component.FixWord(component.Request("SpeakerID", True)) & "' AND PortalID='" & component.intPortalID & "'")

        If Speaker.Tables(0).Rows.Count = 0 Then
            sOut.Send("<p class=""errorMsg"">" & component.LangText("This speaker currently does not have any subjects.", True) & "</p>")
            sOut.Send("<p>" & component.insHref("javascript:history.back(1)", "Go Back", "", True, "", "", "", "", "", True, "") & "</p>")
        Else

            ' Binds the date picker both to the SpeakerDate text box and to the calendar icon with
            ' id imgSpeakerDate emitted further down, using the format from GetDateFormat.
            ' Event.observe defers the setup to window load, so both elements exist when
            ' Calendar.setup runs.
            sOut.Send("<script type=""text/javascript"" language=""JavaScript"">")
            sOut.Send("function setupCalendars()")
            sOut.Send("{")
            sOut.Send("Calendar.setup({dateField: '" & "SpeakerDate" & "',triggerElement: '" & "SpeakerDate" & "',dateFormat: '" & component.GetDateFormat & "'})")
            sOut.Send("Calendar.setup({dateField: '" & "SpeakerDate" & "',triggerElement: '" & "imgSpeakerDate" & "',dateFormat: '" & component.GetDateFormat & "'})")
            sOut.Send("}")
            sOut.Send("Event.observe(window, 'load', function() { setupCalendars() })")
            sOut.Send("</script>")


            speakers = New DataSet
            ' The form posts to DoAction=SendRequest, which USR_Speaker_send_Request handles. The
            ' button below submits document.frmRequest, so the form opened here has to carry that
            ' name.
            sOut.Send(component.startFieldset("speaker.aspx?DoAction=SendRequest", "Request a Speaker", "Request", True, False, "", True, ""))

            ' The speaker's name and address go into the hidden fields SpeakerName and
            ' SpeakerEmail, so the send step can build the message and choose the recipient. If
            ' the speaker row is missing, neither hidden field is written.
            speakers = control.ExecuteSQL(1, "SELECT * FROM Speakers WHERE SpeakerID='" & component.FixWord(component.Request("SpeakerID", True)) & "' AND PortalID='" & component.intPortalID & "'")
            If speakers.Tables(0).Rows.Count > 0 Then
                sOut.Send(component.makeLabel("Speaker's Name", False, True, False, False, "", "", ""))
                sOut.Send(component.openNull(speakers.Tables(0).Rows(0)("FirstName"), False) & " " & component.openNull(speakers.Tables(0).Rows(0)("LastName"), False) & "<br/>")
                sOut.Send(component.insHidden("SpeakerName", component.openNull(speakers.Tables(0).Rows(0)("FirstName"), False) & " " & component.openNull(speakers.Tables(0).Rows(0)("LastName"), False), ""))
                sOut.Send(component.insHidden("SpeakerEmail", component.openNull(speakers.Tables(0).Rows(0)("EmailAddress"), False), ""))
            End If

            speakers.Dispose()

            sOut.Send(component.makeLabel("Full Name", False, True, False, False, "", "", ""))
            sOut.Send(component.insTextbox("FirstName", "124", "100", "", "Textbox", "", "", "", "", "") & " " & component.insTextbox("LastName", "124", "100", "", "Textbox", "", "", "", "", "") & "<br/>")

            ' Queries the speeches again to fill the Subject dropdown. Each option's value is the
            ' subject text itself, so the send step receives the words, not a SpeechID.
            speakers = control.ExecuteSQL(1, "SELECT * FROM SpeakSpeeches WHERE SpeakerID='" & component.FixWord(component.Request("SpeakerID", True)) & "' AND PortalID='" & component.intPortalID & "'")
            If speakers.Tables(0).Rows.Count > 0 Then
                sOut.Send(component.makeLabel("Select Subject", False, True, False, False, "", "", ""))
                sOut.Send("<select name=""Subject"" class=""Dropdown"" style=""width:250px"">")
                For Each row In speakers.Tables(0).Rows
                    sOut.Send("<option value=""" & component.openNull(row("Subject"), False) & """>" & component.openNull(row("Subject"), False) & "</option>")
                Next

                sOut.Send("</select><br/>")
            End If

            speakers.Dispose()
            sOut.Send(component.makeLabel("Organization Name", False, True, False, False, "", "", ""))
            sOut.Send(component.insTextbox("OrganizationName", "250", "100", "", "Textbox", "", "", "", "", "") & "<br/>")

            sOut.Send(component.makeLabel("Street Address", False, True, False, False, "", "", ""))
            sOut.Send(component.insTextbox("StreetAddress", "250", "100", "", "Textbox", "", "", "", "", "") & "<br/>")

            sOut.Send(component.makeLabel("City, State, Zip", False, True, False, False, "", "", ""))
            ' The third insTextbox argument caps State at 2 characters and ZipCode at 10, while
            ' the other boxes here allow 100.
            sOut.Send(component.insTextbox("City", "110", "100", "", "Textbox", "", "", "", "", "") & " " & component.insTextbox("State", "30", "2", "", "Textbox", "", "", "", "", "") & " " & component.insTextbox("ZipCode", "100", "10", "", "Textbox", "", "", "", "", "") & "<br/>")

            sOut.Send(component.makeLabel("Phone Number", False, True, False, False, "", "", ""))
            sOut.Send(component.insTextbox("PhoneNumber", "250", "100", "", "Textbox", "", "", "", "", "") & "<br/>")

            sOut.Send(component.makeLabel("Email Address", False, True, False, False, "", "", ""))
            sOut.Send(component.insTextbox("EmailAddress", "250", "100", "", "Textbox", "", "", "", "", "") & "<br/>")
            sOut.Send(component.makeLabel("Date for Speaker", False, True, False, False, "", "", ""))
            sOut.Send(component.insTextbox("SpeakerDate", "100", "10", "", "Textbox", "", "", "", "", "") & " " & _
                      component.insImage("/images/admin/calendar.gif", "Select Date", "", "", True, "imgSpeakerDate", "") & "<br/>")

            sOut.Send(component.makeLabel("Time for Speaker", False, True, False, False, "", "", ""))
            sOut.Send(component.insTextbox("SpeakerTime", "100", "10", "", "Textbox", "", "", "", "", "") & "<br/>")

            ' The button submits the form directly rather than through a Verify function, so no
            ' field is checked in the browser before posting.
            sOut.Send("<div class=""fieldsetButton"">" & component.InsButton("Send Request", "javascript:document.frmRequest.submit()", "", "", "", "", "") & "</div>")
            sOut.Send(component.endFieldset)

        End If

        Speaker.Dispose()

        USR_Speaker_Request = sOut.HTMLsource()
    End Function

    'Request the selected  speaker
    Public Function USR_Speaker_send_Request() As String
        ' Builds and mails the booking request posted by the USR_Speaker_Request form, then
        ' returns a success paragraph.
        Dim message As String
        Dim emailaddress As String = ""

        message = ""

        ' Unlike the rest of this class, the values travel as the parameters @p0 and @p1. The
        ' posted SpeakerEmail only becomes the recipient if the same address exists in Speakers
        ' for this portal.
        Dim speakers As DataSet = control.ExecuteSQL(1, "SELECT EmailAddress FROM Speakers WHERE EmailAddress=@p0 AND PortalID=@p1", component.Request("SpeakerEmail", True), component.intPortalID)
        If component.Request("SpeakerEmail", True) <> "" And speakers.Tables(0).Rows.Count > 0 Then
            emailaddress = component.openNull(speakers.Tables(0).Rows(0)("EmailAddress"), False)
        Else
            emailaddress = component.Setup(GetModuleID, "AdminEmailAddress")
        End If
        speakers.Dispose()

        ' The body is HTML with <br/> between lines. Labels go through LangText, except the
        ' literal "Speaker Name", and posted values are inserted as they arrived.
        message = "Speaker Name: " & component.Request("SpeakerName", True) & "<br/>"
        message = message & component.LangText("Subject", True) & " " & component.Request("Subject", True) & "<br/>"
        message = message & component.LangText("User Information", True) & "<br/>"
        message = message & component.LangText("Full Name", True) & " " & component.Request("FirstName", True) & " " & component.Request("LastName", True) & "<br/>"
        message = message & component.LangText("Organization Name", True) & " " & component.Request("OrganizationName", True) & "<br/>"
        message = message & component.LangText("Street Address", True) & " " & component.Request("StreetAddress", True) & "<br/>"
        message = message & component.LangText("City, State/Province, Zip", True) & " " & component.Request("City", True) & ", " & component.Request("State", True) & " " & component.Request("ZipCode", True) & "<br/>"
        message = message & component.LangText("Phone Number", True) & " " & component.Request("PhoneNumber", True) & "<br/>"
        message = message & component.LangText("Email Address", True) & " " & component.Request("EmailAddress", True) & "<br/>"
        message = message & component.LangText("Date for Speaker", True) & " " & component.Request("SpeakerDate", True) & "<br/>"
        message = message & component.LangText("Time for Speaker", True) & " " & component.Request("SpeakerTime", True)

        ' The requester's posted EmailAddress is passed in both the second and third positions,
        ' and the subject is the translated notice text.
        component.Send_Email(emailaddress, component.Request("EmailAddress", True), component.Request("EmailAddress", True), component.LangText("A user has requested a Speaker", True), message, "")

        USR_Speaker_send_Request = "<p class=""successMsg"">" & component.LangText("Your request for a speaker has been sent successfully", True) & "</p>"

    End Function

    'Perform a basic search
    Public Function USR_Speaker_Search() As String
        ' Runs the keyword search posted by the search form in USR_Main_Top and shows one page of
        ' results as numbered links, followed by a PageList.
        Dim sOut As New StringBlock
        Dim Topic As DataSet
        Dim CurrentCounter As Integer = 0
        Dim StartCounter As Integer = 0
        Dim intCounter As Long = 0
        Dim LoopCounter As Integer = 0
        Dim PageCounter As Integer
        Dim PageCount As Integer = 0
        Dim RecPerAPage As Integer = 0
        Dim TotalRec As Integer = 0

        sOut.Send(USR_Main_Top())

        sOut.Send("<table width=""90%"" border=""0"" align=""center"">")
        sOut.Send("<tr>")
        sOut.Send("<td class=""TableHeader"" colspan=""2""><b>" & component.LangText("Search Results", True) & "</b></td>")
        sOut.Send("</tr><tr>")
        sOut.Send("<td colspan=""2"">")
        If component.Request("DoAction", True) = "Search" Then
            Topic = New DataSet
            ' SearchFor picks the table: "Topic" matches TopicName, and "Speaker" matches
            ' FirstName, LastName or Bio. Any other value, including the "Subjects" radio button,
            ' matches SpeakSpeeches.Subject. The loop below tests the same values to pick the link
            ' format, so both tests must stay in step.
            If component.Request("SearchFor", True) = "Topic" Then
                Topic = control.ExecuteSQL(1, "SELECT * FROM SpeakTopics WHERE TopicName LIKE '%" & component.FixWord(component.Request("Search", True)) & "%' AND PortalID='" & component.intPortalID & "' ORDER BY TopicName")
            ElseIf component.Request("SearchFor", True) = "Speaker" Then
                Topic = control.ExecuteSQL(1, "SELECT * FROM Speakers WHERE (FirstName LIKE '%" & component.FixWord(component.Request("Search", True)) & "%' OR LastName LIKE '%" & _
                                        component.FixWord(component.Request("Search", True)) & "%' OR Bio LIKE '%" & component.FixWord(component.Request("Search", True)) & "%') AND PortalID='" & component.intPortalID & "' ORDER BY LastName")
            Else
                Topic = control.ExecuteSQL(1, "SELECT * FROM SpeakSpeeches WHERE Subject LIKE '%" & component.FixWord(component.Request("Search", True)) & "%' AND PortalID='" & component.intPortalID & "' ORDER BY Subject")
            End If


            ' Val turns a missing or non-numeric Page into 0, which the next test treats as page
            ' 1.
            CurrentCounter = Val(component.Request("Page", True))
            ' RecPerAPage holds the page size minus one, which is the offset of a page's last row
            ' from its first. A setting of 10 gives 9.
            RecPerAPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            TotalRec = Topic.Tables(0).Rows.Count
            ' Ceiling division by the true page size: 25 records with RecPerAPage 9 give (25+9)\10
            ' = 3 pages. The check avoids dividing by zero when the setting is missing or zero,
            ' and in that case PageCount equals TotalRec.
            PageCount = If(RecPerAPage >= 0, (TotalRec + RecPerAPage) \ (RecPerAPage + 1), TotalRec)


            If CurrentCounter <= 1 Then
                StartCounter = 0
                CurrentCounter = 1
            Else
                ' Equals (CurrentCounter-1)*(RecPerAPage+1), so page 3 with RecPerAPage 9 starts
                ' at row 20.
                StartCounter = (CurrentCounter * RecPerAPage) - RecPerAPage + (CurrentCounter - 1)
            End If

            ' This is the page's inclusive last row index, 20+9 = 29. When fewer rows exist it is
            ' lowered to TotalRec-1, for example 24 for 25 records.
            PageCounter = StartCounter + RecPerAPage

            If TotalRec < PageCounter Then
                PageCounter = TotalRec - 1
            End If

            If Topic.Tables(0).Rows.Count > 0 Then

                If CurrentCounter = 0 Then
                    CurrentCounter = 1
                End If
                If PageCount = 0 Then
                    PageCount = 1
                End If

                sOut.Send("<p>")
                sOut.Send("<b>" & component.LangText("Page", True) & "</b> " & CurrentCounter & " of " & PageCount & "<br/>")
                sOut.Send("<b>" & component.LangText("Records Found", True) & "</b> " & TotalRec & "<br/>")
                ' The search term is HTML-encoded before it is shown here.
                sOut.Send("<b>" & component.LangText("Search Results for", True) & "</b> " & System.Web.HttpUtility.HtmlEncode(component.Request("Search", True)))
                sOut.Send("</p>")

                For LoopCounter = StartCounter To PageCounter
                    ' This exit is needed because the clamp above only applies when TotalRec is
                    ' below PageCounter. With exactly 29 records, page 3 keeps PageCounter at 29,
                    ' and this line stops at index 29 before reading past the last row.
                    If Topic.Tables(0).Rows.Count = LoopCounter Then Exit For
                    ' intCounter starts at 0 on every request, so result numbering restarts at 1
                    ' on each page.
                    intCounter = intCounter + 1
                    sOut.Send("<p>")
                    If component.Request("SearchFor", True) = "Topic" Then
                        ' Topic hits link back with TopicID, so the landing page lists that
                        ' topic's speeches. Speaker hits and subject hits both link by SpeakerID
                        ' to the profile.
                        sOut.Send(intCounter & ") <b>" & component.insHref("speaker.aspx?TopicID=" & component.openNull(Topic.Tables(0).Rows(LoopCounter)("TopicID"), False), component.openNull(Topic.Tables(0).Rows(LoopCounter)("TopicName"), False), "", False, "", "", "", "", "", True, "") & "</b><br/>")
                    ElseIf component.Request("SearchFor", True) = "Speaker" Then
                        sOut.Send(intCounter & ") <b>" & component.insHref("speaker.aspx?SpeakerID=" & component.openNull(Topic.Tables(0).Rows(LoopCounter)("SpeakerID"), False), component.openNull(Topic.Tables(0).Rows(LoopCounter)("LastName"), False) & ", " & component.openNull(Topic.Tables(0).Rows(LoopCounter)("FirstName"), False), "", False, "", "", "", "", "", True, "") & "</b><br/>")
                    Else
                        sOut.Send(intCounter & ") <b>" & component.insHref("speaker.aspx?SpeakerID=" & component.openNull(Topic.Tables(0).Rows(LoopCounter)("SpeakerID"), False), component.openNull(Topic.Tables(0).Rows(LoopCounter)("Subject"), False), "", False, "", "", "", "", "", True, "") & "</b><br/>")
                    End If
                    sOut.Send("</p>")
                Next

                ' The paging base URL repeats DoAction, SearchFor and Search, URL-encoded and
                ' ending in "&". PageList receives the same RecPerAPage (page size minus one) that
                ' drives the slicing above.
                sOut.Send(component.PageList(TotalRec, RecPerAPage, CurrentCounter, "speaker.aspx?DoAction=Search&SearchFor=" & clsEncoding.UrlEncode(component.Request("SearchFor", True)) & "&Search=" & clsEncoding.UrlEncode(component.Request("Search", True)) & "&", ""))

            Else
                sOut.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.", True) & "</p>")
            End If

            Topic.Dispose()

        Else
            sOut.Send("<p align=""center""><b>" & component.LangText("Please enter a keyword to search our site.", True) & "</p>")

        End If

        sOut.Send("</td>")
        sOut.Send("</tr></table>")

        USR_Speaker_Search = sOut.HTMLsource()
    End Function

    ''' <summary>
    ''' Builds the header shared by the public pages: three GET forms to speaker.aspx (topic
    ''' dropdown, speaker dropdown and keyword search), plus the requested topic's name as a
    ''' heading. The dropdowns submit on change through document.Topics and document.Speakers, so
    ''' the names passed to startForm must match.
    ''' </summary>
    Public Function USR_Main_Top() As String
        Dim sOut As New StringBlock
        Dim topics As DataSet
        Dim row As DataRow
        Dim Speaker As DataRow

        sOut.Send(component.startForm("speaker.aspx", "Topics", "get", False, "", ""))
        sOut.Send(component.drawHeading("Speaker's Bureau", True))

        topics = New DataSet
        ' When the portal has no topics the dropdown is skipped, but the form is still opened and
        ' closed.
        topics = control.ExecuteSQL(1, "SELECT * FROM SpeakTopics WHERE PortalID='" & component.intPortalID & "' ORDER BY TopicName")
        If topics.Tables(0).Rows.Count > 0 Then
            sOut.Send("<select name=""TopicID"" onchange=""document.Topics.submit()"" class=""Dropdown"">")
            sOut.Send("<option value=""0"">------------- " & component.LangText("Select a Topic", True) & " -------------</option>")
            For Each row In topics.Tables(0).Rows
                ' Comparing with the requested id marks the current choice as selected, so the
                ' dropdown keeps showing it after its own submit reloads the page.
                If CStr(row("TopicID")) = component.Request("TopicID", True) Then
                    sOut.Send("<option value=""" & component.openNull(row("TopicID"), False) & """ selected=""selected"">" & component.openNull(row("TopicName"), False) & "</option>")
                Else
                    sOut.Send("<option value=""" & component.openNull(row("TopicID"), False) & """>" & component.openNull(row("TopicName"), False) & "</option>")
                End If
            Next

            sOut.Send("</select>")
        End If

        topics.Dispose()

        sOut.Send(component.endForm)

        sOut.Send(component.startForm("speaker.aspx", "Speakers", "get", False, "", ""))

        ' The topics variable is reused for the speaker query after the topic set is disposed.
        topics = control.ExecuteSQL(1, "SELECT * FROM Speakers WHERE PortalID='" & component.intPortalID & "' ORDER BY LastName")
        If topics.Tables(0).Rows.Count > 0 Then
            sOut.Send("<select name=""SpeakerID"" onchange=""document.Speakers.submit()"" class=""Dropdown"">")
            sOut.Send("<option value=""0"">------------- " & component.LangText("Select a Speaker", True) & " -------------</option>")
            For Each Speaker In topics.Tables(0).Rows
                If CStr(Speaker("SpeakerID")) = component.Request("SpeakerID", True) Then
                    sOut.Send("<option value=""" & component.openNull(Speaker("SpeakerID"), False) & """ selected=""selected"">" & component.openNull(Speaker("LastName"), False) & " " & component.openNull(Speaker("FirstName"), False) & "</option>")
                Else
                    sOut.Send("<option value=""" & component.openNull(Speaker("SpeakerID"), False) & """>" & component.openNull(Speaker("LastName"), False) & " " & component.openNull(Speaker("FirstName"), False) & "</option>")
                End If
            Next

            sOut.Send("</select>")
        End If

        topics.Dispose()

        sOut.Send(component.endForm)

        sOut.Send(component.startForm("speaker.aspx", "frmSpeakerSearch", "get", False, "", ""))
        ' The hidden DoAction=Search is what makes USR_Speaker_Search run a query. Without it, the
        ' search page only shows the prompt.
        sOut.Send(component.insHidden("DoAction", "Search", ""))
        ' The search box is refilled with the previous term taken from the request.
        sOut.Send("<p align=""center"">" & component.LangText("Search", True) & " " & component.insTextbox("Search", "150", "200", component.Request("Search", True), "Textbox", "", "", "", "", "") & " " & component.InsButton("Go", "javascript:document.frmSpeakerSearch.submit()", "", "", "", "", "") & "</p>")
        ' "Topic" is checked when SearchFor is "Topic" or absent, so a first visit defaults to
        ' topic search. The other two buttons carry a leading space in their checked text.
        sOut.Send(component.insRadio("SearchFor", "Topic", IIf(component.Request("SearchFor", True) = "Topic" Or component.Request("SearchFor", True) = "", "checked=""checked""", ""), "") & " " & _
                  component.LangText("Topic", True) & " " & _
                  component.insRadio("SearchFor", "Speaker", IIf(component.Request("SearchFor", True) = "Speaker", " checked=""checked""", ""), "") & " " & _
                  component.LangText("Speaker", True) & " " & _
                  component.insRadio("SearchFor", "Subjects", IIf(component.Request("SearchFor", True) = "Subjects", " checked=""checked""", ""), "") & " " & _
                  component.LangText("Subjects", True) & "</p>")

        sOut.Send(component.endForm)

        ' Shows the chosen topic's name as a heading under the forms. A TopicID of "0", or one not
        ' in this portal, finds no row and adds nothing.
        If component.Request("TopicID", True) <> "" Then
            topics = control.ExecuteSQL(1, "SELECT * FROM SpeakTopics WHERE TopicID='" & _
                component.FixWord(component.Request("TopicID", True)) & "' AND PortalID='" & component.intPortalID & "'")
            If topics.Tables(0).Rows.Count > 0 Then
                sOut.Send(component.drawHeading(component.openNull(topics.Tables(0).Rows(0)("TopicName"), False), False))
            End If

            topics.Dispose()
        End If

        USR_Main_Top = sOut.HTMLsource

    End Function

#End Region

#Region "Public Administration Funtions"
    'manage speakers
    Public Function ADM_Speakers_Speakers() As String
        ' Admin list of the portal's speakers, one page at a time, with a checkbox per row and a
        ' filter table whose only action, DeleteSpeakers, is posted as DoAction. Each checkbox is
        ' named SpeakerID, so the checked ids post as one comma-separated SpeakerID value.
        Dim sOut As New StringBlock
        Dim CurrentCounter As Integer = 0
        Dim StartCounter As Integer = 0
        Dim intCounter As Integer = 0
        Dim LoopCounter As Integer = 0
        Dim PageCounter As Integer
        Dim PageCount As Integer = 0
        Dim RecPerAPage As Integer = 0
        Dim TotalRec As Integer = 0
        Dim ModifyURL As String = ""
        Dim captions As New ArrayList
        Dim actions As New ArrayList
        Dim speakers As DataSet

        speakers = control.ExecuteSQL(1, "SELECT * FROM Speakers WHERE PortalID='" & component.intPortalID & "' ORDER BY LastName")
        If speakers.Tables(0).Rows.Count = 0 Then
            sOut.Send("<p class=""errorMsg"">" & component.LangText("There have been no speakers created.", True) & "</p>")

        Else

            sOut.Send(component.startForm("/cwadmin/admspeakers.aspx?PortalID=" & component.intPortalID, "frmSpeakers", "post", False, "", ""))
            ' The current Page goes back in the post so the list can return to the same page after
            ' the action.
            sOut.Send(component.insHidden("Page", component.Request("Page", True), ""))

            captions.Add("Delete speakers")
            actions.Add("DeleteSpeakers")

            sOut.Send(component.drawFilterTable(captions, actions, "frmSpeakers", False, "DoAction"))

            sOut.Send(component.startTable(GetModuleID))
            sOut.Send(component.drawTitleBar("Manage Speakers", "2", "", True, "", True))
            sOut.Send(component.startRow(0, "", ""))
            sOut.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            sOut.Send(component.drawColumn(2, 0, "Speaker Name", True, "", 0, "", "", "", "", True, "", "", ""))
            sOut.Send(component.endRow)

            CurrentCounter = Val(component.Request("Page", True))
            ' Uses the same paging scheme as USR_Speaker_Search. RecPerAPage is the page size
            ' minus one, page n starts at (n-1)*(RecPerAPage+1), and PageCounter is the inclusive
            ' last index, clamped to TotalRec-1.
            RecPerAPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            TotalRec = speakers.Tables(0).Rows.Count
            PageCount = If(RecPerAPage > 0, TotalRec / RecPerAPage, 0)
            If TotalRec Mod 20 <> 0 Then
                PageCount = PageCount
            End If
            If CurrentCounter <= 1 Then
                StartCounter = 0
                CurrentCounter = 1
            Else
                StartCounter = (CurrentCounter * RecPerAPage) - RecPerAPage + (CurrentCounter - 1)
            End If

            PageCounter = StartCounter + RecPerAPage

            If TotalRec < PageCounter Then
                PageCounter = TotalRec - 1
            End If

            ' Data rows get indices starting at 2, because intCounter is incremented before each
            ' use, while the header row uses 0.
            intCounter = 1

            For LoopCounter = StartCounter To PageCounter
                ' Stops before reading a row that does not exist when TotalRec equals the
                ' unclamped PageCounter.
                If speakers.Tables(0).Rows.Count = LoopCounter Then Exit For
                intCounter = intCounter + 1
                ' The edit link keeps the URL-encoded Page, which ADM_Speakers_Speakers_Modify
                ' writes into its hidden Page field.
                ModifyURL = "/cwadmin/admspeakers.aspx?DoAction=ModifySpeaker&SpeakerID=" & component.openNull(speakers.Tables(0).Rows(LoopCounter)("SpeakerID"), False) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID

                sOut.Send(component.startRow(intCounter, "", ""))
                sOut.Send(component.drawColumn(1, intCounter, component.insCheckbox("SpeakerID", component.openNull(speakers.Tables(0).Rows(LoopCounter)("SpeakerID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                sOut.Send(component.drawColumn(2, intCounter, component.openNull(speakers.Tables(0).Rows(LoopCounter)("LastName"), False) & ", " & component.openNull(speakers.Tables(0).Rows(LoopCounter)("FirstName"), False), False, "", 0, ModifyURL, "", "", "", True, "", "", ""))
                sOut.Send(component.endRow)

            Next

            sOut.Send(component.endTable)
            sOut.Send(component.endForm)
            ' PageList gets a base URL ending in "&" and the same RecPerAPage used for slicing.
            sOut.Send(component.PageList(TotalRec, RecPerAPage, CurrentCounter, "/cwadmin/admspeakers.aspx?PortalID=" & component.intPortalID & "&", ""))

        End If

        speakers.Dispose()

        ADM_Speakers_Speakers = sOut.HTMLsource()
    End Function

    'manage topics
    Public Function ADM_Speakers_Topics() As String
        ' Admin list of the portal's topics, paged the same way as the speaker list. Checkboxes
        ' named TopicID post a comma-separated list with the DeleteTopics action, and
        ' ADM_Speakers_Topic_Delete splits it.
        Dim sOut As New StringBlock
        Dim CurrentCounter As Integer = 0
        Dim StartCounter As Integer = 0
        Dim intCounter As Integer = 0
        Dim LoopCounter As Integer = 0
        Dim PageCounter As Integer
        Dim PageCount As Integer = 0
        Dim RecPerAPage As Integer = 0
        Dim TotalRec As Integer = 0
        Dim ModifyURL As String = ""
        Dim captions As New ArrayList
        Dim actions As New ArrayList
        Dim topics As New DataSet

        topics = control.ExecuteSQL(1, "SELECT * FROM SpeakTopics WHERE PortalID='" & component.intPortalID & "' ORDER BY TopicName")
        If topics.Tables(0).Rows.Count = 0 Then
            sOut.Send("<p class=""errorMsg"">" & component.LangText("There have been no topics created.", True) & "</p>")

        Else

            sOut.Send(component.startForm("/cwadmin/admspeakers.aspx?PortalID=" & component.intPortalID, "frmTopics", "post", False, "", ""))

            captions.Add("Delete topics")
            actions.Add("DeleteTopics")


            sOut.Send(component.drawFilterTable(captions, actions, "frmTopics", False, "DoAction"))

            sOut.Send(component.startTable(GetModuleID))
            sOut.Send(component.drawTitleBar("Manage Topics", "2", "", True, "", True))
            sOut.Send(component.startRow(0, "", ""))
            sOut.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            sOut.Send(component.drawColumn(2, 0, "Topic Name", True, "", 0, "", "", "", "", True, "", "", ""))
            sOut.Send(component.endRow)

            CurrentCounter = Val(component.Request("Page", True))
            RecPerAPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            TotalRec = topics.Tables(0).Rows.Count
            PageCount = If(RecPerAPage > 0, TotalRec / RecPerAPage, 0)
            If TotalRec Mod 20 <> 0 Then
                PageCount = PageCount
            End If
            If CurrentCounter <= 1 Then
                StartCounter = 0
                CurrentCounter = 1
            Else
                StartCounter = (CurrentCounter * RecPerAPage) - RecPerAPage + (CurrentCounter - 1)
            End If

            PageCounter = StartCounter + RecPerAPage

            If TotalRec < PageCounter Then
                PageCounter = TotalRec - 1
            End If

            intCounter = 1

            For LoopCounter = StartCounter To PageCounter
                If topics.Tables(0).Rows.Count = LoopCounter Then Exit For
                intCounter = intCounter + 1

                ' Unlike the speaker list, the edit link does not carry the current Page.
                ModifyURL = "/cwadmin/admspeakers.aspx?DoAction=ModifyTopic&TopicID=" & component.openNull(topics.Tables(0).Rows(LoopCounter)("TopicID"), False) & "&PortalID=" & component.intPortalID

                sOut.Send(component.startRow(intCounter, "", ""))
                sOut.Send(component.drawColumn(1, intCounter, component.insCheckbox("TopicID", component.openNull(topics.Tables(0).Rows(LoopCounter)("TopicID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                sOut.Send(component.drawColumn(2, intCounter, component.openNull(topics.Tables(0).Rows(LoopCounter)("TopicName"), False), False, "", 0, ModifyURL, "", "", "", True, "", "", ""))
                sOut.Send(component.endRow)

            Next

            sOut.Send(component.endTable)
            sOut.Send(component.endForm)
            ' The paging links include DoAction=ManageTopics, so moving between pages stays on the
            ' topic list.
            sOut.Send(component.PageList(TotalRec, RecPerAPage, CurrentCounter, "/cwadmin/admspeakers.aspx?DoAction=ManageTopics&PortalID=" & component.intPortalID & "&", ""))

        End If

        topics.Dispose()

        ADM_Speakers_Topics = sOut.HTMLsource()
    End Function

    'delete topic
    Public Sub ADM_Speakers_Topic_Delete()
        ' Removes each checked topic and every speech filed under it, both limited to the current
        ' portal. Speaker rows are left in place.
        Dim AllItems() As String
        Dim count As Integer

        ' TopicID arrives as a comma-separated list from the checkboxes, so "12,15" deletes two
        ' topics in two passes.
        AllItems = Split(component.Request("TopicID", True), ",")
        For count = 0 To UBound(AllItems)
            control.ExecuteSQL(0, "DELETE FROM SpeakTopics WHERE TopicID='" & component.FixWord(AllItems(count)) & "' AND PortalID='" & component.intPortalID & "'")
            ' Speeches are deleted by the same TopicID right after the topic row, so no
            ' SpeakSpeeches row of this portal keeps pointing at a deleted topic.
            control.ExecuteSQL(0, "DELETE FROM SpeakSpeeches WHERE TopicID='" & component.FixWord(AllItems(count)) & "' AND PortalID='" & component.intPortalID & "'")
        Next
    End Sub

    'save speaker
    Public Sub ADM_Speakers_Speakers_Save()
        ' Writes the speaker's fields and then records any uploaded photo under the same id.
        Dim strID As String = ""

        ' A posted SpeakerID is reused as the key. Without one, a new id is taken from
        ' modIdentity.GetIdentity before saving, so the record and the upload below share the same
        ' id.
        If component.Request("SpeakerID", True) <> "" Then
            strID = component.Request("SpeakerID", True)
        Else
            strID = modIdentity.GetIdentity()
        End If

        ' The comma list names the columns to write, matching the form fields of the same names in
        ' ADM_Speakers_Speakers_Modify. The last argument names SpeakerID and PortalID before the
        ' $$ marker and gives their values, strID and the portal, in the same order after it.
        component.UpdateRecord("FirstName,LastName,EmailAddress,Cred,Bio,Title", "Speakers", "SpeakerID", _
                               strID, "", "SpeakerID|%|PortalID|$$|" & strID & "|%|" & component.intPortalID)

        ' Runs after UpdateRecord with the same strID and module number, so the photo is stored
        ' against the speaker just saved, in the ImageDir upload directory.
        Call component.Upload_Save_Record(GetModuleID, strID, "ImageDir", "", "", "", "")
    End Sub

    'manage speakers
    Public Function ADM_Speakers_Speakers_Modify() As String
        ' Builds the add/edit form for one speaker. No SpeakerID, or one with no matching row in
        ' this portal, gives an empty "Add Speaker" form; otherwise the fields are prefilled.
        Dim sOut As New StringBlock
        Dim strTask As String = ""
        Dim FirstName As String = ""
        Dim LastName As String = ""
        Dim Email As String = ""
        Dim Cred As String = ""
        Dim Bio As String = ""
        Dim FileName As String = ""
        Dim DrString As String = ""
        Dim MrString As String = ""
        Dim MissString As String = ""
        Dim MrsString As String = ""
        Dim MsString As String = ""
        Dim speaker As New DataSet

        speaker = control.ExecuteSQL(1, "SELECT SP.*," & _
            component.Upload_SQL_Select("SP.SpeakerID", GetModuleID, "1", "FileName", "") & " FROM Speakers AS SP WHERE SP.SpeakerID='" & _
            component.FixWord(component.Request("SpeakerID", True)) & "' AND SP.PortalID='" & component.intPortalID & "'")
        If speaker.Tables(0).Rows.Count = 0 Then
            strTask = "Add Speaker"
        Else
            strTask = "Edit Speaker"
            FirstName = component.openNull(speaker.Tables(0).Rows(0)("FirstName"), False)
            LastName = component.openNull(speaker.Tables(0).Rows(0)("LastName"), False)
            Email = component.openNull(speaker.Tables(0).Rows(0)("EmailAddress"), False)
            Cred = component.openNull(speaker.Tables(0).Rows(0)("Cred"), False)
            Bio = component.openNull(speaker.Tables(0).Rows(0)("Bio"), False)
            ' FileName comes from the column added by Upload_SQL_Select, and below it decides
            ' whether the form offers an upload or shows the existing photo.
            FileName = component.openNull(speaker.Tables(0).Rows(0)("FileName"), False)
            ' Each known title sets the selected attribute on its option. A stored title outside
            ' these five leaves no option marked, so the first option, N/A, is shown.
            If component.openNull(speaker.Tables(0).Rows(0)("Title"), False) = "Dr." Then
                DrString = " selected=""selected"""
            End If
            If component.openNull(speaker.Tables(0).Rows(0)("Title"), False) = "Miss" Then
                MissString = " selected=""selected"""
            End If
            If component.openNull(speaker.Tables(0).Rows(0)("Title"), False) = "Mr." Then
                MrString = " selected=""selected"""
            End If
            If component.openNull(speaker.Tables(0).Rows(0)("Title"), False) = "Mrs." Then
                MrsString = " selected=""selected"""
            End If
            If component.openNull(speaker.Tables(0).Rows(0)("Title"), False) = "Ms." Then
                MsString = " selected=""selected"""
            End If
        End If

        speaker.Dispose()

        ' The START and END markers on the first and last Verify_Form calls bracket the checks of
        ' one client-side function named Verify, which the Save button calls. A new checked field
        ' must be placed between them.
        sOut.Send(component.Verify_Form("frmSpeaker", "FirstName", "First Name", "String", "START", "", "", "Verify", False, "1", False, True))
        sOut.Send(component.Verify_Form("frmSpeaker", "LastName", "Last Name", "String", "", "", "", "Verify", False, "1", False, True))
        sOut.Send(component.Verify_Form("frmSpeaker", "EmailAddress", "Email Address", "Email", "", "", "", "Verify", False, "1", False, True))
        sOut.Send(component.Verify_Form("frmSpeaker", "Cred", "Credentials", "String", "", "", "", "Verify", False, "1", False, True))
        sOut.Send(component.Verify_Form("frmSpeaker", "Bio", "Bio", "String", "END", "", "", "Verify", False, "1", False, True))

        ' Without a photo, the form posts to upload.aspx with the upload directory, a return
        ' PageName and the module number as hidden fields. With a photo, it posts straight to
        ' SaveSpeaker and has no file field, so a new picture can only be added after the old one
        ' is deleted.
        If FileName = "" Then
            sOut.Send(component.startFieldset("/cwadmin/upload.aspx?DoAction=SaveSpeaker&PortalID=" & component.intPortalID, strTask, "Speaker", True, True, "", True, ""))
            sOut.Send(component.insHidden("UploadDirectory", "ImageDir", ""))
            sOut.Send(component.insHidden("PageName", "/cwadmin/admspeakers.aspx", ""))
            sOut.Send(component.insHidden("ModuleID", CStr(GetModuleID), ""))
        Else
            sOut.Send(component.startFieldset("/cwadmin/admspeakers.aspx?DoAction=SaveSpeaker&PortalID=" & component.intPortalID, strTask, "Speaker", True, False, "", True, ""))
        End If

        ' Both hidden values echo the request: an empty SpeakerID makes the save take a new
        ' identity, and Page returns the list to where the user was.
        sOut.Send(component.insHidden("SpeakerID", component.Request("SpeakerID", True), ""))
        sOut.Send(component.insHidden("Page", component.Request("Page", True), ""))

        sOut.Send(component.makeLabel("First / Last Name", True, True, False, False, "", "", ""))
        sOut.Send(component.insTextbox("FirstName", "95", "50", FirstName, "Textbox", "", "", "", "", "") & " " & component.insTextbox("LastName", "95", "50", LastName, "Textbox", "", "", "", "", "") & "<br/>")

        sOut.Send(component.makeLabel("Title", False, True, False, False, "", "", ""))
        sOut.Send("<select name=""Title"" class=""Dropdown"">")
        sOut.Send("<option value="""">" & component.LangText("N/A", True) & "</option>")
        sOut.Send("<option value=""Dr.""" & DrString & ">" & component.LangText("Dr.", True) & "</option>")
        sOut.Send("<option value=""Miss""" & MissString & ">" & component.LangText("Miss", True) & "</option>")
        sOut.Send("<option value=""Mr.""" & MrString & ">" & component.LangText("Mr.", True) & "</option>")
        sOut.Send("<option value=""Mrs.""" & MrsString & ">" & component.LangText("Mrs.", True) & "</option>")
        sOut.Send("<option value=""Ms.""" & MsString & ">" & component.LangText("Ms.", True) & "</option>")
        sOut.Send("</select><br/>")

        sOut.Send(component.makeLabel("Email Address", True, True, False, False, "", "", ""))
        sOut.Send(component.insTextbox("EmailAddress", "200", "100", Email, "Textbox", "", "", "", "", "") & "<br/>")

        sOut.Send(component.makeLabel("Credentials", True, True, False, False, "", "", ""))
        sOut.Send(component.insTextbox("Cred", "200", "255", Cred, "Textbox", "", "", "", "", "") & "<br/>")

        sOut.Send(component.makeLabel("Bio", True, True, False, False, "", "", ""))
        sOut.Send(component.insTextarea("Bio", "200", "60", Bio, "") & "<br/>")

        If FileName = "" Then
            sOut.Send(component.makeLabel("Picture", False, True, False, False, "", "", ""))
            sOut.Send(component.insFileUpload("200", "FileName") & "<br/>")
        End If

        sOut.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))

        sOut.Send(component.endFieldset)

        If FileName <> "" Then
            ' The photo path is the ImageDir directory value followed by the stored file name. The
            ' Delete link sends DoAction=DeletePicture with the URL-encoded SpeakerID.
            sOut.Send("<p align=""center"">" & component.insImage(component.GetDirValue("ImageDir", True) & FileName, "Speaker Photo", "", "", True, "", ""))
            sOut.Send("<br/>" & component.insHref("/cwadmin/admspeakers.aspx?DoAction=DeletePicture&SpeakerID=" & clsEncoding.UrlEncode(component.Request("SpeakerID", True)) & "&PortalID=" & component.intPortalID, "Delete", "", True, "", "", "", "", "", True, "") & "</p>")

        End If

        ADM_Speakers_Speakers_Modify = sOut.HTMLsource()
    End Function

    'manage topics 
    Public Function ADM_Speakers_Topics_Modify() As String
        ' Serves three admin actions chosen by DoAction. SaveTopic stores the topic and returns
        ' the topic list, and SaveSpeech stores a speech and redirects back to this topic.
        ' Anything else shows the topic form, plus the speech list and an add-speech form for an
        ' existing topic.
        Dim sOut As New StringBlock
        Dim strTask As String = ""
        Dim TopicName As String = ""
        Dim ModifySpeech As String = ""

        Dim topics As DataSet
        Dim topicrow As DataRow
        Dim counter As Integer = 0
        Dim sCode As String = ""
        Dim row As DataRow

        If component.Request("DoAction", True) = "SaveTopic" Then

            sCode = "TopicName"
            ' The posted TopicID is passed as the key value. A fresh identity from GetIdentity
            ' fills the TopicID/PortalID pair after the $$ marker on every save, whether or not a
            ' TopicID was posted.
            component.UpdateRecord(sCode, "SpeakTopics", "TopicID", component.Request("TopicID", True), "", "TopicID|%|PortalID|$$|" & modIdentity.GetIdentity() & "|%|" & component.intPortalID)

            ADM_Speakers_Topics_Modify = ADM_Speakers_Topics()
        Else
            If component.Request("DoAction", True) = "SaveSpeech" Then
                sCode = "SpeakerID,TopicID,Subject"
                ' The key column and key value are left empty, and a fresh SpeechID from
                ' GetIdentity goes in the pair list. SpeakerID, TopicID and Subject match the
                ' fields of the add-speech form built below.
                component.UpdateRecord(sCode, "SpeakSpeeches", "", "", "", "SpeechID|%|PortalID|$$|" & modIdentity.GetIdentity() & "|%|" & component.intPortalID)
                ' Redirecting back to ModifyTopic means a browser refresh reloads the edit page
                ' instead of posting the speech again.
                component.Redirect("/cwadmin/admspeakers.aspx?DoAction=ModifyTopic&TopicID=" & clsEncoding.UrlEncode(component.Request("TopicID", True)) & "&PortalID=" & component.intPortalID)
            End If

            topics = New DataSet
            topics = control.ExecuteSQL(1, "SELECT * FROM SpeakTopics WHERE TopicID='" & component.FixWord(component.Request("TopicID", True)) & "' AND PortalID='" & component.intPortalID & "'")

            If topics.Tables(0).Rows.Count = 0 Then
                strTask = "Add Topic"
            Else
                strTask = "Edit Topic"
                TopicName = component.openNull(topics.Tables(0).Rows(0)("TopicName"), False)
            End If

            topics.Dispose()

            sOut.Send(component.Verify_Form("frmTopic", "TopicName", "Topic Name", "String", "START", "", "", "Verify", False, "1", False, True))
            ' This START/END pair around TopicName alone makes Verify check only the topic name.
            sOut.Send(component.Verify_Form("frmTopic", "", "", "", "END", "", "", "Verify", False, "1", False, True))

            sOut.Send(component.startFieldset("/cwadmin/admspeakers.aspx?DoAction=SaveTopic&PortalID=" & component.intPortalID, strTask, "Topic", True, False, "", True, ""))

            sOut.Send(component.makeLabel("Topic Name", True, True, False, False, "", "", ""))
            sOut.Send(component.insHidden("TopicID", component.Request("TopicID", True), ""))
            sOut.Send(component.insTextbox("TopicName", "200", "100", TopicName, "Textbox", "", "", "", "", "") & "<br/>")

            sOut.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))

            sOut.Send(component.endFieldset)

            ' The speech list and add-speech form need an existing TopicID, so they only appear in
            ' Edit mode.
            If strTask = "Edit Topic" Then

                topics = control.ExecuteSQL(1, "SELECT * FROM SpeakSpeeches WHERE TopicID='" & _
                    component.FixWord(component.Request("TopicID", True)) & "' AND PortalID='" & component.intPortalID & "' ORDER BY Subject")

                If topics.Tables(0).Rows.Count > 0 Then

                    sOut.Send(component.startForm("/cwadmin/admspeakers.aspx?PortalID=" & component.intPortalID, "frmSpeeches", "post", False, "", ""))
                    sOut.Send(component.insHidden("TopicID", component.Request("TopicID", True), ""))

                    sOut.Send("<table width=""100%"" cellspacing=""1"" align=""center"" class=""Table"">")
                    sOut.Send("<tr class=""TableTop"">")
                    sOut.Send("<td align=""left"">")
                    ' Choosing Delete speeches posts DoAction=DeleteSpeeches with the checked
                    ' SpeechID boxes, which ADM_Speakers_Speeches_Delete handles. The Go button
                    ' asks for confirmation before submitting.
                    sOut.Send("<select name=""DoAction"" class=""Dropdown"">")
                    sOut.Send("<option value="""">" & component.LangText("Choose an Action", True) & "</option>")
                    sOut.Send("<option value=""DeleteSpeeches"">" & component.LangText("Delete speeches", True) & "</option>")
                    sOut.Send("</select> ")
                    sOut.Send(component.InsButton("Go", "javascript:document.frmSpeeches.submit()" _
                                             , "", "if(confirm('" & _
                                             component.LangText("Are you sure you want to perform this action", True) & "')) return true; else return false;", "", "", "") & " ")
                    sOut.Send("</td>")
                    sOut.Send("</tr></table>")

                    sOut.Send("<table width=""100%"" align=""center"" class=""Table"">")

                    sOut.Send("<tr class=""TableTitle"">")
                    sOut.Send("<td width=""100%"" colspan=""4"" align=""center""><b>" & component.LangText("Speech Manager", True) & "</b></td>")
                    sOut.Send("</tr><tr class=""TableHeader"">")
                    sOut.Send("<td width=""10"">" & component.insCheckbox("checkall", "1", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""", "") & "</td>")
                    sOut.Send("<td width=""100%""><b>" & component.LangText("Subject", True) & "</b></td>")
                    sOut.Send("</tr>")

                    For Each topicrow In topics.Tables(0).Rows
                        counter = counter + 1
                        ' OffSetRows decides, from the running counter, which of the two body row
                        ' classes each speech row gets.
                        If component.OffSetRows(counter) = True Then
                            sOut.Send("<tr class=""TableBody1"">")
                        Else
                            sOut.Send("<tr class=""TableBody2"">")
                        End If
                        sOut.Send("<td valign=""middle"" width=""10"" align=""center"">" & component.insCheckbox("SpeechID", component.openNull(topicrow("SpeechID"), False), "", "", "") & "</td>")
                        sOut.Send("<td valign=""top"">" & component.openNull(topicrow("Subject"), False) & "</td>")
                        sOut.Send("</tr>")
                    Next

                    sOut.Send("</table>")
                    sOut.Send(component.endForm)

                End If

                topics.Dispose()

                ' The dropdown lists every speaker of the portal, not only those already linked to
                ' this topic. With no speakers at all, the add form is replaced by the message.
                topics = control.ExecuteSQL(1, "SELECT * FROM Speakers WHERE PortalID='" & component.intPortalID & "' ORDER BY LastName")
                If topics.Tables(0).Rows.Count = 0 Then
                    sOut.Send("<p align=""center"">" & component.LangText("No speakers were added to this topic.", True) & "</p>")
                Else

                    ' A second START/END pair builds VerifySpeech, which checks Subject before the
                    ' Save button submits frmSpeech.
                    sOut.Send(component.Verify_Form("frmSpeech", "Subject", "Subject", "String", "START", "", "", "VerifySpeech", False, "1", False, True))
                    sOut.Send(component.Verify_Form("frmSpeech", "", "", "", "END", "", "", "VerifySpeech", False, "1", False, True))
                    sOut.Send(component.startForm("/cwadmin/admspeakers.aspx?DoAction=SaveSpeech&PortalID=" & component.intPortalID, "frmSpeech", "post", False, "", ""))
                    sOut.Send(component.insHidden("TopicID", component.Request("TopicID", True), ""))

                    sOut.Send("<table align=""center"" class=""Table"">")
                    sOut.Send("<tr class=""TableTitle"">")
                    sOut.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Add Speech", True) & "</b></td>")
                    sOut.Send("</tr><tr class=""TableBody1"">")
                    sOut.Send("<td width=""100""><b>" & component.LangText("Speaker", True) & "</b></td>")
                    sOut.Send("<td><select name=""SpeakerID"" class=""Dropdown"">")
                    For Each row In topics.Tables(0).Rows
                        sOut.Send("<option value=""" & component.openNull(row("SpeakerID"), False) & """>" & component.openNull(row("LastName"), False) & ", " & component.openNull(row("FirstName"), False) & "</option>")
                    Next
                    sOut.Send("</select></td>")
                    sOut.Send("</tr><tr class=""TableBody1"">")
                    sOut.Send("<td width=""100""><b>" & component.LangText("Subject", True) & "</b></td>")
                    ' ModifySpeech is never assigned, so the Subject box always starts empty.
                    sOut.Send("<td>" & component.insTextbox("Subject", "200", "100", ModifySpeech, "Textbox", "", "", "", "", "") & "</td>")
                    sOut.Send("</tr><tr class=""TableBody1"">")
                    sOut.Send("<td colspan=""2"" align=""center"">")
                    sOut.Send(component.InsButton("Cancel", "javascript:history.back(1)", "", "", "", "", "") & " ")
                    sOut.Send(component.InsButton("Save", "javascript:VerifySpeech()", "", "", "", "", "") & "</td>")
                    sOut.Send("</tr></table>")
                    sOut.Send(component.endForm)
                End If

                topics.Dispose()

            End If

            ADM_Speakers_Topics_Modify = sOut.HTMLsource()
        End If
    End Function

    'delete speeches
    Public Sub ADM_Speakers_Speeches_Delete()
        ' Deletes each checked speech of the current portal, leaving its topic and speaker rows in
        ' place.
        Dim AllItems() As String
        Dim count As Integer

        ' SpeechID arrives as a comma-separated list from the checkboxes, and one DELETE runs per
        ' id.
        AllItems = Split(component.Request("SpeechID", True), ",")
        For count = 0 To UBound(AllItems)
            control.ExecuteSQL(0, "DELETE FROM SpeakSpeeches WHERE SpeechID='" & component.FixWord(AllItems(count)) & "' AND PortalID='" & component.intPortalID & "'")
        Next
    End Sub

#End Region

End Class
