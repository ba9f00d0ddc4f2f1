Partial Class LaptopInitialization
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents initializationKeyLabel As System.Windows.Forms.Label
    Friend WithEvents nextButton As System.Windows.Forms.Button
    Friend WithEvents cancelProcessButton As System.Windows.Forms.Button
    Friend WithEvents initializationKeyTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents instructionsLabel As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.instructionsLabel = New System.Windows.Forms.Label
        Me.initializationKeyLabel = New System.Windows.Forms.Label
        Me.initializationKeyTextBox = New System.Windows.Forms.TextBox
        Me.nextButton = New System.Windows.Forms.Button
        Me.cancelProcessButton = New System.Windows.Forms.Button
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'instructionsLabel
        '
        Me.instructionsLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.instructionsLabel.Location = New System.Drawing.Point(120, 32)
        Me.instructionsLabel.Name = "instructionsLabel"
        Me.instructionsLabel.Size = New System.Drawing.Size(320, 192)
        Me.instructionsLabel.TabIndex = 0
        '
        'initializationKeyLabel
        '
        Me.initializationKeyLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.initializationKeyLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.initializationKeyLabel.Location = New System.Drawing.Point(120, 224)
        Me.initializationKeyLabel.Name = "initializationKeyLabel"
        Me.initializationKeyLabel.Size = New System.Drawing.Size(192, 23)
        Me.initializationKeyLabel.TabIndex = 1
        Me.initializationKeyLabel.Text = "Enter Activation Code"
        Me.initializationKeyLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'initializationKeyTextBox
        '
        Me.initializationKeyTextBox.Location = New System.Drawing.Point(120, 256)
        Me.initializationKeyTextBox.Name = "initializationKeyTextBox"
        Me.initializationKeyTextBox.Size = New System.Drawing.Size(192, 20)
        Me.initializationKeyTextBox.TabIndex = 2
        Me.initializationKeyTextBox.Text = ""
        '
        'nextButton
        '
        Me.nextButton.BackColor = System.Drawing.SystemColors.Control
        Me.nextButton.Location = New System.Drawing.Point(240, 296)
        Me.nextButton.Name = "nextButton"
        Me.nextButton.Size = New System.Drawing.Size(75, 23)
        Me.nextButton.TabIndex = 4
        Me.nextButton.Text = "&Next  >"
        Me.nextButton.UseVisualStyleBackColor = False
        '
        'cancelProcessButton
        '
        Me.cancelProcessButton.BackColor = System.Drawing.SystemColors.Control
        Me.cancelProcessButton.Location = New System.Drawing.Point(352, 296)
        Me.cancelProcessButton.Name = "cancelProcessButton"
        Me.cancelProcessButton.Size = New System.Drawing.Size(72, 23)
        Me.cancelProcessButton.TabIndex = 5
        Me.cancelProcessButton.Text = "Cancel"
        Me.cancelProcessButton.UseVisualStyleBackColor = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(8, 32)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(100, 100)
        Me.PictureBox1.TabIndex = 8
        Me.PictureBox1.TabStop = False
        '
        'LaptopInitialization
        '
        Me.AcceptButton = Me.nextButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(440, 334)
        Me.ControlBox = False
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.cancelProcessButton)
        Me.Controls.Add(Me.nextButton)
        Me.Controls.Add(Me.initializationKeyTextBox)
        Me.Controls.Add(Me.initializationKeyLabel)
        Me.Controls.Add(Me.instructionsLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "LaptopInitialization"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Initialization"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
