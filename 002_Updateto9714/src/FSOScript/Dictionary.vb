' A string-keyed store built on a VB Collection of struc_dicitem pairs, so each entry carries its
' own key and can be read by key or by 1-based position. Every lookup first goes through
' ItemFromKey, which turns the Collection's exception for a missing key or index into Nothing. The
' public members then return an empty string or do nothing instead of throwing. Add replaces an
' existing key by removing and re-adding it, which moves that entry to the end of the order seen
' by keys, items and the index overloads.
Namespace FSOScript
Public Class Dictionary
    Private mydic As Collection

    Public Sub New()
        mydic = New Collection
    End Sub

    Public Property CompareMode() As Integer
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' An empty key is ignored without error. Re-adding an existing key appends it again: with keys
    ''' a, b in order, Add("a", "x") leaves the order b, a.
    ''' </summary>
    Public Sub Add(ByVal keyname As String, ByVal itemdata As String)
        If (keyname = "") Then
            Return
        End If

        Dim myitem As struc_dicitem
        myitem.Item = itemdata
        myitem.Key = keyname

        If (ItemFromKey(keyname) Is Nothing) Then
            mydic.Add(myitem, keyname)
        Else
            mydic.Remove(keyname)
            mydic.Add(myitem, keyname)
        End If
    End Sub

    Public Function Count() As Integer
        Try
            Return mydic.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function Exists(ByVal keyname As String) As Boolean
        If (ItemFromKey(keyname) Is Nothing) Then
            Return False
        End If
        Return True
    End Function

    Public Sub RemoveAll()
        mydic = New Collection
    End Sub

    Public Sub Remove(ByVal key As String)
        If (ItemFromKey(key) IsNot Nothing) Then
            mydic.Remove(key)
        End If
    End Sub

    Public Sub Remove(ByVal index As Integer)
        If (ItemFromKey(index) IsNot Nothing) Then
            mydic.Remove(index)
        End If
    End Sub

    Default Public Property Item(ByVal key As String) As Object
        Get
            If (ItemFromKey(key) Is Nothing) Then
                Return ""
            End If
            Return mydic(key).item
        End Get
        Set(ByVal value As Object)
            Add(key, CStr(value))
        End Set
    End Property

    Default Public Property Item(ByVal index As Integer) As Object
        Get
            If (ItemFromKey(index) Is Nothing) Then
                Return ""
            End If
            Return mydic(index).item
        End Get
        Set(ByVal value As Object)
        End Set
    End Property

    Public Property Key(ByVal keyname As String) As Object
        Get
            If (ItemFromKey(keyname) Is Nothing) Then
                Return ""
            End If
            Return mydic(keyname).Key
        End Get
        Set(ByVal Value As Object)
            ' Renaming removes the entry and adds it under the new key through Add, so it moves to
            ' the end and replaces any entry that already holds the new key.
            Dim myitem As struc_dicitem
            If (ItemFromKey(keyname) IsNot Nothing) Then
                myitem = CType(mydic(keyname), struc_dicitem)
                mydic.Remove(keyname)
                Add(CStr(Value), CStr(myitem.Item))
            End If
        End Set
    End Property

    Public Property Key(ByVal index As Integer) As Object
        Get
            If (ItemFromKey(index) Is Nothing) Then
                Return ""
            End If
            Return mydic(index).key
        End Get
        Set(ByVal Value As Object)
        End Set
    End Property

    Public Function items() As String()
        ' The Collection is 1-based and the array is 0-based. With no entries the upper bound is
        ' -1, which gives an empty array; keys below works the same way.
        Dim myret(mydic.Count - 1) As String
        For i As Integer = 1 To mydic.Count
            myret(i - 1) = CStr(mydic(i).item)
        Next
        Return myret
    End Function

    Public Function keys() As String()
        Dim myret(mydic.Count - 1) As String
        For i As Integer = 1 To mydic.Count
            myret(i - 1) = CStr(mydic(i).key)
        Next
        Return myret
    End Function

    ''' <summary>
    ''' Looking up a missing key throws inside the Collection, and the catch maps that to Nothing. A
    ''' found entry is a boxed structure, so it is never Nothing.
    ''' </summary>
    Private Function ItemFromKey(ByVal keyname As String) As Object
        Try
            Return mydic(keyname)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function ItemFromKey(ByVal index As Integer) As Object
        Try
            Return mydic(index)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Structure struc_dicitem
        Public Item As Object
        Public Key As Object
    End Structure
End Class
End Namespace
