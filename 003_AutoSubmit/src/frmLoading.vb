''' <summary>
''' Callers should close this form themselves; its control box is hidden.
''' </summary>
Public Class frmLoading

End Class
