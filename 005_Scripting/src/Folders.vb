''' <summary>
''' Typed list of Folder objects built on CollectionBase. Add appends to the end, and the indexer
''' casts each stored item back to Folder.
''' </summary>
Public Class Folders
    Inherits CollectionBase

    Default Public Property Item(ByVal index As Integer) As Folder
        Get
            Return CType(List(index), Folder)
        End Get
        Set(ByVal Value As Folder)
            List(index) = Value
        End Set
    End Property

    Public Sub Add(ByVal value As Folder)
        List.Add(value)
    End Sub
End Class
