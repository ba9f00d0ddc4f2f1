Option Explicit On
Option Strict ON
Imports System.Windows.Forms
Imports System.IO
''' <summary>
''' Form that shows the contents of a previous log file.
''' </summary>
Public Class ViewLog


    '''<summary>Replication form that opened this form</summary>
    Private Shared _parentForm As WICReplication

    ''' <summary>
    ''' Gets or sets the parent form.
    ''' </summary>

    Public Property MyParentForm() As System.Windows.Forms.Form
        Get
            ' Shared field, so every ViewLog returns the form last set by any instance.
            Return _parentForm
        End Get
        Set(ByVal Value As System.Windows.Forms.Form)
            ' Value must be a WICReplication or Nothing, since DirectCast throws
            ' InvalidCastException for any other form.
            _parentForm = DirectCast(Value, WICReplication)
        End Set
    End Property

End Class
