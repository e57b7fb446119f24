' Scans the Members table for problem accounts and shows them in one admin form where selected
' members can be deleted. ADM_Member_Errors first handles a pending delete request and removes
' rows that have no username. It then makes three passes: invalid email or username characters,
' duplicate usernames, and duplicate email addresses. Each pass appends rows built by
' ADM_Members_Show_Row into its own StringBlock. One counter runs across all passes, numbering
' every row and deciding whether the form or a success message is shown. The form posts the
' checked UserID boxes back with the DoAction value that this function checks before scanning.
#Region " Namespaces "
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Web.HttpRequest
Imports System.Web.HttpResponse
Imports System.Data
Imports System.Math

#End Region

Public Class clsMemberErrors

#Region " Trend Public Class for Event "

    Dim control As New clsDBOpen
    Dim component As New clsFunctions

#End Region

#Region " Main Functions & Procedures "

    Private Const GetModuleID As Long = 0 'get module associated with this class
    Public Function ADM_Member_Errors() As String
        ' On Error Resume Next makes any runtime error skip its statement and carry on, so the
        ' page still renders from whatever was collected before and after the failing step.
        On Error Resume Next
        Dim html As New StringBlock
        Dim htmlInvalidEmail As New StringBlock
        Dim htmlInvalidCharacters As New StringBlock
        Dim htmlDuplicateUsername As New StringBlock
        Dim htmlDuplicateEmail As New StringBlock
        Dim dsMembers As New System.Data.DataSet
        Dim dsMembers2 As New System.Data.DataSet
        Dim dclsMembers As New clsMembers
        Dim drMember As DataRow
        Dim drMember2 As DataRow
        Dim drMember3 As DataRow
        Dim drMember4 As DataRow
        Dim drMember5 As DataRow

        ' intCount is shared by all four lists and rises once per emitted row. A member listed in
        ' two sections is therefore counted twice, and any value above zero means there is
        ' something to show.
        Dim intCount As Integer = 0
        Dim i As Integer
        Dim sqlW As String = ""
        Dim sqlWhere As String = ""
        Dim sValue As String = ""


        ' Login is required before any delete or query runs.
        component.RequireLogin("2")

        ' Submitting the form below sends DoAction=MemberErrorsDelete. The delete runs before the
        ' scan, so the lists built afterwards reflect its effect.
        If component.Request("DoAction") = "MemberErrorsDelete" Then dclsMembers.ADM_Members_Delete()

#If ReadOnlyMode = 1 Then
        html.Send(component.ShowUpdateError)
        Return html.HTMLsource
        Exit Function
