' Renders the portal admin pages that list, add and edit real-estate agents and brokers, each
' method returning its HTML as a string. The two Manage methods query all rows for the current
' portal, then page through them, drawing a checkbox, name columns and a date per row, with each
' row linking to the matching Modify action. Each Modify method works in two modes: when DoAction
' asks to save, it writes the posted fields and then returns the Manage listing; otherwise it
' looks up the posted ID and draws an Add or Edit form that posts back with the save action. The
' methods share the class-level database object and helper object, and every query and link
' carries the portal ID.
Partial Public Class clsRealEstate
    Private control As New clsDBOpen
    Private component As New clsFunctions
    ''' <summary>
    ''' Module number passed to startTable when the listing tables are drawn.
    ''' </summary>
    Private Const GetModuleID As Long = 32


    Public Function ADM_RState_Agent_Manage() As String
        Dim output As New StringBlock
        Dim RecordsPerPage As Integer = 0
        Dim StartRecord As Integer = 0
        Dim EndRecord As Integer = 0
        Dim IterateThroughRecords As Integer = 0
        Dim TotalRecords As Integer = 0
        Dim TotalPages As Integer = 0
        Dim CurrentPage As Integer = 0
        Dim NavigationLink As String = ""

        'Declare filter/filter
        Dim txt As New ArrayList
        Dim value As New ArrayList

        'Instantiate Database Object
        Dim ALT As Integer
        Dim dsPTR As DataSet
        dsPTR = New DataSet
        ' The inner joins mean an agent appears only if both its member row and its broker row
        ' exist; the rows are limited to this portal and sorted by user name.
        dsPTR = control.ExecuteSQL(1, "SELECT RA.DatePosted,RA.AgentID,M.Username,RB.BrokerName FROM RStateAgents AS RA,RStateBrokers AS RB,Members AS M WHERE M.UserID=RA.UserID AND RB.BrokerID=RA.BrokerID AND RA.PortalID='" & component.intPortalID & "' ORDER BY M.Username")
        ' With no rows, only a message is returned and the dataset is released first, so no form,
        ' table or page list is drawn.
        If dsPTR.Tables(0).Rows.Count = 0 Then
            output.Send("<p class=""errorMsg"">" & component.LangText("No agents have been added.", True) & "</p>")
            dsPTR.Dispose()
            Return output.HTMLsource
        Else
            output.Send(component.startForm("/cwadmin/admrealestate.aspx?PortalID=" & component.intPortalID, "frmAgents"))
            ' Carries the current page number inside the form, so a bulk action posted from this
            ' list still knows which page it came from.
            output.Send(component.insHidden("Page", component.Request("Page", True)))
            'Draw main table holding all objects
            txt.Add("Delete agents")
            value.Add("DeleteAgent")
            ' Offers one bulk action, labelled "Delete agents", which is sent as
            ' DoAction=DeleteAgent and applies to the ticked AgentID checkboxes.
            output.Send(component.drawFilterTable(txt, value, "frmAgents", False, "DoAction"))

            'Draw table
            output.Send(component.startTable(GetModuleID))
            output.Send(component.drawTitleBar("Manage Agents", "4"))
            output.Send(component.startRow())
            ' Header checkbox: its onclick passes its own checked state to boxcheck for the whole
            ' form; header cells use 0 where data rows use ALT.
            output.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            output.Send(component.drawColumn(2, 0, "User Name"))
            output.Send(component.drawColumn(3, 0, "Broker Name"))
            output.Send(component.drawColumn(4, 0, "Date Posted"))
            output.Send(component.endRow())
            'Start looking up the database and displaying it
            CurrentPage = CInt(Val(component.Request("Page", True)))
            ' One is taken off because the loop below includes both ends. With a setting of 20
            ' this is 19, and StartRecord to EndRecord still covers 20 rows.
            RecordsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            TotalRecords = dsPTR.Tables(0).Rows.Count
            TotalPages = If(RecordsPerPage > 0, CInt(TotalRecords / RecordsPerPage), 0)
            If (TotalRecords Mod 20) <> 0 Then TotalPages = TotalPages
            If CurrentPage <= 1 Then
                StartRecord = 0
                CurrentPage = 1
            Else
                ' Reduces to (CurrentPage - 1) * (RecordsPerPage + 1). With a setting of 20,
                ' RecordsPerPage is 19, so page 3 starts at 2*20 = 40 and runs through row 59.
                StartRecord = ((CurrentPage * RecordsPerPage) - RecordsPerPage) + (CurrentPage - 1)
            End If
            EndRecord = StartRecord + RecordsPerPage
            ' Clamps the last page: 45 rows on page 3 gives EndRecord 59 > 45, so it becomes 44.
            ' If the setting reads as 0, RecordsPerPage is -1 and EndRecord ends up below
            ' StartRecord, so no rows are drawn.
            If TotalRecords < EndRecord Then EndRecord = TotalRecords - 1
            ALT = 1
            For IterateThroughRecords = StartRecord To EndRecord
                ' Covers the case where TotalRecords equals EndRecord exactly (for example 59
                ' rows, EndRecord 59), which the clamp above leaves alone; index 59 would be past
                ' the last row.
                If dsPTR.Tables(0).Rows.Count = IterateThroughRecords Then Exit For
                ' ALT starts at 1 and is raised before each row, so data rows pass 2, 3, 4 and so
                ' on to startRow and drawColumn.
                ALT = ALT + 1
                ' Each cell links to the edit action with this row's AgentID and the URL-encoded
                ' current page, so the edit form can carry Page back through its hidden field.
                NavigationLink = "/cwadmin/admrealestate.aspx?DoAction=ModifyAgent&AgentID=" & component.openNull(dsPTR.Tables(0).Rows(IterateThroughRecords).Item("AgentID")) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID

                output.Send(component.startRow(ALT))
                output.Send(component.drawColumn(1, ALT, component.insCheckbox("AgentID", component.openNull(dsPTR.Tables(0).Rows(IterateThroughRecords).Item("AgentID"))), False))
                output.Send(component.drawColumn(2, ALT, System.Web.HttpUtility.HtmlEncode(component.openNull(dsPTR.Tables(0).Rows(IterateThroughRecords).Item("UserName"))), False, , , NavigationLink))
                output.Send(component.drawColumn(3, ALT, System.Web.HttpUtility.HtmlEncode(component.openNull(dsPTR.Tables(0).Rows(IterateThroughRecords).Item("BrokerName"))), False, , , NavigationLink))
                output.Send(component.drawColumn(4, ALT, component.openNull(dsPTR.Tables(0).Rows(IterateThroughRecords).Item("DatePosted")), False, , , NavigationLink))
                output.Send(component.endRow())
            Next
            output.Send(component.endTable())
            output.Send(component.endForm())
            ' The base URL ends in "&" so PageList can append its own page parameter to the
            ' ManageAgents action.
            output.Send(component.PageList(TotalRecords, RecordsPerPage, CurrentPage, "/cwadmin/admrealestate.aspx?DoAction=ManageAgents&PortalID=" & component.intPortalID & "&"))
        End If
        dsPTR.Dispose()
        Return output.HTMLsource
    End Function


    Public Function ADM_RState_Broker_Manage() As String
        Dim output As New StringBlock
        Dim RecordsPerPage As Integer = 0
        Dim StartRecord As Integer = 0
        Dim EndRecord As Integer = 0
        Dim IterateThroughRecords As Integer = 0
        Dim TotalRecords As Integer = 0
        Dim TotalPages As Integer = 0
        Dim CurrentPage As Integer = 0
        Dim NavigationLink As String = ""

        'Declare filter/filter
        Dim txt As New ArrayList
        Dim value As New ArrayList

        'Instantiate Database Object
        Dim ALT As Integer
        Dim dsPTR As DataSet
        dsPTR = New DataSet
        ' The inner join keeps only brokers whose owning member exists, scoped to this portal and
        ' sorted by broker name.
        dsPTR = control.ExecuteSQL(1, "SELECT RB.BrokerID,RB.BrokerName,RB.DatePosted,M.UserName FROM RStateBrokers AS RB,Members AS M WHERE M.UserID=RB.UserID AND RB.PortalID='" & component.intPortalID & "' ORDER BY BrokerName")
        ' An empty result returns just the message; the dataset is disposed before the early
        ' return, as on the normal path.
        If dsPTR.Tables(0).Rows.Count = 0 Then
            output.Send("<p class=""errorMsg"">" & component.LangText("No brokers have been added.", True) & "</p>")
            dsPTR.Dispose()
            Return output.HTMLsource
        Else
            output.Send(component.startForm("/cwadmin/admrealestate.aspx?PortalID=" & component.intPortalID, "frmBrokers"))
            output.Send(component.insHidden("Page", component.Request("Page", True)))
            'Draw main table holding all objects
            txt.Add("Delete brokers")
            value.Add("DeleteBroker")
            ' Single bulk action "Delete brokers", posted as DoAction=DeleteBroker for the ticked
            ' BrokerID boxes.
            output.Send(component.drawFilterTable(txt, value, "frmBrokers", False, "DoAction"))


            'Draw table
            output.Send(component.startTable(GetModuleID))
            output.Send(component.drawTitleBar("Manage Brokers", "4"))
            output.Send(component.startRow())
            output.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            output.Send(component.drawColumn(2, 0, "Broker Name"))
            output.Send(component.drawColumn(3, 0, "User Name"))
            output.Send(component.drawColumn(4, 0, "Date Posted"))
            output.Send(component.endRow())
            'Start looking up the database and displaying it
            CurrentPage = CInt(Val(component.Request("Page", True)))
            ' Same one-less-than-setting convention as the agent list, because the loop below
            ' includes both StartRecord and EndRecord.
            RecordsPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            TotalRecords = dsPTR.Tables(0).Rows.Count
            TotalPages = If(RecordsPerPage > 0, CInt(TotalRecords / RecordsPerPage), 0)
            If (TotalRecords Mod 20) <> 0 Then TotalPages = TotalPages
            If CurrentPage <= 1 Then
                StartRecord = 0
                CurrentPage = 1
            Else
                ' Equals (CurrentPage - 1) * (RecordsPerPage + 1); page 2 with a setting of 10
                ' starts at row 10.
                StartRecord = ((CurrentPage * RecordsPerPage) - RecordsPerPage) + (CurrentPage - 1)
            End If
            EndRecord = StartRecord + RecordsPerPage
            If TotalRecords < EndRecord Then EndRecord = TotalRecords - 1
            ALT = 1
            For IterateThroughRecords = StartRecord To EndRecord
                ' Stops when the index reaches the row count, which the clamp on EndRecord does
                ' not catch when TotalRecords equals EndRecord.
                If dsPTR.Tables(0).Rows.Count = IterateThroughRecords Then Exit For
                ALT = ALT + 1
                ' Row link to the ModifyBroker action; it keeps the page number so the list can be
                ' reopened on the same page after editing.
                NavigationLink = "/cwadmin/admrealestate.aspx?DoAction=ModifyBroker&BrokerID=" & component.openNull(dsPTR.Tables(0).Rows(IterateThroughRecords).Item("BrokerID")) & "&Page=" & clsEncoding.UrlEncode(component.Request("Page", True)) & "&PortalID=" & component.intPortalID

                output.Send(component.startRow(ALT))
                output.Send(component.drawColumn(1, ALT, component.insCheckbox("BrokerID", component.openNull(dsPTR.Tables(0).Rows(IterateThroughRecords).Item("BrokerID"))), False))
                output.Send(component.drawColumn(2, ALT, System.Web.HttpUtility.HtmlEncode(component.openNull(dsPTR.Tables(0).Rows(IterateThroughRecords).Item("BrokerName"))), False, , , NavigationLink))
                output.Send(component.drawColumn(3, ALT, System.Web.HttpUtility.HtmlEncode(component.openNull(dsPTR.Tables(0).Rows(IterateThroughRecords).Item("UserName"))), False, , , NavigationLink))
                output.Send(component.drawColumn(4, ALT, component.openNull(dsPTR.Tables(0).Rows(IterateThroughRecords).Item("DatePosted")), False, , , NavigationLink))
                output.Send(component.endRow())
            Next
            output.Send(component.endTable())
            output.Send(component.endForm())
            output.Send(component.PageList(TotalRecords, RecordsPerPage, CurrentPage, "/cwadmin/admrealestate.aspx?DoAction=ManageBrokers&PortalID=" & component.intPortalID & "&"))
        End If
        dsPTR.Dispose()
        Return output.HTMLsource
    End Function


    Public Function ADM_RState_Agent_Modify() As String
        Dim output As New StringBlock
        Dim dsPTR As DataSet
        Dim Drow As DataRow
        Dim Fields As String
        Dim Title As String = ""
        Dim AgentID As String = ""
        Dim BrokerID As String = ""
        Dim UserID As String = ""
        Dim Username As String = ""

        ' Save mode: the form drawn below posts here with DoAction=SaveAgent, and after writing,
        ' the method returns the agent list instead of the form.
        If component.Request("DoAction", True) = "SaveAgent" Then
            Fields = "BrokerID,DatePosted,UserID"
            ' An empty AgentID means the form was opened for a new agent, so a fresh identity from
            ' modIdentity becomes the key.
            If component.Request("AgentID", True) <> "" Then
                AgentID = component.Request("AgentID", True)
            Else
                AgentID = modIdentity.GetIdentity
            End If
            ' Writes the columns named in Fields, keyed on AgentID; the last argument lists
            ' AgentID and PortalID, then after "|$$|" their values in the same order, split by
            ' "|%|".
            component.UpdateRecord(Fields, "RStateAgents", "AgentID", AgentID, , "AgentID|%|PortalID|$$|" & AgentID & "|%|" & component.intPortalID)
            output.Send(ADM_RState_Agent_Manage())
            Return output.HTMLsource
        End If

        ' This call passes START and the one below passes END; together they set up the Verify
        ' routine that the Save button calls, checking BrokerID and UserID before submit.
        output.Send(component.Verify_Form("frmAgent", "BrokerID", "Broker", "String", "START", , , "Verify", , "1"))
        output.Send(component.Verify_Form("frmAgent", "UserID", "User Name", "WYSIWYG", "END", , , "Verify", , "1"))
        dsPTR = New DataSet
        ' The subquery adds the member's Username so the form can show it; a missing or unknown
        ' AgentID yields no row and the form switches to Add mode.
        dsPTR = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=RStateAgents.UserID) AS Username FROM RStateAgents WHERE AgentID='" & component.FixWord(component.Request("AgentID", True)) & "'")
        If dsPTR.Tables(0).Rows.Count = 0 Then
            Title = "Add Agent"
            ' In Add mode a BrokerID from the request preselects that broker in the list below.
            BrokerID = component.Request("BrokerID", True)
        Else
            Title = "Edit Agent"
            AgentID = component.openNull(dsPTR.Tables(0).Rows(0).Item("AgentID"))
            BrokerID = component.openNull(dsPTR.Tables(0).Rows(0).Item("BrokerID"))
            UserID = component.openNull(dsPTR.Tables(0).Rows(0).Item("UserID"))
            Username = component.openNull(dsPTR.Tables(0).Rows(0).Item("Username"))
        End If
        dsPTR.Dispose()
        ' Second query reuses dsPTR after the first dataset has been disposed; it fills the broker
        ' dropdown for this portal.
        dsPTR = control.ExecuteSQL(1, "SELECT BrokerID,BrokerName FROM RStateBrokers WHERE PortalID='" & component.intPortalID & "' ORDER BY BrokerName")
        ' Without any broker in the portal, only a message is shown and no form is drawn.
        If dsPTR.Tables(0).Rows.Count = 0 Then
            output.Send("<p align=""center"">" & component.LangText("You must add a broker before adding an agent.", True) & "</p>")
        Else
            output.Send(component.startForm("admrealestate.aspx?DoAction=SaveAgent&PortalID=" & component.intPortalID, "frmAgent"))
            ' Echoes the requested AgentID: it is empty when adding, and that empty value is what
            ' makes the save branch create a new identity.
            output.Send(component.insHidden("AgentID", component.Request("AgentID", True)))
            ' UserID travels in this hidden field, and the invAddUser link below works alongside
            ' it and the invuser span.
            output.Send(component.insHidden("UserID", UserID))
            output.Send(component.insHidden("Page", component.Request("Page", True)))
            output.Send("<table align=""center"" class=""Table"">")
            output.Send("<tr class=""TableTitle"">")
            output.Send("<td align=""center"" colspan=""2""><b>" & component.LangText(Title, True) & "</b></td>")
            output.Send("</tr><tr class=""TableBody1"">")
            output.Send("<td><b>" & component.LangText("Broker", True) & "</b></td>")
            output.Send("<td><select name=""BrokerID"">")
            For Each Drow In dsPTR.Tables(0).Rows
                ' Compares broker IDs as strings to mark the current or requested broker as
                ' selected.
                If component.openNull(Drow("BrokerID")) = BrokerID Then
                    output.Send("<option value=""" & component.openNull(Drow("BrokerID")) & """ selected=""selected"">" & System.Web.HttpUtility.HtmlEncode(component.openNull(Drow("BrokerName"))) & "</option>")
                Else
                    output.Send("<option value=""" & component.openNull(Drow("BrokerID")) & """>" & System.Web.HttpUtility.HtmlEncode(component.openNull(Drow("BrokerName"))) & "</option>")
                End If
            Next
            output.Send("</select></td>")

            output.Send("</tr><tr class=""TableBody1"">")
            output.Send("<td><b>" & component.LangText("User Name", True) & "</b></td>")
            output.Send("<td>")
            output.Send("<span id=""invuser"">" & System.Web.HttpUtility.HtmlEncode(Username) & "</span> : ")
            ' Title doubles as the Add/Edit flag, so changing its wording also changes which link
            ' text is chosen here.
            If Title = "Add Agent" Then
                output.Send(component.insHref("javascript:invAddUser('" & component.intPortalID & "')", "Add User"))
            Else
                output.Send(component.insHref("javascript:invAddUser('" & component.intPortalID & "')", "Change User"))
            End If
            output.Send("</td>")
            output.Send("</tr><tr class=""TableBody1"">")
            output.Send("<td colspan=""4"" align=""center"">")
            output.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " ")
            ' Save runs the client-side Verify set up above rather than submitting directly.
            output.Send(component.InsButton("Save", "javascript:Verify()") & "</td>")
            output.Send("</tr>")
            output.Send("</table>")
            output.Send(component.endForm())
        End If
        dsPTR.Dispose()
        Return output.HTMLsource
    End Function


    Public Function ADM_RState_Broker_Modify() As String
        Dim output As New StringBlock
        Dim dsPTR As DataSet
        Dim Fields As String
        Dim Title As String = ""
        Dim BrokerID As String = ""
        Dim BrokerName As String = ""
        Dim UserID As String = ""
        Dim Username As String = ""
        Dim ShowApproval As String = ""
        Dim ShowCommission As String = ""

        ' Save mode for brokers: it writes the record, then returns the broker list in place of
        ' the form.
        If component.Request("DoAction", True) = "SaveBroker" Then
            Fields = "BrokerName,DatePosted,UserID"
            If component.Request("BrokerID", True) <> "" Then
                BrokerID = component.Request("BrokerID", True)
            Else
                ' A blank posted BrokerID means a new broker, so a new key comes from modIdentity.
                BrokerID = modIdentity.GetIdentity
            End If
            ' Checkbox values go through Val: a ticked box posts "1", and an unticked one posts
            ' nothing and stores 0. The Approval and ShowCommission pair is passed separately from
            ' the Fields list, and the last argument pairs BrokerID and PortalID with their
            ' values.
            component.UpdateRecord(Fields, "RStateBrokers", "BrokerID", BrokerID, "Approval|%|ShowCommission|$$|" & Val(component.Request("ShowApproval", True)) & "|%|" & Val(component.Request("ShowCommission", True)), "BrokerID|%|PortalID|$$|" & BrokerID & "|%|" & component.intPortalID)
            output.Send(ADM_RState_Broker_Manage())
            Return output.HTMLsource
        End If

        ' The START/END pair builds the Verify check for BrokerName and UserID that the Save
        ' button runs.
        output.Send(component.Verify_Form("frmBroker", "BrokerName", "Broker Name", "String", "START", , , "Verify", , "1"))
        output.Send(component.Verify_Form("frmBroker", "UserID", "User Name", "WYSIWYG", "END", , , "Verify", , "1"))
        dsPTR = New DataSet
        ' A row means Edit; no row, including an empty BrokerID, means Add.
        dsPTR = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=RStateBrokers.UserID) AS Username FROM RStateBrokers WHERE BrokerID='" & component.FixWord(component.Request("BrokerID", True)) & "'")
        If dsPTR.Tables(0).Rows.Count = 0 Then
            Title = "Add Broker"
            ' A new broker starts with both options ticked.
            ShowApproval = " checked=""checked"""
            ShowCommission = " checked=""checked"""
        Else
            Title = "Edit Broker"
            BrokerName = component.openNull(dsPTR.Tables(0).Rows(0).Item("BrokerName"))
            UserID = component.openNull(dsPTR.Tables(0).Rows(0).Item("UserID"))
            Username = component.openNull(dsPTR.Tables(0).Rows(0).Item("Username"))
            ' In Edit mode each box is ticked only when openBoolean reports the stored column as
            ' True.
            If component.openBoolean(dsPTR.Tables(0).Rows(0).Item("Approval")) = True Then ShowApproval = " checked=""checked"""
            If component.openBoolean(dsPTR.Tables(0).Rows(0).Item("ShowCommission")) = True Then ShowCommission = " checked=""checked"""
        End If
        dsPTR.Dispose()
        output.Send(component.startForm("admrealestate.aspx?DoAction=SaveBroker&PortalID=" & component.intPortalID, "frmBroker"))
        ' The requested BrokerID is passed back as is, empty when adding, and it decides between
        ' update and new identity on save.
        output.Send(component.insHidden("BrokerID", component.Request("BrokerID", True)))
        output.Send(component.insHidden("UserID", UserID))
        output.Send(component.insHidden("Page", component.Request("Page", True)))
        output.Send("<table align=""center"" class=""Table"">")
        output.Send("<tr class=""TableTitle"">")
        output.Send("<td align=""center"" colspan=""2""><b>" & component.LangText(Title, True) & "</b></td>")
        output.Send("</tr><tr class=""TableBody1"">")
        output.Send("<td><b>" & component.LangText("Broker Name", True) & "</b></td>")
        ' Broker name textbox pre-filled with the stored name in Edit mode and empty in Add mode.
        output.Send("<td>" & component.insTextbox("BrokerName", "300", "100", BrokerName, "Textbox") & "</td>")

        output.Send("</tr><tr class=""TableBody1"">")
        output.Send("<td><b>" & component.LangText("User Name", True) & "</b></td>")
        output.Send("<td>")
        output.Send("<span id=""invuser"">" & System.Web.HttpUtility.HtmlEncode(Username) & "</span> : ")
        If Title = "Add Broker" Then
            output.Send(component.insHref("javascript:invAddUser('" & component.intPortalID & "')", "Add User"))
        Else
            output.Send(component.insHref("javascript:invAddUser('" & component.intPortalID & "')", "Change User"))
        End If
        output.Send("</td>")
        output.Send("</tr><tr class=""TableBody1"">")
        ' Posted as ShowApproval and saved into the Approval column by the save branch above.
        output.Send("<td colspan=""2"">" & component.LangText("Agents need approval for new property", True) & " " & component.insCheckbox("ShowApproval", "1", ShowApproval) & "</td>")
        output.Send("</tr><tr class=""TableBody1"">")
        output.Send("<td colspan=""2"">" & component.LangText("Agents have commission for their property", True) & " " & component.insCheckbox("ShowCommission", "1", ShowCommission) & "</td>")
        output.Send("</tr><tr class=""TableBody1"">")
        output.Send("<td colspan=""2"" align=""center"">")
        output.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " ")
        output.Send(component.InsButton("Save", "javascript:Verify()") & "</td>")
        output.Send("</tr>")
        output.Send("</table>")
        output.Send(component.endForm())
        Return output.HTMLsource
    End Function

End Class
