' Holds File objects in a zero-based list, with a typed indexer and Add that cast to and from
' File.
Namespace FSOScript
    Public Class Files
        Inherits CollectionBase

        Default Property Item(ByVal index As Integer) As File
            Get
                Return CType(Me.List(index), File)
            End Get
            Set(ByVal value As File)
                Me.List(index) = value
            End Set
        End Property

        Public Sub Add(ByVal value As File)
            Me.List.Add(value)
        End Sub

    End Class
End Namespace
