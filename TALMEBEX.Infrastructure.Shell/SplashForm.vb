''' <summary>
''' Shown while the shell is built.
''' </summary>
Public Class SplashForm
    Inherits Form

    ''' <summary>
    ''' The form has no border or taskbar button. SmartClientApplication.Run shows it and calls
    ''' Update so it paints before the WorkItem and shell are built, then closes it.
    ''' </summary>
    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ShowInTaskbar = False
        Me.BackColor = Color.SteelBlue
        Me.ClientSize = New Size(400, 200)
        Me.Controls.Add(New Label With {.Text = "TALMEBEX WIC Application" & Environment.NewLine & "Loading...", .Dock = DockStyle.Fill,
                                        .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.White,
                                        .Font = New Font("Tahoma", 14.0!, FontStyle.Bold)})
    End Sub
End Class
