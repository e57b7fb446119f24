Imports System.IO

Namespace FSOScript

    ''' <summary>
    ''' Holds either a StreamReader or a StreamWriter, created by Open according to the mode.
    ''' Reading members use only the reader and writing members only the writer, so each works only
    ''' after Open in the matching mode.
    ''' </summary>
    Public Class TextStream
        Implements IDisposable

        Private m_streamreader As StreamReader
        Private m_streamwriter As StreamWriter

        Private m_IOMode As IOMode

        ''' <summary>
        ''' Returns True once the reader or writer exists; failures surface as exceptions instead.
        ''' Format picks the encoding asymmetrically: reading uses Encoding.Default only for False,
        ''' while writing uses UTF-16 only for True.
        ''' </summary>
        Friend Function Open(ByVal filename As String, Optional ByVal IOMode As IOMode = IOMode.ForReading, Optional ByVal Format As TriState = TriState.[False], Optional ByVal Create As Boolean = True) As Boolean
            ' 1 = for reading
            ' 2 = for writing
            ' 8 = for appending
            If Create AndAlso Not System.IO.File.Exists(filename) Then System.IO.File.Create(filename).Dispose()

            Select Case IOMode
                Case IOMode.ForReading
                    If Format = TriState.[False] Then
                        m_streamreader = New StreamReader(filename, System.Text.Encoding.[Default])
                        ' ASCII
                    Else
                        ' Any Format other than False detects the encoding from a byte order mark,
                        ' falling back to UTF-8 when none is present.
                        m_streamreader = New StreamReader(filename, True)
                        ' UNICODE
                    End If
                    Exit Select
                Case IOMode.ForWriting
                    If Format = TriState.[True] Then
                        ' Append False truncates an existing file, while the appending branches
                        ' below keep its contents and write after them.
                        m_streamwriter = New StreamWriter(filename, False, System.Text.Encoding.Unicode)
                        ' UNICODE
                    Else
                        m_streamwriter = New StreamWriter(filename, False, System.Text.Encoding.[Default])
                        ' ASCII
                    End If
                    Exit Select
                Case IOMode.ForAppending
                    If Format = TriState.[True] Then
                        m_streamwriter = New StreamWriter(filename, True, System.Text.Encoding.Unicode)
                        ' UNICODE
                    Else
                        m_streamwriter = New StreamWriter(filename, True, System.Text.Encoding.[Default])
                        ' ASCII
                    End If
                    Exit Select
            End Select

            m_IOMode = IOMode
            Return True
        End Function

        ''' <summary>
        ''' Closes whichever streams exist and swallows any exception; the fields keep their closed
        ''' objects, so later reads or writes throw ObjectDisposedException.
        ''' </summary>
        Public Sub Close()
            Try
                If Not (m_streamreader Is Nothing) Then
                    m_streamreader.Close()
                    m_streamreader.Dispose()
                End If
                If Not (m_streamwriter Is Nothing) Then
                    m_streamwriter.Close()
                    m_streamwriter.Dispose()
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Always raises error 1, so reading this property never returns a value.
        ''' </summary>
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

        ''' <summary>
        ''' Trims the buffer to the count actually read: asking for 10 with 4 left returns 4
        ''' characters, and with none left an empty string.
        ''' </summary>
        Public Function Read(ByVal Characters As Integer) As String
            Dim cbuffer As Char() = New Char(Characters - 1) {}
            Dim num As Integer = m_streamreader.Read(cbuffer, 0, Characters)
            If num < Characters Then
                ReDim Preserve cbuffer(num - 1)
            End If
            Return New String(cbuffer)
        End Function

        Public Function ReadBytes(ByVal bytecount As Integer) As Byte()
            Dim buffer As Byte() = New Byte(bytecount - 1) {}
            ' Reads the underlying stream directly, so after text reads the bytes start where the
            ' reader's buffering left the stream, not after the last character returned.
            Dim num As Integer = m_streamreader.BaseStream.Read(buffer, 0, bytecount)
            If num < bytecount Then
                ReDim Preserve buffer(num - 1)
            End If
            Return buffer
        End Function

        Public Function ReadAll() As String
            ' Seeking alone is not enough because the reader keeps buffered characters; discarding
            ' them makes ReadToEnd return the whole file whatever was read before.
            m_streamreader.BaseStream.Seek(0, SeekOrigin.Begin)
            m_streamreader.DiscardBufferedData()
            Return m_streamreader.ReadToEnd()
        End Function

        Public Function ReadAllBytes() As Byte()
            ' Reads the whole stream from the start in one call, trimming if fewer bytes arrive;
            ' buffered text is discarded so later text reads continue from the new position.
            Dim buffer As Byte() = New Byte(m_streamreader.BaseStream.Length - 1) {}
            m_streamreader.BaseStream.Seek(0, SeekOrigin.Begin)
            Dim num As Integer = m_streamreader.BaseStream.Read(buffer, 0, CInt(Fix(m_streamreader.BaseStream.Length)))
            m_streamreader.DiscardBufferedData()
            If num < m_streamreader.BaseStream.Length Then
                ReDim Preserve buffer(num - 1)
            End If
            Return buffer
        End Function

        Public Function ReadLine() As String
            Return m_streamreader.ReadLine()
        End Function

        Public Sub Skip(ByVal Characters As Integer)
            Dim i As Integer
            ' Past the end Read returns -1 without error, so skipping beyond the end does nothing
            ' more; counts below 1 skip nothing.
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

        Public Sub Write(ByVal bytes As Byte())
            ' Flushing first pushes text already buffered by the writer into the file, so raw
            ' bytes land after it rather than before.
            m_streamwriter.Flush()
            m_streamwriter.BaseStream.Write(bytes, 0, bytes.Length)
        End Sub

        Public Sub WriteBlankLines(ByVal Lines As Long)
            Dim i As Long

            For i = 1 To Lines

                m_streamwriter.WriteLine()

            Next
        End Sub

        Public Sub WriteLine(Optional ByVal Text As String = "")
            m_streamwriter.WriteLine(Text)
        End Sub

#Region "IDisposable Support"

        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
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

    ''' <summary>
    ''' Typed list over CollectionBase; the indexer casts the stored item back to File, and an
    ''' out-of-range index throws.
    ''' </summary>
    Public Class Files
        Inherits CollectionBase

        Default Public Property Item(ByVal index As Integer) As File
            Get
                Return CType(List(index), File)
            End Get
            Set(ByVal Value As File)
                List(index) = Value
            End Set
        End Property

        Public Sub Add(ByVal value As File)
            List.Add(value)
        End Sub

    End Class

    ''' <summary>
    ''' Same typed-list pattern as Files, holding Folder items.
    ''' </summary>
    Public Class Folders
        Inherits CollectionBase

        Default Public Property Item(ByVal index As Integer) As Folder
            Get
                Return CType(List(index), Folder)
            End Get
            Set(ByVal Value As Folder)
                List(index) = Value
            End Set
        End Property

        Public Sub Add(ByVal value As Folder)
            List.Add(value)
        End Sub

    End Class

End Namespace
