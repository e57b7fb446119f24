Imports System
Imports System.IO
Namespace FSOScript
''' <summary>
''' Holds a path and a name. Dates, size and attributes are read from disk each time.
''' </summary>
Public Class File
    Private m_name As String = ""
    Private m_path As String = ""
    Private m_size As String = ""
    Private m_parentfolder As Folder
    
    ''' <summary>
    ''' Only same-assembly code can call this, and nothing checks that filename matches the last
    ''' segment of pathname, so Name and Path can disagree if given mismatched values.
    ''' </summary>
    Friend Sub setNamePath(ByVal pathname As String, ByVal filename As String)
        m_path = pathname
        m_name = filename
    End Sub
    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            ' Renames the file within its current folder: the new name is joined onto the
            ' directory of m_path.
            Dim newpath As String = FileSystemObject.trimslash(System.IO.Path.GetDirectoryName(m_path)) & FileSystemObject.directoryseparator & Value
            ' The move runs before either field is updated, so if it throws (target exists, source
            ' missing), m_name and m_path keep their old values.
            System.IO.File.Move(m_path, newpath)
            m_name = Value
            m_path = newpath
        End Set
    End Property

    Public ReadOnly Property Type() As String
        Get
            Try
                ' FileInfo is built only to read the extension; an invalid path makes it throw,
                ' and the Catch turns that into "".
                Dim myfi As New FileInfo(m_path)

                ' The extension includes the dot, e.g. ".dll". A file without one gives "".
                Return myfi.Extension
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' None of the date properties check that the file exists; each reads or writes the disk at
    ''' m_path on every access.
    ''' </summary>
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
                ' A missing or unreadable file reads as 0 bytes.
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
            Dim mystr As String = ""

            ' The containing directory is found from the stored path rather than from the
            ' m_parentfolder field, which nothing here sets.
            mystr = Directory.GetParent(m_path).FullName
            Return FileSystemObject.GetFolder(mystr)

        End Get

    End Property
    ''' <summary>
    ''' The getter's System.IO.FileAttributes value is converted to FileAttribute through its
    ''' numeric value, and the setter converts it back the same way.
    ''' </summary>
    Public Property Attributes() As FileAttribute
        Get
            Return System.IO.File.GetAttributes(m_path)
        End Get
        Set(ByVal Value As FileAttribute)
            System.IO.File.SetAttributes(m_path, Value)
        End Set
    End Property
    ''' <summary>
    ''' The copy is independent; this object still refers to the original file afterwards.
    ''' </summary>
    Public Sub Copy(ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)
        ' Overwrites by default, as FileSystemObject.CopyFile does.
        System.IO.File.Copy(m_path, Destination, OverWriteFiles)
    End Sub
    Public Sub Delete(Optional ByVal Force As Boolean = False)
        If Force Then
            ' File.Delete fails on a read-only file, so ReadOnly is cleared first while other bits
            ' stay, e.g. ReadOnly|Archive (1|32 = 33) becomes Archive (32).
            System.IO.File.SetAttributes(m_path, System.IO.File.GetAttributes(m_path) And Not System.IO.FileAttributes.ReadOnly)
        End If
        System.IO.File.Delete(m_path)
    End Sub
    Public Sub Move(ByVal Destination As String)
        System.IO.File.Move(m_path, Destination)
        ' GetFullPath resolves a relative Destination against the current directory, so Path stays
        ' absolute; the name is taken from that resolved path.
        m_path = System.IO.Path.GetFullPath(Destination)
        m_name = System.IO.Path.GetFileName(m_path)
    End Sub

    Public Sub Rename(ByVal newname As String)
        ' Going through the Name setter keeps the file in its current folder, unlike Move, which
        ' can change folders.
        Me.Name = newname
    End Sub
    ''' <summary>
    ''' Works on the argument only, never on m_path; "dir\report.txt" gives ".txt".
    ''' </summary>
    Public Function GetExtensionName(ByVal Path As String) As String
        Return System.IO.Path.GetExtension(Path)
    End Function
    Public Function GetFileName(ByVal Path As String) As String
        Return System.IO.Path.GetFileName(Path)
    End Function
    ''' <summary>
    ''' Reads the file named by the argument, not this object's own path.
    ''' </summary>
    Public Function GetFileVersion(ByVal FileName As String) As String
        Dim myFileVersionInfo As System.Diagnostics.FileVersionInfo
        myFileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(FileName)
        ' FileVersion is Nothing when the file carries no version resource.
        Return myFileVersionInfo.FileVersion
    End Function


    Public Function OpenAsTextStream(Optional ByVal IOMode As IOMode = FSOScript.IOMode.ForReading, Optional ByVal Format As TriState = TriState.False) As TextStream

        Dim myRet As New TextStream

        ' The stream is opened on this file's path; by default it is opened for reading with
        ' TriState.False.
        myRet.Open(m_path, IOMode, Format, True)

        Return myRet
    End Function
    
End Class

End Namespace
