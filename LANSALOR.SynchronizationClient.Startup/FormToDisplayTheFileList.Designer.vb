Partial Class FormToDisplayTheFileList
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    'IMPORTANT - The forms controls are declared here
    '(VS has the tendency to screw these up sometimes
    '  if maintained in the windows forms designer.)
    Private dg As System.Windows.Forms.DataGrid = New System.Windows.Forms.DataGrid()

#Region "Dispose"
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then

            'IMPORTANT
            If Not IsNothing(dtFileList) Then
                dtFileList.Dispose()
            End If
            'End IMPORTANT

            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
#End Region

#Region " Windows Form Designer generated code "

    'Required by the Windows Form Designer
    '
    'Caution: The Windows Form Designer (Visual Studio) may not 
    'maintain the code asscociated with the declaration and
    'instantiantion of the Datagrid if the grid is modified
    'using the Windows Form deisgner to resize it or to
    'change its cell headings
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'FormToDisplayTheFiles
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Name = "FormToDisplayTheFiles"
        Me.Text = "List of Files in this Archive"

    End Sub

#End Region

End Class
