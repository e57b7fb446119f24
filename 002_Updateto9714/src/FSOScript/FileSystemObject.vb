' Thin wrappers that map script-style file and folder calls onto System.IO and the VB
' My.Computer.FileSystem helpers, passing their exceptions through to the caller. GetFolder and
' GetFile only build Folder and File objects around a path, without touching the disk. The
' text-file calls hand the name, mode and format to a new TextStream. The shared
' directoryseparator is filled only by the instance constructor, so a FileSystemObject must be
' created before trimslash or Folder.CreateTextFile rely on it.
Imports System
Imports System.IO

Namespace FSOScript
''' <summary>
''' Shared wrappers shaped like the script FileSystemObject. .NET exceptions reach the caller.
''' </summary>
Public Class FileSystemObject
    Protected friend Shared directoryseparator As String
    Sub new()
        ' Assigning the Char turns it into a one-character string, so it can be compared with
        ' Right(..., 1) and joined into paths.
        directoryseparator = Path.DirectorySeparatorChar
    End Sub

    Public Function CreateTextFile(ByVal FileName As String, Optional ByVal Overwrite As Boolean = True, Optional ByVal Unicode As Boolean = False) As TextStream

        ' With Overwrite off, an existing file yields Nothing rather than an exception. Otherwise
        ' the stream is opened for writing with creation allowed, and Unicode selects
        ' TriState.True as the format.
        If ((Overwrite = False) AndAlso (System.IO.File.Exists(FileName) = True)) Then
            Return Nothing
        End If

        Dim mystream As New TextStream

        If (Unicode = True) Then
            mystream.Open(FileName, IOMode.ForWriting, TriState.True, True)
        Else
            mystream.Open(FileName, IOMode.ForWriting, TriState.False, True)
        End If

        Return mystream
    End Function


    ''' <summary>
    ''' No existence check is made here, and empty wildcards make the folder's listings return every
    ''' entry.
    ''' </summary>
    Public Shared Function GetFolder(ByVal folderpath As String, Optional ByVal folderwildcard As String = "", Optional ByVal filewildcard As String = "") As Folder
        Dim myretfolder As New Folder
        myretfolder.SetFolderPath(folderpath)
        myretfolder.Filewildcard = filewildcard
        myretfolder.Folderwildcard = folderwildcard
        Return myretfolder
    End Function

    Public Shared Function GetFile(ByVal FilePath As String) As File
        Dim myretfile As New File
        myretfile.setNamePath(FilePath, Path.GetFileName(FilePath))
        Return myretfile
    End Function
    Public Shared Function GetParentFolderName(ByVal Path As String) As String
        Return Directory.GetParent(Path).FullName
    End Function
    Public Shared Function GetSpecialFolder(ByVal SpecialFolder As SpecialFolderConst) As Folder

        ' Any constant not handled below falls through and returns Nothing.
        Select Case SpecialFolder
            Case SpecialFolderConst.SystemFolder
                Return GetFolder(System.Environment.SystemDirectory)
            Case SpecialFolderConst.TemporaryFolder
                Return GetFolder(System.IO.Path.GetTempPath())
            Case SpecialFolderConst.WindowsFolder
                Return GetFolder(System.Environment.GetEnvironmentVariable("windir"))
            Case SpecialFolderConst.Desktop
                Return GetFolder(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
            Case SpecialFolderConst.ProgramFiles
                Return GetFolder(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))
        End Select

        Return Nothing
    End Function
    Public Shared Sub CopyFolder(ByVal Source As String, ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)
        ' CopyDirectory merges into an existing destination, and OverWriteFiles decides whether
        ' same-named files are replaced or raise an exception.
        My.Computer.FileSystem.CopyDirectory(Source, Destination, OverWriteFiles)
    End Sub
    Public Shared Function CreateFolder(ByVal Path As String) As Folder
        ' CreateDirectory also makes any missing parent folders and does nothing if the folder
        ' already exists; MkDir below behaves the same.
        Directory.CreateDirectory(Path)
        Return GetFolder(Path)
    End Function
    Public Shared Function MkDir(ByVal Path As String) As Folder
        Directory.CreateDirectory(Path)
        Return GetFolder(Path)
    End Function


    Public Shared Sub DeleteFile(ByVal FileSpec As String)
        System.IO.File.Delete(FileSpec)
    End Sub
    Public Shared Sub DeleteFolder(ByVal FolderSpec As String)
        ' The True argument deletes all contents recursively.
        Directory.Delete(FolderSpec, True)
    End Sub
    Public Shared Function FileExists(ByVal FileSpec As String) As Boolean
        Return System.IO.File.Exists(FileSpec)
    End Function
    Public Shared Function FolderExists(ByVal FolderSpec As String) As Boolean
        Return Directory.Exists(FolderSpec)
    End Function
    Public Shared Function GetExtensionName(ByVal Path As String) As String
        ' The result keeps the leading dot: "a.txt" gives ".txt", and a name without an extension
        ' gives an empty string.
        Return System.IO.Path.GetExtension(Path)
    End Function
    Public Shared Function GetFileName(ByVal Path As String) As String
        Return System.IO.Path.GetFileName(Path)
    End Function
    Public Shared Function GetFileVersion(ByVal FileName As String) As String
        Return FileVersionInfo.GetVersionInfo(FileName).FileVersion
    End Function
    Public Shared Sub MoveFile(ByVal Source As String, ByVal Destination As String)
        System.IO.File.Move(Source, Destination)
    End Sub
    Public Shared Sub CopyFile(ByVal Source As String, ByVal Destination As String)

        Try
            ' The copy always overwrites an existing destination, and the catch rethrows with
            ' Throw, which keeps the original stack trace.
            System.IO.File.Copy(Source, Destination, True)
        Catch ex As Exception
            Throw
        End Try
       
    End Sub

    Public Shared Sub MoveFolder(ByVal Source As String, ByVal Destination As String)
        Directory.Move(Source, Destination)
    End Sub
    Public Shared Sub RenameFile(ByVal Source As String, ByVal Destination As String)
        ' Renaming is a move, so Destination must be a full path, and File.Move fails if that path
        ' already exists.
        System.IO.File.Move(Source, Destination)
    End Sub
    Public Shared Sub RenameFolder(ByVal Source As String, ByVal Destination As String)
        Directory.Move(Source, Destination)
    End Sub


    Public Shared Function GetLogicalDrives() As String()
        Return Directory.GetLogicalDrives
    End Function

    ''' <summary>
    ''' By default the file opens for reading, is not created if missing, and uses the
    ''' TriState.False format.
    ''' </summary>
    Public Shared Function OpenTextFile(ByVal FileName As String, Optional ByVal IOMode As IOMode = FSOScript.IOMode.ForReading, Optional ByVal Create As Boolean = False, Optional ByVal Format As TriState = TriState.False) As TextStream

        Dim myRet As New TextStream

        myRet.Open(FileName, IOMode, Format, Create)

        Return myRet
    End Function


    Protected friend Shared Function trimslash(ByVal pathname As String) As String

        ' Only one trailing separator is removed: with separator \, "C:\data\" becomes "C:\data"
        ' and "C:\data\\" becomes "C:\data\".
        If (Right(pathname, 1) = directoryseparator) Then
            Return Left(pathname, pathname.Length - 1)
        End If

        Return pathname
    End Function
End Class


End Namespace
