Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Web
Imports System.io
Public Class clsMessenger
  ''' <summary>
  ''' Shared by every method here for database work. Calls whose first argument is 1 return a
  ''' DataSet that is then read; calls with 0 run UPDATE, INSERT or DELETE statements, and their
  ''' result is not used.
  ''' </summary>
  Dim control as New clsDBOpen
  Dim component as New clsFunctions

  ''' <summary>
  ''' Module number passed to Setup, startTable, Points_Check_Redirect and Activity_Write, so every
  ''' setting, permission charge and log entry in this class is looked up under the same module.
  ''' </summary>
  Const GetModuleID As Long = 17
  ''' <summary>
  ''' Builds the inbox or sent-items list as HTML, one page at a time. Like every other entry point
  ''' here except Send and Delete, it first checks that the MessengerEnable setting equals "Enable"
  ''' (else error 200). It then calls RequireLogin and checks the permission key (else error 300).
  ''' </summary>
  Public Function USR_Messenger_Main() As String
    Dim Objects As New StringBlock
    Dim i, iPage, lFrom, lPerPage, lTo, plCount, lNewCount, lPageCount As Integer
    Dim objData As System.Data.DataSet

    iPage = 0 : lFrom = 0 : lNewCount = 0 : lPerPage = 0 : plCount = 0 : lPageCount = 0 : lTo = 0

    'CHECK IF MESSENGER IS AVAILABLE
    If component.Setup(GetModuleID, "MessengerEnable") = "Enable" Then
      
      ' RequireLogin runs before CompareKeys, so a visitor who is not logged in is dealt with by
      ' RequireLogin before the permission test below.
      component.RequireLogin(component.Security("MessengerAccess"))

      'CHECK PERMISSIONS
      If component.CompareKeys(component.Security("MessengerAccess"), True) Then

        objData = New DataSet
        ' Only the exact value "Sent" selects the sent table filtered by sender; any other or
        ' missing Type shows the inbox filtered by recipient. In both queries the Username
        ' subselect is the other party's name, and rows come newest first.
        If component.Request("Type") = "Sent" Then
          objData = control.ExecuteSQL(1, "SELECT *," & component.Upload_SQL_Select("", 63, "1", "FileName", "MessengerSent.ToUserID") & ",(SELECT Username FROM Members WHERE UserID=MessengerSent.ToUserID) AS Username FROM MessengerSent WHERE FromUserID='" & component.Session_User_ID & "' ORDER BY DateSent DESC")
        Else
          objData = control.ExecuteSQL(1, "SELECT *," & component.Upload_SQL_Select("", 63, "1", "FileName", "Messenger.FromUserID") & ",(SELECT Username FROM Members WHERE UserID=Messenger.FromUserID) AS Username FROM Messenger WHERE ToUserID='" & component.Session_User_ID & "' ORDER BY DateSent DESC")
        End If

        ' Val turns a missing or non-numeric Page into 0, which the check below treats as page 1.
        iPage = CInt(Val(component.Request("Page")))

        ' lPerPage holds one less than the configured page size, because lFrom to lTo is an
        ' inclusive range. With RecPerAPage = 10, lPerPage = 9, and rows 0 to 9 give ten rows.
        lPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
        plCount = objData.Tables(0).Rows.Count

        'CALCULATE HOW MANY PAGES
        If lPerPage > 0 Then lPageCount = CInt(plCount / lPerPage)

        If iPage <= 1 Then
          lFrom = 0 : iPage = 1
        Else
          ' This equals (iPage - 1) * (lPerPage + 1), the first row of the requested page. With
          ' lPerPage = 9 and iPage = 2: 18 - 9 + 2 - 1 = 10, so page 2 shows rows 10 to 19.
          lFrom = (iPage * lPerPage) - lPerPage + iPage - 1
        End If
        lTo = lFrom + lPerPage

        ' Clamps the last index when the list ends early. With 15 rows on page 2, lTo drops from
        ' 19 to 14. When plCount equals lTo, no clamp happens and the Exit For inside the loop
        ' stops at the missing row instead.
        If plCount < lTo Then lTo = plCount - 1

        If objData.Tables(0).Rows.Count > 0 Then

          Objects.Send(component.startForm("messenger.aspx?DoAction=Delete", "msgForm"))
          Objects.Send(component.insHidden("Type", component.Request("Type")))
          Objects.Send(component.startTable(GetModuleID))
          Objects.Send(component.startRow)
          ' With a single message the header cell is left empty; otherwise it holds a check-all
          ' box whose onclick passes its checked state to boxcheck for the whole form.
          If plCount = 1 Then
            Objects.Send(component.drawColumn(1, , , True))
          Else
            Objects.Send(component.drawColumn(1, , component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
          End If
          If component.Request("Type") = "Sent" Then
            Objects.Send(component.drawColumn(2, , "To", True))
          Else
            Objects.Send(component.drawColumn(2, , "From", True))
          End If
          Objects.Send(component.drawColumn(3, , "Subject", True))
          Objects.Send(component.drawColumn(4, , "Date", True))
          Objects.Send(component.endRow)

          ' lNewCount counts the rows actually drawn on this page and is passed to drawColumn with
          ' every cell of the row.
          For i = lFrom To lTo
            ' Guards the case where lTo equals the row count (see the clamp above), so Rows(i) is
            ' never read one past the end.
            If objData.Tables(0).Rows.Count = i Then
              Exit For
            End If
            lNewCount = lNewCount + 1
            Objects.Send(component.startRow)
            ' Each row gets a MsgID checkbox carrying the message ID. The Delete button below
            ' posts these to USR_Messenger_Delete, which splits the value on commas.
            Objects.Send(component.drawColumn(1, lNewCount, component.insCheckbox("MsgID", component.openNull(objData.Tables(0).Rows(i)("ID"))), False))

            If component.Request("Type") = "Sent" Then
              Objects.Send(component.drawColumn(2, lNewCount, component.LoadImage(component.openNull(objData.Tables(0).Rows(i)("FileName")), 63, 1, False, "left") & " " & component.insHref("userinfo.aspx?UserID=" & component.openNull(objData.Tables(0).Rows(i)("ToUserID")), component.openNull(objData.Tables(0).Rows(i)("Username"))), False))
              Objects.Send(component.drawColumn(3, lNewCount, component.insHref("messenger.aspx?DoAction=Display&Type=Sent&ID=" & component.openNull(objData.Tables(0).Rows(i)("ID")), HttpUtility.HtmlEncode(component.openNull(objData.Tables(0).Rows(i)("Subject")))), False))
            Else
              ' Inbox rows whose ReadNew flag is false get a bold "New" marker after the sender's
              ' name. USR_Messenger_Display sets ReadNew to 1 when the message is opened.
              Objects.Send(component.drawColumn(2, lNewCount, component.LoadImage(component.openNull(objData.Tables(0).Rows(i)("FileName")), 63, 1, False, "left") & " " & component.insHref("userinfo.aspx?UserID=" & component.openNull(objData.Tables(0).Rows(i)("FromUserID")), component.openNull(objData.Tables(0).Rows(i)("Username"))) & IIf(component.openBoolean(objData.Tables(0).Rows(i)("ReadNew")), "", " - <b>" & component.LangText("New") & "</b>"), False))
              Objects.Send(component.drawColumn(3, lNewCount, component.insHref("messenger.aspx?DoAction=Display&Type=Inbox&ID=" & component.openNull(objData.Tables(0).Rows(i)("ID")), HttpUtility.HtmlEncode(component.openNull(objData.Tables(0).Rows(i)("Subject")))), False))
            End If
            Objects.Send(component.drawColumn(4, lNewCount, component.openNull(objData.Tables(0).Rows(i)("DateSent")), False))
            Objects.Send(component.endRow)
          Next

          ' The Delete button submits msgForm by script. The hidden Type field written above tells
          ' USR_Messenger_Delete which table to delete from.
          Objects.Send(component.drawColumn(1, lNewCount, component.InsButton("Delete", "javascript:document.msgForm.submit();", "delete.png"), False, , 4))
          Objects.Send(component.endTable)
          Objects.Send(component.endForm)
        Else
          Objects.Send("<p class=""errorMsg"">" & component.LangText("There currently aren't any messages to display.") & "</p>")
        End If

        objData.Dispose()

        ' The page links are written even when there are no messages. They get the reduced
        ' lPerPage value, and the link base keeps the URL-encoded Type so paging stays in the same
        ' folder.
        Objects.Send(component.PageList(plCount, lPerPage, iPage, "messenger.aspx?Type=" & clsEncoding.UrlEncode(component.Request("Type")) & "&"))

      Else
        Objects.Send(component.Error_Show(300))
      End If

    Else
      Objects.Send(component.Error_Show(200))
    End If

    USR_Messenger_Main = Objects.HTMLsource
  End Function

  ''' <summary>
  ''' Renders the compose form. When an ID is given, the subject and body are prefilled from a
  ''' message the current user received. Both the Reply and the Forward buttons in
  ''' USR_Messenger_Display reach this method.
  ''' </summary>
  Public Function USR_Messenger_Compose() As String
    Dim Objects As New StringBlock
    Dim objData As System.Data.DataSet
    Dim strSubject, strBody As String

    strSubject = "" : strBody = ""

    'CHECK IF MESSENGER IS AVAILABLE
    If component.Setup(GetModuleID, "MessengerEnable") = "Enable" Then

      component.RequireLogin(component.Security("MessengerCompose"))
      'CHECK PERMISSIONS
      If component.CompareKeys(component.Security("MessengerCompose"), True) Then

        ' Val gives 0 for a missing or non-numeric ID, so the form starts blank. The query's
        ' ToUserID filter means only a message in the current user's own inbox can be quoted; any
        ' other ID yields no row and blank fields.
        If Val(component.Request("ID")) <> 0 Then 'LOAD EXISTING MESSAGE DATA FOR REPLY
          objData = New DataSet
          objData = control.ExecuteSQL(1, "SELECT * FROM Messenger WHERE ID='" & component.FixWord(component.Request("ID")) & "' AND ToUserID='" & component.Session_User_ID & "'")
          If objData.Tables(0).Rows.Count <= 0 Then
            strSubject = "" : strBody = ""
          Else
            ' The loaded subject always gets the "RE: " prefix, and the old message is placed
            ' under a divider in the editor body.
            strSubject = "RE: " & component.openNull(objData.Tables(0).Rows(0)("Subject"))
            strBody = "<br/><br/>--------------------------------------------------<br/>" & component.openNull(objData.Tables(0).Rows(0)("Message"))
          End If
          objData.Dispose()
        Else
          strSubject = "" : strBody = ""
        End If

        'START OUTPUT DATA
        Objects.Send(component.Verify_Form("frmCompose", "txtToUsername", "To", "String", "START", "", "", "Verify"))
        ' The START and END markers bracket three field checks for frmCompose. The generated
        ' function is named Verify, and the Send Message button below calls javascript:Verify().
        Objects.Send(component.Verify_Form("frmCompose", "txtSubject", "Subject", "String", "", "", "", "Verify"))
        Objects.Send(component.Verify_Form("frmCompose", "Message", "Message Body", "WYSIWYG", "END", "", "", "Verify"))
        Objects.Send(component.startFieldset("messenger.aspx?DoAction=Send", "Compose a New Message", "Compose"))
        Objects.Send(component.insHidden("EmailSent", "True"))
        Objects.Send(component.makeLabel("From"))
        Objects.Send(component.Session_User_Name & "<br/>")
        Objects.Send(component.makeLabel("To", True))
        ' Prefilled from the ToUsername query value, which the Reply button and the user search
        ' links both supply.
        Objects.Send(component.insTextbox("txtToUsername", "100", "25", component.Request("ToUsername")) & " ")
        If component.CompareKeys(component.Security("MessengerMass"), True) Then
          ' Shown only to holders of MessengerMass. It puts the literal [MASS_MESSAGE] into the To
          ' box, and USR_Messenger_Send checks for that text together with the same permission.
          Objects.Send(component.InsButton("Mass Message", "javascript:document.frmCompose.txtToUsername.value='[MASS_MESSAGE]';", "email.png"))
        End If
        Objects.Send("<br/>")
        Objects.Send(component.makeLabel("Subject", True))
        Objects.Send(component.insTextbox("txtSubject", "250", "100", strSubject) & "<br/>")
        Objects.Send(component.insWYSIWYG("Message", "540", "300", "Compose", strBody) & "<br/>")
        Objects.Send("<div class=""fieldsetButton"">" & component.InsButton("Send Message", "javascript:Verify()") & "</div>")
        Objects.Send(component.endFieldset)
      Else
        Objects.Send(component.Error_Show(300))
      End If

    Else
      Objects.Send(component.Error_Show(200))
    End If

    USR_Messenger_Compose = Objects.HTMLsource
  End Function

  ''' <summary>
  ''' Shows one message with its sender, recipient, date, subject and the sender's picture. For
  ''' inbox messages it also marks the message read and adds Block, Forward and Reply buttons.
  ''' </summary>
  Public Function USR_Messenger_Display() As String
    Dim Objects As New StringBlock
    Dim objData As System.Data.DataSet

    'CHECK IF MESSENGER IS AVAILABLE
    If component.Setup(GetModuleID, "MessengerEnable") = "Enable" Then
      component.RequireLogin(component.Security("MessengerRead"))
      'CHECK PERMISSIONS
      If component.CompareKeys(component.Security("MessengerRead"), True) Then
        'FLAG MESSAGEID READ
        control.ExecuteSQL(0, "UPDATE  Messenger SET Messenger.ReadNew=1 WHERE ID='" & component.FixWord(component.Request("ID")) & "' AND ToUserID='" & component.Session_User_ID & "'")

        objData = New DataSet
        If component.Request("Type") = "Sent" Then
          ' In both branches the picture column is taken from FromUserID, so the sender's image is
          ' shown. ToUsername and FromUsername are resolved from Members.
          objData = control.ExecuteSQL(1, "SELECT *," & component.Upload_SQL_Select("", 63, "1", "FileName", "MessengerSent.FromUserID") & ",(SELECT Username FROM Members WHERE UserID=MessengerSent.ToUserID) AS ToUsername,(SELECT Username FROM Members WHERE UserID=MessengerSent.FromUserID) AS FromUsername FROM MessengerSent WHERE FromUserID='" & component.Session_User_ID & "' AND ID='" & component.FixWord(component.Request("ID")) & "'")
        Else
          objData = control.ExecuteSQL(1, "SELECT *," & component.Upload_SQL_Select("", 63, "1", "FileName", "Messenger.FromUserID") & ",(SELECT Username FROM Members WHERE UserID=Messenger.ToUserID) AS ToUsername,(SELECT Username FROM Members WHERE UserID=Messenger.FromUserID) AS FromUsername FROM Messenger WHERE ToUserID='" & component.Session_User_ID & "' AND ID='" & component.FixWord(component.Request("ID")) & "'")
        End If

        ' An ID that does not exist, or that belongs to another user's folder, matches no row
        ' because of the owner filter, and error 102 is shown.
        If objData.Tables(0).Rows.Count = 0 Then
          Objects.Send(component.Error_Show(102))
        Else
          Objects.Send("<table width=""100%"" align=""center"" class=""Table"">")

          'FIRST ROW (NOT EXPLEMENTED NUMBER OF OBJECTS
          Objects.Send("<tr class=""TableBody1"">")
          Objects.Send("<td valign=""top"" width=""200""><table><tr>")
          Objects.Send("<td><b>" & component.LangText("From") & "</b></td>")
          Objects.Send("<td>" & component.insHref("userinfo.aspx?UserID=" & component.openNull(objData.Tables(0).Rows(0)("FromUserID")), component.openNull(objData.Tables(0).Rows(0)("FromUsername"))) & "</td>")
          Objects.Send("</tr><tr class=""TableBody1"">")
          Objects.Send("<td><b>" & component.LangText("To") & "</b></td>")
          Objects.Send("<td>" & component.openNull(objData.Tables(0).Rows(0)("ToUsername")) & "</td>")
          Objects.Send("</tr><tr class=""TableBody1"">")
          Objects.Send("<td><b>" & component.LangText("Date") & "</b></td>")
          Objects.Send("<td>" & component.openNull(objData.Tables(0).Rows(0)("DateSent")) & "</td>")
          Objects.Send("</tr><tr class=""TableBody1"">")
          Objects.Send("<td><b>" & component.LangText("Subject") & "</b></td>")
          ' The subject is HTML-encoded here, as in the list view.
          Objects.Send("<td>" & HttpUtility.HtmlEncode(component.openNull(objData.Tables(0).Rows(0)("Subject"))) & "</td>")
          Objects.Send("</tr></table></td>")
          Objects.Send("<td valign=""top"" align=""right"">" & component.LoadImage(component.openNull(objData.Tables(0).Rows(0)("FileName")), 63, 1) & "</td>")
          Objects.Send("</tr>")

          'output block messenger, forward, reply
          If component.Request("Type") <> "Sent" Then
            Objects.Send("<tr class=""TableBody1"">")
            Objects.Send("<td colspan=""2"" align=""right""><table border=""0"" cellpadding=""2"" cellspacing=""0""><tr>")
            ' The block link carries the sender's UserID and the current message ID back to
            ' messenger.aspx with DoAction=Block.
            Objects.Send("<td align=""right"">" & component.InsButton("Block Sender", "messenger.aspx?DoAction=Block&UserID=" & component.openNull(objData.Tables(0).Rows(0)("FromUserID")) & "&ID=" & clsEncoding.UrlEncode(component.Request("ID")), "block_email.png") & "</td>")
            Objects.Send("<td align=""right"">" & component.InsButton("Forward", "messenger.aspx?DoAction=Compose&ID=" & clsEncoding.UrlEncode(component.Request("ID")), "forward.png") & "</td>")
            ' Reply passes the sender's username as ToUsername, which the compose form puts in the
            ' To box. Forward omits it, so the To box starts empty.
            Objects.Send("<td align=""right"">" & component.InsButton("Reply", "messenger.aspx?DoAction=Compose&ToUsername=" & clsEncoding.UrlEncode(component.openNull(objData.Tables(0).Rows(0)("FromUsername"))) & "&ID=" & clsEncoding.UrlEncode(component.Request("ID")), "reply.png") & "</td>")
            Objects.Send("</tr></table></td>")
            Objects.Send("</tr>")
          End If

          'SECOND ROW (EXPLEMENTED NUMBER OF OBJECTS
          Objects.Send("<tr class=""TableBody2"">")
          ' The body is not HTML-encoded. It only passes through CleanFaces, so markup stored from
          ' the WYSIWYG editor is output as markup.
          Objects.Send("<td colspan=""2"">" & component.CleanFaces(component.openNull(objData.Tables(0).Rows(0)("Message"))) & "</td>")
          Objects.Send("</tr>")

          Objects.Send("</table>")
        End If

        objData.Dispose()
      Else
        Objects.Send(component.Error_Show(300))
      End If

    Else
      Objects.Send(component.Error_Show(200))
    End If

    USR_Messenger_Display = Objects.HTMLsource
  End Function

  ''' <summary>
  ''' Shows a username search box. When Keywords is present, it lists matching members, each linked
  ''' to the compose form with the name prefilled.
  ''' </summary>
  Public Function USR_Messenger_Find() As String
    Dim Objects As New StringBlock
    Dim i As Integer
    Dim objData As System.Data.DataSet
    Dim row as System.Data.DataRow

    i = 0

    'CHECK IF MESSENGER IS AVAILABLE
    If component.Setup(GetModuleID, "MessengerEnable") = "Enable" Then
      component.RequireLogin(component.Security("MessengerFind"))
      'CHECK PERMISSIONS
      If component.CompareKeys(component.Security("MessengerFind"), True) Then

        Objects.Send(component.startForm("messenger.aspx?DoAction=Find", "frmSearchMessenger"))
        Objects.Send("<table align=""center""><tr>")
        Objects.Send("<td><b>" & component.LangText("Find a user") & "</b> " & component.insTextbox("Keywords", "150", "200", component.Request("Keywords")) & "</td>")
        Objects.Send("<td>" & component.InsButton("Go", "javascript:document.frmSearchMessenger.submit()") & "</td>")
        Objects.Send("</tr></table>")
        Objects.Send(component.endForm)

        ' No query runs until Keywords is non-empty, so the first visit shows only the form.
        If component.Request("Keywords") <> "" Then

          objData = New DataSet
          ' The LIKE pattern wraps the keyword in % on both sides, so any username containing it
          ' matches. For example "an" matches "Dan" and "Anna"; results are sorted by username.
          objData = control.ExecuteSQL(1, "SELECT * FROM Members WHERE Username LIKE '%" & component.FixWord(component.Request("Keywords")) & "%' ORDER BY Username")

          If objData.Tables(0).Rows.Count = 0 Then
            Objects.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no match found.") & "</p>")
          Else
            Objects.Send("<br/>")
            Objects.Send("<table width=""95%"" align=""center"" class=""Table"">")            
            Objects.Send("<tr class=""TableHeader"">")
            Objects.Send("<td><b>" & component.LangText("Username") & "</b></td>")
            Objects.Send("<td><b>" & component.LangText("City / State") & "</b></td>")
            Objects.Send("<td><b>" & component.LangText("Last Login") & "</b></td>")
            Objects.Send("<td><b>" & component.LangText("Account Created") & "</b></td>")
            Objects.Send("</tr>")

            For Each row in objData.Tables(0).Rows
              ' Rows with an empty username are skipped. i counts only drawn rows, so the
              ' alternating row style from OffSetRows stays regular.
              If component.openNull(row("Username")) <> "" Then
                i = i + 1
                If component.OffSetRows(i) Then
                  Objects.Send("<tr class=""TableBody1"">")
                Else
                  Objects.Send("<tr class=""TableBody2"">")
                End If

                Objects.Send("<td>" & component.insHref("messenger.aspx?DoAction=Compose&ToUsername=" & component.openNull(row("Username")), component.openNull(row("Username"))) & "</td>")
                ' When City is empty, "Not Entered" is shown even if State has a value.
                If component.openNull(row("City")) <> "" Then
                  Objects.Send("<td>" & component.openNull(row("City")) & ", " & component.openNull(row("State")) & "</td>")
                Else
                  Objects.Send("<td><b>" & component.LangText("Not Entered") & "</b></td>")
                End If
                Objects.Send("<td>" & component.openNull(row("LastLogin")) & "</td>")
                Objects.Send("<td>" & component.openNull(row("CreateDate")) & "</td>")

                Objects.Send("</tr>")
              End If
            Next

            Objects.Send("</table>")
          End If

          objData.Dispose()

        End If

      Else
        Objects.Send(component.Error_Show(300))
      End If

    Else
      Objects.Send(component.Error_Show(200))
    End If

    USR_Messenger_Find = Objects.HTMLsource
  End Function

  ''' <summary>
  ''' Manages the current user's blocked-sender list in one request. An optional add (SaveBlock) or
  ''' remove (DeleteBlock) runs first, then the list is redrawn and the add form is shown.
  ''' </summary>
  Public Function USR_Messenger_Block() As String
    Dim Objects As New StringBlock
    Dim i As Integer
    Dim objData As System.Data.DataSet
    Dim row as System.Data.DataRow

    i = 0

    'CHECK IF MESSENGER IS AVAILABLE
    If component.Setup(GetModuleID, "MessengerEnable") = "Enable" Then
      component.RequireLogin(component.Security("MessengerAccess"))
      'CHECK PERMISSIONS
      If component.CompareKeys(component.Security("MessengerAccess"), True) Then

        objData = New DataSet 

        ' SaveBlock resolves the typed username to a UserID. An unknown name writes an error and
        ' inserts nothing. A known one stores the pair with the current user as owner; nothing
        ' here looks for an existing pair first.
        If component.Request("DoAction")="SaveBlock" Then
          objData=control.ExecuteSQL(1,"SELECT UserID FROM Members WHERE UserName='" & component.FixWord(component.Request("UserName")) & "'")
          If objData.Tables(0).Rows.Count=0 Then
            Objects.Send("<p class=""errorMsg"">" & component.LangText("Username does not exist.") & "</p>")
          Else 
            control.ExecuteSQL(0,"INSERT INTO MessengerBlocked (UserID, FromUserID) VALUES('" & component.Session_User_ID & "', '" & component.openNull(objData.Tables(0).Rows(0)("UserID"), True) & "')")
            Objects.Send("<p class=""successMsg"">" & component.LangText("Username successfully added.") & "</p>")
          end if
          objData.Dispose()
        end if

        if component.Request("DoAction")="DeleteBlock" Then
          ' The UserID filter limits the delete to the current user's own block entries.
          control.ExecuteSQL(0,"DELETE FROM MessengerBlocked WHERE ID='" & component.FixWord(component.Request("ID")) & "' AND UserID='" & component.Session_User_ID & "'")
        end if

        ' Read after any add or delete above, so the list already reflects this request's change.
        ' Only names with a matching Members row appear.
        objData=control.ExecuteSQL(1,"SELECT MB.ID,M.Username FROM MessengerBlocked AS MB,Members AS M WHERE MB.FromUserID=M.UserID AND MB.UserID='" & component.Session_User_ID & "' ORDER BY M.Username")
        
        If objData.Tables(0).Rows.Count>0 Then
          Objects.Send("<table width=""300"" align=""center"" class=""Table"">") 
          Objects.Send("<tr class=""TableHeader"">")
          Objects.Send("<td><b>" & component.LangText("From Username") & "</b></td>")
          Objects.Send("<td><b>" & component.LangText("Delete") & "</b></td>")
          Objects.Send("</tr>")

          For Each row in objData.Tables(0).Rows
            i = i+1
            If component.OffSetRows(i) Then
              Objects.Send("<tr class=""TableBody1"">")
            Else
              Objects.Send("<tr class=""TableBody2"">")
            End If
            Objects.Send("<td>" & component.openNull(row("Username")) & "</td>")
            ' Removal is a plain link that reloads this page with DoAction=DeleteBlock and the
            ' entry's ID.
            Objects.Send("<td width=""30"">" & component.InsButton("Delete","javascript:document.location.href='messenger.aspx?ID=" & component.openNull(row("ID")) & "&DoAction=DeleteBlock';","delete.png") & "</td>")
            Objects.Send("</tr>")
          Next 

          Objects.Send("</table>")
        End If

        objData.Dispose()
        ' The validation block holds only the Username check, closed by an END call with empty
        ' field arguments. The Save button calls its Verify function.
        Objects.Send(component.Verify_Form("frmBlockUser","Username","Username","String","START","","","Verify"))
        Objects.Send(component.Verify_Form("frmBlockUser","","","","END","","","Verify"))
        Objects.Send(component.startForm("messenger.aspx?DoAction=SaveBlock","frmBlockUser"))
        Objects.Send("<table align=""center"" class=""Table"">")
        Objects.Send("<tr class=""TableHeader"">")
        Objects.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Add a Username") & "</b></td>")
        Objects.Send("</tr><tr class=""TableBody1"">")
        Objects.Send("<td><b>" & component.LangText("Username") & "</b></td>")
        Objects.Send("<td>" & component.insTextbox("Username","250","25","") & "</td>")
        Objects.Send("</tr><tr class=""TableBody1"">")
        Objects.Send("<td colspan=""2"" align=""center"">" & component.InsButton("Save","javascript:Verify()") & "</td>")
        Objects.Send("</tr></table>")
        Objects.Send(component.endForm)

      Else
        Objects.Send(component.Error_Show(300))
      End If

    Else
      Objects.Send(component.Error_Show(200))
    End If

    USR_Messenger_Block = Objects.HTMLsource
  End Function

  ''' <summary>
  ''' Deletes every message ID posted in msgID from the current user's inbox or sent table, chosen
  ''' by Type, then redirects back to that folder.
  ''' </summary>
  Public Sub USR_Messenger_Delete()
    Dim strMessageIDSplit() As String
    Dim i As Integer

    ' The posted checkbox values arrive as one comma-separated string; each piece is cleaned by
    ' FixWord before use.
    strMessageIDSplit = split(component.Request("msgID"), ",")

    For i = 0 To UBound(strMessageIDSplit)
      If component.Request("Type") = "Sent" Then
        ' The owner filter means IDs belonging to other users match nothing and are left
        ' untouched.
        control.ExecuteSQL(0, "DELETE FROM MessengerSent WHERE ID='" & component.FixWord(strMessageIDSplit(i)) & "' AND FromUserID='" & component.Session_User_ID & "'")
      Else
        control.ExecuteSQL(0, "DELETE FROM Messenger WHERE ID='" & component.FixWord(strMessageIDSplit(i)) & "' AND ToUserID='" & component.Session_User_ID & "'")
      End If
    Next

    ' The redirect keeps the user in the folder they deleted from.
    If component.Request("Type") = "Sent" Then
      component.Redirect("messenger.aspx?Type=Sent")
    Else
      component.Redirect("messenger.aspx")
    End If

  End Sub

  ''' <summary>
  ''' Sends a message to one member, or to every active member for a mass message. Each delivery
  ''' sends a notification email and writes both an inbox row and a sent-items row. It returns a
  ''' success or error paragraph.
  ''' </summary>
  Public Function USR_Messenger_Send() As String
    Dim Objects As New StringBlock
    Dim ToEmailAddress, AdminEmailAddress, EmailSubject, EmailMessage, EmailDaysExpired As String
    Dim EmailNotFound As Boolean
    Dim lCount As Long
    Dim objData As System.Data.DataSet
    Dim dataRows as DataRow

    Dim tempStr As String

    ToEmailAddress = "" : EmailSubject = "" : EmailMessage = "" : AdminEmailAddress = "" : EmailDaysExpired = ""
    EmailNotFound = False : tempStr = ""
    AdminEmailAddress = component.Setup(GetModuleID, "AdminEmailAddress")
    ' MessengerDeleteDays sets each stored message's ExpireDate. A value of "30" gives now plus 30
    ' days; Val makes a missing or non-numeric value 0, so the message expires on the day it is
    ' sent.
    EmailDaysExpired = component.Setup(GetModuleID, "MessengerDeleteDays")
    lCount = 0

    'CHECK PERMISSIONS
    component.RequireLogin(component.Security("MessengerCompose"))
    ' On failure the error HTML is the whole result; the points check and all sending below are
    ' skipped.
    If component.CompareKeys(component.Security("MessengerCompose"), True) = False Then
      USR_Messenger_Send = component.Error_Show(300)     
    Else
      ' Runs before any recipient lookup, so the points check applies to every send attempt that
      ' passes the permission test.
      component.Points_Check_Redirect(GetModuleID, "PostSendMessage")

      objData = New DataSet
      'CHECK FOR MASS MESSAGE
      If component.Request("txtToUserName") = "[MASS_MESSAGE]" And component.CompareKeys(component.Security("MessengerMass"), True) Then
        ' Every active, non-deleted member of the current portal receives the message, the sender
        ' included.
        objData = control.ExecuteSQL(1, "SELECT UserID,Username,EmailAddress FROM Members WHERE PortalID='" & component.intPortalID & "' AND Active='1' AND Deleted='0'")
        If objData.Tables(0).Rows.Count > 0 Then
          EmailSubject = component.LangText("You have a new message at ~~" & component.GetSiteName & "~~")

          EmailMessage = component.LangText("You have received a new message from ~~" & component.Session_User_Name & "~~") & "<br/><br/>" & component.LangText("To read this message please login to") & " " & component.insHref(component.GetSiteDomain & "messenger.aspx", component.GetSiteDomain & "messenger.aspx") & "."

          For Each dataRows In objData.Tables(0).Rows
            ' lCount counts recipients and is reported in the success message; with no members it
            ' stays 0.
            lCount = lCount + 1
            component.Send_Email(component.openNull(dataRows("EmailAddress")), AdminEmailAddress, AdminEmailAddress, EmailSubject, EmailMessage)
            ' Each recipient gets its own inbox row and its own sent-items row, so the sender's
            ' Sent folder gains one entry per member.
            control.ExecuteSQL(0, "INSERT INTO Messenger(ToUserID, FromUserID, DateSent, ExpireDate, Subject, Message, ReadNew) VALUES('" & component.openNull(dataRows("UserID"), True) & "', '" & component.Session_User_ID & "', '" & Now() & "', '" & component.Format_Date(DateAdd(DateInterval.Day, CInt(Val(EmailDaysExpired)), Now())) & "', '" & component.FixWord(component.Request("txtSubject")) & "', '" & component.FixWord(component.Request("Message")) & "', 0)")
            control.ExecuteSQL(0, "INSERT INTO MessengerSent(ToUserID, FromUserID, DateSent, ExpireDate, Subject, Message) VALUES('" & component.openNull(dataRows("UserID"), True) & "', '" & component.Session_User_ID & "', '" & Now() & "', '" & component.Format_Date(DateAdd(DateInterval.Day, CInt(Val(EmailDaysExpired)), Now())) & "', '" & component.FixWord(component.Request("txtSubject")) & "', '" & component.FixWord(component.Request("Message")) & "')")
          Next
        End If
        objData.Dispose()

        Objects.Send("<p class=""successMsg"">" & component.LangText("Your message has been successfully sent to ~~" & lCount & "~~ users.") & "</p>")
      Else
        If Instr(component.Request("txtToUserName"), "@") = 0 And Instr(component.Request("txtToUserName"), ".") = 0 Then
          objData = control.ExecuteSQL(1, "SELECT * FROM Members WHERE UserName='" & component.FixWord(component.Request("txtToUserName")) & "' AND Active='1' AND Deleted='0'")          
          If objData.Tables(0).Rows.Count = 0 Then
            ' No active, non-deleted member with that username makes the send fail with the
            ' not-found message below.
            EmailNotFound = True
          Else
            EmailNotFound = False
            ToEmailAddress = component.openNull(objData.Tables(0).Rows(0)("EmailAddress"))
          End If
          objData.Dispose()
        Else
          ToEmailAddress = component.Request("txtToUserName")
          EmailSubject = component.Request("txtSubject")
          EmailMessage = component.Request("Message")
        End If
        ' Looks for a block entry in which the recipient has blocked the current user. The
        ' recipient's ID comes from GetUserID applied to the raw To text.
        objData = control.ExecuteSQL(1, "SELECT * FROM MessengerBlocked WHERE UserID='" & component.FixWord(component.GetUserID(component.Request("txtToUserName"))) & "' AND FromUserID='" & component.Session_User_ID & "'")
        
        If objData.Tables(0).Rows.Count = 0 Then
          ' When no block exists, the subject and message set for the email-address branch are
          ' replaced by the standard notification text, so the email never carries the message
          ' body.
          EmailSubject = component.LangText("You have a new message at ~~" & component.GetSiteName & "~~")
          EmailMessage = component.LangText("You have received a new message from ~~" & component.Session_User_Name & "~~.") & "<br/><br/>" & component.LangText("To read this message please login to") & " " & component.insHref(component.GetSiteDomain & "messenger.aspx", component.GetSiteDomain & "messenger.aspx") & "."          
        Else
          ' A block sets the same flag as an unknown username, so a blocked sender sees the
          ' "wasn't found" message.
          EmailNotFound = True
        End If
        objData.Dispose()
                
        tempStr = component.LangText("Message successfully sent to user.") & vbCrLf
        tempStr = tempStr & component.LangText("To Username: ~~" & component.Request("txtToUserName") & "~~") & vbCrLf
        tempStr = tempStr & component.LangText("From Username: ~~" & component.Session_User_Name & "~~") & vbCrLf
        tempStr = tempStr & component.LangText("Subject: ~~" & component.Request("txtSubject") & "~~") & vbCrLf
        tempStr = tempStr & component.Request("Message") & vbCrLf

        ' The activity entry is written before the found or not-found branch, so failed attempts
        ' are logged as well.
        component.Activity_Write("SENDMESSAGE", tempStr, GetModuleID)

        If EmailNotFound = True Then 'EMAIL WASNT FOUND ON DATABASE
          Objects.Send("<p class=""errorMsg"">" & component.LangText("The username ~~" & HttpUtility.HtmlEncode(component.Request("txtToUserName")) & "~~ wasn't found on our database.") & "</p>")
          Objects.Send("<p>" & component.insHref("javascript:history.back(1)", "Go Back", "", True) & "</p>")
        Else 'SEND EMAIL
          ' The notification goes to ToEmailAddress with the admin address as both sender values.
          ' The stored rows use the recipient ID from GetUserID and the submitted subject and
          ' body, each cleaned with FixWord.
          component.Send_Email(ToEmailAddress, AdminEmailAddress, AdminEmailAddress, EmailSubject, EmailMessage)

          control.ExecuteSQL(0, "INSERT INTO Messenger(ToUserID, FromUserID, DateSent, ExpireDate, Subject, Message, ReadNew) VALUES('" & component.FixWord(component.GetUserID(component.Request("txtToUserName"))) & "', '" & component.Session_User_ID & "', '" & component.Format_Date(Now()) & "', '" & component.Format_Date(DateAdd(DateInterval.Day, CInt(Val(EmailDaysExpired)), Now())) & "', '" & component.FixWord(component.Request("txtSubject")) & "', '" & component.FixWord(component.Request("Message")) & "', 0)")
          control.ExecuteSQL(0, "INSERT INTO MessengerSent(ToUserID, FromUserID, DateSent, ExpireDate, Subject, Message) VALUES('" & component.FixWord(component.GetUserID(component.Request("txtToUserName"))) & "', '" & component.Session_User_ID & "', '" & component.Format_Date(Now()) & "', '" & component.Format_Date(DateAdd(DateInterval.Day, CInt(Val(EmailDaysExpired)), Now())) & "', '" & component.FixWord(component.Request("txtSubject")) & "', '" & component.FixWord(component.Request("Message")) & "')")
          Objects.Send("<p class=""successMsg"">" & component.LangText("Your message has been successfully sent to ~~" & HttpUtility.HtmlEncode(component.Request("txtToUserName")) & "~~.") & "</p>")
        End If

      End If

      ' Reached only when the permission check passed; the failure branch set the return value
      ' earlier.
      USR_Messenger_Send = Objects.HTMLsource
    End If

  End Function

End Class
