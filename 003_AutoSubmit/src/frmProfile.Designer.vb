<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProfile
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.sbProfile = New System.Windows.Forms.ComboBox()
        Me.lblProfile = New System.Windows.Forms.Label()
        Me.btCancel = New System.Windows.Forms.Button()
        Me.btOpen = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'sbProfile
        '
        Me.sbProfile.FormattingEnabled = True
        Me.sbProfile.Location = New System.Drawing.Point(87, 12)
        Me.sbProfile.Name = "sbProfile"
        Me.sbProfile.Size = New System.Drawing.Size(179, 21)
        Me.sbProfile.TabIndex = 1
        '
        'lblProfile
        '
        Me.lblProfile.AutoSize = True
        Me.lblProfile.Location = New System.Drawing.Point(12, 15)
        Me.lblProfile.Name = "lblProfile"
        Me.lblProfile.Size = New System.Drawing.Size(69, 13)
        Me.lblProfile.TabIndex = 1
        Me.lblProfile.Text = "Select Profile"
        '
        'btCancel
        '
        Me.btCancel.Location = New System.Drawing.Point(12, 52)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.Size = New System.Drawing.Size(98, 29)
        Me.btCancel.TabIndex = 3
        Me.btCancel.Text = "Cancel"
        Me.btCancel.UseVisualStyleBackColor = True
        '
        'btOpen
        '
        Me.btOpen.Location = New System.Drawing.Point(168, 52)
        Me.btOpen.Name = "btOpen"
        Me.btOpen.Size = New System.Drawing.Size(98, 29)
        Me.btOpen.TabIndex = 2
        Me.btOpen.Text = "Open Profile"
        Me.btOpen.UseVisualStyleBackColor = True
        '
        'frmProfile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(286, 101)
        Me.ControlBox = False
        Me.Controls.Add(Me.btOpen)
        Me.Controls.Add(Me.btCancel)
        Me.Controls.Add(Me.lblProfile)
        Me.Controls.Add(Me.sbProfile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmProfile"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Open Profile"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents sbProfile As System.Windows.Forms.ComboBox
    Friend WithEvents lblProfile As System.Windows.Forms.Label
    Friend WithEvents btCancel As System.Windows.Forms.Button
    Friend WithEvents btOpen As System.Windows.Forms.Button
End Class
