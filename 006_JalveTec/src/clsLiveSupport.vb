Imports System.Web
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Configuration
Imports System.Web.Hosting
Imports System.Web.UI.WebControls

''' <summary>
''' Renders the HTML for a polling live-support chat between site visitors and agents, and keeps its
''' state in the LiveChat, LiveChatLogs and LiveChatUsers tables through control.ExecuteSQL. The
''' visitor and agent chat windows are split into iframes: one records the session, one reloads
''' itself about every five seconds as a heartbeat and refreshes the message frame, and one shows
''' the log. The '0'/'1' text flags Requesting, EndChat and isOnline move a chat from waiting to
''' chatting to closed. Rows are tied together only by ChatID and UserID strings taken from the
''' request or session.
''' </summary>
Public Class clsLiveSupport
    ''' <summary>
    ''' Runs every query: calls with mode 1 return a DataSet that is read and disposed, and calls
    ''' with mode 0 carry INSERT, UPDATE or DELETE statements whose results are ignored.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Supplies request values, the session user, date formatting, language text and the HTML form
    ''' and table builders that every method relies on.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Module number passed to component.Setup for this module's settings and to
    ''' component.startTable.
    ''' </summary>
    Const GetModuleID As Long = 27

#Region "   User Functions"
    ''' <summary>
    ''' Builds the visitor chat window. The form posts into the lsmessages iframe, so the reply from
    ''' the SendMessage action replaces only the message list and leaves the textarea and the other
    ''' frames in place.
    ''' </summary>
    Public Function USR_LS_Chat_Window() As String
        Dim sb As New StringBlock

        sb.Send(component.startForm("livesupport.aspx?DoAction=SendMessage", "frmSend", "post", False, "lsmessages", ""))
        ' This ChatID is only the value from the request. USR_LS_Save_User later writes the real
        ' ChatID into this field through parent.document.frmSend, so the Send button relies on
        ' that frame having loaded first.
        sb.Send(component.insHidden("ChatID", component.Request("ChatID"), ""))

        sb.Send("<table style=""position:absolute;top:2px;left:2px;"" width=""390"" height=""290"" align=""center"" cellpadding=""0"" cellspacing=""0"" class=""Table"">")
        sb.Send("<tr>")
            ' The lstop frame starts without a ChatID and receives one from USR_LS_Save_User. The
            ' lssaveuser frame carries the login fields, with Topic cut to its first 1000
            ' characters, so that the chat row is created while the window opens.
            sb.Send("<td colspan=""2"" height=""5""><iframe id=""lstop"" name=""lstop"" style=""OVERFLOW: visible; width: 300px; height: 5px"" marginwidth=""0"" marginheight=""0"" src=""livesupport.aspx?DoAction=Refresh"" frameborder=""0"" scrolling=""no""></iframe><iframe id=""lssaveuser"" name=""lssaveuser"" style=""OVERFLOW: visible; width: 90px; height: 5px"" marginwidth=""0"" marginheight=""0"" src=""livesupport.aspx?DoAction=SaveUser&FName=" & UrlEncode(component.Request("FName")) & "&Email=" & UrlEncode(component.Request("Email")) & "&Topic=" & UrlEncode(Left(component.Request("Topic"), 1000)) & "&ChatID=" & UrlEncode(component.Request("ChatID")) & """ frameborder=""0"" scrolling=""no""></iframe></td>")
        sb.Send("</tr><tr>")
            ' The message frame's first load has no ChatID, so it shows the waiting text until
            ' USR_LS_Save_User points it at the real chat.
            sb.Send("<td colspan=""2""><iframe id=""lsmessages"" name=""lsmessages"" style=""OVERFLOW: visible; width: 390px; height: 250px"" marginwidth=""0"" marginheight=""0"" src=""livesupport.aspx?DoAction=Messages"" frameborder=""0"" scrolling=""auto""></iframe></td>")
        sb.Send("</tr><tr>")
            sb.Send("<td width=""330"">" & component.insTextarea("txtSend", "330", "40", "", "") & "</td>")
            sb.Send("<td width=""60"" align=""center"">" & component.InsButton("Send", "javascript:document.frmSend.submit()", "", "", "", "", "") & "</td>")
        sb.Send("</tr>")
        sb.Send("</table>")

        sb.Send(component.endForm)
        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Heartbeat frame for the visitor. Each load stamps the chat row's DateTime and then reloads
    ''' itself and the message frame, and the agent pages only list chats whose DateTime is within
    ''' the last 20 minutes.
    ''' </summary>
    Public Function USR_LS_Refresh_Window() As String
        Dim sb As New StringBlock
        ' If the request has no ChatID this UPDATE matches no row, which is the case on the
        ' frame's first load before USR_LS_Save_User sets its address.
        control.ExecuteSQL(0, "UPDATE LiveChat SET DateTime='" & component.Format_Date(Now(), 6, 0) & "' WHERE ChatID='" & component.FixWord(component.Request("ChatID")) & "'")
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sb.Send("var timerID = 0;")
        sb.Send("var tStart  = null;")

        ' Runs once a second. tStart is null only on the first tick of each page load, so tDiff is
        ' the time in milliseconds since the page loaded.
        sb.Send("function UpdateTimer() {")
        sb.Send("if(timerID) {")
        sb.Send("clearTimeout(timerID);")
        sb.Send("clockID  = 0;")
        sb.Send("}")

        sb.Send("if(!tStart)")
        sb.Send("tStart   = new Date();")

        sb.Send("var   tDate = new Date();")
        sb.Send("var   tDiff = tDate.getTime() - tStart.getTime();")

        ' setTime turns the elapsed milliseconds into a Date, so getSeconds gives whole elapsed
        ' seconds modulo 60; for example a tDiff of 5012 gives 5.
        sb.Send("tDate.setTime(tDiff);")

        ' Both the message frame and this page reload at about 5 s, and the reload starts a new
        ' count, so the cycle repeats roughly every five seconds. The values 10, 15 and 20 still
        ' fire when timer drift means no tick lands on second 5.
        sb.Send("if(tDate.getSeconds() == '5' || tDate.getSeconds() == '10' || tDate.getSeconds() == '15' || tDate.getSeconds() == '20'){")
        sb.Send("parent.document.getElementById('lsmessages').src='livesupport.aspx?DoAction=Messages&ChatID=" & UrlEncode(component.Request("ChatID")) & "';")
        sb.Send("document.location.href='livesupport.aspx?DoAction=Refresh&ChatID=" & UrlEncode(component.Request("ChatID")) & "';")
        sb.Send("}")

        sb.Send("timerID = setTimeout(""UpdateTimer()"", 1000);")

        sb.Send("}")

        ' Starts the first tick. After that, each UpdateTimer call schedules the next one.
        sb.Send("timerID = setTimeout(""UpdateTimer()"", 1000);")
        sb.Send("</script>")
        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Finds or creates the LiveChat row for this visitor, then hands the resulting ChatID to the
    ''' parent window's frames and form through script.
    ''' </summary>
    Public Function USR_LS_Save_User() As String
        Dim sb As New StringBlock
        Dim ChatID As String = ""
        Dim rsData As New DataSet
        ' A visitor is matched only by email address plus first name among chats still marked
        ' Requesting='1'. Once an agent has opened a chat that flag is '0', so the same visitor
        ' logging in again gets a new chat.
        rsData = control.ExecuteSQL(1, "SELECT ChatID FROM LiveChat WHERE Requesting='1' AND EmailAddress='" & component.FixWord(component.Request("Email")) & "' AND FirstName='" & component.FixWord(component.Request("FName")) & "'")
        If rsData.Tables(0).Rows.Count = 0 Then
            ' New chat: the row starts with an empty OperatorID, Requesting='1' and EndChat='0',
            ' and its DateTime is set to now so that it falls inside the agents' 20-minute window.
            ChatID = GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO LiveChat (ChatID,OperatorID,UserID,EmailAddress,FirstName,Question,Requesting,DateTime,EndChat) VALUES ('" & component.FixWord(ChatID) & "','','" & component.Session_User_ID & "','" & component.FixWord(component.Request("Email")) & "','" & component.FixWord(component.Request("FName")) & "','" & component.FixWord(component.Request("Topic")) & "','1','" & component.Format_Date(Now(), 6, 0) & "','0')")
        Else
            ' Existing request: the first matching row's ChatID is reused, and the UPDATE below
            ' touches every matching row. It resets EndChat to '0' and refreshes DateTime, so a
            ' chat that was logged off is reopened.
            ChatID = component.openNull(rsData.Tables(0).Rows(0)("ChatID"), False)
            control.ExecuteSQL(0, "UPDATE LiveChat SET DateTime='" & component.Format_Date(Now(), 6, 0) & "',EndChat='0' WHERE Requesting='1' AND EmailAddress='" & component.FixWord(component.Request("Email")) & "' AND FirstName='" & component.FixWord(component.Request("FName")) & "'")
        End If
        rsData.Dispose()

        ' These scripts reload the message and heartbeat frames with the ChatID and set the hidden
        ' form field, which is what ties the rest of the window to this chat.
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">parent.document.getElementById('lsmessages').src='livesupport.aspx?DoAction=Messages&ChatID=" & UrlEncode(ChatID) & "';</script>")
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">parent.document.getElementById('lstop').src='livesupport.aspx?DoAction=Refresh&ChatID=" & UrlEncode(ChatID) & "';</script>")
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">parent.document.frmSend.ChatID.value=unescape('" & EscQuotes(ChatID) & "');</script>")
        ' When this hidden frame unloads, which happens as the chat window closes, a small window
        ' opens on the Logoff action so that the chat is marked EndChat='1' through
        ' USR_LS_User_Logoff.
        sb.Send("<body onUnload=""OpenWindow('livesupport.aspx?DoAction=Logoff&ChatID=" & UrlEncode(ChatID) & "','lsunloadwin','no','no','100','100','no','no','no','no')"">")

        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Shows a chat's log for the visitor, after first storing a posted message when the request is
    ''' the form's SendMessage post.
    ''' </summary>
    Public Function USR_LS_Messages() As String
        Dim sb As New StringBlock, rowCount As Integer = 0
        If component.Request("DoAction") = "SendMessage" Then
            ' The visitor's message is stored under Session_User_ID, which may be empty. An empty
            ' UserID is what makes the list below label the line "You".
            control.ExecuteSQL(0, "INSERT INTO LiveChatLogs (LogID,ChatID,UserID,DateTime,Message) VALUES('" & GetIdentity() & "','" & component.FixWord(component.Request("ChatID")) & "','" & component.Session_User_ID & "','" & component.Format_Date(Now(), 6, 0) & "','" & component.FixWord(component.Request("txtSend")) & "')")
            ' Clears the textarea in the parent window after the post, because the form targets
            ' this frame and not the window that holds the textarea.
            sb.Send("<script type=""text/javascript"" language=""JavaScript"">parent.document.frmSend.txtSend.value='';</script>")
        End If
        sb.Send("<div style=""margin-left:8px;"">")
        Dim rsData As New DataSet
        ' The subquery fetches the member username of each log row's UserID. Rows are ordered by
        ' the stored DateTime text.
        rsData = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=LiveChatLogs.UserID) AS Username FROM LiveChatLogs WHERE ChatID='" & component.FixWord(component.Request("ChatID")) & "' ORDER BY DateTime")
        If rsData.Tables(0).Rows.Count = 0 Then
            ' No log rows means no agent has opened the chat yet, because
            ' ADM_LS_Open_Chat_Messages writes the first row when it does.
            sb.Send(component.LangText("Waiting for an operator...", True))
        Else
            For Each row As DataRow In rsData.Tables(0).Rows
                ' The first row, which is the agent's greeting, is printed without a speaker
                ' label. Later rows are labelled with the username when a UserID is present, or
                ' "You" otherwise. Message and username text is HTML-encoded.
                sb.Send(IIf(rowCount > 0, "<b>" & IIf(component.openNull(row("UserID"), False) <> "", HttpUtility.HtmlEncode(component.openNull(row("Username"), False)), component.LangText("You", True)) & ":</b> ", "") & HttpUtility.HtmlEncode(component.openNull(row("Message"), False)) & "<br/>")
                rowCount = rowCount + 1
            Next
        End If
        rsData.Dispose()

        ' The closed notice appears when no row with EndChat='0' exists, which covers chats ended
        ' by either side and request rows removed by ADM_LS_User_Refresh.
        rsData = control.ExecuteSQL(1, "SELECT * FROM LiveChat WHERE EndChat='0' AND ChatID='" & component.FixWord(component.Request("ChatID")) & "' ORDER BY DateTime")
        If rsData.Tables(0).Rows.Count = 0 Then
            sb.Send("<b>" & component.LangText("The operator has closed this chat session.", True) & "</b><br/>")
        End If
        rsData.Dispose()

        ' Jumps to the anchor at the end so that the newest message is visible after each reload.
        sb.Send("<body onLoad=""window.location='#bottom';"">")
        sb.Send("<a name=""bottom""></a>")
        sb.Send("</div>")

        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Visitor entry form. It starts a chat only when some agent is marked online and otherwise
    ''' falls back to the email form.
    ''' </summary>
    Public Function USR_Login_Form() As String
        Dim sb As New StringBlock

        Dim DoButton As String = ""
        Dim DoAction As String = ""

        Dim rsData As New DataSet
        ' Any LiveChatUsers row with isOnline='1' counts. That flag is set by each agent heartbeat
        ' and cleared on logoff, so an agent whose window closed without logging off still counts.
        rsData = control.ExecuteSQL(1, "SELECT isOnline FROM LiveChatUsers WHERE isOnline='1'")
        If rsData.Tables(0).Rows.Count = 0 Then
            DoButton = "Send Email"
            DoAction = "SendEmail"
        Else
            DoButton = "Start Chat"
            DoAction = "Login"
        End If
        rsData.Dispose()

        sb.Send(component.startFieldset("livesupport.aspx?DoAction=" & DoAction, "Live Support", "Login", True, False, "", True, ""))

        sb.Send(component.makeLabel("First Name", False, True, False, False, "", "", ""))
        ' The name and email fields are prefilled from the logged-in member's profile, when there
        ' is one.
        sb.Send(component.insTextbox("FName", "150", "50", component.GetUserInformation("FirstName", ""), "Textbox", "", "", "", "", "") & "<br/>")

        sb.Send(component.makeLabel("Email Address", False, True, False, False, "", "", ""))
        sb.Send(component.insTextbox("Email", "150", "100", component.GetUserInformation("EmailAddress", ""), "Textbox", "", "", "", "", "") & "<br/>")

        sb.Send(component.makeLabel("Question (Optional)", False, True, False, False, "", "", ""))
        sb.Send(component.insTextarea("Topic", "150", "75", "", "") & "<br/>")

        sb.Send(component.FieldsetButtons("javascript:document.frmLogin.submit()", False, DoButton))

        sb.Send(component.endFieldset)
        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Opened by the unload handler in USR_LS_Save_User. It ends the chat so that the agent's
    ''' message frame shows the closed notice, and then closes its own window.
    ''' </summary>
    Public Function USR_LS_User_Logoff() As String
        Dim sb As New StringBlock
        control.ExecuteSQL(0, "UPDATE LiveChat SET EndChat='1' WHERE ChatID='" & component.FixWord(component.Request("ChatID")) & "'")
        sb.Send("<p align=""center"">" & component.LangText("Logging off...", True) & "</p>")
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">self.close()</script>")
        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Emails the login form's content to the address configured in LSupportEmail, or reports that
    ''' no address is set.
    ''' </summary>
    Public Function USR_LS_Send_Email() As String
        Dim sb As New StringBlock
        Dim EmailMsg As String = ""

        sb.Send("<br/><br/>")

        If component.Setup(GetModuleID, "LSupportEmail") <> "" Then
            ' The visitor's fields are HTML-encoded because they are placed into an HTML message
            ' body.
            EmailMsg = EmailMsg & component.LangText("First Name:", True) & " " & HttpUtility.HtmlEncode(component.Request("FName")) & "<br/>"
            EmailMsg = EmailMsg & component.LangText("Email Address:", True) & " " & HttpUtility.HtmlEncode(component.Request("Email")) & "<br/><br/>"
            EmailMsg = EmailMsg & HttpUtility.HtmlEncode(component.Request("Topic"))
            ' The visitor's email address is passed for both of the arguments that follow the
            ' recipient. The subject combines the site name with the translated request title.
            component.Send_Email(component.Setup(GetModuleID, "LSupportEmail"), component.Request("Email"), component.Request("Email"), component.GetSiteName & " - " & component.LangText("Live Support Request", True), EmailMsg, "")
            ' The success message is shown without checking any result from Send_Email.
            sb.Send("<p class=""successMsg"">" & component.LangText("Email has been sent successfully", True) & "</p>")
        Else
            sb.Send("<p class=""errorMsg"">" & component.LangText("The administrator has not configured an email address for this contact form.", True) & "</p>")
        End If

        sb.Send("<p align=""center"">" & component.insHref("javascript:window.close()", "Close", "", True, "", "", "", "", "", True, "") & "</p>")

        Return sb.HTMLsource
    End Function
#End Region

#Region "   Administration Functions"
    ''' <summary>
    ''' Markup for a hidden frame in the agent chat window. When it unloads, a small window calls
    ''' the agent-side LogoffChat action for this ChatID.
    ''' </summary>
    Public Function ADM_LS_User_Logoff_Hide() As String
        Return "<body onUnload=""OpenWindow('/cwadmin/admlivesupport.aspx?DoAction=LogoffChat&ChatID=" & UrlEncode(component.Request("ChatID")) & "','admlsunloadwin','no','no','100','100','no','no','no','no')"">"
    End Function

    ''' <summary>
    ''' Agent-side end of a chat: sets EndChat='1', which makes the visitor's message frame show
    ''' that the operator closed the session, then closes its own window.
    ''' </summary>
    Public Function ADM_LS_User_Logoff_Chat() As String
        Dim sb As New StringBlock
        control.ExecuteSQL(0, "UPDATE LiveChat SET EndChat='1' WHERE ChatID='" & component.FixWord(component.Request("ChatID")) & "'")
        sb.Send("<p align=""center"">" & component.LangText("Logging off...", True) & "</p>")
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">self.close()</script>")
        Return sb.HTMLsource
    End Function

#Region " Manage Users "
    ''' <summary>
    ''' Saves an agent. An edit first removes the existing row, and then a fresh row is written for
    ''' the member whose username was entered.
    ''' </summary>
    Public Function ADM_LS_User_Save() As String
        Dim sb As New StringBlock
        If component.Request("UserID") <> "" Then
            ' The delete runs before the username lookup, so an edit whose new username does not
            ' exist leaves that agent removed.
            control.ExecuteSQL(0, "DELETE FROM LiveChatUsers WHERE UserID='" & component.FixWord(component.Request("UserID")) & "'")
        End If

        Dim rsData As New DataSet
        rsData = control.ExecuteSQL(1, "SELECT UserID FROM Members WHERE Username='" & component.FixWord(component.Request("Username")) & "'")
        If rsData.Tables(0).Rows.Count = 0 Then
            sb.Send("<p align=""center"">" & component.LangText("Username does not exist.", True) & "</p>")
        Else
            ' The row is keyed by the member's UserID from the lookup. Afterwards the agent list
            ' is rendered in place of a separate confirmation.
            component.UpdateRecord("DisplayName,DatePosted,PortalIDs", "LiveChatUsers", "UserID", component.openNull(rsData.Tables(0).Rows(0).Item("UserID"), False), "isOnline|%|UserID|$$|0|%|" & component.openNull(rsData.Tables(0).Rows(0).Item("UserID"), False), "")
            sb.Send(ADM_LS_User_Manage)
        End If
        rsData.Dispose()

        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' The UserID value may hold several IDs separated by commas, one from each checked box in the
    ''' agent list, and each ID gets its own DELETE.
    ''' </summary>
    Public Sub ADM_LS_User_Delete()
        Dim Items() As String = Nothing
        ' Split on an empty value gives a single empty item, so one DELETE for an empty UserID
        ' still runs.
        Items = Split(component.Request("UserID"), ",")
        For x As Integer = 0 To UBound(Items)
            control.ExecuteSQL(0, "DELETE FROM LiveChatUsers WHERE UserID='" & component.FixWord(Items(x)) & "'")
        Next
    End Sub

    ''' <summary>
    ''' Add or edit form for an agent. A UserID that matches an agent joined to its member fills the
    ''' fields and switches the title to Edit Agent; any other UserID gives an empty Add Agent form.
    ''' </summary>
    Public Function ADM_LS_User_Modify() As String
        Dim sb As New StringBlock

        Dim DoAction As String = ""
        Dim strUsername As String = ""
        Dim strDisplayName As String = ""
        Dim strPortalIDs As String = ""

        Dim rsData As New DataSet
        rsData = control.ExecuteSQL(1, "SELECT LCU.DisplayName,LCU.PortalIDs,M.Username FROM LiveChatUsers AS LCU,Members AS M WHERE LCU.UserID='" & component.FixWord(component.Request("UserID")) & "' AND LCU.UserID=M.UserID")
        If rsData.Tables(0).Rows.Count = 0 Then
            DoAction = "Add Agent"
        Else
            DoAction = "Edit Agent"
            strUsername = component.openNull(rsData.Tables(0).Rows(0).Item("Username"), False)
            strDisplayName = component.openNull(rsData.Tables(0).Rows(0).Item("DisplayName"), False)
            strPortalIDs = component.openNull(rsData.Tables(0).Rows(0).Item("PortalIDs"), False)
        End If
        rsData.Dispose()

        ' The three Verify_Form calls build one client-side check, opened by START and closed by
        ' END, which the Save button runs through javascript:Verify().
        sb.Send(component.Verify_Form("frmUsers", "Username", "Username", "String", "START", "", "", "Verify", False, "1", False, True))
        sb.Send(component.Verify_Form("frmUsers", "PortalIDs", "", "", "", "SelPortals", "GatherIDs", "Verify", False, "1", False, True))
        sb.Send(component.Verify_Form("frmUsers", "DisplayName", "Display Name", "String", "END", "", "", "Verify", False, "1", False, True))

        sb.Send(component.startFieldset("/cwadmin/admlivesupport.aspx?DoAction=SaveUser", DoAction, "Users", True, False, "", True, ""))

        sb.Send(component.insHidden("UserID", component.Request("UserID"), ""))
        sb.Send(component.insHidden("Page", component.Request("Page"), ""))

        sb.Send(component.makeLabel("Username", True, True, False, False, "", "", ""))
        sb.Send(component.insTextbox("Username", "250", "255", strUsername, "Textbox", "", "", "", "", "") & "<br/>")

        sb.Send(component.makeLabel("Display Name", True, True, False, False, "", "", ""))
        sb.Send(component.insTextbox("DisplayName", "250", "255", strDisplayName, "Textbox", "", "", "", "", "") & "<br/>")

        ' The portal checklist is offered only when portals are enabled in module 60's settings,
        ' the current portal is 0 and at least one portal exists. Every other case posts a fixed
        ' hidden PortalIDs value instead.
        If component.Setup(60, "PortalsEnable") = "Enable" And component.intPortalID = 0 Then
            rsData = control.ExecuteSQL(1, "SELECT * FROM Portals ORDER BY PortalTitle")
            If rsData.Tables(0).Rows.Count > 0 Then
                sb.Send(component.LangText("Allow agent to manage the following selected portals", True) & "<br/>")
                sb.Send(component.GetPortalList(strPortalIDs, "frmUsers", True) & "<br/>")
            Else
                sb.Send(component.insHidden("PortalIDs", "|0|", ""))
            End If
            rsData.Dispose()
        Else
            sb.Send(component.insHidden("PortalIDs", "|0|", ""))
        End If

        sb.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))

        sb.Send(component.endFieldset)
        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Lists agents one page at a time, with a checkbox on each row for bulk delete and links to
    ''' the edit form.
    ''' </summary>
    Public Function ADM_LS_User_Manage() As String
        Dim sb As New StringBlock, strOption As String = ""
        Dim x As Integer = 0, counter As Integer = 0, maxrows As Integer = 0, PageStart As Integer = 0, PageNumber As Integer = 0, PageSize As Integer = 0
        Dim FilterOption As New ArrayList
        Dim FilterValue As New ArrayList

        Dim rsData As New DataSet
        ' Only agents that still have a matching Members row are listed, ordered by username.
        rsData = control.ExecuteSQL(1, "SELECT LCU.UserID,LCU.DisplayName,LCU.isOnline,M.Username FROM LiveChatUsers AS LCU,Members AS M WHERE LCU.UserID=M.UserID ORDER BY M.Username")
        If rsData.Tables(0).Rows.Count = 0 Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("No support agents have been added.", True) & "</p>")
        Else
            sb.Send(component.startForm("/cwadmin/admlivesupport.aspx?PortalID=" & component.intPortalID, "frmProperties", "post", False, "", ""))
            sb.Send(component.insHidden("Page", component.Request("Page"), ""))

            FilterOption.Add("Delete agents")
            FilterValue.Add("DeleteUser")

            ' The filter table submits the chosen DoAction, here DeleteUser, together with the
            ' checked UserID boxes.
            sb.Send(component.drawFilterTable(FilterOption, FilterValue, "frmProperties", False, "DoAction"))

            sb.Send(component.startTable(GetModuleID))

            sb.Send(component.drawTitleBar("Manage Agents", "4", "", True, "", True))
            sb.Send(component.startRow(0, "", ""))
            ' The header checkbox ticks or clears every box in the form through boxcheck.
            sb.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            sb.Send(component.drawColumn(2, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
            sb.Send(component.drawColumn(3, 0, "Display Name", True, "", 0, "", "", "", "", True, "", "", ""))
            sb.Send(component.drawColumn(4, 0, "Online?", True, "", 0, "", "", "", "", True, "", "", ""))
            sb.Send(component.endRow)

            PageNumber = CInt(Val(component.Request("Page")))
            ' PageSize is one less than the configured rows per page, because PageStart to PageEnd
            ' is inclusive. For example, 20 gives PageSize 19 and rows 0 to 19.
            PageSize = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            maxrows = rsData.Tables(0).Rows.Count
            If PageSize <> 0 Then counter = CInt(maxrows / PageSize)
            If maxrows Mod 20 = 0 Then
                counter = counter + 0
            Else
                counter = counter + 0
            End If
            If PageNumber <= 1 Then
                PageStart = 0
                PageNumber = 1
            Else
                ' For page 2 with PageSize 19: 2*19 - 19 + 2 - 1 = 20, so the page starts right
                ' after page 1's last row. A missing or zero Page value becomes page 1.
                PageStart = (PageNumber * PageSize) - PageSize + PageNumber - 1
            End If
            Dim PageEnd As Integer = PageStart + PageSize
            ' With 25 rows, page 2 runs from 20 to 39, so PageEnd drops to 24. When maxrows equals
            ' PageEnd exactly, it is not lowered, and the check inside the loop stops at that
            ' index.
            If maxrows < PageEnd Then
                PageEnd = maxrows - 1
            End If
            ' The header row uses index 0, and because rowcount is raised before each data row,
            ' data rows are numbered from 2.
            Dim rowcount As Integer = 1

            For x = PageStart To PageEnd
                If rsData.Tables(0).Rows.Count = x Then
                    Exit For
                Else
                    rowcount = rowcount + 1
                    ' Edit links carry the current Page so that the form can return the agent to
                    ' the same page of the list.
                    strOption = "/cwadmin/admlivesupport.aspx?DoAction=ModifyUser&UserID=" & component.openNull(rsData.Tables(0).Rows(x).Item("UserID"), False) & "&Page=" & UrlEncode(component.Request("Page")) & "&PortalID=" & component.intPortalID

                    sb.Send(component.startRow(rowcount, "", ""))
                    sb.Send(component.drawColumn(1, rowcount, component.insCheckbox("UserID", component.openNull(rsData.Tables(0).Rows(x).Item("UserID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                    sb.Send(component.drawColumn(2, rowcount, component.openNull(rsData.Tables(0).Rows(x).Item("Username"), False), False, "", 0, strOption, "", "", "", True, "", "", ""))
                    sb.Send(component.drawColumn(3, rowcount, component.openNull(rsData.Tables(0).Rows(x).Item("DisplayName"), False), False, "", 0, strOption, "", "", "", True, "", "", ""))
                    sb.Send(component.drawColumn(4, rowcount, component.openNull(rsData.Tables(0).Rows(x).Item("isOnline"), False), False, "", 0, strOption, "", "", "", True, "", "", ""))
                    sb.Send(component.endRow)
                End If
            Next

            sb.Send(component.endTable)
            sb.Send(component.endForm)

            ' The pager receives the adjusted PageSize and the normalised PageNumber used above.
            sb.Send(component.PageList(maxrows, PageSize, PageNumber, "/cwadmin/admlivesupport.aspx?DoAction=Users&PortalID=" & component.intPortalID & "&", ""))
        End If
        Return sb.HTMLsource
    End Function
#End Region

#Region " User Logged On Functions "
    ''' <summary>
    ''' Agent console. Only a member listed in LiveChatUsers gets it; anyone else gets error 300.
    ''' The console's frames poll the Refresh and ShowRequests actions.
    ''' </summary>
    Public Function ADM_LS_Go_Online() As String
        Dim sb As New StringBlock

        Dim rsData As New DataSet
        rsData = control.ExecuteSQL(1, "SELECT UserID FROM LiveChatUsers WHERE UserID='" & component.Session_User_ID & "'")
        If rsData.Tables(0).Rows.Count = 0 Then
            rsData.Dispose()
            Return component.Error_Show(300)
        Else
            rsData.Dispose()
            sb.Send("<table width=""590"" height=""490"" border=""0"" align=""center"" cellpadding=""0"" cellspacing=""0"" class=""Table"">")
            sb.Send("<tr>")
            ' The wide frame loads the Refresh action, which is the agent heartbeat. The small
            ' frame loads OnlineTop, whose unload handler logs the agent off.
            sb.Send("<td height=""5""><IFRAME id=""admlstop"" name=""admlstop"" style=""OVERFLOW: visible; width: 580px; height: 5px"" marginwidth=""0"" marginheight=""0"" SRC=""/cwadmin/admlivesupport.aspx?DoAction=Refresh"" FRAMEborder=""0"" SCROLLING=""no""></IFRAME><IFRAME id=""lsonlinetop"" name=""lsonlinetop"" style=""OVERFLOW: visible; width: 10px; height: 5px"" marginwidth=""0"" marginheight=""0"" SRC=""/cwadmin/admlivesupport.aspx?DoAction=OnlineTop"" FRAMEborder=""0"" SCROLLING=""no""></IFRAME></td>")
            sb.Send("</tr><tr>")
            ' Request list frame. The Refresh page reloads it on every cycle.
            sb.Send("<td><IFRAME id=""lsrequesting"" name=""lsrequesting"" style=""OVERFLOW: visible; width: 590px; height: 480px"" marginwidth=""0"" marginheight=""0"" SRC=""/cwadmin/admlivesupport.aspx?DoAction=ShowRequests"" FRAMEborder=""0"" SCROLLING=""auto""></IFRAME></td>")
            sb.Send("</tr>")
            sb.Send("</table>")
            Return sb.HTMLsource
        End If
    End Function

    ''' <summary>
    ''' Markup for the console's small frame. When it unloads, a window opens on the Logoff action
    ''' so that the agent stops counting as online.
    ''' </summary>
    Public Function ADM_LS_Online_Top() As String
        Return "<body onUnload=""OpenWindow('/cwadmin/admlivesupport.aspx?DoAction=Logoff','lsunloadadminwin','no','no','100','100','no','no','no','no')"">"
    End Function

    Public Function ADM_LS_User_Logoff() As String
        Dim sb As New StringBlock
        ' Clears the online flag only for the session user, so other agents stay available.
        control.ExecuteSQL(0, "UPDATE LiveChatUsers SET isOnline='0' WHERE isOnline='1' AND UserID='" & component.Session_User_ID & "'")
        sb.Send("<p align=""center"">" & component.LangText("Logging off...", True) & "</p>")
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">self.close()</script>")
        Return sb.HTMLsource
    End Function
#End Region

#Region " Live Support Functions "
    ''' <summary>
    ''' Agent heartbeat. Each load marks the agent online, removes stale waiting requests, reloads
    ''' the request list and schedules its own reload about five seconds later.
    ''' </summary>
    Public Function ADM_LS_User_Refresh() As String
        Dim sb As New StringBlock
        ' The agent is marked online again on every reload, so the login form offers a chat for as
        ' long as this frame keeps polling.
        control.ExecuteSQL(0, "UPDATE LiveChatUsers SET isOnline='1',DatePosted='" & component.Format_Date(Now(), 6, 0) & "' WHERE UserID='" & component.Session_User_ID & "'")

        ' Removes requests still marked Requesting='1' whose DateTime is older than 20 minutes,
        ' which happens when a visitor's heartbeat has stopped. Chats already opened by an agent
        ' have Requesting='0' and are kept.
        control.ExecuteSQL(0, "DELETE FROM LiveChat WHERE Requesting='1' AND DateTime < '" & component.Format_Date(DateAdd(DateInterval.Minute, -20, Now()), 2, 0) & "'")

        ' Reloads the request list on each heartbeat, so the list and its ring sound repeat about
        ' every five seconds.
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">parent.document.getElementById('lsrequesting').src='/cwadmin/admlivesupport.aspx?DoAction=ShowRequests';</script>")
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sb.Send("var timerID = 0;")
        sb.Send("var tStart  = null;")

        sb.Send("function UpdateTimer() {")
        sb.Send("if(timerID) {")
        sb.Send("clearTimeout(timerID);")
        sb.Send("clockID  = 0;")
        sb.Send("}")

        sb.Send("if(!tStart)")
        sb.Send("tStart   = new Date();")

        sb.Send("var   tDate = new Date();")
        sb.Send("var   tDiff = tDate.getTime() - tStart.getTime();")

        sb.Send("tDate.setTime(tDiff);")

        ' Same five-second reload rule as the visitor heartbeat, without a ChatID because this
        ' cycle covers all requests.
        sb.Send("if(tDate.getSeconds() == '5' || tDate.getSeconds() == '10' || tDate.getSeconds() == '15' || tDate.getSeconds() == '20'){")
        sb.Send("document.location.href='/cwadmin/admlivesupport.aspx?DoAction=Refresh';")
        sb.Send("}")

        sb.Send("timerID = setTimeout(""UpdateTimer()"", 1000);")

        sb.Send("}")

        sb.Send("timerID = setTimeout(""UpdateTimer()"", 1000);")
        sb.Send("</script>")
        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Lists the open chats whose DateTime is within the last 20 minutes, and plays a ring sound
    ''' while any of them is still waiting for an agent.
    ''' </summary>
    Public Function ADM_LS_Show_Requests() As String
        Dim sb As New StringBlock, id As Integer = 0
        Dim rsData As New DataSet

        ' This first query only decides whether to ring: it counts open, recent rows that are
        ' still Requesting.
        rsData = control.ExecuteSQL(1, "SELECT * FROM LiveChat WHERE EndChat='0' AND DateTime BETWEEN '" & component.Format_Date(DateAdd(DateInterval.Minute, -20, Now()), 2, 0) & "' AND '" & component.Format_Date(Now(), 2, 0) & "' AND Requesting='1' ORDER BY FirstName")
        If rsData.Tables(0).Rows.Count > 0 Then
            sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
            ' The sound file is taken from the ImageDir folder. Internet Explorer gets BGSOUND,
            ' Netscape gets EMBED, and any other appName gets neither.
            sb.Send("var filename=""" & component.GetDirValue("ImageDir", True) & "admin/ringin.wav"";")
            sb.Send("if (navigator.appName == ""Microsoft Internet Explorer"")")
            sb.Send("document.writeln ('<BGSOUND SRC="" ' + filename + '"">');")
            sb.Send("else if (navigator.appName == ""Netscape"")")
            sb.Send("document.writeln ('<EMBED SRC="" ' + filename + '"" AUTOSTART=TRUE width=144 height=60><p>');")
            sb.Send("</script>")
            sb.Send("<noscript>")
            sb.Send("<bgsound src=""" & component.GetDirValue("ImageDir", True) & "admin/ringin.wav"">")
            sb.Send("</noscript>")
        End If
        rsData.Dispose()

        ' This second query lists waiting and already-taken chats alike. A chat drops off once it
        ' is ended or once its visitor's heartbeat is more than 20 minutes old.
        rsData = control.ExecuteSQL(1, "SELECT * FROM LiveChat WHERE EndChat='0' AND DateTime BETWEEN '" & component.Format_Date(DateAdd(DateInterval.Minute, -20, Now()), 2, 0) & "' AND '" & component.Format_Date(Now(), 2, 0) & "' ORDER BY FirstName")
        If rsData.Tables(0).Rows.Count = 0 Then
            sb.Send("<p class=""errorMsg"">" & component.LangText("There currently are not any requests.", True) & "</p>")
        Else
            sb.Send(component.startTable(GetModuleID))
            sb.Send(component.drawTitleBar("Visitors that are Requesting a Chat", "5", "", True, "", True))
            sb.Send(component.startRow(0, "", ""))
            sb.Send(component.drawColumn(1, 0, "First Name", True, "", 0, "", "", "", "", True, "", "", ""))
            sb.Send(component.drawColumn(2, 0, "Email Address", True, "", 0, "", "", "", "", True, "", "", ""))
            sb.Send(component.drawColumn(3, 0, "Question", True, "", 0, "", "", "", "", True, "", "", ""))
            sb.Send(component.drawColumn(4, 0, "Status", True, "", 0, "", "", "", "", True, "", "", ""))
            sb.Send(component.drawColumn(5, 0, "Chat", True, "", 0, "", "", "", "", True, "", "", ""))
            sb.Send(component.endRow)
            For Each row As DataRow In rsData.Tables(0).Rows
                id = id + 1
                sb.Send(component.startRow(id, "", ""))
                sb.Send(component.drawColumn(1, id, HttpUtility.HtmlEncode(component.openNull(row("FirstName"), False)), False, "", 0, "", "", "", "", True, "", "", ""))
                sb.Send(component.drawColumn(2, id, HttpUtility.HtmlEncode(component.openNull(row("EmailAddress"), False)), False, "", 0, "", "", "", "", True, "", "", ""))
                sb.Send(component.drawColumn(3, id, HttpUtility.HtmlEncode(component.openNull(row("Question"), False)), False, "", 0, "", "", "", "", True, "", "", ""))
                ' Requesting turns to '0' when an agent's chat window first refreshes, so taken
                ' chats show as Chatting.
                sb.Send(component.drawColumn(4, id, IIf(component.openBoolean(row("Requesting")), component.LangText("Requesting", True), component.LangText("Chatting", True)), False, "", 0, "", "", "", "", True, "", "", ""))
                ' Chat Now opens the agent chat window on the OpenChat action for this row's
                ' ChatID.
                sb.Send(component.drawColumn(5, id, component.insHref("#", "Chat Now", "", True, "", "OpenWindow('/cwadmin/livesupport.aspx?DoAction=OpenChat&ChatID=" & component.openNull(row("ChatID"), False) & "','lschatnow','no','no','320','430','no','no','no','no')", "", "", "", True, ""), False, "", 0, "", "", "", "", True, "", "", ""))
                sb.Send(component.endRow)
            Next
            sb.Send(component.endTable)
        End If
        Return sb.HTMLsource
    End Function
