' Provides the entry points of the FSOScript layer. Shared factories wrap paths in Folder and File
' objects without touching the disk, and shared helpers pass paths straight to System.IO or
' My.Computer.FileSystem. Text files are opened by building a TextStream and calling its Open with
' the mode, format and create flag. Folder and File use the shared directoryseparator and
' trimslash to join paths, so these work before any instance exists.
Imports System.IO

Namespace FSOScript
Public Class FileSystemObject

    ''' <summary>
    ''' Set when the class loads, so trimslash and the path joins in Folder and File can read it
    ''' before any FileSystemObject has been constructed.
    ''' </summary>
    Protected Friend Shared directoryseparator As String = System.IO.Path.DirectorySeparatorChar

    Public Sub New()
        ' Reassigns the same value the shared initializer already set.
        FileSystemObject.directoryseparator = System.IO.Path.DirectorySeparatorChar
    End Sub

#Region "Methods"
    Public Function CreateTextFile(ByVal FileName As String, _
   Optional ByVal Overwrite As Boolean = True, _
   Optional ByVal Unicode As Boolean = False) As TextStream

        ' With Overwrite False, an existing file makes the method return Nothing instead of a
        ' stream, so callers must test the result.
        If Not Overwrite Then
            If System.IO.File.Exists(FileName) Then Return Nothing
        End If


        Dim tmp As New TextStream

        ' Unicode maps to TriState.True and otherwise TriState.False. The final True is in the
        ' position OpenTextFile uses for its Create flag.
        If Unicode Then
            tmp.Open(FileName, IOMode.ForWriting, TriState.True, True)
        Else
            tmp.Open(FileName, IOMode.ForWriting, TriState.False, True)
        End If
        Return tmp

    End Function


    Public Shared Function GetFolder(ByVal folderpath As String, Optional ByVal folderwildcard As String = "", Optional ByVal filewildcard As String = "") As Folder

        ' Nothing is read from disk here, so a wrong path surfaces only when a member such as
        ' Files or Size runs.
        Dim tmp As New Folder


        tmp.SetFolderPath(folderpath)

        tmp.Filewildcard = filewildcard
        tmp.Folderwildcard = folderwildcard

        Return tmp
    End Function

    Public Shared Function GetFile(ByVal FilePath As String) As File
        Dim f As New File

        ' The name part is split off the full path, so C:\data\a.txt gives a.txt.
        f.setNamePath(FilePath, System.IO.Path.GetFileName(FilePath))

        Return f

    End Function

    Public Shared Function GetParentFolderName(ByVal Path As String) As String
        Return Directory.GetParent(Path).FullName

    End Function

    Public Shared Function GetSpecialFolder(ByVal SpecialFolder As SpecialFolderConst) As Folder
        Select Case SpecialFolder

            Case SpecialFolderConst.SystemFolder
                Return GetFolder(Environment.SystemDirectory)
            Case SpecialFolderConst.TemporaryFolder
                Return GetFolder(System.IO.Path.GetTempPath)
            Case SpecialFolderConst.WindowsFolder
                Return GetFolder(Environment.GetEnvironmentVariable("windir"))
            Case SpecialFolderConst.Desktop
                Return GetFolder(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
            Case SpecialFolderConst.ProgramFiles
                Return GetFolder(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))

        End Select
        ' Values of SpecialFolderConst not listed above return Nothing.
        Return Nothing

    End Function

    Public Shared Sub CopyFolder(ByVal Source As String, ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)

        ' Copies the whole tree, subfolders included. OverWriteFiles True replaces files that
        ' already exist at the destination.
        My.Computer.FileSystem.CopyDirectory(Source, Destination, OverWriteFiles)
    End Sub

    Public Shared Function CreateFolder(ByVal Path As String) As Folder
        ' CreateDirectory also builds missing parent folders and does nothing if the folder
        ' already exists; MkDir below does the same.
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
            ' The True flag deletes the folder's files and subfolders too, unlike Folder.Delete,
            ' which removes only an empty folder.
            Directory.Delete(FolderSpec, True)

   End Sub

   Public Shared Function FileExists(ByVal FileSpec As String) As Boolean
        Return System.IO.File.Exists(FileSpec)

    End Function

    Public Shared Function FolderExists(ByVal FolderSpec As String) As Boolean
            Return Directory.Exists(FolderSpec)
    End Function

   Public Shared Function GetExtensionName(ByVal Path As String) As String
        Return System.IO.Path.GetExtension(Path)
   End Function

    Public Shared Function GetFileName(ByVal Path As String) As String
            Return System.IO.Path.GetFileName(Path)
    End Function

   Public Shared Function GetFileVersion(ByVal FileName As String) As String

        Dim fvi As System.Diagnostics.FileVersionInfo

        fvi = System.Diagnostics.FileVersionInfo.GetVersionInfo(FileName)
        Return fvi.FileVersion
    End Function

   Public Shared Sub MoveFile(ByVal Source As String, ByVal Destination As String)
        System.IO.File.Move(Source, Destination)
    End Sub

    Public Shared Sub CopyFile(ByVal Source As String, ByVal Destination As String)
        ' Without overwrite, File.Copy fails if Destination exists. Every failure is passed on to
        ' the caller.
        Try
            System.IO.File.Copy(Source, Destination)
        Catch ex As Exception
            Throw
        End Try
    End Sub


    Public Shared Sub MoveFolder(ByVal Source As String, ByVal Destination As String)
        Directory.Move(Source, Destination)
    End Sub

   ''' <summary>
   ''' Renaming is a move, so Destination must be a full path.
   ''' </summary>
   Public Shared Sub RenameFile(ByVal Source As String, ByVal Destination As String)
        System.IO.File.Move(Source, Destination)
    End Sub

    Public Shared Sub RenameFolder(ByVal Source As String, ByVal Destination As String)
        Directory.Move(Source, Destination)
    End Sub


    Public Shared Function GetLogicalDrives() As String()
        Return Directory.GetLogicalDrives
    End Function

    Public Shared Function OpenTextFile( _
            ByVal FileName As String, _
            Optional ByVal Mode As IOMode = IOMode.ForReading, _
            Optional ByVal Create As Boolean = False, _
            Optional ByVal Format As TriState = TriState.False _
        ) As TextStream

        Dim tmp As New TextStream


        ' Mode, Format and Create are passed through unchanged, and reading is the default mode.
        tmp.Open(FileName, Mode, Format, Create)

        Return tmp

    End Function
#End Region

    Protected Friend Shared Function trimslash(ByVal pathname As String) As String

        ' Removes one trailing separator, so C:\data\ becomes C:\data and a separator can be
        ' appended without doubling. An empty string is returned unchanged.
        If Right(pathname, 1) = FileSystemObject.directoryseparator Then Return Left(pathname, pathname.Length - 1)

        Return pathname

    End Function


End Class
End Namespace
