' Starts the shell application, first showing an optional single sign-on dialog configured from
' SSOConfig.json and then running the shell under a named mutex that blocks a second instance
' unless the MultipleInstance setting is "1". The sign-on completion handler stores the login name
' and result message in SSOLoginResult, or ends the process on failure. Unhandled exceptions from
' any thread reach HandleException, which logs them through IErrorLogService, tells the user,
' publishes the sign-off and ReleaseEDIS events and exits. The same dialog can be reopened later
' through the "Login With SSO" subscription.
Imports System.Threading
Imports System.Configuration
Imports TALMEBEX.Infrastructure
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.ErrorLogController.Interface
Imports TALMEBEX.ErrorLogController.Interface.Services
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.ComponentModel

Class ShellApplication
    Inherits SmartClientApplication(Of WorkItem, ShellForm, SplashForm)

    ''' <summary>
    ''' Published through the event broker and raised only from HandleException, just before the
    ''' process exits.
    ''' </summary>
    <EventPublication("ReleaseEDIS")>
    Public Shared Event ReleaseEDIS As EventHandler(Of EventArgs)

    ''' <summary>
    ''' The broker topic is "SignOff", not the event's name, so subscribers must listen on
    ''' "SignOff".
    ''' </summary>
    <EventPublication("SignOff")>
    Public Shared Event RequestXeroxSignOffEvent As EventHandler(Of EventArgs)

    ''' <summary>
    ''' WithEvents lets the Handles clause on _ssoLogin_LoginCompleted follow whichever SSOLogin
    ''' instance is assigned here; each call to CheckAndStartLoginWithSSO replaces it.
    ''' </summary>
    Private Shared WithEvents _ssoLogin As SSOLogin

    <STAThread()>
    Public Shared Sub Main()
        'required by the new Windows Forms Designer and Common Controls.
        Application.SetCompatibleTextRenderingDefault(False)

        ' The dialog is modal and runs before the mutex check, so the shell starts only after it
        ' closes, and a refused second instance still shows it.
        CheckAndStartLoginWithSSO()
        RunInReleaseMode()
        ' Ends the process once Run returns, even if other foreground threads are still alive.
        Environment.Exit(0)
    End Sub

    Private Shared Sub RunInDebugMode()
        Dim shellApp As ShellApplication = Nothing
        Try
            shellApp = New ShellApplication()
            shellApp.Run()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            MessageBox.Show(ex.StackTrace)
            If shellApp IsNot Nothing Then
                shellApp.StopDisconnectedServices()
            End If
            Application.Exit()
        End Try
    End Sub

    Private Shared Sub RunInReleaseMode()
        ' Registered before the mutex and Run so that failures during shell startup also reach
        ' HandleException.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomainUnhandledException
        AddHandler Application.ThreadException, AddressOf ApplicationThreadException

        Dim bIsNewApp As Boolean = False
        ' Used when AppName is absent; the chosen name is also the caption of the refusal message.
        Dim sMutexName As String = "TALMEBEX"
        If Not ConfigurationManager.AppSettings("AppName") Is Nothing Then
            sMutexName = ConfigurationManager.AppSettings("AppName")
        End If

        ' Because initiallyOwned is True, bIsNewApp comes back True only when this process created
        ' the mutex and therefore owns it.
        Using oProcessIdentifier As New Mutex(True, sMutexName, bIsNewApp)
            ' For example, bIsNewApp False with MultipleInstance "1" still runs, while "0" or a
            ' missing setting shows the refusal message.
            If bIsNewApp OrElse (Not ConfigurationManager.AppSettings("MultipleInstance") Is Nothing AndAlso ConfigurationManager.AppSettings("MultipleInstance") = "1") Then
                Dim application As New ShellApplication()
                application.Run()
                ' Only the owner may release; releasing a mutex this thread does not own throws.
                If bIsNewApp Then oProcessIdentifier.ReleaseMutex()
            Else
                MessageBox.Show("There is already an instance of the application running on this computer.", sMutexName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' e.First carries the principal and e.Second an error message; an empty or whitespace message
    ''' means success.
    ''' </summary>
    Private Shared Sub _ssoLogin_LoginCompleted(sender As Object, e As EventArgs(Of Security.Claims.ClaimsPrincipal, String)) Handles _ssoLogin.LoginCompleted
        Try
            Dim _claimsPrincipal As Security.Claims.ClaimsPrincipal = e.First
            BusinessEntities.SSOLoginResult.Message = e.Second
            If String.IsNullOrWhiteSpace(e.Second) Then
                ' login success
                If _claimsPrincipal IsNot Nothing Then
                    Dim loginName As String = String.Empty
                    Dim claim As Security.Claims.Claim
                    For Each claim In _claimsPrincipal.Claims
                        ' Takes the first "subname" claim with a non-numeric value, so values
                        ' "12345" then "abc" give "abc"; if none matches, LoginName stays empty
                        ' yet LoginThruSSO still becomes True.
                        If (claim.Type.IsEqual("subname") AndAlso Not IsNumeric(claim.Value)) Then
                            loginName = claim.Value
                            Exit For
                        End If
                    Next
                    BusinessEntities.SSOLoginResult.LoginName = loginName
                    BusinessEntities.SSOLoginResult.LoginThruSSO = True
                End If
            Else
                ' login failed
                MessageBox.Show(e.Second, "Authentication Failed")
                Environment.Exit(0)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Authentication Failed")
            Environment.Exit(0)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread because it opens a modal dialog.
    ''' </summary>
    <EventSubscription("Login With SSO", Thread:=ThreadOption.UserInterface)>
    Public Shared Sub LoginWIthSSO(sender As Object, e As EventArgs)
        CheckAndStartLoginWithSSO()
    End Sub

    Private Shared Sub CheckAndStartLoginWithSSO()
        Dim SSOConfig As BusinessEntities.OpenIDSSOConfig = Nothing
        Try
            Dim JSONFilename As String = "SSOConfig.json"
            ' The relative name resolves against the current working directory; without the file
            ' no dialog is shown and startup carries on.
            If File.Exists(JSONFilename) Then
                Using jsonFileStream As New FileStream(JSONFilename, FileMode.Open, FileAccess.Read)
                    Dim ser = New DataContractJsonSerializer(GetType(BusinessEntities.OpenIDSSOConfig))
                    SSOConfig = ser.ReadObject(jsonFileStream)
                End Using
            End If
        Catch ex As Exception
            ' Probably Invalid Json or there is a name mismatch
            SSOConfig = Nothing
        End Try
        If SSOConfig IsNot Nothing Then
            _ssoLogin = New SSOLogin(SSOConfig)
            _ssoLogin.ShowDialog()
        End If
    End Sub

    Public Shared Sub ApplicationThreadException(sender As Object, e As ThreadExceptionEventArgs)
        HandleException(e.Exception)
    End Sub

    Private Shared Sub AppDomainUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        HandleException(CType(e.ExceptionObject, Exception))
    End Sub

    Private Shared Sub HandleException(ex As Exception)

        If ex IsNot Nothing Then
            Try
                ' Passing True makes Get throw when the service is not registered, which lands in
                ' the inner Catch.
                Dim svc As IErrorLogService = _myRootWorkitem.Services.Get(Of IErrorLogService)(True)
                Dim iLogID As Integer = 0
                ' A stored ErrorID adds to an existing log group; for example, ErrorID 42 calls
                ' the overload with 42, while 0 or no entry creates a new log.
                If ex.Data IsNot Nothing AndAlso ex.Data.Contains("ErrorID") Then
                    iLogID = Convert.ToInt32(ex.Data("ErrorID"))
                End If

                If iLogID <= 0 Then
                    iLogID = svc.SaveErrorLog(ex, ex.StackTrace)
                Else
                    iLogID = svc.SaveErrorLog(iLogID, ex, ex.StackTrace)
                End If

                Dim sMsg As String
                ' A result of zero or less from the service means no group ID was issued.
                If iLogID > 0 Then
                    sMsg = "A situation has been encountered that the system was not designed to handle but is able to detect." & vbCrLf &
                           "Pressing OK will terminate your current session." & vbCrLf &
                           "An event log has been captured that contains detailed technical information that may be of assistance to the system support personnel." & vbCrLf &
                           "The event log has a unique identifier with a group ID of " & iLogID.ToString & "."
                Else
                    sMsg = "A situation has been encountered that the system was not designed to handle but is able to detect." & vbCrLf &
                           "Pressing OK will terminate your current session." & vbCrLf &
                           "An event log is typically captured when this happens, but the system was unable to do so due to unavailable of event group Ids."
                End If
                MessageBox.Show(sMsg, "Session Termination Event")
            Catch innerEx As Exception
                MessageBox.Show("A situation has been encountered that the system was not designed to handle but is able to detect." & vbCrLf &
                                "Pressing OK will terminate your current session." & vbCrLf &
                                "An event log is typically captured when this happens, but the system was unable to do so.", "Session Termination Event")
                ' Shows the original failure directly, since it could not be logged.
                MessageBox.Show("Original Exception : " & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            Finally
                ' The Finally block runs whether logging worked or not, so session cleanup, both
                ' events and the exit always follow a non-null exception.
                DeactivateThisSession()
                CheckDisconnectedServices()
                RaiseEvent RequestXeroxSignOffEvent(New Object, New EventArgs)
                RaiseEvent ReleaseEDIS(New Object, New EventArgs)
                ' Exits without returning to the caller, so no further handlers or shutdown code
                ' in Run are reached.
                Environment.Exit(0)
            End Try
        End If
    End Sub

End Class
