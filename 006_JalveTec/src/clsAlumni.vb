Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common

''' <summary>
''' Builds the HTML for the alumni admin list, the alumni add/edit form, saves posted alumni records
''' and sets approval flags. Every method builds SQL or HTML through the two helper instances below.
''' </summary>
Public Class clsAlumni

    '**********************************************************************************************
    '** Alumni class
    '**********************************************************************************************

#Region "Class Setup"

	''' <summary>
	''' Runs SQL for this class. Calls pass 1 when the result is read back as a DataSet (SELECT) and
	''' 0 for UPDATE statements whose result is ignored.
	''' </summary>
	Dim control as clsDBOpen = New clsDBOpen
    ''' <summary>
    ''' Shared helper for request values, HTML widgets, language text, filters, uploads and setup
    ''' values. It also supplies intPortalID, which scopes the admin list to the current portal.
    ''' </summary>
    Dim component As clsFunctions = New clsFunctions
    ''' <summary>
    ''' Module ID passed to every filter, upload and setup helper call, so they all work on this
    ''' module's settings and stored files.
    ''' </summary>
    Const GetModuleID As Long = 49

#End Region

#Region "Admin Methods"

    ''' <summary>
    ''' Returns the admin grid of alumni for the current portal, newest DatePosted first, with the
    ''' saved filter applied. It includes checkboxes for bulk actions, one page of rows and a page
    ''' list below the table.
    ''' </summary>
    Public Function ADM_Alumni_Manage() As String
        Dim myStringBlock As New StringBlock
		Dim tmpFileName, strWhereClause As String
        Dim actionCol, actionText As ArrayList
        Dim xRS as DataSet
        Dim iPage, ix, numOfPages, displayNum, startingPoint, endingPoint, recordCount As Integer
        iPage = 0
        startingPoint = 0
        ix = 0
        displayNum = 0
        recordCount = 0
        numOfPages = 0
        endingPoint = 0
        tmpFileName = ""
        strWhereClause = ""

        actionCol = New ArrayList
        actionText = New ArrayList
        ' The filter clause is appended directly after the PortalID condition, so whatever it
        ' returns becomes part of the WHERE clause.
        strWhereClause = component.Filter_Where_Clause(GetModuleID, False, "")

        myStringBlock.Send(component.Filter_Effect(GetModuleID))
        xRS = New DataSet
        ' All matching rows are loaded at once; paging below only chooses which row indexes get
        ' drawn.
        xRS = control.ExecuteSQL(1, "SELECT * FROM Alumni WHERE PortalID='" & component.intPortalID & "'" & strWhereClause & " ORDER BY DatePosted DESC")
        ' With no matching rows only a message is sent, and no form, table or page list is drawn.
        If xRS.Tables(0).Rows.Count = 0 Then
            myStringBlock.Send("<p class=""errorMsg"">" & component.LangText("There currently are not any alumni members created", True) & "</p>")
        Else

            myStringBlock.Send(component.startForm("/cwadmin/admalumni.aspx?PortalID=" & component.intPortalID, "frmAlumni", "post", False))

		    myStringBlock.Send(component.Filter_Inputs(GetModuleID))
		    ' actionCol holds the labels and actionText the DoAction values, paired by index.
		    ' "ApproveUsers" is the value ADM_Alumni_Approve tests for.
		    actionCol.Add("Delete users")
		    actionText.Add("DeleteUsers")
		    actionCol.Add("Approve users")
		    actionText.Add("ApproveUsers")
		    actionCol.Add("Unapprove users")
		    actionText.Add("UnapproveUsers")
		    myStringBlock.Send(component.drawFilterTable(actionCol, actionText, "frmAlumni", True, "DoAction"))
		    myStringBlock.Send(component.startTable(GetModuleID))

            myStringBlock.Send(component.drawTitleBar("Manage Alumni Users", "6"))

            myStringBlock.Send(component.startRow(0))
            ' The header checkbox passes its checked state and the form to the page's boxcheck
            ' script so that all row checkboxes can be toggled together.
            myStringBlock.Send(component.drawColumn(1, 0, component.insCheckbox("checkall","1","","",  " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);""")))
            myStringBlock.Send(component.drawColumn(2, 0, "Date Posted"))
            myStringBlock.Send(component.drawColumn(3, 0, "Full Name"))
            myStringBlock.Send(component.drawColumn(4, 0, "Email Address"))
            myStringBlock.Send(component.drawColumn(5, 0, "Phone Number"))
            myStringBlock.Send(component.drawColumn(6, 0, "Approved"))
            myStringBlock.Send(component.endRow)

            ' Val turns a missing or non-numeric Page value into 0, which the block below treats
            ' as page 1.
            iPage = Val(component.Request("Page", True))
            ' displayNum is one less than the configured rows per page because the loop below runs
            ' from startingPoint to endingPoint inclusive. For example, a setting of 10 gives
            ' displayNum 9 and indexes 0 to 9, which is ten rows.
            displayNum = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
            recordCount = xRS.Tables(0).rows.Count
            ' The If guard keeps the division away from a zero or negative displayNum, which
            ' happens when the setting is empty or below 2.
            numOfPages = If(displayNum > 0, recordCount / displayNum, 0)
            If (recordCount mod 20) <> 0 Then numOfPages=numOfPages
            If iPage<=1 Then
                startingPoint = 0
                iPage = 1
            Else
                ' This equals (iPage-1)*(displayNum+1), so pages follow each other without
                ' overlap. With displayNum 9, page 2 starts at 2*9-9+2-1 = 10 and page 3 at 20.
                startingPoint = iPage*displayNum-displayNum+iPage-1
            End If
        
            endingPoint = startingPoint + displayNum
            ' Clamps the last page. With 15 records on page 2, endingPoint would be 19; it becomes
            ' 14, so indexes 10 to 14 are drawn. When recordCount equals endingPoint exactly, the
            ' clamp does not apply and the Exit For below stops the loop instead.
            If recordCount < endingPoint Then endingPoint = recordCount - 1
            ' ix numbers the data rows from 2 upward and is passed to startRow and drawColumn. The
            ' header row uses 0.
            ix = 1
            For i1 = startingPoint To endingPoint
                ' Stops before reading past the last row when endingPoint equals the row count.
                ' For example, 19 records on page 2 gives endingPoint 19, and index 19 does not
                ' exist.
                If xRS.Tables(0).Rows.Count = i1 Then Exit For
                ix = ix + 1		
                ' Each row's edit link carries the current filter query string and PortalID, so
                ' the admin edit page keeps the same list context.
                tmpFileName = "/cwadmin/admalumni.aspx?DoAction=EditAlumni&AlumniID=" & component.openNull(xRS.Tables(0).Rows(i1)("AlumniID"), false) & component.Filter_QueryString(GetModuleID, true) & "&PortalID=" & component.intPortalID

                myStringBlock.Send(component.startRow(ix))
                ' Every row checkbox shares the name AlumniID. When several are ticked they post
                ' as one comma-separated AlumniID value, which ADM_Alumni_Approve splits.
                myStringBlock.Send(component.drawColumn(1, ix, component.insCheckbox("AlumniID",component.openNull( xRS.Tables(0).Rows(i1)("AlumniID"),false),"","",  ""),False))
			    myStringBlock.Send(component.drawColumn(2, ix, component.openNull( xRS.Tables(0).Rows(i1)("DatePosted"),false),False,"",0,tmpFileName))
                myStringBlock.Send(component.drawColumn(3, ix, component.openNull( xRS.Tables(0).Rows(i1)("FirstName"),false) & " " & component.openNull( xRS.Tables(0).Rows(i1)("LastName"),false),False,"",0,tmpFileName))
                myStringBlock.Send(component.drawColumn(4, ix, component.openNull( xRS.Tables(0).Rows(i1)("EmailAddress"),false),False,"",0,tmpFileName))
                myStringBlock.Send(component.drawColumn(5, ix, component.openNull( xRS.Tables(0).Rows(i1)("PhoneNumber"),false),False,"",0,tmpFileName))
                ' openBoolean converts the stored Approved value, and the column shows translated
                ' Yes or No.
                myStringBlock.Send(component.drawColumn(6, ix, IIF(component.openBoolean(xRS.Tables(0).Rows(i1)("Approved")),component.LangText("Yes",True),component.LangText("No",True)),False,"",0,tmpFileName))
                myStringBlock.Send(component.endRow)
            Next
            myStringBlock.Send(component.endTable)
            myStringBlock.Send(component.endForm)
            ' The page list links back to this page with the filter query string and a trailing
            ' "&", presumably so the Page parameter can be appended.
            myStringBlock.Send(component.PageList(recordCount, displayNum, iPage, "/cwadmin/admalumni.aspx?PortalID=" & component.intPortalID & component.Filter_QueryString(GetModuleID, false) & "&"))

        End If

        ' The DataSet is disposed on both branches, after the last row has been read.
        xRS.Dispose()
		ADM_Alumni_Manage = myStringBlock.HTMLsource
	End Function

    ''' <summary>
    ''' Saves the posted alumni form. It uses the posted AlumniID when one is present, otherwise an
    ''' ID from GetIdentity, then stores any uploaded image under that same ID.
    ''' </summary>
    Public Sub PUB_Alumni_Save()
        Dim tmpMessage As String
        Dim tmpID As String = ""

        tmpMessage = ""
        ' An empty AlumniID comes from the hidden field of a new-record form drawn by
        ' PUB_Alumni_Modify.
        If component.Request("AlumniID", True) <> "" Then
            tmpID = component.Request("AlumniID", True)
        Else
            tmpID = GetIdentity()
        End If
        ' The first list names the posted fields copied into Alumni columns, including PortalID.
        ' The last argument lists the extra columns AlumniID, DatePosted and Approved, then
        ' "|$$|", then their values in the same order: tmpID, the formatted current date and 0,
        ' each separated by "|%|".
        component.UpdateRecord("FirstName,LastName,MaidenName,EmailAddress,Occupation,Employer,LastAttended,Major,PhoneNumber,County,StreetAddress,City,State,ZipCode,JoinAlum,ShareNews,MyNews,FindAlum,FindFirstName,FindLastName,MessageMember,PortalID", "Alumni", "AlumniID", tmpID, "", "AlumniID|%|DatePosted|%|Approved|$$|" & tmpID & "|%|" & component.Format_Date(Date.Now,2,0) & "|%|0")
        ' The upload is keyed by this module ID and tmpID under ImageDir. PUB_Alumni_Modify finds
        ' it again through Upload_SQL_Select with the same module ID and shows it from the
        ' ImageDir path.
        component.Upload_Save_Record(GetModuleID, tmpID,"ImageDir","","","","")
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns the alumni form, pre-filled from the record named by the request's AlumniID.
    ''' fromAdmin only changes where the form posts and whether the admin filter inputs are carried
    ''' along.
    ''' </summary>
    Public Function PUB_Alumni_Modify(ByVal fromAdmin As Boolean) As String
        Dim myStringBlock As New StringBlock

        Dim tmpText As String = ""
        Dim tmpTextone As String = ""
        Dim tmpTexttwo As String = ""
        Dim tmpJoin As String = ""
        Dim tmpNews As String = ""
        Dim tmpAlum As String = ""
        Dim tmpFilename As String = ""
        Dim tmpFirstname As String = ""
        Dim tmpLastname As String = ""
        Dim tmpMaiden As String = ""
        Dim tmpEmail As String = ""
        Dim tmpOccupation As String = ""
        Dim tmpEmployer As String = ""
        Dim tmpAttended As String = ""
        Dim tmpMajor As String = ""
        Dim tmpPhone As String = ""
        Dim tmpCounty As String = ""
        Dim tmpAddress As String = ""
        Dim tmpCity As String = ""
        Dim tmpState As String = ""
        Dim tmpZip As String = ""
        Dim tmpMyNews As String = ""
        Dim tmpFindFirst As String = ""
        Dim tmpFindLast As String = ""
        Dim tmpMemberMessage As String = ""

        Dim xRS As DataSet
        Dim sql As String = ""

        ' START and END bracket the three client-side checks into one script. The Save button's
        ' javascript:Verify() at the end of the form runs it before posting.
        myStringBlock.Send(component.Verify_Form("frmAlumni", "FirstName", "First Name", "String", "START", "", "", "Verify", False, "1"))
        myStringBlock.Send(component.Verify_Form("frmAlumni", "LastName", "Last Name", "String", "", "", "", "Verify", False, "1"))
        myStringBlock.Send(component.Verify_Form("frmAlumni", "EmailAddress", "Email Address", "Email", "END", "", "", "Verify", False, "1"))

        xRS = New DataSet
        ' FixWord is applied to the requested AlumniID before it goes into the SQL. The extra
        ' FileName column comes from the module's upload records for this AlumniID.
        sql = "SELECT Alumni.*," & component.Upload_SQL_Select("Alumni.AlumniID", GetModuleID, "1", "FileName") & " FROM Alumni WHERE AlumniID='" & component.FixWord(component.Request("AlumniID", True)) & "'"
        xRS = control.ExecuteSQL(1, sql)
        ' When no record matches, for example a new entry with an empty AlumniID, every field
        ' stays "" and the form is drawn blank.
        If xRS.Tables(0).Rows.Count > 0 Then
            tmpFilename = component.openNull(xRS.Tables(0).Rows(0)("FileName"), False)
            tmpFirstname = component.openNull(xRS.Tables(0).Rows(0)("FirstName"), False)
            tmpLastname = component.openNull(xRS.Tables(0).Rows(0)("LastName"), False)
            tmpMaiden = component.openNull(xRS.Tables(0).Rows(0)("MaidenName"), False)
            tmpEmail = component.openNull(xRS.Tables(0).Rows(0)("EmailAddress"), False)
            tmpOccupation = component.openNull(xRS.Tables(0).Rows(0)("Occupation"), False)
            tmpEmployer = component.openNull(xRS.Tables(0).Rows(0)("Employer"), False)
            tmpAttended = component.openNull(xRS.Tables(0).Rows(0)("LastAttended"), False)
            tmpMajor = component.openNull(xRS.Tables(0).Rows(0)("Major"), False)
            tmpPhone = component.openNull(xRS.Tables(0).Rows(0)("PhoneNumber"), False)
            tmpCounty = component.openNull(xRS.Tables(0).Rows(0)("County"), False)
            tmpAddress = component.openNull(xRS.Tables(0).Rows(0)("StreetAddress"), False)
            tmpCity = component.openNull(xRS.Tables(0).Rows(0)("City"), False)
            tmpState = component.openNull(xRS.Tables(0).Rows(0)("State"), False)
            tmpZip = component.openNull(xRS.Tables(0).Rows(0)("ZipCode"), False)
            tmpMyNews = component.openNull(xRS.Tables(0).Rows(0)("MyNews"), False)
            tmpFindFirst = component.openNull(xRS.Tables(0).Rows(0)("FindFirstName"), False)
            tmpFindLast = component.openNull(xRS.Tables(0).Rows(0)("FindLastName"), False)
            tmpMemberMessage = component.openNull(xRS.Tables(0).Rows(0)("MessageMember"), False)
            tmpJoin = component.openNull(xRS.Tables(0).Rows(0)("JoinAlum"), False)
            tmpNews = component.openNull(xRS.Tables(0).Rows(0)("ShareNews"), False)
            tmpAlum = component.openNull(xRS.Tables(0).Rows(0)("FindAlum"), False)
        End If
        xRS.Dispose()

        ' The image paragraph is only drawn when an upload exists for the record.
        If tmpFilename <> "" Then
            myStringBlock.Send("<p align=""center"">" & component.insImage(component.GetDirValue("ImageDir", True) & tmpFilename, "Alumni Image") & "</p>")
        End If

        ' Admin forms post to the admin page with PortalID, while public forms post to
        ' alumni.aspx. Both use DoAction=SaveAlumni.
        If fromAdmin = True Then
            myStringBlock.Send(component.startForm("/cwadmin/admalumni.aspx?DoAction=SaveAlumni&PortalID=" & component.intPortalID, "frmAlumni", "post", False))
        Else
            myStringBlock.Send(component.startForm("alumni.aspx?DoAction=SaveAlumni", "frmAlumni"))
        End If
        ' Round-trips the AlumniID so PUB_Alumni_Save updates the same record. If it is empty, the
        ' save takes a new ID.
        myStringBlock.Send(component.insHidden("AlumniID", component.Request("AlumniID", True)))
        If fromAdmin = True Then myStringBlock.Send(component.Filter_Inputs(GetModuleID))
        myStringBlock.Send(component.LangText("I would like to [ make your selections ]:", True))
        myStringBlock.Send("<br/><br/>")

        ' A box is pre-checked only when the stored value exactly matches the value that checkbox
        ' posts, for example "Join_Alumni" for JoinAlum.
        If tmpJoin = "Join_Alumni" Then tmpText = " checked=""checked"""
        If tmpNews = "Share_News" Then tmpTextone = " checked=""checked"""
        If tmpAlum = "Find_Alum" Then tmpTexttwo = " checked=""checked"""
        myStringBlock.Send(component.insCheckbox("JoinAlum", "Join_Alumni", tmpText) & " " & component.LangText("Join the Alumni Association", True) & "<br/>")
        myStringBlock.Send(component.insCheckbox("ShareNews", "Share_News", tmpTextone) & " " & component.LangText("Share Your News", True) & "<br/>")
        myStringBlock.Send(component.insCheckbox("FindAlum", "Find_Alum", tmpTexttwo) & " " & component.LangText("Find an Alumni", True) & "<br/><br/>")

        myStringBlock.Send(component.drawHeading("Complete the Following", True))
        myStringBlock.Send("<table width=""100%"" border=""0"" align=""center"">")
        myStringBlock.Send("<tr>")
        myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("First Name", True) & "</b></td>")
        myStringBlock.Send("<td width=""25%"">" & component.insTextbox("FirstName", "120", "50", tmpFirstname) & "</td>")
        myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("Last Name", True) & "</b></td>")
        myStringBlock.Send("<td width=""25%"">" & component.insTextbox("LastName", "120", "35", tmpLastname) & "</td>")
        myStringBlock.Send("</tr><tr>")
        myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("Maiden Name", True) & "</b></td>")
        myStringBlock.Send("<td width=""25%"">" & component.insTextbox("MaidenName", "120", "35", tmpMaiden) & "</td>")
        myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("Email Address", True) & "</b></td>")
        myStringBlock.Send("<td width=""25%"">" & component.insTextbox("EmailAddress", "120", "100", tmpEmail) & "</td>")
        myStringBlock.Send("</tr><tr>")
        myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("Occupation", True) & "</b></td>")
        myStringBlock.Send("<td width=""25%"">" & component.insTextbox("Occupation", "120", "35", tmpOccupation) & "</td>")
        myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("Employer", True) & "</b></td>")
        myStringBlock.Send("<td width=""25%"">" & component.insTextbox("Employer", "120", "35", tmpEmployer) & "</td>")
        myStringBlock.Send("</tr><tr>")
        myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("Last Attended", True) & "</b></td>")
        myStringBlock.Send("<td width=""25%"">" & component.insTextbox("LastAttended", "120", "35", tmpAttended) & "</td>")
        myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("Major / Certificate", True) & "</b></td>")
        myStringBlock.Send("<td width=""25%"">" & component.insTextbox("Major", "120", "35", tmpMajor) & "</td>")
        myStringBlock.Send("</tr><tr>")
        myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("Phone Number", True) & "</b></td>")
        myStringBlock.Send("<td width=""25%"">" & component.insTextbox("PhoneNumber", "120", "35", tmpPhone) & "</td>")
        myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("Street Address", True) & "</b></td>")
        myStringBlock.Send("<td width=""25%"">" & component.insTextbox("StreetAddress", "120", "100", tmpAddress) & "</td>")
        myStringBlock.Send("</tr><tr>")
        myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("City/Town", True) & "</b></td>")
        myStringBlock.Send("<td width=""25%"">" & component.insTextbox("City", "120", "35", tmpCity) & "</td>")
        myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("Postal Code", True) & "</b></td>")
        myStringBlock.Send("<td width=""25%"">" & component.insTextbox("ZipCode", "120", "35", tmpZip) & "</td>")
        myStringBlock.Send("</tr><tr>")
        ' State and County are hidden only when the module setup value is exactly "No"; any other
        ' value, including empty, shows them. Both columns stay in PUB_Alumni_Save's field list
        ' either way.
        If component.Setup(GetModuleID, "AlumniState") <> "No" Then
            myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("State/Province", True) & "</b></td>")
            myStringBlock.Send("<td width=""25%"">" & component.insTextbox("State", "120", "35", tmpState) & "</td>")
        End If
        If component.Setup(GetModuleID, "AlumniCounty") <> "No" Then
            myStringBlock.Send("<td width=""25%"" align=""right""><b>" & component.LangText("County", True) & "</b></td>")
            myStringBlock.Send("<td width=""25%"">" & component.insTextbox("County", "120", "35", tmpCounty) & "</td>")
        End If
        ' The row opened before the State and County cells is closed here, even when both are
        ' hidden and the row is empty.
        myStringBlock.Send("</tr></table>")

        myStringBlock.Send(component.drawHeading("Share Your News", True))
        myStringBlock.Send(component.LangText("This information will be included in the next Alumni Newsletter", True))
        myStringBlock.Send("<table width=""100%"" border=""0"" align=""center"">")
        myStringBlock.Send("<tr><td width=""50%""><b>" & component.LangText("News", True) & "</b><br/>")
        myStringBlock.Send(component.insTextarea("MyNews", "380", "70", tmpMyNews) & "</td>")
        myStringBlock.Send("<td width=""50%""><ul><li>" & component.LangText("Graduation", True) & "</li>")
        myStringBlock.Send("<li>" & component.LangText("New Job", True) & "</li>")
        myStringBlock.Send("<li>" & component.LangText("Promotion", True) & "</li>")
        myStringBlock.Send("<li>" & component.LangText("Wedding", True) & "</li>")
        myStringBlock.Send("<li>" & component.LangText("Birth", True) & "</li>")
        myStringBlock.Send("<li>" & component.LangText("Award", True) & "</li>")
        myStringBlock.Send("<li>" & component.LangText("Honor", True) & "</li>")
        myStringBlock.Send("<li>" & component.LangText("Lost & Found", True) & "</li>")
        myStringBlock.Send("<li>" & component.LangText("Other", True) & "</li></ul></td></tr></table>")

        myStringBlock.Send(component.drawHeading("Alumni Lost & Found [Optional ]", True) & "<br/>")
        myStringBlock.Send(component.LangText("This information will be included in the next Alumni Newsletter", True) & "<br/>")
        myStringBlock.Send(component.LangText("I am looking for", True) & "<br/>")
        myStringBlock.Send(component.LangText("First Name", True) & " " & component.insTextbox("FindFirstName", "120", "35", tmpFindFirst) & "<br/>")
        myStringBlock.Send(component.LangText("Last Name", True) & " (" & component.LangText("While Attending", True) & ") " & component.insTextbox("FindLastName", "120", "35", tmpFindLast) & "<br/>")
        myStringBlock.Send(component.LangText("Message to Alumni", True) & "<br/>" & component.insTextarea("MessageMember", "380", "70", tmpMemberMessage) & "<br/>")

        ' Cancel simply goes back in browser history, so nothing is posted.
        myStringBlock.Send("<p align=""center"">" & component.InsButton("Cancel", "javascript:history.back(1)", "", "") & " ")
        myStringBlock.Send(component.InsButton("Save", "javascript:Verify()", "", "") & "</p>")
        myStringBlock.Send(component.endForm)

        PUB_Alumni_Modify = myStringBlock.HTMLsource
    End Function

#End Region


    ''' <summary>
    ''' Sets the Approved flag on every AlumniID posted from the admin list's checkboxes. The value
    ''' is '1' when DoAction is "ApproveUsers" and '0' for any other DoAction.
    ''' </summary>
    Public Sub ADM_Alumni_Approve()
        Dim tmpValue() As String = Nothing
        ' Split of an empty request value yields one empty element, so the loop still runs once
        ' with an empty ID.
        tmpValue = Split(component.Request("AlumniID", True), ",")
        For i1 = 0 To UBound(tmpValue)
            ' DoAction is re-read on every pass, but it is the same request value each time, so
            ' all IDs get the same flag.
            If component.Request("DoAction", True) = "ApproveUsers" Then
                ' FixWord is applied to each split ID before it is placed in the UPDATE, the same
                ' handling PUB_Alumni_Modify uses for its lookup.
                control.ExecuteSQL(0, "UPDATE Alumni Set Approved='1' WHERE AlumniID='" & component.FixWord(tmpValue(i1)) & "'")
            Else
                control.ExecuteSQL(0, "UPDATE Alumni Set Approved='0' WHERE AlumniID='" & component.FixWord(tmpValue(i1)) & "'")
            End If
        Next
    End Sub

End Class
