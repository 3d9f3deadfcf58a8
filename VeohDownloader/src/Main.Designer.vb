<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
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
        Me.veohDownloader = New System.Windows.Forms.TabControl
        Me.vdMain = New System.Windows.Forms.TabPage
        Me.lblVeohUrl = New System.Windows.Forms.Label
        Me.txtVeohUrl = New System.Windows.Forms.TextBox
        Me.cmdDestFolder = New System.Windows.Forms.Button
        Me.txtDestFolder = New System.Windows.Forms.TextBox
        Me.lblDestFolder = New System.Windows.Forms.Label
        Me.cmdDownload = New System.Windows.Forms.Button
        Me.vdAbout = New System.Windows.Forms.TabPage
        Me.gbAddInfoAbout = New System.Windows.Forms.GroupBox
        Me.txtDeveloper = New System.Windows.Forms.TextBox
        Me.lbllHomePage = New System.Windows.Forms.LinkLabel
        Me.lblHomePage = New System.Windows.Forms.Label
        Me.lblDeveloper = New System.Windows.Forms.Label
        Me.gbInfoAbout = New System.Windows.Forms.GroupBox
        Me.txtVersion = New System.Windows.Forms.TextBox
        Me.txtName = New System.Windows.Forms.TextBox
        Me.txtLicense = New System.Windows.Forms.TextBox
        Me.txtDescription = New System.Windows.Forms.TextBox
        Me.lblLicense = New System.Windows.Forms.Label
        Me.lblName = New System.Windows.Forms.Label
        Me.lblDescription = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.status = New System.Windows.Forms.StatusStrip
        Me.tsdlstatus = New System.Windows.Forms.ToolStripStatusLabel
        Me.veohDownloader.SuspendLayout()
        Me.vdMain.SuspendLayout()
        Me.vdAbout.SuspendLayout()
        Me.gbAddInfoAbout.SuspendLayout()
        Me.gbInfoAbout.SuspendLayout()
        Me.status.SuspendLayout()
        Me.SuspendLayout()
        '
        'veohDownloader
        '
        Me.veohDownloader.Controls.Add(Me.vdMain)
        Me.veohDownloader.Controls.Add(Me.vdAbout)
        Me.veohDownloader.Dock = System.Windows.Forms.DockStyle.Fill
        Me.veohDownloader.Location = New System.Drawing.Point(0, 0)
        Me.veohDownloader.Name = "veohDownloader"
        Me.veohDownloader.SelectedIndex = 0
        Me.veohDownloader.Size = New System.Drawing.Size(459, 170)
        Me.veohDownloader.TabIndex = 0
        '
        'vdMain
        '
        Me.vdMain.Controls.Add(Me.lblVeohUrl)
        Me.vdMain.Controls.Add(Me.txtVeohUrl)
        Me.vdMain.Controls.Add(Me.cmdDestFolder)
        Me.vdMain.Controls.Add(Me.txtDestFolder)
        Me.vdMain.Controls.Add(Me.lblDestFolder)
        Me.vdMain.Controls.Add(Me.cmdDownload)
        Me.vdMain.Location = New System.Drawing.Point(4, 22)
        Me.vdMain.Name = "vdMain"
        Me.vdMain.Padding = New System.Windows.Forms.Padding(3)
        Me.vdMain.Size = New System.Drawing.Size(451, 144)
        Me.vdMain.TabIndex = 0
        Me.vdMain.Text = "Veoh Downloader"
        Me.vdMain.UseVisualStyleBackColor = True
        '
        'lblVeohUrl
        '
        Me.lblVeohUrl.AutoSize = True
        Me.lblVeohUrl.Location = New System.Drawing.Point(3, 12)
        Me.lblVeohUrl.Name = "lblVeohUrl"
        Me.lblVeohUrl.Size = New System.Drawing.Size(90, 13)
        Me.lblVeohUrl.TabIndex = 21
        Me.lblVeohUrl.Text = "Veoh Video URL:"
        '
        'txtVeohUrl
        '
        Me.txtVeohUrl.Location = New System.Drawing.Point(96, 9)
        Me.txtVeohUrl.Name = "txtVeohUrl"
        Me.txtVeohUrl.Size = New System.Drawing.Size(347, 20)
        Me.txtVeohUrl.TabIndex = 20
        '
        'cmdDestFolder
        '
        Me.cmdDestFolder.Location = New System.Drawing.Point(418, 46)
        Me.cmdDestFolder.Name = "cmdDestFolder"
        Me.cmdDestFolder.Size = New System.Drawing.Size(25, 23)
        Me.cmdDestFolder.TabIndex = 17
        Me.cmdDestFolder.Text = "..."
        Me.cmdDestFolder.UseVisualStyleBackColor = True
        '
        'txtDestFolder
        '
        Me.txtDestFolder.Location = New System.Drawing.Point(96, 48)
        Me.txtDestFolder.Name = "txtDestFolder"
        Me.txtDestFolder.ReadOnly = True
        Me.txtDestFolder.Size = New System.Drawing.Size(316, 20)
        Me.txtDestFolder.TabIndex = 16
        '
        'lblDestFolder
        '
        Me.lblDestFolder.AutoSize = True
        Me.lblDestFolder.Location = New System.Drawing.Point(42, 51)
        Me.lblDestFolder.Name = "lblDestFolder"
        Me.lblDestFolder.Size = New System.Drawing.Size(51, 13)
        Me.lblDestFolder.TabIndex = 15
        Me.lblDestFolder.Text = "Save To:"
        '
        'cmdDownload
        '
        Me.cmdDownload.Location = New System.Drawing.Point(347, 89)
        Me.cmdDownload.Name = "cmdDownload"
        Me.cmdDownload.Size = New System.Drawing.Size(96, 23)
        Me.cmdDownload.TabIndex = 1
        Me.cmdDownload.Text = "Download"
        Me.cmdDownload.UseVisualStyleBackColor = True
        '
        'vdAbout
        '
        Me.vdAbout.Controls.Add(Me.gbAddInfoAbout)
        Me.vdAbout.Controls.Add(Me.gbInfoAbout)
        Me.vdAbout.Location = New System.Drawing.Point(4, 22)
        Me.vdAbout.Name = "vdAbout"
        Me.vdAbout.Padding = New System.Windows.Forms.Padding(3)
        Me.vdAbout.Size = New System.Drawing.Size(451, 144)
        Me.vdAbout.TabIndex = 1
        Me.vdAbout.Text = "About"
        Me.vdAbout.UseVisualStyleBackColor = True
        '
        'gbAddInfoAbout
        '
        Me.gbAddInfoAbout.Controls.Add(Me.txtDeveloper)
        Me.gbAddInfoAbout.Controls.Add(Me.lbllHomePage)
        Me.gbAddInfoAbout.Controls.Add(Me.lblHomePage)
        Me.gbAddInfoAbout.Controls.Add(Me.lblDeveloper)
        Me.gbAddInfoAbout.Location = New System.Drawing.Point(256, 6)
        Me.gbAddInfoAbout.Name = "gbAddInfoAbout"
        Me.gbAddInfoAbout.Size = New System.Drawing.Size(185, 60)
        Me.gbAddInfoAbout.TabIndex = 13
        Me.gbAddInfoAbout.TabStop = False
        Me.gbAddInfoAbout.Text = "Additional Info"
        '
        'txtDeveloper
        '
        Me.txtDeveloper.BackColor = System.Drawing.SystemColors.Window
        Me.txtDeveloper.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDeveloper.Location = New System.Drawing.Point(100, 18)
        Me.txtDeveloper.Multiline = True
        Me.txtDeveloper.Name = "txtDeveloper"
        Me.txtDeveloper.Size = New System.Drawing.Size(65, 17)
        Me.txtDeveloper.TabIndex = 12
        Me.txtDeveloper.Text = "John Doe"
        '
        'lbllHomePage
        '
        Me.lbllHomePage.AutoSize = True
        Me.lbllHomePage.Location = New System.Drawing.Point(97, 40)
        Me.lbllHomePage.Name = "lbllHomePage"
        Me.lbllHomePage.Size = New System.Drawing.Size(81, 13)
        Me.lbllHomePage.TabIndex = 4
        Me.lbllHomePage.TabStop = True
        Me.lbllHomePage.Text = "homepage.example"
        '
        'lblHomePage
        '
        Me.lblHomePage.AutoSize = True
        Me.lblHomePage.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHomePage.Location = New System.Drawing.Point(8, 40)
        Me.lblHomePage.Name = "lblHomePage"
        Me.lblHomePage.Size = New System.Drawing.Size(76, 13)
        Me.lblHomePage.TabIndex = 2
        Me.lblHomePage.Text = "Home Page:"
        '
        'lblDeveloper
        '
        Me.lblDeveloper.AutoSize = True
        Me.lblDeveloper.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDeveloper.Location = New System.Drawing.Point(8, 18)
        Me.lblDeveloper.Name = "lblDeveloper"
        Me.lblDeveloper.Size = New System.Drawing.Size(69, 13)
        Me.lblDeveloper.TabIndex = 0
        Me.lblDeveloper.Text = "Developer:"
        '
        'gbInfoAbout
        '
        Me.gbInfoAbout.BackColor = System.Drawing.SystemColors.Window
        Me.gbInfoAbout.Controls.Add(Me.txtVersion)
        Me.gbInfoAbout.Controls.Add(Me.txtName)
        Me.gbInfoAbout.Controls.Add(Me.txtLicense)
        Me.gbInfoAbout.Controls.Add(Me.txtDescription)
        Me.gbInfoAbout.Controls.Add(Me.lblLicense)
        Me.gbInfoAbout.Controls.Add(Me.lblName)
        Me.gbInfoAbout.Controls.Add(Me.lblDescription)
        Me.gbInfoAbout.Controls.Add(Me.lblVersion)
        Me.gbInfoAbout.Location = New System.Drawing.Point(9, 6)
        Me.gbInfoAbout.Name = "gbInfoAbout"
        Me.gbInfoAbout.Size = New System.Drawing.Size(432, 111)
        Me.gbInfoAbout.TabIndex = 14
        Me.gbInfoAbout.TabStop = False
        Me.gbInfoAbout.Text = "Application Info"
        '
        'txtVersion
        '
        Me.txtVersion.BackColor = System.Drawing.SystemColors.Window
        Me.txtVersion.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtVersion.Location = New System.Drawing.Point(89, 45)
        Me.txtVersion.Multiline = True
        Me.txtVersion.Name = "txtVersion"
        Me.txtVersion.Size = New System.Drawing.Size(65, 17)
        Me.txtVersion.TabIndex = 11
        Me.txtVersion.Text = "0.5"
        '
        'txtName
        '
        Me.txtName.BackColor = System.Drawing.SystemColors.Window
        Me.txtName.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtName.Location = New System.Drawing.Point(89, 23)
        Me.txtName.Multiline = True
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(92, 17)
        Me.txtName.TabIndex = 10
        Me.txtName.Text = "Veoh Downloader"
        '
        'txtLicense
        '
        Me.txtLicense.BackColor = System.Drawing.SystemColors.Window
        Me.txtLicense.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLicense.Location = New System.Drawing.Point(89, 67)
        Me.txtLicense.Multiline = True
        Me.txtLicense.Name = "txtLicense"
        Me.txtLicense.Size = New System.Drawing.Size(65, 17)
        Me.txtLicense.TabIndex = 9
        Me.txtLicense.Text = "GPL"
        '
        'txtDescription
        '
        Me.txtDescription.BackColor = System.Drawing.SystemColors.Window
        Me.txtDescription.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDescription.Location = New System.Drawing.Point(89, 89)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(200, 17)
        Me.txtDescription.TabIndex = 8
        Me.txtDescription.Text = "Downloads videos from Veoh.com."
        '
        'lblLicense
        '
        Me.lblLicense.AutoSize = True
        Me.lblLicense.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLicense.Location = New System.Drawing.Point(8, 67)
        Me.lblLicense.Name = "lblLicense"
        Me.lblLicense.Size = New System.Drawing.Size(55, 13)
        Me.lblLicense.TabIndex = 6
        Me.lblLicense.Text = "License:"
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.Location = New System.Drawing.Point(8, 23)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(43, 13)
        Me.lblName.TabIndex = 2
        Me.lblName.Text = "Name:"
        '
        'lblDescription
        '
        Me.lblDescription.AutoSize = True
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(8, 89)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(75, 13)
        Me.lblDescription.TabIndex = 1
        Me.lblDescription.Text = "Description:"
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.Location = New System.Drawing.Point(8, 45)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(53, 13)
        Me.lblVersion.TabIndex = 0
        Me.lblVersion.Text = "Version:"
        '
        'status
        '
        Me.status.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsdlstatus})
        Me.status.Location = New System.Drawing.Point(0, 148)
        Me.status.Name = "status"
        Me.status.Size = New System.Drawing.Size(459, 22)
        Me.status.SizingGrip = False
        Me.status.TabIndex = 1
        Me.status.Text = "StatusStrip1"
        '
        'tsdlstatus
        '
        Me.tsdlstatus.Name = "tsdlstatus"
        Me.tsdlstatus.Size = New System.Drawing.Size(0, 17)
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(459, 170)
        Me.Controls.Add(Me.status)
        Me.Controls.Add(Me.veohDownloader)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "Main"
        Me.Text = "Veoh Downloader"
        Me.veohDownloader.ResumeLayout(False)
        Me.vdMain.ResumeLayout(False)
        Me.vdMain.PerformLayout()
        Me.vdAbout.ResumeLayout(False)
        Me.gbAddInfoAbout.ResumeLayout(False)
        Me.gbAddInfoAbout.PerformLayout()
        Me.gbInfoAbout.ResumeLayout(False)
        Me.gbInfoAbout.PerformLayout()
        Me.status.ResumeLayout(False)
        Me.status.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents veohDownloader As System.Windows.Forms.TabControl
    Friend WithEvents vdMain As System.Windows.Forms.TabPage
    Friend WithEvents cmdDownload As System.Windows.Forms.Button
    Friend WithEvents vdAbout As System.Windows.Forms.TabPage
    Friend WithEvents cmdDestFolder As System.Windows.Forms.Button
    Friend WithEvents txtDestFolder As System.Windows.Forms.TextBox
    Friend WithEvents lblDestFolder As System.Windows.Forms.Label
    Friend WithEvents txtVeohUrl As System.Windows.Forms.TextBox
    Friend WithEvents status As System.Windows.Forms.StatusStrip
    Friend WithEvents tsdlstatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblVeohUrl As System.Windows.Forms.Label
    Friend WithEvents gbAddInfoAbout As System.Windows.Forms.GroupBox
    Friend WithEvents txtDeveloper As System.Windows.Forms.TextBox
    Friend WithEvents lbllHomePage As System.Windows.Forms.LinkLabel
    Friend WithEvents lblHomePage As System.Windows.Forms.Label
    Friend WithEvents lblDeveloper As System.Windows.Forms.Label
    Friend WithEvents gbInfoAbout As System.Windows.Forms.GroupBox
    Friend WithEvents txtVersion As System.Windows.Forms.TextBox
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents txtLicense As System.Windows.Forms.TextBox
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents lblLicense As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label

End Class
