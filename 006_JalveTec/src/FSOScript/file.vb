Imports System.IO

Namespace FSOScript

    Public Class File
        Private m_name As String = ""
        Private m_path As String = ""
        Private m_size As String = ""
        Private m_parentfolder As Folder
        ''' <summary>
        ''' Friend, so only code in this assembly, such as GetFile, sets these fields. The path and
        ''' name are not checked against each other.
        ''' </summary>
        Friend Sub setNamePath(ByVal pathname As String, ByVal filename As String)
            m_path = pathname
            m_name = filename
        End Sub

        Public Property Name() As String
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
                ' The new path is the directory of the current path plus the new name, so renaming
                ' C:\docs\a.txt to b.txt gives C:\docs\b.txt. trimslash keeps a root directory
                ' such as C:\ from doubling the separator.
                Dim newpath As String = FileSystemObject.trimslash(System.IO.Path.GetDirectoryName(m_path)) + FileSystemObject.directoryseparator + value
                System.IO.File.Move(m_path, newpath)
                m_path = newpath
            End Set
        End Property

        Public ReadOnly Property Type() As String
            Get
                Try
                    Dim fl As New FileInfo(m_path)
                    ' Extension includes the dot, as in .txt, and is empty for a name without one.
                    ' Any failure also yields an empty string.
                    Return fl.Extension
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        Public Property DateCreated() As Date
            Get
                Return System.IO.File.GetCreationTime(m_path)
            End Get
            Set(ByVal value As Date)
                System.IO.File.SetCreationTime(m_path, value)
            End Set
        End Property

        Public Property DateLastAccessed() As Date
            Get
                Return System.IO.File.GetLastAccessTime(m_path)
            End Get
            Set(ByVal value As Date)
                System.IO.File.SetLastAccessTime(m_path, value)
            End Set
        End Property


        Public Property DateLastModified() As Date
            Get
                Return System.IO.File.GetLastWriteTime(m_path)
            End Get
            Set(ByVal value As Date)
                System.IO.File.SetLastWriteTime(m_path, value)
            End Set
        End Property
        Public ReadOnly Property Size() As Long
            Get
                Try
                    ' Any failure, such as a missing file, returns 0 instead of throwing.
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
                Dim parentpath As String = ""

                ' A new Folder with no wildcards is built on every read.
                parentpath = Directory.GetParent(m_path).FullName
                Return FileSystemObject.GetFolder(parentpath, "", "")
            End Get
        End Property

        Public Property Attributes() As FileAttribute
            Get
                Return System.IO.File.GetAttributes(m_path)
            End Get
            Set(ByVal value As FileAttribute)
                System.IO.File.SetAttributes(m_path, value)
            End Set
        End Property

        Public Sub Copy(ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)
            System.IO.File.Copy(m_path, Destination, OverWriteFiles)
        End Sub

        Public Sub Delete(Optional ByVal Force As Boolean = False)
            ' Only the ReadOnly bit is cleared and the other attributes stay, so Force lets Delete
            ' remove a read-only file.
            If Force Then System.IO.File.SetAttributes(m_path, System.IO.File.GetAttributes(m_path) And Not System.IO.FileAttributes.ReadOnly)
            System.IO.File.Delete(m_path)
        End Sub
        Public Sub Move(ByVal Destination As String)
            ' The fields change only after the move succeeds, so a failed move leaves this object
            ' pointing at the old file.
            System.IO.File.Move(m_path, Destination)
            m_path = Destination
            m_name = System.IO.Path.GetFileName(Destination)
        End Sub


        Public Sub Rename(ByVal newname As String)
            ' newname is a full destination path, or a bare name within this file's folder.
            If InStr(newname, "\") = 0 And InStr(newname, "/") = 0 Then newname = FileSystemObject.trimslash(System.IO.Path.GetDirectoryName(m_path)) + FileSystemObject.directoryseparator + newname
            System.IO.File.Move(m_path, newname)
            m_path = newname
            m_name = System.IO.Path.GetFileName(newname)
        End Sub


        ''' <summary>
        ''' These helpers work on the Path or FileName argument, not on this file's own path.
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
            Return fvi.FileVersion


        End Function
        Public Function OpenAsTextStream(Optional ByVal IOMode As IOMode = JalveTec.FSOScript.IOMode.ForReading, Optional ByVal Format As TriState = TriState.False) As TextStream


            Dim th As New TextStream()
            ' The create flag is always True here, whereas OpenTextFile defaults Create to False.
            th.Open(m_path, IOMode, Format, True)
            Return th
        End Function

    End Class
End Namespace
