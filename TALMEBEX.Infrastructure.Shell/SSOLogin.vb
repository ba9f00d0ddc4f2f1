' Runs an OpenID Connect sign-in as soon as the form loads, using the settings passed to the
' constructor and an embedded web view window for the provider's pages. The outcome goes to
' LoginCompleted subscribers as a claims principal and an error string, and then the form closes
' itself.
Imports System.Text
Imports IdentityModel.OidcClient
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Public Class SSOLogin

    Private _loginData As OpenIDSSOConfig

    Public Sub New(loginData As OpenIDSSOConfig)
        InitializeComponent()
        _loginData = loginData
    End Sub

    Private Sub SSOLogin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Login()
    End Sub

    Private Async Sub Login()
        Dim error_message = String.Empty
        Dim user_claims As Security.Claims.ClaimsPrincipal = Nothing
        Try
            Dim options = New OidcClientOptions With {
                    .Authority = _loginData.ServiceURL,
                    .ClientId = _loginData.ClientId,
                    .ClientSecret = _loginData.SecretKey,
                    .Scope = "openid",
                    .RedirectUri = _loginData.RedirectURL,
                    .Browser = New WinFormsWebView("Authenticating ...", 1024, 768)
                }

            Dim client = New OidcClient(options)
            Dim loginResponse = Await client.LoginAsync()
            If loginResponse.IsError Then
                error_message = loginResponse.Error
            Else
                user_claims = loginResponse.User
            End If

        Catch ex As Exception
            ' Appends each nested inner exception message after the outer one, separated by blank
            ' lines, so the whole cause chain reaches the label and the event.
            Dim msgBuild As New StringBuilder(ex.Message)
            Dim innerEx As Exception = ex.InnerException
            While innerEx IsNot Nothing
                msgBuild.AppendLine(Environment.NewLine)
                msgBuild.AppendLine(innerEx.Message)
                innerEx = innerEx.InnerException
            End While
            error_message = msgBuild.ToString()
        End Try
        lblResult.Text = error_message

        ' Raised on success, on an error response and on an exception alike; on success the
        ' message is empty, otherwise the principal is Nothing.
        RaiseEvent LoginCompleted(Me, New [Interface].EventArgs(Of Security.Claims.ClaimsPrincipal, String)(user_claims, error_message))
        Me.Close()
    End Sub

    Public Event LoginCompleted As EventHandler(Of [Interface].EventArgs(Of Security.Claims.ClaimsPrincipal, String))

End Class
