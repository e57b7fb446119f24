<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBrowser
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
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser
        Me.Button1 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.lblCurrent = New System.Windows.Forms.Label
        Me.txtURL = New System.Windows.Forms.TextBox
        Me.lblURL = New System.Windows.Forms.Label
        Me.btRefresh = New System.Windows.Forms.Button
        Me.btExit = New System.Windows.Forms.Button
        Me.btAutoFill = New System.Windows.Forms.Button
        Me.btPaid = New System.Windows.Forms.Button
        Me.lblLoading = New System.Windows.Forms.Label
        Me.btSkip = New System.Windows.Forms.Button
        Me.btChangeURL = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Location = New System.Drawing.Point(4, 68)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(972, 484)
        Me.WebBrowser1.TabIndex = 8
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(285, 35)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(84, 21)
        Me.Button1.TabIndex = 6
        Me.Button1.Text = "Next Site"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(15, 35)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(84, 21)
        Me.Button2.TabIndex = 3
        Me.Button2.Text = "Delete Site"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'lblCurrent
        '
        Me.lblCurrent.AutoSize = True
        Me.lblCurrent.Location = New System.Drawing.Point(1239, 12)
        Me.lblCurrent.Name = "lblCurrent"
        Me.lblCurrent.Size = New System.Drawing.Size(13, 13)
        Me.lblCurrent.TabIndex = 3
        Me.lblCurrent.Text = "0"
        '
        'txtURL
        '
        Me.txtURL.Location = New System.Drawing.Point(89, 9)
        Me.txtURL.Name = "txtURL"
        Me.txtURL.Size = New System.Drawing.Size(272, 20)
        Me.txtURL.TabIndex = 1
        '
        'lblURL
        '
        Me.lblURL.AutoSize = True
        Me.lblURL.Location = New System.Drawing.Point(12, 12)
        Me.lblURL.Name = "lblURL"
        Me.lblURL.Size = New System.Drawing.Size(71, 13)
        Me.lblURL.TabIndex = 5
        Me.lblURL.Text = "Website URL"
        '
        'btRefresh
        '
        Me.btRefresh.Location = New System.Drawing.Point(367, 8)
        Me.btRefresh.Name = "btRefresh"
        Me.btRefresh.Size = New System.Drawing.Size(84, 21)
        Me.btRefresh.TabIndex = 2
        Me.btRefresh.Text = "Refresh"
        Me.btRefresh.UseVisualStyleBackColor = True
        '
        'btExit
        '
        Me.btExit.Location = New System.Drawing.Point(547, 8)
        Me.btExit.Name = "btExit"
        Me.btExit.Size = New System.Drawing.Size(84, 21)
        Me.btExit.TabIndex = 7
        Me.btExit.Text = "Exit"
        Me.btExit.UseVisualStyleBackColor = True
        '
        'btAutoFill
        '
        Me.btAutoFill.Location = New System.Drawing.Point(457, 8)
        Me.btAutoFill.Name = "btAutoFill"
        Me.btAutoFill.Size = New System.Drawing.Size(84, 21)
        Me.btAutoFill.TabIndex = 5
        Me.btAutoFill.Text = "Auto Fill"
        Me.btAutoFill.UseVisualStyleBackColor = True
        '
        'btPaid
        '
        Me.btPaid.Location = New System.Drawing.Point(195, 35)
        Me.btPaid.Name = "btPaid"
        Me.btPaid.Size = New System.Drawing.Size(84, 21)
        Me.btPaid.TabIndex = 4
        Me.btPaid.Text = "Mark Paid"
        Me.btPaid.UseVisualStyleBackColor = True
        '
        'lblLoading
        '
        Me.lblLoading.AutoSize = True
        Me.lblLoading.Location = New System.Drawing.Point(544, 39)
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.Size = New System.Drawing.Size(57, 13)
        Me.lblLoading.TabIndex = 9
        Me.lblLoading.Text = "Loading ..."
        '
        'btSkip
        '
        Me.btSkip.Location = New System.Drawing.Point(375, 35)
        Me.btSkip.Name = "btSkip"
        Me.btSkip.Size = New System.Drawing.Size(84, 21)
        Me.btSkip.TabIndex = 10
        Me.btSkip.Text = "Skip Site"
        Me.btSkip.UseVisualStyleBackColor = True
        '
        'btChangeURL
        '
        Me.btChangeURL.Location = New System.Drawing.Point(105, 35)
        Me.btChangeURL.Name = "btChangeURL"
        Me.btChangeURL.Size = New System.Drawing.Size(84, 21)
        Me.btChangeURL.TabIndex = 11
        Me.btChangeURL.Text = "Change URL"
        Me.btChangeURL.UseVisualStyleBackColor = True
        '
        'frmBrowser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(984, 564)
        Me.Controls.Add(Me.btChangeURL)
        Me.Controls.Add(Me.btSkip)
        Me.Controls.Add(Me.lblLoading)
        Me.Controls.Add(Me.btPaid)
        Me.Controls.Add(Me.btAutoFill)
        Me.Controls.Add(Me.btExit)
        Me.Controls.Add(Me.btRefresh)
        Me.Controls.Add(Me.lblURL)
        Me.Controls.Add(Me.txtURL)
        Me.Controls.Add(Me.lblCurrent)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.WebBrowser1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmBrowser"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Submit to Websites"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents lblCurrent As System.Windows.Forms.Label
    Friend WithEvents txtURL As System.Windows.Forms.TextBox
    Friend WithEvents lblURL As System.Windows.Forms.Label
    Friend WithEvents btRefresh As System.Windows.Forms.Button
    Friend WithEvents btExit As System.Windows.Forms.Button
    Friend WithEvents btAutoFill As System.Windows.Forms.Button
    Friend WithEvents btPaid As System.Windows.Forms.Button
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents btSkip As System.Windows.Forms.Button
    Friend WithEvents btChangeURL As System.Windows.Forms.Button

End Class
