' Represents one directory by its path and reads the disk afresh each time a property is read.
' File and subfolder listings use the wildcards set through GetFolder, where an empty wildcard
' means every entry, and they cover only the immediate level. Move, Rename and the Path setter
' relocate the directory on disk first and update the stored path only after that succeeds. A
' failed move therefore leaves the object pointing at the old location.
Imports System.IO

Namespace FSOScript
Public Class Folder
    Private m_path As String = ""
    Private m_filewildcard As String = ""
    Private m_folderwildcard As String = ""

    Friend Sub SetFolderPath(ByVal pathname As String)
        m_path = pathname
    End Sub
    Public ReadOnly Property Name() As String
        Get
            Dim dirinfo As New DirectoryInfo(m_path)

            Return dirinfo.Name

        End Get
    End Property
    Public ReadOnly Property Size() As Double
        Get
            Try
                Dim myret As Double
                Dim fs() As String = Nothing
                Dim calcfiles As New Files
                Dim mytotalbytes As Double = 0
                ' Only files directly in the folder that match the file wildcard count, and
                ' subfolders are excluded. Two files of 100 and 250 bytes give 350, and any
                ' exception, such as a missing folder, gives 0.
                If (m_filewildcard = "") Then
                    fs = Directory.GetFiles(m_path)
                Else
                    fs = Directory.GetFiles(m_path, m_filewildcard)
                End If

                ' For an empty listing UBound is -1, so the loop body never runs.
                For i As Integer = LBound(fs) To UBound(fs)

                    Dim myfile As New File
                    myfile = FileSystemObject.GetFile(fs(i))
                    mytotalbytes = mytotalbytes + Val(FileLen(fs(i)))

                Next
                myret = mytotalbytes
                Return myret
            Catch ex As Exception
                Return 0
            End Try


        End Get
    End Property
    Public Function CreateTextFile(ByVal FileName As String, Optional ByVal Overwrite As Boolean = True, Optional ByVal Unicode As Boolean = False) As TextStream

        ' The target is the folder path with one trailing separator trimmed, plus the separator
        ' and FileName, so m_path "C:\logs\" and "a.txt" give "C:\logs\a.txt".
        If ((Overwrite = False) AndAlso (System.IO.File.Exists(FileSystemObject.trimslash(m_path) & FileSystemObject.directoryseparator & FileName) = True)) Then
            Return Nothing
        End If

        Dim mystream As New TextStream

        If (Unicode = True) Then
            mystream.Open(FileSystemObject.trimslash(m_path) & FileSystemObject.directoryseparator & FileName, IOMode.ForWriting, TriState.True, True)
        Else
            mystream.Open(FileSystemObject.trimslash(m_path) & FileSystemObject.directoryseparator & FileName, IOMode.ForWriting, TriState.False, True)
        End If

        Return mystream
    End Function

    Public Property Attributes() As FileAttribute
        Get
            ' File.GetAttributes also reads directories, and the result includes the Directory
            ' bit, which has no name in FileAttribute.
            Return System.IO.File.GetAttributes(m_path)
        End Get
        Set(ByVal Value As FileAttribute)
            System.IO.File.SetAttributes(m_path, Value)
        End Set
    End Property
    Public Property DateCreated() As Date
        Get
            Return Directory.GetCreationTime(m_path)
        End Get
        Set(ByVal Value As Date)
            Directory.SetCreationTime(m_path, Value)
        End Set
    End Property
    Public Property DateLastAccessed() As Date
        Get
            Return Directory.GetLastAccessTime(m_path)
        End Get
        Set(ByVal Value As Date)
            Directory.SetLastAccessTime(m_path, Value)
        End Set
    End Property
    Public Property DateLastModified() As Date
        Get
            Return Directory.GetLastWriteTime(m_path)
        End Get
        Set(ByVal Value As Date)
            Directory.SetLastWriteTime(m_path, Value)
        End Set
    End Property
    Public ReadOnly Property Files() As Files
        Get
            Dim fs() As String = Nothing
            Dim myret As New Files
            If (m_filewildcard = "") Then
                fs = Directory.GetFiles(m_path)
            Else
                fs = Directory.GetFiles(m_path, m_filewildcard)
            End If

            For i As Integer = LBound(fs) To UBound(fs)

                Dim myfile As New File
                myfile = FileSystemObject.GetFile(fs(i))
                myret.Add(myfile)
            Next

            Return myret

        End Get
    End Property
    ''' <summary>
    ''' Setting Path moves the directory on disk rather than just pointing the object somewhere
    ''' else.
    ''' </summary>
    Public Property Path() As String
        Get
            Return m_path
        End Get
        Set(ByVal Value As String)
            Directory.Move(m_path, Value)
            m_path = Value
        End Set
    End Property
    Public Sub Copy(ByVal Destination As String)
        FileSystemObject.CopyFolder(m_path, Destination)
    End Sub
    Public Sub Delete(Optional ByVal Force As Boolean = False)
        If (Force = True) Then
            ' With Force, every file in the tree is reset to Normal attributes so that read-only
            ' files do not block the recursive delete.
            For Each f As String In Directory.GetFiles(m_path, "*", SearchOption.AllDirectories)
                System.IO.File.SetAttributes(f, FileAttributes.Normal)
            Next
        End If
        Directory.Delete(m_path, True)
    End Sub
    Public Sub Move(ByVal Destination As String)
        Directory.Move(m_path, Destination)
        m_path = Destination
    End Sub
    Public Sub Rename(ByVal Destination As String)
        Directory.Move(m_path, Destination)
        m_path = Destination
    End Sub
    Public ReadOnly Property SubFolders() As Folders
        Get
            Dim myret As New Folders
            Dim fs() As String = Nothing


            If (m_folderwildcard = "") Then
                fs = Directory.GetDirectories(m_path)
            Else
                fs = Directory.GetDirectories(m_path, m_folderwildcard)
            End If

            For i As Integer = LBound(fs) To UBound(fs)

                Dim mybfolder As New Folder
                ' Each child is built by GetFolder with empty wildcards, so it does not inherit
                ' this folder's wildcards.
                mybfolder = FileSystemObject.GetFolder(fs(i))
                myret.Add(mybfolder)
            Next

            Return myret

        End Get
    End Property
    Public ReadOnly Property IsRootFolder() As Boolean
        Get

            ' GetParent returns Nothing only for a root such as "C:\", and the Return Nothing
            ' below converts to False for a Boolean.
            If (Directory.GetParent(m_path) Is Nothing) Then
                Return True
            End If

            Return Nothing

        End Get
    End Property

    ''' <summary>
    ''' The value is passed as the search pattern to Directory.GetDirectories, and an empty string
    ''' lists all subfolders.
    ''' </summary>
    Public Property Folderwildcard() As String
        Set(ByVal Value As String)
            m_folderwildcard = Value
        End Set
        Get
            Return m_folderwildcard
        End Get
    End Property
    Public Property Filewildcard() As String
        Set(ByVal Value As String)
            m_filewildcard = Value
        End Set
        Get
            Return m_filewildcard
        End Get
    End Property
 
End Class
End Namespace
