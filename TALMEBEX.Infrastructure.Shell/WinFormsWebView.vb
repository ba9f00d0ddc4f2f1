Imports System.Threading
Imports IdentityModel.OidcClient.Browser

''' <summary>
''' The sign-in browser for OidcClient: a window with a web browser control that opens the start
''' URL and returns the first navigation to the redirect URI. Closing the window cancels.
''' </summary>
Public Class WinFormsWebView
    Implements IBrowser

    Private ReadOnly _title As String
    Private ReadOnly _width As Integer
    Private ReadOnly _height As Integer

    Public Sub New(ByVal title As String, ByVal width As Integer, ByVal height As Integer)
        _title = title
        _width = width
        _height = height
    End Sub

    ''' <summary>
    ''' This method runs synchronously. The modal window blocks the caller until it closes, and the
    ''' task returned is already complete.
    ''' </summary>
    Public Function InvokeAsync(ByVal options As BrowserOptions, Optional ByVal cancellationToken As CancellationToken = Nothing) As Task(Of BrowserResult) Implements IBrowser.InvokeAsync
        Dim result As New BrowserResult With {.ResultType = BrowserResultType.UserCancel}
        Using window As New Form With {.Text = _title, .Width = _width, .Height = _height, .StartPosition = FormStartPosition.CenterScreen}
            Using browser As New WebBrowser With {.Dock = DockStyle.Fill}
                AddHandler browser.Navigating,
                    Sub(sender, e)
                        ' The check is a case-insensitive prefix match, so a navigation to EndUrl
                        ' followed by a query string matches. The whole URI, query included,
                        ' becomes the response given to OidcClient. Cancelling the navigation
                        ' keeps the browser from loading the redirect target.
                        If e.Url.AbsoluteUri.StartsWith(options.EndUrl, StringComparison.OrdinalIgnoreCase) Then
                            e.Cancel = True
                            result = New BrowserResult With {.ResultType = BrowserResultType.Success, .Response = e.Url.AbsoluteUri}
                            ' Closing the window ends the ShowDialog call below. The handler runs
                            ' on the window's own thread, so result is set before InvokeAsync
                            ' returns it.
                            window.Close()
                        End If
                    End Sub
                window.Controls.Add(browser)
                browser.Navigate(options.StartUrl)
                window.ShowDialog()
            End Using
        End Using
        Return Task.FromResult(result)
    End Function

End Class