#End If

        ' This WHERE clause is only a pre-filter on non-deleted members. Each returned row is
        ' tested again in code below and lands in a list only if one of those checks matches.
        sqlWhere &= " WHERE " & _
                    "((Username NOT LIKE '%~%' OR Username LIKE '%`%' OR Username LIKE '%@%' OR Username LIKE '%!%' OR Username LIKE '%#%' OR " & _
                    "Username LIKE '%$%' OR Username LIKE '%%%%' OR Username LIKE '%^%' OR Username LIKE '%&%' OR Username LIKE '%*%' OR " & _
                    "Username LIKE '%(%' OR Username LIKE '%)%' OR Username LIKE '%+%' OR Username LIKE '%=%' OR Username LIKE '%{%' OR " & _
                    "Username LIKE '%}%' OR Username LIKE '%|%' OR Username LIKE '%[%' OR Username LIKE '%]%' OR Username LIKE '%\%' OR " & _
                    "Username LIKE '%:%' OR Username LIKE '%""%' OR Username LIKE '%;%' OR Username LIKE '%''%' OR Username LIKE '%<%' OR " & _
                    "Username LIKE '%>%' OR Username LIKE '%?%' OR Username LIKE '%,%' OR Username LIKE '%/%') " & _
                    "OR " & _
                    "(EmailAddress NOT LIKE '%@%' AND EmailAddress NOT LIKE '%.%')" & _
                    ")" & _
                    " AND Deleted='0'"

        ' Rows with a NULL or empty Username are removed outright, not marked through Deleted,
        ' before any scanning, so they never reach the lists. Mode 0 is used here and the result
        ' is not read.
        control.ExecuteSQL(0, "DELETE FROM Members WHERE Username IS NULL OR UserName = ''")

        dsMembers = control.ExecuteSQL(1, "SELECT Username,EmailAddress,UserID,FirstName,LastName,Active,LastLogin,CreateDate FROM Members" & sqlWhere & " ORDER BY Username")

        For Each drMember In dsMembers.Tables(0).Rows

            ' The in-code test flags an address that lacks either an "@" or a "."; for example,
            ' "name@host" has no dot and is listed.
            If InStr(component.openNull(drMember("EmailAddress")), "@", CompareMethod.Text) = 0 Or _
                InStr(component.openNull(drMember("EmailAddress")), ".", CompareMethod.Text) = 0 Then

                intCount += 1

                htmlInvalidEmail.Send(ADM_Members_Show_Row(intCount, component.openNull(drMember("UserID")), component.openNull(drMember("Username")), component.openNull(drMember("FirstName")), component.openNull(drMember("LastName")), component.openNull(drMember("EmailAddress")), component.openNull(drMember("Active")), component.openNull(drMember("LastLogin")), component.openNull(drMember("CreateDate"))))

            End If

            ' A row can match both checks, and then it appears in both the email section and the
            ' username-characters section, with a separate count for each.
            If component.Check_Special_Characters(component.openNull(drMember("Username"))) = True Then

                intCount += 1

                htmlInvalidCharacters.Send(ADM_Members_Show_Row(intCount, component.openNull(drMember("UserID")), component.openNull(drMember("Username")), component.openNull(drMember("FirstName")), component.openNull(drMember("LastName")), component.openNull(drMember("EmailAddress")), component.openNull(drMember("Active")), component.openNull(drMember("LastLogin")), component.openNull(drMember("CreateDate"))))

            End If

        Next

        dsMembers.Dispose()
        dsMembers = Nothing

        ' Duplicate usernames are found in two steps. This grouped query returns each non-deleted
        ' username used more than once, and each name is then queried again to list every member
        ' who shares it. For example, a name held by three accounts gives one group row and three
        ' listed rows, raising intCount by 3.
        dsMembers = control.ExecuteSQL(1, "SELECT Username,Count(UserID) AS Total FROM Members WHERE Deleted='0' GROUP BY Username HAVING Count(*) > 1")

        For Each drMember2 In dsMembers.Tables(0).Rows

            'Duplicate username code

            dsMembers2 = control.ExecuteSQL(1, "SELECT Username,EmailAddress,UserID,FirstName,LastName,Active,LastLogin,CreateDate FROM Members WHERE Deleted='0' AND Username='" & component.FixWord(component.openNull(drMember2("Username"))) & "' ORDER BY Username,EmailAddress")

            ' Every account that shares the name is listed, ordered by email address, including
            ' the oldest one, so the admin chooses which accounts to delete.
            For Each drMember3 In dsMembers2.Tables(0).Rows

                intCount += 1

                htmlDuplicateUsername.Send(ADM_Members_Show_Row(intCount, component.openNull(drMember3("UserID")), component.openNull(drMember3("Username")), component.openNull(drMember3("FirstName")), component.openNull(drMember3("LastName")), component.openNull(drMember3("EmailAddress")), component.openNull(drMember3("Active")), component.openNull(drMember3("LastLogin")), component.openNull(drMember3("CreateDate"))))

            Next

            ' The inner DataSet is released for each group before the next name is queried.
            dsMembers2.Dispose()
            dsMembers2 = Nothing

        Next

        dsMembers.Dispose()
        dsMembers = Nothing


        ' Duplicate email addresses use the same two-step pattern, grouped on EmailAddress
        ' instead. An address shared by two accounts adds two rows.
        dsMembers = control.ExecuteSQL(1, "SELECT EmailAddress,Count(UserID) AS Total FROM Members WHERE Deleted='0' GROUP BY EmailAddress HAVING Count(*) > 1")

        For Each drMember4 In dsMembers.Tables(0).Rows

            'Duplicate email code

            dsMembers2 = control.ExecuteSQL(1, "SELECT Username,EmailAddress,UserID,FirstName,LastName,Active,LastLogin,CreateDate FROM Members WHERE Deleted='0' AND EmailAddress='" & component.FixWord(component.openNull(drMember4("EmailAddress"))) & "' ORDER BY Username,EmailAddress")

            For Each drMember5 In dsMembers2.Tables(0).Rows

                intCount += 1

                htmlDuplicateEmail.Send(ADM_Members_Show_Row(intCount, component.openNull(drMember5("UserID")), component.openNull(drMember5("Username")), component.openNull(drMember5("FirstName")), component.openNull(drMember5("LastName")), component.openNull(drMember5("EmailAddress")), component.openNull(drMember5("Active")), component.openNull(drMember5("LastLogin")), component.openNull(drMember5("CreateDate"))))

            Next

            dsMembers2.Dispose()
            dsMembers2 = Nothing

        Next

        dsMembers.Dispose()
        dsMembers = Nothing

        ' intCount is above zero only if at least one section received a row; otherwise the
        ' success message replaces the form.
        If intCount > 0 Then

            ' The form posts back to the member-errors page with DoAction=MemberErrorsDelete and
            ' the current portal ID, carrying the checked UserID boxes to the delete handler at
            ' the top of this function.
            html.Send(component.startForm("/cwadmin/admmembererrors.aspx?DoAction=MemberErrorsDelete&PortalID=" & component.intPortalID, "frmMembers", "post"))
            html.Send(component.startTable(0) )

            ' Sections are written in a fixed order, and each one only if its StringBlock received
            ' rows. Each header has seven cells matching the seven columns that
            ' ADM_Members_Show_Row emits, with the first left blank above the checkboxes.
            If htmlInvalidEmail.HTMLsource <> "" Then

                html.Send(component.drawTitleBar("Members with an Invalid Email Address", "7"))
                html.Send(component.startRow(0))
                html.Send(component.drawColumn(1, 0, "", True))
                html.Send(component.drawColumn(2, 0, "User Name", True))
                html.Send(component.drawColumn(3, 0, "Full Name", True))
                html.Send(component.drawColumn(4, 0, "Email Address", True))
                html.Send(component.drawColumn(5, 0, "Active", True))
                html.Send(component.drawColumn(6, 0, "Last Login", True))
                html.Send(component.drawColumn(7, 0, "Date Created", True))
                html.Send(component.endRow())
                html.Send(htmlInvalidEmail.HTMLsource)

            End If

            If htmlInvalidCharacters.HTMLsource <> "" Then

                html.Send(component.drawTitleBar("Members with Invalid Characters in Their Username", "7"))
                html.Send(component.startRow(0))
                html.Send(component.drawColumn(1, 0, "", True))
                html.Send(component.drawColumn(2, 0, "User Name", True))
                html.Send(component.drawColumn(3, 0, "Full Name", True))
                html.Send(component.drawColumn(4, 0, "Email Address", True))
                html.Send(component.drawColumn(5, 0, "Active", True))
                html.Send(component.drawColumn(6, 0, "Last Login", True))
                html.Send(component.drawColumn(7, 0, "Date Created", True))
                html.Send(component.endRow())
                html.Send(htmlInvalidCharacters.HTMLsource)

            End If

            If htmlDuplicateUsername.HTMLsource <> "" Then

                html.Send(component.drawTitleBar("Members with a Duplicate Username", "7"))
                html.Send(component.startRow(0))
                html.Send(component.drawColumn(1, 0, "", True))
                html.Send(component.drawColumn(2, 0, "User Name", True))
                html.Send(component.drawColumn(3, 0, "Full Name", True))
                html.Send(component.drawColumn(4, 0, "Email Address", True))
                html.Send(component.drawColumn(5, 0, "Active", True))
                html.Send(component.drawColumn(6, 0, "Last Login", True))
                html.Send(component.drawColumn(7, 0, "Date Created", True))
                html.Send(component.endRow())
                html.Send(htmlDuplicateUsername.HTMLsource)

            End If

            If htmlDuplicateEmail.HTMLsource <> "" Then

                html.Send(component.drawTitleBar("Members with a Duplicate Email Addresses", "7"))
                html.Send(component.startRow(0))
                html.Send(component.drawColumn(1, 0, "", True))
                html.Send(component.drawColumn(2, 0, "User Name", True))
                html.Send(component.drawColumn(3, 0, "Full Name", True))
                html.Send(component.drawColumn(4, 0, "Email Address", True))
                html.Send(component.drawColumn(5, 0, "Active", True))
                html.Send(component.drawColumn(6, 0, "Last Login", True))
                html.Send(component.drawColumn(7, 0, "Date Created", True))
                html.Send(component.endRow())
                html.Send(htmlDuplicateEmail.HTMLsource)

            End If

            html.Send(component.endTable() )
            ' The button submits frmMembers through JavaScript, and only boxes that are checked
            ' are posted.
            html.Send(component.InsButton("Delete Selected", "javascript:document.frmMembers.submit()"))
            html.Send(component.endForm())

        Else

            ' This message appears when no row reached any section, including when every query
            ' returned nothing.
            html.Send("<p align=""center""><b>" & component.LangText("Scan has been successfully completed without any errors.") & "</b></p>")

        End If

        Return html.HTMLsource

    End Function

    ''' <summary>
    ''' Builds one member row: a checkbox carrying the member's ID, then six cells that each link to
    ''' that member's edit page. Text values are HTML-encoded, and both dates go through Format_Date
    ''' mode 1. intRecordCount is narrowed to Integer with CType, which throws OverflowException for
    ''' values above Integer.MaxValue.
    ''' </summary>
    Public Function ADM_Members_Show_Row(ByVal intRecordCount As Long, ByVal sUserID As String, ByVal sUsername As String, ByVal sFirstName As String, ByVal sLastName As String, ByVal sEmail As String, ByVal sActive As String, ByVal sLastLogin As String, ByVal sCreateDate As String) As String

        Dim html As New StringBlock
        Dim sSubLink As String = ""

        ' UserID is URL-encoded so it stays a single query-string value inside the edit link.
        sSubLink = "/cwadmin/admmembers.aspx?DoAction=ModifyMember&UserID=" & clsEncoding.UrlEncode(sUserID) & "&PortalID=" & component.intPortalID

        html.Send(component.startRow(CType(intRecordCount, Integer)))
        ' Every row's checkbox has the same name, UserID, so checking several boxes sends several
        ' values in one post.
        html.Send(component.drawColumn(1, CType(intRecordCount, Integer), component.insCheckbox("UserID", sUserID)))
        html.Send(component.drawColumn(2, CType(intRecordCount, Integer), HttpUtility.HtmlEncode(sUsername),false,"",0,sSubLink))
        html.Send(component.drawColumn(3, CType(intRecordCount, Integer), HttpUtility.HtmlEncode(sFirstName & " " & sLastName),false,"",0,sSubLink))
        html.Send(component.drawColumn(4, CType(intRecordCount, Integer), HttpUtility.HtmlEncode(sEmail), False, "", 0, sSubLink))
        html.Send(component.drawColumn(5, CType(intRecordCount, Integer), HttpUtility.HtmlEncode(sActive),false,"",0,sSubLink))
        html.Send(component.drawColumn(6, CType(intRecordCount, Integer), component.Format_Date(sLastLogin, 1, 1), False, "", 0, sSubLink))
        html.Send(component.drawColumn(7, CType(intRecordCount, Integer), component.Format_Date(sCreateDate, 1, 1), False, "", 0, sSubLink))
        html.Send(component.endRow())

        Return html.HTMLsource

    End Function

#End Region


End Class
