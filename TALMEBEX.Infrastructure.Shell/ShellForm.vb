Imports System.Windows.Forms
Imports System.IO
Imports TALMEBEX.Infrastructure.Interface
Imports Microsoft.Practices.CompositeUI.EventBroker


Public Class ShellForm

    ''' <summary>
    ''' Handle Filter Message of mouse and keyboard
    ''' </summary>
    ''' <remarks></remarks>
    Private _mousefilter As IMessageFilter
    '''<summary>
    ''' Save number of time to lock/unlock mouse and enable/disable keyboard
    ''' </summary>
    ''' <remarks></remarks>
    Private _filterCount As Integer = 0

    Public Sub New()
        InitializeComponent()

        ' This replaces the name "_layoutWorkspace" set in the designer.
        Me._layoutWorkspace.Name = "LayoutWorkspace"
        ' If the icon file is missing beside the executable, the form keeps its default icon.
        If File.Exists(Application.StartupPath & "\TALMEBEX_WIC_Original.ico") Then
            Me.Icon = New System.Drawing.Icon(Application.StartupPath & "\TALMEBEX_WIC_Original.ico")
        End If
    End Sub

    Private Sub ShellForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim arg As New EventArgs(Of Boolean)(True)
        RaiseEvent CloseApplication(Me, arg)
        ' The argument starts as True, and every listener receives the same object. Any listener
        ' that sets Data to False cancels the close.
        e.Cancel = Not arg.Data
        If Not e.Cancel Then
            ' These shutdown events are raised only for a close that was not cancelled, one after
            ' another in this order.
            RaiseEvent StopMonitorBroadCastMessage(Me, New EventArgs)
            RaiseEvent SaveUserSettings(Me, New EventArgs)
            RaiseEvent RequestObrefenSignOffEvent(Me, New EventArgs)
            RaiseEvent ReleaseEDIS(Me, New EventArgs)
            RaiseEvent DownloadNewApplicationVersion(Me, New EventArgs)
        Else
            Exit Sub
        End If
    End Sub

