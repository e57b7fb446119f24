''' <summary>
''' Serializable address record: street, city, nl_sixpp value, plus latitude and longitude.
''' </summary>
<Serializable()> _
Public Class APIResult
    Public street As String = ""
    Public city As String = ""
    Public nl_sixpp As String = ""
    Public lat As Double = 0
    Public lng As Double = 0
End Class
