Imports System.Diagnostics
Imports System.Data
Imports System.Reflection
Imports LANSALOR.SynchronizationClient.Startup

''' <summary>
''' Starts the SQL Server stand-in on a fresh data folder and lays a fresh copy of the sample server
''' folder where the sync client's TalmebexServerFolder setting points, for the tests that need them.
''' </summary>
Public Class SyncFixture
    Implements IDisposable

    Private _sqlServer As Process

    Public Shared ReadOnly Arguments As String() = {"12", "alopez", "9d5ed678-fe57-4cca-b4d3-6f1a8a2e3c21", "3", Guid.Empty.ToString(), "TALMEBEX.exe",
                                                    "False", "False", "3f2504e0-4f89-11d3-9a0c-0305e82c3301", "False", "PROD", "LAPTOP1", "CDP"}

    Public Sub New()
        Start()
    End Sub

    ''' <summary>
    ''' A fresh start: a new SQL Server data folder (master only, sa's first password) and a new copy
    ''' of the sample server folder.
    ''' </summary>
    Public Sub Start()
        If _sqlServer IsNot Nothing Then Dispose()
        SqlClient.SqlConnection.ClearAllPools()
        Dim baseFolder As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.SetCurrentDirectory(baseFolder)
        If Directory.Exists("TestServer") Then Directory.Delete("TestServer", True)
        CopyFolder(Path.Combine(baseFolder, "SampleServer"), "TestServer")
        Dim data As String = Path.Combine(baseFolder, "sqldata")
        If Directory.Exists(data) Then Directory.Delete(data, True)
        _sqlServer = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(baseFolder, "SqlServerExpress.exe") & """ """ & data & """ SA_PASSWORD_PLACEHOLDER") With {
                                   .UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.Contains("listening", _sqlServer.StandardOutput.ReadLine())
        SyncParameters.initializeParameters(Arguments)
    End Sub

    Public Shared Sub CopyFolder(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each file As String In Directory.GetFiles(source)
            IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)))
        Next
        For Each folder As String In Directory.GetDirectories(source)
            CopyFolder(folder, Path.Combine(target, Path.GetFileName(folder)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _sqlServer.Kill()
        _sqlServer.WaitForExit()
    End Sub

End Class

<CollectionDefinition("Sync")>
Public Class SyncCollection
    Implements ICollectionFixture(Of SyncFixture)
End Class

''' <summary>
''' Runs an action while closing every message box it shows (answering with the default button),
''' and returns their texts.
''' </summary>
Public Module Dialogs

    ''' <summary>
    ''' Runs an action while answering every modal window it shows: a message box with the button
    ''' named answer (closed when it has none), any other dialog closed. Returns the windows' types
    ''' and captions, with a message box's text.
    ''' </summary>
    Public Function Answering(ByVal action As Action, Optional ByVal answer As String = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Dim running As Boolean = True
        Dim closer As New Thread(
            Sub()
                While running
                    Thread.Sleep(200)
                    For Each form As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                        If form.Modal AndAlso form.Visible AndAlso form.IsHandleCreated AndAlso form.Tag Is Nothing Then
                            form.Tag = "answered"
                            SyncLock texts
                                ' Mono's message box keeps its text in a field of its own.
                                Dim field As FieldInfo = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                texts.Add(form.GetType().Name & ": " & form.Text & If(field Is Nothing, "", " - " & CStr(field.GetValue(form))))
                            End SyncLock
                            Dim button As Button = form.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = answer)
                            Dim target As Form = form
                            form.BeginInvoke(New Action(Sub()
                                                            If button IsNot Nothing Then button.PerformClick() Else target.Close()
                                                        End Sub))
                        End If
                    Next
                End While
            End Sub)
        closer.IsBackground = True
        closer.Start()
        Try
            action()
        Finally
            running = False
            closer.Join()
        End Try
        Return texts
    End Function

End Module
