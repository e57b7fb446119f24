Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Text.Encoding

Imports System.Web.UI.WebControls
Imports System.Data.SqlClient



Partial Public Class clsMembers


#Region " USER FUNCTIONS "
#Region "    Send Welcome Email "
    ' New member grid and layout functions

#Region " Admin Member Select "
    Public Function PUB_Members_Select() As String

        Dim oData As New StringBlock 'Place all content text
        Dim intLoop As Integer '   Loops for data objects
        Dim dsData As DataSet       'Data Sets
        Dim intPage As Integer
        Dim intTotalRows As Integer     '     Amount of rows in the dataset
        Dim intRecPerPage As Integer        '     Records per page, less one
        Dim intRow As Integer       ' Makes the amount of rows required
        Dim intStart As Integer     ' Starting value for the table
        Dim intEnd As Integer       ' End value for the table
        Dim intNavigator As Integer '   Makes any navigator require
        Dim strMember As String

        dsData = New DataSet()     '   Make the DataSet, prevents incorrect call

        intPage = 0     '   Prevent incorrect call
        intRecPerPage = 0       'Prevent incorrect call
        intRow = 0      'Prevent incorrect call
        intEnd = 0      'Prevent incorrect call

        intStart = 0        'Prevent incorrect call
        intTotalRows = 0        '  Prevent incorrect call
        intNavigator = 0        '  Prevent incorrect call

        strMember = ""

        Dim Keywords As String = ""

        ' NEW table design

        oData.Send("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
        oData.Send("<tr class=""TableTitle"">")
        oData.Send("<td>" & component.LangText("Select User", True) & "</td>")
        oData.Send("<td align=""right""><img align=""absmiddle"" style=""cursor:Pointer"" src=""" & component.GetDirValue("ImageDir", True) & "admin/close.gif"" onclick=""parent.document.getElementById('filterDropdown').innerHTML=''""></td>")
        oData.Send("</tr>")
        oData.Send("</table>")
        oData.Send("<br/>")

        If component.Request("Keywords", True) <> "" Then
            Keywords = " AND (Username LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR FirstName LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%' OR LastName LIKE '%" & component.FixWord(component.Request("Keywords", True)) & "%')"
        End If

        oData.Send(component.startForm("/cwadmin/admmembers.aspx?DoAction=SelectUser&PortalID=" & component.intPortalID, "frmSearch", "post", False, "", ""))
        oData.Send(component.LangText("Enter Keywords", True) & " ")
        oData.Send(component.insTextbox("Keywords", "150", "100", "", "Textbox", "", "", "", "", "") & " " & component.InsButton("Search", "javascript:document.frmSearch.submit()", "", "", "", "", "") & "<br/>")
        oData.Send(component.endForm())

        ' Get the records in the db into the dataSet
        dsData = control.ExecuteSQL(1, _
          "SELECT UserID,Username,FirstName,LastName " _
          & "FROM Members " _
          & "WHERE PortalID='" & component.intPortalID & "'" _
          & Keywords _
          & " AND Deleted='0' AND Active='1' ORDER BY Username")

        ' Is there any data to view?
        If dsData.Tables(0).Rows.Count = 0 Then
            ' no columns show

            oData.Send("<p class=""errorMsg"">" & component.LangText("No users were found.", True) & "</p>")
        Else
            ' Put data in frames

            ' Start a table and start a row before looping.
            '   -- each loop creates a new column.
            oData.Send(component.startTable(0))
            oData.Send(component.startRow(0, "", ""))

            ' Draw column titles in table.
            oData.Send(component.drawColumn(1, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
            oData.Send(component.drawColumn(2, 0, "Full Name", True, "", 0, "", "", "", "", True, "", "", ""))
            oData.Send(component.endRow())

            ' Number of total records - bottom
            intPage = Val(component.Request("Page", True))

            intRecPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1


            intTotalRows = dsData.Tables(0).Rows.Count      '   Gives total rows (amount of members)

            intNavigator = If(intRecPerPage > 0, Math.Round(intTotalRows / intRecPerPage), 0)

            If intTotalRows Mod 20 <> 0 Then
                intNavigator = intNavigator
            End If

            ' The rest of table layout
            If intPage <= 1 Then
                intStart = 0
                intPage = 1
            Else
                intStart = intPage * intRecPerPage - intRecPerPage + intPage - 1
            End If
            intEnd = intStart + intRecPerPage

            If intTotalRows < intEnd Then
                intEnd = intTotalRows - 1
            End If

            intRow = 1

            For intLoop = intStart To intEnd
                If dsData.Tables(0).Rows.Count = intLoop Then
                    Exit For
                End If
                intRow += 1
                strMember = "javascript:invApplyUser('" & component.openNull(dsData.Tables(0).Rows(intLoop).Item("UserID"), False) & "',unescape('" & clsEncoding.EscQuotes(component.openNull(dsData.Tables(0).Rows(intLoop).Item("Username"), False)) & "'))"
                oData.Send(component.startRow(intRow, "", ""))
                oData.Send(component.drawColumn(1, intRow, component.openNull(dsData.Tables(0).Rows(intLoop).Item("Username"), False), False, "", 0, strMember, "", "", "", True, "", "", ""))
                oData.Send(component.drawColumn(2, intRow, component.openNull(dsData.Tables(0).Rows(intLoop).Item("FirstName"), False) & " " & component.openNull(dsData.Tables(0).Rows(intLoop).Item("LastName"), False), False, "", 0, strMember, "", "", "", True, "", "", ""))
                oData.Send(component.endRow())
            Next
            oData.Send(component.endTable())
            oData.Send(component.PageList(intTotalRows, intRecPerPage, intPage, "/cwadmin/admmembers.aspx?DoAction=SelectUser&PortalID=" & component.intPortalID & "&", ""))

        End If
        ' get rid of the objects
        dsData.Dispose()

        Return oData.HTMLsource     '   Output page

    End Function
#End Region
#End Region

#Region " Profiles and Search functions "

#End Region

#End Region

End Class
