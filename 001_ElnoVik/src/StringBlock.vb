Imports System.Text

Public Class StringBlock
    Dim strb As StringBuilder = New StringBuilder()

    ''' <summary>
    ''' The setter ignores Value and only empties the buffer.
    ''' </summary>
    Public Property HTMLsource() As String
        Get
            Return strb.ToString()
        End Get
        Set(Value As String)
            strb.Remove(0, strb.Length)
        End Set
    End Property

    ''' <summary>
    ''' Each call appends html followed by CRLF.
    ''' </summary>
    Public Sub Send(ByRef html As String)
        strb.Append(html & vbCrLf)
    End Sub

End Class
