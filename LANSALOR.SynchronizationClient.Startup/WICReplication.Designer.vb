<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WICReplication
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents DownloadProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents showLogButon As System.Windows.Forms.Button
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRestore As System.Windows.Forms.MenuItem
    Friend WithEvents mnuNoWaitNoMax As System.Windows.Forms.MenuItem

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.synchronizeButton = New System.Windows.Forms.Button()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu(Me.components)
        Me.fileMenuItem = New System.Windows.Forms.MenuItem()
        Me.viewPrevLogMenuItem = New System.Windows.Forms.MenuItem()
        Me.exitMenuItem = New System.Windows.Forms.MenuItem()
        Me.helpMenuItem = New System.Windows.Forms.MenuItem()
        Me.aboutMenuItem = New System.Windows.Forms.MenuItem()
        Me.DisplayFFIDMenuItem = New System.Windows.Forms.MenuItem()
        Me.serverInfoMenuItem = New System.Windows.Forms.MenuItem()
        Me.MenuItem3 = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me.mnuNoWaitNoMax = New System.Windows.Forms.MenuItem()
        Me.mnuRestore = New System.Windows.Forms.MenuItem()
        Me.cancelProcessButton = New System.Windows.Forms.Button()
        Me.statusLabel = New System.Windows.Forms.Label()
        Me.downloadLabel = New System.Windows.Forms.Label()
        Me.displayPanel = New System.Windows.Forms.Panel()
        Me.downloadTabPanel = New System.Windows.Forms.Panel()
        Me.uploadTabPanel = New System.Windows.Forms.Panel()
        Me.uploadLabel = New System.Windows.Forms.Label()
        Me.downloadWaitTabPanel = New System.Windows.Forms.Panel()
        Me.downloadWaitLabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.initializeTabPanel = New System.Windows.Forms.Panel()
        Me.initializeLabel = New System.Windows.Forms.Label()
        Me.initializePictureBox = New System.Windows.Forms.PictureBox()
        Me.uploadPictureBox = New System.Windows.Forms.PictureBox()
        Me.downloadWaitPictureBox = New System.Windows.Forms.PictureBox()
        Me.downloadPictureBox = New System.Windows.Forms.PictureBox()
        Me.syncTypeGroupBox = New System.Windows.Forms.GroupBox()
        Me.downloadRadioButton = New System.Windows.Forms.RadioButton()
        Me.uploadRadioButton = New System.Windows.Forms.RadioButton()
        Me.fullRadioButton = New System.Windows.Forms.RadioButton()
        Me.DownloadProgressBar = New System.Windows.Forms.ProgressBar()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.showLogButon = New System.Windows.Forms.Button()
        Me.displayPanel.SuspendLayout()
        Me.downloadTabPanel.SuspendLayout()
        Me.uploadTabPanel.SuspendLayout()
        Me.downloadWaitTabPanel.SuspendLayout()
        Me.initializeTabPanel.SuspendLayout()
        CType(Me.initializePictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.uploadPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.downloadWaitPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.downloadPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.syncTypeGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'synchronizeButton
        '
        Me.synchronizeButton.BackColor = System.Drawing.SystemColors.Control
        Me.synchronizeButton.Location = New System.Drawing.Point(560, 16)
        Me.synchronizeButton.Name = "synchronizeButton"
        Me.synchronizeButton.Size = New System.Drawing.Size(120, 23)
        Me.synchronizeButton.TabIndex = 1
        Me.synchronizeButton.Text = "Synchronize"
        Me.synchronizeButton.UseVisualStyleBackColor = False
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.fileMenuItem, Me.helpMenuItem})
        '
        'fileMenuItem
        '
        Me.fileMenuItem.Index = 0
        Me.fileMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.viewPrevLogMenuItem, Me.exitMenuItem})
        Me.fileMenuItem.Text = "File"
        '
        'viewPrevLogMenuItem
        '
        Me.viewPrevLogMenuItem.Index = 0
        Me.viewPrevLogMenuItem.Text = "View Previous Log"
        '
        'exitMenuItem
        '
        Me.exitMenuItem.Index = 1
        Me.exitMenuItem.Text = "Exit"
        '
        'helpMenuItem
        '
        Me.helpMenuItem.Index = 1
        Me.helpMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.aboutMenuItem, Me.DisplayFFIDMenuItem, Me.serverInfoMenuItem, Me.MenuItem3})
        Me.helpMenuItem.Text = "Actions"
        '
        'aboutMenuItem
        '
        Me.aboutMenuItem.Index = 0
        Me.aboutMenuItem.Text = "About Synchronization"
        '
        'DisplayFFIDMenuItem
        '
        Me.DisplayFFIDMenuItem.Index = 1
        Me.DisplayFFIDMenuItem.Text = "Display FFIDs"
        '
        'serverInfoMenuItem
        '
        Me.serverInfoMenuItem.Index = 2
        Me.serverInfoMenuItem.Text = "Display Server Information"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 3
        Me.MenuItem3.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuNoWaitNoMax, Me.MenuItem2, Me.mnuRestore})
        Me.MenuItem3.Text = "Helpdesk Options"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 1
        Me.MenuItem2.Text = "No Wait (Bypass Sync Scheduler)"
        '
        'mnuNoWaitNoMax
        '
        Me.mnuNoWaitNoMax.Index = 0
        Me.mnuNoWaitNoMax.Text = "No Wait And No Multiple Connections (Bypass Sync Scheduler)"
        '
        'mnuRestore
        '
        Me.mnuRestore.Index = 2
        Me.mnuRestore.Text = "Restore WIC Database"
        '
        'cancelProcessButton
        '
        Me.cancelProcessButton.BackColor = System.Drawing.SystemColors.Control
        Me.cancelProcessButton.Enabled = False
        Me.cancelProcessButton.Location = New System.Drawing.Point(696, 16)
        Me.cancelProcessButton.Name = "cancelProcessButton"
        Me.cancelProcessButton.Size = New System.Drawing.Size(75, 23)
        Me.cancelProcessButton.TabIndex = 6
        Me.cancelProcessButton.Text = "Cancel"
        Me.cancelProcessButton.UseVisualStyleBackColor = False
        '
        'statusLabel
        '
        Me.statusLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.statusLabel.Location = New System.Drawing.Point(21, 176)
        Me.statusLabel.Name = "statusLabel"
        Me.statusLabel.Size = New System.Drawing.Size(526, 91)
        Me.statusLabel.TabIndex = 8
        Me.statusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'downloadLabel
        '
        Me.downloadLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.downloadLabel.Location = New System.Drawing.Point(3, 15)
        Me.downloadLabel.Name = "downloadLabel"
        Me.downloadLabel.Size = New System.Drawing.Size(138, 23)
        Me.downloadLabel.TabIndex = 10
        Me.downloadLabel.Text = "DOWNLOAD"
        '
        'displayPanel
        '
        Me.displayPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.displayPanel.BackColor = System.Drawing.Color.LightSteelBlue
        Me.displayPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.displayPanel.Controls.Add(Me.statusLabel)
        Me.displayPanel.Location = New System.Drawing.Point(212, 55)
        Me.displayPanel.Name = "displayPanel"
        Me.displayPanel.Size = New System.Drawing.Size(570, 449)
        Me.displayPanel.TabIndex = 12
        '
        'downloadTabPanel
        '
        Me.downloadTabPanel.BackColor = System.Drawing.Color.Transparent
        Me.downloadTabPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.downloadTabPanel.Controls.Add(Me.downloadLabel)
        Me.downloadTabPanel.Location = New System.Drawing.Point(64, 329)
        Me.downloadTabPanel.Name = "downloadTabPanel"
        Me.downloadTabPanel.Size = New System.Drawing.Size(144, 56)
        Me.downloadTabPanel.TabIndex = 13
        '
        'uploadTabPanel
        '
        Me.uploadTabPanel.BackColor = System.Drawing.Color.Transparent
        Me.uploadTabPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.uploadTabPanel.Controls.Add(Me.uploadLabel)
        Me.uploadTabPanel.Location = New System.Drawing.Point(64, 178)
        Me.uploadTabPanel.Name = "uploadTabPanel"
        Me.uploadTabPanel.Size = New System.Drawing.Size(144, 56)
        Me.uploadTabPanel.TabIndex = 14
        '
        'uploadLabel
        '
        Me.uploadLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.uploadLabel.Location = New System.Drawing.Point(8, 16)
        Me.uploadLabel.Name = "uploadLabel"
        Me.uploadLabel.Size = New System.Drawing.Size(120, 23)
        Me.uploadLabel.TabIndex = 10
        Me.uploadLabel.Text = "UPLOAD"
        '
        'downloadWaitTabPanel
        '
        Me.downloadWaitTabPanel.BackColor = System.Drawing.Color.Transparent
        Me.downloadWaitTabPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.downloadWaitTabPanel.Controls.Add(Me.downloadWaitLabel)
        Me.downloadWaitTabPanel.Location = New System.Drawing.Point(64, 254)
        Me.downloadWaitTabPanel.Name = "downloadWaitTabPanel"
        Me.downloadWaitTabPanel.Size = New System.Drawing.Size(144, 56)
        Me.downloadWaitTabPanel.TabIndex = 15
        '
        'downloadWaitLabel
        '
        Me.downloadWaitLabel.BackColor = System.Drawing.Color.Transparent
        Me.downloadWaitLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.downloadWaitLabel.Location = New System.Drawing.Point(8, 16)
        Me.downloadWaitLabel.Name = "downloadWaitLabel"
        Me.downloadWaitLabel.Size = New System.Drawing.Size(128, 23)
        Me.downloadWaitLabel.TabIndex = 10
        Me.downloadWaitLabel.Text = "WAIT"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(136, 23)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "WAIT"
        '
        'initializeTabPanel
        '
        Me.initializeTabPanel.BackColor = System.Drawing.Color.Transparent
        Me.initializeTabPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.initializeTabPanel.Controls.Add(Me.initializeLabel)
        Me.initializeTabPanel.Location = New System.Drawing.Point(64, 104)
        Me.initializeTabPanel.Name = "initializeTabPanel"
        Me.initializeTabPanel.Size = New System.Drawing.Size(144, 56)
        Me.initializeTabPanel.TabIndex = 17
        '
        'initializeLabel
        '
        Me.initializeLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.initializeLabel.Location = New System.Drawing.Point(8, 16)
        Me.initializeLabel.Name = "initializeLabel"
        Me.initializeLabel.Size = New System.Drawing.Size(128, 23)
        Me.initializeLabel.TabIndex = 10
        Me.initializeLabel.Text = "INITIALIZE"
        '
        'initializePictureBox
        '
        Me.initializePictureBox.BackColor = System.Drawing.Color.Transparent
        Me.initializePictureBox.Location = New System.Drawing.Point(8, 104)
        Me.initializePictureBox.Name = "initializePictureBox"
        Me.initializePictureBox.Size = New System.Drawing.Size(56, 56)
        Me.initializePictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.initializePictureBox.TabIndex = 18
        Me.initializePictureBox.TabStop = False
        '
        'uploadPictureBox
        '
        Me.uploadPictureBox.BackColor = System.Drawing.Color.Transparent
        Me.uploadPictureBox.Location = New System.Drawing.Point(8, 178)
        Me.uploadPictureBox.Name = "uploadPictureBox"
        Me.uploadPictureBox.Size = New System.Drawing.Size(56, 56)
        Me.uploadPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.uploadPictureBox.TabIndex = 22
        Me.uploadPictureBox.TabStop = False
        '
        'downloadWaitPictureBox
        '
        Me.downloadWaitPictureBox.BackColor = System.Drawing.Color.Transparent
        Me.downloadWaitPictureBox.Location = New System.Drawing.Point(8, 254)
        Me.downloadWaitPictureBox.Name = "downloadWaitPictureBox"
        Me.downloadWaitPictureBox.Size = New System.Drawing.Size(56, 56)
        Me.downloadWaitPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.downloadWaitPictureBox.TabIndex = 23
        Me.downloadWaitPictureBox.TabStop = False
        '
        'downloadPictureBox
        '
        Me.downloadPictureBox.BackColor = System.Drawing.Color.Transparent
        Me.downloadPictureBox.Location = New System.Drawing.Point(8, 329)
        Me.downloadPictureBox.Name = "downloadPictureBox"
        Me.downloadPictureBox.Size = New System.Drawing.Size(56, 56)
        Me.downloadPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.downloadPictureBox.TabIndex = 24
        Me.downloadPictureBox.TabStop = False
        '
        'syncTypeGroupBox
        '
        Me.syncTypeGroupBox.Controls.Add(Me.downloadRadioButton)
        Me.syncTypeGroupBox.Controls.Add(Me.uploadRadioButton)
        Me.syncTypeGroupBox.Controls.Add(Me.fullRadioButton)
        Me.syncTypeGroupBox.Location = New System.Drawing.Point(208, 8)
        Me.syncTypeGroupBox.Name = "syncTypeGroupBox"
        Me.syncTypeGroupBox.Size = New System.Drawing.Size(344, 40)
        Me.syncTypeGroupBox.TabIndex = 26
        Me.syncTypeGroupBox.TabStop = False
        Me.syncTypeGroupBox.Text = "Synchronization Type"
        '
        'downloadRadioButton
        '
        Me.downloadRadioButton.Location = New System.Drawing.Point(232, 16)
        Me.downloadRadioButton.Name = "downloadRadioButton"
        Me.downloadRadioButton.Size = New System.Drawing.Size(104, 16)
        Me.downloadRadioButton.TabIndex = 2
        Me.downloadRadioButton.Text = "Download Only"
        '
        'uploadRadioButton
        '
        Me.uploadRadioButton.Location = New System.Drawing.Point(120, 16)
        Me.uploadRadioButton.Name = "uploadRadioButton"
        Me.uploadRadioButton.Size = New System.Drawing.Size(104, 16)
        Me.uploadRadioButton.TabIndex = 1
        Me.uploadRadioButton.Text = "Upload Only"
        '
        'fullRadioButton
        '
        Me.fullRadioButton.Checked = True
        Me.fullRadioButton.Location = New System.Drawing.Point(8, 16)
        Me.fullRadioButton.Name = "fullRadioButton"
        Me.fullRadioButton.Size = New System.Drawing.Size(104, 16)
        Me.fullRadioButton.TabIndex = 0
        Me.fullRadioButton.TabStop = True
        Me.fullRadioButton.Text = "Full"
        '
        'DownloadProgressBar
        '
        Me.DownloadProgressBar.Location = New System.Drawing.Point(212, 505)
        Me.DownloadProgressBar.Name = "DownloadProgressBar"
        Me.DownloadProgressBar.Size = New System.Drawing.Size(570, 23)
        Me.DownloadProgressBar.TabIndex = 27
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'Timer2
        '
        Me.Timer2.Interval = 1000
        '
        'showLogButon
        '
        Me.showLogButon.Location = New System.Drawing.Point(25, 461)
        Me.showLogButon.Name = "showLogButon"
        Me.showLogButon.Size = New System.Drawing.Size(156, 23)
        Me.showLogButon.TabIndex = 30
        Me.showLogButon.Text = "Show Log"
        Me.showLogButon.UseVisualStyleBackColor = True
        '
        'WICReplication
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(794, 545)
        Me.Controls.Add(Me.showLogButon)
        Me.Controls.Add(Me.DownloadProgressBar)
        Me.Controls.Add(Me.initializeTabPanel)
        Me.Controls.Add(Me.downloadPictureBox)
        Me.Controls.Add(Me.downloadWaitPictureBox)
        Me.Controls.Add(Me.uploadPictureBox)
        Me.Controls.Add(Me.downloadWaitTabPanel)
        Me.Controls.Add(Me.uploadTabPanel)
        Me.Controls.Add(Me.downloadTabPanel)
        Me.Controls.Add(Me.cancelProcessButton)
        Me.Controls.Add(Me.synchronizeButton)
        Me.Controls.Add(Me.initializePictureBox)
        Me.Controls.Add(Me.displayPanel)
        Me.Controls.Add(Me.syncTypeGroupBox)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.Name = "WICReplication"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Synchronization"
        Me.displayPanel.ResumeLayout(False)
        Me.downloadTabPanel.ResumeLayout(False)
        Me.uploadTabPanel.ResumeLayout(False)
        Me.downloadWaitTabPanel.ResumeLayout(False)
        Me.initializeTabPanel.ResumeLayout(False)
        CType(Me.initializePictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.uploadPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.downloadWaitPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.downloadPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.syncTypeGroupBox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents cancelProcessButton As System.Windows.Forms.Button
    Friend WithEvents synchronizeButton As System.Windows.Forms.Button
    Friend WithEvents downloadLabel As System.Windows.Forms.Label
    Friend WithEvents statusLabel As System.Windows.Forms.Label
    Friend WithEvents downloadTabPanel As System.Windows.Forms.Panel
    Friend WithEvents uploadTabPanel As System.Windows.Forms.Panel
    Friend WithEvents uploadLabel As System.Windows.Forms.Label
    Friend WithEvents initializeLabel As System.Windows.Forms.Label
    Friend WithEvents initializeTabPanel As System.Windows.Forms.Panel
    Friend WithEvents initializePictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents downloadWaitTabPanel As System.Windows.Forms.Panel
    Friend WithEvents downloadWaitLabel As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents uploadPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents downloadWaitPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents downloadPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents helpMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents aboutMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents fileMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents serverInfoMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents displayPanel As System.Windows.Forms.Panel
    Friend WithEvents syncTypeGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents downloadRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents uploadRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents fullRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents exitMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents viewPrevLogMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents DisplayFFIDMenuItem As System.Windows.Forms.MenuItem

End Class
