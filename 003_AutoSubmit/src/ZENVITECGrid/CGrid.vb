Namespace ZENVITECGrid
''' <summary>
''' Shared helpers that bind a DataTable to a DataGrid through one table style built from the
''' CGrid column styles.
''' </summary>
Public Class CGrid

    Public Shared Sub ClearTableStyles(ByVal Grid As DataGrid)
        Grid.TableStyles.Clear()
    End Sub

    ''' <summary>
    ''' The style maps to the table by its name, so the columns added to it show for that table.
    ''' </summary>
    Public Shared Function GetTableStyle(ByVal Table As DataTable) As DataGridTableStyle
        Dim ts As New DataGridTableStyle
        ts.MappingName = Table.TableName
        Return ts
    End Function

    Public Shared Sub AddColumn(ByVal TableStyle As DataGridTableStyle, ByVal Column As DataGridColumnStyle)
        TableStyle.GridColumnStyles.Add(Column)
    End Sub

    Public Shared Sub AddRowToTable(ByVal Table As DataTable, ByVal Values() As Object)
        Table.Rows.Add(Values)
    End Sub

    Public Shared Sub SetGridStyle(ByVal Grid As DataGrid, ByVal Table As DataTable, ByVal TableStyle As DataGridTableStyle)
        Grid.TableStyles.Clear()
        Grid.TableStyles.Add(TableStyle)
        Grid.DataSource = Table
    End Sub

    ''' <summary>
    ''' Turns off the grid's empty new row by forbidding new rows on the view the form binds to.
    ''' </summary>
    Public Shared Sub DisableAddNew(ByVal Grid As DataGrid, ByVal Owner As Form)
        Dim cm As CurrencyManager = CType(Owner.BindingContext(Grid.DataSource, Grid.DataMember), CurrencyManager)
        CType(cm.List, DataView).AllowNew = False
    End Sub

End Class
End Namespace
