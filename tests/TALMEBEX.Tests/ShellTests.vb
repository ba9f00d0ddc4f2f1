Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Shell

''' <summary>
''' These tests run the shell on a thread of its own inside the test process and drive it through
''' its event broker topics.
''' </summary>
Public Class ShellTests

    ''' <summary>
    ''' Reaches the root WorkItem that ShellApplication.Run builds.
    ''' </summary>
    Private Class RootWorkItem
        Inherits SmartClientApplication(Of WorkItem, ShellForm, SplashForm)

        Public Shared ReadOnly Property Value As WorkItem
            Get
                ' This reads the protected shared root WorkItem inherited from
                ' SmartClientApplication. Nothing in this file creates a RootWorkItem; it is used
                ' only for this read.
                Return _myRootWorkitem
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A module of the shell: it hears the shell's topics and publishes the input lock topics.
    ''' </summary>
    Public Class ModuleStub
        ''' <summary>
        ''' Topic names are recorded in the order they arrive, and the test compares them with full
        ''' expected sequences.
        ''' </summary>
        Public ReadOnly Heard As New List(Of String)
        Public KeepOpen As Boolean

        <EventSubscription("Close")>
        Public Sub OnClose(ByVal sender As Object, ByVal e As EventArgs(Of Boolean))
            Heard.Add("Close")
            ' Setting e.Data to False is this subscriber's vote against closing.
            If KeepOpen Then e.Data = False
        End Sub

        <EventSubscription("StopMonitorBroadcastMessage")>
        Public Sub OnStopMonitor(ByVal sender As Object, ByVal e As System.EventArgs)
            Heard.Add("StopMonitorBroadcastMessage")
        End Sub

        <EventSubscription("SaveUserSettings")>
        Public Sub OnSaveUserSettings(ByVal sender As Object, ByVal e As System.EventArgs)
            Heard.Add("SaveUserSettings")
        End Sub

        <EventSubscription("SignOff")>
        Public Sub OnSignOff(ByVal sender As Object, ByVal e As System.EventArgs)
            Heard.Add("SignOff")
        End Sub

        <EventSubscription("ReleaseEDIS")>
        Public Sub OnReleaseEDIS(ByVal sender As Object, ByVal e As System.EventArgs)
            Heard.Add("ReleaseEDIS")
        End Sub

        <EventSubscription("DownloadNewApplicationVersion")>
        Public Sub OnDownloadNewApplicationVersion(ByVal sender As Object, ByVal e As System.EventArgs)
            Heard.Add("DownloadNewApplicationVersion")
        End Sub

        <EventPublication("LockMouse")> Public Event LockMouse As EventHandler
        <EventPublication("UnlockMouse")> Public Event UnlockMouse As EventHandler
        <EventPublication("TempUnlockMouse")> Public Event TempUnlockMouse As EventHandler

        ''' <summary>
        ''' An unknown topic name matches no Case and publishes nothing.
        ''' </summary>
        Public Sub Publish(ByVal topic As String)
            Select Case topic
                Case "LockMouse" : RaiseEvent LockMouse(Me, System.EventArgs.Empty)
                Case "UnlockMouse" : RaiseEvent UnlockMouse(Me, System.EventArgs.Empty)
                Case "TempUnlockMouse" : RaiseEvent TempUnlockMouse(Me, System.EventArgs.Empty)
            End Select
        End Sub
    End Class

    <Fact>
    Public Sub ShellStartsLocksInputAndClosesThroughItsTopics()
        ' WinForms needs an STA thread. The test thread reaches the form only through Invoke.
        Dim ui As New Thread(Sub() Call New ShellApplication().Run())
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Dim shell As ShellForm = Nothing
        ' This polls up to 100 times at 100 ms, about 10 seconds, for a ShellForm whose handle
        ' exists, since Invoke needs that handle. If none appears, shell stays Nothing and the
        ' next line throws.
        For i As Integer = 1 To 100
            shell = Application.OpenForms.OfType(Of ShellForm)().FirstOrDefault()
            If shell IsNot Nothing AndAlso shell.IsHandleCreated Then Exit For
            Thread.Sleep(100)
        Next
        Assert.Equal("TALMEBEX WIC Application", shell.Text)
        Assert.Empty(Application.OpenForms.OfType(Of SplashForm)())

        Dim stub As New ModuleStub With {.KeepOpen = True}
        ' The stub is added on the UI thread, and adding it to the root WorkItem's Items is what
        ' wires its subscription and publication attributes to the broker.
        shell.Invoke(New Action(Sub() RootWorkItem.Value.Items.Add(stub)))

        ' Locks nest; a temporary unlock keeps the count.
        shell.Invoke(New Action(Sub() stub.Publish("LockMouse")))
        shell.Invoke(New Action(Sub() stub.Publish("LockMouse")))
        shell.Invoke(New Action(Sub() stub.Publish("UnlockMouse")))
        shell.Invoke(New Action(Sub() stub.Publish("TempUnlockMouse")))
        ' Traced count: lock, lock gives 2; unlock gives 1; the temporary unlock leaves it at 1,
        ' so the mouse is still locked; the final unlock gives 0.
        Assert.True(shell.MouseIsLocked)
        shell.Invoke(New Action(Sub() stub.Publish("UnlockMouse")))
        Assert.False(shell.MouseIsLocked)

        ' A Close subscriber that votes False keeps the shell open.
        shell.Invoke(New Action(Sub() shell.Close()))
        ' The False vote stops the close before any later topic is published.
        Assert.Equal({"Close"}, stub.Heard)
        Assert.True(ui.IsAlive)

        stub.KeepOpen = False
        stub.Heard.Clear()
        shell.Invoke(New Action(Sub() shell.Close()))
        ' The UI thread ends when Run returns after the form has really closed; the join gives it
        ' 10 seconds.
        Assert.True(ui.Join(10000))
        ' The topics must arrive in exactly this order during a close that is allowed to proceed.
        Assert.Equal({"Close", "StopMonitorBroadcastMessage", "SaveUserSettings", "SignOff", "ReleaseEDIS", "DownloadNewApplicationVersion"}, stub.Heard)

        ' The error log service that HandleException takes from the root WorkItem stores under a group ID.
        Dim log As TALMEBEX.ErrorLogController.Interface.Services.IErrorLogService = RootWorkItem.Value.Services.Get(Of TALMEBEX.ErrorLogController.Interface.Services.IErrorLogService)(True)
        Dim group As Integer = log.SaveErrorLog(New InvalidOperationException("boom"), "at test")
        Assert.True(group > 0)
        ' Group numbers climb by one for each save.
        Assert.Equal(group + 1, log.SaveErrorLog(New InvalidOperationException("again"), "at test"))
        ' The trailing space keeps, for example, group 1 from matching "Group 10".
        Assert.Contains("Group " & group & " ", File.ReadAllText(ErrorLogService.LogFile))
    End Sub

End Class
