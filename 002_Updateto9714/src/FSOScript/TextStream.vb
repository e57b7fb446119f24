' Wraps a StreamReader or a StreamWriter over one file to offer line, character and byte reads and
' writes. Open must be called first, and its mode decides which of the two is created. The read
' members work only after a ForReading open, and the write members only after ForWriting or
' ForAppending. Some byte members use the underlying stream directly. Close and Dispose release
' whichever object exists.
Imports System.IO

Namespace FSOScript
    Public Class TextStream
        Implements IDisposable

        Private m_streamreader As StreamReader
        Private m_streamwriter As StreamWriter
        Private m_IOMode As IOMode


        Friend Function Open(filename As String, Optional ByVal IOMode As IOMode = IOMode.ForReading, Optional ByVal Format As TriState = TriState.False, Optional ByVal Create As Boolean = True) As Boolean
            ' Opening and immediately closing the file creates it when Create is True, or throws
            ' when it is missing and Create is False, before any reader or writer is built.
            System.IO.File.Open(filename, If(Create, FileMode.OpenOrCreate, FileMode.Open), FileAccess.Read, FileShare.ReadWrite).Close()
            Select Case IOMode
                Case IOMode.ForReading
                    ' Reading with TriState.False uses the system default encoding, while True or
                    ' UseDefault lets the reader detect a byte order mark. Writing uses UTF-16
                    ' only for TriState.True.
                    If Format = TriState.False Then
                        m_streamreader = New StreamReader(filename, System.Text.Encoding.Default)
                    Else
                        m_streamreader = New StreamReader(filename, True)
                    End If
                Case IOMode.ForWriting
                    If Format = TriState.True Then
                        m_streamwriter = New StreamWriter(filename, False, System.Text.Encoding.Unicode)
                    Else
                        m_streamwriter = New StreamWriter(filename, False, System.Text.Encoding.Default)
                    End If
                Case IOMode.ForAppending
                    If Format = TriState.True Then
                        m_streamwriter = New StreamWriter(filename, True, System.Text.Encoding.Unicode)
                    Else
                        m_streamwriter = New StreamWriter(filename, True, System.Text.Encoding.Default)
                    End If
            End Select
            m_IOMode = IOMode
            Open = True
        End Function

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

            Catch ex As Exception

            End Try

        End Sub

        Public ReadOnly Property AtEndOfLine As Boolean
            Get
                Err.Raise(1,, "Not Implemented")
            End Get
        End Property

        Public ReadOnly Property AtEndOfStream As Boolean
            Get
                AtEndOfStream = m_streamreader.EndOfStream
            End Get
        End Property

        Public Function Read(Characters As Integer) As String
            Dim array(Characters - 1) As Char
            Dim count As Integer
            count = m_streamreader.Read(array, 0, Characters)
            ' Near the end the reader can return fewer characters. Asking for 10 with 4 left gives
            ' count 4, and the array is trimmed to indexes 0 to 3. At the end count is 0 and the
            ' result is empty.
            If count < Characters Then
                ReDim Preserve array(count - 1)
            End If
            Read = New String(array)

        End Function

        Public Function ReadBytes(bytecount As Integer) As Byte()
            Dim array(bytecount - 1) As Byte
            Dim count As Integer
            ' Reads straight from the underlying stream, so bytes already pulled into the reader's
            ' buffer by earlier text reads are passed over, and that buffer is not advanced.
            count = m_streamreader.BaseStream.Read(array, 0, bytecount)
            If count < bytecount Then
                ReDim Preserve array(count - 1)
            End If
            ReadBytes = array
        End Function

        Public Function ReadAll() As String
            ' Discarding the buffered data after the seek makes the reader start again from byte
            ' 0, so the whole file is returned even after earlier reads.
            m_streamreader.BaseStream.Seek(0, SeekOrigin.Begin)
            m_streamreader.DiscardBufferedData()
            ReadAll = m_streamreader.ReadToEnd
        End Function

        Public Function ReadAllBytes() As Byte()
            ' The array is sized to the whole file length. The stream is rewound before reading,
            ' and the array is trimmed if Read returns fewer bytes.
            Dim array(m_streamreader.BaseStream.Length - 1) As Byte
            Dim count As Integer
            m_streamreader.BaseStream.Seek(0, SeekOrigin.Begin)
            count = m_streamreader.BaseStream.Read(array, 0, m_streamreader.BaseStream.Length)

            If count < m_streamreader.BaseStream.Length Then
                ReDim Preserve array(count - 1)
            End If
            ReadAllBytes = array
        End Function

        Public Function ReadLine() As String
            ReadLine = m_streamreader.ReadLine()
        End Function

        Public Sub Skip(Characters As Integer)
            ' Characters are consumed one at a time. Past the end Read returns -1, so extra
            ' iterations do nothing.
            For i As Integer = 1 To Characters
                m_streamreader.Read()
            Next
        End Sub

        Public Sub SkipLine()
            m_streamreader.ReadLine()
        End Sub

        Public Sub Write(Text As String)
            m_streamwriter.Write(Text)
        End Sub

        Public Sub Write(bytes() As Byte)
            ' Flushing first pushes any text still buffered in the writer to the stream, so the
            ' raw bytes land after text written earlier.
            m_streamwriter.Flush()
            m_streamwriter.BaseStream.Write(bytes, 0, bytes.Length)
        End Sub

        Public Sub WriteBlankLines(Lines As Long)
            ' A count of zero or a negative count writes nothing.
            For i As Long = 1 To Lines
                m_streamwriter.WriteLine()
            Next
        End Sub

        Public Sub WriteLine(Optional ByVal Text As String = "")
            m_streamwriter.WriteLine(Text)
        End Sub

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The flag makes repeated Dispose calls close only once, and errors from Close are
            ' ignored.
            If Not Me.disposedValue Then
                Try
                    Call Close()
                Catch
                End Try
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class
End Namespace
