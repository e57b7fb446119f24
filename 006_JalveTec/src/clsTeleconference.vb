''' <summary>
''' Builds the HTML for chat room administration and for the member chat window, and records chat
''' activity in the ChatRooms, OnlineUsers and ChatMessages tables. The admin methods list rooms a
''' page at a time, render an add or edit form, and save that form back through UpdateRecord. The
''' member methods list rooms that open a popup; USR_Chat_Load marks the user as chatting, posts a
''' join line and then assembles the pickers, message pane, user list and input bar from the other
''' USR_ methods. Later polls and posts go through USR_Chat_Frame_Window, USR_Chat_User_Count,
''' USR_Chat_Message_Save and USR_Chat_Logoff, all keyed by the RoomID request value. The
''' OnlineUsers flags isChatting and RoomID are shared state: user lists and counts only see members
''' whose row has isChatting='1' and a matching RoomID.
''' </summary>
Public Class clsTeleconference
    '**************************************************************************************************
    '** CLASS:			clsTeleconference
    '**************************************************************************************************
    '** FUNCTIONS INCLUDED:
    '		* ADM_Chat_Rooms_Manage
    '		* ADM_Chat_Rooms_Save
    '		* ADM_Chat_Rooms_Modify
    '		* USR_Chat_Logoff
    '		* USR_Chat_Face_Picker
    '		* USR_Chat_Color_Picker
    '		* USR_Chat_Main
    '		* USR_GetChatID
    '		* USR_Chat_Load
    '		* USR_Chat_User_Count
    '		* USR_Chat_Frame_Bottom
    '		* USR_Chat_Message_Save
    '		* USR_Chat_Frame_Window
    '		* USR_Chat_Frame_Users
    '**************************************************************************************************
    Private control As New clsDBOpen
    ''' <summary>
    ''' Shared helper for request values, settings, language text and HTML builders; every method
    ''' here renders through it.
    ''' </summary>
    Private component As New clsFunctions
    ''' <summary>
    ''' Module number passed to Setup for the TeleEnable switch and to the table builders.
    ''' </summary>
    Const GetModuleID As Long = 42

