<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.Button1 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.dgDirectories = New System.Windows.Forms.DataGrid
        Me.sbPR = New System.Windows.Forms.ComboBox
        Me.lblPR = New System.Windows.Forms.Label
        Me.Button3 = New System.Windows.Forms.Button
        Me.sbPRValue = New System.Windows.Forms.ComboBox
        Me.btLoadProfile = New System.Windows.Forms.Button
        Me.btConfig = New System.Windows.Forms.Button
        Me.lblProfileName = New System.Windows.Forms.Label
        Me.lblLine1 = New System.Windows.Forms.Label
        Me.lblLine3 = New System.Windows.Forms.Label
        Me.lblLine2 = New System.Windows.Forms.Label
        Me.lblProfile = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.lblTotalSites = New System.Windows.Forms.Label
        Me.lblTotalPaying = New System.Windows.Forms.Label
        Me.lblTotalSuccess = New System.Windows.Forms.Label
        Me.lblTotalFailed = New System.Windows.Forms.Label
        Me.lblTotalDeleted = New System.Windows.Forms.Label
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.mnFile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnLoadProfile = New System.Windows.Forms.ToolStripMenuItem
        Me.mnExit = New System.Windows.Forms.ToolStripMenuItem
        Me.mnOptions = New System.Windows.Forms.ToolStripMenuItem
        Me.mnExport = New System.Windows.Forms.ToolStripMenuItem
        Me.mnHelp = New System.Windows.Forms.ToolStripMenuItem
        Me.mnRegister = New System.Windows.Forms.ToolStripMenuItem
        Me.mnWebsite = New System.Windows.Forms.ToolStripMenuItem
        Me.CheckForUpdatesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.mnAbout = New System.Windows.Forms.ToolStripMenuItem
        Me.cbSites = New System.Windows.Forms.ComboBox
        CType(Me.dgDirectories, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(658, 375)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(94, 30)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "Manual Submit"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(658, 411)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(94, 29)
        Me.Button2.TabIndex = 2
        Me.Button2.Text = "Exit"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'dgDirectories
        '
        Me.dgDirectories.AlternatingBackColor = System.Drawing.Color.Green
        Me.dgDirectories.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.dgDirectories.DataMember = ""
        Me.dgDirectories.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.dgDirectories.Location = New System.Drawing.Point(12, 27)
        Me.dgDirectories.Name = "dgDirectories"
        Me.dgDirectories.Size = New System.Drawing.Size(632, 413)
        Me.dgDirectories.TabIndex = 4
        '
        'sbPR
        '
        Me.sbPR.FormattingEnabled = True
        Me.sbPR.Items.AddRange(New Object() {"ALL", "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10"})
        Me.sbPR.Location = New System.Drawing.Point(683, 39)
        Me.sbPR.Name = "sbPR"
        Me.sbPR.Size = New System.Drawing.Size(69, 21)
        Me.sbPR.TabIndex = 5
        '
        'lblPR
        '
        Me.lblPR.AutoSize = True
        Me.lblPR.Location = New System.Drawing.Point(655, 42)
        Me.lblPR.Name = "lblPR"
        Me.lblPR.Size = New System.Drawing.Size(22, 13)
        Me.lblPR.TabIndex = 6
        Me.lblPR.Text = "PR"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(658, 120)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(94, 30)
        Me.Button3.TabIndex = 7
        Me.Button3.Text = "Apply Filter"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'sbPRValue
        '
        Me.sbPRValue.FormattingEnabled = True
        Me.sbPRValue.Items.AddRange(New Object() {"Equal To", "Not Equal To", "Greater Than", "Less Than"})
        Me.sbPRValue.Location = New System.Drawing.Point(658, 66)
        Me.sbPRValue.Name = "sbPRValue"
        Me.sbPRValue.Size = New System.Drawing.Size(94, 21)
        Me.sbPRValue.TabIndex = 8
        '
        'btLoadProfile
        '
        Me.btLoadProfile.Location = New System.Drawing.Point(659, 177)
        Me.btLoadProfile.Name = "btLoadProfile"
        Me.btLoadProfile.Size = New System.Drawing.Size(93, 30)
        Me.btLoadProfile.TabIndex = 9
        Me.btLoadProfile.Text = "Load Profile"
        Me.btLoadProfile.UseVisualStyleBackColor = True
        '
        'btConfig
        '
        Me.btConfig.Location = New System.Drawing.Point(659, 213)
        Me.btConfig.Name = "btConfig"
        Me.btConfig.Size = New System.Drawing.Size(94, 30)
        Me.btConfig.TabIndex = 10
        Me.btConfig.Text = "New Profile"
        Me.btConfig.UseVisualStyleBackColor = True
        '
        'lblProfileName
        '
        Me.lblProfileName.AutoSize = True
        Me.lblProfileName.Location = New System.Drawing.Point(655, 281)
        Me.lblProfileName.Name = "lblProfileName"
        Me.lblProfileName.Size = New System.Drawing.Size(92, 13)
        Me.lblProfileName.TabIndex = 12
        Me.lblProfileName.Text = "No Profile Loaded"
        '
        'lblLine1
        '
        Me.lblLine1.AutoSize = True
        Me.lblLine1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLine1.Location = New System.Drawing.Point(655, 161)
        Me.lblLine1.Name = "lblLine1"
        Me.lblLine1.Size = New System.Drawing.Size(103, 13)
        Me.lblLine1.TabIndex = 13
        Me.lblLine1.Text = "------------------------"
        '
        'lblLine3
        '
        Me.lblLine3.AutoSize = True
        Me.lblLine3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLine3.Location = New System.Drawing.Point(655, 359)
        Me.lblLine3.Name = "lblLine3"
        Me.lblLine3.Size = New System.Drawing.Size(103, 13)
        Me.lblLine3.TabIndex = 14
        Me.lblLine3.Text = "------------------------"
        '
        'lblLine2
        '
        Me.lblLine2.AutoSize = True
        Me.lblLine2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLine2.Location = New System.Drawing.Point(655, 246)
        Me.lblLine2.Name = "lblLine2"
        Me.lblLine2.Size = New System.Drawing.Size(103, 13)
        Me.lblLine2.TabIndex = 15
        Me.lblLine2.Text = "------------------------"
        '
        'lblProfile
        '
        Me.lblProfile.AutoSize = True
        Me.lblProfile.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProfile.Location = New System.Drawing.Point(655, 259)
        Me.lblProfile.Name = "lblProfile"
        Me.lblProfile.Size = New System.Drawing.Size(92, 13)
        Me.lblProfile.TabIndex = 16
        Me.lblProfile.Text = "Current Profile:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(655, 294)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 13)
        Me.Label1.TabIndex = 17
        Me.Label1.Text = "Total Sites:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(655, 307)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(82, 13)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "Total Paying:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(655, 320)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(92, 13)
        Me.Label3.TabIndex = 19
        Me.Label3.Text = "Total Success:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(655, 333)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(78, 13)
        Me.Label4.TabIndex = 20
        Me.Label4.Text = "Total Failed:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(655, 346)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(88, 13)
        Me.Label5.TabIndex = 21
        Me.Label5.Text = "Total Deleted:"
        '
        'lblTotalSites
        '
        Me.lblTotalSites.AutoSize = True
        Me.lblTotalSites.Location = New System.Drawing.Point(739, 294)
        Me.lblTotalSites.Name = "lblTotalSites"
        Me.lblTotalSites.Size = New System.Drawing.Size(13, 13)
        Me.lblTotalSites.TabIndex = 22
        Me.lblTotalSites.Text = "0"
        '
        'lblTotalPaying
        '
        Me.lblTotalPaying.AutoSize = True
        Me.lblTotalPaying.Location = New System.Drawing.Point(739, 307)
        Me.lblTotalPaying.Name = "lblTotalPaying"
        Me.lblTotalPaying.Size = New System.Drawing.Size(13, 13)
        Me.lblTotalPaying.TabIndex = 23
        Me.lblTotalPaying.Text = "0"
        '
        'lblTotalSuccess
        '
        Me.lblTotalSuccess.AutoSize = True
        Me.lblTotalSuccess.Location = New System.Drawing.Point(738, 320)
        Me.lblTotalSuccess.Name = "lblTotalSuccess"
        Me.lblTotalSuccess.Size = New System.Drawing.Size(13, 13)
        Me.lblTotalSuccess.TabIndex = 24
        Me.lblTotalSuccess.Text = "0"
        '
        'lblTotalFailed
        '
        Me.lblTotalFailed.AutoSize = True
        Me.lblTotalFailed.Location = New System.Drawing.Point(739, 333)
        Me.lblTotalFailed.Name = "lblTotalFailed"
        Me.lblTotalFailed.Size = New System.Drawing.Size(13, 13)
        Me.lblTotalFailed.TabIndex = 25
        Me.lblTotalFailed.Text = "0"
        '
        'lblTotalDeleted
        '
        Me.lblTotalDeleted.AutoSize = True
        Me.lblTotalDeleted.Location = New System.Drawing.Point(738, 346)
        Me.lblTotalDeleted.Name = "lblTotalDeleted"
        Me.lblTotalDeleted.Size = New System.Drawing.Size(13, 13)
        Me.lblTotalDeleted.TabIndex = 26
        Me.lblTotalDeleted.Text = "0"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnFile, Me.mnOptions, Me.mnHelp})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(764, 24)
        Me.MenuStrip1.TabIndex = 27
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'mnFile
        '
        Me.mnFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnLoadProfile, Me.mnExit})
        Me.mnFile.Name = "mnFile"
        Me.mnFile.Size = New System.Drawing.Size(37, 20)
        Me.mnFile.Text = "File"
        '
        'mnLoadProfile
        '
        Me.mnLoadProfile.Name = "mnLoadProfile"
        Me.mnLoadProfile.Size = New System.Drawing.Size(137, 22)
        Me.mnLoadProfile.Text = "Load Profile"
        '
        'mnExit
        '
        Me.mnExit.Name = "mnExit"
        Me.mnExit.Size = New System.Drawing.Size(137, 22)
        Me.mnExit.Text = "Exit"
        '
        'mnOptions
        '
        Me.mnOptions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnExport})
        Me.mnOptions.Name = "mnOptions"
        Me.mnOptions.Size = New System.Drawing.Size(61, 20)
        Me.mnOptions.Text = "Options"
        '
        'mnExport
        '
        Me.mnExport.Name = "mnExport"
        Me.mnExport.Size = New System.Drawing.Size(107, 22)
        Me.mnExport.Text = "Export"
        '
        'mnHelp
        '
        Me.mnHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnRegister, Me.mnWebsite, Me.CheckForUpdatesToolStripMenuItem, Me.mnAbout})
        Me.mnHelp.Name = "mnHelp"
        Me.mnHelp.Size = New System.Drawing.Size(44, 20)
        Me.mnHelp.Text = "Help"
        '
        'mnRegister
        '
        Me.mnRegister.Name = "mnRegister"
        Me.mnRegister.Size = New System.Drawing.Size(189, 22)
        Me.mnRegister.Text = "Enter Registration Key"
        '
        'mnWebsite
        '
        Me.mnWebsite.Name = "mnWebsite"
        Me.mnWebsite.Size = New System.Drawing.Size(189, 22)
        Me.mnWebsite.Text = "Visit our Website"
        '
        'CheckForUpdatesToolStripMenuItem
        '
        Me.CheckForUpdatesToolStripMenuItem.Name = "CheckForUpdatesToolStripMenuItem"
        Me.CheckForUpdatesToolStripMenuItem.Size = New System.Drawing.Size(189, 22)
        Me.CheckForUpdatesToolStripMenuItem.Text = "Check for Updates"
        '
        'mnAbout
        '
        Me.mnAbout.Name = "mnAbout"
        Me.mnAbout.Size = New System.Drawing.Size(189, 22)
        Me.mnAbout.Text = "About AutoSubmit"
        '
        'cbSites
        '
        Me.cbSites.FormattingEnabled = True
        Me.cbSites.Items.AddRange(New Object() {"-= All =-", "Articles", "Blog", "Software", "Website"})
        Me.cbSites.Location = New System.Drawing.Point(658, 93)
        Me.cbSites.Name = "cbSites"
        Me.cbSites.Size = New System.Drawing.Size(94, 21)
        Me.cbSites.TabIndex = 28
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(764, 452)
        Me.Controls.Add(Me.cbSites)
        Me.Controls.Add(Me.lblTotalDeleted)
        Me.Controls.Add(Me.lblTotalFailed)
        Me.Controls.Add(Me.lblTotalSuccess)
        Me.Controls.Add(Me.lblTotalPaying)
        Me.Controls.Add(Me.lblTotalSites)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblProfile)
        Me.Controls.Add(Me.lblLine2)
        Me.Controls.Add(Me.lblLine3)
        Me.Controls.Add(Me.lblLine1)
        Me.Controls.Add(Me.lblProfileName)
        Me.Controls.Add(Me.btConfig)
        Me.Controls.Add(Me.btLoadProfile)
        Me.Controls.Add(Me.sbPRValue)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.lblPR)
        Me.Controls.Add(Me.sbPR)
        Me.Controls.Add(Me.dgDirectories)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "EvbeZo AutoSubmit"
        CType(Me.dgDirectories, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents dgDirectories As System.Windows.Forms.DataGrid
    Friend WithEvents sbPR As System.Windows.Forms.ComboBox
    Friend WithEvents lblPR As System.Windows.Forms.Label
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents sbPRValue As System.Windows.Forms.ComboBox
    Friend WithEvents btLoadProfile As System.Windows.Forms.Button
    Friend WithEvents btConfig As System.Windows.Forms.Button
    Friend WithEvents lblProfileName As System.Windows.Forms.Label
    Friend WithEvents lblLine1 As System.Windows.Forms.Label
    Friend WithEvents lblLine3 As System.Windows.Forms.Label
    Friend WithEvents lblLine2 As System.Windows.Forms.Label
    Friend WithEvents lblProfile As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblTotalSites As System.Windows.Forms.Label
    Friend WithEvents lblTotalPaying As System.Windows.Forms.Label
    Friend WithEvents lblTotalSuccess As System.Windows.Forms.Label
    Friend WithEvents lblTotalFailed As System.Windows.Forms.Label
    Friend WithEvents lblTotalDeleted As System.Windows.Forms.Label
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnLoadProfile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnWebsite As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnRegister As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cbSites As System.Windows.Forms.ComboBox
    Friend WithEvents CheckForUpdatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnExport As System.Windows.Forms.ToolStripMenuItem
End Class
