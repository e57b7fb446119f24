' Represents a directory by its path plus two optional search patterns, one for files and one for
' subfolders, and reads or changes it on disk each time a member is used. Files and SubFolders
' list the directory at call time and wrap each entry through FileSystemObject.GetFile or
' GetFolder, so the returned collections are snapshots. Size uses the same file listing and
' pattern as Files. Path, Move and Rename move the directory on disk before updating m_path.
' CreateTextFile joins names onto the path with FileSystemObject.trimslash and directoryseparator.
Imports System.IO


Namespace FSOScript

    Public Class Folder
        Private m_path As String = ""
        ''' <summary>
        ''' An empty pattern means no filter. Otherwise it is passed to Directory.GetFiles by Files
        ''' and Size, and m_folderwildcard plays the same role for SubFolders.
        ''' </summary>
        Private m_filewildcard As String = ""

        Private m_folderwildcard As String = ""
        Friend Sub SetFolderPath(ByVal pathname As String)
            m_path = pathname
        End Sub

        Public ReadOnly Property Name() As String
            Get
                ' DirectoryInfo gives the last path segment, so C:\data\reports yields reports.
                Dim di As New DirectoryInfo(m_path)
                Return di.Name
            End Get
        End Property
        Public ReadOnly Property Size() As Double
            Get
                Try
                    Dim filelist() As String = Nothing
                    Dim filesObject As New Files()
                    Dim l As Double = 0
                    ' Only files directly in this folder that match the file pattern are counted;
                    ' subfolders are not walked.
                    If m_filewildcard = "" Then
                        filelist = Directory.GetFiles(m_path)
                    Else
                        filelist = Directory.GetFiles(m_path, m_filewildcard)
                    End If
                    Dim i As Integer
                    ' For an empty folder UBound is -1, so the loop never runs and Size is 0. Any
                    ' exception, such as a missing folder, also returns 0.
                    For i = LBound(filelist) To UBound(filelist)
                        Dim tmpfile As New File()
                        tmpfile = FileSystemObject.GetFile(filelist(i))
                        l += Val(FileLen(filelist(i)))
                    Next
                    Return l
                Catch ex As Exception
                    Return 0
                End Try

            End Get
        End Property
        Public Function CreateTextFile(ByVal FileName As String, Optional ByVal Overwrite As Boolean = True, Optional ByVal Unicode As Boolean = False) As TextStream
            'The mode to open the file with is ncstute from the Unicode PArameter, overwrite
            If Overwrite = False AndAlso System.IO.File.Exists(FileSystemObject.trimslash(m_path) & FileSystemObject.directoryseparator & FileName) = True Then
                Return Nothing
            End If

            Dim tststream As New TextStream()

            If Unicode = True Then
                tststream.Open(FileSystemObject.trimslash(m_path) & FileSystemObject.directoryseparator & FileName, IOMode.ForWriting, TriState.True, True)
            Else
                tststream.Open(FileSystemObject.trimslash(m_path) & FileSystemObject.directoryseparator & FileName, IOMode.ForWriting, TriState.False, True)

            End If
            Return tststream
        End Function
        Public Property Attributes() As FileAttribute
            Get
                ' File.GetAttributes also accepts a directory path, and its result is converted to
                ' the VB FileAttribute type.
                Return System.IO.File.GetAttributes(m_path)
            End Get
            Set(ByVal value As FileAttribute)
                System.IO.File.SetAttributes(m_path, value)
            End Set
        End Property

        Public Property DateCreated() As Date
            Get
                Return Directory.GetCreationTime(m_path)
            End Get
            Set(ByVal value As Date)
                Directory.SetCreationTime(m_path, value)
            End Set
        End Property

        Public Property DateLastAccessed() As Date
            Get
                Return Directory.GetLastAccessTime(m_path)
            End Get
            Set(ByVal value As Date)
                Directory.SetLastAccessTime(m_path, value)
            End Set
        End Property

        Public Property DateLastModified() As Date
            Get
                Return Directory.GetLastWriteTime(m_path)
            End Get
            Set(ByVal value As Date)
                Directory.SetLastWriteTime(m_path, value)
            End Set
        End Property

        ''' <summary>
        ''' Each read lists the folder again and returns a new Files collection. An empty folder
        ''' gives an empty collection, while a missing folder makes Directory.GetFiles throw.
        ''' </summary>
        Public ReadOnly Property Files() As Files
            Get
                Dim alltff() As String = Nothing
                Dim filesObject As New Files()
                If m_filewildcard = "" Then
                    alltff = Directory.GetFiles(m_path)
                Else
                    alltff = Directory.GetFiles(m_path, m_filewildcard)
                End If
                Dim i As Integer
                For i = LBound(alltff) To UBound(alltff)
                    Dim tmpfile As New File()
                    tmpfile = FileSystemObject.GetFile(alltff(i))
                    filesObject.Add(tmpfile)
                Next
                Return filesObject
            End Get

        End Property
        Public Property Path() As String
            Get
                Return m_path
            End Get
            Set(ByVal value As String)
                ' Setting Path moves the directory on disk, and m_path changes only if the move
                ' succeeds.
                Directory.Move(m_path, value)
                m_path = value
            End Set
        End Property


        Public Sub Copy(ByVal Destination As String)
            ' Files already at the destination are overwritten, since CopyFolder's OverWriteFiles
            ' defaults to True.
            FileSystemObject.CopyFolder(m_path, Destination)
        End Sub

        Public Sub Delete(Optional ByVal Force As Boolean = False)
            ' The folder goes with all it holds; Force also takes read-only files.
            If Force Then
                ' Normal replaces every attribute of each file in the whole tree, which lets the
                ' recursive delete below remove read-only files. The attributes of the folders
                ' themselves are left as they are.
                For Each f As String In Directory.GetFiles(m_path, "*", SearchOption.AllDirectories)
                    System.IO.File.SetAttributes(f, FileAttributes.Normal)
                Next
            End If
            Directory.Delete(m_path, True)
        End Sub

        Public Sub Move(ByVal Destination As String)
            ' Move and Rename make the same call with Destination as a full path, and m_path
            ' updates only after the move succeeds.
            Directory.Move(m_path, Destination)
            m_path = Destination
        End Sub

        Public Sub Rename(ByVal Destination As String)
            Directory.Move(m_path, Destination)
            m_path = Destination
        End Sub
        Public ReadOnly Property SubFolders() As Folders
            Get
                Dim alltff() As String = Nothing
                Dim foldersobject As New Folders()
                If m_folderwildcard = "" Then
                    alltff = Directory.GetDirectories(m_path)
                Else
                    alltff = Directory.GetDirectories(m_path, m_folderwildcard)
                End If

                Dim i As Integer
                For i = LBound(alltff) To UBound(alltff)
                    Dim tmpfolder As New Folder()
                    ' Subfolders are built with empty wildcards, so this folder's patterns are not
                    ' passed down to them.
                    tmpfolder = FileSystemObject.GetFolder(alltff(i), "", "")

                    foldersobject.Add(tmpfolder)
                Next

                Return foldersobject
            End Get
        End Property
        Public ReadOnly Property IsRootFolder() As Boolean
            Get
                ' Returns True when there is no parent, as for C:\. Otherwise the property ends
                ' without a Return and yields False, the Boolean default.
                If Directory.GetParent(m_path) Is Nothing = True Then Return True
            End Get
        End Property

        ''' <summary>
        ''' Patterns are read on each call of Files, Size and SubFolders, so a change applies to the
        ''' next listing.
        ''' </summary>
        Public Property Folderwildcard() As String
            Get
                Return m_folderwildcard
            End Get
            Set(ByVal value As String)
                m_folderwildcard = value

            End Set
        End Property

        Public Property Filewildcard() As String
            Get
                Return m_filewildcard
            End Get
            Set(ByVal value As String)
                m_filewildcard = value
            End Set
        End Property
    End Class
End Namespace
