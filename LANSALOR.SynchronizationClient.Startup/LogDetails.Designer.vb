<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LogDetails
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents logDetailsTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.logDetailsTextBox = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pauseCheckBox = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Label2.Location = New System.Drawing.Point(176, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(432, 24)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "(Pausing or closing this window will not interrupt the synchronization process)"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'logDetailsTextBox
        '
        Me.logDetailsTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.logDetailsTextBox.BackColor = System.Drawing.Color.WhiteSmoke
        Me.logDetailsTextBox.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.logDetailsTextBox.Location = New System.Drawing.Point(0, 24)
        Me.logDetailsTextBox.MaxLength = 512000
        Me.logDetailsTextBox.Multiline = True
        Me.logDetailsTextBox.Name = "logDetailsTextBox"
        Me.logDetailsTextBox.ReadOnly = True
        Me.logDetailsTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.logDetailsTextBox.Size = New System.Drawing.Size(616, 440)
        Me.logDetailsTextBox.TabIndex = 3
        Me.logDetailsTextBox.Text = ""
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'pauseCheckBox
        '
        Me.pauseCheckBox.Location = New System.Drawing.Point(16, 0)
        Me.pauseCheckBox.Name = "pauseCheckBox"
        Me.pauseCheckBox.TabIndex = 4
        Me.pauseCheckBox.Text = "Pause Screen"
        '
        'LogDetails
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(616, 466)
        Me.Controls.Add(Me.pauseCheckBox)
        Me.Controls.Add(Me.logDetailsTextBox)
        Me.Controls.Add(Me.Label2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LogDetails"
        Me.Text = "Log Details"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pauseCheckBox As System.Windows.Forms.CheckBox
End Class
