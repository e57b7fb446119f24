' Wraps System.IO and the VB My.Computer file system in a set of mostly shared methods. They take
' path strings and either act on disk directly or hand back Folder, File and TextStream objects.
' GetFolder and GetFile are the factories the other classes also call, so every Folder and File
' gets its path and wildcards set there. Text files open through TextStream.Open with a mode, a
' TriState format and a create flag. The shared directoryseparator and trimslash are what Folder
' and File use to join a directory with a name.
Imports System.IO

Namespace FSOScript

    Public Class FileSystemObject
        ''' <summary>
        ''' Read by shared members, including trimslash and the path building in Folder and File.
        ''' </summary>
        Protected Friend Shared directoryseparator As String = Path.DirectorySeparatorChar

        ''' <summary>
        ''' Each instance resets the shared separator to the same platform value it was initialised
        ''' with, so creating instances changes nothing in practice.
        ''' </summary>
        Public Sub New()
            directoryseparator = Path.DirectorySeparatorChar
        End Sub
        ''' <summary>
        ''' If Overwrite is False and the file exists, this returns Nothing rather than throwing.
        ''' Otherwise the file is opened for writing with True as the fourth argument, the position
        ''' where OpenTextFile passes its Create flag. Unicode picks TriState.True or TriState.False
        ''' as the format.
        ''' </summary>
        Public Function CreateTextFile(ByVal FileName As String, Optional ByVal Overwrite As Boolean = True, Optional ByVal Unicode As Boolean = False) As TextStream
            'The mode to open the file with is ncstute from the Unicode PArameter, overwrite
            If Overwrite = False AndAlso System.IO.File.Exists(FileName) = True Then
                Return Nothing
            End If

            Dim tststream As New TextStream()

            If Unicode = True Then
                tststream.Open(FileName, IOMode.ForWriting, TriState.True, True)
            Else
                tststream.Open(FileName, IOMode.ForWriting, TriState.False, True)

            End If
            Return tststream
        End Function

        ''' <summary>
        ''' No check is made here that the folder exists. An empty wildcard makes Folder list every
        ''' file or subfolder, and a non-empty one such as *.txt is used as the search pattern.
        ''' </summary>
        Public Shared Function GetFolder(ByVal folderpath As String, Optional ByVal folderwildcard As String = "", Optional ByVal filewildcard As String = "") As Folder
            Dim tff As New Folder()
            tff.SetFolderPath(folderpath)
            tff.Filewildcard = filewildcard
            tff.Folderwildcard = folderwildcard
            Return tff
        End Function
        Public Shared Function GetFile(ByVal FilePath As String) As File
            Dim tff As New File()
            tff.setNamePath(FilePath, Path.GetFileName(FilePath))
            Return tff
        End Function

        Public Shared Function GetParentFolderName(ByVal Path As String) As String
            Return Directory.GetParent(Path).FullName
        End Function

        ''' <summary>
        ''' Constants not listed fall to Case Else and return Nothing. WindowsFolder relies on the
        ''' windir environment variable being set.
        ''' </summary>
        Public Shared Function GetSpecialFolder(ByVal SpecialFolder As SpecialFolderConst) As Folder
            Select Case SpecialFolder
                Case SpecialFolderConst.SystemFolder
                    Return GetFolder(System.Environment.SystemDirectory, "", "")

                Case SpecialFolderConst.TemporaryFolder
                    Return GetFolder(Path.GetTempPath(), "", "")

                Case SpecialFolderConst.WindowsFolder
                    Return GetFolder(System.Environment.GetEnvironmentVariable("windir"), "", "")

                Case SpecialFolderConst.Desktop
                    Return GetFolder(System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory), "", "")

                Case SpecialFolderConst.ProgramFiles
                    Return GetFolder(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles), "", "")

                Case Else
                    Return Nothing

            End Select
        End Function

        ''' <summary>
        ''' CopyDirectory copies the whole tree, and OverWriteFiles decides whether files already at
        ''' the destination are replaced.
        ''' </summary>
        Public Shared Sub CopyFolder(ByVal Source As String, ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)
            'Slightly bit uncomfortable shared class using other class non-shared variables
            My.Computer.FileSystem.CopyDirectory(Source, Destination, OverWriteFiles)
        End Sub
        Public Shared Function CreateFolder(ByVal Path As String) As Folder
            Directory.CreateDirectory(Path)
            Return GetFolder(Path, "", "")
        End Function
        Public Shared Function MkDir(ByVal Path As String) As Folder
            'Identical to create folder
            Directory.CreateDirectory(Path)
            Return GetFolder(Path, "", "")
        End Function
        Public Shared Sub DeleteFile(ByVal FileSpec As String)
            System.IO.File.Delete(FileSpec)
        End Sub
        Public Shared Sub DeleteFolder(ByVal FolderSpec As String)
            ' True makes the delete recursive, so a folder that is not empty is removed together
            ' with its contents.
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
            ' FileVersion comes from the file's version resource and is Nothing when the file has
            ' none.
            Return System.Diagnostics.FileVersionInfo.GetVersionInfo(FileName).FileVersion
        End Function

        Public Shared Sub MoveFile(ByVal Source As String, ByVal Destination As String)
            System.IO.File.Move(Source, Destination)

        End Sub
        ''' <summary>
        ''' File.Copy without an overwrite flag throws if Destination already exists. The catch
        ''' rethrows that same exception unchanged to the caller.
        ''' </summary>
        Public Shared Sub CopyFile(ByVal Source As String, ByVal Destination As String)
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
        ''' Renaming is a move to the new full path, the same call MoveFile makes.
        ''' </summary>
        Public Shared Sub RenameFile(ByVal Source As String, ByVal Destination As String)
            System.IO.File.Move(Source, Destination)
        End Sub
        Public Shared Sub RenameFolder(ByVal Source As String, ByVal Destination As String)
            Directory.Move(Source, Destination)
        End Sub
        Public Shared Function GetLogicalDrives() As String()
            Return Directory.GetLogicalDrives()

        End Function

        ''' <summary>
        ''' With the defaults, the file is opened for reading in non-Unicode format. Create False is
        ''' passed straight through to TextStream.Open.
        ''' </summary>
        Public Shared Function OpenTextFile(ByVal FileName As String, Optional ByVal IOMode As IOMode = JalveTec.FSOScript.IOMode.ForReading, Optional ByVal Create As Boolean = False, Optional ByVal Format As TriState = TriState.False) As TextStream
            Dim th As New TextStream()
            th.Open(FileName, IOMode, Format, Create)
            Return th
        End Function
        ''' <summary>
        ''' Strips one trailing separator so that a later join adds exactly one. For example,
        ''' C:\docs\ becomes C:\docs, and adding the separator and a.txt gives C:\docs\a.txt. A path
        ''' with no trailing separator is returned unchanged, and only the platform separator is
        ''' matched.
        ''' </summary>
        Protected Friend Shared Function trimslash(ByVal pathname As String) As String
            If Strings.Right(pathname, 1) = directoryseparator Then
                Return Strings.Left(pathname, pathname.Length - 1)
            Else
                Return pathname
            End If

        End Function
    End Class

End Namespace
