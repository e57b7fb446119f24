' Keeps string keys and items in a VB Collection. Each pair is stored as a boxed struc_dicitem
' under its own key, so both the key text and the item can be read back. Lookups by key or by
' 1-based position go through ItemFromKey, which turns a failed Collection lookup into Nothing.
' Add is the single writer, and both the Item setter and the Key setter route through it.
Namespace FSOScript
Public Class Dictionary
    Private Structure struc_dicitem
        Public Item As Object
        Public Key As Object
    End Structure

    ''' <summary>
    ''' Insertion order is the Collection's order, so items() and keys() list pairs in the order
    ''' they were last added, and integer indexes are 1-based.
    ''' </summary>
    Private mydic As New Collection

    Public Property CompareMode() As Integer
        Get

        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Public Sub Add(ByVal keyname As String, ByVal itemdata As String)
        Dim tmp As struc_dicitem

        If keyname = "" Then Exit Sub
        tmp.Item = itemdata
        tmp.Key = keyname
        ' Collection keys match case-insensitively. Replacing is a remove followed by an add,
        ' which moves the key to the end: with keys a, b, c, adding a again gives the order b, c,
        ' a.
        If Me.ItemFromKey(keyname) Is Nothing Then
            mydic.Add(tmp, keyname)
        Else 'key must be unnique
            mydic.Remove(keyname)
            mydic.Add(tmp, keyname)

        End If
    End Sub

    Public Function Count() As Integer

        Try
            Return mydic.Count
        Catch
            Return 0
        End Try
    End Function

    Public Function Exists(ByVal keyname As String) As Boolean
        If Me.ItemFromKey(keyname) Is Nothing Then Return False
        Return True
    End Function

    Public Sub RemoveAll()
        mydic = New Collection
    End Sub

    Public Sub Remove(ByVal key As String)

        If Me.ItemFromKey(key) Is Nothing Then Exit Sub
        mydic.Remove(key)

    End Sub

    Public Sub Remove(ByVal index As Integer)

        If Me.ItemFromKey(index) Is Nothing Then Exit Sub
        mydic.Remove(index)
    End Sub


    Default Public Property Item(ByVal key As String) As Object
        Get
            ' A missing key yields an empty string, not Nothing, so use Exists to tell a missing
            ' key from an item stored as "".
            If Me.ItemFromKey(key) Is Nothing Then Return ""
            Return mydic(key).item
        End Get
        Set(ByVal Value As Object)
            Me.Add(key, Value)
        End Set

    End Property

    Default Public Property Item(ByVal index As Integer) As Object
        Get
            If Me.ItemFromKey(index) Is Nothing Then Return ""
            Return mydic(index).item
        End Get
        Set(ByVal Value As Object)

        End Set
    End Property


    Public Property Key(ByVal keyname As String) As Object
        Get
            If Me.ItemFromKey(keyname) Is Nothing Then Return ""
            Return mydic(keyname).Key
        End Get
        Set(ByVal Value As Object)
            If Not ItemFromKey(keyname) Is Nothing Then
                ' The pair is re-added under the new key through Add, so it moves to the end of
                ' the order and replaces any pair already holding that key.
                Dim tmp As struc_dicitem = mydic(keyname)
                Me.mydic.Remove(keyname)
                Me.Add(Value, tmp.Item)
            End If
        End Set

    End Property

    Public Property Key(ByVal index As Integer) As Object
        Get
            If Me.ItemFromKey(index) Is Nothing Then Return ""
            Return mydic(index).key
        End Get
        Set(ByVal Value As Object)

        End Set
    End Property


    Public Function items() As String()
        Dim x As Integer
        ' With an empty collection the bound is -1, which gives a zero-length array and a loop
        ' that never runs.
        Dim r(mydic.Count - 1) As String

        For x = 1 To mydic.Count

            r(x - 1) = mydic(x).item

        Next

        Return r


    End Function

    Public Function keys() As String()
        Dim x As Integer
        Dim r(mydic.Count - 1) As String

        For x = 1 To mydic.Count

            r(x - 1) = mydic(x).Key

        Next

        Return r


    End Function

    Private Function ItemFromKey(ByVal keyname As String) As Object
        Try
            ' The Collection throws when the key is absent. Stored entries are boxed structures,
            ' so Nothing here means not found.
            Return mydic(keyname)
        Catch
            Return Nothing
        End Try
    End Function

    Private Function ItemFromKey(ByVal index As Integer) As Object
        Try
            Return mydic(index)
        Catch
            Return Nothing
        End Try
    End Function


End Class
End Namespace
