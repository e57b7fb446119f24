''' <summary>
''' Typed list of File objects built on CollectionBase. Add appends to the end, and the indexer
''' casts each stored item back to File.
''' </summary>
Public Class Files
    Inherits CollectionBase

    Default Public Property Item(ByVal index As Integer) As File
        Get
            Return CType(List(index), File)
        End Get
        Set(ByVal Value As File)
            List(index) = Value
        End Set
    End Property

    Public Sub Add(ByVal value As File)
        List.Add(value)
    End Sub
End Class
