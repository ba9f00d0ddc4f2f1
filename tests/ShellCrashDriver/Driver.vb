Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Shell

''' <summary>
''' Test helper: starts the shell through ShellApplication.Main, then throws on the shell's UI
''' thread and prints each topic the shell publishes before it ends. With the argument sso it
''' publishes Login With SSO instead, once SSOConfig.json is in its working folder.
''' </summary>
Public Class Driver
    Inherits SmartClientApplication(Of WorkItem, ShellForm, SplashForm)

    ''' <summary>
    ''' Handlers and the event of this class are wired by topic name once the object is added to a
    ''' work item's Items, which is done on the UI thread further down; the harness reads what it
    ''' prints on standard output.
    ''' </summary>
    Public Class Listener
        <EventSubscription("SignOff")>
        Public Sub OnSignOff(ByVal sender As Object, ByVal e As EventArgs)
            Console.WriteLine("SignOff")
        End Sub

        <EventSubscription("ReleaseEDIS")>
        Public Sub OnReleaseEDIS(ByVal sender As Object, ByVal e As EventArgs)
            Console.WriteLine("ReleaseEDIS")
        End Sub

        ''' <summary>
        ''' Raising this event reaches, through the event broker, every subscriber to the topic
        ''' Login With SSO that the shell has registered.
        ''' </summary>
        <EventPublication("Login With SSO")>
        Public Event LoginWithSSO As EventHandler

        Public Sub PublishLoginWithSSO()
            RaiseEvent LoginWithSSO(Me, EventArgs.Empty)
        End Sub
    End Class

    <STAThread()>
    Public Shared Sub Main()
        ' With second, a background thread creates and keeps owning a mutex named TALMEBEX before
        ' the shell starts. Its endless sleep keeps the owning thread alive so the mutex is never
        ' released or abandoned, and the 500 ms wait gives it time to be created first.
        If Environment.GetCommandLineArgs().Contains("second") Then
            Dim firstCopy As New Thread(Sub()
                                            Dim running As New Mutex(True, "TALMEBEX")
                                            Thread.Sleep(Timeout.Infinite)
                                        End Sub)
            firstCopy.IsBackground = True
            firstCopy.Start()
            Thread.Sleep(500)
        End If
        ' Polls every 100 ms until a ShellForm is open with a created handle, because Invoke and
        ' BeginInvoke on a form without a handle cannot marshal to its thread.
        Dim fault As New Thread(
            Sub()
                Dim shell As ShellForm = Nothing
                While shell Is Nothing OrElse Not shell.IsHandleCreated
                    Thread.Sleep(100)
                    shell = Application.OpenForms.OfType(Of ShellForm)().FirstOrDefault()
                End While
                Dim listener As New Listener
                shell.Invoke(New Action(Sub() _myRootWorkitem.Items.Add(listener)))
                If Environment.GetCommandLineArgs().Contains("sso") Then
                    ' Waits for SSOConfig.json in the working folder. BeginInvoke then publishes
                    ' without blocking this thread on the handlers, and the run ends without a
                    ' fault.
                    While Not IO.File.Exists("SSOConfig.json")
                        Thread.Sleep(100)
                    End While
                    shell.BeginInvoke(New Action(AddressOf listener.PublishLoginWithSSO))
                    Return
                End If
                If Environment.GetCommandLineArgs().Contains("second") Then
                    shell.Invoke(New Action(AddressOf shell.Close))
                    Return
                End If
                ' The Windows Forms timer is created inside Invoke, so its Tick runs on the
                ' shell's UI thread. Stopping it before throwing means the exception is raised
                ' exactly once.
                shell.Invoke(New Action(
                    Sub()
                        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
                        AddHandler timer.Tick, Sub(s, e)
                                                   timer.Stop()
                                                   Throw New InvalidOperationException("Driver fault on the UI thread")
                                               End Sub
                        timer.Start()
                    End Sub))
            End Sub)
        ' Background, so this thread never keeps the process alive once ShellApplication.Main has
        ' returned on the main thread.
        fault.IsBackground = True
        fault.Start()
        ShellApplication.Main()
    End Sub

End Class
