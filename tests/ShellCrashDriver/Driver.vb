Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Shell

''' <summary>
''' Test helper: starts the shell through ShellApplication.Main, then throws on the shell's UI
''' thread and prints each topic the shell publishes before it ends.
''' </summary>
Public Class Driver
    Inherits SmartClientApplication(Of WorkItem, ShellForm, SplashForm)

    Public Class Listener
        <EventSubscription("SignOff")>
        Public Sub OnSignOff(ByVal sender As Object, ByVal e As EventArgs)
            Console.WriteLine("SignOff")
        End Sub

        <EventSubscription("ReleaseEDIS")>
        Public Sub OnReleaseEDIS(ByVal sender As Object, ByVal e As EventArgs)
            Console.WriteLine("ReleaseEDIS")
        End Sub
    End Class

    <STAThread()>
    Public Shared Sub Main()
        Dim fault As New Thread(
            Sub()
                Dim shell As ShellForm = Nothing
                While shell Is Nothing OrElse Not shell.IsHandleCreated
                    Thread.Sleep(100)
                    shell = Application.OpenForms.OfType(Of ShellForm)().FirstOrDefault()
                End While
                shell.Invoke(New Action(Sub() _myRootWorkitem.Items.Add(New Listener)))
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
        fault.IsBackground = True
        fault.Start()
        ShellApplication.Main()
    End Sub

End Class
