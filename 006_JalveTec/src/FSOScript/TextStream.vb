Imports System.IO
Imports System.Text


Namespace FSOScript

    ''' <summary>
    ''' Wraps either a StreamReader or a StreamWriter, chosen by Open; read members need a stream
    ''' opened ForReading and write members one opened for writing or appending, otherwise the unset
    ''' field throws NullReferenceException.
    ''' </summary>
    Public Class TextStream

        Implements IDisposable

        Private m_streamreader As StreamReader
        Private m_streamwriter As StreamWriter
        Private m_IOMode As JalveTec.FSOScript.IOMode

        Friend Function Open(ByVal filename As String, Optional ByVal IOMode As JalveTec.FSOScript.IOMode = IOMode.ForReading, Optional ByVal Format As TriState = TriState.[False], Optional ByVal Create As Boolean = True) As Boolean

            ' A missing file is made only when Create is True.
            If Not System.IO.File.Exists(filename) Then
                ' Missing file when reading: an empty file is created when Create is True so the
                ' reader can open it; with Create False the StreamReader constructor below throws
                ' FileNotFoundException.
                If IOMode = FSOScript.IOMode.ForReading Then
                    If Create Then System.IO.File.Create(filename).Dispose()
                ElseIf Not Create Then
                    ' For writing or appending, a missing file is refused when Create is False;
                    ' with Create True the StreamWriter below creates it.
                    Throw New FileNotFoundException("File not found", filename)
                End If
            End If

            Select Case IOMode
                Case FSOScript.IOMode.ForReading
                    ' TriState.False reads with the system ANSI code page; True or UseDefault lets
                    ' the reader detect a byte order mark, falling back to UTF-8 when none is
                    ' present.
                    If Format = TriState.False Then
                        m_streamreader = New StreamReader(filename, Encoding.Default)
                    Else
                        m_streamreader = New StreamReader(filename, True)
                    End If

                Case FSOScript.IOMode.ForWriting

                    ' Only TriState.True writes UTF-16 little-endian; False and UseDefault both
                    ' write in the system ANSI code page, and the False argument truncates an
                    ' existing file.
                    If Format = TriState.[True] Then
                        m_streamwriter = New StreamWriter(filename, False, Encoding.Unicode)
                    Else
                        m_streamwriter = New StreamWriter(filename, False, Encoding.Default)
                    End If

                Case FSOScript.IOMode.ForAppending
                    If Format = TriState.[True] Then
                        m_streamwriter = New StreamWriter(filename, True, Encoding.Unicode)
                    Else
                        m_streamwriter = New StreamWriter(filename, True, Encoding.Default)
                    End If
            End Select

            m_IOMode = IOMode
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

            Catch
                Throw
            End Try

        End Sub


        Public ReadOnly Property AtEndOfLine() As Boolean
            Get
                'Not matching to FSO
                Err.Raise(1, , "Not Implemented")
            End Get
        End Property


        Public ReadOnly Property AtEndOfStream() As Boolean
            'True if read at end of Stream
            Get
                Return m_streamreader.EndOfStream
            End Get
        End Property


        Public Function Read(ByVal Characters As Integer) As String

            Dim buffer As Char()
            Dim actuallength As Integer

            ReDim buffer(Characters - 1)
            actuallength = m_streamreader.Read(buffer, 0, Characters)

            ' StreamReader.Read can return fewer characters than asked, so the buffer is trimmed
            ' to the count read. Example: asking for 10 with 4 left gives a 4-character string,
            ' and at end of stream ReDim to -1 yields an empty string.
            If actuallength < Characters Then
                ReDim Preserve buffer(actuallength - 1)
            End If

            Return New String(buffer)

        End Function

        Public Function ReadBytes(ByVal bytecount As Integer) As Byte()

            Dim buffer As Byte()
            Dim actuallength As Integer

            ReDim buffer(bytecount - 1)
            ' Reads bytes straight from the underlying stream at its current position, which after
            ' text reads may be ahead of what the reader has returned, since the reader fills its
            ' own buffer in advance.
            actuallength = m_streamreader.BaseStream.Read(buffer, 0, bytecount)

            If actuallength < bytecount Then
                ReDim Preserve buffer(actuallength - 1)
            End If

            Return buffer

        End Function


        Public Function ReadAll() As String

            ' Rewinds to the start, and DiscardBufferedData drops characters the reader already
            ' buffered; without it those stale characters would be returned ahead of the file's
            ' beginning.
            m_streamreader.BaseStream.Seek(0, SeekOrigin.Begin)
            m_streamreader.DiscardBufferedData()
            Return m_streamreader.ReadToEnd

        End Function


        Public Function ReadAllBytes() As Byte()

            Dim buffer As Byte()
            Dim actuallength As Integer

            ' Buffer sized to the whole stream length; a short Read trims it to the bytes actually
            ' read.
            ReDim buffer(m_streamreader.BaseStream.Length - 1)

            m_streamreader.BaseStream.Seek(0, SeekOrigin.Begin)
            actuallength = m_streamreader.BaseStream.Read(buffer, 0, m_streamreader.BaseStream.Length)

            If actuallength < m_streamreader.BaseStream.Length Then
                ReDim Preserve buffer(actuallength - 1)
            End If

            Return buffer

        End Function


        Public Function ReadLine() As String

            Return m_streamreader.ReadLine

        End Function

        Public Sub Skip(ByVal Characters As Integer)
            'Skip the Specified number of characters

            For i As Integer = 1 To Characters
                ' Reads one character at a time; past the end Read returns -1, so skipping beyond
                ' the end raises nothing.
                m_streamreader.Read()
            Next

        End Sub


        Public Sub SkipLine()
            'Move to the next LINE

            'Read to the end of the line we are on. Result is discarded
            Call m_streamreader.ReadLine()

        End Sub


        Public Overloads Sub Write(ByVal Text As String)

            m_streamwriter.Write(Text)

        End Sub

        Public Overloads Sub Write(ByVal bytes As Byte())

            ' Flushes pending text first so it lands in the file before these bytes; otherwise
            ' buffered text would be written after them.
            m_streamwriter.Flush()
            m_streamwriter.BaseStream.Write(bytes, 0, bytes.Length)

        End Sub


        Public Sub WriteBlankLines(ByVal Lines As Long)
            'Write the Specified number of Blank Lines out

            For i As Long = 1 To Lines
                m_streamwriter.WriteLine()
            Next

        End Sub


        Public Overloads Sub WriteLine(Optional ByVal Text As String = "")

            ' Write out the text and a newline Char
            m_streamwriter.WriteLine(Text)

        End Sub


#Region "IDisposable Support"
        ' To detect redundant calls
        Private disposedValue As Boolean = False

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' The disposing branch is empty; Close runs on the first call only, and any exception
            ' from it is swallowed.
            If Not Me.disposedValue Then
                If disposing Then

                End If

                Try
                    Me.Close()
                Catch

                End Try

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region


    End Class
End Namespace
