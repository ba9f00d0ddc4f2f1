Imports System.Diagnostics

''' <summary>
''' The sync client started as the main application starts it, in a process of its own.
''' </summary>
<Collection("Sync")>
Public Class SyncProcessTests

    Private ReadOnly _fixture As SyncFixture

    Public Sub New(ByVal fixture As SyncFixture)
        _fixture = fixture
    End Sub

    Private Shared Function StartSync(ByVal arguments As IEnumerable(Of String), ByVal workingFolder As String) As Process
        Dim program As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LANSALORSynchronizationClient.exe")
        Dim start As New ProcessStartInfo("mono", """" & program & """ " & String.Join(" ", arguments)) With {.UseShellExecute = False, .WorkingDirectory = workingFolder}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(start)
    End Function

    <Fact>
    Public Sub TooFewArgumentsEndTheProgramAfterItsMessage()
        Using sync As Process = StartSync(SyncFixture.Arguments.Take(2), AppDomain.CurrentDomain.BaseDirectory)
            ' The error message, then the one of the log, whose folder is not set yet.
            Assert.True(XWindows.ClickUntil("OK", Function() sync.HasExited))
            Assert.Equal(0, sync.ExitCode)
        End Using
        Assert.Equal("", XWindows.Run("xdotool", "search --name ""^Synchronization$""").Trim())
    End Sub

    <Fact>
    Public Sub FirstStartActivatesThenExitSavesTheLog()
        _fixture.Start()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        SyncFixture.CopyFolder("TestServer", Path.Combine(folder, "TalmebexServer"))
        Dim settings As String = Path.Combine(Directory.GetParent(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)).FullName, "SyncSettings.dat")
        File.Delete(settings)
        Dim log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SyncLog", "SyncLog.txt")
        File.Delete(log)

        Using sync As Process = StartSync(SyncFixture.Arguments, folder)
            Assert.True(XWindows.WindowShown("Initialization"))
            ' Next without a key: the message that an Activation Code is needed.
            Assert.True(XWindows.ClickUntil("&Next  >", Function() XWindows.Exists("OK")))
            Assert.True(XWindows.ClickUntil("OK", Function() Not XWindows.Exists("OK")))
            ' The key goes into the code box.
            XWindows.Run("xdotool", "search --name ""^Initialization$"" mousemove --window %1 200 266 click 1 type WIC-7421-DEMO")
            XWindows.Run("xdotool", "key Return")
            Assert.True(XWindows.WindowShown("Synchronization"))
            Assert.True(File.Exists(settings))

            ' File > Exit: the menu bar's first item, then its second entry.
            Dim geometry As String = XWindows.Run("xdotool", "search --name ""^Synchronization$"" getwindowgeometry --shell %1")
            Dim x As Integer = CInt(geometry.Split({vbLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("X=")).Substring(2))
            Dim y As Integer = CInt(geometry.Split({vbLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("Y=")).Substring(2))
            XWindows.Run("xdotool", "mousemove " & (x + 12) & " " & (y + 8) & " click 1")
            Thread.Sleep(1000)
            XWindows.Run("xdotool", "mousemove " & (x + 28) & " " & (y + 49) & " click 1")
            Assert.True(sync.WaitForExit(20000))
        End Using
        Assert.Contains("Successfully validated the Laptop", File.ReadAllText(log))

        ' Later starts: another clinic, then a key the register no longer holds, each reopen the
        ' activation window; its Cancel ends the program.
        Dim otherClinic As String() = SyncFixture.Arguments.ToArray()
        otherClinic(3) = "4"
        Dim register As String = Path.Combine(folder, "TalmebexServer", "Register.txt")
        For Each arguments As String() In {otherClinic, SyncFixture.Arguments}
            Using sync As Process = StartSync(arguments, folder)
                Assert.True(XWindows.WindowShown("Initialization"))
                Assert.True(XWindows.ClickUntil("Cancel", Function() sync.HasExited))
            End Using
            File.WriteAllText(register, "")
        Next
        Dim record As String = String.Join("", Directory.GetFiles(Path.Combine(folder, "TalmebexServer", "SyncRecords")).Select(AddressOf File.ReadAllText))
        Assert.Contains("Reinitializing Laptop for new Local Agency/clinic.", record)
        Assert.Contains("Reinitializing Laptop for new activation key.", record)
    End Sub

End Class
