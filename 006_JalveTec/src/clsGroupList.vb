' Renders the admin pages for group lists and stores their changes: a paged table of all lists, an
' add or edit form, a paged table of one list's members, and a form for putting chosen users on a
' new or existing list. Each rendering method appends HTML from the shared clsFunctions helper to
' a StringBlock and returns its HTMLsource. Data comes from clsDBOpen.ExecuteSQL, called with 1
' wherever the returned DataSet is read and with 0 for the single insert. The forms post back to
' admgrouplist.aspx with DoAction values such as SaveList and SaveNewUser. ADM_Groups_Save calls
' ADM_Groups_Add_Users_DB itself when the post carries a UserID field.
Imports System.Data.SqlClient
Imports System.Web

Public Class clsGroupList
       Private control As New clsDBOpen
       Private component As New clsFunctions
       ''' <summary>
       ''' Module number passed to the filter, table and activity helpers throughout this class. The
       ''' page size is read from setup 992 instead.
       ''' </summary>
       Const GetModuleID As Long = 990

       ''' <summary>
       ''' Builds the paged list of all group lists, narrowed by the module's saved filter, with a
       ''' delete checkbox per row and links to edit or view each list.
       ''' </summary>
       Public Function ADM_Groups_Manage() As String
           Dim myView As New StringBlock
           Dim iCount As Integer = 0
           Dim iStart As Integer = 0
           Dim iEnd As Integer = 0
           Dim iRecPerAPage As Integer = 0
           Dim iRecordCount As Integer = 0
           Dim iPageCount As Integer = 0
           Dim iCurrentPage As Integer = 0
           Dim strLink As String = ""
           Dim strWhereClause As String = ""
           Dim arrCustom As New ArrayList
           Dim arrCustomFuncType As New ArrayList

           'Create Where statement
           strWhereClause = component.Filter_Where_Clause(GetModuleID, True)

           'Begin page
           myView.Send(component.Filter_Effect(GetModuleID))
           Dim myData As New DataSet
           ' The filter clause is spliced between the table name and ORDER BY, so
           ' Filter_Where_Clause must return a complete clause with its own leading space, or an
           ' empty string. Username comes from a subquery on Members by the list's UserID.
           myData = control.ExecuteSQL(1, "SELECT *,(SELECT Username FROM Members WHERE UserID=GroupLists.UserID) AS Username FROM GroupLists" & strWhereClause & " ORDER BY ListName")
           If myData.Tables(0).Rows.Count = 0 Then
               myView.Send("<p class=""errorMsg"">" & component.LangText("No group lists have been added.") & "</p>")
           Else
               'Open form
               myView.Send(component.startForm("/cwadmin/admgrouplist.aspx?PortalID=" & component.intPortalID, "frmLists", "post", False))

               myView.Send(component.Filter_Inputs(GetModuleID))

               'Custom Functions
               'To create a checkbox use idx. 0
               arrCustom.Add("Delete lists")
               'To create a javascript onclick="" use idx. 1
               'To create a link or button use idx. 2
               arrCustomFuncType.Add("DeleteList")
               ' arrCustom and arrCustomFuncType are parallel: the label at an index goes with the
               ' function name at the same index.
               myView.Send(component.drawFilterTable(arrCustom, arrCustomFuncType, "frmLists", True))

               'Begin table
               myView.Send(component.startTable(GetModuleID))

               myView.Send(component.drawTitleBar("Manage Group Lists", "6", "", True))

               'Display column headings
               myView.Send(component.startRow(0))
               ' Header checkbox whose onclick passes its own checked state to boxcheck for the
               ' whole form.
               myView.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
               myView.Send(component.drawColumn(2, 0, "List Name", True))
               myView.Send(component.drawColumn(3, 0, "Description", True))
               myView.Send(component.drawColumn(4, 0, "Date Created", True))
               myView.Send(component.drawColumn(5, 0, "Username", True))
               myView.Send(component.drawColumn(6, 0, "View", True))
               myView.Send(component.endRow())

               'Set record number atrribues
               iCurrentPage = Val(component.Request("Page"))
               ' The loop bounds are inclusive, so one is subtracted from the configured size. A
               ' setting of 20 gives 19, and page 1 covers rows 0 to 19. A non-numeric or missing
               ' Page value gives 0 and falls to page 1.
               iRecPerAPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
               iRecordCount = myData.Tables(0).Rows.Count
               iPageCount = If(iRecPerAPage > 0, iRecordCount / iRecPerAPage, 0)
               If (iRecordCount Mod 20) <> 0 Then iPageCount = iPageCount
               If iCurrentPage <= 1 Then
                   iStart = 0
                   iCurrentPage = 1
               Else
                   ' With 19 per page, page 2 starts at ((2*19)-19)+2-1 = 20 and page 3 at 40, so
                   ' pages follow each other without gaps or overlap.
                   iStart = ((iCurrentPage * iRecPerAPage) - iRecPerAPage) + iCurrentPage - 1
               End If

               iEnd = iStart + iRecPerAPage
               ' The end is pulled back only when the count is below iEnd, so with exactly 39 rows
               ' page 2 still ends at 39, one past the last row.
               If iRecordCount < iEnd Then iEnd = iRecordCount - 1
               iCount = 1

               'Display records
               For i As Integer = iStart To iEnd
                   ' Stops the loop in that equal-count case, before Rows(i) is read past the end.
                   If myData.Tables(0).Rows.Count = i Then Exit For
                   ' Data rows get numbers 2, 3, 4 and so on, while the heading row uses 0.
                   iCount = iCount + 1
                   ' The edit link carries the filter query string so the filter can be restored
                   ' after editing.
                   strLink = "/cwadmin/admgrouplist.aspx?DoAction=ModifyList&ListID=" & component.openNull(myData.Tables(0).Rows(i)("ListID")) & component.Filter_QueryString(GetModuleID) & "&PortalID=" & component.intPortalID
                   myView.Send(component.startRow(iCount))
                   myView.Send(component.drawColumn(1, iCount, component.insCheckbox("ListID", component.openNull(myData.Tables(0).Rows(i)("ListID"))), False))
                   myView.Send(component.drawColumn(2, iCount, HttpUtility.HtmlEncode(component.openNull(myData.Tables(0).Rows(i)("ListName"))), False, "", 0, strLink))
                   myView.Send(component.drawColumn(3, iCount, HttpUtility.HtmlEncode(component.openNull(myData.Tables(0).Rows(i)("Description"))), False, "", 0, strLink))
                   myView.Send(component.drawColumn(4, iCount, component.openNull(myData.Tables(0).Rows(i)("DatePosted")), False, "", 0, strLink))
                   myView.Send(component.drawColumn(5, iCount, HttpUtility.HtmlEncode(component.openNull(myData.Tables(0).Rows(i)("Username"))), False, "", 0, strLink))
                   ' The View link omits the filter query string, unlike the edit link.
                   myView.Send(component.drawColumn(6, iCount, component.insHref("/cwadmin/admgrouplist.aspx?DoAction=ViewList&ListID=" & component.openNull(myData.Tables(0).Rows(i)("ListID")) & "&PortalID=" & component.intPortalID, "View"), False))
                   myView.Send(component.endRow())
               Next

               'End table
               myView.Send(component.endTable())

               'Close form
               myView.Send(component.endForm())

               'Page Nav
               myView.Send(component.PageList(iRecordCount, iRecPerAPage, iCurrentPage, "/cwadmin/admgrouplist.aspx?PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, False) & "&", ""))
           End If
           myData.Dispose()

           Return myView.HTMLsource
       End Function

       ''' <summary>
       ''' Renders the list form. With bMakeNew it is always a blank "new list" form that carries
       ''' the posted UserID along. Otherwise it loads the list named by the ListID request value,
       ''' and falls back to a blank add form when no row matches.
       ''' </summary>
       Public Function ADM_Groups_Modify(ByVal bMakeNew As Boolean) As String
           Dim myView As New StringBlock
           Dim myData As DataSet
           Dim strHeading As String = ""
           Dim strListID As String = ""
           Dim strNewRec As String = ""
           Dim strListName As String = ""
           Dim strDescription As String = ""

           If bMakeNew Then
               strHeading = "Add Users to New List"
               strNewRec = "Y"
           Else
               myData = New DataSet
               ' FixWord is applied to the request value before it is quoted into the SQL.
               myData = control.ExecuteSQL(1, "SELECT * FROM GroupLists WHERE ListID='" & component.FixWord(component.Request("ListID")) & "'")
               If myData.Tables(0).Rows.Count = 0 Then
                   ' An unknown or empty ListID leaves strListID blank and sets NewRec to Y, so
                   ' saving creates a new list.
                   strHeading = "Add Group List"
                   strNewRec = "Y"
               Else
                   strHeading = "Edit Group List"
                   strListID = component.openNull(myData.Tables(0).Rows(0)("ListID"))
                   strListName = component.openNull(myData.Tables(0).Rows(0)("ListName"))
                   strDescription = component.openNull(myData.Tables(0).Rows(0)("Description"))
               End If
               myData.Dispose()
           End If

           'Verify form fields
           myView.Send(component.Verify_Form("frmLists", "ListName", "List Name", "String", "START", "", "", "Verify", False, "1", False, True))
           myView.Send(component.Verify_Form("frmLists", "Description", "Description", "String", "END", "", "", "Verify", False, "1", False, True))

           'Begin table
           myView.Send(component.startFieldset("/cwadmin/admgrouplist.aspx?DoAction=SaveList", strHeading, "Lists"))

           myView.Send(component.Filter_Inputs(GetModuleID))
           ' Only the new-list form forwards UserID. ADM_Groups_Save adds those users to the list
           ' after saving it.
           If bMakeNew Then myView.Send(component.insHidden("UserID", component.Request("UserID")))
           ' An empty ListID plus NewRec Y is what tells ADM_Groups_Save to generate a new
           ' identity.
           myView.Send(component.insHidden("ListID", strListID))
           myView.Send(component.insHidden("NewRec", strNewRec))

           myView.Send(component.makeLabel("List Name", True))
           myView.Send(component.insTextbox("ListName", "250", "100", strListName, "Textbox") & "<br/>")

           myView.Send(component.makeLabel("Description", True))
           myView.Send(component.insTextarea("Description", "250", "100", strDescription) & "<br/>")

           If bMakeNew Then
               myView.Send(component.FieldsetButtons("javascript:Verify()", False, "Add to New List"))
           Else
               myView.Send(component.FieldsetButtons("javascript:Verify()", True, "Save"))
           End If

           myView.Send(component.endFieldset())


           Return myView.HTMLsource
       End Function

       ''' <summary>
       ''' Creates or updates a GroupLists row from the posted form, writes an activity record
       ''' first, and then adds any posted users to the list.
       ''' </summary>
       Public Sub ADM_Groups_Save()
           Dim strListID As String = ""
           Dim strNewActivity As String = ""
           Dim strUserIDList As String = ""

           'Determine if the new list or editing an existing list
           If component.Request("NewRec") <> "Y" Then
               strListID = component.Request("ListID")
               strNewActivity = component.LangText("Group list successfully edited") & vbCrLf
               component.Activity_Write("EDITGROUPLIST", strNewActivity, GetModuleID, strListID)
           Else
               ' A new record keeps a ListID supplied in the post and only asks GetIdentity for
               ' one when the field is blank.
               If component.Request("ListID") <> "" Then
                   strListID = component.Request("ListID")
               Else
                   strListID = GetIdentity()
               End If
               strNewActivity = component.LangText("Group list successfully added") & vbCrLf
               component.Activity_Write("ADDGROUPLIST", strNewActivity, GetModuleID, strListID)
           End If
           ' Column names that UpdateRecord writes to GroupLists for the row keyed by ListID.
           strUserIDList = "ListName,Description,DatePosted,UserID"

           'Update the record
           component.UpdateRecord(strUserIDList, "GroupLists", "ListID", strListID, , "ListID|$$|" & strListID)

           ' Runs only when users came with the post, as from the form built with bMakeNew, so a
           ' plain edit never touches list membership.
           If component.Request("UserID") <> "" Then
               ADM_Groups_Add_Users_DB(strListID)
           End If
       End Sub

       ''' <summary>
       ''' Renders a picker of existing lists that posts the current UserID to SaveNewUser. Below it
       ''' is the new-list form from ADM_Groups_Modify(True). The picker is left out when no lists
       ''' exist.
       ''' </summary>
       Public Function ADM_Groups_Add_Users_Form(ByVal strUsers As String) As String
           Dim myView As New StringBlock
           Dim myData As New DataSet
           Dim myTable As DataRow

           myView.Send("<br/><br/>")

           myData = control.ExecuteSQL(1, "SELECT ListID,ListName FROM GroupLists ORDER BY ListName")
           If myData.Tables(0).Rows.Count > 0 Then
               myView.Send(component.startForm("/cwadmin/admgrouplist.aspx?DoAction=SaveNewUser&PortalID=" & component.intPortalID, "frmAddExisting", "post", False))
               ' Carries the same UserID request value, which may hold several comma-separated
               ' IDs, into the post.
               myView.Send(component.insHidden("UserID", component.Request("UserID")))
               myView.Send("<p align=""center"">" & component.LangText("Add user to existing list:") & " ")

               myView.Send("<select name=""ListID"">")
               For Each myTable In myData.Tables(0).Rows
                   ' The ListID value is attribute-encoded and the name is HTML-encoded before
                   ' being written into the option tag.
                   myView.Send("<option value=""" & HttpUtility.HtmlAttributeEncode(component.openNull(myTable("ListID"))) & """>" & HttpUtility.HtmlEncode(component.openNull(myTable("ListName"))) & "</option>")
               Next
               myData.Dispose()

               myView.Send("</select> " & component.InsButton("Add to Existing List", "javascript:document.frmAddExisting.submit()"))
               myView.Send("</p>")
               myView.Send(component.endForm())
           End If

           ' Always appended, so a user can still be put on a brand-new list when none exist yet.
           myView.Send(ADM_Groups_Modify(True))

           Return myView.HTMLsource
       End Function

       ''' <summary>
       ''' Adds each comma-separated ID from the UserID request value to the given list and returns
       ''' a per-user report plus navigation links. For example, "5,9" yields two passes. A
       ''' duplicate gets a message and an activity record, but no second row.
       ''' </summary>
       Public Function ADM_Groups_Add_Users_DB(ByVal sListID As String) As String
           Dim myView As New StringBlock
           Dim strUserIDArray() As String = Nothing
           Dim strListName As String = ""
           Dim strNewActivity As String = ""
           Dim strUsername As String = ""
           Dim myData As DataSet

           'Get user IDs
           strUserIDArray = Split(component.Request("UserID"), ",")

           'Get Group List Name
           myData = New DataSet
           ' The name is fetched once for the activity text and stays blank if the list row is
           ' missing.
           myData = control.ExecuteSQL(1, "SELECT ListName FROM GroupLists WHERE ListID='" & component.FixWord(sListID) & "'")
           If myData.Tables(0).Rows.Count > 0 Then strListName = component.openNull(myData.Tables(0).Rows(0)("ListName"))
           myData.Dispose()

           'Create activity
           myView.Send("<br/><br/>")
           ' Split on an empty UserID value still gives one empty element, which is why
           ' ADM_Groups_Save checks for an empty value before calling here.
           For iCount As Integer = 0 To UBound(strUserIDArray)
               strUsername = component.UserIDRead(strUserIDArray(iCount))
               ' Membership is looked up by the ListID and UserID pair, so running the same post
               ' again inserts nothing new.
               myData = control.ExecuteSQL(1, "SELECT ListUserID FROM GroupListsUsers WHERE ListID='" & component.FixWord(sListID) & "' AND UserID='" & component.FixWord(strUserIDArray(iCount)) & "'")
               If myData.Tables(0).Rows.Count = 0 Then
                   ' The new membership gets its own identity, the database's current time and
                   ' Status '0'.
                   control.ExecuteSQL(0, "INSERT INTO GroupListsUsers (ListUserID,ListID,UserID,DatePosted,Status) VALUES('" & GetIdentity() & "','" & component.FixWord(sListID) & "','" & component.FixWord(strUserIDArray(iCount)) & "',getDate(),'0')")

                   myView.Send(component.LangText("~~" & strUsername & "~~ has been added to the group list.") & "<br/>")

                   strNewActivity = component.LangText("~~" & strUsername & "~~ has been added to the group list.") & vbCrLf
                   strNewActivity = strNewActivity & component.LangText("List Name: ~~" & strListName & "~~") & vbCrLf
                   strNewActivity = strNewActivity & component.LangText("Username: ~~" & strUsername & "~~") & vbCrLf

                   'Write to activity
                   component.Activity_Write("ADDUSERGROUP", strNewActivity, GetModuleID, sListID, strUserIDArray(iCount))
               Else
                   myView.Send(component.LangText("~~" & strUsername & "~~ already exists on this group list.") & "<br/>")

                   strNewActivity = component.LangText("~~" & strUsername & "~~ already exists on this group list.") & vbCrLf
                   strNewActivity = strNewActivity & component.LangText("List Name: ~~" & strListName & "~~") & vbCrLf
                   strNewActivity = strNewActivity & component.LangText("Username: ~~" & strUsername & "~~") & vbCrLf

                   'Write to activity
                   component.Activity_Write("ADDUSERGROUP", strNewActivity, GetModuleID, sListID, strUserIDArray(iCount))
               End If
               myData.Dispose()
           Next
           myView.Send("<b>" & component.LangText("Finished adding users to the group list.") & "</b><br/>")

           ' The list ID is URL-encoded here because it goes into a query string.
           myView.Send("<br/>" & component.insHref("/cwadmin/admgrouplist.aspx?DoAction=ViewList&ListID=" & clsEncoding.UrlEncode(sListID) & "&PortalID=" & component.intPortalID, "Go to the Group Lists") & "<br/>")
           myView.Send(component.insHref("/cwadmin/admmembers.aspx?DoAction=Main&PortalID=" & component.intPortalID, "Go to the Members") & "<br/>")

           Return myView.HTMLsource
       End Function

       ''' <summary>
       ''' Shows the members of the list named by the ListID request value, joined to Members for
       ''' their names and location, with pagination and bulk actions that depend on settings.
       ''' </summary>
       Public Function ADM_Groups_View_List() As String
           Dim myView As New StringBlock
           Dim iCount As Integer = 0
           Dim iStart As Integer = 0
           Dim iEnd As Integer = 0
           Dim iRecPerAPage As Integer = 0
           Dim iRecordCount As Integer = 0
           Dim iPageCount As Integer = 0
           Dim iCurrentPage As Integer = 0
           Dim strLink As String = ""
           Dim arrCustomList As New ArrayList
           Dim arrCustomFuncType As New ArrayList

           Dim myData As New DataSet
           ' The inner join drops memberships whose UserID has no row in Members, so such entries
           ' neither show nor count toward paging.
           myData = control.ExecuteSQL(1, "SELECT M.Username,M.FirstName,M.LastName,M.City,M.State,GL.UserID,GL.DatePosted,GL.ListUserID FROM GroupListsUsers AS GL,Members AS M WHERE GL.UserID=M.UserID AND ListID='" & component.FixWord(component.Request("ListID")) & "' ORDER BY M.Username")
           If myData.Tables(0).Rows.Count = 0 Then
               myView.Send("<p class=""errorMsg"">" & component.LangText("No users have been added to this group list.") & "</p>")
           Else
               ' Export=Successful in the query string only adds a success notice above the table.
               If component.Request("Export") = "Successful" Then myView.Send("<p class=""successMsg"">" & component.LangText("Users have been successfully exported.") & "</p>")

               'show results
               myView.Send(component.startForm("/cwadmin/admgrouplist.aspx?PortalID=" & component.intPortalID, "frmUsers", "post", False))

               ' Keeps the list ID in the form so the bulk delete and export actions know which
               ' list is meant.
               myView.Send(component.insHidden("ListID", component.Request("ListID")))

               'Custom Functions
               'To create a checkbox use idx. 0
               arrCustomList.Add("Delete users from list")
               'To create a javascript onclick="" use idx. 1
               'To create a link or button use idx. 2
               arrCustomFuncType.Add("DeleteUsersList")

               'Export options
               If component.Setup(58, "PCREnable") = "Enable" Then
                   ' Each export option is added only when its setup says Enable. For SugarCRM and
                   ' vTiger, the admin and password settings must also be non-blank. Labels and
                   ' function names are added in pairs to keep the two arrays aligned.
                   arrCustomList.Add("Export to PC Recruiter")
                   arrCustomFuncType.Add("ExportPCR")
               End If
               If component.Setup(59, "SugarCRMEnable") = "Enable" And component.Setup(59, "SugarCRMAdmin") <> "" And component.Setup(59, "SugarCRMPass") <> "" Then
                   arrCustomList.Add("Export to SugarCRM")
                   arrCustomFuncType.Add("ExportSugarCRM")
               End If
               If component.Setup(53, "vTigerEnable") = "Enable" And component.Setup(53, "vTigerAdmin") <> "" And component.Setup(53, "vTigerPass") <> "" Then
                   arrCustomList.Add("Export to vTiger CRM")
                   arrCustomFuncType.Add("ExportVTiger")
               End If

               myView.Send(component.drawFilterTable(arrCustomList, arrCustomFuncType, "frmUsers"))

               'Begin table
               myView.Send(component.startTable(GetModuleID))

               myView.Send(component.drawTitleBar("View Group List", "6", "", True))

               'Display column headings
               myView.Send(component.startRow(0, "", ""))
               myView.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
               myView.Send(component.drawColumn(2, 0, "Username", True))
               myView.Send(component.drawColumn(3, 0, "First Name", True))
               myView.Send(component.drawColumn(4, 0, "Last Name", True))
               myView.Send(component.drawColumn(5, 0, "Location", True))
               myView.Send(component.drawColumn(6, 0, "Date Added", True))
               myView.Send(component.endRow())

               'Set record number atrribues
               iCurrentPage = Val(component.Request("Page"))
               ' Same inclusive paging as the list overview: with a setting of 20, page 2 covers
               ' rows 20 through 39.
               iRecPerAPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
               iRecordCount = myData.Tables(0).Rows.Count
               iPageCount = If(iRecPerAPage > 0, iRecordCount / iRecPerAPage, 0)
               If (iRecordCount Mod 20) <> 0 Then iPageCount = iPageCount
               If iCurrentPage <= 1 Then
                   iStart = 0
                   iCurrentPage = 1
               Else
                   iStart = ((iCurrentPage * iRecPerAPage) - iRecPerAPage) + iCurrentPage - 1
               End If

               iEnd = iStart + iRecPerAPage
               If iRecordCount < iEnd Then iEnd = iRecordCount - 1
               iCount = 1

               'Display records
               For i As Integer = iStart To iEnd
                   ' Guards against reading past the last row when the count equals iEnd.
                   If myData.Tables(0).Rows.Count = i Then Exit For
                   iCount = iCount + 1
                   ' Each cell links to the member's edit page and passes the list ID along.
                   strLink = "/cwadmin/admmembers.aspx?DoAction=ModifyMember&UserID=" & component.openNull(myData.Tables(0).Rows(i)("UserID")) & "&ListID=" & clsEncoding.UrlEncode(component.Request("ListID")) & "&PortalID=" & component.intPortalID
                   ' Every data row passes 0 to startRow, while the columns get the running
                   ' iCount.
                   myView.Send(component.startRow(0, "", ""))
                   ' The checkbox value is the membership's ListUserID rather than the UserID, so
                   ' deleting removes the user from this list only.
                   myView.Send(component.drawColumn(1, iCount, component.insCheckbox("ListUserID", component.openNull(myData.Tables(0).Rows(i)("ListUserID"))), False))
                   myView.Send(component.drawColumn(2, iCount, HttpUtility.HtmlEncode(component.openNull(myData.Tables(0).Rows(i)("Username"))), False, "", 0, strLink))
                   myView.Send(component.drawColumn(3, iCount, HttpUtility.HtmlEncode(component.openNull(myData.Tables(0).Rows(i)("FirstName"))), False, "", 0, strLink))
                   myView.Send(component.drawColumn(4, iCount, HttpUtility.HtmlEncode(component.openNull(myData.Tables(0).Rows(i)("LastName"))), False, "", 0, strLink))
                   myView.Send(component.drawColumn(5, iCount, HttpUtility.HtmlEncode(component.openNull(myData.Tables(0).Rows(i)("City")) & ", " & component.openNull(myData.Tables(0).Rows(i)("State"))), False, "", 0, strLink))
                   myView.Send(component.drawColumn(6, iCount, component.openNull(myData.Tables(0).Rows(i)("DatePosted")), False, "", 0, strLink))
                   myView.Send(component.endRow())
               Next

               'End table
               myView.Send(component.endTable())

               'Close form
               myView.Send(component.endForm())

               'Page Nav
               myView.Send(component.PageList(iRecordCount, iRecPerAPage, iCurrentPage, "/cwadmin/admgrouplist.aspx?DoAction=ViewList&ListID=" & clsEncoding.UrlEncode(component.Request("ListID")) & "&PortalID=" & component.intPortalID & "&", ""))
           End If
           myData.Dispose()

           Return myView.HTMLsource
       End Function
   End Class
