Option Strict On
Imports Microsoft.VisualBasic
Imports System.Data
Public Class clsDataSync

    ''' <summary>
    ''' Both helpers are created with the instance and shared by all three methods: control runs the
    ''' queries and component reads request values and formats field values.
    ''' </summary>
    Dim control As clsDBOpen = New clsDBOpen
    Dim component As clsFunctions = New clsFunctions


    ''' <summary>
    ''' Entry point: checks the Username and Password request values against an active member with
    ''' AccessClass 2, and runs the export chosen by DoAction only when that check passes. The text
    ''' returned is either an error document or the output of one export method, which writes its
    ''' own XML declaration.
    ''' </summary>
    Function PUB_DataSync_Main() As String

        Dim strReturn As String
        Dim ds As DataSet = New DataSet
        Dim strXML As StringBlock = New StringBlock

        ' Only whether a row comes back matters here; the selected UserID is not read.
        ds = control.ExecuteSQL(1, "SELECT UserID FROM Members WHERE Username='" & component.FixWord(component.Request("Username", True)) & "' AND Password='" & component.FixWord(component.Request("Password", True)) & "' AND AccessClass='2' AND Active='1'")
        If ds.Tables(0).Rows.Count = 0 Then
            strXML.Send("<?xml version=""1.0""?>")
            strXML.Send("<error>")
            strXML.Send("<description>You must enter a valid administrator username and password to do a DataSync.</description>")
            strXML.Send("</error>")

            strReturn = strXML.HTMLsource
            Return strReturn
        End If
        ds.Dispose()

        ' A DoAction other than these two sends nothing after a successful check, so the result is
        ' whatever HTMLsource yields for an empty block.
        Select Case component.Request("DoAction", True)
            Case "GroupLists" : strXML.Send(PUB_Return_GroupLists())
            Case "GroupListUsers" : strXML.Send(PUB_Return_GroupLists_Members(component.Request("ListID", True)))
        End Select

        strReturn = strXML.HTMLsource

        Return strReturn

    End Function


    ''' <summary>
    ''' Lists every group list, sorted by name, as a totalrecords count followed by one numbered
    ''' record element per row.
    ''' </summary>
    Function PUB_Return_GroupLists() As String

        Dim strReturn As String
        Dim ds As DataSet = New DataSet
        Dim dr As DataRow
        Dim intCounter As Integer = 0
        Dim strXML As StringBlock = New StringBlock
        strXML.Send("<?xml version=""1.0""?>")

        ds = control.ExecuteSQL(1, "SELECT * FROM GroupLists ORDER BY ListName")

        strXML.Send("<totalrecords>" & ds.Tables(0).Rows.Count & "</totalrecords>")

        For Each dr In ds.Tables(0).Rows
            ' The counter becomes part of the tag name, so three rows produce record1, record2 and
            ' record3 with totalrecords 3.
            intCounter = intCounter + 1
            strXML.Send("<record" & intCounter & ">")
            strXML.Send("<listid>" & component.openNull(dr("ListID"), False) & "</listid>")
            strXML.Send("<listname>" & component.openNull(dr("ListName"), False) & "</listname>")
            strXML.Send("</record" & intCounter & ">")
        Next

        ds.Dispose()

        strReturn = strXML.HTMLsource

        Return strReturn

    End Function




    ''' <summary>
    ''' Returns the members of one list by joining GroupListsUsers to Members on UserID, filtered by
    ''' sListID and sorted by username, in the same numbered-record layout as the group list export.
    ''' </summary>
    Function PUB_Return_GroupLists_Members(ByVal sListID As String) As String

        Dim strReturn As String
        Dim ds As DataSet = New DataSet
        Dim dr As DataRow
        Dim intCounter As Integer = 0
        Dim strXML As StringBlock = New StringBlock
        strXML.Send("<?xml version=""1.0""?>")

        ds = control.ExecuteSQL(1, "SELECT M.* FROM GroupListsUsers AS GL,Members AS M WHERE GL.UserID=M.UserID AND GL.ListID='" & component.FixWord(sListID) & "' ORDER BY M.Username")

        strXML.Send("<totalrecords>" & ds.Tables(0).Rows.Count & "</totalrecords>")

        For Each dr In ds.Tables(0).Rows
            intCounter = intCounter + 1
            strXML.Send("<record" & intCounter & ">")
            strXML.Send("<userid>" & component.openNull(dr("UserID"), False) & "</userid>")
            strXML.Send("<username>" & component.openNull(dr("Username"), False) & "</username>")
            ' fullname is FirstName and LastName joined by one space, so the space is written even
            ' when either part is empty.
            strXML.Send("<fullname>" & component.openNull(dr("FirstName"), False) & " " & component.openNull(dr("LastName"), False) & "</fullname>")
            strXML.Send("<email>" & component.openNull(dr("EmailAddress"), False) & "</email>")
            strXML.Send("<phone>" & component.openNull(dr("PhoneNumber"), False) & "</phone>")
            strXML.Send("<street>" & component.openNull(dr("StreetAddress"), False) & "</street>")
            strXML.Send("<city>" & component.openNull(dr("City"), False) & "</city>")
            strXML.Send("<state>" & component.openNull(dr("State"), False) & "</state>")
            strXML.Send("<zip>" & component.openNull(dr("ZipCode"), False) & "</zip>")
            strXML.Send("<country>" & component.openNull(dr("Country"), False) & "</country>")
            strXML.Send("</record" & intCounter & ">")
        Next

        ds.Dispose()

        strReturn = strXML.HTMLsource

        Return strReturn

    End Function


End Class