#Region "Control LockUnlockMouse event on Shellform"

    ''' <summary>
    ''' Handle event LockMouse
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    <EventSubscription("LockMouse", ThreadOption.UserInterface)> _
    Public Sub LockMouse(ByVal sender As Object, ByVal e As System.EventArgs)

        'Lock Mouse Button
        If _filterCount = 0 Then
            ' The instance is kept in a field so that the later RemoveMessageFilter and
            ' TempReLockMouse calls use the same filter.
            _mousefilter = New MouseMessageFilter
            System.Windows.Forms.Application.AddMessageFilter(_mousefilter)

            'Show WaitCursor to inform the user
            Me.Cursor = Windows.Forms.Cursors.WaitCursor
        End If
        ' Locks nest. Only the first lock adds the filter, and only the matching last unlock
        ' removes it. For example, lock, lock, unlock leaves the count at 1, so input stays
        ' blocked.
        _filterCount += 1
    End Sub

    ''' <summary>
    ''' Unlock Mouse and unlock keyboard so functions are always available for users
    ''' After Lock Mouse, when you call the function "UnLockMouse" one more time, mouse and keyboard are unlocked
    ''' </summary>
    ''' <remarks></remarks>
    <EventSubscription("UnlockMouse", ThreadOption.UserInterface)> _
    Public Sub UnLockMouse(ByVal sender As Object, ByVal e As System.EventArgs)

        _filterCount -= 1
        ' The filter is removed and the cursor restored only when the count returns to 0.
        If _filterCount = 0 Then
            System.Windows.Forms.Application.RemoveMessageFilter(_mousefilter)

            Me.Cursor = Windows.Forms.Cursors.Default

        End If

    End Sub

    ''' <summary>
    ''' Proxy the implicit Cocurrent access
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property MouseIsLocked() As Boolean
        Get
            ' This stays True during a temporary unlock, because that does not change the count.
            Return _filterCount > 0
        End Get
    End Property

    ''' <summary>
    ''' Temporarily unlock mouse and keyboard while the mouse is locked, without changing the lock count
    ''' </summary>
    ''' <remarks></remarks>
    <EventSubscription("TempUnlockMouse", ThreadOption.UserInterface)> _
    Public Sub TempUnLockMouse(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The count is left unchanged, so a later UnlockMouse still balances the earlier
        ' LockMouse. When the count is 0, nothing happens.
        If _filterCount > 0 Then
            System.Windows.Forms.Application.RemoveMessageFilter(_mousefilter)
            Me.Cursor = Windows.Forms.Cursors.Default

        End If

    End Sub

    ''' <summary>
    ''' temp restores the lock mouse and byepasses all other counts
    ''' under a reentrant UI thread this still provides thread safety
    ''' while onmodern machines, MSFT suggest using critical sections, seamophores, and mutexs for answers in .NET4 or later
    ''' this is just the immediate answer ... for a normal VB6 UI Thread semantic in a multi rentrant
    ''' environment
    ''' </summary>
    ''' <remarks></remarks>
    <EventSubscription("TempRelockMouse", ThreadOption.UserInterface)> _
    Public Sub TempReLockMouse(ByVal sender As Object, ByVal e As System.EventArgs)

        ' This re-adds the filter instance created by the first LockMouse.
        If _filterCount > 0 Then
            System.Windows.Forms.Application.AddMessageFilter(_mousefilter)
            'Show WaitCursor to inform the user
            Me.Cursor = Windows.Forms.Cursors.WaitCursor

        End If

    End Sub

#End Region

#Region "Events that publish by Shell form"
    ''' <summary>
    ''' Event specifies that shell form is about to close
    ''' </summary>
    ''' <remarks></remarks>
    <EventPublication("Close", PublicationScope.Global)> _
        Public Event CloseApplication As EventHandler(Of EventArgs(Of Boolean))

    ''' <summary>
    ''' Event to stop broadcast message to client referring by broadcast message form
    ''' </summary>
    ''' <remarks></remarks>
    <EventPublication("StopMonitorBroadcastMessage", PublicationScope.Global)> _
    Public Event StopMonitorBroadCastMessage As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Event to save setting of application before closing
    ''' </summary>
    ''' <remarks></remarks>
    <EventPublication("SaveUserSettings", PublicationScope.Global)> _
    Public Event SaveUserSettings As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Event to download new application version
    ''' </summary>
    ''' <remarks></remarks>
    <EventPublication("DownloadNewApplicationVersion", PublicationScope.Global)> _
    Public Event DownloadNewApplicationVersion As EventHandler(Of EventArgs)

    ''' <summary>
    ''' This event use to publish form main to listener
    ''' Then request to sign off before closing application
    ''' </summary>
    ''' <remarks></remarks>
    <EventPublication("SignOff")> _
    Public Event RequestObrefenSignOffEvent As EventHandler(Of EventArgs)
    <EventPublication("ReleaseEDIS")> _
    Public Event ReleaseEDIS As EventHandler(Of EventArgs)
#End Region

    ''' <summary>
    ''' Once added, this filter applies to the whole application's message loop, not just this form.
    ''' </summary>
    Public Class MouseMessageFilter
        Implements IMessageFilter

        Private WM_KEYDOWN As Integer = &H100, WM_KEYUP As Integer = &H101, WM_SYSKEYDOWN As Integer = &H104, WM_SYSKEYUP As Integer = &H105


        Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
            ' Returning True drops the message before any control sees it. The range covers the
            ' block of mouse window messages; the four key messages include system keys such as
            ' Alt combinations. Every other message passes through.
            If (m.Msg >= &H200 And m.Msg <= &H20E) Or _
            m.Msg = WM_KEYDOWN Or _
            m.Msg = WM_KEYUP Or _
            m.Msg = WM_SYSKEYDOWN Or _
            m.Msg = WM_SYSKEYUP Then

                Return True
            Else
                Return False
            End If

        End Function
    End Class

End Class
