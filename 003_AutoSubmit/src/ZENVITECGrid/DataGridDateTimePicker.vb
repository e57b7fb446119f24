' A date-time picker that drops the first key message it gets after gaining focus.
Namespace ZENVITECGrid
Public Class DataGridDateTimePicker
    Inherits System.Windows.Forms.DateTimePicker
    Private bIgnoreNextMessage As Boolean

    Public Sub New()
        Me.bIgnoreNextMessage = False
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        Me.bIgnoreNextMessage = True
    End Sub

    Protected Overrides Function ProcessKeyMessage(ByRef m As System.Windows.Forms.Message) As Boolean
        ' OnGotFocus sets this flag. Returning True marks that one message as handled, so the base
        ' class never processes it.
        If Me.bIgnoreNextMessage Then
            Me.bIgnoreNextMessage = False
            Return True
        End If

        Return MyBase.ProcessKeyMessage(m)
    End Function
End Class
End Namespace
