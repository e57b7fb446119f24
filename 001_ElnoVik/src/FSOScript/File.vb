' Wraps one file path and exposes its name, dates, size, attributes and copy, move and delete
' operations by passing m_path straight to System.IO calls, so each property reads the disk when
' it is used. Instances come from FileSystemObject.GetFile, which fills m_path and m_name through
' setNamePath. ParentFolder goes back through FileSystemObject.GetFolder. The Name setter is the
' member here that changes m_path afterwards; Move and Rename leave it on the old location.
Imports System.IO
Imports System.Diagnostics

Namespace FSOScript
Public Class File

    Private m_name As String = ""


    Private m_path As String = ""
    Private m_size As String = ""
    Private m_parentfolder As Folder

   Friend Sub setNamePath(ByVal pathname As String, ByVal filename As String)
        m_path = pathname
        m_name = filename
    End Sub

    Public Property Name() As String

        Get
            Return m_name

        End Get
        Set(ByVal Value As String)
            ' Renames within the same directory. m_path is updated, so later calls on this
            ' object use the new path.
            m_name = Value
            Dim newPath As String = FileSystemObject.trimslash(System.IO.Path.GetDirectoryName(m_path)) & System.IO.Path.DirectorySeparatorChar & Value
            System.IO.File.Move(m_path, newPath)
            m_path = newPath
        End Set
    End Property


    Public ReadOnly Property Type() As String
        Get
            Try
                ' FileInfo.Extension keeps the leading dot, so C:\data\report.txt gives .txt, and
                ' a name without an extension gives an empty string.
                Dim fi As New FileInfo(m_path)

                Return fi.Extension
            Catch ex As Exception
                Return ""
            End Try

        End Get
    End Property

    Public Property DateCreated() As Date
        Get
            Return System.IO.File.GetCreationTime(m_path)
        End Get
        Set(ByVal Value As Date)
            System.IO.File.SetCreationTime(m_path, Value)
        End Set
    End Property

    Public Property DateLastAccessed() As Date
        Get
            Return System.IO.File.GetLastAccessTime(m_path)
        End Get

        Set(ByVal Value As Date)
            System.IO.File.SetLastAccessTime(m_path, Value)
        End Set

    End Property

    Public Property DateLastModified() As Date
        Get
            Return System.IO.File.GetLastWriteTime(m_path)

        End Get

        Set(ByVal Value As Date)
            System.IO.File.SetLastWriteTime(m_path, Value)

        End Set

    End Property

    Public ReadOnly Property Size() As Long
        Get
            Try
                ' Any failure, such as a missing file, is reported as size 0 rather than raised.
                Return FileLen(m_path)
            Catch ex As Exception
                Return 0
            End Try

        End Get
    End Property

    Public ReadOnly Property Path() As String
        Get
            Return m_path
        End Get

    End Property


    Public ReadOnly Property ParentFolder() As Folder
        Get

            Dim strFolder As String = ""

            ' GetParent on a file path yields its containing directory. The Folder built from it
            ' has no wildcards, so its Files and SubFolders list everything.
            strFolder = Directory.GetParent(m_path).FullName

            Return FileSystemObject.GetFolder(strFolder)

        End Get
    End Property

    Public Property Attributes() As FileAttribute

        Get
            ' The conversion between the VB FileAttribute enum and System.IO.FileAttributes is by
            ' numeric value.
            Return CType(System.IO.File.GetAttributes(m_path), FileAttribute)
        End Get


        Set(ByVal Value As FileAttribute)
            System.IO.File.SetAttributes(m_path, CType(Value, System.IO.FileAttributes))
        End Set

    End Property

    Public Sub Copy(ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)
        System.IO.File.Copy(m_path, Destination, OverWriteFiles)

    End Sub

    Public Sub Delete(Optional ByVal Force As Boolean = False)

        System.IO.File.Delete(m_path)
    End Sub

    Public Sub Move(ByVal Destination As String)
        System.IO.File.Move(m_path, Destination)

    End Sub

   Public Sub Rename(ByVal newname As String)
        ' newname is used as the whole destination path, resolved like any path given to
        ' File.Move, not as a name inside the current folder.
        System.IO.File.Move(m_path, newname)

    End Sub

    ''' <summary>
    ''' This helper and the two below work on their argument, not on this object's file.
    ''' </summary>
    Public Function GetExtensionName(ByVal Path As String) As String
        Return System.IO.Path.GetExtension(Path)

    End Function

    Public Function GetFileName(ByVal Path As String) As String
        Return System.IO.Path.GetFileName(Path)
    End Function

    Public Function GetFileVersion(ByVal FileName As String) As String

        Dim fvi As System.Diagnostics.FileVersionInfo

        fvi = System.Diagnostics.FileVersionInfo.GetVersionInfo(FileName)
        ' FileVersion is Nothing when the file carries no version resource.
        Return fvi.FileVersion
    End Function


    Public Function OpenAsTextStream(Optional ByVal Mode As IOMode = IOMode.ForReading, Optional ByVal Format As TriState = TriState.False) As TextStream
        Dim tmp As New TextStream
        ' True sits in the position where OpenTextFile passes its Create flag.
        tmp.Open(m_path, Mode, Format, True)
        Return tmp
    End Function

End Class
End Namespace
