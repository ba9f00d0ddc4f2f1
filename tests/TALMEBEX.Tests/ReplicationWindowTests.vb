Imports System.Data.SqlClient
Imports LANSALOR.SynchronizationClient.Startup

''' <summary>
''' The replication window's jobs, run on a UI thread of their own as the program shows it.
''' </summary>
<Collection("Sync")>
Public Class ReplicationWindowTests

    ''' <summary>
    ''' Shared by every test of the Sync collection; tests that talk to the server call Start first.
    ''' </summary>
    Private ReadOnly _fixture As SyncFixture

    Public Sub New(ByVal fixture As SyncFixture)
        _fixture = fixture
    End Sub

    ''' <summary>
    ''' The one UI thread that the windows of these tests run on: Mono's Windows Forms is not safe
    ''' with a message loop on each of several threads.
    ''' </summary>
    Private Shared _uiThread As Control

    ''' <summary>
    ''' Starts one STA thread at most, guarded by the lock on the type. It runs a hidden Control
    ''' whose handle is created before ready is set, so _uiThread can take Invoke as soon as Wait
    ''' returns. The window is built and shown inside Invoke, so it belongs to that thread, and
    ''' window is assigned before Invoke returns.
    ''' </summary>
    Private Shared Function Show(Of T As Form)(ByVal make As Func(Of T)) As T
        SyncLock GetType(ReplicationWindowTests)
            If _uiThread Is Nothing Then
                Dim ready As New ManualResetEventSlim
                Dim ui As New Thread(Sub()
                                         _uiThread = New Control()
                                         _uiThread.CreateControl()
                                         ready.Set()
                                         ' Application.Run without a form keeps the message loop
                                         ' going for the rest of the run; the thread is a
                                         ' background one, so it does not hold the test host open.
                                         Application.Run()
                                     End Sub)
                ui.SetApartmentState(ApartmentState.STA)
                ui.IsBackground = True
                ui.Start()
                ready.Wait()
            End If
        End SyncLock
        Dim window As T = Nothing
        _uiThread.Invoke(New Action(Sub()
                                        window = make()
                                        window.Show()
                                    End Sub))
        Return window
    End Function

    Private Shared Function ShowWindow() As WICReplication
        Return Show(Function() New WICReplication())
    End Function

    ''' <summary>
    ''' The control is an Object reached late-bound, so any control with a PerformClick method can
    ''' be passed. Invoke returns when the click handler returns; work the handler hands to other
    ''' threads may still be running, which is why tests wait afterwards.
    ''' </summary>
    Private Shared Function Click(ByVal window As Form, ByVal control As Object, ByVal answer As String) As List(Of String)
        Return Dialogs.Answering(Sub() window.Invoke(New Action(Sub() CallByName(control, "PerformClick", CallType.Method))), answer)
    End Function

    ''' <summary>
    ''' The sync record file is named by the laptop's sync id, under SyncRecords of the TestServer
    ''' folder.
    ''' </summary>
    Private Shared Function SyncRecord() As String
        Return File.ReadAllText(Path.Combine("TestServer", "SyncRecords", SyncParameters.LapTopSyncId.ToString() & ".txt"))
    End Function

    ''' <summary>
    ''' A sync ends with its final report, then the session's deactivation.
    ''' </summary>
    Private Shared Function SessionEnded() As Boolean
        Return File.ReadAllText(Path.Combine("TestServer", "Sessions.txt")).Contains(";I")
    End Function

    ''' <summary>
    ''' First activation with the sample key, then a Download Only, as the program runs them.
    ''' </summary>
    Private Shared Sub ActivateAndDownload()
        ' A new settings file in the temp folder for each call, so an activation from an earlier
        ' test is not read back.
        SyncParameters.syncSettingsFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        SyncParameters.CheckLocalMasterDatabase()
        SyncParameters.CheckLocalWICDatabase()
        Dialogs.Answering(Sub() SyncController.ValidateLaptop("WIC-7421-DEMO", New LaptopInitialization(False), False))
        ' The steps run in the program's order, each working on what the one before left: the zip
        ' is fetched, unzipped, the database created and filled, then the FFIDs reseeded.
        Dim download As New Download(New WICReplication())
        download.DownloadFile()
        download.UnzipFolder()
        download.CreateDatabase()
        download.LoadDatabaseObjects()
        download.InsertData()
        download.reseedFFIDs(False)
        ' Later syncs in the same test then run as repeat syncs.
        SyncParameters.FirstTimeSync = False
    End Sub

    <Fact>
    Public Sub DisplayFFIDsListsTheRowsOnceDownloaded()
        ' Before any download the FFID list cannot be shown: the failure appears as a dialog and
        ' is logged in the sync record.
        _fixture.Start()
        Dim shown As List(Of String) = Dialogs.Answering(Sub() Show(Function() New FFIDList()))
        Assert.Contains(shown, Function(t) t.Contains("Display FFIDs Failed"))
        Assert.Contains("Failed to display the FFIDs", SyncRecord())

        ActivateAndDownload()
        Dim window As WICReplication = ShowWindow()
        Assert.Empty(Click(window, window.DisplayFFIDMenuItem, Nothing))
        ' Last, because the FFIDList opened by the first part of the test is still open.
        Dim list As FFIDList = Application.OpenForms.OfType(Of FFIDList)().Last()
        Assert.Equal(4, CType(list.DataGrid1.DataSource, DataView).Count)
    End Sub

    <Fact>
    Public Sub NewApplicationVersionIsFoundAgainstTheServedVersion()
        ' A client version equal to the served one finds no new version and a lower one does, for
        ' both Download and DownloadApplication.
        SyncParameters.AppVersionCode = "1.0.0.0"
        Assert.False(New Download(Nothing).CheckForNewAppVersion())
        Assert.False(New DownloadApplication().CheckForNewAppVersion())
        SyncParameters.AppVersionCode = "0.9.0.0"
        Assert.True(New Download(Nothing).CheckForNewAppVersion())
        Assert.True(New DownloadApplication().CheckForNewAppVersion())

        ' A signing tool that cannot start stops the deployment.
        Assert.ThrowsAny(Of Exception)(Sub() Call New DownloadApplication().signManifest())
    End Sub

    <Fact>
    Public Sub CancelWhileWaitingForTheDownloadWindowEndsTheSession()
        _fixture.Start()
        ' The stub adds each time to today's midnight, so 1.00:00:00 to 1.01:00:00 is tomorrow
        ' 00:00 to 01:00; the sync therefore has to wait for the window.
        File.WriteAllText(Path.Combine("TestServer", "Schedule.txt"), "1.00:00:00;1.01:00:00")
        Assert.Equal(CByte(0), SyncController.RevalidateLaptop("WIC-7421-DEMO"))
        SyncParameters.FirstTimeSync = True
        Dim window As WICReplication = ShowWindow()

        Click(window, window.synchronizeButton, Nothing)
        Assert.StartsWith("Waiting for download window to start at", window.statusLabel.Text)
        Assert.True(window.cancelProcessButton.Enabled)

        ' Cancel is confirmed with Yes. The 3 s sleep, with dialogs answered, lets the background
        ' run finish its cancellation before the label, record and session are checked.
        Click(window, window.cancelProcessButton, "Yes")
        Dialogs.Answering(Sub() Thread.Sleep(3000))
        Assert.Equal("Synchronization cancelled!", window.statusLabel.Text)
        Assert.Contains("Synchronization cancelled by user", SyncRecord())
        Assert.Contains("9d5ed678-fe57-4cca-b4d3-6f1a8a2e3c21;I", File.ReadAllText(Path.Combine("TestServer", "Sessions.txt")))

        ' A window that has already ended today ends the run without a download.
        File.WriteAllText(Path.Combine("TestServer", "Schedule.txt"), "00:00:00;00:00:01")
        File.WriteAllText(Path.Combine("TestServer", "Sessions.txt"), "9d5ed678-fe57-4cca-b4d3-6f1a8a2e3c21;A")
        Assert.Equal(CByte(0), SyncController.RevalidateLaptop("WIC-7421-DEMO"))
        Click(window, window.synchronizeButton, Nothing)
        Dialogs.Answering(Sub() SpinWait.SpinUntil(AddressOf SessionEnded, 10000), "OK")
        Assert.True(SessionEnded())
        Assert.Equal("Passed Download Window, bypassing Download", window.statusLabel.Text)
        Assert.True(window.synchronizeButton.Enabled)
    End Sub

    <Fact>
    Public Sub BackupBeforeASyncIsWhatRestoreBringsBack()
        _fixture.Start()
        ActivateAndDownload()
        Dim window As WICReplication = ShowWindow()
        ' With no backup file, Restore has nothing to restore and logs that.
        If File.Exists(SyncParameters.DatabaseBackupFile) Then File.Delete(SyncParameters.DatabaseBackupFile)
        Click(window, window.mnuRestore, "Yes")
        Assert.Contains("No backup file exists to restore WIC Database", SyncRecord())

        ' Upload Only: the active user is confirmed, the database is backed up first.
        window.Invoke(New Action(Sub() window.uploadRadioButton.Checked = True))
        Dim shown As List(Of String) = Click(window, window.synchronizeButton, "Yes")
        Dialogs.Answering(Sub() Thread.Sleep(3000), "OK")
        Assert.True(File.Exists(SyncParameters.DatabaseBackupFile))
        Assert.Contains("Local Database WIC backed up successfully", SyncRecord())

        ' Deleting the rows makes the restore visible. ClearAllPools closes the pooled connections
        ' of this process, so none of them stays open on the database while it is restored.
        Using c As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting())
            c.Open()
            Call New SqlCommand("DELETE FROM FoodPackage", c).ExecuteNonQuery()
        End Using
        SqlConnection.ClearAllPools()
        Click(window, window.mnuRestore, "Yes")
        Assert.Contains("Local Database WIC restored with previous backed up version successfully", SyncRecord())
        Using c As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting())
            c.Open()
            ' 7 is the FoodPackage row count the download copied, so getting it back means the
            ' backup taken before the upload was restored.
            Assert.Equal(7, Convert.ToInt32(New SqlCommand("SELECT COUNT(*) FROM FoodPackage", c).ExecuteScalar()))
        End Using
    End Sub

    <Fact>
    Public Sub FullSyncUploadsWaitsForTheWindowThenDownloads()
        _fixture.Start()
        ActivateAndDownload()
        ' Both flags false, so the sync waits for the download window and does not bypass the
        ' scheduler.
        SyncParameters.NoWaitByPassScheduler = False
        SyncParameters.NoMaxConnection = False
        Using c As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting())
            c.Open()
            ' Exactly one diffgram row, so the upload reports 1 of 1 deltas.
            Dim insert As New SqlCommand("INSERT INTO LaptopDiffgram (ID, DataSetNm, DatasetVersion, Diffgram, InsertDt) VALUES (@id, 'AddEBA', '1', @diffgram, @at)", c)
            insert.Parameters.AddWithValue("@id", Guid.NewGuid())
            insert.Parameters.AddWithValue("@diffgram", New Byte() {1, 2, 3})
            insert.Parameters.AddWithValue("@at", DateTime.Now)
            insert.ExecuteNonQuery()
        End Using
        Dim window As WICReplication = ShowWindow()
        Assert.True(window.fullRadioButton.Checked)
        Click(window, window.synchronizeButton, "Yes")
        Dialogs.Answering(Sub() SpinWait.SpinUntil(AddressOf SessionEnded, 60000), "OK")
        Dim record As String = SyncRecord()
        ' The upload must be logged before the download window is entered.
        Assert.True(record.IndexOf("Upload - Successfully Uploaded 1 of 1 deltas") < record.IndexOf("Entered in Download Window, Starting Download"))
        Assert.Contains("Download - Download complete", record)
    End Sub

    <Fact>
    Public Sub NoWaitWithoutMultipleConnectionsDownloadsAtOnce()
        _fixture.Start()
        ' The window is tomorrow, so only the bypass from mnuNoWaitNoMax can download in this
        ' test.
        File.WriteAllText(Path.Combine("TestServer", "Schedule.txt"), "1.00:00:00;1.01:00:00")
        ActivateAndDownload()
        Dim window As WICReplication = ShowWindow()
        window.Invoke(New Action(Sub() window.downloadRadioButton.Checked = True))
        Click(window, window.mnuNoWaitNoMax, "Yes")
        Dialogs.Answering(Sub() SpinWait.SpinUntil(AddressOf SessionEnded, 60000), "OK")
        Assert.True(SyncParameters.NoMaxConnection)
        Assert.Contains("Starting No Wait And No Multiple Connections (Bypass Sync Scheduler) Synchronization", SyncRecord())
        Assert.Contains("Download - copied 7 row(s) for FoodPackage", SyncRecord())
        Assert.Contains("Download - Download complete", SyncRecord())
        Assert.NotNull(window.downloadPictureBox.Image)
    End Sub

    <Fact>
    Public Sub SyncStopsWhenTheUserSaysNoOrTheSessionIsGone()
        _fixture.Start()
        ActivateAndDownload()
        Dim window As WICReplication = ShowWindow()
        ' No to the question about users still on the system stops the sync before it starts.
        Click(window, window.synchronizeButton, "No")
        Assert.Contains("There are users still on the system and user stopped synchronization.", SyncRecord())

        ' With the session already marked ended, the sync stops after the two dialogs answered
        ' Yes, before scheduling begins, and the button is enabled again.
        File.WriteAllText(Path.Combine("TestServer", "Sessions.txt"), "9d5ed678-fe57-4cca-b4d3-6f1a8a2e3c21;I")
        Assert.Equal(2, Click(window, window.synchronizeButton, "Yes").Count)
        Assert.DoesNotContain("Initiating Scheduling Synchronization", SyncRecord())
        Assert.True(window.synchronizeButton.Enabled)
    End Sub

    <Fact>
    Public Sub PreviousLogAndLogDetailsAreShownFromTheWindow()
        Dim window As WICReplication = ShowWindow()
        ' The trailing separator is needed because the log path is built by concatenating
        ' LogFilePath and LogFileName.
        SyncParameters.LogFilePath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Dim shown As List(Of String) = Click(window, window.viewPrevLogMenuItem, "OK")
        Assert.Contains("No log file exists.", Assert.Single(shown))

        Directory.CreateDirectory(SyncParameters.LogFilePath)
        File.WriteAllText(SyncParameters.LogFilePath & SyncParameters.LogFileName, "")
        Assert.Contains("The log file is empty", Assert.Single(Click(window, window.viewPrevLogMenuItem, "OK")))

        SyncLogger.SaveLogToFile()
        Assert.Contains(Click(window, window.viewPrevLogMenuItem, Nothing), Function(t) t.StartsWith("ViewLog"))
        ' FileShare.None keeps the log locked while the menu tries to open it, which gives the
        ' open error.
        Using locked As New FileStream(SyncParameters.LogFilePath & SyncParameters.LogFileName, FileMode.Open, FileAccess.Read, FileShare.None)
            Assert.Contains("A problem was encountered when attempting to open the log file.", Assert.Single(Click(window, window.viewPrevLogMenuItem, "OK")))
        End Using
        Assert.Contains(Click(window, window.showLogButon, Nothing), Function(t) t.StartsWith("LogDetails"))
    End Sub

    <Fact>
    Public Sub LogDetailsRefreshUntilPaused()
        Dim window As WICReplication = ShowWindow()
        ' The details window copies SyncLogger.detailMessageBuffer into its text box while it is
        ' not paused. After pausing, a new entry must still not show 2.5 s later.
        Dim details As LogDetails = Show(Function() New LogDetails With {.MyParentForm = window})
        SyncLogger.detailMessageBuffer = "first entry"
        Assert.True(SpinWait.SpinUntil(Function() details.logDetailsTextBox.Text = "first entry", 5000))
        details.Invoke(New Action(Sub() details.pauseCheckBox.Checked = True))
        SyncLogger.detailMessageBuffer = "second entry"
        Thread.Sleep(2500)
        Assert.Equal("first entry", details.logDetailsTextBox.Text)
    End Sub

    <Fact>
    Public Sub FileListReturnsTheRowPickedInTheSortedGrid()
        Dim files As New LANSALOR.Shared.ZipClass.CollectionOfFiles
        ' A trailing backslash marks a folder, any other name a file.
        For Each name As String In {"a\", "a\b.txt", "c.txt", "d\e\f.txt"}
            files.Add(New LANSALOR.Shared.ZipClass.objectFileOrFolder With {.PathWithoutParentDirec = name,
                      .Type = If(name.EndsWith("\"), LANSALOR.Shared.ZipClass.EnumObjTypes.Folder, LANSALOR.Shared.ZipClass.EnumObjTypes.File)})
        Next
        Dim dialog As FormToDisplayTheFileList = Show(Function() New FormToDisplayTheFileList(files))
        ' As a click on the name column's header does, then the last row shown and Enter.
        dialog.Invoke(New Action(Sub()
                                     Dim grid As DataGrid = dialog.Controls.OfType(Of DataGrid)().Single()
                                     ' Sorting the view stands in for the header click, and cell
                                     ' row 3 is the last row shown. In unsorted order row 3 is
                                     ' d\e\f.txt, so expecting c.txt checks that the dialog
                                     ' returns the entry of the row shown in the sorted grid.
                                     dialog.dtFileList.DefaultView.Sort = "[Name of File or Folder]"
                                     grid.CurrentCell = New DataGridCell(3, 0)
                                     grid.Focus()
                                 End Sub))
        ' xdotool sends a real Return key to the dialog's X window. The handle is read through
        ' Invoke, on the thread that owns the dialog.
        XWindows.Run("xdotool", "windowfocus " & CLng(dialog.Invoke(New Func(Of Long)(Function() dialog.Handle.ToInt64()))) & " key Return")
        SpinWait.SpinUntil(Function() dialog.SelectedFile IsNot Nothing, 5000)
        Assert.Equal("File c.txt", dialog.SelectedFile)
    End Sub

    <Fact>
    Public Sub HelpMenuShowsAboutAndServerInfo()
        Dim window As WICReplication = ShowWindow()
        ' Each Help item shows exactly one dialog, answered with OK.
        Assert.Contains("Synchronization - Developed by", Assert.Single(Click(window, window.aboutMenuItem, "OK")))
        Assert.Contains("Database Name: " & SyncParameters.instanceName, Assert.Single(Click(window, window.serverInfoMenuItem, "OK")))
    End Sub

End Class
