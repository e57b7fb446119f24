''' <summary>
''' Serializable holder for one error message string, empty by default.
''' </summary>
<Serializable()> _
Public Class APIError
    Public message As String = ""
End Class
