Option Strict Off
Option Explicit On
Imports System.Web
Imports System.Data.SqlClient
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class clsMembers

    ''' <summary>
    ''' Every method here sends its reads and writes through this object's ExecuteSQL, and each call
    ''' returns a DataSet.
    ''' </summary>
    Private control As New clsDBOpen     'Database class
    ''' <summary>
    ''' This object supplies the request values, the form and table helpers and the language text
    ''' used by every method below.
    ''' </summary>
    Private component As New clsFunctions  'Shared functions Class    
    Const GetModuleID As Long = 0 'Module Global ModuleID value

#Region "*** Admin Section ***"
    ''' <summary>
    ''' Builds the member search filter form with Class, Key, optional Portal and Active dropdowns,
    ''' and returns it as an HTML string. The form posts back to admmembers.aspx for the current
    ''' portal, and each dropdown pre-selects whatever value the request already carries.
    ''' </summary>
    Public Function ADM_Members_Header() As String
        Dim sb As New StringBlock
        Dim dsData As New DataSet
        Dim dsPortals As New DataSet
        Dim drPortals, drClasses, drKeys As DataRow
        Dim strActive_Yes, strActive_No As String

        Dim strSQL As String
        strActive_Yes = ""
        strActive_No = ""
        strSQL = ""

        ' The form name SearchBy must match the Go button's script document.SearchBy.submit(), or
        ' the button does nothing.
        sb.Send(component.startForm("/cwadmin/admmembers.aspx?PortalID=" & component.intPortalID, "SearchBy"))
        ' These hidden fields echo the current list state, such as letter, sort order and search
        ' text, so applying a filter does not reset them.
        sb.Send(component.insHidden("Letter", component.Request("Letter")))
        sb.Send(component.insHidden("Order", component.Request("Order")))
        sb.Send(component.insHidden("OrderBy", component.Request("OrderBy")))
        sb.Send(component.insHidden("GoToUsername", component.Request("GoToUsername")))
        sb.Send(component.insHidden("SearchFor", component.Request("SearchFor")))
        sb.Send(component.insHidden("SearchIn", component.Request("SearchIn")))
        sb.Send("<table><tr>")
        sb.Send("<td>" & component.LangText("Class", True) & ":<br/><select name=""Class"" class=""Dropdown"">")
        sb.Send("<option value=""Any"">" & component.LangText("Any", True) & "</option>")

        'Select Classes
        strSQL = "SELECT ID, ClassName FROM AccessClasses ORDER BY ClassName"
        dsData = control.ExecuteSQL(DB.Read, strSQL)
        For Each drClasses In dsData.Tables(0).Rows
            ' Val turns both sides into numbers. Class=5 selects the row with ID 5. Class=Any or a
            ' missing value becomes 0, so no row is selected unless one has ID 0, and the browser
            ' shows the first option, Any.
            If Val(component.Request("Class")) = Val(component.openNull(drClasses("ID"))) Then
                sb.Send("<option value=""" & component.openNull(drClasses("ID")) & """ selected>" & component.openNull(drClasses("ClassName")) & "</option>")
            Else
                sb.Send("<option value=""" & component.openNull(drClasses("ID")) & """>" & component.openNull(drClasses("ClassName")) & "</option>")
            End If
        Next
        ' dsData is disposed here and then reused for the keys query.
        dsData.Dispose()
        sb.Send("</select></td>")

        sb.Send("<td>" & component.LangText("Key", True) & ":<br/><select name=""Key"" class=""Dropdown"">")
        sb.Send("<option value=""Any"">" & component.LangText("Any", True) & "</option>")

        'Select Keys
        strSQL = "SELECT ID, KeyName FROM AccessKeys ORDER BY KeyName"
        dsData = control.ExecuteSQL(DB.Read, strSQL)
        For Each drKeys In dsData.Tables(0).Rows
            If Val(component.Request("Key")) = Val(component.openNull(drKeys("ID"))) Then
                sb.Send("<option value=""" & component.openNull(drKeys("ID")) & """ selected>" & component.openNull(drKeys("KeyName")) & "</option>")
            Else
                sb.Send("<option value=""" & component.openNull(drKeys("ID")) & """>" & component.openNull(drKeys("KeyName")) & "</option>")
            End If
        Next
        dsData.Dispose()
        sb.Send("</select></td>")

        'If multiple portals, then display list
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            sb.Send("<td>" & component.LangText("Portal", True) & ":<br/><select name=""Portal"" class=""Dropdown"">")
            sb.Send("<option value=""Any"">" & component.LangText("Any", True) & "</option>")
            ' A plain string compare is used here because Val("Any") is also 0. With Val, choosing
            ' Any would wrongly mark Master Portal as selected.
            If component.Request("Portal") = "0" Then
                sb.Send("<option value=""0"" selected>" & component.LangText("Master Portal", True) & "</option>")
            Else
                sb.Send("<option value=""0"">" & component.LangText("Master Portal", True) & "</option>")
            End If
            strSQL = "SELECT PortalID, PortalTitle FROM Portals ORDER BY PortalTitle"
            dsPortals = control.ExecuteSQL(DB.Read, strSQL)
            For Each drPortals In dsPortals.Tables(0).Rows
                If Val(component.Request("Portal")) = Val(component.openNull(drPortals("PortalID"))) Then
                    sb.Send("<option value=""" & component.openNull(drPortals("PortalID")) & """ selected>" & component.openNull(drPortals("PortalTitle")) & "</option>")
                Else
                    sb.Send("<option value=""" & component.openNull(drPortals("PortalID")) & """>" & component.openNull(drPortals("PortalTitle")) & "</option>")
                End If
            Next
            dsPortals.Dispose()
            sb.Send("</select></td>")
        End If

        ' String compares mean Any or an empty value marks neither Yes nor No, so the browser
        ' falls back to the Any option.
        If component.Request("Active") = "1" Then
            strActive_Yes = " selected=""selected"""
        End If
        If component.Request("Active") = "0" Then
            strActive_No = " selected=""selected"""
        End If
        sb.Send("<td>" & component.LangText("Active", True) & ":<br/><select name=""Active"" class=""Dropdown"">")
        sb.Send("<option value=""Any"">" & component.LangText("Any", True) & "</option>")
        sb.Send("<option value=""1""" & strActive_Yes & ">" & component.LangText("Yes", True) & "</option>")
        sb.Send("<option value=""0""" & strActive_No & ">" & component.LangText("No", True) & "</option>")
        sb.Send("</select></td>")

        sb.Send("<td valign=""Bottom"">" & component.InsButton("Go", "javascript:document.SearchBy.submit()") & "</td>")
        sb.Send("</tr>")
        sb.Send("</table>")
        sb.Send(component.endForm())

        Return sb.HTMLsource
    End Function
    ''' <summary>
    ''' Builds the admin menu table, one row per admin page, with the second drawColumn argument
    ''' running 1 to 5. Each row opens its page for the current portal in a window named Detail, so
    ''' repeated clicks reuse that window.
    ''' </summary>
    Public Function ADM_Members_Contents() As String
        Dim sb As New StringBlock

        sb.Send(component.startTable())
        sb.Send(component.startRow())
        sb.Send(component.drawColumn(1, 1, component.LangText("Affiliate", True), False, "", 0, "javascript:window.open('/cwadmin/admaffiliate.aspx?PortalID=" & component.intPortalID & "','Detail')"))
        sb.Send(component.endRow())
        sb.Send(component.startRow())
        sb.Send(component.drawColumn(1, 2, component.LangText("Classes / Keys", True), False, "", 0, "javascript:window.open('/cwadmin/admclasses.aspx?PortalID=" & component.intPortalID & "','Detail')"))
        sb.Send(component.endRow())
        sb.Send(component.startRow())
        sb.Send(component.drawColumn(1, 3, component.LangText("Members", True), False, "", 0, "javascript:window.open('/cwadmin/admmembers.aspx?PortalID=" & component.intPortalID & "','Detail')"))
        sb.Send(component.endRow())
        sb.Send(component.startRow())
        sb.Send(component.drawColumn(1, 4, component.LangText("Newsletters", True), False, "", 0, "javascript:window.open('/cwadmin/admnewsletters.aspx?PortalID=" & component.intPortalID & "','Detail')"))
        sb.Send(component.endRow())
        sb.Send(component.startRow())
        sb.Send(component.drawColumn(1, 5, component.LangText("Orders", True), False, "", 0, "javascript:window.open('/cwadmin/adminvoices.aspx?PortalID=" & component.intPortalID & "','Detail')"))
        sb.Send(component.endRow())
        sb.Send(component.endTable())

        Return sb.HTMLsource
    End Function
    ''' <summary>
    ''' Looks up one member by the UserID request value and builds a vCard from that row. When the
    ''' member is found, the response is cleared and given a plain-text type and an attachment
    ''' header. The card lines are returned for the caller to write out. When no row matches,
    ''' nothing is sent to sb and the response headers are left untouched.
    ''' </summary>
    Public Function ADM_Members_Export_VCard() As String
        Dim sb As New StringBlock
        Dim dsData As New DataSet
        dsData = control.ExecuteSQL(DB.Read, "SELECT * FROM Members WHERE UserID='" & component.FixWord(component.Request("UserID")) & "'")
        If dsData.Tables(0).Rows.Count > 0 Then
            HttpContext.Current.Response.Clear()
            HttpContext.Current.Response.Buffer = True
            HttpContext.Current.Response.ContentType = "text/plain"
            ' The download name is first and last name plus .vcf, for example "Ann Lee.vcf".
            Dim strFileName As String = component.openNull(dsData.Tables(0).Rows(0)("FirstName")) & " " & component.openNull(dsData.Tables(0).Rows(0)("LastName")) & ".vcf"
            ' Two filename forms are sent. The quoted form swaps double quotes for apostrophes so
            ' the header's quoting stays intact. The filename* form carries the UTF-8 name
            ' percent-encoded. For Ann "Al" Lee this gives filename="Ann 'Al' Lee.vcf" and
            ' Ann%20%22Al%22%20Lee.vcf.
            HttpContext.Current.Response.AddHeader("content-disposition", "attachment;filename=""" & Replace(strFileName, """", "'") & """;filename*=UTF-8''" & System.Uri.EscapeDataString(strFileName))
            sb.Send("BEGIN:VCARD")
            ' The N property is family name then given name, separated by semicolons.
            sb.Send("N:" & component.openNull(dsData.Tables(0).Rows(0)("LastName")) & ";" & component.openNull(dsData.Tables(0).Rows(0)("FirstName")) & ";")
            sb.Send("FN: " & component.openNull(dsData.Tables(0).Rows(0)("FirstName")) & " " & component.openNull(dsData.Tables(0).Rows(0)("LastName")) & "")
            sb.Send("BDAY:" & component.openNull(dsData.Tables(0).Rows(0)("BirthDate")) & "")
            ' The fax, cell, work, ORG and TITLE entries are written with empty values; only the
            ' home phone is filled.
            sb.Send("TEL;FAX:")
            sb.Send("TEL;HOME:" & component.openNull(dsData.Tables(0).Rows(0)("PhoneNumber")) & "")
            sb.Send("TEL;CELL:")
            sb.Send("TEL;WORK:")
            sb.Send("EMAIL;INTERNET:" & component.openNull(dsData.Tables(0).Rows(0)("EmailAddress")) & "")
            ' In ADR the first two components, post office box and extended address, stay empty.
            ' They are followed by street, city, state, postal code and country.
            sb.Send("ADR;WORK:;;" & component.openNull(dsData.Tables(0).Rows(0)("StreetAddress")) & ";" & component.openNull(dsData.Tables(0).Rows(0)("City")) & ";" & component.openNull(dsData.Tables(0).Rows(0)("State")) & ";" & component.openNull(dsData.Tables(0).Rows(0)("ZipCode")) & ";" & component.openNull(dsData.Tables(0).Rows(0)("Country")) & "")
            sb.Send("ORG:;")
            sb.Send("TITLE:")
            sb.Send("END:VCARD")
        End If
        dsData.Dispose()
        Return sb.HTMLsource
    End Function
    ''' <summary>
    ''' Moves every comma-separated UserID into the class whose ID arrives in the ClassName field,
    ''' which the select in ADM_Members_Move_Class posts. Each user's AccessKeys is overwritten with
    ''' the class's KeyIDs, not merged with the old keys. If no class row matches, the keys are set
    ''' to an empty string.
    ''' </summary>
    Public Sub ADM_Members_Save_Class()
        Dim dsData As New DataSet
        Dim strUserIDs() As String
        Dim strCurrentKeySetup As String
        Dim intLoop As Integer
        strUserIDs = Nothing
        strCurrentKeySetup = ""
        dsData = control.ExecuteSQL(DB.Read, "SELECT * FROM AccessClasses WHERE ID='" & component.FixWord(component.Request("ClassName")) & "'")
        If dsData.Tables(0).Rows.Count > 0 Then
            strCurrentKeySetup = component.openNull(dsData.Tables(0).Rows(0)("KeyIDs"))
        End If
        dsData.Dispose()

        ' Split on an empty UserID still yields one empty element, so the loop runs once and
        ' issues an update for UserID ''.
        strUserIDs = Split(component.Request("UserID"), ",")
        For intLoop = 0 To UBound(strUserIDs)
            ' Any ID whose numeric value is 1 is skipped. "1" is left unchanged, while "12" or
            ' "21" are updated.
            If Val(strUserIDs(intLoop)) <> 1 Then
                control.ExecuteSQL(DB.Write, "UPDATE Members SET Accessclass='" & component.FixWord(component.Request("ClassName")) & "', AccessKeys='" & component.FixWord(strCurrentKeySetup) & "' WHERE UserID='" & component.FixWord(strUserIDs(intLoop)) & "'")
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds the move-to-class form posting to the given page under /cwadmin/. The hidden fields
    ''' carry the current list filters and the selected UserID list. DoAction=ClassChange tells the
    ''' target page what to do. Option values are class IDs, which ADM_Members_Save_Class reads from
    ''' the ClassName field.
    ''' </summary>
    Public Function ADM_Members_Move_Class(ByVal strPageName As String) As String
        Dim sb As New StringBlock
        Dim dsData As New DataSet
        Dim drClass As DataRow

        sb.Send(component.startForm("/cwadmin/" & strPageName, "frmMoveClass"))

        sb.Send(component.insHidden("Letter", component.Request("Letter")))
        sb.Send(component.insHidden("Class", component.Request("Class")))
        sb.Send(component.insHidden("Key", component.Request("Key")))
        sb.Send(component.insHidden("Portal", component.Request("Portal")))
        sb.Send(component.insHidden("Active", component.Request("Active")))
        sb.Send(component.insHidden("Order", component.Request("Order")))
        sb.Send(component.insHidden("OrderBy", component.Request("OrderBy")))
        sb.Send(component.insHidden("GoToUsername", component.Request("GoToUsername")))
        sb.Send(component.insHidden("SearchFor", component.Request("SearchFor")))
        sb.Send(component.insHidden("SearchIn", component.Request("SearchIn")))
        sb.Send(component.insHidden("UserID", component.Request("UserID")))

        sb.Send(component.insHidden("DoAction", "ClassChange"))

        sb.Send("<table width=""330"" border=""0"" align=""center"" class=""Table"">")
        sb.Send("<tr class=""TableHeader"">")
        sb.Send("<td colspan=""2"" align=""center""><b>" & component.LangText("Move Members to a Class", True) & "</b></td>")
        sb.Send("</tr><tr class=""TableBody1"">")
        sb.Send("<td width=""170""><b>" & component.LangText("Class Name", True) & "</b></td>")
        sb.Send("<td width=""160""><select name=""ClassName"" style=""width:160px"">")
        ' Every class is listed and none is pre-selected, so the first class by name is the
        ' default.
        dsData = control.ExecuteSQL(DB.Read, "SELECT * FROM AccessClasses ORDER BY ClassName")
        For Each drClass In dsData.Tables(0).Rows
            sb.Send("<option value=""" & component.openNull(drClass("ID")) & """>" & component.openNull(drClass("ClassName")) & "</option>")
        Next
        sb.Send("</select></td>")
        sb.Send("</tr><tr class=""TableBody1"">")
        sb.Send("<td colspan=""2"" align=""center"">")
        ' Cancel only steps back in browser history, so nothing is posted.
        sb.Send(component.InsButton("Cancel", "javascript:history.back(1)") & " ")
        sb.Send(component.InsButton("Move to Class", "javascript:document.frmMoveClass.submit()") & "</td>")
        sb.Send("</tr>")
        sb.Send("</table>")
        sb.Send(component.endForm())

        Return sb.HTMLsource
    End Function
    ''' <summary>
    ''' For each comma-separated UserID, this removes every copy of the KeyName value from the
    ''' member's AccessKeys and then appends it once at the end. A key is therefore never duplicated
    ''' and always ends up last. For example, AccessKeys "3,7,3" with KeyName "3" keeps "7," and
    ''' saves "7,3".
    ''' </summary>
    Public Sub ADM_Members_Save_Key()
        Dim dsMembers As New DataSet
        Dim intLoop, intBy As Integer
        Dim strUserIDs(), strAccessKeyNames(), strNewSetup As String
        Dim intUser As Long
        intBy = 0
        strUserIDs = Nothing
        strAccessKeyNames = Nothing
        strNewSetup = ""
        intUser = 0
        strUserIDs = Split(component.Request("UserID"), ",")
        For intLoop = 0 To UBound(strUserIDs)
            ' A UserID with no Members row is skipped without any write.
            dsMembers = control.ExecuteSQL(DB.Read, "SELECT ID, AccessKeys FROM Members WHERE UserID='" & component.FixWord(strUserIDs(intLoop)) & "'")
            If dsMembers.Tables(0).Rows.Count > 0 Then
                strNewSetup = ""
                ' When AccessKeys is empty, Split gives one empty item, which is kept. For KeyName
                ' "3" the saved value becomes ",3".
                strAccessKeyNames = Split(component.openNull(dsMembers.Tables(0).Rows(0)("AccessKeys")), ",")
                For intBy = 0 To UBound(strAccessKeyNames)
                    If strAccessKeyNames(intBy) <> component.Request("KeyName") Then
                        strNewSetup &= strAccessKeyNames(intBy)
                        strNewSetup &= ","
                    End If
                Next
                ' The appended KeyName passes through FixWord together with the kept keys, as one
                ' string.
                control.ExecuteSQL(DB.Write, "UPDATE Members SET AccessKeys='" & component.FixWord(strNewSetup & component.Request("KeyName")) & "' WHERE UserID='" & component.FixWord(strUserIDs(intLoop)) & "'")
            End If
        Next
    End Sub
#End Region

End Class
