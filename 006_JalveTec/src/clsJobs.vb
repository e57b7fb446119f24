''' <summary>
''' Builds the HTML for a per-portal job board and carries out its writes: management lists, add and
''' edit forms, deletes and saves for companies, job titles, listings and resumes, plus the public
''' search, detail, apply and newest-listing views. Each rendering method collects markup in a
''' StringBlock and returns its HTMLsource. Rows are read through the shared control object, and
''' form pieces, request values, settings and the current portal and user come from the shared
''' component object. The forms drawn here post back with a DoAction value that routes to the
''' matching save or delete method, which reads the same field names back from the request. Methods
''' that take fromAdmin switch between the admin page, whose URLs carry PortalID and whose queries
''' see every row in the portal, and the public jobs.aspx page, whose queries are limited to the
''' signed-in user's rows.
''' </summary>
Public Class clsJobs

#Region "Variable Declaration"
    ''' <summary>
    ''' Data access object for every query in this class. Calls that pass 1 as the first argument
    ''' are assigned to a DataSet and read. Calls that pass 0, used for deletes and updates, have
    ''' their result ignored.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Shared helper object that supplies request values, translated text, HTML builders, settings,
    ''' activity logging and the current portal and user. Its intPortalID is appended to nearly
    ''' every WHERE clause below.
    ''' </summary>
    Private component As New clsFunctions
    ''' <summary>
    ''' Module identifier passed to startTable, Activity_Write, Setup and Points_Check_Redirect, so
    ''' that each of those calls in this class is made under the same module.
    ''' </summary>
    Private Const GetModuleID As Long = 48
#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Lists companies as a table with a checkbox on each row. With fromAdmin False the rows are
    ''' limited to the signed-in user's companies, and the form and edit links point at jobs.aspx.
    ''' With True every company in the portal is shown, and the form and links target the admin page
    ''' with PortalID. The ticked boxes are posted under the single name CompanyID, and
    ''' PUB_Jobs_Company_Delete splits that value on commas when the DeleteCompanies action is
    ''' chosen.
    ''' </summary>
    Public Function PUB_Jobs_Listings_Companies(ByVal fromAdmin As Boolean) As String
        Dim objStringBlock As New StringBlock
        Dim StrSearch As String = ""
        Dim intCounter As Integer = 0
        Dim strLink As String = ""
        Dim arrList As New ArrayList
        Dim arrVals As New ArrayList
        Dim objDataSet As New DataSet
        Dim objRow As DataRow

        ' The login requirement is applied before the success notice and before the query, so
        ' nothing is built for a caller who has not passed it.
        component.RequireLogin("2",,,False)

        ' A Posted=Y request value only adds a success notice above the list. It has no effect on
        ' which rows are queried.
        If component.Request("Posted", True) = "Y" Then
            objStringBlock.Send("<p class=""successMsg"">" & component.LangText("You have successfully added a new company.",True) & "</p>")
        End If

        ' The owner condition is placed inside the WHERE clause ahead of ORDER BY. Admin callers
        ' therefore see every company in the portal, and public callers see only rows whose UserID
        ' is their own.
        If fromAdmin = False Then StrSearch = " AND UserID='" & component.Session_User_ID & "'"

        objDataSet = control.ExecuteSQL(1, "SELECT * FROM JobListCompanies WHERE PortalID='" & component.intPortalID & "'" & StrSearch & " ORDER BY CompanyName")
        ' With no rows, only the notice is returned. No form, filter table or delete action is
        ' drawn, so there is nothing to submit.
        If objDataSet.Tables(0).Rows.Count = 0 Then
            objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("No companies have been added.",True) & "</p>")

        Else
            If fromAdmin = True Then
                objStringBlock.Send(component.startForm("/cwadmin/admjobs.aspx?PortalID=" & component.intPortalID, "frmCompanies", "post"))
            Else
                objStringBlock.Send(component.startForm("jobs.aspx", "frmCompanies", "post"))
            End If

            ' arrList and arrVals are parallel lists: the label at each index pairs with the value
            ' at the same index. Both go to drawFilterTable together with the DoAction field name,
            ' which is how the chosen action reaches the page.
            arrList.Add("Delete companies")
            arrVals.Add("DeleteCompanies")

            objStringBlock.Send(component.drawFilterTable(arrList, arrVals, "frmCompanies", False, "DoAction"))

            objStringBlock.Send(component.startTable(GetModuleID))
            objStringBlock.Send(component.drawTitleBar("Manage Companies","2","",True,"",True))

            objStringBlock.Send(component.startRow(0))
            ' The header checkbox passes its own checked state and the enclosing form to boxcheck.
            ' It has no value of its own that the delete methods read.
            objStringBlock.Send(component.drawColumn(1,0, component.insCheckbox("checkall","1",,," onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""),True))
            objStringBlock.Send(component.drawColumn(2,0, "Company Name",True))
            objStringBlock.Send(component.endRow)

            For Each objRow In objDataSet.Tables(0).Rows
                ' Data rows are numbered from 1 because row 0 is the header. The same counter goes
                ' to startRow and to each drawColumn of that row.
                intCounter+=1

                ' Admin links keep PortalID in the query string so the admin page stays on the
                ' same portal. Public links carry only the action and the CompanyID.
                If fromAdmin = True Then
                    strLink = "/cwadmin/admjobs.aspx?DoAction=ModifyCompany&CompanyID=" & component.openNull(objRow("CompanyID")) & "&PortalID=" & component.intPortalID
                Else
                    strLink = "jobs.aspx?DoAction=ModifyCompany&CompanyID=" & component.openNull(objRow("CompanyID"))
                End If

                objStringBlock.Send(component.startRow(intCounter))
                ' Every row checkbox has the name CompanyID and holds its own row's ID, so all
                ' ticked IDs arrive together under that one name.
                objStringBlock.Send(component.drawColumn(1,intCounter, component.insCheckbox("CompanyID",component.openNull(objRow("CompanyID")))))
                objStringBlock.Send(component.drawColumn(2,intCounter, component.openNull(objRow("CompanyName")),,,,strLink))
                objStringBlock.Send(component.endRow)
            Next

            objStringBlock.Send(component.endTable)
            objStringBlock.Send(component.endForm)
        End If
        objDataSet.Dispose()

        Return objStringBlock.HTMLsource
    End Function

    Public Function ADM_Jobs_Resumes_Manage() As String
        Dim objStringBlock As New StringBlock
        Dim intCounter As Integer = 0
        Dim strLink As String = ""
        Dim arrList As New ArrayList
        Dim arrVals As New ArrayList
        Dim objDataSet As New DataSet
        Dim objRow As DataRow

        ' Lists every resume in the portal, sorted by username. Because Members is joined on
        ' UserID, a resume appears only if its UserID also has a member row.
        objDataSet = control.ExecuteSQL(1,"SELECT J.*,M.Username FROM JobListResumes AS J,Members AS M WHERE J.UserID=M.UserID AND J.PortalID='" & component.intPortalID & "' ORDER BY M.Username")
        If objDataSet.Tables(0).Rows.Count = 0 Then
            objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("No resumes have been added.",True) & "</p>")

        Else
            objStringBlock.Send(component.startForm("/cwadmin/admjobs.aspx?PortalID=" & component.intPortalID, "frmResumes", "post"))

            arrList.Add("Delete resumes")
            arrVals.Add("DeleteResumes")

            objStringBlock.Send(component.drawFilterTable(arrList, arrVals, "frmResumes", False, "DoAction"))

            objStringBlock.Send( component.startTable(GetModuleID))
            objStringBlock.Send( component.drawTitleBar("Manage Resumes","2","",True,"",True))

            objStringBlock.Send( component.startRow(0))
            objStringBlock.Send( component.drawColumn(1,0, component.insCheckbox("checkall","1",,," onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""),True))
            objStringBlock.Send( component.drawColumn(2,0, "Username",True))
            objStringBlock.Send( component.endRow)

            For Each objRow In objDataSet.Tables(0).Rows
                intCounter+=1

                ' Each username links to the admin ModifyResume action with the row's ResumeID,
                ' which ADM_Jobs_Resume_Modify then reads back from the request.
                strLink = "/cwadmin/admjobs.aspx?DoAction=ModifyResume&ResumeID=" & component.openNull(objRow("ResumeID")) & "&PortalID=" & component.intPortalID

                objStringBlock.Send(component.startRow(intCounter))
                objStringBlock.Send(component.drawColumn(1,intCounter, component.insCheckbox("ResumeID",component.openNull(objRow("ResumeID")))))
                objStringBlock.Send(component.drawColumn(2,intCounter, component.openNull(objRow("Username")),,,,strLink))
                objStringBlock.Send(component.endRow)
            Next

            objStringBlock.Send(component.endTable)
            objStringBlock.Send(component.endForm)
        End If
        objDataSet.Dispose()

        Return objStringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Admin list of the portal's job titles sorted by name. Each title links to the ModifyTitle
    ''' action, and checkboxes named TitleID feed ADM_Jobs_Title_Delete through the DeleteTitles
    ''' action.
    ''' </summary>
    Public Function ADM_Jobs_Title_Manage() As String
        Dim objStringBlock As New StringBlock
        Dim intCounter As Integer = 0
        Dim strLink As String = ""
        Dim arrList As New ArrayList
        Dim arrVals As New ArrayList
        Dim objDataSet As New DataSet
        Dim objRow As DataRow

        objDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
        If objDataSet.Tables(0).Rows.Count = 0 Then
            objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("No job titles have been added.",True) & "</p>")

        Else
            objStringBlock.Send(component.startForm("/cwadmin/admjobs.aspx?PortalID=" & component.intPortalID, "frmTitles", "post"))

            arrList.Add("Delete job titles")
            arrVals.Add("DeleteTitles")

            objStringBlock.Send(component.drawFilterTable(arrList, arrVals, "frmTitles", False, "DoAction"))

            objStringBlock.Send( component.startTable(GetModuleID))
            objStringBlock.Send( component.drawTitleBar("Manage Job Titles","2","",True,"",True))

            objStringBlock.Send( component.startRow(0))
            objStringBlock.Send( component.drawColumn(1,0, component.insCheckbox("checkall","1",,," onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""),True))
            objStringBlock.Send( component.drawColumn(2,0, "Title Name",True))
            objStringBlock.Send( component.endRow)

            For Each objRow In objDataSet.Tables(0).Rows
                intCounter+=1

                strLink = "/cwadmin/admjobs.aspx?DoAction=ModifyTitle&TitleID=" & component.openNull(objRow("TitleID")) & "&PortalID=" & component.intPortalID

                objStringBlock.Send(component.startRow(intCounter))
                objStringBlock.Send(component.drawColumn(1,intCounter, component.insCheckbox("TitleID",component.openNull(objRow("TitleID")))))
                objStringBlock.Send(component.drawColumn(2,intCounter, component.openNull(objRow("TitleName")),,,,strLink))
                objStringBlock.Send(component.endRow)
            Next

            objStringBlock.Send(component.endTable)
            objStringBlock.Send(component.endForm)
        End If
        objDataSet.Dispose()

        Return objStringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Deletes each title named in the comma-separated TitleID value, together with every listing
    ''' in the portal filed under it. Resume title slots are left untouched, since resumes store
    ''' title names rather than TitleIDs. An empty TitleID still splits into a one-element array
    ''' holding an empty string, so the loop runs once with that empty ID.
    ''' </summary>
    Public Sub ADM_Jobs_Title_Delete()
        Dim arryItems() As String = Nothing, i As Integer

        arryItems = Split(component.Request("TitleID", True), ",")
        ' For each ID the title row is removed first and then its listings. Both deletes also
        ' require the current PortalID, so an ID that belongs to another portal matches nothing.
        For i = 0 To UBound(arryItems)
            control.ExecuteSQL(0,"DELETE FROM JobListTitles WHERE TitleID='" & component.FixWord(arryItems(i)) & "' AND PortalID='" & component.intPortalID & "'")
            control.ExecuteSQL(0,"DELETE FROM JobListings WHERE TitleID='" & component.FixWord(arryItems(i)) & "' AND PortalID='" & component.intPortalID & "'")
        Next i
    End Sub

    ''' <summary>
    ''' Deletes each company in the comma-separated CompanyID value along with all of its listings
    ''' in the portal. Public callers skip any ID for which Record_Owned_By_Other reports True, so
    ''' the ticked list is filtered item by item rather than rejected as a whole. Admin callers
    ''' delete every ID they are given.
    ''' </summary>
    Public Sub PUB_Jobs_Company_Delete(ByVal fromAdmin As Boolean)
        Dim arryItems() As String = Nothing, i As Integer

        arryItems = Split(component.Request("CompanyID", True), ",")
        For i = 0 To UBound(arryItems)
            ' AndAlso short-circuits, so the ownership lookup runs only for public callers.
            ' Continue For moves to the next ID without touching the company or its listings.
            If fromAdmin = False AndAlso component.Record_Owned_By_Other("JobListCompanies", "CompanyID", arryItems(i)) Then Continue For
            control.ExecuteSQL(0,"DELETE FROM JobListCompanies WHERE CompanyID='" & component.FixWord(arryItems(i)) & "' AND PortalID='" & component.intPortalID & "'")
            control.ExecuteSQL(0,"DELETE FROM JobListings WHERE CompanyID='" & component.FixWord(arryItems(i)) & "' AND PortalID='" & component.intPortalID & "'")
        Next i
    End Sub

    ''' <summary>
    ''' Deletes each resume whose ID appears in the comma-separated ResumeID value, within the
    ''' current portal. This method makes no ownership check.
    ''' </summary>
    Public Sub ADM_Jobs_Resume_Delete()
        Dim arryItems() As String = Nothing, i As Integer

        arryItems = Split(component.Request("ResumeID", True), ",")
        For i = 0 To UBound(arryItems)
            control.ExecuteSQL(0,"DELETE FROM JobListResumes WHERE ResumeID='" & component.FixWord(arryItems(i)) & "' AND PortalID='" & component.intPortalID & "'")
        Next i
    End Sub

    ''' <summary>
    ''' Writes the company form posted by PUB_Jobs_Company_Modify. A NewRec value other than Y means
    ''' the posted CompanyID is being edited. Y means a new record, whose ID comes from GetIdentity.
    ''' The activity entry is written before UpdateRecord, under EDITCOMPANY or ADDCOMPANY, with the
    ''' same ID the record is given.
    ''' </summary>
    Public Sub PUB_Jobs_Company_Save(ByVal fromAdmin As Boolean)
        Dim strID As String = "", strSql As String = ""
        Dim strFields As String

        ' The form sets NewRec to Y only when its lookup found no existing row. Any other value,
        ' including an empty one, takes the edit path.
        If component.Request("NewRec", True) <> "Y" Then
            ' For public callers the ownership check comes before everything else. When it fails,
            ' the method returns without logging or writing anything.
            If fromAdmin = False AndAlso component.Record_Owned_By_Other("JobListCompanies", "CompanyID", component.Request("CompanyID", True)) Then Exit Sub
            strID = component.Request("CompanyID", True)
            strSql = component.LangText("Company successfully edited in the job listings",True) & vbCrLf
            component.Activity_Write("EDITCOMPANY", strSql, GetModuleID, strID)
        Else
            strID = GetIdentity()
            strSql = component.LangText("Company successfully added in the job listings",True) & vbCrLf
            component.Activity_Write("ADDCOMPANY", strSql, GetModuleID, strID)
        End If

        ' Most of these names match text inputs drawn by PUB_Jobs_Company_Modify. DatePosted,
        ' State and Country are not drawn as text boxes there; the state and country come from the
        ' list helpers.
        strFields = "DatePosted,CompanyName,Description,Employees,Address1,Address2,City,State,PostalCode,Country,EmailAddress"

        ' The last argument lists column names before |$$| and their values after it, each
        ' separated by |%|. CompanyID, PortalID and UserID receive strID, the portal and the
        ' session user. For example, ID 57, portal 3 and user 12 give
        ' "CompanyID|%|PortalID|%|UserID|$$|57|%|3|%|12".
        component.UpdateRecord(strFields, "JobListCompanies", "CompanyID", strID, "", "CompanyID|%|PortalID|%|UserID|$$|" & strID & "|%|" & component.intPortalID & "|%|" & component.Session_User_ID)
    End Sub

    ''' <summary>
    ''' Saves the title form posted by ADM_Jobs_Title_Modify. TitleName and PageText come from
    ''' fields with the same names. The four key lists are read from Sel1 to Sel4 and stored as
    ''' ViewKeys, PostKeys, ApplyKeys and ManageKeys in that order, so the numbering used on the
    ''' form must stay in step with this mapping.
    ''' </summary>
    Public Sub ADM_Jobs_Title_Save()
        Dim strFields As String = "TitleName,PageText", strValues As String

        ' Each position in the value list must match its position in the name list before |$$|:
        ' seven names, seven values. Val turns each hide checkbox value into a number, giving 1
        ' for a posted "1" and 0 for an empty value.
        strValues = "ViewKeys|%|PostKeys|%|ApplyKeys|%|ManageKeys|%|ViewHide|%|PostHide|%|ApplyHide|$$|" & _
                    component.Request("Sel1", True) & "|%|" & _
                    component.Request("Sel2", True) & "|%|" & _
                    component.Request("Sel3", True) & "|%|" & _
                    component.Request("Sel4", True) & "|%|" & _
                    Val(component.Request("ViewHide", True)) & "|%|" & _
                    Val(component.Request("PostHide", True)) & "|%|" & _
                    Val(component.Request("ApplyHide", True))
        ' The row is keyed by the posted TitleID. The last argument pairs a fresh GetIdentity
        ' value for TitleID with the current portal.
        component.UpdateRecord(strFields, "JobListTitles", "TitleID", component.Request("TitleID", True), strValues, "TitleID|%|PortalID|$$|" & GetIdentity & "|%|" & component.intPortalID)
    End Sub

    ''' <summary>
    ''' Draws the add or edit form for a job title. If a row exists in the portal, it fills the
    ''' name, page text, the four key lists and the three hide flags. Without a row, default key
    ''' lists are built from the AccessKeys table. The key pickers are drawn only when CompareKeys
    ''' accepts the AdminSecurity setting; otherwise the lists travel as hidden Sel1 to Sel4 fields,
    ''' so ADM_Jobs_Title_Save still receives all four.
    ''' </summary>
    Public Function ADM_Jobs_Title_Modify() As String
        Dim objStringBlock As New StringBlock
        Dim strBuildTitle As String = "", strManageGroups As String = "", strBuildPageText As String = ""
        Dim strSearch As String = ""
        Dim strAllAccessKeys As String = ""

        Dim blnViewHide As Boolean = False, blnPostHide As Boolean = False, blnApplyHide = False

        Dim strViewHide As String = "", strPostHide As String = "", strApplyHide As String = ""
        Dim strBuildHeading As String = "", strViewGroups As String = "", strPostGroups As String = ""
        Dim strApplyGroups As String = ""

        Dim intCount As Long = 0
        Dim objDataSet As New DataSet, objSubDataSet As DataSet
        Dim objRow As DataRow

        strSearch = "SELECT * FROM JobListTitles WHERE TitleID='" & component.FixWord(component.Request("TitleID", True)) & "' AND PortalID='" & component.intPortalID & "'"

        objDataSet = control.ExecuteSQL(1, strSearch)
        If objDataSet.Tables(0).Rows.Count = 0 Then
            strBuildHeading = "Add Job Title"

            ' The AccessKeys query has no portal condition. Every ID it returns is joined, in ID
            ' order, into one comma list.
            objSubDataSet = new DataSet
            objSubDataSet = control.ExecuteSQL(1, "SELECT * FROM AccessKeys ORDER BY ID")
            For Each objRow In objSubDataSet.Tables(0).Rows
                ' intCount only marks the first ID so it gets no leading comma. Keys 1, 2 and 3
                ' become "1,2,3".
                intCount += 1
                If intCount = 1 Then 
                    strAllAccessKeys &= component.openNull(objRow("ID"))
                Else
                    strAllAccessKeys &= "," & component.openNull(objRow("ID"))
                End If
            Next
            objSubDataSet.Dispose()
            ' A new title is viewable with every key.
            strViewGroups = strAllAccessKeys
            ' Posting and applying get every key except 1. Wrapping the list in commas lets
            ' Replace match 1 only as a whole item. For keys 1,2,3: ",1,2,3," becomes ",2,3," and
            ' then "2,3" after Trim. A key 12 is kept because ",12," does not contain ",1,". If 1
            ' is the only key, the result is empty.
            strPostGroups = Replace("," & strAllAccessKeys & ",",",1,",",").Trim(","c)
            strApplyGroups = Replace("," & strAllAccessKeys & ",",",1,",",").Trim(","c)
            ' Manage access defaults to the single key 2.
            strManageGroups = "2"
        Else
            strBuildHeading = "Edit Job Title"

            strBuildTitle = component.openNull(objDataSet.Tables(0).Rows(0)("TitleName"))
            strBuildPageText = component.openNull(objDataSet.Tables(0).Rows(0)("PageText"))
            strViewGroups = component.openNull(objDataSet.Tables(0).Rows(0)("ViewKeys"))
            ' openBoolean turns each stored hide flag into a Boolean. Only a True flag fills the
            ' checked attribute string that pre-ticks the matching checkbox.
            blnViewHide = component.openBoolean(objDataSet.Tables(0).Rows(0)("ViewHide"))
            If blnViewHide = True Then strViewHide = " checked=""checked"""
            strPostGroups = component.openNull(objDataSet.Tables(0).Rows(0)("PostKeys"))
            blnPostHide = component.openBoolean(objDataSet.Tables(0).Rows(0)("PostHide"))
            If blnPostHide = True Then strPostHide = " checked=""checked"""
            strApplyGroups = component.openNull(objDataSet.Tables(0).Rows(0)("ApplyKeys"))
            blnApplyHide = component.openBoolean(objDataSet.Tables(0).Rows(0)("ApplyHide"))
            If blnApplyHide = True Then strApplyHide = " checked=""checked"""
            strManageGroups = component.openNull(objDataSet.Tables(0).Rows(0)("ManageKeys"))
        End If
        objDataSet.Dispose()

        'Check user input via JavaScript
        objStringBlock.Send(component.Verify_Form("frmTitle","Sel1",,,"START","SelItems1","GatherIDs",,,"1"))
        ' The first Verify_Form call starts with START and the TitleName call ends with END, so
        ' any new check must go between them. Each Sel call pairs a Sel field with its SelItems
        ' list and GatherIDs.
        objStringBlock.Send(component.Verify_Form("frmTitle","Sel2",,,,"SelItems2","GatherIDs","Verify",,"1"))
        objStringBlock.Send(component.Verify_Form("frmTitle","Sel3",,,,"SelItems3","GatherIDs","Verify",,"1"))
        objStringBlock.Send(component.Verify_Form("frmTitle","Sel4",,,,"SelItems4","GatherIDs","Verify",,"1"))
        objStringBlock.Send(component.Verify_Form("frmTitle","PageText","Page Text","WYSIWYG",,,,"Verify",,"1"))
        objStringBlock.Send(component.Verify_Form("frmTitle","TitleName","Title Name","String","END",,,"Verify",,"1"))


        'Draw Form
        objStringBlock.Send(component.startFieldset("/cwadmin/admjobs.aspx?DoAction=SaveTitle&PortalID=" & component.intPortalID, strBuildHeading, "Title"))

        ' The hidden TitleID echoes the request value. An edit therefore posts back to the same
        ' row, and an add posts whatever TitleID was requested, which may be empty.
        objStringBlock.Send(component.insHidden("TitleID",component.Request("TitleID", True)))

        objStringBlock.Send(component.makeLabel("Title Name", True))
        objStringBlock.Send(component.insTextbox("TitleName","200","100",strBuildTitle,"Textbox") & "<br/>")

        objStringBlock.Send(component.LangText("Text to display on this page.", True) & "<br/>")
        objStringBlock.Send(component.insWYSIWYG("PageText","540","300","Title",strBuildPageText,,,"1") & "<br/>")

        ' Only callers whose keys pass CompareKeys against AdminSecurity see, and can change, the
        ' four key pickers and the three hide checkboxes.
        If component.CompareKeys(component.Security("AdminSecurity"), False, "") = True Then
            objStringBlock.Send(component.LangText("Keys to view the contents for this title", True) & "<br/>")
            ' The pickers are numbered 1 to 4 in the same order as Sel1 to Sel4, which
            ' ADM_Jobs_Title_Save stores as view, post, apply and manage keys.
            objStringBlock.Send(component.GetAccessKeyList("1", strViewGroups,"frmTitle"))
            objStringBlock.Send(component.LangText("Hide if the user does not have a valid key?", True) & " " & component.insCheckbox("ViewHide","1",strViewHide) & "<br/>")

            objStringBlock.Send(component.LangText("Keys to post a new job in this title", True) & "<br/>")
            objStringBlock.Send(component.GetAccessKeyList("2", strPostGroups,"frmTitle",True))
            objStringBlock.Send(component.LangText("Hide if the user does not have a valid key?", True) & "</b> " & component.insCheckbox("PostHide","1",strPostHide) & "<br/>")

            objStringBlock.Send(component.LangText("Keys to apply for a job in this title", True) & "<br/>")
            objStringBlock.Send(component.GetAccessKeyList("3", strApplyGroups,"frmTitle",True))
            objStringBlock.Send(component.LangText("Hide if the user does not have a valid key?", True) & "</b> " & component.insCheckbox("ApplyHide","1",strApplyHide) & "<br/>")

            objStringBlock.Send(component.LangText("Keys to manage this title", True) & "<br/>")
            objStringBlock.Send(component.GetAccessKeyList("4", strManageGroups,"frmTitle",True) & "<br/>")
        Else
            ' Without the pickers, the current lists are posted unchanged as hidden fields. Saving
            ' then keeps either the stored keys or the defaults built above. No hide checkboxes
            ' are drawn in this branch.
            objStringBlock.Send(component.insHidden("Sel1",strViewGroups))
            objStringBlock.Send(component.insHidden("Sel2",strPostGroups))
            objStringBlock.Send(component.insHidden("Sel3",strApplyGroups))
            objStringBlock.Send(component.insHidden("Sel4",strManageGroups))
        End If

        objStringBlock.Send(component.FieldsetButtons("javascript:Verify()",,"Save"))
        objStringBlock.Send(component.endFieldset)

        Return objStringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Saves the admin resume form. The eight listed fields include UserID, taken from the hidden
    ''' field that ADM_Jobs_Resume_Modify fills from the stored row. They are written to the row
    ''' keyed by the posted ResumeID, and the fifth argument is left out.
    ''' </summary>
    Public Sub ADM_Jobs_Resume_Save()
        Dim strFields As String = "UserID,JobTitle1,JobTitle2,JobTitle3,JobTitle4,JobTitle5,ResumeText,Viewable", strValues As String

        ' The last argument pairs a new GetIdentity value for ResumeID, the portal, and the
        ' current date from Format_Date with option 2. DatePosted is therefore not read from the
        ' form.
        strValues = "ResumeID|%|PortalID|%|DatePosted|$$|" & GetIdentity & "|%|" & component.intPortalID & "|%|" & component.Format_Date(Date.Now(),2)
        component.UpdateRecord(strFields, "JobListResumes", "ResumeID", component.Request("ResumeID",True), , strValues)
    End Sub

    ''' <summary>
    ''' Draws the admin edit form for one resume. If the ResumeID exists in the portal, its owner,
    ''' five title choices, viewable flag and text fill the form; otherwise every field starts
    ''' empty. Each of the five title dropdowns runs the same title query again and marks as
    ''' selected the option whose name equals the stored text.
    ''' </summary>
    Public Function ADM_Jobs_Resume_Modify() As String
        Dim objStringBlock As New StringBlock

        Dim strTitle1 As String = "", strTitle2 As String = "", strTitle3 As String = ""
        Dim strTitle4 As String = "", strTitle5 As String = ""

        Dim strID As String = "", strBuildText As String = ""
        Dim strChecked As String="", strSearch As String = ""
        Dim objDataSet As DataSet, objSubDataSet As DataSet

        objDataSet = New DataSet
        ' The resume is looked up only within the current portal. A missing row leaves strID
        ' empty, so the hidden UserID posts back empty.
        objDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListResumes WHERE ResumeID='" & component.FixWord(component.Request("ResumeID", True)) & "' AND PortalID='" & component.intPortalID & "'")
        If objDataSet.Tables(0).Rows.Count > 0 Then
            strID = component.openNull(objDataSet.Tables(0).Rows(0)("UserID"))
            strTitle1 = component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle1"))
            strTitle2 = component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle2"))
            strTitle3 = component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle3"))
            strTitle4 = component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle4"))
            strTitle5 = component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle5"))
            If component.openBoolean(objDataSet.Tables(0).Rows(0)("ViewAble")) = True Then strChecked = " checked=""checked"""
            strBuildText = component.openNull(objDataSet.Tables(0).Rows(0)("ResumeText"))
        End If
        objDataSet.Dispose()

        'Javascript verify form
        objStringBlock.Send(component.Verify_Form("frmResume","ResumeText","Resume Text","WYSIWYG","START","","","Verify"))
        ' Only the resume text is checked. The second call carries just the END marker with no
        ' field.
        objStringBlock.Send(component.Verify_Form("frmResume","","","","END","","","Verify"))

        'Draw Form
        objStringBlock.Send(component.startForm("/cwadmin/admjobs.aspx?DoAction=SaveResume&PortalID=" & component.intPortalID, "frmResume", "post"))
        ' ResumeID and UserID go back as hidden fields. ADM_Jobs_Resume_Save keys the record on
        ' the first and writes the second.
        objStringBlock.Send(component.insHidden("ResumeID",component.Request("ResumeID", True)))
        objStringBlock.Send(component.insHidden("UserID",strID))

        objStringBlock.Send("<table align=""center"" class=""Table"">")
            objStringBlock.Send("<tr class=""TableHeader"">")
                objStringBlock.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Edit Resume",True) & "</b></td>")
            objStringBlock.Send("</tr><tr class=""TableBody1"">")
                objStringBlock.Send("<td><b>" & component.LangText("Job Title ~~1~~",True) & "</b></td>")
                objStringBlock.Send("<td><select name=""JobTitle1"" class=""Dropdown"">")
                    ' The empty option lets a title slot be cleared. Slots store title names
                    ' rather than TitleIDs, so renaming a title leaves existing resumes holding
                    ' the old text.
                    objStringBlock.Send("<option value="""">" & component.LangText("None",True) & " ....</option>")
                        objSubDataSet = new DataSet
                        objSubDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
                        For Each objRow As DataRow In objSubDataSet.Tables(0).Rows
                            If strTitle1 = component.openNull(objRow("TitleName"),False) Then 
                                strSearch = " selected=""selected"""
                            Else 
                                strSearch = ""
                            End If
                            ' Double quotes are stripped from the option value so a name cannot
                            ' close the value attribute early. The visible label shows the name
                            ' without that stripping.
                            objStringBlock.Send("<option value=""" & Replace(component.openNull(objRow("TitleName"),False),"""","") & """" & strSearch & ">" & component.openNull(objRow("TitleName"),False) & "</option>")
                        Next
                        objSubDataSet.Dispose()
                objStringBlock.Send("</select></td>")
            objStringBlock.Send("</tr><tr class=""TableBody1"">")
                objStringBlock.Send("<td><b>" & component.LangText("Job Title ~~2~~",True) & "</b></td>")
                ' Slots 2 to 5 repeat slot 1's query, matching and option markup, each against its
                ' own stored text. A change to one slot must be made in all five.
                objStringBlock.Send("<td><select name=""JobTitle2"" class=""Dropdown"">")
                    objStringBlock.Send("<option value="""">" & component.LangText("None",True) & " ....</option>")
                        objSubDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
                        For Each objRow As DataRow In objSubDataSet.Tables(0).Rows
                            If strTitle2 = component.openNull(objRow("TitleName"),False) Then 
                                strSearch = " selected=""selected"""
                            Else 
                                strSearch = ""
                            End If
                            objStringBlock.Send("<option value=""" & Replace(component.openNull(objRow("TitleName"),False),"""","") & """" & strSearch & ">" & component.openNull(objRow("TitleName"),False) & "</option>")
                        Next
                        objSubDataSet.Dispose()
                objStringBlock.Send("</select></td>")
            objStringBlock.Send("</tr><tr class=""TableBody1"">")
                objStringBlock.Send("<td><b>" & component.LangText("Job Title ~~3~~",True) & "</b></td>")
                objStringBlock.Send("<td><select name=""JobTitle3"" class=""Dropdown"">")
                    objStringBlock.Send("<option value="""">" & component.LangText("None",True) & " ....</option>")
                        objSubDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
                        For Each objRow As DataRow In objSubDataSet.Tables(0).Rows
                            If strTitle3 = component.openNull(objRow("TitleName"),False) Then 
                                strSearch = " selected=""selected"""
                            Else 
                                strSearch = ""
                            End If
                            objStringBlock.Send("<option value=""" & Replace(component.openNull(objRow("TitleName"),False),"""","") & """" & strSearch & ">" & component.openNull(objRow("TitleName"),False) & "</option>")
                        Next
                        objSubDataSet.Dispose()
                objStringBlock.Send("</select></td>")
            objStringBlock.Send("</tr><tr class=""TableBody1"">")
                objStringBlock.Send("<td><b>" & component.LangText("Job Title ~~4~~",True) & "</b></td>")
                objStringBlock.Send("<td><select name=""JobTitle4"" class=""Dropdown"">")
                    objStringBlock.Send("<option value="""">" & component.LangText("None",True) & " ....</option>")
                        objSubDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
                        For Each objRow As DataRow In objSubDataSet.Tables(0).Rows
                            If strTitle4 = component.openNull(objRow("TitleName"),False) Then 
                                strSearch = " selected=""selected"""
                            Else 
                                strSearch = ""
                            End If
                            objStringBlock.Send("<option value=""" & Replace(component.openNull(objRow("TitleName"),False),"""","") & """" & strSearch & ">" & component.openNull(objRow("TitleName"),False) & "</option>")
                        Next
                        objSubDataSet.Dispose()
                objStringBlock.Send("</select></td>")
            objStringBlock.Send("</tr><tr class=""TableBody1"">")
                objStringBlock.Send("<td><b>" & component.LangText("Job Title ~~5~~",True) & "</b></td>")
                objStringBlock.Send("<td><select name=""JobTitle5"" class=""Dropdown"">")
                    objStringBlock.Send("<option value="""">" & component.LangText("None",True) & " ....</option>")
                        objSubDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
                        For Each objRow As DataRow In objSubDataSet.Tables(0).Rows
                            If strTitle5 = component.openNull(objRow("TitleName"),False) Then 
                                strSearch = " selected=""selected"""
                            Else 
                                strSearch = ""
                            End If
                            objStringBlock.Send("<option value=""" & Replace(component.openNull(objRow("TitleName"),False),"""","") & """" & strSearch & ">" & component.openNull(objRow("TitleName"),False) & "</option>")
                        Next
                        objSubDataSet.Dispose()
                objStringBlock.Send("</select></td>")
            objStringBlock.Send("</tr><tr class=""TableBody1"">")
                ' insCheckbox gives the Viewable box the value 1. USR_Jobs_Browse_Resumes lists
                ' only rows whose Viewable is '1'.
                objStringBlock.Send("<td colspan=""2"">" & component.insCheckbox("Viewable","1",strChecked) & " <b>" & component.LangText("Check to make your resume viewable to employers",True) & "</b></td>")
            objStringBlock.Send("</tr><tr class=""TableHeader"">")
                objStringBlock.Send("<td colspan=""2""><b>" & component.LangText("Resume Text",True) & "</b> (" & component.LangText("You can copy and paste your current resume below",True) & ")</td>")
            objStringBlock.Send("</tr><tr class=""TableBody1"">")
                objStringBlock.Send("<td colspan=""2"">" & component.insWYSIWYG("ResumeText","540","300",,strBuildText,,,"1") & "</td>")
            objStringBlock.Send("</tr><tr class=""TableBody1"">")
                objStringBlock.Send("<td align=""center"" colspan=""2"">")
                    ' Cancel steps back one entry in browser history without posting. Save runs
                    ' the Verify script built above.
                    objStringBlock.Send(component.InsButton("Cancel","javascript:history.back(1)") & " ")
                    objStringBlock.Send(component.InsButton("Save","javascript:Verify()") & "</td>")
            objStringBlock.Send("</tr></table>")

        objStringBlock.Send(component.endForm)

        Return objStringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Writes the listing form posted by PUB_Jobs_Listings_Modify. An edit keeps the posted JobID.
    ''' A new record reuses a posted JobID when one is present and otherwise takes GetIdentity. The
    ''' activity entry is written first, under EDITPOSITION or ADDPOSITION.
    ''' </summary>
    Public Sub PUB_Jobs_Listings_Save(ByVal fromAdmin As Boolean)
        Dim strID As String = "", strSql As String = ""
        Dim strFields As String

        If component.Request("NewRec", True) <> "Y" Then
            strID = component.Request("JobID", True)
            strSql = component.LangText("Position successfully edited in the job listings",True) & vbCrLf
            component.Activity_Write("EDITPOSITION", strSql, GetModuleID, strID)
        Else
            ' A new record can still carry a JobID. This happens when the form was opened with a
            ' JobID that matched no visible row, because that form's hidden JobID echoes the
            ' requested value.
            If component.Request("JobID",True) <> "" Then
                strID = component.Request("JobID", True)
            Else
                strID = GetIdentity()
            End If
            strSql = component.LangText("Position successfully added in the job listings",True) & vbCrLf
            component.Activity_Write("ADDPOSITION", strSql, GetModuleID, strID)
        End If

        ' These names match the form's TitleID, JobTitle, Salary, EmailAddress, CompanyID and
        ' JobType fields. Description is added separately because the form's editor is named
        ' JobDescription.
        strFields = "TitleID,JobTitle,Salary,EmailAddress,CompanyID,JobType"

        ' Admin saves key on JobID alone and leave UserID out of the field list. Public saves add
        ' UserID to the fields, key on JobID plus the session user, and also pair Visits with 0.
        If fromAdmin = True Then
            component.UpdateRecord(strFields, "JobListings", "JobID", strID, "Description|$$|" & component.Request("JobDescription", True), "JobID|%|PortalID|%|DatePosted|$$|" & strID & "|%|" & component.intPortalID & "|%|" & component.Format_Date(Date.Now(),2))
        Else
            ' The key columns and their values are both comma lists in the same order. For
            ' example, JobID 40 and user 12 give "JobID,UserID" with "40,12".
            component.UpdateRecord(strFields & ",UserID", "JobListings", "JobID,UserID", strID & "," & component.Session_User_ID, "Description|$$|" & component.Request("JobDescription", True), "JobID|%|PortalID|%|Visits|%|DatePosted|$$|" & strID & "|%|" & component.intPortalID & "|%|0|%|" & component.Format_Date(Date.Now(),2))
        End If
    End Sub

    ''' <summary>
    ''' Draws the add or edit form for a job listing. A row is found by JobID within the portal, and
    ''' for public callers also by owner. No row means an add: the hidden NewRec is set to Y and the
    ''' email is prefilled through GetUserInformation. The company dropdown needs at least one
    ''' company; without one the caller is redirected to the company form with NoCompany=Yes, which
    ''' PUB_Jobs_Company_Modify turns into a notice.
    ''' </summary>
    Public Function PUB_Jobs_Listings_Modify(ByVal fromAdmin As Boolean) As String
        Dim objStringBlock As New StringBlock

        Dim strCompany As String = "", strBuildSelect As String = ""
        Dim strID As String = "", strBuildText As String="", strNewRecord As String = ""
        Dim strBuildEmail As String = "", strBuildJobTitle As String = ""
        Dim strSalary As String = "", strSQL As String = "", strSearch As String = ""
        Dim strJobType As String = ""
        Dim objDataSet As DataSet

        component.RequireLogin("2",,,False)


        'Javascript verify form
        objStringBlock.Send(component.Verify_Form("frmJobs","JobTitle","Job Title","String","START"))
        ' Job title, email address and description are checked before submit. The JobTitle call
        ' carries START and the description call carries END.
        objStringBlock.Send(component.Verify_Form("frmJobs","EmailAddress","Email Address","Email",,,,"Verify"))
        objStringBlock.Send(component.Verify_Form("frmJobs","JobDescription","Description","WYSIWYG","END"))

        ' Public callers only load listings they own. Someone else's JobID therefore opens an
        ' empty add form.
        If fromAdmin = False Then strSearch = " AND UserID='" & component.Session_User_ID & "'"

        objDataSet = New DataSet
        strSQL = "SELECT * FROM JobListings WHERE JobID='" & component.FixWord(component.Request("JobID", True)) & "' AND PortalID='" & component.intPortalID & "'" & strSearch
        objDataSet = control.ExecuteSQL(1, strSQL)
        If objDataSet.Tables(0).Rows.Count = 0 Then
            ' Points_Check_Redirect runs only on the add path for public callers. Editing an
            ' existing listing, and admin adds, skip it.
            If fromAdmin = False Then component.Points_Check_Redirect(GetModuleID,"PostPostJob")
            strID = "Add Position"
            strNewRecord = "Y"
            strBuildEmail = component.GetUserInformation("EmailAddress")
        Else
            strID = "Edit Position"
            strCompany = component.openNull(objDataSet.Tables(0).Rows(0)("CompanyID"))
            strBuildSelect = component.openNull(objDataSet.Tables(0).Rows(0)("TitleID"))
            strSalary = component.openNull(objDataSet.Tables(0).Rows(0)("Salary"))
            strBuildJobTitle = component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle"))
            strBuildText = component.openNull(objDataSet.Tables(0).Rows(0)("Description"))
            strJobType = component.openNull(objDataSet.Tables(0).Rows(0)("JobType"))
            strBuildEmail = component.openNull(objDataSet.Tables(0).Rows(0)("EmailAddress"))
        End If
        objDataSet.Dispose()

        'Draw Form
        If fromAdmin = True Then
            objStringBlock.Send(component.startFieldset("/cwadmin/admjobs.aspx?DoAction=SaveJob&PortalID=" & component.intPortalID, strID, "Jobs"))
        Else
            objStringBlock.Send(component.startFieldset("jobs.aspx?DoAction=SaveJob", strID, "Jobs"))
        End If
        objStringBlock.Send(component.insHidden("JobID",component.Request("JobID", True)))
        objStringBlock.Send(component.insHidden("NewRec",strNewRecord))

        ' The classification dropdown is drawn only when the portal has titles. With none, no
        ' TitleID field is posted at all.
        objDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
        If objDataSet.Tables(0).Rows.Count > 0 Then
            objStringBlock.Send(component.makeLabel("Classification"))
            objStringBlock.Send("<select name=""TitleID"" class=""Dropdown"">")

                For Each objRow As DataRow In objDataSet.Tables(0).Rows
                    ' The stored TitleID chooses the selected option. For a new listing
                    ' strBuildSelect is empty, so no option is marked and the first title shows.
                    If strBuildSelect = component.openNull(objRow("TitleID")) Then 
                        objStringBlock.Send("<option value=""" & component.openNull(objRow("TitleID")) & """ selected>" & component.openNull(objRow("TitleName")) & "</option>")
                    Else
                        objStringBlock.Send("<option value=""" & component.openNull(objRow("TitleID")) & """>" & component.openNull(objRow("TitleName")) & "</option>")
                    End If
                Next

            objStringBlock.Send("</select><br/>")
        End If
        objDataSet.Dispose()

        objStringBlock.Send(component.makeLabel("Company", True))
        objStringBlock.Send("<select name=""CompanyID"">")

            If fromAdmin = False Then strSearch = " AND UserID='" & component.Session_User_ID & "'"

            ' Companies use the same owner filter as the listing lookup, so a public user can only
            ' attach a listing to one of their own companies.
            objDataSet = control.ExecuteSQL(1,"SELECT CompanyID,CompanyName FROM JobListCompanies WHERE PortalID='" & component.intPortalID & "'" & strSearch & " ORDER BY CompanyName")
            If objDataSet.Tables(0).Rows.Count = 0 Then
                ' When no company exists, Redirect leads to the company editor, and NoCompany=Yes
                ' makes that page explain why.
                If fromAdmin = True Then 
                    component.Redirect("/cwadmin/admjobs.aspx?DoAction=ModifyCompany&NoCompany=Yes")
                Else 
                    component.Redirect("jobs.aspx?DoAction=ModifyCompany&NoCompany=Yes")
                End If
            Else
                For Each objRow As DataRow In objDataSet.Tables(0).Rows
                    objStringBlock.Send("<option value=""" & component.openNull(objRow("CompanyID")) & """" & IIf(strCompany = component.openNull(objRow("CompanyID"),False)," selected=""selected""","") & ">" & component.openNull(objRow("CompanyName")) & "</option>")
                Next
            End If
            objDataSet.Dispose()

        objStringBlock.Send("</select><br/>")

        objStringBlock.Send(component.makeLabel("Job Type"))
        objStringBlock.Send("<select name=""JobType"" class=""Dropdown"">")
            ' Job types are stored as the single letters F, P and C. A new listing has an empty
            ' type, so none is marked and Full Time shows first. The search form in USR_Jobs_Main
            ' offers the same letters plus All.
            objStringBlock.Send("<option value=""F""" & IIf(strJobType = "F"," selected=""selected""","") & ">" & component.LangText("Full Time",True) & "</option>")
            objStringBlock.Send("<option value=""P""" & IIf(strJobType = "P"," selected=""selected""","") & ">" & component.LangText("Part Time",True) & "</option>")
            objStringBlock.Send("<option value=""C""" & IIf(strJobType = "C"," selected=""selected""","") & ">" & component.LangText("Contract/Temp",True) & "</option>")
        objStringBlock.Send("</select><br/>")

        objStringBlock.Send(component.makeLabel("Job Title",True))
        objStringBlock.Send(component.insTextbox("JobTitle","250","100",strBuildJobTitle,"Textbox") & "<br/>")

        objStringBlock.Send(component.makeLabel("Email Address",True))
        objStringBlock.Send(component.insTextbox("EmailAddress","250","100",strBuildEmail,"Textbox") & "<br/>")

        objStringBlock.Send(component.makeLabel("Salary",True))
        objStringBlock.Send(component.insTextbox("Salary","60","30",strSalary,"Textbox") & "<br/>")

        ' The editor is named JobDescription, which PUB_Jobs_Listings_Save reads explicitly into
        ' the Description column.
        objStringBlock.Send(component.insWYSIWYG("JobDescription","540","300","Jobs",strBuildText,,,"1") & "<br/>")

        objStringBlock.Send(component.FieldsetButtons("javascript:Verify()",,"Save"))
        objStringBlock.Send(component.endFieldset)

        Return objStringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Deletes each listing in the comma-separated JobID value within the portal. For public
    ''' callers it skips any ID for which Record_Owned_By_Other reports True; admin callers delete
    ''' every given ID.
    ''' </summary>
    Public Sub PUB_Jobs_Listings_Delete(ByVal fromAdmin As Boolean)
        Dim arryItems() As String = Nothing, i As Integer

        arryItems = Split(component.Request("JobID", True), ",")
        For i = 0 To UBound(arryItems)
            ' AndAlso keeps the ownership lookup out of admin deletes, and Continue For skips only
            ' the rejected ID.
            If fromAdmin = False AndAlso component.Record_Owned_By_Other("JobListings", "JobID", arryItems(i)) Then Continue For
            control.ExecuteSQL(0,"DELETE FROM JobListings WHERE JobID='" & component.FixWord(arryItems(i)) & "' AND PortalID='" & component.intPortalID & "'")
        Next i
    End Sub

    ''' <summary>
    ''' Lists job listings ordered by job title: all of them in the portal for admins, only the
    ''' user's own for public callers. Checkboxes named JobID feed PUB_Jobs_Listings_Delete through
    ''' the DeleteJobs action.
    ''' </summary>
    Public Function PUB_Jobs_Listings_Manage(ByVal fromAdmin As Boolean) As String
        Dim objStringBlock As New StringBlock
        Dim intCounter As Integer = 0
        Dim strLink As String = ""
        Dim arrList As New ArrayList
        Dim arrVals As New ArrayList, objRow As DataRow
        Dim objDataSet As New DataSet, StrSearch As String = ""

        component.RequireLogin("2",,,False)

        If component.Request("Posted", True) = "Y" Then
            objStringBlock.Send("<p class=""successMsg"">" & component.LangText("You have successfully posted a new job.",True) & "</p>")
        End If

        If fromAdmin = False Then StrSearch = " AND UserID='" & component.Session_User_ID & "'"

        objDataSet = control.ExecuteSQL(1, "SELECT * FROM JobListings WHERE PortalID='" & component.intPortalID & "'" & StrSearch & " ORDER BY JobTitle")
        If objDataSet.Tables(0).Rows.Count = 0 Then
            objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("No job listings have been added.",True) & "</p>")

        Else
            If fromAdmin = True Then
                objStringBlock.Send(component.startForm("/cwadmin/admjobs.aspx?PortalID=" & component.intPortalID, "frmListings", "post"))
            Else
                objStringBlock.Send(component.startForm("jobs.aspx", "frmListings", "post"))
            End If
            ' The request's TitleID is kept as a hidden field and is also carried in every edit
            ' link, so it survives both the delete post and the move to the edit form.
            objStringBlock.Send( component.insHidden("TitleID", component.Request("TitleID", True)))

            arrList.Add("Delete job listings")
            arrVals.Add("DeleteJobs")

            objStringBlock.Send(component.drawFilterTable(arrList, arrVals, "frmListings", False, "DoAction"))

            objStringBlock.Send(component.startTable(GetModuleID))
            objStringBlock.Send(component.drawTitleBar("Manage Positions","2","",True,"",True))

            objStringBlock.Send(component.startRow(0))
            objStringBlock.Send(component.drawColumn(1,0, component.insCheckbox("checkall","1",,," onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""),True))
            objStringBlock.Send(component.drawColumn(2,0, "Job Title",True))
            objStringBlock.Send(component.endRow)

            For Each objRow In objDataSet.Tables(0).Rows
                intCounter+=1

                If fromAdmin = True Then
                    ' UrlEncode keeps a TitleID containing reserved characters from breaking the
                    ' query string. JobID from the row is appended without encoding.
                    strLink = "/cwadmin/admjobs.aspx?DoAction=ModifyJobs&TitleID=" & clsEncoding.UrlEncode(component.Request("TitleID", True)) & "&JobID=" & component.openNull(objRow("JobID")) & "&PortalID=" & component.intPortalID
                Else
                    strLink = "jobs.aspx?DoAction=ModifyJobs&TitleID=" & clsEncoding.UrlEncode(component.Request("TitleID", True)) & "&JobID=" & component.openNull(objRow("JobID"))
                End If

                objStringBlock.Send(component.startRow(intCounter))
                objStringBlock.Send(component.drawColumn(1,intCounter, component.insCheckbox("JobID",component.openNull(objRow("JobID")))))
                objStringBlock.Send(component.drawColumn(2,intCounter, component.openNull(objRow("JobTitle")),,,,strLink))
                objStringBlock.Send(component.endRow)
            Next

            objStringBlock.Send(component.endTable)
            objStringBlock.Send(component.endForm)
        End If
        objDataSet.Dispose()

        Return objStringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Draws the job search form and then appends the output of PUB_Jobs_Search for the current
    ''' request. On a request with no DoAction it also shows the ten newest listings. The form
    ''' submits by GET to Jobs.aspx with DoAction=Search, so the criteria land in the query string
    ''' that PUB_Jobs_Search reads and that its page links rebuild.
    ''' </summary>
    Public Function USR_Jobs_Main() As String
        Dim objStringBlock As New StringBlock, objDataSet As DataSet = Nothing
        Dim strSelectMileS As String = "", strSelectMile0 As String = ""
        Dim strSelectMile1 As String = "", strSelectMile2 As String = "", strSelectMile3 As String = "", strSelectMile4 As String = ""
        Dim strKeywords As String = "", objRow As DataRow
        ' The previous radius is read so the dropdown can redraw it as selected. Exactly one of
        ' the six selected strings gets set. Any value other than 5, 10, 25, 50 or 100, including
        ' the empty value on a first visit or something like 30, falls through to Any Miles.
        Dim strMiles As String = component.Request("Miles", True)

        'Determine miles
        If strMiles = "5" Then 
            strSelectMileS = " selected=""selected"""
        ElseIf strMiles = "10" Then 
            strSelectMile0 = " selected=""selected"""
        ElseIf strMiles = "25" Then 
            strSelectMile1 = " selected=""selected"""
        ElseIf strMiles = "50" Then 
            strSelectMile2 = " selected=""selected"""
        ElseIf strMiles = "100" Then 
            strSelectMile3 = " selected=""selected"""
        Else
            strSelectMile4 = " selected=""selected"""
        End If


        ' Without a submitted keyword, the box shows the translated placeholder. PUB_Jobs_Search
        ' treats that same text as no keyword, and changeKeywords clears it.
        If component.Request("Keywords", True) <> "" Then
            strKeywords = component.Request("Keywords", True)
        Else
            strKeywords = component.LangText("Enter Keyword(s)",True)
        End If

        ' changeKeywords empties the box only while it still holds the placeholder, so a typed
        ' keyword is never wiped. The placeholder is embedded as translated text, so it matches
        ' what the box shows in the current language.
        objStringBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
        objStringBlock.Send("function changeKeywords()")
        objStringBlock.Send("{")
            objStringBlock.Send("if(document.getElementById('Keywords').value=='" & component.LangText("Enter Keyword(s)",True) & "')")
            objStringBlock.Send("{")
            objStringBlock.Send("document.getElementById('Keywords').value='';")
            objStringBlock.Send("}")
        objStringBlock.Send("}")
        objStringBlock.Send("</script>")

        ' GET keeps every criterion in the URL, where PUB_Jobs_Search reads them through
        ' component.Request.
        objStringBlock.Send(component.startForm("Jobs.aspx", "frmJobSearch", "get"))
        objStringBlock.Send(component.insHidden("DoAction","Search"))
        objStringBlock.Send("<table align=""center"" class=""TableBody1"">")
            objStringBlock.Send("<tr>")
                objStringBlock.Send("<td class=""TableTitle"" colspan=""2"">" & component.LangText("Job Search",True) & "</td>")
            objStringBlock.Send("</tr><tr>")
                objStringBlock.Send("<td>" & component.insTextbox("Keywords","200","200",strKeywords,"Textbox",,,"changeKeywords()") & "</td>")

                objDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
                ' With no titles, the classification dropdown is left out. Its empty option stands
                ' for any classification, and PUB_Jobs_Search treats an empty TitleID as no
                ' filter.
                If objDataSet.Tables(0).Rows.Count > 0 Then
                    objStringBlock.Send("<td><select name=""TitleID"" class=""Dropdown"" style=""width:200px;"">")
                    objStringBlock.Send("<option value="""">" & component.LangText("Any Classifications",True) & "</option>")
                        For Each objRow In objDataSet.Tables(0).Rows
                            If component.openNull(objRow("TitleID"), False) = component.Request("TitleID", True) Then 
                                objStringBlock.Send("<option value=""" & component.openNull(objRow("TitleID"), False) & """ selected>" & component.openNull(objRow("TitleName"), False) & "</option>")
                            Else
                                objStringBlock.Send("<option value=""" & component.openNull(objRow("TitleID"), False) & """>" & component.openNull(objRow("TitleName"), False) & "</option>")
                            End If
                        Next
                    objStringBlock.Send("</select></td>")
                End If
                objDataSet.Dispose()

            objStringBlock.Send("</tr><tr>")
                objStringBlock.Send("<td><select name=""JobType"" class=""Dropdown"" style=""width:200px;"">")
                    ' The JobType dropdown always submits a value, All by default.
                    ' PUB_Jobs_Search's entry condition is therefore met on every submission of
                    ' this form, even with no other criteria.
                    objStringBlock.Send("<option value=""All"">" & component.LangText("Full, part-time, contract/temp",True) & "</option>")
                    objStringBlock.Send("<option value=""F"">" & component.LangText("Full Time",True) & "</option>")
                    objStringBlock.Send("<option value=""P"">" & component.LangText("Part Time",True) & "</option>")
                    objStringBlock.Send("<option value=""C"">" & component.LangText("Contract/Temp",True) & "</option>")
                objStringBlock.Send("</select></td>")
                ' Each option's value is the same number that is passed to Format_Currency for its
                ' label. The second list starts on its top option, whose label gets a plus sign.
                objStringBlock.Send("<td><select name=""StartSallary"" class=""Dropdown"" style=""width:85px;"">")
                    objStringBlock.Send("<option value=""0"">" & component.Format_Currency("0") & "</option>")
                    objStringBlock.Send("<option value=""30"">" & component.Format_Currency("30") & "</option>")
                    objStringBlock.Send("<option value=""40"">" & component.Format_Currency("40") & "</option>")
                    objStringBlock.Send("<option value=""50"">" & component.Format_Currency("50") & "</option>")
                    objStringBlock.Send("<option value=""70"">" & component.Format_Currency("70") & "</option>")
                    objStringBlock.Send("<option value=""90"">" & component.Format_Currency("90") & "</option>")
                    objStringBlock.Send("<option value=""110"">" & component.Format_Currency("110") & "</option>")
                    objStringBlock.Send("<option value=""130"">" & component.Format_Currency("130") & "</option>")
                    objStringBlock.Send("<option value=""150"">" & component.Format_Currency("150") & "</option>")
                    objStringBlock.Send("<option value=""200"">" & component.Format_Currency("200") & "</option>")
                objStringBlock.Send("</select> " & component.LangText("to",True) & " <select name=""EndSallary"" class=""Dropdown"" style=""width:85px;"">")
                    objStringBlock.Send("<option value=""0"">" & component.Format_Currency("0") & "</option>")
                    objStringBlock.Send("<option value=""30"">" & component.Format_Currency("30") & "</option>")
                    objStringBlock.Send("<option value=""40"">" & component.Format_Currency("40") & "</option>")
                    objStringBlock.Send("<option value=""50"">" & component.Format_Currency("50") & "</option>")
                    objStringBlock.Send("<option value=""70"">" & component.Format_Currency("70") & "</option>")
                    objStringBlock.Send("<option value=""90"">" & component.Format_Currency("90") & "</option>")
                    objStringBlock.Send("<option value=""110"">" & component.Format_Currency("110") & "</option>")
                    objStringBlock.Send("<option value=""130"">" & component.Format_Currency("130") & "</option>")
                    objStringBlock.Send("<option value=""150"">" & component.Format_Currency("150") & "</option>")
                    objStringBlock.Send("<option value=""200"" selected=""selected"">" & component.Format_Currency("200") & " +</option>")
                objStringBlock.Send("</select></td>")
            objStringBlock.Send("</tr>")

            ' The SearchRadius setting chooses between a radius search from a postal code and a
            ' plain state list. Any value other than No shows the radius controls.
            If component.Setup(3,"SearchRadius") <> "No" Then
                objStringBlock.Send("<tr><td colspan=""2"">" & component.LangText("Within",True) & " <select name=""Miles"" class=""Dropdown"">")
                objStringBlock.Send("<option value=""5""" & strSelectMileS & ">" & component.LangText("5 Miles",True) & "</option>")
                objStringBlock.Send("<option value=""10""" & strSelectMile0 & ">" & component.LangText("10 Miles",True) & "</option>")
                objStringBlock.Send("<option value=""25""" & strSelectMile1 & ">" & component.LangText("25 Miles",True) & "</option>")
                objStringBlock.Send("<option value=""50""" & strSelectMile2 & ">" & component.LangText("50 Miles",True) & "</option>")
                objStringBlock.Send("<option value=""100""" & strSelectMile3 & ">" & component.LangText("100 Miles",True) & "</option>")
                objStringBlock.Send("<option value=""ANY""" & strSelectMile4 & ">" & component.LangText("Any Miles",True) & "</option>")
                objStringBlock.Send("</select> " & component.LangText("From postal code",True))
                ' The postal code is shown again from the request so a search can be refined
                ' without retyping it.
                objStringBlock.Send(component.insTextbox("PostalCode","110","12",component.Request("PostalCode", True),"Textbox") & " ")
                objStringBlock.Send("</td></tr>")
            Else
                objStringBlock.Send("<tr><td colspan=""2"">")
                ' In state mode the chosen State is shown again. PUB_Jobs_Search turns it into an
                ' M.State filter.
                objStringBlock.Send(component.LangText("State/Province",True) & " " & component.insStateList(component.Request("State", True),"","170") & "</td></tr>")
            End If

            objStringBlock.Send("<td align=""right"" colspan=""3"">" & component.InsButton("Search","javascript:document.frmJobSearch.submit()") & "</td>")

            objStringBlock.Send("</tr></table>")
        objStringBlock.Send(component.endForm)

        objStringBlock.Send("<br/>")
        ' The prefix ends with & so PUB_Jobs_Search can append its criteria directly when building
        ' page links.
        objStringBlock.Send(PUB_Jobs_Search("jobs.aspx?DoAction=Search&"))

        ' The newest-listings table follows only when JobListDisplayNewest is Yes and the request
        ' has no DoAction. It appears on a plain visit but not below search results. Both
        ' conditions are evaluated because And does not short-circuit.
        objStringBlock.Send("<br/>")
        'Display newest job listings
        If component.Setup(GetModuleID,"JobListDisplayNewest") = "Yes" And component.Request("DoAction", True) = "" Then objStringBlock.Send(PUB_Jobs_Newest(10, False))

        Return objStringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Draws the add or edit company form. The row is looked up by CompanyID within the portal, and
    ''' for public callers also by owner. With no row the form is an add: NewRec is Y and the email
    ''' defaults through GetUserInformation. The form posts to the SaveCompany action, which
    ''' PUB_Jobs_Company_Save handles.
    ''' </summary>
    Public Function PUB_Jobs_Company_Modify(ByVal fromAdmin As Boolean) As String
        Dim objStringBlock As New StringBlock

        Dim strCompanyName As String = "", strEmployees As String = "", strDescription As String = ""
        Dim strAddress1 As String = "", strAddress2 As String = "", strCity As String = "", strState As String=""
        Dim strPostalCode As String = "", strCountry As String = "", strID As String = ""
        Dim strSearch As String = "", strNewRecord As String = ""
        Dim strBuildEmail As String = ""
        Dim objDataSet As DataSet

        component.RequireLogin("2",,,False)

        If fromAdmin = False Then strSearch = " AND UserID='" & component.Session_User_ID & "'"

        objDataSet = New DataSet
        objDataSet = control.ExecuteSQL(1, "SELECT * FROM JobListCompanies WHERE PortalID='" & component.intPortalID & "' AND CompanyID='" & component.FixWord(component.Request("CompanyID", True)) & "'" & strSearch)
        If objDataSet.Tables(0).Rows.Count = 0 Then
            ' Points_Check_Redirect applies only to public adds. Editing, and admin adds, skip it.
            If fromAdmin = False Then component.Points_Check_Redirect(GetModuleID,"PostAddCompany")
            strID = "Add Company"
            strNewRecord = "Y"
            strBuildEmail = component.GetUserInformation("EmailAddress")
        Else
            strID = "Edit Company"
            strCompanyName = component.openNull(objDataSet.Tables(0).Rows(0)("CompanyName"))
            strEmployees = component.openNull(objDataSet.Tables(0).Rows(0)("Employees"))
            strDescription = component.openNull(objDataSet.Tables(0).Rows(0)("Description"))
            strAddress1 = component.openNull(objDataSet.Tables(0).Rows(0)("Address1"))
            strAddress2 = component.openNull(objDataSet.Tables(0).Rows(0)("Address2"))
            strCity = component.openNull(objDataSet.Tables(0).Rows(0)("City"))
            strState = component.openNull(objDataSet.Tables(0).Rows(0)("State"))
            strPostalCode = component.openNull(objDataSet.Tables(0).Rows(0)("PostalCode"))
            strCountry = component.openNull(objDataSet.Tables(0).Rows(0)("Country"))
            strBuildEmail = component.openNull(objDataSet.Tables(0).Rows(0)("EmailAddress"))
        End if
        objDataSet.Dispose()

        ' CountryJavaScript is sent once, ahead of the state and country lists drawn further down
        ' on the same frmCompany form.
        objStringBlock.Send(component.CountryJavaScript())

        'Javascript verify form
        objStringBlock.Send(component.Verify_Form("frmCompany","CompanyName","Company Name","String","START"))
        ' Company name, employees, email and description are checked, with the CompanyName call
        ' carrying START and the Description call carrying END. The address fields are not
        ' checked.
        objStringBlock.Send(component.Verify_Form("frmCompany","Employees","Employees","String"))
        objStringBlock.Send(component.Verify_Form("frmCompany","EmailAddress","Email Address","Email"))
        objStringBlock.Send(component.Verify_Form("frmCompany","Description","Description","String","END"))

        ' NoCompany=Yes is added by PUB_Jobs_Listings_Modify when a user tries to post a job
        ' without any company. The notice explains why this form appeared.
        If component.Request("NoCompany", True) = "Yes" Then
            objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("You must add a company before adding a job listing.",True) & "</p>")
        End If

        'Draw Form
        If fromAdmin = True Then
            objStringBlock.Send(component.startFieldset("/cwadmin/admjobs.aspx?DoAction=SaveCompany&PortalID=" & component.intPortalID, strID, "Company"))
        Else
            objStringBlock.Send(component.startFieldset("jobs.aspx?DoAction=SaveCompany", strID, "Company"))
        End If
        ' The hidden CompanyID echoes the request value. On an add it may be empty, and
        ' PUB_Jobs_Company_Save takes GetIdentity instead whenever NewRec is Y.
        objStringBlock.Send(component.insHidden("CompanyID",component.Request("CompanyID", True)))
        objStringBlock.Send(component.insHidden("NewRec",strNewRecord))

        objStringBlock.Send(component.makeLabel("Company Name",True))
        objStringBlock.Send(component.insTextbox("CompanyName","250","100",strCompanyName,"Textbox") & "<br/>")

        objStringBlock.Send(component.makeLabel("Employees",True))
        objStringBlock.Send(component.insTextbox("Employees","250","100",strEmployees,"Textbox") & "<br/>")

        objStringBlock.Send(component.makeLabel("Email Address",True))
        objStringBlock.Send(component.insTextbox("EmailAddress","250","100",strBuildEmail,"Textbox") & "<br/>")

        objStringBlock.Send(component.makeLabel("Description",True))
        objStringBlock.Send(component.insTextarea("Description","250","70",strDescription) & "<br/>")

        objStringBlock.Send(component.makeLabel("Street Address 1"))
        objStringBlock.Send(component.insTextbox("Address1","250","100",strAddress1,"Textbox") & "<br/>")

        objStringBlock.Send(component.makeLabel("Street Address 2"))
        objStringBlock.Send(component.insTextbox("Address2","250","100",strAddress2,"Textbox") & "<br/>")

        objStringBlock.Send(component.makeLabel("City"))
        objStringBlock.Send(component.insTextbox("City","250","100",strCity,"Textbox") & "<br/>")

        objStringBlock.Send(component.makeLabel("State/Province"))
        objStringBlock.Send(component.insStateList(strState,strCountry,"250") & "<br/>")

        objStringBlock.Send(component.makeLabel("Postal Code"))
        objStringBlock.Send(component.insTextbox("PostalCode","250","100",strPostalCode,"Textbox") & "<br/>")

        objStringBlock.Send(component.makeLabel("Country"))
        objStringBlock.Send(component.insCountryList(strCountry,"frmCompany","250") & "<br/>")

        objStringBlock.Send(component.FieldsetButtons("javascript:Verify()",,"Save"))
        objStringBlock.Send(component.endFieldset)

        Return objStringBlock.HTMLSource
    End Function

    ''' <summary>
    ''' Lets the signed-in user create or edit their single resume for this portal, and also
    ''' performs the save when DoAction is SaveResume. After saving it redirects either back to the
    ''' Apply action, when the form carried a JobID, or to the resume page with Posted=Y. Otherwise
    ''' it loads the user's row, calls Points_Check_Redirect when none exists, and draws five title
    ''' dropdowns, the viewable checkbox and the text editor.
    ''' </summary>
    Public Function USR_Jobs_Resume_Modify() As String
        'Declare variables
        Dim objStringBlock As New StringBlock, objListSql As String
        Dim objRow As DataRow
        Dim strTitle1 As String = "", strTitle2 As String = "", strTitle3 As String = ""
        Dim strTitle4 As String = "", strTitle5 As String = "", strSearch As String = ""
        Dim objSubDataSet As DataSet, strChecked As String = ""
        Dim strBuildText As String = "", strID As String = ""
        Dim blnNewResume As Boolean = False

        'Determine access
        component.RequireLogin(component.Security("JobListAResume"),,,False)
        ' The key check follows the login requirement. If it fails, the Error_Show output is
        ' returned instead of the form.
        If component.CompareKeys(component.Security("JobListAResume"), True) = False Then Return component.Error_Show(300)

        objSubDataSet = new DataSet
        ' The save runs inside the same method that draws the form. The form posts to jobs.aspx
        ' with DoAction=SaveResume and arrives back here.
        If component.Request("DoAction", True) = "SaveResume" Then
            'If user does not have a resume in the database
            objSubDataSet = control.ExecuteSQL(1,"SELECT UserID FROM JobListResumes WHERE UserID='" & component.Session_User_ID & "' AND PortalID=@p0", component.intPortalID)
            ' Existence is checked before the write, so the ADDRESUME activity entry is recorded
            ' only for a first resume and not for later edits.
            blnNewResume = (objSubDataSet.Tables(0).Rows.Count = 0)
            objSubDataSet.Dispose()

            objListSql = "DatePosted,UserID,JobTitle1,JobTitle2,JobTitle3,JobTitle4,JobTitle5,ResumeText,[[INT]]Viewable"
            ' The record is keyed on the session user and the portal, which holds each user to one
            ' resume per portal. The last argument supplies a new ResumeID and the portal.
            component.UpdateRecord(objListSql, "JobListResumes", "UserID,PortalID", component.Session_User_ID & "," & component.intPortalID,,"ResumeID|%|PortalID|$$|" & GetIdentity & "|%|" & component.intPortalID)

            If blnNewResume = True Then
                component.Activity_Write("ADDRESUME", component.LangText("Resume successfully saved in the job listings",True) & vbCrLf, GetModuleID)
            End If

            ' A JobID means the user arrived from USR_Jobs_Listings_Apply. The CompanyID, JobID
            ' and TitleID kept in hidden fields are URL-encoded back into the Apply link so the
            ' application can finish.
            If component.Request("JobID",True) <> "" Then
                component.Redirect("jobs.aspx?DoAction=Apply&CompanyID=" & clsEncoding.UrlEncode(component.Request("CompanyID", True)) & "&JobID=" & clsEncoding.UrlEncode(component.Request("JobID", True)) & "&TitleID=" & clsEncoding.UrlEncode(component.Request("TitleID", True)))
            Else
                component.Redirect("jobs.aspx?DoAction=Resume&Posted=Y")
            End If
        End If

        ' Posted=Y comes from the redirect above, after a save that had no JobID.
        If component.Request("Posted", True) = "Y" Then
            objStringBlock.Send("<p class=""successMsg"">" & component.LangText("Your resume has been successfully saved.",True) & "</p>")
        End If

        objSubDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListResumes WHERE UserID='" & component.Session_User_ID & "' AND PortalID='" & component.intPortalID & "'")
        If objSubDataSet.Tables(0).Rows.Count = 0 Then
            ' Points_Check_Redirect runs only when the user has no resume yet. An existing resume
            ' goes straight to the edit form.
            component.Points_Check_Redirect(GetModuleID,"PostAddResume")
            strID = "Add Resume"
        Else
            strID = "Edit Resume"
            strTitle1 = component.openNull(objSubDataSet.Tables(0).Rows(0)("JobTitle1"))
            strTitle2 = component.openNull(objSubDataSet.Tables(0).Rows(0)("JobTitle2"))
            strTitle3 = component.openNull(objSubDataSet.Tables(0).Rows(0)("JobTitle3"))
            strTitle4 = component.openNull(objSubDataSet.Tables(0).Rows(0)("JobTitle4"))
            strTitle5 = component.openNull(objSubDataSet.Tables(0).Rows(0)("JobTitle5"))
            If component.openBoolean(objSubDataSet.Tables(0).Rows(0)("ViewAble")) = True Then strChecked = " checked=""checked"""
            strBuildText = component.openNull(objSubDataSet.Tables(0).Rows(0)("ResumeText"))
        End If
        objSubDataSet.Dispose()

        'Javascript verify form
        objStringBlock.Send(component.Verify_Form("frmResume","","","","START","","","Verify"))
        ' Here START sits on an empty-field call and the resume text check carries END. Only the
        ' resume text is checked.
        objStringBlock.Send(component.Verify_Form("frmResume","ResumeText","Resume Text","WYSIWYG","END","","","Verify"))

        'Draw Form
        objSubDataSet = New DataSet
        ' The fieldset posts to SaveResume. The hidden fields carry ResumeID and the apply context
        ' through the save and the redirect that follows it.
        objStringBlock.Send(component.startFieldset("jobs.aspx?DoAction=SaveResume", strID, "Resume"))
        objStringBlock.Send(component.insHidden("ResumeID",component.Request("ResumeID", True)))
        objStringBlock.Send(component.insHidden("CompanyID",component.Request("CompanyID", True)))
        objStringBlock.Send(component.insHidden("JobID",component.Request("JobID", True)))
        objStringBlock.Send(component.insHidden("TitleID",component.Request("TitleID", True)))
            objStringBlock.Send(component.makeLabel("Job Title ~~1~~",,True))
            objStringBlock.Send("<select name=""JobTitle1"" class=""Dropdown"">")
                objStringBlock.Send("<option value="""">" & component.LangText("None",True) & " ....</option>")
                    ' Option values are title names with double quotes removed, the same form the
                    ' admin editor posts. Comparing each name with the stored JobTitle1 text marks
                    ' the saved choice.
                    objSubDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
                    For Each objRow In objSubDataSet.Tables(0).Rows
                        If strTitle1 = component.openNull(objRow("TitleName"), False) Then 
                            strSearch = " selected=""selected"""
                        Else 
                            strSearch = ""
                        End If
                        objStringBlock.Send("<option value=""" & Replace(component.openNull(objRow("TitleName"), False), """", "") & """" & strSearch & ">" & component.openNull(objRow("TitleName"), False) & "</option>")
                    Next
                    objSubDataSet.Dispose()
            objStringBlock.Send("</select><br/>")

            ' Slots 2 to 5 repeat slot 1's query and option building against their own stored
            ' text. A change to one slot's markup must be made in all five.
            objStringBlock.Send(component.makeLabel("Job Title ~~2~~",,True))
            objStringBlock.Send("<select name=""JobTitle2"" class=""Dropdown"">")
                objStringBlock.Send("<option value="""">" & component.LangText("None",True) & " ....</option>")
                    objSubDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
                    For Each objRow In objSubDataSet.Tables(0).Rows
                        If strTitle2 = component.openNull(objRow("TitleName"), False) Then 
                            strSearch = " selected=""selected"""
                        Else 
                            strSearch = ""
                        End If
                        objStringBlock.Send("<option value=""" & Replace(component.openNull(objRow("TitleName"), False), """", "") & """" & strSearch & ">" & component.openNull(objRow("TitleName"), False) & "</option>")
                    Next
                    objSubDataSet.Dispose()
            objStringBlock.Send("</select><br/>")

            objStringBlock.Send(component.makeLabel("Job Title ~~3~~",,True))
            objStringBlock.Send("<select name=""JobTitle3"" class=""Dropdown"">")
                objStringBlock.Send("<option value="""">" & component.LangText("None",True) & " ....</option>")
                    objSubDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
                    For Each objRow In objSubDataSet.Tables(0).Rows
                        If strTitle3 = component.openNull(objRow("TitleName"), False) Then 
                            strSearch = " selected=""selected"""
                        Else 
                            strSearch = ""
                        End If
                        objStringBlock.Send("<option value=""" & Replace(component.openNull(objRow("TitleName"), False), """", "") & """" & strSearch & ">" & component.openNull(objRow("TitleName"), False) & "</option>")
                    Next
                    objSubDataSet.Dispose()
            objStringBlock.Send("</select><br/>")

            objStringBlock.Send(component.makeLabel("Job Title ~~4~~",,True))
            objStringBlock.Send("<select name=""JobTitle4"" class=""Dropdown"">")
                objStringBlock.Send("<option value="""">" & component.LangText("None",True) & " ....</option>")
                    objSubDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
                    For Each objRow In objSubDataSet.Tables(0).Rows
                        If strTitle4 = component.openNull(objRow("TitleName"), False) Then 
                            strSearch = " selected=""selected"""
                        Else 
                            strSearch = ""
                        End If
                        objStringBlock.Send("<option value=""" & Replace(component.openNull(objRow("TitleName"), False), """", "") & """" & strSearch & ">" & component.openNull(objRow("TitleName"), False) & "</option>")
                    Next
                    objSubDataSet.Dispose()
            objStringBlock.Send("</select><br/>")

            objStringBlock.Send(component.makeLabel("Job Title ~~5~~",,True))
            objStringBlock.Send("<select name=""JobTitle5"" class=""Dropdown"">")
                objStringBlock.Send("<option value="""">" & component.LangText("None",True) & " ....</option>")
                    objSubDataSet = control.ExecuteSQL(1,"SELECT * FROM JobListTitles WHERE PortalID='" & component.intPortalID & "' ORDER BY TitleName")
                    For Each objRow In objSubDataSet.Tables(0).Rows
                        If strTitle5 = component.openNull(objRow("TitleName"), False) Then 
                            strSearch = " selected=""selected"""
                        Else 
                            strSearch = ""
                        End If
                        objStringBlock.Send("<option value=""" & Replace(component.openNull(objRow("TitleName"), False), """", "") & """" & strSearch & ">" & component.openNull(objRow("TitleName"), False) & "</option>")
                    Next
                    objSubDataSet.Dispose()
            objStringBlock.Send("</select><br/>")

            ' The save writes this box through the [[INT]]Viewable entry. USR_Jobs_Browse_Resumes
            ' shows only rows whose Viewable is '1'.
            objStringBlock.Send(component.insCheckbox("Viewable","1",strChecked) & " " & component.LangText("Check to make your resume viewable to employers",True) & "<br/>")

            objStringBlock.Send(component.LangText("Resume Text",True) & " (" & component.LangText("You can copy and paste your current resume below",True) & ")<br/>")
            ' This editor call passes False in the sixth position, where the admin resume form
            ' leaves that argument empty.
            objStringBlock.Send(component.insWYSIWYG("ResumeText","540","300","Resume",strBuildText,False,,"1") & "<br/>")

            objStringBlock.Send(component.FieldsetButtons("javascript:Verify()",,"Save"))
        objStringBlock.Send(component.endFieldset)

        Return objStringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Shows one listing with its company name and the poster's username, then increments its visit
    ''' counter. The join needs a company row in this portal and a member row for the poster. If
    ''' either is missing, the no-longer-exists notice is shown and no visit is counted.
    ''' </summary>
    Public Function USR_Jobs_Display() As String
        Dim objStringBlock As New StringBlock
        Dim objDataSet As New DataSet

        objDataSet = control.ExecuteSQL(1,"SELECT J.*,JC.CompanyName,M.Username FROM JobListings AS J,JobListCompanies AS JC,Members AS M WHERE JC.CompanyID=J.CompanyID AND J.UserID=M.UserID AND J.JobID='" & component.FixWord(component.Request("JobID", True)) & "' AND JC.PortalID='" & component.intPortalID & "'")
        If objDataSet.Tables(0).Rows.Count = 0 Then
            objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("Sorry, this job no longer exists in our database.",True) & "</p>")
        Else
            ' The count is raised after the row was read, so the page shows the value from before
            ' this visit. The first viewer sees no count line, and the second sees Viewed 1 time.
            control.ExecuteSQL(0,"UPDATE JobListings SET Visits=Visits+1 WHERE JobID='" & component.FixWord(component.Request("JobID", True)) & "' AND PortalID='" & component.intPortalID & "'")

            objStringBlock.Send("<table width=""95%"" align=""center"" class=""Table"">")
            objStringBlock.Send("<tr class=""TableHeader"">")
                objStringBlock.Send("<td align=""center""><b>" & component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle"))& "</b></td>")
            objStringBlock.Send("</tr></table><br/>")

            objStringBlock.Send("<table width=""95%"" border=""0"" align=""center"" cellpadding=""2"" cellspacing=""0"">")
            objStringBlock.Send("<tr>")
                objStringBlock.Send("<td valign=""top""><table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"">")

                    ' The Contact Member link, addressed to the poster's username, is shown unless
                    ' JobListNoUser is Yes.
                    If component.Setup(GetModuleID,"JobListNoUser") <> "Yes" Then
                        objStringBlock.Send("<tr>")
                            objStringBlock.Send("<td width=""120"" valign=""top"">" & component.insHref("messenger.aspx?DoAction=Compose&ToUsername=" & component.openNull(objDataSet.Tables(0).Rows(0)("Username")),"Contact Member",,True) & "</td>")
                            objStringBlock.Send("<td></td>")
                        objStringBlock.Send("</tr>")
                    End If

                    objStringBlock.Send("<tr>")
                        objStringBlock.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Company",True) & "</b></td>")
                        objStringBlock.Send("<td>" & component.openNull(objDataSet.Tables(0).Rows(0)("CompanyName")) & "</td>")
                    objStringBlock.Send("</tr>")

                    ' Val turns the stored count into a number. A count of 0 hides the line, 1
                    ' uses the singular wording, and 2 or more use the plural.
                    If Val(component.openNull(objDataSet.Tables(0).Rows(0)("Visits"))) > 0 Then
                        objStringBlock.Send("<tr>")
                            objStringBlock.Send("<td colspan=""2"">")
                            If Val(component.openNull(objDataSet.Tables(0).Rows(0)("Visits"))) > 1 Then
                                objStringBlock.Send(component.LangText("Viewed ~~" & component.openNull(objDataSet.Tables(0).Rows(0)("Visits")) & "~~ times.",True))
                            Else
                                objStringBlock.Send(component.LangText("Viewed ~~" & component.openNull(objDataSet.Tables(0).Rows(0)("Visits")) & "~~ time.",True))
                            End If
                            objStringBlock.Send("</td>")
                        objStringBlock.Send("</tr>")
                    End If
                objStringBlock.Send("</table></td>")
                objStringBlock.Send("<td valign=""top""><table width=""100%"" border=""0"" cellspacing=""0"" cellpadding=""0"">")
                    objStringBlock.Send("<tr>")
                        objStringBlock.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Salary",True) & "</b></td>")
                        objStringBlock.Send("<td>" & component.openNull(objDataSet.Tables(0).Rows(0)("Salary")) & "</td>")
                    objStringBlock.Send("</tr><tr>")
                        objStringBlock.Send("<td width=""120"" valign=""top""><b>" & component.LangText("Date Posted",True) & "</b></td>")
                        ' DatePosted is printed without Format_Date here, unlike the
                        ' newest-listings table.
                        objStringBlock.Send("<td>" & component.openNull(objDataSet.Tables(0).Rows(0)("DatePosted")) & "</td></tr></table></td>")
                objStringBlock.Send("</tr>")
            objStringBlock.Send("</table><br/>")

            objStringBlock.Send("<table width=""95%"" align=""center"" class=""Table"">")
            objStringBlock.Send("<tr class=""TableHeader"">")
                objStringBlock.Send("<td align=""center""><b>" & component.LangText("Description",True) & "</b></td>")
            objStringBlock.Send("</tr></table><br/>")

            objStringBlock.Send("<table width=""95%"" border=""0"" align=""center"" cellpadding=""1"" cellspacing=""1"">")
            objStringBlock.Send("<tr>")
                objStringBlock.Send("<td>" & component.openNull(objDataSet.Tables(0).Rows(0)("Description")))

                objStringBlock.Send("<br/><br/>")

                ' The Apply link reuses the current request's CompanyID, JobID and TitleID,
                ' URL-encoded, rather than values from the row.
                objStringBlock.Send(component.insHref("jobs.aspx?DoAction=Apply&CompanyID=" & clsEncoding.UrlEncode(component.Request("CompanyID", True)) & "&JobID=" & clsEncoding.UrlEncode(component.Request("JobID", True)) & "&TitleID=" & clsEncoding.UrlEncode(component.Request("TitleID", True)),"Apply Online",,True))
                objStringBlock.Send("</td>")
            objStringBlock.Send("</tr></table><br/>")
        End If
        objDataSet.Dispose()

        Return objStringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Lists the portal's viewable resumes, joined to Members for usernames, after a login and key
    ''' check against the JobListBResume setting. Each row shows the username linked to ShowResume,
    ''' the non-empty job titles one per line, and the posting date.
    ''' </summary>
    Public Function USR_Jobs_Browse_Resumes() As String
        Dim objStringBlock As New StringBlock
        Dim intCount As Integer = 0, objDataSet As DataSet, objRow As DataRow
        Dim strTitles As String = ""

        'Determine access
        component.RequireLogin(component.Security("JobListBResume"),,,False)
        If component.CompareKeys(component.Security("JobListBResume"), True) = False Then Return component.Error_Show(300)

        objDataSet = New DataSet
        ' Only rows with Viewable '1' are listed, the value posted by the Viewable checkbox on
        ' both resume forms.
        objDataSet = control.ExecuteSQL(1, "SELECT J.*,M.Username FROM JobListResumes AS J,Members AS M WHERE J.UserID=M.UserID AND J.Viewable='1' AND J.PortalID='" & component.intPortalID & "' ORDER BY M.Username")
        If objDataSet.Tables(0).Rows.Count = 0 Then
            objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("Sorry, there currently aren't any resumes posted.",True) & "</p>")
        Else
            objStringBlock.Send(component.startTable(GetModuleID))
              objStringBlock.Send(component.drawTitleBar("Browse Resumes","3","",True,"",True))

              objStringBlock.Send(component.startRow(0))
                objStringBlock.Send(component.drawColumn(1,0,"Username",True))
                objStringBlock.Send(component.drawColumn(2,0,"Job Titles",True))
                objStringBlock.Send(component.drawColumn(3,0,"Date Posted",True))
              objStringBlock.Send(component.endRow)

              For Each objRow In objDataSet.Tables(0).Rows
                  intCount+=1
                  ' strTitles is reset for each row so titles do not carry over from the previous
                  ' resume. Empty slots are skipped, so a resume with titles only in slots 1 and 4
                  ' lists just those two.
                  strTitles = ""
                  If component.openNull(objRow("JobTitle1")) <> "" Then strTitles &= component.openNull(objRow("JobTitle1")) & "<br/>"
                  If component.openNull(objRow("JobTitle2")) <> "" Then strTitles &= component.openNull(objRow("JobTitle2")) & "<br/>"
                  If component.openNull(objRow("JobTitle3")) <> "" Then strTitles &= component.openNull(objRow("JobTitle3")) & "<br/>"
                  If component.openNull(objRow("JobTitle4")) <> "" Then strTitles &= component.openNull(objRow("JobTitle4")) & "<br/>"
                  If component.openNull(objRow("JobTitle5")) <> "" Then strTitles &= component.openNull(objRow("JobTitle5")) & "<br/>"

                  objStringBlock.Send(component.startRow(0))
                  ' The username links to the ShowResume action, which USR_Jobs_Resume_Show serves
                  ' after the same key check.
                  objStringBlock.Send(component.drawColumn(1,intCount, component.insHref("jobs.aspx?DoAction=ShowResume&ResumeID=" & component.openNull(objRow("ResumeID")),component.openNull(objRow("Username")))))
                  objStringBlock.Send(component.drawColumn(2,intCount, strTitles))
                  objStringBlock.Send(component.drawColumn(3,intCount, component.openNull(objRow("DatePosted"))))
                  objStringBlock.Send(component.endRow)
              Next

            objStringBlock.Send(component.endTable)
        End If
        objDataSet.Dispose()

        Return objStringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Shows one resume by ResumeID within the portal, joined to Members for the username, after
    ''' the same login and key check as the browse list. Only non-empty title slots get a row. If
    ''' the resume is not found, an empty string is returned with no notice.
    ''' </summary>
    Public Function USR_Jobs_Resume_Show() As String
        Dim objStringBlock As New StringBlock, objDataSet As DataSet

        'Determine access
        component.RequireLogin(component.Security("JobListBResume"),,,False)
        If component.CompareKeys(component.Security("JobListBResume"), True) = False Then Return component.Error_Show(300)

        objDataSet = New DataSet
        objDataSet = control.ExecuteSQL(1,"SELECT J.*,M.Username FROM JobListResumes AS J,Members AS M WHERE J.UserID=M.UserID AND J.ResumeID='" & component.FixWord(component.Request("ResumeID", True)) & "' AND J.PortalID='" & component.intPortalID & "'")
        If objDataSet.Tables(0).Rows.Count > 0 Then
            objStringBlock.Send("<table width=""90%"" align=""center"" class=""Table"">")
            objStringBlock.Send("<tr class=""TableHeader"">")
                objStringBlock.Send("<td colspan=""2"" align=""center"" class=""TableHeader""><b>" & component.LangText("Show Resume",True) & "</b></td>")
            objStringBlock.Send("</tr><tr class=""TableBody1"">")
                objStringBlock.Send("<td width=""120""><b>" & component.LangText("Username",True) & "</b></td>")
                objStringBlock.Send("<td>" & component.openNull(objDataSet.Tables(0).Rows(0)("Username")) & "</td>")
            objStringBlock.Send("</tr>")

            ' Each slot is labelled with its number through LangText's ~~ placeholder, and the
            ' five checks are independent, so gaps between slots are simply skipped.
            If component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle1")) <> "" Then
                objStringBlock.Send("<tr class=""TableBody1"">")
                    objStringBlock.Send("<td width=""120""><b>" & component.LangText("Job Title ~~1~~",True) & "</b></td>")
                    objStringBlock.Send("<td>" & component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle1")) & "</td>")
                objStringBlock.Send("</tr>")
            End If
            If component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle2")) <> "" Then
                objStringBlock.Send("<tr class=""TableBody1"">")
                    objStringBlock.Send("<td width=""120""><b>" & component.LangText("Job Title ~~2~~",True) & "</b></td>")
                    objStringBlock.Send("<td>" & component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle2")) & "</td>")
                objStringBlock.Send("</tr>")
            End If
            If component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle3")) <> "" Then
                objStringBlock.Send("<tr class=""TableBody1"">")
                    objStringBlock.Send("<td width=""120""><b>" & component.LangText("Job Title ~~3~~",True) & "</b></td>")
                    objStringBlock.Send("<td>" & component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle3")) & "</td>")
                objStringBlock.Send("</tr>")
            End If
            If component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle4")) <> "" Then
                objStringBlock.Send("<tr class=""TableBody1"">")
                    objStringBlock.Send("<td width=""120""><b>" & component.LangText("Job Title ~~4~~",True) & "</b></td>")
                    objStringBlock.Send("<td>" & component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle4")) & "</td>")
                objStringBlock.Send("</tr>")
            End If
            If component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle5")) <> "" Then
                objStringBlock.Send("<tr class=""TableBody1"">")
                    objStringBlock.Send("<td width=""120""><b>" & component.LangText("Job Title ~~5~~",True) & "</b></td>")
                    objStringBlock.Send("<td>" & component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle5")) & "</td>")
                objStringBlock.Send("</tr>")
            End If
            objStringBlock.Send("<tr class=""TableHeader"">")
                objStringBlock.Send("<td colspan=""2""><b>" & component.LangText("Resume Text",True) & "</b></td>")
            objStringBlock.Send("</tr><tr class=""TableBody1"">")
                objStringBlock.Send("<td colspan=""2"">" & component.openNull(objDataSet.Tables(0).Rows(0)("ResumeText")) & "</td>")
            objStringBlock.Send("</tr></table>")
        End If
        objDataSet.Dispose()

        Return objStringBlock.HTMLSource
    End Function

    ''' <summary>
    ''' When JobListEnable is Enable, shows a table of the rows returned by the query that
    ''' Data_Table_Reader builds for the Jobs table and intTop. Otherwise it returns an empty string
    ''' without querying. The title bar links to the Jobs RSS action. Each title links to the
    ''' Display action with CompanyID, JobID and TitleID taken from the row.
    ''' </summary>
    Public Function PUB_Jobs_Newest(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim objStringBlock As New StringBlock, objDataSet As DataSet, objRow As DataRow, intCounter As Integer = 0

        If component.Setup(GetModuleID,"JobListEnable") = "Enable" Then
            objDataSet = New DataSet
            objDataSet = control.ExecuteSQL(1,component.Data_Table_Reader(clsFunctions.enTable.Jobs,intTop))
            If objDataSet.Tables(0).Rows.Count > 0 Then
                objStringBlock.Send(component.startTable(GetModuleID))
                    ' intTop fills the ~~ placeholder in the heading, so USR_Jobs_Main's call with
                    ' 10 shows Top 10.
                    objStringBlock.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Job Listings","4","rss.aspx?DoAction=Jobs",True,,True))
                    objStringBlock.Send(component.startRow(0))
                    objStringBlock.Send(component.drawColumn(1,0,"Title",True))
                    objStringBlock.Send(component.drawColumn(2,0,"Company Name",True))
                    objStringBlock.Send(component.drawColumn(3,0,"Salary",True))
                    objStringBlock.Send(component.drawColumn(4,0,"Date Posted",True))
                    objStringBlock.Send(component.endRow)
                    For Each objRow In objDataSet.Tables(0).Rows
                        intCounter+=1
                        objStringBlock.Send(component.startRow(0))
                        objStringBlock.Send(component.drawColumn(1,intCounter,component.insHref("jobs.aspx?DoAction=Display&CompanyID=" & component.openNull(objRow("CompanyID")) & "&JobID=" & component.openNull(objRow("JobID")) & "&TitleID=" & component.openNull(objRow("TitleID")),component.openNull(objRow("JobTitle")))))
                        objStringBlock.Send(component.drawColumn(2,intCounter,component.openNull(objRow("CompanyName"))))
                        objStringBlock.Send(component.drawColumn(3,intCounter,component.openNull(objRow("Salary"))))
                        objStringBlock.Send(component.drawColumn(4,intCounter,component.Format_Date(component.openNull(objRow("DatePosted")),1,1)))
                        objStringBlock.Send(component.endRow)
                    Next
                objStringBlock.Send(component.endTable)
                ' fromHome adds a right-aligned Read More link to jobs.aspx below the table. Only
                ' the home-page call sets it.
                If fromHome Then objStringBlock.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("jobs.aspx","Read More",,True) & "</div>")
            End If
            objDataSet.Dispose()
        End If

        Return objStringBlock.HTMLSource
    End Function

    ''' <summary>
    ''' Uses the same enable check and query as PUB_Jobs_Newest but outputs one plain link per
    ''' listing, styled NewestSimple and separated by line breaks. When fromHome is set, a Read More
    ''' link is added.
    ''' </summary>
    Public Function PUB_Jobs_Newest_Simple(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim objStringBlock As New StringBlock, objDataSet As DataSet, objRow As DataRow

        If component.Setup(GetModuleID,"JobListEnable") = "Enable" Then
            objDataSet = New DataSet
            objDataSet = control.ExecuteSQL(1,component.Data_Table_Reader(clsFunctions.enTable.Jobs,intTop))
            If objDataSet.Tables(0).Rows.Count > 0 Then
                For Each objRow In objDataSet.Tables(0).Rows
                    objStringBlock.Send(component.insHref("jobs.aspx?DoAction=Display&CompanyID=" & component.openNull(objRow("CompanyID")) & "&JobID=" & component.openNull(objRow("JobID")) & "&TitleID=" & component.openNull(objRow("TitleID")),component.openNull(objRow("JobTitle")),,,"NewestSimple") & "<br/>")
                Next
                If fromHome Then objStringBlock.Send(component.insHref("jobs.aspx","Read More",,True,"topmore"))
            End If
            objDataSet.Dispose()
        End If

        Return objStringBlock.HTMLSource
    End Function

    ''' <summary>
    ''' Runs the job search described by the request and returns a paged result list. If no
    ''' criterion is present it returns an empty string. Results are ordered by the company's
    ''' posting date, newest first. Page links are built by appending every criterion to
    ''' strPageName.
    ''' </summary>
    Public Function PUB_Jobs_Search(ByVal strPageName As String) As String
        Dim objStringBlock As New StringBlock, strSearch As String = ""
        Dim intPageNew As Integer = 0,intEnd As Integer = 0, intStart As Integer = 0
        Dim intTotalResults As Integer = 0, objDataSet As DataSet, intRecordsPerPage As Integer = 0
        Dim intPages As Integer = 0, intShown As Integer = 0, intCounter As Integer
        Dim blnIsThere As Boolean = False

        ' The placeholder text counts as no keyword. Since USR_Jobs_Main's form always sends
        ' JobType, any submission of that form passes this test.
        If ((component.Request("Keywords", True) <> "" And component.Request("Keywords", True) <> component.LangText("Enter Keyword(s)",True)) Or component.Request("PostalCode", True) <> "" Or component.Request("State", True) <> "" Or component.Request("TitleID", True) <> "" Or component.Request("JobType", True) <> "") Then
            ' The FixWord-processed keyword is placed in three LIKE patterns, matching it anywhere
            ' in the company name, the company description or the job title.
            If component.Request("Keywords", True) <> "" And component.Request("Keywords", True) <> component.LangText("Enter Keyword(s)",True) Then strSearch &= "  AND (JC.CompanyName LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR JC.Description LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR JL.JobTitle LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%')"
            ' The State filter compares the State on the member record of the company's owner, not
            ' any field of the company row.
            If component.Request("State", True) <> "" Then strSearch &= " AND M.State='" & component.FixWord(component.Request("State", True)) & "'"
            If component.Request("TitleID", True) <> "" Then strSearch &= " AND JL.TitleID='" & component.FixWord(component.Request("TitleID", True)) & "'"
            ' JobType All skips this filter. F, P or C restricts results to that job type.
            If component.Request("JobType", True) <> "All" Then strSearch &= " AND JL.JobType='" & component.FixWord(component.Request("JobType", True)) & "'"

            objDataSet = New DataSet
            ' Each listing is joined to its company and to the member who owns that company.
            ' JC.PortalID scopes the search, and M.ZipCode is selected for the distance test.
            objDataSet = control.ExecuteSQL(1,"SELECT JL.JobID,JL.CompanyID,JL.TitleID,JL.JobTitle,JL.Description,JL.Visits,JC.CompanyName,M.ZipCode FROM JobListCompanies AS JC,JobListings AS JL,Members AS M WHERE JC.UserID=M.UserID AND JC.CompanyID=JL.CompanyID AND JC.PortalID='" & component.intPortalID & "'" & strSearch & " ORDER BY JC.DatePosted DESC")

            'Pagination for multiple pages
            intPageNew = CInt(Val(component.Request("Page", True)))
            ' intRecordsPerPage holds the RecPerAPage setting minus one, which is the offset of a
            ' page's last row from its first. With RecPerAPage 10 it is 9, and each page spans
            ' intStart to intStart + 9.
            intRecordsPerPage = CInt(Val(component.Setup(992,"RecPerAPage"))) - 1 'Number of records per page
            intTotalResults = objDataSet.Tables(0).Rows.Count
            intPages = CInt(intTotalResults / (intRecordsPerPage + 1))
            If intTotalResults Mod 20 <> 0 Then intPages = intPages

            ' A Page of 1 or less, including a missing or non-numeric value that Val reads as 0,
            ' starts at row 0 as page 1.
            If intPageNew <= 1 Then
                intStart = 0
                intPageNew = 1
            Else
                ' With intRecordsPerPage 9 and page 3: 3*9 - 9 + 3 - 1 = 20. Page 3 therefore
                ' covers rows 20 to 29, which is the page number minus one times the full page
                ' size of 10.
                intStart = (intPageNew * intRecordsPerPage) - intRecordsPerPage + intPageNew - 1
            End If

            ' intEnd is then clamped to the last row index. With 25 results, page 3 ends at row 24
            ' and the header reads 21 - 25 of about 25.
            intEnd = intStart + intRecordsPerPage

            'Display records on current page
            If intTotalResults <= intEnd Then intEnd = intTotalResults - 1
            If objDataSet.Tables(0).Rows.Count > 0 Then
                objStringBlock.Send("<div style=""width:100%"" class=""TableTitle"">" & component.LangText("Search Results",True) & " " & (intStart + 1) & " - " & (intEnd + 1) & " " & component.LangText("of about",True) & " " & intTotalResults & "</div><br/>")
                For intCounter = intStart To intEnd
                    ' Stops the loop once the row index reaches the row count, so Rows(intCounter)
                    ' is never read past the end.
                    If objDataSet.Tables(0).Rows.Count = intCounter Then Exit For

                    ' And does not short-circuit, so the distance lookup runs for every row even
                    ' when Miles is ANY. A row counts as near only when the distance to its
                    ' owner's ZipCode is strictly less than the Miles value.
                    If component.Request("Miles", True) <> "ANY" And Val(component.Radius_findZipDistance(component.Request("PostalCode", True),component.openNull(objDataSet.Tables(0).Rows(intCounter)("ZipCode"),False))) < Val(component.Request("Miles", True)) Then blnIsThere = True Else blnIsThere = False

                    ' A row is shown when it is near, when any distance is allowed, or when no
                    ' postal code was given.
                    If blnIsThere = True Or component.Request("Miles", True) = "ANY" Or component.Request("PostalCode", True) = "" Then
                        objStringBlock.Send("<b>" & component.insHref("jobs.aspx?DoAction=Display&CompanyID=" & component.openNull(objDataSet.Tables(0).Rows(intCounter)("CompanyID"),False) & "&JobID=" & component.openNull(objDataSet.Tables(0).Rows(intCounter)("JobID"),False) & "&TitleID=" & component.openNull(objDataSet.Tables(0).Rows(intCounter)("TitleID"),False),component.openNull(objDataSet.Tables(0).Rows(intCounter)("JobTitle"),False),,,"SearchTitle") & "</b><br/>")

                        If component.openNull(objDataSet.Tables(0).Rows(intCounter)("Description"),False) <> "" Then
                            ' HTML is removed from the description before it is cut to 500
                            ' characters. An ellipsis follows only when the plain text was longer
                            ' than 500.
                            objStringBlock.Send(Left(component.RemoveHTML(component.openNull(objDataSet.Tables(0).Rows(intCounter)("Description"),False)),500))
                            If Len(component.RemoveHTML(component.openNull(objDataSet.Tables(0).Rows(intCounter)("Description"),False))) > 500 Then objStringBlock.Send(" ...")
                            objStringBlock.Send("<br/>")
                        Else
                            objStringBlock.Send(component.LangText("(No Description Available)",True) & "<br/>")
                        End If

                        ' The visible text is the full URL on the site domain, passed through
                        ' FormatHref, while the target is the relative Display link with the same
                        ' three IDs.
                        objStringBlock.Send(component.insHref("jobs.aspx?DoAction=Display&CompanyID=" & component.openNull(objDataSet.Tables(0).Rows(intCounter)("CompanyID"),False) & "&JobID=" & component.openNull(objDataSet.Tables(0).Rows(intCounter)("JobID"),False) & "&TitleID=" & component.openNull(objDataSet.Tables(0).Rows(intCounter)("TitleID"),False),component.FormatHref(component.GetSiteDomain & "jobs.aspx?DoAction=Display&CompanyID=" & component.openNull(objDataSet.Tables(0).Rows(intCounter)("CompanyID"),False) & "&JobID=" & component.openNull(objDataSet.Tables(0).Rows(intCounter)("JobID"),False) & "&TitleID=" & component.openNull(objDataSet.Tables(0).Rows(intCounter)("TitleID"),False)),,,"SearchURL") & "<br/>")
                        objStringBlock.Send("<span class=""SearchVisits"">" & component.LangText("Visits:",True) & " " & Val(component.openNull(objDataSet.Tables(0).Rows(intCounter)("Visits"),False)) & "</span>")

                        objStringBlock.Send("<br/><br/>")
                        intShown +=1
                    End If
                Next

                ' Every criterion is URL-encoded onto strPageName. With
                ' "jobs.aspx?DoAction=Search&" the links begin
                ' "jobs.aspx?DoAction=Search&Keywords=". PageList receives the total,
                ' intRecordsPerPage and the current page.
                objStringBlock.Send(component.PageList(intTotalResults,intRecordsPerPage,intPageNew,strPageName & "Keywords=" & clsEncoding.UrlEncode(component.Request("Keywords", True)) & "&TitleID=" & clsEncoding.UrlEncode(component.Request("TitleID", True)) & "&JobType=" & clsEncoding.UrlEncode(component.Request("JobType", True)) & "&PostalCode=" & clsEncoding.UrlEncode(component.Request("PostalCode", True)) & "&Miles=" & clsEncoding.UrlEncode(component.Request("Miles", True)) & "&State=" & clsEncoding.UrlEncode(component.Request("State", True)) & "&"))
            Else
                objStringBlock.Send("<p class=""errorMsg"">" & component.LangText("Sorry, no matching record was found.",True) & "</p>")
            End If
            objDataSet.Dispose()
        End If

        Return objStringBlock.HTMLsource
    End Function

    ''' <summary>
    ''' Handles an online application for the JobID in the request. It reads the listing's title and
    ''' contact email, using the poster's account email when the listing has none. A user with no
    ''' resume in this portal is redirected to the resume form along with the job context. A user
    ''' with a resume sends an email to the listing's address and sees a thank-you message.
    ''' </summary>
    Public Function USR_Jobs_Listings_Apply() As String
        Dim objStringBlock As New StringBlock, objDataSet As DataSet
        Dim strEmail As String = "", strTitle As String = "", strMessage As String = ""

        'Check to see if user has submitted their resume
        component.RequireLogin("2",,,False)

        objDataSet = New DataSet
        objDataSet = control.ExecuteSQL(1,"SELECT JobTitle,EmailAddress,UserID FROM JobListings WHERE JobID='" & component.FixWord(component.Request("JobID", True)) & "'")
        If objDataSet.Tables(0).Rows.Count > 0 Then
            strTitle = component.openNull(objDataSet.Tables(0).Rows(0)("JobTitle"))
            strEmail = component.openNull(objDataSet.Tables(0).Rows(0)("EmailAddress"))
            ' GetUserInformation is passed the poster's UserID here, so the fallback address is
            ' the one on the member record of whoever posted the job.
            If strEmail = "" Then strEmail = component.GetUserInformation("EmailAddress", component.openNull(objDataSet.Tables(0).Rows(0)("UserID")))
        End If
        objDataSet.Dispose()

        objDataSet = control.ExecuteSQL(1,"SELECT ResumeID FROM JobListResumes WHERE UserID='" & component.FixWord(component.Session_User_ID) & "' AND PortalID='" & component.intPortalID & "'")
        If objDataSet.Tables(0).Rows.Count = 0 Then
            ' The redirect carries CompanyID, JobID and TitleID. USR_Jobs_Resume_Modify keeps them
            ' in hidden fields and uses them after saving to return to this action.
            component.Redirect("jobs.aspx?DoAction=Resume&CompanyID=" & clsEncoding.UrlEncode(component.Request("CompanyID", True)) & "&JobID=" & clsEncoding.UrlEncode(component.Request("JobID", True)) & "&TitleID=" & clsEncoding.UrlEncode(component.Request("TitleID", True)))
        Else
            strMessage = component.LangText("~~" & component.Session_User_Name & "~~ has applied for a job online.",True)
            ' The signed-in user's address fills the second and third arguments. If the JobID
            ' matched no listing, strTitle and strEmail stay empty and are passed on as they are.
            component.Send_Email(strEmail,component.GetUserInformation("EmailAddress"),component.GetUserInformation("EmailAddress"),component.LangText("A user has applied for a job.",True),strMessage)
            objStringBlock.Send(component.LangText("Thank you for applying for the ~~" & strTitle & "~~ position.",True))
        End If
        objDataSet.Dispose()

        Return objStringBlock.HTMLSource
    End Function
#End Region

End Class
