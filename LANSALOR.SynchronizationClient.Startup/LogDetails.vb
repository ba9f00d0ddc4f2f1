''' <summary>
''' Mirrors the replication detail log in a text box: assigning the parent form starts a timer whose
''' ticks copy SyncLogger's buffer in and scroll to the end, until the parent reports it has
''' finished.
''' </summary>
Public Class LogDetails
    Private _parentForm As WICReplication
    Property MyParentForm() As Form
        Get
            Return _parentForm
        End Get
        Set(ByVal Value As Form)
            ' CType throws if the assigned form is not a WICReplication.
            _parentForm = CType(Value, WICReplication)
            Timer1.Enabled = True
            pauseCheckBox.Checked = False
        End Set
    End Property

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If Not _parentForm Is Nothing Then
            logDetailsTextBox.Text = SyncLogger.detailMessageBuffer
            logDetailsTextBox.SelectionStart = Len(logDetailsTextBox.Text)
            logDetailsTextBox.ScrollToCaret()
            If _parentForm._finished Then
                Timer1.Enabled = False
                ' Checking the box also runs its CheckedChanged handler, which disables the timer
                ' again.
                pauseCheckBox.Checked = True
            End If
        End If
    End Sub

    Private Sub pauseCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pauseCheckBox.CheckedChanged
        Timer1.Enabled = Not pauseCheckBox.Checked
    End Sub


End Class
