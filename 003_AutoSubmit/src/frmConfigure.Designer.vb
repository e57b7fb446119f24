<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigure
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblProfile = New System.Windows.Forms.Label()
        Me.txtProfile = New System.Windows.Forms.TextBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.lblURL = New System.Windows.Forms.Label()
        Me.txtURL = New System.Windows.Forms.TextBox()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.lblMetaKeywords = New System.Windows.Forms.Label()
        Me.txtMetaKeywords = New System.Windows.Forms.TextBox()
        Me.lblMetaDescription = New System.Windows.Forms.Label()
        Me.txtMetaDescription = New System.Windows.Forms.TextBox()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblEmail = New System.Windows.Forms.Label()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.btSave = New System.Windows.Forms.Button()
        Me.btCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblProfile
        '
        Me.lblProfile.AutoSize = True
        Me.lblProfile.Location = New System.Drawing.Point(12, 18)
        Me.lblProfile.Name = "lblProfile"
        Me.lblProfile.Size = New System.Drawing.Size(100, 13)
        Me.lblProfile.TabIndex = 0
        Me.lblProfile.Text = "Profile Name"
        '
        'txtProfile
        '
        Me.txtProfile.Location = New System.Drawing.Point(118, 15)
        Me.txtProfile.Name = "txtProfile"
        Me.txtProfile.Size = New System.Drawing.Size(260, 20)
        Me.txtProfile.TabIndex = 1
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Location = New System.Drawing.Point(12, 48)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(100, 13)
        Me.lblTitle.TabIndex = 2
        Me.lblTitle.Text = "Website Title"
        '
        'txtTitle
        '
        Me.txtTitle.Location = New System.Drawing.Point(118, 45)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.Size = New System.Drawing.Size(260, 20)
        Me.txtTitle.TabIndex = 3
        '
        'lblURL
        '
        Me.lblURL.AutoSize = True
        Me.lblURL.Location = New System.Drawing.Point(12, 78)
        Me.lblURL.Name = "lblURL"
        Me.lblURL.Size = New System.Drawing.Size(100, 13)
        Me.lblURL.TabIndex = 4
        Me.lblURL.Text = "Website URL"
        '
        'txtURL
        '
        Me.txtURL.Location = New System.Drawing.Point(118, 75)
        Me.txtURL.Name = "txtURL"
        Me.txtURL.Size = New System.Drawing.Size(260, 20)
        Me.txtURL.TabIndex = 5
        '
        'lblDescription
        '
        Me.lblDescription.AutoSize = True
        Me.lblDescription.Location = New System.Drawing.Point(12, 108)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(100, 13)
        Me.lblDescription.TabIndex = 6
        Me.lblDescription.Text = "Description"
        '
        'txtDescription
        '
        Me.txtDescription.Multiline = True
        Me.txtDescription.Location = New System.Drawing.Point(118, 105)
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(260, 48)
        Me.txtDescription.TabIndex = 7
        '
        'lblMetaKeywords
        '
        Me.lblMetaKeywords.AutoSize = True
        Me.lblMetaKeywords.Location = New System.Drawing.Point(12, 166)
        Me.lblMetaKeywords.Name = "lblMetaKeywords"
        Me.lblMetaKeywords.Size = New System.Drawing.Size(100, 13)
        Me.lblMetaKeywords.TabIndex = 8
        Me.lblMetaKeywords.Text = "Meta Keywords"
        '
        'txtMetaKeywords
        '
        Me.txtMetaKeywords.Location = New System.Drawing.Point(118, 163)
        Me.txtMetaKeywords.Name = "txtMetaKeywords"
        Me.txtMetaKeywords.Size = New System.Drawing.Size(260, 20)
        Me.txtMetaKeywords.TabIndex = 9
        '
        'lblMetaDescription
        '
        Me.lblMetaDescription.AutoSize = True
        Me.lblMetaDescription.Location = New System.Drawing.Point(12, 196)
        Me.lblMetaDescription.Name = "lblMetaDescription"
        Me.lblMetaDescription.Size = New System.Drawing.Size(100, 13)
        Me.lblMetaDescription.TabIndex = 10
        Me.lblMetaDescription.Text = "Meta Description"
        '
        'txtMetaDescription
        '
        Me.txtMetaDescription.Multiline = True
        Me.txtMetaDescription.Location = New System.Drawing.Point(118, 193)
        Me.txtMetaDescription.Name = "txtMetaDescription"
        Me.txtMetaDescription.Size = New System.Drawing.Size(260, 48)
        Me.txtMetaDescription.TabIndex = 11
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(12, 254)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(100, 13)
        Me.lblName.TabIndex = 12
        Me.lblName.Text = "Your Name"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(118, 251)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(260, 20)
        Me.txtName.TabIndex = 13
        '
        'lblEmail
        '
        Me.lblEmail.AutoSize = True
        Me.lblEmail.Location = New System.Drawing.Point(12, 284)
        Me.lblEmail.Name = "lblEmail"
        Me.lblEmail.Size = New System.Drawing.Size(100, 13)
        Me.lblEmail.TabIndex = 14
        Me.lblEmail.Text = "Your Email"
        '
        'txtEmail
        '
        Me.txtEmail.Location = New System.Drawing.Point(118, 281)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(260, 20)
        Me.txtEmail.TabIndex = 15
        '
        'btCancel
        '
        Me.btCancel.Location = New System.Drawing.Point(12, 316)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.Size = New System.Drawing.Size(87, 29)
        Me.btCancel.TabIndex = 16
        Me.btCancel.Text = "Cancel"
        Me.btCancel.UseVisualStyleBackColor = True
        '
        'btSave
        '
        Me.btSave.Location = New System.Drawing.Point(291, 316)
        Me.btSave.Name = "btSave"
        Me.btSave.Size = New System.Drawing.Size(87, 29)
        Me.btSave.TabIndex = 17
        Me.btSave.Text = "Save Profile"
        Me.btSave.UseVisualStyleBackColor = True
        '
        'frmConfigure
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(392, 376)
        Me.ControlBox = False
        Me.Controls.Add(Me.btCancel)
        Me.Controls.Add(Me.btSave)
        Me.Controls.Add(Me.txtProfile)
        Me.Controls.Add(Me.lblProfile)
        Me.Controls.Add(Me.txtTitle)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.txtURL)
        Me.Controls.Add(Me.lblURL)
        Me.Controls.Add(Me.txtDescription)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.txtMetaKeywords)
        Me.Controls.Add(Me.lblMetaKeywords)
        Me.Controls.Add(Me.txtMetaDescription)
        Me.Controls.Add(Me.lblMetaDescription)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.txtEmail)
        Me.Controls.Add(Me.lblEmail)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfigure"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configure Profile"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblProfile As System.Windows.Forms.Label
    Friend WithEvents txtProfile As System.Windows.Forms.TextBox
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents txtTitle As System.Windows.Forms.TextBox
    Friend WithEvents lblURL As System.Windows.Forms.Label
    Friend WithEvents txtURL As System.Windows.Forms.TextBox
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents lblMetaKeywords As System.Windows.Forms.Label
    Friend WithEvents txtMetaKeywords As System.Windows.Forms.TextBox
    Friend WithEvents lblMetaDescription As System.Windows.Forms.Label
    Friend WithEvents txtMetaDescription As System.Windows.Forms.TextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblEmail As System.Windows.Forms.Label
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents btSave As System.Windows.Forms.Button
    Friend WithEvents btCancel As System.Windows.Forms.Button
End Class
