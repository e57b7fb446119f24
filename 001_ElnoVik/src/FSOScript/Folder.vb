' Wraps one directory path and exposes its name, dates, attributes, size, files and subfolders by
' handing m_path to System.IO each time a member is read. FileSystemObject.GetFolder creates
' instances and sets the path and the two wildcard filters; an empty filter means no filter. Files
' and SubFolders build fresh File and Folder objects through FileSystemObject.GetFile and
' GetFolder on every read, so the lists reflect the disk at that moment. The Path setter is the
' member here that changes m_path; Move and Rename leave it on the old location.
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
            Dim dir As New DirectoryInfo(m_path)

            Return dir.Name
        End Get
    End Property

    ''' <summary>
    ''' Sums the lengths of the files directly in this folder that match m_filewildcard, without
    ''' including subfolders.
    ''' </summary>
    Public ReadOnly Property Size() As Double
        Get
            Dim f(), i As Integer
            Dim total As Double

            Try
                Dim strfiles() As String = Nothing

                Dim fiu As New Files, fi As File

                total = 0

                If m_filewildcard = "" Then
                    strfiles = Directory.GetFiles(m_path)

                Else
                    strfiles = Directory.GetFiles(m_path, m_filewildcard)

                End If

                ' An empty folder gives UBound -1, so the loop does not run and the size is 0. Two
                ' files of 100 and 250 bytes give 350.
                For i = LBound(strfiles) To UBound(strfiles)
                    fi = New File
                    fi = FileSystemObject.GetFile(strfiles(i))
                    total = total + Val(FileLen(strfiles(i)))
                Next i
                Return total


            Catch ex As Exception
                ' Any failure, such as a missing folder, reports 0 instead of raising.
                Return 0
            End Try

        End Get
    End Property


    Public Function CreateTextFile(ByVal FileName As String, _
   Optional ByVal Overwrite As Boolean = True, _
   Optional ByVal Unicode As Boolean = False) As TextStream

        If Not Overwrite Then
            ' trimslash stops a doubled separator: m_path C:\data\ with a.txt gives C:\data\a.txt,
            ' the same file the branches below open.
            If System.IO.File.Exists(FileSystemObject.trimslash(m_path) & FileSystemObject.directoryseparator & FileName) Then Return Nothing
        End If


        Dim tmp As New TextStream

        ' As in FileSystemObject.CreateTextFile, Unicode selects TriState.True.
        If Unicode Then
            tmp.Open(FileSystemObject.trimslash(m_path) & FileSystemObject.directoryseparator & FileName, IOMode.ForWriting, TriState.True, True)
        Else
            tmp.Open(FileSystemObject.trimslash(m_path) & FileSystemObject.directoryseparator & FileName, IOMode.ForWriting, TriState.False, True)
        End If
        Return tmp

    End Function


    Public Property Attributes() As FileAttribute
        Get
            Return CType(System.IO.File.GetAttributes(m_path), FileAttribute)
        End Get
        Set(ByVal value As FileAttribute)
            System.IO.File.SetAttributes(m_path, CType(value, System.IO.FileAttributes))
        End Set
    End Property

    Public Property DateCreated() As Date
        Get

            Return System.IO.Directory.GetCreationTime(m_path)

        End Get
        Set(ByVal value As Date)

            Directory.SetCreationTime(m_path, value)

        End Set
    End Property

    Public Property DateLastAccessed() As Date
        Get
            Return System.IO.Directory.GetLastAccessTime(m_path)

        End Get
        Set(ByVal value As Date)
            Directory.SetLastAccessTime(m_path, value)
        End Set
    End Property

    Public Property DateLastModified() As Date
        Get
            Return System.IO.Directory.GetLastWriteTime(m_path)
        End Get
        Set(ByVal value As Date)
            Directory.SetLastWriteTime(m_path, value)

        End Set
    End Property

    Public ReadOnly Property Files() As Files
        Get
            Dim strfiles() As String = Nothing

            Dim fiu As New Files, fi As File
            Dim i As Integer

            If m_filewildcard = "" Then
                strfiles = Directory.GetFiles(m_path)
            Else
                ' The wildcard is a GetFiles search pattern such as *.txt, and it applies to this
                ' folder only.
                strfiles = Directory.GetFiles(m_path, m_filewildcard)
            End If

            For i = LBound(strfiles) To UBound(strfiles)
                fi = New File
                fi = FileSystemObject.GetFile(strfiles(i))
                fiu.Add(fi)
            Next i

            Return fiu

        End Get

    End Property

    Public Property Path() As String
        Get
            Return m_path

        End Get
        Set(ByVal value As String)
            ' The directory is moved first, so if Move throws, m_path keeps its old value.
            Directory.Move(m_path, value)
            m_path = value
        End Set


    End Property


    Public Sub Copy(ByVal Destination As String)
        FileSystemObject.CopyFolder(m_path, Destination)

    End Sub


    Public Sub Delete(Optional ByVal Force As Boolean = False)
        ' Without a recursive flag, the delete fails on a folder that still has files or
        ' subfolders.
        Directory.Delete(m_path)

    End Sub


    Public Sub Move(ByVal Destination As String)
        Directory.Move(m_path, Destination)

    End Sub


    Public Sub Rename(ByVal Destination As String)
        Directory.Move(m_path, Destination)

    End Sub

    Public ReadOnly Property SubFolders() As Folders
        Get
            Dim strFolders() As String
            Dim fols As New Folders
            Dim i As Integer
            Dim fol As Folder

            strFolders = Nothing
            If m_folderwildcard = "" Then
                strFolders = Directory.GetDirectories(m_path)

            Else
                strFolders = Directory.GetDirectories(m_path, m_folderwildcard)


            End If

            For i = LBound(strFolders) To UBound(strFolders)
                fol = New Folder
                ' Child folders are built without wildcards, so they do not inherit this folder's
                ' filters.
                fol = FileSystemObject.GetFolder(strFolders(i))
                fols.Add(fol)
            Next i

            Return fols

        End Get

    End Property

    Public ReadOnly Property IsRootFolder() As Boolean
        Get
            ' GetParent is Nothing for a root such as C:\. For any other path the getter ends
            ' without a Return and yields the default False.
            If Directory.GetParent(m_path) Is Nothing Then
                Return True
            End If
        End Get
    End Property


    Public Property Folderwildcard() As String
        Get
            Return m_folderwildcard
        End Get
        Set(ByVal value As String)
            m_folderwildcard = value
        End Set
    End Property

    ''' <summary>
    ''' Size and Files read this filter, and GetFolder sets it together with Folderwildcard.
    ''' </summary>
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
