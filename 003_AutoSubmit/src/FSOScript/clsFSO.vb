Namespace FSOScript

    ''' <summary>
    ''' Each File wraps a path string, m_path, and reads or changes the file on disk through
    ''' System.IO each time a property is used. Only the name and path are held in memory, so other
    ''' code that moves the file leaves this object stale.
    ''' </summary>
    Public Class File
        Private m_name As String = ""
        Private m_path As String = ""
        Private m_size As String = ""
        Private m_parentfolder As Folder

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Stores both parts as given, without checking them against each other or the disk, so
        ''' Name and Path agree only if the caller passes matching values.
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
                ' Renaming keeps the file in its directory: the current path's directory, with any
                ' trailing separator trimmed, is joined to the new name, so "C:\data\a.txt"
                ' renamed to "b.txt" becomes "C:\data\b.txt". The fields change only after Move
                ' succeeds, so a failed rename (missing source, existing target) leaves the object
                ' as it was.
                Dim newpath As String = FileSystemObject.trimslash(System.IO.Path.GetDirectoryName(m_path)) & FileSystemObject.directoryseparator & Value
                System.IO.File.Move(m_path, newpath)
                m_name = Value
                m_path = newpath
            End Set
        End Property

        Public ReadOnly Property Type() As String
            Get
                ' The extension keeps its leading dot ("report.txt" gives ".txt") and is empty
                ' when there is none; any exception from FileInfo, such as one for an invalid
                ' path, becomes "" instead of propagating.
                Dim f As System.IO.FileInfo
                Try
                    f = New System.IO.FileInfo(m_path)
                    Return f.Extension
                Catch e As Exception
                    Return ""
                End Try
            End Get
        End Property

        ''' <summary>
        ''' The three date properties hit the file system on every get and set, so two reads can
        ''' differ if the file is touched in between.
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



        ''' <summary>
        ''' FileLen gives the length in bytes; every failure, such as a missing file, is reported as
        ''' 0, so callers cannot tell an empty file from an unreadable one.
        ''' </summary>
        Public ReadOnly Property Size() As Int64
            Get
                Try
                    Return FileLen(m_path)
                Catch e As Exception
                    Return 0
                End Try
            End Get
        End Property

        Public ReadOnly Property Path() As String
            Get
                Return m_path
            End Get
        End Property

        ''' <summary>
        ''' A new Folder is built from the parent directory's full path on every access; the stored
        ''' m_parentfolder field is not consulted.
        ''' </summary>
        Public ReadOnly Property ParentFolder() As Folder
            Get
                Dim s As String = ""
                s = System.IO.Directory.GetParent(m_path).FullName
                Return FileSystemObject.GetFolder(s, "", "")
            End Get
        End Property

        ''' <summary>
        ''' Converted implicitly between the VB FileAttribute enum and System.IO.FileAttributes in
        ''' both directions, and read or written on disk at each access.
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
        ''' The copy does not change this object, which still points at the source; overwriting is
        ''' on by default.
        ''' </summary>
        Public Sub Copy(ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)
            System.IO.File.Copy(m_path, Destination, OverWriteFiles)
        End Sub

        ''' <summary>
        ''' Force clears only the ReadOnly bit, keeping the other attributes through And Not;
        ''' without it, deleting a read-only file throws. The object keeps its path after deletion.
        ''' </summary>
        Public Sub Delete(Optional ByVal Force As Boolean = False)
            If Force Then System.IO.File.SetAttributes(m_path, System.IO.File.GetAttributes(m_path) And Not System.IO.FileAttributes.ReadOnly)
            System.IO.File.Delete(m_path)
        End Sub


        Public Sub Move(ByVal Destination As String)
            System.IO.File.Move(m_path, Destination)
            ' GetFullPath resolves a relative Destination against the current directory, and the
            ' name is then taken from that resolved path so both fields stay consistent.
            m_path = System.IO.Path.GetFullPath(Destination)
            m_name = System.IO.Path.GetFileName(m_path)
        End Sub

        ''' <summary>
        ''' Goes through the Name setter, so the file stays in its directory; Move is the way to
        ''' change directory.
        ''' </summary>
        Public Sub Rename(ByVal newname As String)
            Me.Name = newname
        End Sub

        ''' <summary>
        ''' This and the next two helpers ignore this instance's file and work only on the argument.
        ''' </summary>
        Public Function GetExtensionName(ByVal Path As String) As String
            Return System.IO.Path.GetExtension(Path)
        End Function

        Public Function GetFileName(ByVal Path As String) As String
            Return System.IO.Path.GetFileName(Path)
        End Function

        Public Function GetFileVersion(ByVal FileName As String) As String
            Dim x As System.Diagnostics.FileVersionInfo
            x = System.Diagnostics.FileVersionInfo.GetVersionInfo(FileName)
            Return x.FileVersion
        End Function

        ''' <summary>
        ''' The returned stream belongs to the caller, who must Close or Dispose it; Open's Create
        ''' argument defaults to True, so a missing file is created empty first.
        ''' </summary>
        Public Function OpenAsTextStream(Optional ByVal IOMode As IOMode = IOMode.ForReading, Optional ByVal Format As TriState = TriState.False) As TextStream
            Dim stream As TextStream

            stream = New TextStream
            stream.Open(m_path, IOMode, Format)

            Return stream

        End Function

    End Class

    ''' <summary>
    ''' Typed list over CollectionBase with zero-based indexing; an index outside the list throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Class Files
        Inherits CollectionBase

        Default Public Property Item(ByVal index As Integer) As File
            Get
                Return CType(MyBase.List(index), File)
            End Get
            Set(ByVal Value As File)
                MyBase.List(index) = Value
            End Set
        End Property

        Public Sub Add(ByVal value As File)
            MyBase.List.Add(value)
        End Sub

    End Class

    Public Class Folders
        Inherits CollectionBase

        Default Public Property Item(ByVal index As Integer) As Folder
            Get
                Return CType(MyBase.List(index), Folder)
            End Get
            Set(ByVal Value As Folder)
                MyBase.List(index) = Value
            End Set
        End Property

        Public Sub Add(ByVal value As Folder)
            MyBase.List.Add(value)
        End Sub

    End Class

    ''' <summary>
    ''' Only one of the reader and writer is created, chosen by the IOMode given to Open; read
    ''' members use m_streamreader and write members m_streamwriter, so calling the other kind fails
    ''' on a null field.
    ''' </summary>
    Public Class TextStream
        Implements IDisposable

        Private m_streamreader As System.IO.StreamReader
        Private m_streamwriter As System.IO.StreamWriter
        Private m_IOMode As IOMode


        Friend Function Open(ByVal filename As String, Optional ByVal IOMode As FSOScript.IOMode = FSOScript.IOMode.ForReading, Optional ByVal Format As TriState = TriState.False, Optional ByVal Create As Boolean = True) As Boolean
            ' The probe open-and-close creates the file when Create is True (OpenOrCreate) or
            ' throws when it is False and the file is missing, before the real reader or writer is
            ' made; FileShare.ReadWrite lets it succeed while other handles are open.
            System.IO.File.Open(filename, If(Create, System.IO.FileMode.OpenOrCreate, System.IO.FileMode.Open), System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite).Close()
            Select Case IOMode
                Case AutoSubmit.FSOScript.IOMode.ForReading
                    ' For reading, TriState.False uses the system default code page; any other
                    ' Format lets StreamReader detect the encoding from a byte order mark.
                    If Format = TriState.False Then
                        m_streamreader = New System.IO.StreamReader(filename, System.Text.Encoding.Default)
                    Else
                        m_streamreader = New System.IO.StreamReader(filename, True)
                    End If
                Case AutoSubmit.FSOScript.IOMode.ForWriting

                    ' ForWriting passes append False, so existing content is truncated, and
                    ' ForAppending passes True; only TriState.True selects UTF-16
                    ' (Encoding.Unicode), so UseDefault writes in the default code page.
                    If Format = TriState.True Then
                        m_streamwriter = New System.IO.StreamWriter(filename, False, System.Text.Encoding.Unicode)
                    Else
                        m_streamwriter = New System.IO.StreamWriter(filename, False, System.Text.Encoding.Default)
                    End If
                Case AutoSubmit.FSOScript.IOMode.ForAppending
                    If Format = TriState.True Then
                        m_streamwriter = New System.IO.StreamWriter(filename, True, System.Text.Encoding.Unicode)
                    Else
                        m_streamwriter = New System.IO.StreamWriter(filename, True, System.Text.Encoding.Default)
                    End If
            End Select
            m_IOMode = IOMode
            ' True is returned whenever no exception escaped, including for an IOMode outside the
            ' three cases, which leaves both streams Nothing.
            Open = True
        End Function

        Public Sub Close()
            Try
                If Not m_streamreader Is Nothing Then
                    m_streamreader.Close()
                    m_streamreader.Dispose()
                End If
                If Not m_streamwriter Is Nothing Then
                    m_streamwriter.Close()
                    m_streamwriter.Dispose()
                End If
            Catch

            End Try
        End Sub

        Public ReadOnly Property AtEndOfLine() As Boolean
            Get
                'lets assume that the func never calls this
                Err.Raise(1, Description:="Not Implemented")
            End Get
        End Property

        Public ReadOnly Property AtEndOfStream() As Boolean
            Get
                Return m_streamreader.EndOfStream
            End Get
        End Property

        ''' <summary>
        ''' When fewer characters are available the array is shrunk to the count read: asking for 10
        ''' with 4 left returns 4 characters, and at end of stream c is 0, so ReDim s(-1) gives an
        ''' empty string.
        ''' </summary>
        Public Function Read(ByVal Characters As Integer) As String
            Dim s(Characters - 1) As Char
            Dim c As Integer

            c = m_streamreader.Read(s, 0, Characters)
            If c < Characters Then
                ReDim Preserve s(c - 1)
            End If
            Return New String(s)
        End Function

        Public Function ReadBytes(ByVal bytecount As Integer) As Byte()
            Dim s(bytecount - 1) As Byte
            Dim c As Integer

            ' Bytes come straight from the underlying FileStream, bypassing the reader's character
            ' buffer, so after earlier character reads they start wherever the reader's read-ahead
            ' left the base stream.
            c = m_streamreader.BaseStream.Read(s, 0, bytecount)
            If c < bytecount Then
                ReDim Preserve s(c - 1)
            End If
            Return s
        End Function

        Public Function ReadAll() As String
            ' Rewinding the base stream and discarding the reader's buffer makes ReadAll return
            ' the whole file regardless of earlier reads, leaving the position at the end.
            m_streamreader.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
            m_streamreader.DiscardBufferedData()
            Return m_streamreader.ReadToEnd
        End Function

        Public Function ReadAllBytes() As Byte()
            ' Sized from the stream length; a single Read may return fewer bytes than requested,
            ' and then the array is trimmed, so a zero-length file yields an empty array.
            Dim s(m_streamreader.BaseStream.Length - 1) As Byte
            Dim c As Integer
            m_streamreader.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)

            c = m_streamreader.BaseStream.Read(s, 0, m_streamreader.BaseStream.Length)
            If c < m_streamreader.BaseStream.Length Then
                ReDim Preserve s(c - 1)
            End If

            Return s
        End Function

        Public Function ReadLine() As String
            Return m_streamreader.ReadLine
        End Function

        Public Sub Skip(ByVal Characters As Integer)
            Dim i As Integer
            ' Each pass reads one character; past the end Read returns -1 and the loop simply runs
            ' out its count.
            For i = 1 To Characters
                m_streamreader.Read()
            Next
        End Sub

        Public Sub SkipLine()
            m_streamreader.ReadLine()
        End Sub

        Public Sub Write(ByVal Text As String)
            m_streamwriter.Write(Text)
        End Sub

        Public Sub Write(ByVal bytes() As Byte)
            ' Flushing first pushes pending text into the base stream so the raw bytes land after
            ' it, in call order.
            m_streamwriter.Flush()
            m_streamwriter.BaseStream.Write(bytes, 0, bytes.Length)
        End Sub

        Public Sub WriteBlankLines(ByVal Lines As Long)
            Dim i As Long
            ' A count of zero or less writes nothing.
            For i = 1 To Lines
                m_streamwriter.WriteLine()
            Next
        End Sub

        Public Sub WriteLine(Optional ByVal Text As String = "")
            m_streamwriter.WriteLine(Text)
        End Sub

#Region "IDisposable Support"
        ''' <summary>
        ''' Makes Dispose idempotent: Close runs only on the first call, and any exception from it
        ''' is swallowed.
        ''' </summary>
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                Try
                    Me.Close()
                Catch

                End Try
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Do not change or add Overridable to these methods.
        ' Put cleanup code in Dispose(ByVal disposing As Boolean).
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
#End Region

    End Class

End Namespace
