Namespace FSOScript

    ''' <summary>
    ''' Dictionary class that mirrors the VBscript dictionary class
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Dictionary


        'Only one member actually store the items inside the collection object
        Private mydic As New Collection()

        Public Property CompareMode() As Integer
            Get

            End Get
            Set(ByVal value As Integer)
                'Not implemented
            End Set
        End Property

        ''' <summary>
        ''' Adds a string item to the Dictionary
        ''' </summary>
        ''' <param name="keyname"></param>
        ''' <param name="itemdata"></param>
        ''' <remarks></remarks>
        Public Sub Add(ByVal keyname As String, ByVal itemdata As String)
            ' An empty key is ignored silently and nothing is stored.
            If keyname = "" Then Exit Sub

            Dim mystruct As struc_dicitem
            ' itemdata is a String, so values set through the default property arrive here
            ' converted to text.
            mystruct.Item = itemdata
            mystruct.Key = keyname

            'Check if the key exists
            If Me.ItemFromKey(keyname) Is Nothing = True Then
                ' The Collection is keyed by keyname with 1-based positions. Its key lookup
                ' ignores case, so "Key" and "key" are the same entry.
                mydic.Add(mystruct, keyname)
            Else
                'Delete the item. In this case, the behaviour of the vb dictionary is different
                mydic.Remove(keyname)
                mydic.Add(mystruct, keyname)
            End If
        End Sub

        ''' <summary>
        ''' Returns the number of items of the contained in the dictionary
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Count() As Integer
            'return the count of items in the dictionary
            Try
                Return mydic.Count
            Catch ex As Exception
                Return 0
            End Try

        End Function

        ''' <summary>
        ''' Determines whether a kewyname is in the dictionary
        ''' </summary>
        ''' <param name="keyname"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Exists(ByVal keyname As String) As Boolean
            If Me.ItemFromKey(keyname) Is Nothing = True Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Removes all the contents of the dictionary
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub RemoveAll()
            mydic = New Collection()
        End Sub

        ''' <summary>
        ''' Removes an item from the dictionary with the specified key
        ''' </summary>
        ''' <param name="key"></param>
        ''' <remarks></remarks>
        Public Sub Remove(ByVal key As String)
            If Not Me.ItemFromKey(key) Is Nothing Then mydic.Remove(key)

        End Sub

        ''' <summary>
        ''' Removes an item from the dictionary, given its index.
        ''' </summary>
        ''' <param name="index"></param>
        ''' <remarks></remarks>
        Public Sub Remove(ByVal index As Integer)
            If Not Me.ItemFromKey(index) Is Nothing Then mydic.Remove(index)

        End Sub

        ''' <summary>
        ''' Returns an item of type string given its key
        ''' </summary>
        ''' <param name="key"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public Property item(ByVal key As String) As Object
            Get
                If Me.ItemFromKey(key) Is Nothing = True Then
                    ' A missing key returns "", so a stored "" and an absent key look the same.
                    ' Exists tells them apart.
                    Return ""
                Else
                    Return mydic(key).item
                End If

            End Get
            Set(ByVal value As Object)
                'check if it exists

                Add(key, value)

            End Set
        End Property

        ''' <summary>
        ''' Returns item of type string given its index
        ''' </summary>
        ''' <param name="index"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public Property item(ByVal index As Integer) As Object
            Get
                ' The overload is chosen by argument type, so dic(1) reads position 1 while
                ' dic("1") looks up the key "1".
                If Me.ItemFromKey(index) Is Nothing = True Then
                    Return ""
                Else
                    Return mydic(index).item
                End If
            End Get
            Set(ByVal value As Object)

            End Set
        End Property

        ''' <summary>
        ''' Returns a key as a string given its indexoid
        ''' </summary>
        ''' <param name="keyname"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Key(ByVal keyname As String) As Object
            Get

                If Me.ItemFromKey(keyname) Is Nothing = True Then
                    Return ""
                Else
                    Return mydic(keyname).Key
                End If

            End Get
            Set(ByVal Value As Object)
                'Renames the key
                Dim mystruct As struc_dicitem

                If Me.ItemFromKey(keyname) Is Nothing = False Then
                    mystruct = CType(mydic(keyname), struc_dicitem)

                    'Remove the item
                    mydic.Remove(keyname)
                    ' The entry is re-added at the end under the new key Value with its old item,
                    ' so its index changes.
                    Me.Add(Value, mystruct.Item)

                End If


            End Set
        End Property

        ''' <summary>
        ''' Returns a key as a string given its indexoid
        ''' </summary>
        ''' <param name="index"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Key(ByVal index As Integer) As Object
            Get

                If Me.ItemFromKey(index) Is Nothing = True Then
                    Return ""
                Else
                    Return mydic(index).key
                End If
            End Get
            Set(ByVal Value As Object)
                'Nothing here

            End Set
        End Property

        ''' <summary>
        ''' Returns an array containing all the items in the dictionary
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function items() As String()
            ' For an empty dictionary this declares an array with upper bound -1, which is empty.
            ' With 3 entries, positions 1 to 3 fill slots 0 to 2.
            Dim keysstack(mydic.Count - 1) As String

            Dim myitem As Object

            For i = 1 To mydic.Count
                keysstack(i - 1) = mydic(i).item
            Next
            Return keysstack
        End Function

        ''' <summary>
        ''' Returns an array containing all the keys in the dictioary
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function keys() As String()
            Dim keysstack(mydic.Count - 1) As String

            Dim myitem As Object

            For i = 1 To mydic.Count
                keysstack(i - 1) = mydic(i).key
            Next
            Return keysstack
        End Function

        Private Function ItemFromKey(ByVal keyname As String) As Object
            Dim mystruct As Object
            Try
                ' Collection throws for a missing key or an out-of-range index, and that becomes
                ' Nothing. A found entry is a boxed structure, never Nothing, so Nothing here
                ' always means absent.
                mystruct = mydic(keyname)
            Catch ex As Exception
                mystruct = Nothing
            End Try
            Return mystruct
        End Function

        Private Function ItemFromKey(ByVal index As Integer) As Object
            Dim mystruct As Object
            Try
                mystruct = mydic(index)
            Catch ex As Exception
                mystruct = Nothing
            End Try
            Return mystruct
        End Function

        Private Structure struc_dicitem
            Public Item As Object
            Public Key As Object
        End Structure

    End Class
End Namespace