#End Region

#Region " Live Chat Functions "
    ''' <summary>
    ''' Agent chat window for one ChatID. The layout matches the visitor window, but the heartbeat,
    ''' logoff and message frames carry the ChatID from the start.
    ''' </summary>
    Public Function ADM_LS_Open_Chat() As String
        Dim sb As New StringBlock

        ' Posts into admlsmessages, so a sent message reloads only the agent's log frame.
        sb.Send(component.startForm("/cwadmin/admlivesupport.aspx?DoAction=SendMessage", "frmSend", "post", False, "admlsmessages", ""))
        sb.Send(component.insHidden("ChatID", component.Request("ChatID"), ""))

        sb.Send("<table style=""position:absolute;top:2px;left:2px;"" width=""390"" height=""290"" align=""center"" cellpadding=""0"" cellspacing=""0"" class=""Table"">")
        sb.Send("<tr>")
            ' The RefreshChat frame marks the chat as taken and keeps the log current. The
            ' LogoffHide frame ends the chat when the window closes.
            sb.Send("<td colspan=""2"" height=""5""><iframe id=""admlstop"" name=""admlstop"" style=""OVERFLOW: visible; width: 300px; height: 5px"" marginwidth=""0"" marginheight=""0"" SRC=""/cwadmin/admlivesupport.aspx?DoAction=RefreshChat&ChatID=" & UrlEncode(component.Request("ChatID")) & """ frameborder=""0"" scrolling=""no""></iframe><iframe id=""admlslogoffhide"" name=""admlslogoffhide"" style=""OVERFLOW: visible; width: 90px; height: 5px"" marginwidth=""0"" marginheight=""0"" src=""/cwadmin/admlivesupport.aspx?DoAction=LogoffHide&ChatID=" & UrlEncode(component.Request("ChatID")) & """ frameborder=""0"" scrolling=""no""></iframe></td>")
        sb.Send("</tr><tr>")
            sb.Send("<td colspan=""2""><iframe id=""admlsmessages"" name=""admlsmessages"" style=""OVERFLOW: visible; width: 390px; height: 250px"" marginwidth=""0"" marginheight=""0"" SRC=""/cwadmin/admlivesupport.aspx?DoAction=Messages&ChatID=" & UrlEncode(component.Request("ChatID")) & """ frameborder=""0"" scrolling=""auto""></iframe></td>")
        sb.Send("</tr><tr>")
            sb.Send("<td width=""330"">" & component.insTextarea("txtSend", "330", "40", "", "") & "</td>")
            sb.Send("<td width=""60"" align=""center"">" & component.InsButton("Send", "javascript:document.frmSend.submit()", "", "", "", "", "") & "</td>")
        sb.Send("</tr>")
        sb.Send("</table>")

        sb.Send(component.endForm)
        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Shows a chat's log to the agent. It also stores a posted message and, the first time a chat
    ''' is opened, writes a greeting that names the agent.
    ''' </summary>
    Public Function ADM_LS_Open_Chat_Messages() As String
        Dim sb As New StringBlock, rowCount As Integer = 0, DisplayName As String = ""
        Dim rsData As New DataSet

        rsData = control.ExecuteSQL(1, "SELECT DisplayName FROM LiveChatUsers WHERE UserID='" & component.Session_User_ID & "'")
        If rsData.Tables(0).Rows.Count > 0 Then
            DisplayName = component.openNull(rsData.Tables(0).Rows(0).Item("DisplayName"), False)
        End If
        rsData.Dispose()
        ' An agent without a display name is announced with the translated "N/A".
        If Trim(DisplayName) = "" Then DisplayName = component.LangText("N/A", True)

        If component.Request("DoAction") = "SendMessage" Then
            control.ExecuteSQL(0, "INSERT INTO LiveChatLogs (LogID,ChatID,UserID,DateTime,Message) VALUES('" & GetIdentity() & "','" & component.FixWord(component.Request("ChatID")) & "','" & component.Session_User_ID & "','" & component.Format_Date(Now(), 6, 0) & "','" & component.FixWord(component.Request("txtSend")) & "')")
            sb.Send("<script type=""text/javascript"" language=""JavaScript"">parent.document.frmSend.txtSend.value='';</script>")
        End If

        ' A chat with no log rows gets the greeting as its first row, and this is also what stops
        ' the visitor's frame from showing the waiting text. The message insert above runs first,
        ' so a message sent into an empty log becomes the first row and no greeting is written.
        rsData = control.ExecuteSQL(1, "SELECT ChatID FROM LiveChatLogs WHERE ChatID='" & component.FixWord(component.Request("ChatID")) & "'")
        If rsData.Tables(0).Rows.Count = 0 Then
            control.ExecuteSQL(0, "INSERT INTO LiveChatLogs (LogID,ChatID,UserID,DateTime,Message) VALUES('" & GetIdentity() & "','" & component.FixWord(component.Request("ChatID")) & "','" & component.Session_User_ID & "','" & component.Format_Date(Now(), 6, 0) & "','" & component.FixWord(component.LangText("You are now chatting with ~~" & DisplayName & "~~", True)) & "')")
        End If
        rsData.Dispose()

        sb.Send("<div style=""width:98%;margin-left:8px;"">")

        ' The join with LiveChat supplies the visitor's first name, which labels rows with an
        ' empty UserID.
        rsData = control.ExecuteSQL(1, "SELECT LCL.UserID,LCL.Message,LC.FirstName,(SELECT Username FROM Members WHERE UserID=LCL.UserID) AS Username FROM LiveChatLogs AS LCL,LiveChat AS LC WHERE LCL.ChatID=LC.ChatID AND LCL.ChatID='" & component.FixWord(component.Request("ChatID")) & "' ORDER BY LCL.DateTime")
        For Each row As DataRow In rsData.Tables(0).Rows
            ' As on the visitor side, the first row is printed without a label. Later rows use the
            ' member username when a UserID is present, and the visitor's first name otherwise.
            sb.Send(IIf(rowCount > 0, "<b>" & HttpUtility.HtmlEncode(IIf(component.openNull(row("UserID"), False) <> "", component.openNull(row("Username"), False), component.openNull(row("FirstName"), False)).ToString()) & ":</b> ", "") & HttpUtility.HtmlEncode(component.openNull(row("Message"), False)) & "<br/>")
            rowCount = rowCount + 1
        Next
        rsData.Dispose()

        ' The closed notice appears once the visitor's logoff has set EndChat='1' or the chat row
        ' is gone.
        rsData = control.ExecuteSQL(1, "SELECT * FROM LiveChat WHERE EndChat='0' AND ChatID='" & component.FixWord(component.Request("ChatID")) & "' ORDER BY DateTime")
        If rsData.Tables(0).Rows.Count = 0 Then
            sb.Send("<b>" & component.LangText("User has closed this chat session.", True) & "</b><br/>")
        End If
        rsData.Dispose()

        sb.Send("<body onLoad=""window.location='#gobottom';"">")
        sb.Send("<a name=""gobottom""></a>")
        sb.Send("</div>")
        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' Heartbeat frame of the agent chat window. Every load sets Requesting='0', which moves the
    ''' chat from waiting to chatting, and reloads the message frame about every five seconds.
    ''' </summary>
    Public Function ADM_LS_Open_Chat_Refresh() As String
        Dim sb As New StringBlock

        ' This keeps ADM_LS_User_Refresh from deleting the chat as a stale request, and means a
        ' returning visitor with the same name and email starts a new chat rather than rejoining
        ' this one.
        control.ExecuteSQL(0, "UPDATE LiveChat SET Requesting='0' WHERE ChatID='" & component.FixWord(component.Request("ChatID")) & "'")

        sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sb.Send("var timerID = 0;")
        sb.Send("var tStart  = null;")

        sb.Send("function UpdateTimer() {")
        sb.Send("if(timerID) {")
        sb.Send("clearTimeout(timerID);")
        sb.Send("clockID  = 0;")
        sb.Send("}")

        sb.Send("if(!tStart)")
        sb.Send("tStart   = new Date();")

        sb.Send("var   tDate = new Date();")
        sb.Send("var   tDiff = tDate.getTime() - tStart.getTime();")

        sb.Send("tDate.setTime(tDiff);")

        ' Same five-second rule as the other timers. Each cycle reloads the log frame and this
        ' page with the same ChatID.
        sb.Send("if(tDate.getSeconds() == '5' || tDate.getSeconds() == '10' || tDate.getSeconds() == '15' || tDate.getSeconds() == '20'){")
        sb.Send("parent.document.getElementById('admlsmessages').src='/cwadmin/admlivesupport.aspx?DoAction=Messages&ChatID=" & UrlEncode(component.Request("ChatID")) & "';")
        sb.Send("document.location.href='/cwadmin/admlivesupport.aspx?DoAction=RefreshChat&ChatID=" & UrlEncode(component.Request("ChatID")) & "';")
        sb.Send("}")

        sb.Send("timerID = setTimeout(""UpdateTimer()"", 1000);")

        sb.Send("}")

        sb.Send("timerID = setTimeout(""UpdateTimer()"", 1000);")
        sb.Send("</script>")
        Return sb.HTMLsource
    End Function
#End Region

#End Region

End Class