#Region "Chat Room Administration"
    ''' <summary>
    ''' Returns one page of the room list as a form; each row links to the edit form, and checked
    ''' rows post with the selected filter action.
    ''' </summary>
    Public Function ADM_Chat_Rooms_Manage() As String
        Dim strHTML = New StringBlock
        Dim arrFilterList As New ArrayList()
        Dim arrValueList As New ArrayList()
        Dim lngCount As Integer = 0, lngPage As Integer = 0
        Dim lngPageRecs As Integer = 0, lngTotalPages As Integer = 0
        Dim lngTotalRecs As Integer = 0, lngTopRec As Integer = 0, i As Integer = 0
        Dim dsRecords = New DataSet()

        '-------------------------------------------------------------------------------
        dsRecords = control.ExecuteSQL(1, "SELECT * FROM ChatRooms ORDER BY RoomName")
        ' With no rooms, only a message is returned: no form, table or page list.
        If dsRecords.Tables(0).Rows.Count = 0 Then
            strHTML.Send("<p class=""errorMsg"">" & component.LangText("No chat rooms have been added.", True) & "</p>")
        Else
            strHTML.Send(component.startForm("/cwadmin/admchatrooms.aspx?PortalID=" & component.intPortalID, "ChatRooms", "post", False))
            ' Keeps the current page number in the form so a posted action can return to the same
            ' page.
            strHTML.Send(component.insHidden("Page", component.Request("Page", True)))

            ' The only bulk action offered; its value DeleteRooms posts under the DoAction name
            ' together with the checked RoomID boxes from the rows below.
            arrFilterList.Add("Delete Rooms")
            arrValueList.Add("DeleteRooms")
            strHTML.Send(component.drawFilterTable(arrFilterList, arrValueList, "ChatRooms", False, "DoAction"))
            strHTML.Send(component.startTable(GetModuleID))
            strHTML.Send(component.drawTitleBar("Manage Chat Rooms", "4"))

            strHTML.Send(component.startRow())
            ' Header checkbox; its client handler passes the new checked state to boxcheck for the
            ' whole form.
            strHTML.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            strHTML.Send(component.drawColumn(2, 0, "Room Name"))
            strHTML.Send(component.drawColumn(3, 0, "Description"))
            strHTML.Send(component.drawColumn(4, 0, "Date Posted"))
            strHTML.Send(component.endRow())

            ' Val yields 0 for a missing or non-numeric Page, which falls into the first-page
            ' branch below.
            lngPage = Val(component.Request("Page", True))
            ' Holds the last offset within a page, not the page size: RecPerAPage 10 gives 9, so
            ' each page shows 10 rows (offsets 0 to 9).
            lngPageRecs = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            lngTotalRecs = dsRecords.Tables(0).Rows.Count
            ' Integer assignment rounds the Double quotient: 25 rows with lngPageRecs 9 gives
            ' 2.78, stored as 3; a setting of 1 or less gives 0.
            lngTotalPages = If(lngPageRecs > 0, lngTotalRecs / lngPageRecs, 0)
            If lngTotalRecs Mod 20 Then lngTotalPages = lngTotalPages
            If lngPage <= 1 Then
                lngTopRec = 0
                lngPage = 1
            Else
                ' Equals (page - 1) * (lngPageRecs + 1). With lngPageRecs 9, page 3 gives 27 - 9 +
                ' 2 = 20, so it starts at row index 20.
                lngTopRec = (lngPage * lngPageRecs) - lngPageRecs + (lngPage - 1)
            End If
            ' Last row index for the page, inclusive: 20 + 9 = 29 in the example.
            Dim lngRecordNum As Integer = lngTopRec + lngPageRecs
            ' Clamps to the final row when the page would run past the end: 25 rows turns 29 into
            ' 24. When the total equals lngRecordNum exactly, no clamp happens and the check
            ' inside the loop stops the read instead.
            If lngTotalRecs < lngRecordNum Then lngRecordNum = lngTotalRecs - 1
            ' Row counter handed to startRow and drawColumn; it is raised before each data row, so
            ' the first data row gets 2 while the header row uses 0.
            lngCount = 1

            Dim strLink As String = ""
            For i = lngTopRec To lngRecordNum
                ' Stops the loop at an index equal to the row count so no row past the table is
                ' read.
                If dsRecords.Tables(0).Rows.Count = i Then
                    Exit For
                Else
                    lngCount += 1
                    ' The edit link carries the room id, the encoded current page and the portal,
                    ' so the edit form can bring the admin back to the same list page.
                    strLink = "/cwadmin/admchatrooms.aspx?DoAction=ModifyRoom" &
                    "&RoomID=" & component.openNull(dsRecords.Tables(0).Rows(i).Item("RoomID")) &
                    "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) &
                    "&PortalID=" & component.intPortalID

                    strHTML.Send(component.startRow(lngCount))
                    strHTML.Send(component.drawColumn(1, lngCount, component.insCheckbox("RoomID", component.openNull(dsRecords.Tables(0).Rows(i).Item("RoomID"))), False))

                    strHTML.Send(component.drawColumn(2, lngCount, component.openNull(dsRecords.Tables(0).Rows(i).Item("RoomName")), False, , , strLink))
                    ' HTML is stripped from the description before it is shown in the list.
                    strHTML.Send(component.drawColumn(3, lngCount, component.RemoveHTML(component.openNull(dsRecords.Tables(0).Rows(i).Item("Description"))), False, "", , strLink))
                    strHTML.Send(component.drawColumn(4, lngCount, component.openNull(dsRecords.Tables(0).Rows(i).Item("DatePosted")), False, , , strLink))
                    strHTML.Send(component.endRow())
                End If
            Next
            strHTML.Send(component.endTable())
            strHTML.Send(component.endForm())
            ' The base URL ends in "&" so further query values can be appended to it; lngPageRecs
            ' is the same last-offset value used above.
            strHTML.Send(component.PageList(lngTotalRecs, lngPageRecs, lngPage, "/cwadmin/admchatrooms.aspx?DoAction=ManageRooms&PortalID=" & component.intPortalID & "&", ""))
        End If
        dsRecords.Dispose()
        ADM_Chat_Rooms_Manage = strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Saves the posted room form: an existing RoomID is updated, while an empty one gets a fresh
    ''' id from GetIdentity.
    ''' </summary>
    Public Sub ADM_Chat_Rooms_Save()
        Dim strRoomID As String = ""
        ' Column names passed to UpdateRecord for ChatRooms.
        Dim strFields As String = "RoomName,Description,PortalIDs,DatePosted"
        If component.Request("RoomID", True) <> "" Then
            strRoomID = component.Request("RoomID", True)
        Else
            strRoomID = GetIdentity()
        End If
        ' The extra "name|$$|value" pairs set AccessKeys from the posted sel1 field and RoomID to
        ' the chosen id, so a new row gets the id generated above.
        component.UpdateRecord(strFields, "ChatRooms", "RoomID", strRoomID, "AccessKeys|$$|" & component.Request("sel1", True), "RoomID|$$|" & strRoomID)
    End Sub

    ''' <summary>
    ''' Renders the add or edit form; a RoomID with no matching row puts the form in add mode with
    ''' defaults.
    ''' </summary>
    Public Function ADM_Chat_Rooms_Modify() As String
        Dim strHTML = New StringBlock()
        Dim strTitle As String
        Dim strRoomID As String = "", strRoomName As String = ""
        Dim strDescription As String = "", strPortals As String = "", strKeys As String = ""
        Dim dsRecord = New DataSet()

        strTitle = "" : strRoomID = "" : strRoomName = "" : strDescription = "" : strKeys = "" : strPortals = ""

        '-------------------------------------------------------------------------------
        dsRecord = control.ExecuteSQL(1, "SELECT * FROM ChatRooms WHERE RoomID='" & _
        component.FixWord(component.Request("RoomID", True)) & "'")
        If dsRecord.Tables(0).Rows.Count = 0 Then
            strTitle = "Add Chat Room"
            ' Portal lists are pipe-delimited with pipes at both ends, such as "|5|", so LIKE
            ' '%|5|%' in the member queries matches whole ids only.
            strPortals = "|" & component.intPortalID & "|"
            Dim dsKeyRecords As DataSet
            Dim keyCounter As Integer = 0
            ' A new room defaults to every access key, as a comma list of ids in KeyName order.
            dsKeyRecords = control.ExecuteSQL(1, "SELECT ID FROM AccessKeys ORDER BY KeyName")
            For Each Record As DataRow In dsKeyRecords.Tables(0).Rows
                keyCounter += 1
                ' The first id is written without a comma so the list has no leading separator:
                ' ids 3, 5 and 9 give "3,5,9".
                If keyCounter = 1 Then
                    strKeys = strKeys & component.openNull(Record.Item("ID"))
                Else
                    strKeys = strKeys & "," & component.openNull(Record.Item("ID"))
                End If
            Next
            dsKeyRecords.Dispose()
        Else
            strTitle = "Edit Chat Room"
            ' Edit mode keeps the request's RoomID in the hidden field, so Save takes the update
            ' branch.
            strRoomID = component.Request("RoomID", True)
            strRoomName = component.openNull(dsRecord.Tables(0).Rows(0).Item("RoomName"))
            strDescription = component.openNull(dsRecord.Tables(0).Rows(0).Item("Description"))
            strKeys = component.openNull(dsRecord.Tables(0).Rows(0).Item("AccessKeys"))
            strPortals = component.openNull(dsRecord.Tables(0).Rows(0).Item("PortalIDs"))
        End If
        dsRecord.Dispose()

        ' The first call passes START and the last passes END, and all four name Verify, the
        ' function the Save button calls. Keep that bracket when adding fields.
        strHTML.Send(component.Verify_Form("frmRoom", "RoomName", "Room Name", "String", "START", , , "Verify", , "1"))
        strHTML.Send(component.Verify_Form("frmRoom", "PortalIDs", , , , "SelPortals", "GatherIDs", "Verify", , "1"))
        strHTML.Send(component.Verify_Form("frmRoom", "Sel1", , , , "SelItems1", "GatherIDs", "Verify", , "1"))
        strHTML.Send(component.Verify_Form("frmRoom", "Description", "Description", "String", "END", , , "Verify", , "1"))

        strHTML.Send(component.startFieldset("/cwadmin/admchatrooms.aspx?DoAction=SaveRoom&PortalID=" & component.intPortalID, strTitle, "Room"))

        ' Empty in add mode, which sends ADM_Chat_Rooms_Save to GetIdentity.
        strHTML.Send(component.insHidden("RoomID", strRoomID))
        strHTML.Send(component.insHidden("Page", component.Request("Page", True)))
        strHTML.Send(component.makeLabel("Room Name", True, True, False, False))
        strHTML.Send(component.insTextbox("RoomName", "250", "255", strRoomName) & "<br/>")

        strHTML.Send(component.makeLabel("Description", True, True, False, False))
        strHTML.Send(component.insTextarea("Description", "250", "100", strDescription) & "<br/>")
        ' Only users whose keys match AdminSecurity see the portal and key selectors. Others get
        ' hidden fields holding the current values, so a save keeps the stored portals and keys.
        If component.CompareKeys(component.Security("AdminSecurity"), False) Then
            ' The portal selector appears only when portals are enabled and at least one portal
            ' exists; otherwise the existing portal list travels in a hidden field.
            If component.Setup(60, "PortalsEnable") = "Enable" Then
                dsRecord = New DataSet()
                dsRecord = control.ExecuteSQL(1, "SELECT PortalID FROM Portals ORDER BY PortalTitle")
                If dsRecord.Tables(0).Rows.Count > 0 Then
                    strHTML.Send(component.makeLabel("Show the Chat Room following selected Portals", False, True, True, True) & "</b></td>")
                    strHTML.Send(component.GetPortalList(strPortals))
                Else
                    strHTML.Send(component.insHidden("PortalIDs", strPortals))
                End If
                dsRecord.Dispose()
            Else
                strHTML.Send(component.insHidden("PortalIDs", strPortals))
            End If
            strHTML.Send(component.makeLabel("Keys to access this Chat Room.", False, True, True, True))
            strHTML.Send(component.GetAccessKeyList("1", strKeys))
        Else
            strHTML.Send(component.insHidden("PortalIDs", strPortals))
            strHTML.Send(component.insHidden("Sel1", strKeys))
        End If

        ' The button runs the client Verify script built above before the form is sent.
        strHTML.Send(component.FieldsetButtons("javascript:Verify()", , "Save"))
        strHTML.Send(component.endFieldset())
        ADM_Chat_Rooms_Modify = strHTML.HTMLsource
    End Function
