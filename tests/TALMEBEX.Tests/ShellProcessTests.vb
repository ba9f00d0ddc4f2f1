Imports System.Diagnostics

''' <summary>
''' Finds and answers the windows of another process with xdotool on the test's X display.
''' </summary>
Public Module XWindows

    Public Function Run(ByVal program As String, ByVal arguments As String) As String
        Dim xdotool As Process = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output As String = xdotool.StandardOutput.ReadToEnd()
        xdotool.WaitForExit()
        Return output
    End Function

    ''' <summary>
    ''' The title is wrapped in ^ and $ so xdotool's name search must match the whole window title,
    ''' not just part of it. Any non-blank output, which is the list of matching window IDs, counts
    ''' as at least one window. The title goes into the pattern as it stands, so any regex
    ''' characters in it keep their regex meaning.
    ''' </summary>
    Public Function Exists(ByVal title As String) As Boolean
        Return Run("xdotool", "search --name ""^" & title & "$""").Trim().Length > 0
    End Function

    Public Function WindowShown(ByVal title As String) As Boolean
        ' This polls up to 150 times with 200 ms between tries, so it waits about 30 seconds, plus
        ' search time, before giving up with False.
        For i As Integer = 1 To 150
            If Exists(title) Then Return True
            Thread.Sleep(200)
        Next
        Return False
    End Function

    ''' <summary>
    ''' Clicks the window with this title until done: a click before the window takes input is lost.
    ''' </summary>
    Public Function ClickUntil(ByVal title As String, ByVal done As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 20
            Run("xdotool", "search --name ""^" & title & "$"" mousemove --window %1 10 10 click 1")
            ' The one-second pause gives the clicked window time to react before done is checked.
            ' With 20 tries, the whole loop gives up after about 20 seconds.
            Thread.Sleep(1000)
            If done() Then Return True
        Next
        Return False
    End Function

End Module

''' <summary>
''' The shell's jobs that end its process, run in a process of their own.
''' </summary>
Public Class ShellProcessTests

    ''' <summary>
    ''' The program runs under mono from the test output folder, with its path quoted so spaces
    ''' survive. Standard output is redirected so a test can read what the child prints. The working
    ''' folder is where these tests place SSOConfig.json for the child.
    ''' </summary>
    Private Shared Function StartShell(ByVal program As String, ByVal workingFolder As String, Optional ByVal arguments As String = "") As Process
        Return Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program) & """ " & arguments) With {
                             .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = workingFolder})
    End Function

    Private Shared Function FolderWithSsoConfig(ByVal json As String) As String
        ' Guid format "N" gives 32 hex digits with no hyphens, so each call gets its own new
        ' folder and tests never share a config file.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "SSOConfig.json"), json)
        Return folder
    End Function

    <Fact>
    Public Sub UnhandledExceptionIsLoggedThenSignOffAndReleaseEDISEndTheProgram()
        Dim log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt")
        ' The old log is removed first so the later match sees only what this run wrote.
        File.Delete(log)
        Using shell As Process = StartShell("ShellCrashDriver.exe", AppDomain.CurrentDomain.BaseDirectory)
            Assert.True(WindowShown("Session Termination Event"))
            Assert.True(ClickUntil("OK", Function() shell.HasExited))
            Dim output As String = shell.StandardOutput.ReadToEnd()
            ' RemoveEmptyEntries drops the blanks that CR LF line endings would leave. The output
            ' must then be exactly SignOff followed by ReleaseEDIS, in that order and with nothing
            ' else printed.
            Assert.Equal({"SignOff", "ReleaseEDIS"}, output.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries))
        End Using
        ' Because .* does not cross a newline, the file must begin with a "Group 1 " line, and the
        ' exception text must sit on the very next line.
        Assert.Matches("^Group 1 .*\n.*InvalidOperationException: Driver fault on the UI thread", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub FailedSsoSignInEndsBeforeTheShellStarts()
        ' Every URL in this config points at a loopback address, where the test expects the
        ' sign-in to fail.
        Dim folder As String = FolderWithSsoConfig("{""ServiceURL"":""http://127.0.0.1:9/"",""ClientId"":""wic"",""SecretKey"":""s"",""RedirectURL"":""http://127.0.0.1:9/callback""}")
        ' The IDs of windows with the main title are taken before the start. The equal list
        ' afterwards shows that the failed sign-in opened no main window.
        Dim shellWindowsBefore As String = Run("xdotool", "search --name ""^TALMEBEX WIC Application$""")
        Using shell As Process = StartShell("TALMEBEXInfrastructureShell.exe", folder)
            Assert.True(WindowShown("Authentication Failed"))
            Assert.True(ClickUntil("OK", Function() shell.HasExited))
            Assert.Equal(0, shell.ExitCode)
        End Using
        Assert.Equal(shellWindowsBefore, Run("xdotool", "search --name ""^TALMEBEX WIC Application$"""))
    End Sub

    <Fact>
    Public Sub LoginWithSsoTopicShowsTheSignInAgainOverTheRunningShell()
        ' The new folder has no SSOConfig.json at start. The config is written only after the main
        ' window is up, and the test then expects the sign-in failure to appear over the running
        ' shell.
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        Using shell As Process = StartShell("ShellCrashDriver.exe", folder, "sso")
            Assert.True(WindowShown("TALMEBEX WIC Application"))
            File.WriteAllText(Path.Combine(folder, "SSOConfig.json"), "{""ServiceURL"":""http://127.0.0.1:9/"",""ClientId"":""wic"",""SecretKey"":""s"",""RedirectURL"":""http://127.0.0.1:9/callback""}")
            Assert.True(WindowShown("Authentication Failed"))
            Assert.True(ClickUntil("OK", Function() shell.HasExited))
            Assert.Equal(0, shell.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub SecondCopyAllowedByMultipleInstanceClosesWithoutAFault()
        Using shell As Process = StartShell("ShellCrashDriver.exe", AppDomain.CurrentDomain.BaseDirectory, "second")
            Try
                ' The wait is bounded at 60 seconds, and Finally kills a copy that is still
                ' running so it cannot outlive the test.
                Assert.True(shell.WaitForExit(60000))
                Assert.Equal(0, shell.ExitCode)
            Finally
                If Not shell.HasExited Then shell.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableSsoConfigIsSkipped()
        Using shell As Process = StartShell("TALMEBEXInfrastructureShell.exe", FolderWithSsoConfig("not json"))
            Try
                Assert.True(WindowShown("TALMEBEX WIC Application"))
            Finally
                ' This program does not end by itself here. It is killed, then waited for, so it
                ' is gone before Using disposes the Process.
                shell.Kill()
                shell.WaitForExit()
            End Try
        End Using
    End Sub

End Class
