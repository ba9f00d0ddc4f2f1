<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ViewLog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents headingLabel As System.Windows.Forms.Label
    Friend WithEvents fileNameLabel As System.Windows.Forms.Label
    Friend WithEvents fileContentsTextBox As System.Windows.Forms.TextBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.headingLabel = New System.Windows.Forms.Label()
        Me.fileNameLabel = New System.Windows.Forms.Label()
        Me.fileContentsTextBox = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'headingLabel
        '
        Me.headingLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.headingLabel.Location = New System.Drawing.Point(8, 8)
        Me.headingLabel.Name = "headingLabel"
        Me.headingLabel.Size = New System.Drawing.Size(160, 18)
        Me.headingLabel.TabIndex = 22
        Me.headingLabel.Text = "Contents of File:"
        Me.headingLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'fileNameLabel
        '
        Me.fileNameLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fileNameLabel.Location = New System.Drawing.Point(168, 8)
        Me.fileNameLabel.Name = "fileNameLabel"
        Me.fileNameLabel.Size = New System.Drawing.Size(408, 18)
        Me.fileNameLabel.TabIndex = 23
        Me.fileNameLabel.Text = "Contents of File:"
        Me.fileNameLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'fileContentsTextBox
        '
        Me.fileContentsTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fileContentsTextBox.BackColor = System.Drawing.Color.LightSteelBlue
        Me.fileContentsTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.fileContentsTextBox.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fileContentsTextBox.Location = New System.Drawing.Point(0, 32)
        Me.fileContentsTextBox.Multiline = True
        Me.fileContentsTextBox.Name = "fileContentsTextBox"
        Me.fileContentsTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.fileContentsTextBox.Size = New System.Drawing.Size(584, 463)
        Me.fileContentsTextBox.TabIndex = 24
        Me.fileContentsTextBox.Text = ""
        '
        'ViewLog
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(584, 496)
        Me.Controls.Add(Me.fileContentsTextBox)
        Me.Controls.Add(Me.fileNameLabel)
        Me.Controls.Add(Me.headingLabel)
        Me.Name = "ViewLog"
        Me.Text = "View Previous Log"
        Me.ResumeLayout(False)

    End Sub

End Class
