' Renders an admin page that lists recently logged errors as an HTML table. ADM_Log_Errors reads
' rows from the Activities table through the shared clsDBOpen instance. It builds the markup with
' clsFunctions helpers into a StringBlock and returns the accumulated HTML string.
#Region " Namespaces "
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Web.HttpRequest
Imports System.Web.HttpResponse
Imports System.Data
Imports System.Math

#End Region

Public Class clsLogErrors

#Region " Trend Public Class for Event "

    ''' <summary>
    ''' The method below uses both fields: control runs the SQL and returns DataSets, and component
    ''' supplies the table markup, date formatting and localized text.
    ''' </summary>
    Dim control As New clsDBOpen
    Dim component As New clsFunctions

#End Region

#Region " Main Functions & Procedures "

    Private Const GetModuleID As Long = 0 'get module associated with this class
    Public Function ADM_Log_Errors() As String
        Dim html As New StringBlock
        Dim dsErrors As New System.Data.DataSet
        Dim drError As DataRow
        Dim intCount As Integer = 0
        Dim SQL As String
        Dim i As Integer

#If ReadOnlyMode = 1 Then
        html.Send(component.ShowUpdateError)
        Return html.HTMLsource
        Exit Function
#End If
        ' Only the 50 newest activities of type ERROR are fetched, newest first, so older entries
        ' never appear on the page.
        dsErrors = control.ExecuteSQL(1, "SELECT TOP 50 * FROM Activities WHERE ActType='ERROR' ORDER BY DatePosted DESC")

        ' With no rows, the page shows one centered message instead of an empty table.
        If dsErrors.Tables(0).Rows.Count = 0 Then

            html.Send("<p align=""center""><b>" & component.LangText("No error messages found in the pass 90 days.") & "</b></p>")

        Else

            html.Send(component.startTable(0) )
            html.Send(component.drawTitleBar("Scan Logs for Errors", "2"))
            html.Send(component.startRow(0))
            html.Send(component.drawColumn(1, 0, "Date/Time",True))
            html.Send(component.drawColumn(2, 0, "Description", True))
            html.Send(component.endRow())

            For Each drError In dsErrors.Tables(0).Rows
                ' The header row uses 0 as its row index, and data rows are numbered from 1.
                intCount += 1

                html.Send(component.startRow(0))
                ' DatePosted is formatted twice, with Format_Date modes 1 and 4, and the two
                ' results are stacked in one cell with a line break.
                html.Send(component.drawColumn(1, intCount, component.Format_Date(component.openNull(drError("DatePosted")), 1, 1) & "<br/>" & component.Format_Date(component.openNull(drError("DatePosted")), 4, 1)))
                ' Description is HTML-encoded, so characters such as < and & display as text
                ' rather than being parsed as markup.
                html.Send(component.drawColumn(2, intCount, HttpUtility.HtmlEncode(component.openNull(drError("Description")))))
                html.Send(component.endRow())

            Next

            html.Send(component.endTable() )

        End If


        dsErrors.Dispose()
        dsErrors = Nothing

        Return html.HTMLsource

    End Function

#End Region


End Class
