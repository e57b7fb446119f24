''' <summary>
''' Serializable reply holding a status string and a list of APIResult entries.
''' </summary>
<Serializable()> _
Public Class APIResponse
    Public status As String = ""
    Public results As List(Of APIResult)
End Class
