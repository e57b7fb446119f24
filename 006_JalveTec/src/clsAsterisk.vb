' Places and ends phone calls by opening a TCP connection to the telephony server's manager port
' and sending plain-text action blocks, each ended by a blank line, in the fixed order Login,
' action, Logoff. Call_Number and Hangup_Channel act on the current user's SIP extension.
' Click2Call_Call dials a number posted from the form that Click2Call_Main builds. Phone_Dialer
' emits a keypad whose script loads admin URLs into a hidden iframe to trigger dialing and hangup.
' The server address, port, credentials and click-to-call channel come from setup values read
' under one module key, and dialled numbers and caller names pass through AmiValue before they go
' into a command.
Imports System
Imports System.Data
Imports System.Net.Mail
Imports System.Text
Imports System.Math
Imports System.Net.Sockets
Imports System.Net

Public Class clsAsterisk

    ''' <summary>
    ''' Runs SQL and returns a DataSet; here it is used only to look up a member's phone number and
    ''' name.
    ''' </summary>
    Private control As New clsDBOpen
    Private component As New clsFunctions

    ''' <summary>
    ''' Module key passed to every component.Setup call in this class.
    ''' </summary>
    Const GetModuleID As Long = 54

    ''' <summary>
    ''' Rings the current user's extension and connects it to a number. If pNumber is given, it
    ''' overrides the number looked up from sUserID, because it is assigned after the lookup.
    ''' Nothing is sent unless the final number is exactly 11 characters long.
    ''' </summary>
    Public Sub Call_Number(ByVal sUserID As String, ByVal pNumber As String)

        Dim dsT As New DataSet, CallerName As String, p_Number As String

        p_Number = "" : CallerName = ""

        If sUserID <> "" Then
            '>> Find number from UserID
            dsT = control.ExecuteSQL(1, "SELECT PhoneNumber,FirstName,LastName FROM Members WHERE UserID='" & component.FixWord(sUserID) & "'")
            ' Only the first matching row is used; an unknown user leaves both values empty.
            If dsT.Tables(0).Rows.Count > 0 Then
                p_Number = component.Format_Phone(component.openNull(dsT.Tables(0).Rows(0)("PhoneNumber"), False))
                ' First and last names are joined with no separator, so "Ann" and "Lee" give
                ' "AnnLee".
                CallerName = component.openNull(dsT.Tables(0).Rows(0)("FirstName"), False) & component.openNull(dsT.Tables(0).Rows(0)("LastName"), False)
            End If
            dsT.Dispose()
        End If

        If pNumber <> "" Then
            '>> Use provided number
            p_Number = pNumber
            ' A supplied number also serves as the caller ID text.
            CallerName = pNumber
        End If

        ' Removing CR and LF keeps each value on its own header line, so it cannot add a header or
        ' a blank line that would end the action block early.
        p_Number = AmiValue(p_Number)
        CallerName = AmiValue(CallerName)

        ' No leading 1 is added here, unlike in Click2Call_Call, so a 10-digit number such as
        ' "1234567890" sends nothing.
        If Len(p_Number) = 11 Then
            Using sock As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ' Parse needs a literal address and does no DNS lookup, and the address must fit the
            ' IPv4 socket created above.
            Dim endPt As New IPEndPoint(Net.IPAddress.Parse(component.Setup(GetModuleID, "AsteriskAddress")), CInt(Val(component.Setup(GetModuleID, "AsteriskPort"))))

            sock.Connect(endPt)

            ' The three blocks go out back to back without waiting for replies; Login must come
            ' first because the server accepts other actions only after authentication.
            sock.Send(Encoding.ASCII.GetBytes("Action: Login" & vbCrLf & "Username: " & component.Setup(GetModuleID, "AsteriskUser") & vbCrLf & "Secret: " & component.Setup(GetModuleID, "AsteriskPass") & vbCrLf & "ActionID: 1" & vbCrLf & vbCrLf))
            ' Originate first rings the user's SIP channel and, once it is answered, dials Exten
            ' in context from-internal at priority 1.
            sock.Send(Encoding.ASCII.GetBytes("Action: Originate" & vbCrLf & "Channel: SIP/" & component.GetUserInformation("AsteriskExt") & vbCrLf & "CallerID: " & CallerName & vbCrLf & "Exten: " & p_Number & vbCrLf & "Context: from-internal" & vbCrLf & "Priority: 1" & vbCrLf & vbCrLf))
            sock.Send(Encoding.ASCII.GetBytes("Action: Logoff" & vbCrLf & vbCrLf))
            ' Closing with the server's answers unread resets the connection before the actions
            ' are carried out, so they are read until the server closes.
            sock.Shutdown(SocketShutdown.Send)
            ' Receive blocks until data arrives or the server closes, returning 0 only on close;
            ' the replies are discarded unread.
            Do While sock.Receive(New Byte(255) {}) > 0 : Loop
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Handles the posted form: reads Phone, strips line breaks, and has the configured
    ''' click-to-call channel dial it. It returns the same "Calling..." HTML whatever happens,
    ''' including when the number was rejected and nothing was sent.
    ''' </summary>
    Public Function Click2Call_Call() As String

        Dim strTemp As New StringBlock, sock As Socket, endPt As IPEndPoint, p_Number As String

        p_Number = AmiValue(component.Request("Phone"))

        ' The socket is created outside the Try so that Finally can close it even when Connect
        ' throws.
        sock = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
        endPt = New IPEndPoint(Net.IPAddress.Parse(component.Setup(GetModuleID, "AsteriskAddress")), CInt(Val(component.Setup(GetModuleID, "AsteriskPort"))))

        sock.Connect(endPt)

        ' A 10-digit number gets a leading 1, so "1234567890" becomes "11234567890"; an 11-digit
        ' number is used as is, and any other length sends no actions.
        If Len(p_Number) = 10 Then p_Number = "1" & p_Number

        If Len(p_Number) = 11 Then
            sock.Send(Encoding.ASCII.GetBytes("Action: Login" & vbCrLf & "Username: " & component.Setup(GetModuleID, "AsteriskUser") & vbCrLf & "Secret: " & component.Setup(GetModuleID, "AsteriskPass") & vbCrLf & "ActionID: 1" & vbCrLf & vbCrLf))
            ' Unlike Call_Number, the ringing channel is a fixed setup extension, and the caller
            ' ID is the translated "Click2Call" text.
            sock.Send(Encoding.ASCII.GetBytes("Action: Originate" & vbCrLf & "Channel: SIP/" & component.Setup(GetModuleID, "AsteriskC2C") & vbCrLf & "CallerID: " & component.LangText("Click2Call") & vbCrLf & "Exten: " & p_Number & vbCrLf & "Context: from-internal" & vbCrLf & "Priority: 1" & vbCrLf & vbCrLf))
            sock.Send(Encoding.ASCII.GetBytes("Action: Logoff" & vbCrLf & vbCrLf))
        End If
        ' Shutdown and draining run even when nothing was sent, so the connection is always closed
        ' in the same way.
        sock.Shutdown(SocketShutdown.Send)
        Do While sock.Receive(New Byte(255) {}) > 0 : Loop
        Finally
            sock.Close()
        End Try

        strTemp.Send(component.LangText("Calling your number... Please Wait...") & "<br/><br/>")
        strTemp.Send(component.LangText("Your phone should ring in a few moments."))

        Click2Call_Call = strTemp.HTMLsource
    End Function

    ''' <summary>
    ''' Builds the form that posts Phone with DoAction=CallNow to click2call.aspx. When no
    ''' click-to-call channel is set, or the enable setting is not exactly "Enable", only the error
    ''' block is returned.
    ''' </summary>
    Public Function Click2Call_Main() As String

        Dim strTemp As New StringBlock

        If component.Setup(GetModuleID, "AsteriskC2C") = "" Or component.Setup(GetModuleID, "AsteriskEnable") <> "Enable" Then strTemp.Send(component.Error_Show(202)) : Return strTemp.HTMLsource

        strTemp.Send(component.startForm("click2call.aspx", "frmClick2Call", "post"))

        strTemp.Send(component.insHidden("DoAction", "CallNow"))

        strTemp.Send(component.LangText("Enter your phone number:") & " " & component.insTextbox("Phone", "150", "11", "", "Textbox"))

        strTemp.Send(component.InsButton("Call Now", "javascript:document.frmClick2Call.submit()"))

        strTemp.Send(component.endForm)

        Click2Call_Main = strTemp.HTMLsource
    End Function

    ''' <summary>
    ''' Logs in and asks the server to hang up the channel "SIP/" plus the current user's extension,
    ''' then logs off and drains the replies in the same way as the dial methods.
    ''' </summary>
    Public Sub Hangup_Channel()

        Using sock As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Dim endPt As New IPEndPoint(Net.IPAddress.Parse(component.Setup(GetModuleID, "AsteriskAddress")), CInt(Val(component.Setup(GetModuleID, "AsteriskPort"))))

        sock.Connect(endPt)

        sock.Send(Encoding.ASCII.GetBytes("Action: Login" & vbCrLf & "Username: " & component.Setup(GetModuleID, "AsteriskUser") & vbCrLf & "Secret: " & component.Setup(GetModuleID, "AsteriskPass") & vbCrLf & "ActionID: 1" & vbCrLf & vbCrLf))
        sock.Send(Encoding.ASCII.GetBytes("Action: Hangup" & vbCrLf & "Channel: SIP/" & component.GetUserInformation("AsteriskExt") & vbCrLf & vbCrLf))
        sock.Send(Encoding.ASCII.GetBytes("Action: Logoff" & vbCrLf & vbCrLf))
        sock.Shutdown(SocketShutdown.Send)
        Do While sock.Receive(New Byte(255) {}) > 0 : Loop
        End Using

    End Sub
    ''' <summary>
    ''' Returns a keypad that builds a number in a read-only box. Call and Hangup set the src of a
    ''' hidden zero-size iframe to admasterisk.aspx with the portal ID, so the page itself does not
    ''' reload.
    ''' </summary>
    Public Function Phone_Dialer() As String

        Dim strTemp As New StringBlock

        strTemp.Send("<script type=""text/javascript"" language=""JavaScript"">")
        strTemp.Send("function enterNumber(snum)")
        strTemp.Send("{")
        ' Each key press appends its character, including '*' and '#', to the end of the box.
        strTemp.Send("document.getElementById('pnumber').value = document.getElementById('pnumber').value + snum;")
        strTemp.Send("}")

        strTemp.Send("function clearNumber(snum)")
        strTemp.Send("{")
        strTemp.Send("document.getElementById('pnumber').value = '';")
        strTemp.Send("}")

        strTemp.Send("function dialNumber()")
        strTemp.Send("{")
        ' Sends the box contents as PhoneNumber with DoAction=SendCall, and then prefixes the box
        ' with "Calling " as visible feedback.
        strTemp.Send("document.getElementById('ajaxpublicframe').src='/cwadmin/admasterisk.aspx?DoAction=SendCall&PhoneNumber='+document.getElementById('pnumber').value+'&PortalID=" & component.intPortalID & "'")
        strTemp.Send("document.getElementById('pnumber').value = 'Calling '+document.getElementById('pnumber').value;")
        strTemp.Send("}")

        strTemp.Send("function hangupNumber()")
        strTemp.Send("{")
        strTemp.Send("document.getElementById('ajaxpublicframe').src='/cwadmin/admasterisk.aspx?DoAction=Hangup&PortalID=" & component.intPortalID & "'")
        ' unescape decodes any %-escapes in the translated text before the alert shows it.
        strTemp.Send("alert(unescape('" & component.LangText("Hangup") & "'));")
        strTemp.Send("}")

        strTemp.Send("</script>")

        'Call the AjaxPublic Frame to do communication...
        strTemp.Send("<div class=""contentstyle"" id=""ajaxpublic"" style=""display:none""><iframe id=""ajaxpublicframe"" name=""ajaxpublicframe"" style=""overflow: visible; width: 0px; height: 0px"" marginwidth=""0"" marginheight=""0"" src="""" frameborder=""0"" scrolling=""no""></iframe></div>")

        ' A 240x346 panel uses the phone image as its background. The transparent spacer images
        ' below sit over the drawn buttons in rows of three, placed only by their margins, so
        ' changing sizes or margins moves the click targets.
        strTemp.Send("<div style=""position:absolute;width:240px;height:346px;background-image: url(/images/admin/phone.gif);"">")
        strTemp.Send("<input type=""text"" id=""pnumber"" style=""margin-top:20px;margin-left:30px;width:180px;text-align:right;"" readonly=""readonly""/>")

        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Call Number", "", "", True, "", " style=""cursor:pointer;margin-top:23px;margin-left:30px;height:28px;width:50px;"" onclick=""dialNumber()"""))
        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Clear Number", "", "", True, "", " style=""cursor:pointer;margin-top:23px;margin-left:11px;height:28px;width:50px;"" onclick=""clearNumber()"""))
        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Hangup", "", "", True, "", " style=""cursor:pointer;margin-top:23px;margin-left:9px;height:28px;width:50px;"" onclick=""hangupNumber()"""))

        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Dial 1", "", "", True, "", " style=""cursor:pointer;margin-top:15px;margin-left:30px;height:40px;width:50px;"" onclick=""enterNumber('1')"""))
        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Dial 2", "", "", True, "", " style=""cursor:pointer;margin-top:15px;margin-left:11px;height:40px;width:50px;"" onclick=""enterNumber('2')"""))
        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Dial 3", "", "", True, "", " style=""cursor:pointer;margin-top:15px;margin-left:9px;height:40px;width:50px;"" onclick=""enterNumber('3')"""))

        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Dial 4", "", "", True, "", " style=""cursor:pointer;margin-top:7px;margin-left:30px;height:40px;width:50px;"" onclick=""enterNumber('4')"""))
        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Dial 5", "", "", True, "", " style=""cursor:pointer;margin-top:7px;margin-left:11px;height:40px;width:50px;"" onclick=""enterNumber('5')"""))
        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Dial 6", "", "", True, "", " style=""cursor:pointer;margin-top:7px;margin-left:9px;height:40px;width:50px;"" onclick=""enterNumber('6')"""))

        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Dial 7", "", "", True, "", " style=""cursor:pointer;margin-top:7px;margin-left:30px;height:40px;width:50px;"" onclick=""enterNumber('7')"""))
        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Dial 8", "", "", True, "", " style=""cursor:pointer;margin-top:7px;margin-left:11px;height:40px;width:50px;"" onclick=""enterNumber('8')"""))
        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Dial 9", "", "", True, "", " style=""cursor:pointer;margin-top:7px;margin-left:9px;height:40px;width:50px;"" onclick=""enterNumber('9')"""))

        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Dial *", "", "", True, "", " style=""cursor:pointer;margin-top:7px;margin-left:30px;height:38px;width:50px;"" onclick=""enterNumber('*')"""))
        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Dial 0", "", "", True, "", " style=""cursor:pointer;margin-top:7px;margin-left:11px;height:38px;width:50px;"" onclick=""enterNumber('0')"""))
        strTemp.Send(component.insImage("/images/admin/spacer.gif", "Dial #", "", "", True, "", " style=""cursor:pointer;margin-top:7px;margin-left:9px;height:38px;width:50px;"" onclick=""enterNumber('#')"""))

        strTemp.Send("</div>")

        Phone_Dialer = strTemp.HTMLsource
    End Function

    ''' <summary>
    ''' Returns "" for Nothing and otherwise removes every CR and LF, so "555" &amp; vbCrLf &amp;
    ''' "Action: Hangup" becomes "555Action: Hangup", one harmless header value.
    ''' </summary>
    Private Function AmiValue(ByVal sValue As String) As String
        If sValue Is Nothing Then Return ""
        Return sValue.Replace(vbCr, "").Replace(vbLf, "")
    End Function

End Class