#End Region

#Region "Chat Room Teleconferencing"
    ''' <summary>
    ''' Clears the user's chat flags first, so the user list and count queries (which need
    ''' isChatting='1' and a matching RoomID) drop this user, then posts a leave line to everyone in
    ''' the room.
    ''' </summary>
    Public Sub USR_Chat_Logoff()
        control.ExecuteSQL(0, "UPDATE OnlineUsers SET isChatting='0',RoomID='0' WHERE UserID='" & _
        component.Session_User_ID() & "'")

        ' The message ends in "has left the chat.</b></span>"; USR_Chat_Frame_Window matches those
        ' last 29 characters to print it without a sender prefix.
        control.ExecuteSQL(0, "INSERT INTO ChatMessages (MessageID,RoomID,DatePosted,ToUserID,FromUserID,Message) VALUES('" & _
        GetIdentity() & "','" & component.FixWord(component.Request("RoomID", True)) & "',getDate(),'ALL','" & _
        component.Session_User_ID() & "','" & component.FixWord("<span class=""chatLeftMsg""><b>" & _
        component.LangText("~~" & component.Session_User_Name() & "~~ has left the chat.", True) & "</b></span>") & "')")
    End Sub

    ''' <summary>
    ''' Two rows of ten smiley images; clicking one passes its code, the same text as its alt value,
    ''' to the client assignFace function.
    ''' </summary>
    Public Function USR_Chat_Face_Picker() As String
        Dim strHTML = New StringBlock()
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/smile.gif", "[:)]", "", "", , , " onclick=""assignFace('[:)]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/big.gif", "[:D]", "", "", , , " onclick=""assignFace('[:D]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/cool.gif", "[8D]", "", "", , , " onclick=""assignFace('[8D]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/blush.gif", "[:I]", "", "", , , " onclick=""assignFace('[:I]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/tongue.gif", "[:p]", "", "", , , " onclick=""assignFace('[:p]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/evil.gif", "[}:)]", "", "", , , " onclick=""assignFace('[}:)]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/wink.gif", "[;)]", "", "", , , " onclick=""assignFace('[;)]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/clown.gif", "[:o)]", "", "", , , " onclick=""assignFace('[:o)]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/blackeye.gif", "[B)]", "", "", , , " onclick=""assignFace('[B)]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/8ball.gif", "[8]", "", "", , , " onclick=""assignFace('[8]');"""))
        ' Splits the faces into two rows of ten.
        strHTML.Send("<br/>")
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/sad.gif", "[:(]", "", "", , , " onclick=""assignFace('[:(]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/shy.gif", "[8)]", "", "", , , " onclick=""assignFace('[8)]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/shock.gif", "[:0]", "", "", , , " onclick=""assignFace('[:0]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/angry.gif", "[:(!]", "", "", , , " onclick=""assignFace('[:(!]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/dead.gif", "[xx(]", "", "", , , " onclick=""assignFace('[xx(]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/sleepy.gif", "[|)]", "", "", , , " onclick=""assignFace('[|)]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/kisses.gif", "[:X]", "", "", , , " onclick=""assignFace('[:X]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/approve.gif", "[^]", "", "", , , " onclick=""assignFace('[^]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/disapprove.gif", "[V]", "", "", , , " onclick=""assignFace('[V]');"""))
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/question.gif", "[?]", "", "", , , " onclick=""assignFace('[?]');"""))
        USR_Chat_Face_Picker = strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Two rows of eight color swatches. Values go to assignColor without a leading "#";
    ''' USR_Chat_Message_Save adds "#" after each "color:" in saved text.
    ''' </summary>
    Public Function USR_Chat_Color_Picker() As String
        Dim strHTML = New StringBlock()
        strHTML.Send("<table border=""0"" cellpadding=""0"" cellspacing=""0"">")

        strHTML.Send("<tr>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#ff0000"" onclick=""assignColor('ff0000')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#660000"" onclick=""assignColor('660000')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#ff00cc"" onclick=""assignColor('ff00cc')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#660066"" onclick=""assignColor('660066')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#3300ff"" onclick=""assignColor('3300ff')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#330066"" onclick=""assignColor('330066')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#00ccff"" onclick=""assignColor('00ccff')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#006666"" onclick=""assignColor('006666')""></td>")
        strHTML.Send("</tr><tr>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#00ff33"" onclick=""assignColor('00ff33')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#006600"" onclick=""assignColor('006600')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#ffff00"" onclick=""assignColor('ffff00')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#666600"" onclick=""assignColor('666600')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#ff9900"" onclick=""assignColor('ff9900')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#663300"" onclick=""assignColor('663300')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#000000"" onclick=""assignColor('000000')""></td>")
        strHTML.Send("<td width=""15"" height=""15"" bgcolor=""#ffffff"" onclick=""assignColor('ffffff')""></td>")
        strHTML.Send("</tr>")
        strHTML.Send("</table>")
        USR_Chat_Color_Picker = strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Renders the member entry point: a table of rooms visible in this portal, or a single link to
    ''' the main room when none are visible.
    ''' </summary>
    Public Function USR_Chat_Main() As String
        Dim strHTML = New StringBlock(), strLink As String = "", lngCount As Long = 0
        Dim dsRoom As DataSet

        ' The whole feature is off unless the module's TeleEnable setting is exactly "Enable";
        ' otherwise error 200 is shown.
        If component.Setup(GetModuleID, "TeleEnable") = "Enable" Then
            strHTML.Send("<div id=""chatMain""><p align=""center"">")
            dsRoom = New DataSet()
            ' A room is visible when its PortalIDs contains this portal or -1 between pipes:
            ' "|2|5|" matches portal 5, and "|-1|" matches every portal.
            dsRoom = control.ExecuteSQL(1, "SELECT * FROM ChatRooms WHERE PortalIDs LIKE '%|" & component.intPortalID & "|%' OR PortalIDs LIKE '%|-1|%' ORDER BY RoomName")
            If dsRoom.Tables(0).Rows.Count = 0 Then
                ' With no rooms, the popup opens RoomID 0; CanAccessRoom finds no row for it and
                ' allows entry.
                strHTML.Send(component.insHref("#", "Enter the Chat", , True, , "OpenWindow('teleconference_ajax.aspx?DoAction=EnterChat&RoomID=0','chatroom','no','no','630','820','yes','no','no','no')"))
            Else
                strHTML.Send(component.startTable(GetModuleID))
                strHTML.Send(component.startRow())
                strHTML.Send(component.drawColumn(1, 0, "Room Name"))
                strHTML.Send(component.drawColumn(2, 0, "Description"))
                strHTML.Send(component.endRow())
                For Each Record As DataRow In dsRoom.Tables(0).Rows
                    lngCount += 1
                    ' Users whose keys fail the room's AccessKeys get a link that only shows an
                    ' alert, so the popup is never opened for them.
                    If component.CompareKeys(component.openNull(Record.Item("AccessKeys")), True) Then
                        strLink = "javascript:OpenWindow('teleconference_ajax.aspx?DoAction=EnterChat&RoomID=" & component.openNull(Record.Item("RoomID")) & "','chatroom','no','no','630','820','yes','no','no','no');"
                    Else
                        strLink = "javascript:alert('" & component.LangText("Sorry, you do not have access to enter this chat room", True) & "');"
                    End If

                    strHTML.Send(component.startRow(lngCount))
                    strHTML.Send(component.drawColumn(1, lngCount, component.openNull(Record.Item("RoomName")), False, , , strLink))
                    strHTML.Send(component.drawColumn(2, lngCount, component.openNull(Record.Item("Description")), False, , , strLink))
                    strHTML.Send(component.endRow())
                Next
                strHTML.Send(component.endTable())
            End If
            dsRoom.Dispose()
            strHTML.Send("</p></div>")
            ' Hidden "Currently Chatting" notice, rendered next to the room list.
            strHTML.Send("<div id=""chatNow"" style=""display:none""><p align=""center"">" & component.LangText("Currently Chatting", True) & "</p></div>")
        Else
            strHTML.Send(component.Error_Show(200))
        End If
        USR_Chat_Main = strHTML.HTMLsource
    End Function

    Public Function USR_GetChatID(ByRef strSite As String) As String
        Dim strResult As String = ""

        strResult = Replace(strSite, "A", "1")
        strResult = Replace(strResult, "B", "2")
        strResult = Replace(strResult, "C", "3")
        strResult = Replace(strResult, "D", "4")
        strResult = Replace(strResult, "E", "5")
        strResult = Replace(strResult, "F", "6")
        strResult = Replace(strResult, "G", "7")
        strResult = Replace(strResult, "H", "8")
        strResult = Replace(strResult, "I", "9")
        strResult = Replace(strResult, "J", "1")
        strResult = Replace(strResult, "K", "2")
        strResult = Replace(strResult, "L", "3")
        strResult = Replace(strResult, "M", "4")
        strResult = Replace(strResult, "N", "5")
        strResult = Replace(strResult, "O", "6")
        strResult = Replace(strResult, "P", "7")
        strResult = Replace(strResult, "Q", "8")
        strResult = Replace(strResult, "R", "9")
        strResult = Replace(strResult, "S", "1")
        strResult = Replace(strResult, "T", "2")
        strResult = Replace(strResult, "U", "3")
        strResult = Replace(strResult, "V", "4")
        strResult = Replace(strResult, "W", "5")
        strResult = Replace(strResult, "X", "6")
        strResult = Replace(strResult, "Y", "7")
        strResult = Replace(strResult, "Z", "8")

        USR_GetChatID = strResult
    End Function

    ''' <summary>
    ''' Builds the chat popup. Access is checked first, then the user is marked as chatting and a
    ''' join line is posted before the message and user frames are rendered, so the first render
    ''' already lists this user and shows the join line.
    ''' </summary>
    Public Function USR_Chat_Load() As String
        ' Total width 800 is the 650 message column plus the 150 user column; the bottom rows span
        ' both columns.
        Dim strHTML = New StringBlock(), strWidth As String = "800", strHeight As String = "600",
            strChatWidth As String = "650", strUserWidth As String = "150",
            strBodyHeight As String = "510"
        Dim strRoomName As String = "", dsRoom As DataSet

        If Not CanAccessRoom() Then
            USR_Chat_Load = "<p class=""errorMsg"">" & component.LangText("Sorry, you do not have access to enter this chat room", True) & "</p>"
            Exit Function
        End If
        ' A RoomID of 0 or a non-numeric one (Val gives 0) is the main room, which has no
        ' ChatRooms row.
        If Val(component.Request("RoomID", True)) = 0 Then
            strRoomName = component.LangText("Main Chat Room", True)
        Else
            dsRoom = New DataSet()
            ' The name is read only if the room is visible in the current portal; otherwise the
            ' main room label is used.
            dsRoom = control.ExecuteSQL(1, "SELECT RoomName FROM ChatRooms WHERE RoomID='" & _
            component.FixWord(component.Request("RoomID", True)) & "' AND (PortalIDs LIKE '%|" &
            component.intPortalID & "|%' OR PortalIDs LIKE '%|-1|%')")
            If dsRoom.Tables(0).Rows.Count = 0 Then
                strRoomName = component.LangText("Main Chat Room", True)
            Else
                strRoomName = component.openNull(dsRoom.Tables(0).Rows(0).Item("RoomName"))
            End If
            dsRoom.Dispose()
        End If
        ' Pickers start hidden inside the page for the client changeColor and clickFace handlers.
        strHTML.Send("<div id=""idColors"" style=""display:none"">" & USR_Chat_Color_Picker() & "</div>")
        strHTML.Send("<div id=""idFaces"" style=""display:none"">" & USR_Chat_Face_Picker() & "</div>")

        ' Records the room in OnlineUsers, which USR_Chat_Frame_Users and USR_Chat_User_Count
        ' filter on.
        control.ExecuteSQL(0, "UPDATE OnlineUsers SET isChatting='1',RoomID='" &
        component.FixWord(component.Request("RoomID", True)) & "' WHERE UserID='" &
        component.Session_User_ID() & "'")
        ' Join line addressed to ALL. Its closing markup is the 31-character suffix
        ' USR_Chat_Frame_Window looks for.
        control.ExecuteSQL(0, "INSERT INTO ChatMessages (MessageID,RoomID,DatePosted,ToUserID,FromUserID,Message) VALUES('" &
        GetIdentity() & "','" & component.FixWord(component.Request("RoomID", True)) & "',getDate(),'ALL','" &
        component.Session_User_ID() & "','" & component.FixWord("<span class=""chatJoinMsg""><b>" &
        component.LangText("~~" & component.Session_User_Name() & "~~ has joined the chat.", True) & "</b></span>") & "')")

        strHTML.Send(component.startTable2(GetModuleID, "ChatWindow", strWidth, "center", strHeight, , "idChatWindow", "divChatWindow"))
        strHTML.Send(component.startRow())
        strHTML.Send(component.drawColumn(0, 0, strRoomName, False, , , , , strChatWidth, , True, "chatwindowtop", "20"))
        ' Starts with fixed text for one user; the div id gives the count a named target.
        strHTML.Send(component.drawColumn(1, 0, "<div id=""ajaxChatUsersNum"">" & component.LangText("~~1~~ users online", True) & "</div>", False, , , , , strUserWidth, , True, "chatuserstop", "20"))
        strHTML.Send(component.endRow())

        strHTML.Send(component.startRow())
        ' The message pane's first content comes from the same method that later refreshes return.
        strHTML.Send(component.drawColumn(0, 1, "<div id=""ajaxChatMessages"" style=""height:" & strBodyHeight & "px;"">" & USR_Chat_Frame_Window() & "</div>", False, , , , , strChatWidth, , True, "chatwindow", strBodyHeight))
        strHTML.Send(component.drawColumn(1, 1, "<div id=""ajaxChatUsers"">" & USR_Chat_Frame_Users() & "</div>", False, , , , , strUserWidth, , True, "chatusers", strBodyHeight))
        strHTML.Send(component.endRow())

        strHTML.Send(component.startRow())
        strHTML.Send(component.drawColumn(0, 2, "<div id=""chatSave"" style=""display:none""></div>", False, , 2, , , strWidth, , True, "chatbottomborder", "10"))
        strHTML.Send(component.endRow())

        strHTML.Send(component.startRow())
        strHTML.Send(component.drawColumn(0, 3, USR_Chat_Frame_Bottom(), False, , 2, , , strWidth, , True, "chatbottom", "60"))
        strHTML.Send(component.endRow())
        strHTML.Send(component.endTable())

        strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">")
        ' Runs one refresh as soon as the page loads; USR_Chat_Frame_Bottom sets the repeating
        ' timer.
        strHTML.Send("refreshScreens();")
        strHTML.Send("</script>")
        USR_Chat_Load = strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Counts distinct usernames, so several OnlineUsers rows for one member in the room count
    ''' once. The text goes through LangText with the number between "~~" markers.
    ''' </summary>
    Public Function USR_Chat_User_Count() As String
        Dim intUsers As Integer = 0
        Dim dsCount = New DataSet()

        dsCount = control.ExecuteSQL(1, "SELECT DISTINCT M.Username FROM OnlineUsers AS OU,Members AS M WHERE M.UserID=OU.UserID AND OU.isChatting='1' AND OU.RoomID='" & _
        component.FixWord(component.Request("RoomID", True)) & "'")
        intUsers = dsCount.Tables(0).Rows.Count
        dsCount.Dispose()

        USR_Chat_User_Count = component.LangText("~~" & intUsers & "~~ users online", True)
    End Function

    ''' <summary>
    ''' Input bar. Hidden fields hold the current formatting choices (bold, italic and underline
    ''' flags, color starting at 000000) and the private-message target ToUserID, which the client
    ''' functions read and set.
    ''' </summary>
    Public Function USR_Chat_Frame_Bottom() As String
        Dim strHTML = New StringBlock()
        strHTML.Send(component.insHidden("applyiBold", ""))
        strHTML.Send(component.insHidden("applyiItalic", ""))
        strHTML.Send(component.insHidden("applyiUnderline", ""))
        strHTML.Send(component.insHidden("applyBG", "000000"))
        strHTML.Send(component.insHidden("ToUserID", "", "ToUserID"))
        strHTML.Send("<span style=""padding-left:15px;"">")
        strHTML.Send(component.insImage("/images/admin/text_bold.png", "Bold Text", , "chatImgNotClick", True, "iBold", " onClick=""clickImage('iBold')""") & " ")
        strHTML.Send(component.insImage("/images/admin/text_italic.png", "Italic Text", , "chatImgNotClick", True, "iItalic", " onClick=""clickImage('iItalic')""") & " ")
        strHTML.Send(component.insImage("/images/admin/text_underline.png", "Underline Text", , "chatImgNotClick", True, "iUnderline", " onClick=""clickImage('iUnderline')""") & " ")
        strHTML.Send(component.insImage("/images/admin/colorpick.gif", "Color Picker", , , True, "selColor", " style=""background-color:#000000;"" onClick=""changeColor()""") & " ")
        strHTML.Send("<select id=""fontFace"">")
        strHTML.Send("<option value="""">Font</option>")
        strHTML.Send("<option value=""Arial"">Arial</option>")
        strHTML.Send("<option value=""Verdana"">Verdana</option>")
        strHTML.Send("<option value=""Wingdings"">Wingdings</option>")
        strHTML.Send("<option value=""Courier"">Courier</option>")
        strHTML.Send("<option value=""Impact"">Impact</option>")
        strHTML.Send("<option value=""Georgia"">Georgia</option>")
        strHTML.Send("<option value=""Comic Sans MS"">Comic Sans MS</option>")
        strHTML.Send("</select> ")
        strHTML.Send("<select id=""fontSize"">")
        strHTML.Send("<option value="""">Size</option>")
        strHTML.Send("<option value=""7"">7</option>")
        strHTML.Send("<option value=""8"">8</option>")
        strHTML.Send("<option value=""9"">9</option>")
        strHTML.Send("<option value=""10"">10</option>")
        strHTML.Send("<option value=""11"">11</option>")
        strHTML.Send("<option value=""12"">12</option>")
        strHTML.Send("<option value=""14"">14</option>")
        strHTML.Send("<option value=""15"">15</option>")
        strHTML.Send("<option value=""16"">16</option>")
        strHTML.Send("<option value=""18"">18</option>")
        strHTML.Send("<option value=""20"">20</option>")
        strHTML.Send("</select> ")
        strHTML.Send(component.insImage(component.GetDirValue("ImageDir", True) & "admin/smile.gif", "[:)]", "", "", , , " onClick=""clickFace()"""))
        strHTML.Send("</span><br/>")
        ' Echoes the request's RoomID into the page for the client script.
        strHTML.Send(component.insHidden("RoomID", component.Request("RoomID", True)))
        ' Message box limited to 255 characters; the Send button always calls sendMessage with
        ' 'ALL'.
        strHTML.Send(component.insTextbox("Message", "670", "255", "", "Textbox", , , , "onkeypress=""return checkEnter(event)""") &
        component.InsButton("Send", "javascript:sendMessage('ALL');", , , , "margin-left:20px;width:70px;"))

        strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">")
        ' Polls every 5000 ms (5 seconds) through refreshScreens.
        strHTML.Send("tRefreshChat = setInterval(""refreshScreens()"", 5000);")
        ' Clears the message and private target when the bar loads, so a reload does not resend
        ' old text or keep a stale recipient.
        strHTML.Send("document.getElementById('Message').value='';")
        strHTML.Send("document.getElementById('ToUserID').value='';")
        strHTML.Send("</script>")
        USR_Chat_Frame_Bottom = strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Stores one posted message when the user may access the room; a user who fails the check is
    ''' dropped silently with no error.
    ''' </summary>
    Public Sub USR_Chat_Message_Save()
        '<< SAVE THE MESSAGE >>
        If Not CanAccessRoom() Then Exit Sub
        ' ToUserID is ALL for a public message or a member id for a private one. The text passes
        ' through bad-word replacement, then "color:" becomes "color:#" (so "color:ff0000" turns
        ' into "color:#ff0000"), then CleanFaces, and FixWord last.
        control.ExecuteSQL(0, "INSERT INTO ChatMessages (MessageID,RoomID,DatePosted,ToUserID,FromUserID,Message) VALUES('" & _
        GetIdentity() & "','" & component.FixWord(component.Request("RoomID", True)) & "',getDate(),'" &
        component.FixWord(component.Request("ToUserID", True)) & "','" & component.Session_User_ID() &
        "','" & component.FixWord(component.CleanFaces(Replace(component.Replace_Bad_Words(component.Request("Message", True)), "color:", "color:#"))) & "')")
    End Sub

    ''' <summary>
    ''' Returns the message pane for the current user, or an empty string when access fails. Each
    ''' call also refreshes the user's LastActive and room in OnlineUsers, so polling keeps the user
    ''' listed.
    ''' </summary>
    Public Function USR_Chat_Frame_Window() As String
        Dim strHTML = New StringBlock(), dsMsgs As DataSet
        If Not CanAccessRoom() Then
            USR_Chat_Frame_Window = ""
            Exit Function
        End If
        control.ExecuteSQL(0, "UPDATE OnlineUsers SET isChatting='1',LastActive=getDate(),RoomID='" & _
        component.FixWord(component.Request("RoomID", True)) & "' WHERE UserID='" & _
        component.Session_User_ID() & "'")

        dsMsgs = New DataSet()
        ' The inner query takes the newest 100 message ids in this room that are public, addressed
        ' to the user or sent by the user, dated on or after the sending member's LastLogin. The
        ' outer query then returns those rows oldest first for display.
        dsMsgs = control.ExecuteSQL(1, "SELECT CM.Message,CM.ToUserID,CM.FromUserID,M.Username from ChatMessages AS CM,Members AS M WHERE M.UserID=CM.FromUserID AND (CM.ToUserID='ALL' OR CM.ToUserID='" &
        component.Session_User_ID() & "' OR CM.FromUserID='" & component.Session_User_ID() &
        "') AND MessageID in (select TOP 100 MessageID from ChatMessages AS CM,Members AS M WHERE M.UserID=CM.FromUserID AND (CM.ToUserID='ALL' OR CM.ToUserID='" &
        component.Session_User_ID() & "' OR CM.FromUserID='" & component.Session_User_ID() & "') AND CM.DatePosted >= M.LastLogin AND CM.RoomID='" &
        component.FixWord(component.Request("RoomID", True)) & "' ORDER BY DatePosted DESC) AND CM.DatePosted >= M.LastLogin AND CM.RoomID='" &
        component.FixWord(component.Request("RoomID", True)) & "' ORDER BY DatePosted ASC")

        For Each Record As DataRow In dsMsgs.Tables(0).Rows
            ' Join and leave lines are recognized by their fixed 31- and 29-character endings and
            ' printed as stored, with no username prefix.
            If Right(component.openNull(Record.Item("Message")), 31) = "has joined the chat.</b></span>" Or Right(component.openNull(Record.Item("Message")), 29) = "has left the chat.</b></span>" Then '<< IF USER IS LOGGING IN OR OFF >>
                strHTML.Send(component.openNull(Record.Item("Message")) & "<br/>" & vbCrLf)
            Else '<< IF A PRIVATE OR PUBLIC MESSAGE >>
                ' And binds tighter than Or, so this reads: addressed to me, or (sent by me and
                ' not to ALL). A private message in either direction is labeled with the sender's
                ' name, and my own public message falls through to the public branch.
                If component.openNull(Record.Item("ToUserID")) = component.Session_User_ID() Or component.openNull(Record.Item("FromUserID")) = component.Session_User_ID() And component.openNull(Record.Item("ToUserID")) <> "ALL" Then '<< IF A PRIVATE MESSAGE >>
                    strHTML.Send(component.LangText("~~" & component.openNull(Record.Item("Username")) & "~~ sent a Private Message:", True) & " " & component.openNull(Record.Item("Message")) & "<br/>" & vbCrLf)
                Else '<< IF A PUBLIC MESSAGE >>
                    strHTML.Send(component.openNull(Record.Item("Username")) & ": " & component.openNull(Record.Item("Message")) & "<br/>" & vbCrLf)
                End If
            End If
        Next
        dsMsgs.Dispose()
        USR_Chat_Frame_Window = strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Renders the user list for the room. Hovering a name writes that member's id into ToUserID,
    ''' and the two menu links open a profile or info window for whatever id ToUserID holds at that
    ''' moment.
    ''' </summary>
    Public Function USR_Chat_Frame_Users() As String
        Dim strHTML = New StringBlock(), lngCount As Integer = 0
        Dim dsUsers As DataSet

        strHTML.Send("<ul id=""idUserDrop"" class=""UserInfoMenu"">")
        strHTML.Send("<li><a href=""#"" onclick=""OpenWindow('profiles.aspx?DoAction=ViewProfile&UserID='+document.getElementById('ToUserID').value+'&View=Print&TopMenu=False','ChatUserInfo');return false;"">" & component.LangText("View Profile", True) & "</a></li>")
        strHTML.Send("<li><a href=""#"" onclick=""OpenWindow('userinfo.aspx?UserID='+document.getElementById('ToUserID').value+'&View=Print&TopMenu=False','ChatUserInfo');return false;"">" & component.LangText("More Infomation", True) & "</a></li>")
        strHTML.Send("</ul>")

        dsUsers = New DataSet()
        ' Only members whose OnlineUsers row has isChatting='1' and this RoomID appear, each once,
        ' sorted by username.
        dsUsers = control.ExecuteSQL(1, "SELECT DISTINCT M.Username,M.UserID FROM OnlineUsers AS OU,Members AS M WHERE M.UserID=OU.UserID AND OU.isChatting='1' AND OU.RoomID='" &
        component.FixWord(component.Request("RoomID", True)) & "' ORDER BY M.Username")
        For Each Record As DataRow In dsUsers.Tables(0).Rows
            strHTML.Send("<div class=""UserDropMenu"" onmouseover=""document.getElementById('ToUserID').value='" & component.openNull(Record.Item("UserID")) & "';"">" & component.openNull(Record.Item("Username")) & "</div>" & vbCrLf)
            lngCount += 1
        Next
        dsUsers.Dispose()
        USR_Chat_Frame_Users = strHTML.HTMLsource
    End Function

    ''' <summary>
    ''' Grants access by default, so a RoomID with no ChatRooms row (such as the main room, 0) is
    ''' allowed. A matching room allows entry only when CompareKeys accepts its AccessKeys.
    ''' </summary>
    Private Function CanAccessRoom() As Boolean
        ' Room id is passed as the query parameter @p0 instead of being joined into the SQL text.
        Dim dsRoom As DataSet = control.ExecuteSQL(1, "SELECT AccessKeys FROM ChatRooms WHERE RoomID=@p0", component.Request("RoomID", True))
        CanAccessRoom = True
        If dsRoom.Tables(0).Rows.Count > 0 Then CanAccessRoom = component.CompareKeys(component.openNull(dsRoom.Tables(0).Rows(0).Item("AccessKeys")), True)
        dsRoom.Dispose()
    End Function
#End Region
End Class
