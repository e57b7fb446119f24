Imports System
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace ZENVITECGrid

''' <summary>
''' A DataGrid check box column. TrueValue and FalseValue are the data values shown as checked and
''' unchecked.
''' </summary>
Public Class CGridCheckBoxStyle
    Inherits DataGridBoolColumn

    ' Constructors
    Sub New(ByVal MappingName As String)
        MyBase.New()
        Me.MappingName = MappingName
    End Sub

    ''' <summary>
    ''' NullValue is the data value for the null state. When AllowNull is False, the box toggles
    ''' only between true and false.
    ''' </summary>
    Sub New(ByVal MappingName As String, _
            ByVal Width As Integer, _
            ByVal Alignment As HorizontalAlignment, _
            ByVal [ReadOnly] As Boolean, _
            ByVal HeaderText As String, _
            ByVal NullText As String, _
            ByVal FalseValue As Object, _
            ByVal TrueValue As Object, _
            ByVal AllowNull As Boolean, _
            ByVal NullValue As Object)

        Me.New(MappingName)
        MyBase.Alignment = Alignment
        MyBase.Width = Width
        MyBase.ReadOnly = [ReadOnly]
        MyBase.HeaderText = HeaderText
        MyBase.FalseValue = FalseValue
        MyBase.TrueValue = TrueValue
        MyBase.NullText = NullText
        MyBase.NullValue = NullValue
        MyBase.AllowNull = AllowNull
    End Sub

    ''' <summary>
    ''' Mono's DataGridBoolColumn takes the stored cell for a Boolean and shows any other value as
    ''' FalseValue. The stored value is handed back as it is, so "Y" shows checked.
    ''' </summary>
    Protected Overrides Function GetColumnValueAtRow(ByVal source As CurrencyManager, ByVal rowNum As Integer) As Object
        Return Me.PropertyDescriptor.GetValue(source.List(rowNum))
    End Function

    ''' <summary>
    ''' Mono's DataGridBoolColumn stores TrueValue and FalseValue as a Boolean. The value is stored
    ''' as it is, so a ticked box keeps "Y" or "N".
    ''' </summary>
    Protected Overrides Sub SetColumnValueAtRow(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal value As Object)
        Me.PropertyDescriptor.SetValue(source.List(rowNum), value)
    End Sub

    ' Mono's grid commits its current cell (row 0) when the list is bound, before the column has
    ' edited it, and the column then stores the unchecked state there. Only an edited cell commits.
    Private editing As Boolean

    Protected Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As Rectangle, ByVal [readOnly] As Boolean, ByVal displayText As String, ByVal cellIsVisible As Boolean)
        editing = True
        MyBase.Edit(source, rowNum, bounds, [readOnly], displayText, cellIsVisible)
    End Sub

    Protected Overrides Function Commit(ByVal dataSource As CurrencyManager, ByVal rowNum As Integer) As Boolean
        If Not editing Then Return True
        editing = False
        Return MyBase.Commit(dataSource, rowNum)
    End Function

End Class
End Namespace
