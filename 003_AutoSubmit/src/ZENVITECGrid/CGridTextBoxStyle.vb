' Defines a text-box grid column tied to a data field by name. The longer constructor chains to
' the shorter one, then sets the format, alignment, width, read-only flag, header text and null
' text in a single call.
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms

Namespace ZENVITECGrid
Public Class CGridTextBoxStyle
    Inherits DataGridTextBoxColumn

    ' Constructors
    Sub New(ByVal MappingName As String)
        MyBase.New()
        Me.MappingName = MappingName
    End Sub

    Sub New(ByVal MappingName As String, _
            ByVal Width As Integer, _
            ByVal Alignment As HorizontalAlignment, _
            ByVal [ReadOnly] As Boolean, _
            ByVal HeaderText As String, _
            ByVal NullText As String, _
            ByVal Format As String)

        ' Chaining first sets MappingName before any display property is assigned.
        Me.New(MappingName)
        MyBase.Format = Format
        MyBase.Alignment = Alignment
        MyBase.Width = Width
        MyBase.ReadOnly = [ReadOnly]
        MyBase.HeaderText = HeaderText
        MyBase.NullText = NullText

    End Sub

End Class
End Namespace
