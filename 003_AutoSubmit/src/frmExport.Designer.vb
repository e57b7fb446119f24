<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExport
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
        Me.btSuccessful = New System.Windows.Forms.Button
        Me.btFailed = New System.Windows.Forms.Button
        Me.btPaid = New System.Windows.Forms.Button
        Me.lblSelect = New System.Windows.Forms.Label
        Me.btExit = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btSuccessful
        '
        Me.btSuccessful.Location = New System.Drawing.Point(12, 38)
        Me.btSuccessful.Name = "btSuccessful"
        Me.btSuccessful.Size = New System.Drawing.Size(107, 35)
        Me.btSuccessful.TabIndex = 0
        Me.btSuccessful.Text = "Successful Sites"
        Me.btSuccessful.UseVisualStyleBackColor = True
        '
        'btFailed
        '
        Me.btFailed.Location = New System.Drawing.Point(125, 38)
        Me.btFailed.Name = "btFailed"
        Me.btFailed.Size = New System.Drawing.Size(107, 35)
        Me.btFailed.TabIndex = 1
        Me.btFailed.Text = "Failed Sites"
        Me.btFailed.UseVisualStyleBackColor = True
        '
        'btPaid
        '
        Me.btPaid.Location = New System.Drawing.Point(12, 79)
        Me.btPaid.Name = "btPaid"
        Me.btPaid.Size = New System.Drawing.Size(107, 35)
        Me.btPaid.TabIndex = 2
        Me.btPaid.Text = "Paid Sites"
        Me.btPaid.UseVisualStyleBackColor = True
        '
        'lblSelect
        '
        Me.lblSelect.AutoSize = True
        Me.lblSelect.Location = New System.Drawing.Point(9, 9)
        Me.lblSelect.Name = "lblSelect"
        Me.lblSelect.Size = New System.Drawing.Size(151, 13)
        Me.lblSelect.TabIndex = 3
        Me.lblSelect.Text = "Select what you wish to export"
        '
        'btExit
        '
        Me.btExit.Location = New System.Drawing.Point(125, 79)
        Me.btExit.Name = "btExit"
        Me.btExit.Size = New System.Drawing.Size(107, 35)
        Me.btExit.TabIndex = 4
        Me.btExit.Text = "Cancel / Exit"
        Me.btExit.UseVisualStyleBackColor = True
        '
        'frmExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(245, 129)
        Me.ControlBox = False
        Me.Controls.Add(Me.btExit)
        Me.Controls.Add(Me.lblSelect)
        Me.Controls.Add(Me.btPaid)
        Me.Controls.Add(Me.btFailed)
        Me.Controls.Add(Me.btSuccessful)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmExport"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Export Options"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btSuccessful As System.Windows.Forms.Button
    Friend WithEvents btFailed As System.Windows.Forms.Button
    Friend WithEvents btPaid As System.Windows.Forms.Button
    Friend WithEvents lblSelect As System.Windows.Forms.Label
    Friend WithEvents btExit As System.Windows.Forms.Button
End Class
