Imports System.Diagnostics

Public Class SyncProcessTests

    <Fact>
    Public Sub TooFewArgumentsEndTheProgramAfterItsMessage()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Using sync As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(folder, "LANSALORSynchronizationClient.exe") & """ 12 alopez") With {
                                              .UseShellExecute = False, .WorkingDirectory = folder})
            ' The error message, then the one of the log, whose folder is not set yet.
            For i As Integer = 1 To 10
                If sync.WaitForExit(2000) Then Exit For
                XWindows.Run("xdotool", "search --name ""^OK$"" mousemove --window %1 10 10 click 1")
            Next
            Assert.True(sync.HasExited)
            Assert.Equal(0, sync.ExitCode)
        End Using
        Assert.Equal("", XWindows.Run("xdotool", "search --name ""^Synchronization$""").Trim())
    End Sub

End Class
