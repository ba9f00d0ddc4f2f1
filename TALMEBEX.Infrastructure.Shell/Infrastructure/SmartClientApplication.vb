Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.ErrorLogController.Interface.Services

Namespace Global.TALMEBEX.Infrastructure.Library

    ''' <summary>
    ''' Builds the root WorkItem behind a splash window, registers the shell's services, adds the
    ''' application and the shell form to the WorkItem so the event broker joins their topics, and
    ''' runs the message loop on the shell form.
    ''' </summary>
    Public MustInherit Class SmartClientApplication(Of TWorkItem As {WorkItem, New}, TShell As {Form, New}, TSplash As {Form, New})

        Protected Shared _myRootWorkitem As TWorkItem

        Public Sub Run()
            Dim splash As New TSplash
            splash.Show()
            splash.Update()

            _myRootWorkitem = New TWorkItem
            _myRootWorkitem.Services.Add(Of IErrorLogService)(New ErrorLogService)
            _myRootWorkitem.Items.Add(Me)

            Dim shell As New TShell
            _myRootWorkitem.Items.Add(shell)

            splash.Close()
            Application.Run(shell)
        End Sub

        Public Sub StopDisconnectedServices()
            CheckDisconnectedServices()
        End Sub

        ''' <summary>
        ''' Ends the signed-in session of this application.
        ''' </summary>
        Protected Shared Sub DeactivateThisSession()
            Global.TALMEBEX.Infrastructure.Interface.BusinessEntities.SSOLoginResult.LoginName = String.Empty
            Global.TALMEBEX.Infrastructure.Interface.BusinessEntities.SSOLoginResult.LoginThruSSO = False
        End Sub

        ''' <summary>
        ''' Releases the root WorkItem's services that hold resources.
        ''' </summary>
        Protected Shared Sub CheckDisconnectedServices()
            If _myRootWorkitem Is Nothing Then Return
            For Each service As Object In _myRootWorkitem.Services
                If TypeOf service Is IDisposable Then
                    DirectCast(service, IDisposable).Dispose()
                End If
            Next
        End Sub

    End Class

End Namespace
