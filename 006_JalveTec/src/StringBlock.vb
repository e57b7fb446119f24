Imports System.Text

Public Class StringBlock
    Private strb As StringBuilder = New StringBuilder()

    ''' <summary>
    ''' Get returns everything sent so far; Set ignores the assigned value and only empties the
    ''' buffer.
    ''' </summary>
    Public Property HTMLsource() As String
        Get
            HTMLsource = strb.ToString
        End Get
        Set(ByVal Value As String)
            strb.Remove(0, strb.Length)
        End Set
    End Property

    Public Sub Send(ByRef html As String)
        strb.Append(html & vbNewLine)
    End Sub
End Class
