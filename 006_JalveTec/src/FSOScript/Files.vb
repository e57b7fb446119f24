Namespace FSOScript
    ''' <summary>
    ''' Typed list over CollectionBase: Add appends File objects in call order, and Item reads or
    ''' replaces by zero-based index, casting the stored object back to File.
    ''' </summary>
    Public Class Files : Inherits CollectionBase
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub Add(ByVal value As File)
            MyBase.List.Add(value)
        End Sub
        Default Public Property Item(ByVal index As Integer) As File
            Get
                Return CType(MyBase.List.Item(index), File)
            End Get
            Set(ByVal Value As File)
                MyBase.List.Item(index) = Value
            End Set
        End Property
    End Class
End Namespace
