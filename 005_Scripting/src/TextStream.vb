' Wraps one text file as either a reader or a writer, chosen by the mode passed to Open. Read
' members go through the StreamReader and write members through the StreamWriter. Open must run
' first, and each member expects the stream that matches the chosen mode. Close and Dispose
' release whichever stream was opened.
Imports System.IO
Imports System.Text

Public Class TextStream
    Implements IDisposable

    Private m_streamreader As StreamReader
    Private m_streamwriter As StreamWriter

    Private m_IOMode As IOMode

    Private disposedValue As Boolean = False

    ''' <summary>
    ''' ForReading with Format False uses the system default encoding; any other Format value lets
    ''' the reader detect the encoding from a byte order mark. The write modes use Unicode only when
    ''' Format is True. Failures surface as exceptions from the stream constructors, so the True
    ''' result carries no status.
    ''' </summary>
    Friend Function Open(ByVal filename As String, Optional ByVal IOMode As IOMode = IOMode.ForReading, Optional ByVal Format As TriState = TriState.False, Optional ByVal Create As Boolean = True) As Boolean
        Select Case IOMode
            Case IOMode.ForReading
                ' File.Create returns an open stream, and closing it at once frees the file so the
                ' reader can open it; a missing file then reads as empty.
                If Create AndAlso Not System.IO.File.Exists(filename) Then System.IO.File.Create(filename).Close()
                If Format = TriState.False Then
                    m_streamreader = New StreamReader(filename, Encoding.Default)
                Else
                    m_streamreader = New StreamReader(filename, True)
                End If
            Case IOMode.ForWriting
                m_streamwriter = New StreamWriter(filename, False, IIf(Format = TriState.True, Encoding.Unicode, Encoding.Default))
            Case IOMode.ForAppending
                m_streamwriter = New StreamWriter(filename, True, IIf(Format = TriState.True, Encoding.Unicode, Encoding.Default))
        End Select
        m_IOMode = IOMode
        Return True
    End Function

    ''' <summary>
    ''' Any exception thrown while closing is swallowed. Closing the writer flushes its buffered
    ''' text to the file.
    ''' </summary>
    Public Sub Close()
        Try
            If m_streamreader IsNot Nothing Then
                m_streamreader.Close()
                m_streamreader.Dispose()
            End If
            If m_streamwriter IsNot Nothing Then
                m_streamwriter.Close()
                m_streamwriter.Dispose()
            End If
        Catch
        End Try
    End Sub

    'read methods
    Public ReadOnly Property AtEndOfLine() As Boolean
        Get
            Err.Raise(1, , "Not Implemented")
        End Get
    End Property

    Public ReadOnly Property AtEndOfStream() As Boolean
        Get
            Return m_streamreader.EndOfStream
        End Get
    End Property

    Public Function Read(ByVal Characters As Long) As String
        ' The upper bound is Characters - 1, so 5 gives Chars(0 To 4). With only 3 characters
        ' left, count is 3 and the array shrinks to (0 To 2). At the end of the file, count is 0
        ' and the result is an empty string.
        Dim Chars(Characters - 1) As Char
        Dim count As Long = m_streamreader.Read(Chars, 0, Characters)
        If count < Characters Then
            ReDim Preserve Chars(count - 1)
        End If
        Return New String(Chars)
    End Function

    Public Function ReadBytes(ByVal bytecount As Long) As Byte()
        Dim Bytes(bytecount - 1) As Byte
        ' This reads the underlying stream directly, so it starts at that stream's position rather
        ' than after text the reader has already buffered.
        Dim count As Long = m_streamreader.BaseStream.Read(Bytes, 0, bytecount)
        If count < bytecount Then
            ReDim Preserve Bytes(count - 1)
        End If
        Return Bytes
    End Function

    Public Function ReadAll() As String
        ' Rewinding and then discarding the buffer makes the result the whole file, whatever was
        ' read before. Without the discard, stale buffered text would be returned first.
        m_streamreader.BaseStream.Seek(0, SeekOrigin.Begin)
        m_streamreader.DiscardBufferedData()
        Dim txt As String = m_streamreader.ReadToEnd()
        Return txt
    End Function

    Public Function ReadAllBytes() As Byte()
        ' The array is sized to the whole file. The buffer is discarded after the read so that
        ' later text reads do not return stale data.
        Dim Bytes(m_streamreader.BaseStream.Length - 1) As Byte
        m_streamreader.BaseStream.Seek(0, SeekOrigin.Begin)
        Dim count As Long = m_streamreader.BaseStream.Read(Bytes, 0, m_streamreader.BaseStream.Length)
        m_streamreader.DiscardBufferedData()
        If count < m_streamreader.BaseStream.Length Then
            ReDim Preserve Bytes(count - 1)
        End If
        Return Bytes
    End Function

    Public Function ReadLine() As String
        Return m_streamreader.ReadLine()
    End Function

    ''' <summary>
    ''' This reads one character per step. Past the end, Read returns -1, so extra steps have no
    ''' effect.
    ''' </summary>
    Public Sub Skip(ByVal Characters As Long)
        For i As Integer = 1 To Characters
            m_streamreader.Read()
        Next
    End Sub

    Public Sub SkipLine()
        m_streamreader.ReadLine()
    End Sub

    'write methods
    Public Sub Write(ByVal Text As String)
        m_streamwriter.Write(Text)
    End Sub

    Public Sub Write(ByVal bytes As Byte())
        ' Bytes bypass the writer's buffer, so earlier text is flushed first to keep the order.
        m_streamwriter.Flush()
        m_streamwriter.BaseStream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' A count of zero or less writes nothing.
    ''' </summary>
    Public Sub WriteBlankLines(ByVal Lines As Long)
        For i As Long = 1 To Lines
            m_streamwriter.WriteLine()
        Next
    End Sub

    Public Sub WriteLine(Optional ByVal Text As String = "")
        m_streamwriter.WriteLine(Text)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Close runs only on the first call, because the flag set afterwards makes every later
        ' call do nothing.
        If Not Me.disposedValue Then
            Try
                Me.Close()
            Catch

            End Try
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
