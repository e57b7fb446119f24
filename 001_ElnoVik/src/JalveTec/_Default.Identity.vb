Namespace JalveTec
Partial Public Class _Default

    ''' <summary>
    ''' The new administrator's UserID: a GUID, the same kind of id the portal's signup gives a member.
    ''' </summary>
    Public Function Generate_UserID() As String
        Return modIdentity.Generate_GUID()
    End Function

End Class
End Namespace
