Imports System.Diagnostics
Imports System.ServiceModel
Imports LANSALOR.SynchronizationClient.Startup

''' <summary>
''' Sharing the Sync collection gives this test the fixture's TestServer folder and keeps it from
''' running alongside the other sync tests.
''' </summary>
<Collection("Sync")>
Public Class ValidationClientTests

    <Fact>
    Public Sub ClientGreetsAndValidatesAgainstTheRegister()
        Dim address As String = "http://127.0.0.1:8732/InitialSyncValidation/"
        Using service As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InitialSyncValidationService.exe") & """ TestServer " & address) With {
                                                 .UseShellExecute = False, .RedirectStandardOutput = True})
            Try
                ' The first output line must say "listening" before any call, so the client does
                ' not connect too early.
                Assert.Contains("listening", service.StandardOutput.ReadLine())
                Dim client As New InitialSyncValidationClient(New BasicHttpBinding(), New EndpointAddress(address))
                Assert.Contains("alopez", client.HelloWorld("alopez"))

                Dim sessionOK As Boolean = False
                Dim errors As String = "not yet"
                ' sessionOK and errors are passed ByRef, preset to the opposite of the expected
                ' results, so the asserts prove the call set them.
                Dim laptop As DataSet = client.ValidateLaptop("alopez", "", "WIC-7421-DEMO", "9d5ed678-fe57-4cca-b4d3-6f1a8a2e3c21", sessionOK, errors)
                Assert.Equal("3f2504e0-4f89-11d3-9a0c-0305e82c3301", laptop.Tables("Laptop").Rows(0)("LaptopID"))
                Assert.True(sessionOK)
                Assert.Null(errors)

                ' An unknown key with a random laptop ID must fail with a "not registered"
                ' message.
                client.ValidateLaptop("alopez", "", "NOT-A-KEY", Guid.NewGuid().ToString(), sessionOK, errors)
                Assert.False(sessionOK)
                Assert.Contains("not registered", errors)
            Finally
                ' Kill runs even when an assert fails, so the service process never outlives the
                ' test.
                service.Kill()
            End Try
        End Using
    End Sub

End Class
