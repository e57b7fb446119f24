Namespace FSOScript
    ''' <summary>
    ''' Typed list over CollectionBase for Folder objects: Add appends in call order, and Item reads
    ''' or replaces by zero-based index, casting the stored object back to Folder.
    ''' </summary>
    Public Class Folders : Inherits CollectionBase
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub Add(ByVal value As Folder)
            MyBase.List.Add(value)
        End Sub
        Default Public Property Item(ByVal index As Integer) As Folder
            Get
                Return CType(MyBase.List.Item(index), Folder)
            End Get
            Set(ByVal Value As Folder)
                MyBase.List.Item(index) = Value
            End Set
        End Property
    End Class
End Namespace
