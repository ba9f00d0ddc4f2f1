' Runs a Windows Forms synchronization of the local WIC SQL Server database in one of three modes:
' full, upload-only or download-only. A run first counts active users and checks the security
' session. It then starts the upload (or the NDT clinic check) on a worker thread and backs up
' WIC, and uses timers to wait for scheduled windows before starting the download worker. The
' UI-update methods can be called from any thread, because each one re-invokes itself on the UI
' thread through Invoke when called off it. Shared state is the _cancel flag, the two thread
' fields and static SyncParameters values such as FirstTimeSync, NoWaitByPassScheduler and the
' window times. The menu also offers a no-wait run that skips the windows, a restore from the last
' backup, and log viewers.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Configuration
Imports System.IO
Imports System.Threading
Imports TALMEBEX.SecurityProxyService.Services

''' <summary>
''' The form passes itself to the Upload and Download worker objects it creates, so those objects
''' can reach its public members.
''' </summary>
Public Class WICReplication
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Only _startUpload and _startDownload are assigned here, each just before its worker thread
    ''' starts; the finish times are public for other code to set or read.
    ''' </summary>
    Public _startUpload As DateTime
    Public _finishUpload As DateTime
    Public _startDownload As DateTime
    Public _finishDownload As DateTime

    Private _lastSyncItem As String
    Private _detailMessage As String
    Private _detailMessageBuffer As String
    Private _upload As Boolean = False
    Private _download As Boolean = False
    ''' <summary>
    ''' Set only by the cancel button, and only when no worker thread is alive. Timer1_Tick and
    ''' Timer2_Tick read it on their next tick, and DisplayError hands it back to its caller.
    ''' </summary>
    Private _cancel As Boolean = False
    ''' <summary>
    ''' These two flags, the message and mode fields, and _finished and _activePanelForm are not
    ''' read in this class.
    ''' </summary>
    Private _replaceFFIDs As Boolean = False
    Private _forceDownload As Boolean = False
    Private _mode As String
    Private _phaseResult As String
    Private detailLogForm As LogDetails
    ''' <summary>
    ''' The thread fields are kept so CancelProcessButton_Click can test IsAlive. uploadThread also
    ''' holds the NDT clinic thread started by UpdateNDTClinic.
    ''' </summary>
    Private downloadThread As Thread
    Private uploadThread As Thread
    Public _finished As Boolean = False
    Public _activePanelForm As System.Windows.Forms.Form

    ''' <summary>
    ''' On the very first synchronization there is no local database to upload from, so only
    ''' download can be chosen and it is preselected.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        If SyncParameters.FirstTimeSync Then
            uploadRadioButton.Enabled = False
            fullRadioButton.Enabled = False
            downloadRadioButton.Checked = True
        Else
            uploadRadioButton.Enabled = True
            fullRadioButton.Enabled = True
        End If
    End Sub

#Region "Delegates"

    ''' <summary>
    ''' Each delegate has the same signature as one marshaling method below, so that method can pass
    ''' itself to Control.Invoke and be re-entered on the UI thread.
    ''' </summary>
    Public Delegate Sub SetDisplayPicCallBack(ByVal picBox As String, ByVal pic As String)
    Public Delegate Sub SetLabelCallBack(ByVal text As String)
    Public Delegate Sub SetProgressBarCallBack(ByVal prgValue As Integer)
    Public Delegate Sub StartTimerCallBack(ByVal timer As String)
    Public Delegate Sub SetCancelButton(ByVal enabled As Boolean)
    Public Delegate Sub DisableUICallBack(ByVal flag As Boolean)
    Public Delegate Sub UploadCallBack(ByVal status As String)
#End Region

#Region "UI Elements"

    'Call back support methods to update form by working thread
    'Timers on 1 second interval works in the main thread but we need to show upload 
    'and download progress from worker threads (working when timer stops)
    'so we need to update thread with progress information from main thread with 
    'progress information from working threads

    Dim UploadDelegate As New UploadCallBack(AddressOf UploadStatus)

    ''' <summary>
    ''' picBox is matched against the Name of four picture boxes, so a name that matches none of
    ''' them does nothing. When called from a worker thread, Invoke blocks until the UI thread has
    ''' run the same method again, and this time InvokeRequired is false.
    ''' </summary>
    Friend Sub UpdateDisplayPicUI(ByVal picBox As String, ByVal pic As String)
        Select Case picBox
            Case initializePictureBox.Name
                If initializePictureBox.InvokeRequired Then
                    Dim d As New SetDisplayPicCallBack(AddressOf UpdateDisplayPicUI)
                    Me.Invoke(d, New Object() {picBox, pic})
                Else
                    DisplayPic(initializePictureBox, pic)
                End If

            Case downloadPictureBox.Name
                If downloadPictureBox.InvokeRequired Then
                    Dim d As New SetDisplayPicCallBack(AddressOf UpdateDisplayPicUI)
                    Me.Invoke(d, New Object() {picBox, pic})
                Else
                    DisplayPic(downloadPictureBox, pic)
                End If

            Case uploadPictureBox.Name
                If uploadPictureBox.InvokeRequired Then
                    Dim d As New SetDisplayPicCallBack(AddressOf UpdateDisplayPicUI)
                    Me.Invoke(d, New Object() {picBox, pic})
                Else
                    DisplayPic(uploadPictureBox, pic)
                End If

            Case downloadWaitPictureBox.Name
                If downloadWaitPictureBox.InvokeRequired Then
                    Dim d As New SetDisplayPicCallBack(AddressOf UpdateDisplayPicUI)
                    Me.Invoke(d, New Object() {picBox, pic})
                Else
                    DisplayPic(downloadWaitPictureBox, pic)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Same marshaling pattern as UpdateDisplayPicUI: a worker-thread call is replayed
    ''' synchronously on the UI thread before the label is set.
    ''' </summary>
    Friend Sub UpdateLabelUI(ByVal text As String)
        If statusLabel.InvokeRequired Then
            Dim d As New SetLabelCallBack(AddressOf UpdateLabelUI)
            Me.Invoke(d, New Object() {text})
        Else
            statusLabel.Text = text
        End If
    End Sub

    ''' <summary>
    ''' Both timers are started through the UI thread, because the Tick handlers below touch
    ''' controls directly. initializePictureBox stands in as the control whose thread is tested. An
    ''' unknown timer name does nothing.
    ''' </summary>
    Friend Sub StartTimer(ByVal timer As String)
        Select Case timer
            Case "timer1"
                If initializePictureBox.InvokeRequired Then
                    Dim d As New StartTimerCallBack(AddressOf StartTimer)
                    Me.Invoke(d, New Object() {timer})
                Else
                    Timer1.Start()
                End If
            Case "timer2"
                If initializePictureBox.InvokeRequired Then
                    Dim d As New StartTimerCallBack(AddressOf StartTimer)
                    Me.Invoke(d, New Object() {timer})
                Else
                    Timer2.Start()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The integer carries commands as well as values: -1 shows the bar with range 0 to 90 and step
    ''' 30, -2 hides it, and any other number becomes Value. A Value outside 0 to 90 makes the
    ''' ProgressBar throw ArgumentOutOfRangeException, so callers must send only -1, -2 or a number
    ''' in that range.
    ''' </summary>
    Friend Sub UpdateProgressUI(ByVal prgValue As Integer)
        If DownloadProgressBar.InvokeRequired Then
            Dim d As New SetProgressBarCallBack(AddressOf UpdateProgressUI)
            Me.Invoke(d, New Object() {prgValue})
        Else
            If prgValue = -1 Then
                DownloadProgressBar.Visible = True
                DownloadProgressBar.Minimum = 0
                DownloadProgressBar.Maximum = 90
                DownloadProgressBar.Step = 30
            ElseIf prgValue = -2 Then
                DownloadProgressBar.Visible = False
            Else
                DownloadProgressBar.Value = prgValue
            End If

        End If
    End Sub

    ''' <summary>
    ''' Lets a worker thread re-enable or disable cancelling; the call is marshaled like the other
    ''' UI updaters.
    ''' </summary>
    Friend Sub UpdateCancelButton(ByVal enabled As Boolean)
        If cancelProcessButton.InvokeRequired Then
            Dim d As New SetCancelButton(AddressOf UpdateCancelButton)
            Me.Invoke(d, New Object() {enabled})
        Else
            cancelProcessButton.Enabled = enabled
        End If
    End Sub

    ''' <summary>
    ''' flag True locks the run button, the menus and all three mode radio buttons, and False
    ''' unlocks them. A False call re-enables the upload and full buttons even on a first-time sync,
    ''' unlike the constructor and the cancel handler.
    ''' </summary>
    Public Sub DisableUI(ByVal flag As Boolean)
        If synchronizeButton.InvokeRequired Then
            Dim d As New DisableUICallBack(AddressOf DisableUI)
            Me.Invoke(d, New Object() {flag})
        Else
            synchronizeButton.Enabled = (Not flag)
            fileMenuItem.Enabled = (Not flag)
            helpMenuItem.Enabled = (Not flag)
            fullRadioButton.Enabled = (Not flag)
            uploadRadioButton.Enabled = (Not flag)
            downloadRadioButton.Enabled = (Not flag)
        End If
    End Sub
#End Region

#Region "Synchronization"

    ''' <summary>
    ''' Only the value "Complete" does anything. In full mode it moves on to the download phase: it
    ''' either waits for the scheduled window through Timer2 or, when the scheduler is bypassed,
    ''' calls Download at once. In any other mode the run ends here with the final report and
    ''' session deactivation. Timer1_Tick calls it when the upload window has passed.
    ''' </summary>
    Public Sub UploadStatus(ByVal status As String)

        If (status = "Complete") And (SyncParameters.NoWaitByPassScheduler = False) Then
            If fullRadioButton.Checked = True Then
                ' Timer2_Tick decides when the download starts; enabling Cancel lets the user stop
                ' the run during the wait.
                UpdateProgressUI(-1) 'Initialize the progress bar for download window
                UpdateLabelUI("Waiting for download window to start at " & SyncParameters.DownloadStartTime.ToShortDateString & " " & SyncParameters.DownloadStartTime.ToShortTimeString)
                SyncLogger.LogSyncInfoRecord("Waiting for download window to start at " & SyncParameters.DownloadStartTime.ToShortDateString & " " & SyncParameters.DownloadStartTime.ToShortTimeString)

                Me.StartTimer("timer2")
                Me.UpdateCancelButton(True)
            Else
                If SyncParameters.FinalReport.ToString.Length > 0 Then
                    MessageBox.Show(SyncParameters.FinalReport.ToString, "Synchronization Final Report Summary", MessageBoxButtons.OK)
                End If
                DeactivateSession()
            End If

        ElseIf (status = "Complete") And (SyncParameters.NoWaitByPassScheduler = True) Then
            If fullRadioButton.Checked = True Then
                UpdateProgressUI(-1)
                Download()
            Else
                If SyncParameters.FinalReport.ToString.Length > 0 Then
                    MessageBox.Show(SyncParameters.FinalReport.ToString, "Synchronization Final Report Summary", MessageBoxButtons.OK)
                End If
                DeactivateSession()
            End If
        End If

    End Sub

    ''' <summary>
    ''' The initialize step is marked passed at load and is never cleared by ResetPictureBoxes.
    ''' </summary>
    Private Sub WICReplication_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'UI Initialization
        UpdateProgressUI(-1)
        UpdateDisplayPicUI("initializePictureBox", "pass")
    End Sub

    ''' <summary>
    ''' Toggles the status label in an endless loop: visible for 700 ms and hidden for 300 ms, a
    ''' one-second cycle. It never returns, so it occupies whichever thread runs it.
    ''' </summary>
    Private Sub Flasher()
        While True
            statusLabel.Visible = True
            Thread.Sleep(700)

            statusLabel.Visible = False
            Thread.Sleep(300)
        End While
    End Sub
    ''' <summary>
    ''' ans stays None when GetNumberOfActiveSessions returns 0, including on a first-time sync, a
    ''' missing table or a failed query, so the run then proceeds without asking.
    ''' </summary>
    Private Sub SynchronizeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles synchronizeButton.Click
        Dim ans As DialogResult = DialogResult.None
        Dim numSessions As Integer = GetNumberOfActiveSessions()
        If numSessions > 0 Then
            If numSessions = 1 Then
                ans = MessageBox.Show("There is one user still on the system." & ControlChars.CrLf & "Do you want to continue", "Synchronization", MessageBoxButtons.YesNo)
            Else
                ans = MessageBox.Show("There are still " & numSessions.ToString & " users on the system." & ControlChars.CrLf & "Do you want to continue", "Synchronization", MessageBoxButtons.YesNo)
            End If
        End If
        If ans = DialogResult.None OrElse ans = DialogResult.Yes Then

            ' CheckForSession returns False both when the session is gone and when the check
            ' throws, and either way nothing starts.
            If CheckForSession() Then
                Try

                    _cancel = False
                    DisableUI(True)
                    cancelProcessButton.Enabled = True
                    ResetPictureBoxes()
                    SyncLogger.LogSyncInfoRecord("Initiating Scheduling Synchronization")

                    Try
                        If fullRadioButton.Checked OrElse uploadRadioButton.Checked Then
                            ' Upload only starts a thread and returns, so Cancel is re-enabled
                            ' almost at once. The cancel handler itself refuses to cancel while
                            ' uploadThread is alive.
                            Me.cancelProcessButton.Enabled = False
                            Upload()
                            Me.cancelProcessButton.Enabled = True
                        Else
                            ' Download-only runs still start a worker thread, which runs the NDT
                            ' clinic check.
                            UpdateNDTClinic()
                        End If

                        ' The backup runs on the UI thread right after the worker is started, so
                        ' it overlaps with the upload or the NDT check.
                        BackupWICDatabase()

                        ' In download-only mode nothing will call UploadStatus, so the wait for
                        ' the download window starts here. In full and upload modes the next step
                        ' comes from UploadStatus.
                        If downloadRadioButton.Checked Then
                            'Update the UI so that download step is considered completed
                            DisplayPic(downloadWaitPictureBox, "pass")
                            UpdateProgressUI(-1) 'Initialize the progress bar for upload window
                            UpdateLabelUI("Waiting for download window to start at " & SyncParameters.DownloadStartTime.ToShortDateString & " " & SyncParameters.DownloadStartTime.ToShortTimeString)
                            StartTimer("timer2")
                            SyncLogger.LogSyncInfoRecord("Waiting for download window to start at " & SyncParameters.DownloadStartTime.ToShortDateString & " " & SyncParameters.DownloadStartTime.ToShortTimeString)
                        End If
                        SyncLogger.LogSyncInfoRecord("Scheduling Synchronization Successful")
                    Catch ex As Exception
                        SyncLogger.LogSyncErrorRecord("Failed to Schedule Synchronization.")
                    End Try

                Catch ex As Exception
                    Throw
                End Try
            End If
        Else
            SyncLogger.LogSyncInfoRecord("There are users still on the system and user stopped synchronization.")
            MessageBox.Show("There are users still on the system and user stopped synchronization", "Synchronization", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End If
    End Sub

    ''' <summary>
    ''' Handles two menu items. mnuNoWaitNoMax also sets NoMaxConnection, and the other item leaves
    ''' that flag as it is.
    ''' </summary>
    Private Sub noWaitMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click, mnuNoWaitNoMax.Click

        Dim SyncMessage As String
        Dim SyncErrorMessage As String

        If sender Is Me.mnuNoWaitNoMax Then
            SyncParameters.NoMaxConnection = True

            SyncMessage = "Starting No Wait And No Multiple Connections (Bypass Sync Scheduler) Synchronization"
            SyncErrorMessage = "No Wait And No Multiple Connections (Bypass Scheduler) Synchronization Failed"
        Else

            SyncMessage = "Starting No wait (Bypass Scheduler) Synchronization"
            SyncErrorMessage = "No wait (Bypass Scheduler) Synchronization Failed"
        End If

        Dim ans As DialogResult = DialogResult.None
        Dim numSessions As Integer = GetNumberOfActiveSessions()
        If numSessions > 0 Then
            If numSessions = 1 Then
                ans = MessageBox.Show("There is one user still on the system." & ControlChars.CrLf & "Do you want to continue", "Synchronization", MessageBoxButtons.YesNo)
            Else
                ans = MessageBox.Show("There are still " & numSessions.ToString & " users on the system." & ControlChars.CrLf & "Do you want to continue", "Synchronization", MessageBoxButtons.YesNo)
            End If
        End If
        If ans = DialogResult.None OrElse ans = DialogResult.Yes Then

            If CheckForSession() Then
                Try

                    ' Setting this before Upload makes UploadStatus call Download directly in full
                    ' mode instead of starting Timer2. Nothing in this class sets it back to
                    ' False.
                    SyncParameters.NoWaitByPassScheduler = True

                    SyncLogger.LogSyncInfoRecord(SyncMessage)
                    ResetPictureBoxes()
                    DisableUI(True)

                    Try

                        If fullRadioButton.Checked OrElse uploadRadioButton.Checked Then
                            Upload()

                        Else
                            UpdateNDTClinic()
                        End If

                        BackupWICDatabase()

                        ' In download-only mode the download starts immediately after the backup,
                        ' with no timer wait.
                        If downloadRadioButton.Checked Then
                            UpdateProgressUI(-1) 'Initialize the progress bar for download 
                            Download()
                        End If
                    Catch ex As Exception
                        ' Unlike the scheduled run, this path logs the failure and then rethrows
                        ' it.
                        SyncLogger.LogSyncInfoRecord(SyncErrorMessage)
                        Throw
                    End Try


                Catch ex As Exception
                    Throw
                End Try
            End If
        Else
            SyncLogger.LogSyncInfoRecord("There are users still on the system and user stopped synchronization.")
            MessageBox.Show("There are users still on the system and user stopped synchronization", "Synchronization", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End If
    End Sub


    ''' <summary>
    ''' The restore needs the file written by BackupWICDatabase; if that file does not exist,
    ''' nothing is restored.
    ''' </summary>
    Private Sub mnuRestore_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRestore.Click
        If MessageBox.Show("Restoring the local database with old data may produce error during normal use of the application in clinics and/or during the next upload process" & ControlChars.CrLf & _
            "Do you really want to restore the database?", "Synchronization", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
            If File.Exists(SyncParameters.DatabaseBackupFile) Then

                ' WITH REPLACE overwrites the current WIC database. The statement runs against the
                ' master connection because a database cannot be restored while it is the current
                ' database of the connection.
                Dim sql As String = "restore database WIC from disk=@backupFile with replace"
                Try
                    Using sqlConnection As New SqlConnection

                        sqlConnection.ConnectionString = SyncController.GetAutoGeneratedMasterConnectSting
                        sqlConnection.Open()

                        Using sqlCommand As SqlCommand = sqlConnection.CreateCommand
                            With sqlCommand
                                .Connection = sqlConnection
                                .CommandText = sql
                                .CommandType = CommandType.Text
                                ' The restore is given 120 seconds before the command times out
                                ' and the catch block reports failure.
                                .CommandTimeout = 120
                                .Parameters.AddWithValue("@backupFile", SyncParameters.DatabaseBackupFile)
                                .ExecuteNonQuery()

                            End With
                        End Using
                        sqlConnection.Close()
                        SyncLogger.LogSyncInfoRecord("Local Database WIC restored with previous backed up version successfully")
                        MessageBox.Show("Local Database WIC restored with previous backed up version successfully", "Synchronization")
                    End Using
                Catch ex As Exception
                    SyncLogger.LogSyncErrorRecord("Local Database WIC restore failed")
                    SyncLogger.LogSyncErrorRecord("Local Database WIC restore failed " & ex.Message)
                    SyncLogger.LogSyncErrorRecord("Local Database WIC restore failed " & ex.StackTrace)
                    MessageBox.Show("Local Database WIC could not be restored", "Synchronization")
                End Try
            Else
                SyncLogger.LogSyncErrorRecord("No backup file exists to restore WIC Database")
                MessageBox.Show("No backup file exists to restore WIC Database", "Synchronization", MessageBoxButtons.OK)
            End If

        Else
            SyncLogger.LogSyncInfoRecord("User canceled the restore")
            MessageBox.Show("Restore is cancelled", "Synchronization", MessageBoxButtons.OK)
        End If


    End Sub

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' The check runs on a worker thread stored in uploadThread, so the cancel handler treats it
    ''' like an upload in progress. Only the thread start is covered by the Try block; errors inside
    ''' the thread are not caught here.
    ''' </summary>
    Private Sub UpdateNDTClinic()

        Try
            SyncLogger.LogSyncInfoRecord("Checking to see if Sync is for NDT Clinic")
            Dim syncControl As New Upload(Me)
            uploadThread = New Thread(AddressOf syncControl.UpdateNDTClinic)
            uploadThread.Start()
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Failed on checking to see if sync is for NDT clinic")
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 without querying on a first-time sync, when the Activesession table does not
    ''' exist, and when any database error occurs. Callers treat 0 as no users on the system.
    ''' </summary>
    Private Function GetNumberOfActiveSessions() As Integer

        Dim numberOfSessions As Integer = 0

        If Not SyncParameters.FirstTimeSync Then
            Dim connectionSTR As String = SyncController.GetAutoGeneratedWICConnectSting()
            Dim connection As New SqlConnection(connectionSTR)
            SyncLogger.LogSyncInfoRecord("Initialization - checking for active users still on the system in disconnected")

            ' The existence test keeps the COUNT query from failing on a partially created
            ' database.
            Dim connectionCommand As New SqlCommand("if exists(SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'Activesession')) Select 1 else select 0", connection)
            Try

                connection.Open()
                ' The 0 or 1 result is used as a Boolean: 1 converts to True and 0 to False.
                If Convert.ToInt32(connectionCommand.ExecuteScalar) Then
                    ' Only rows with status 'A' are counted as active users.
                    connectionCommand.CommandText = "SELECT COUNT(*) FROM dbo.activesession where status = 'A'"
                    numberOfSessions = Convert.ToInt32(connectionCommand.ExecuteScalar)

                    If numberOfSessions > 0 Then
                        If numberOfSessions > 1 Then
                            SyncLogger.LogSyncInfoRecord("Initialization - There are " & CStr(numberOfSessions) & " users on the system")
                        Else
                            SyncLogger.LogSyncInfoRecord("Initialization - There is " & CStr(numberOfSessions) & " user on the system")
                        End If
                    Else
                        SyncLogger.LogSyncInfoRecord("Initialization - There are no users on the system")
                    End If
                Else
                    SyncLogger.LogSyncInfoRecord("Initialization - Missing ActiveSession Table. Last Sync might not have created the database completely")
                End If

            Catch ex As Exception
                SyncLogger.LogSyncInfoRecord("Initialization - Unable to determine the number of active users using the system currently")
            Finally
                If connection IsNot Nothing AndAlso connection.State = ConnectionState.Open Then
                    connection.Close()
                End If
            End Try
        End If

        Return numberOfSessions


    End Function
    ''' <summary>
    ''' Skipped on a first-time sync because there is no local WIC to back up. Errors are logged and
    ''' swallowed, so a failed backup does not stop the run.
    ''' </summary>
    Private Sub BackupWICDatabase()
        If Not SyncParameters.FirstTimeSync Then
            Try
                SyncLogger.LogSyncInfoRecord("Backing up the Local Database WIC")

                If Not Directory.Exists(SyncParameters.DatabaseBackupFilePath) Then
                    Directory.CreateDirectory(SyncParameters.DatabaseBackupFilePath)
                End If


                ' The old file is deleted first because BACKUP TO DISK appends to an existing
                ' media file by default. Deleting it keeps exactly one backup set, which
                ' mnuRestore_Click restores.
                If File.Exists(SyncParameters.DatabaseBackupFile) Then
                    File.Delete(SyncParameters.DatabaseBackupFile)
                End If


                ' The IF EXISTS guard makes this a no-op when the WIC database is missing. The
                ' command runs on the master connection because the backup is of WIC itself.
                Dim sql As String = "if exists (select * from sys.databases where name='WIC') backup database WIC to disk=@backupFile"
                Using SqlConnection As New SqlConnection
                    SqlConnection.ConnectionString = SyncController.GetAutoGeneratedMasterConnectSting
                    SqlConnection.Open()

                    Dim timeoutValue As Integer = 150
                    ' TryParse sets timeoutValue to 0 when it fails, so the default is put back. A
                    ' missing key or a value such as "abc" gives 150 seconds, "300" gives 300, and
                    ' "0" gives 0, which for CommandTimeout means no limit.
                    If Not Integer.TryParse(ConfigurationManager.AppSettings("DBBackupTimeout"), timeoutValue) Then
                        timeoutValue = 150
                    End If

                    Using SqlCommand As SqlCommand = SqlConnection.CreateCommand
                        With SqlCommand
                            .Connection = SqlConnection
                            .CommandText = sql
                            .CommandType = CommandType.Text
                            .CommandTimeout = timeoutValue
                            .Parameters.AddWithValue("@backupFile", SyncParameters.DatabaseBackupFile)
                            .ExecuteNonQuery()
                        End With
                    End Using

                    SyncLogger.LogSyncInfoRecord("Local Database WIC backed up successfully")
                    SqlConnection.Close()

                End Using
            Catch ex As Exception
                SyncLogger.LogSyncErrorRecord("Local Database WIC backup failed")
                SyncLogger.LogSyncErrorRecord("Local Database WIC backup failed " & ex.Message)
                SyncLogger.LogSyncErrorRecord("Local Database WIC backup failed " & ex.StackTrace)
            End Try
        Else
            SyncLogger.LogSyncInfoRecord("WIC database does not exist to backup")
        End If
    End Sub

    ''' <summary>
    ''' Returns as soon as the thread starts; the upload result reaches the form only through the
    ''' worker. If the thread cannot be started, a message box is shown and no later step is
    ''' triggered.
    ''' </summary>
    Private Sub Upload()
        Try
            _startUpload = DateTime.Now
            SyncLogger.LogSyncInfoRecord("Starting Upload")
            Dim syncControl As New Upload(Me)
            uploadThread = New Thread(AddressOf syncControl.StartUpload)
            uploadThread.Start()
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Failed to start Upload")
            MessageBox.Show("Failed to start Upload")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as Upload: it records the start time and starts the worker, whose thread is
    ''' kept for the IsAlive check in the cancel handler.
    ''' </summary>
    Private Sub Download()
        Try
            _startDownload = DateTime.Now
            SyncLogger.LogSyncInfoRecord("Starting Download")
            Dim syncControl As New Download(Me)
            downloadThread = New Thread(AddressOf syncControl.Start)
            downloadThread.Start()
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Failed to start Download")
            MessageBox.Show("Failed to start Download")
        End Try
    End Sub

    ''' <summary>
    ''' Before the upload window opens this does nothing, so the timer keeps ticking. Inside the
    ''' window, strictly after UploadStartTime and strictly before UploadEndTime, it stops the timer
    ''' and starts the upload. After UploadEndTime it gives up on the upload and calls
    ''' UploadStatus("Complete") to move on.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        If _cancel Then
            Timer1.Stop()
            UpdateDisplayPicUI("uploadWaitPictureBox", "fail") 'Replace wait by "X" mark
            UpdateLabelUI("Synchronization canceled!") 'Give user synchronization state information 
            SyncLogger.LogSyncInfoRecord("Synchronization cancelled by user")
        Else
            If (System.DateTime.Compare(DateTime.Now, SyncParameters.UploadStartTime) > 0 And System.DateTime.Compare(DateTime.Now, SyncParameters.UploadEndTime) < 0) Then
                Timer1.Stop()

                SyncLogger.LogSyncInfoRecord("Entered in Upload Window, Starting Upload")
                UpdateDisplayPicUI("uploadWaitPictureBox", "pass")
                ' Cancel is turned off because the cancel handler cannot stop a running upload
                ' thread.
                Me.cancelProcessButton.Enabled = False

                Upload()
            Else
                If System.DateTime.Compare(DateTime.Now, SyncParameters.UploadEndTime) > 0 Then
                    Timer1.Stop()
                    UpdateDisplayPicUI("uploadPictureBox", "fail")
                    SyncLogger.LogSyncInfoRecord("Passed Upload Window, bypassing Upload")
                    UpdateLabelUI("Passed Upload Window, bypassing Upload")
                    UploadStatus("Complete")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ticks every 1000 ms. The download starts only when the current time is strictly after
    ''' DownloadStartTime and strictly before DownloadEndTime. Once the window has passed, the run
    ''' ends without a download.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick

        ' Cancellation is noticed here on the next tick after the user confirms it, and it ends
        ' the run like a passed window: the report is shown and the session is deactivated.
        If _cancel Then
            Timer2.Stop()
            UpdateDisplayPicUI("downloadWaitPictureBox", "fail") 'Replace wait by "X" mark
            UpdateLabelUI("Synchronization cancelled!")
            SyncLogger.LogSyncInfoRecord("Synchronization cancelled by user")
            If SyncParameters.FinalReport.ToString.Length > 0 Then
                MessageBox.Show(SyncParameters.FinalReport.ToString, "Synchronization Final Report Summary", MessageBoxButtons.OK)
            End If
            DeactivateSession()

        Else
            ' For example, with the window from 22:00 to 23:00, a tick at 21:59 does nothing, a
            ' tick at 22:30 starts the download, and a tick at 23:05 bypasses it. A tick exactly
            ' at 23:00 matches neither branch and waits for the next tick.
            If (System.DateTime.Compare(DateTime.Now, SyncParameters.DownloadStartTime) > 0 And System.DateTime.Compare(DateTime.Now, SyncParameters.DownloadEndTime) < 0) Then
                Timer2.Stop()
                SyncLogger.LogSyncInfoRecord("Entered in Download Window, Starting Download")
                UpdateDisplayPicUI("downloadWaitPictureBox", "pass") 'Replace wait by "pass" mark
                Me.cancelProcessButton.Enabled = False

                Download()
            ElseIf System.DateTime.Compare(DateTime.Now, SyncParameters.DownloadEndTime) > 0 Then
                Timer2.Stop()
                UpdateDisplayPicUI("downloadPictureBox", "fail")
                SyncLogger.LogSyncInfoRecord("Passed Download Window, bypassing Download")
                UpdateLabelUI("Passed Download Window, bypassing Download")
                Me.cancelProcessButton.Enabled = False
                DisableUI(False)
                If SyncParameters.FinalReport.ToString.Length > 0 Then
                    MessageBox.Show(SyncParameters.FinalReport.ToString, "Synchronization Final Report Summary", MessageBoxButtons.OK)
                End If
                DeactivateSession()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Environment.Exit ends the whole process, including any worker threads still running, so the
    ''' log is saved first.
    ''' </summary>
    Private Sub WICReplication_Close(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        SyncLogger.SaveLogToFile()
        Environment.Exit(0)
    End Sub

    ''' <summary>
    ''' Cancel only works while waiting for a window. If uploadThread or downloadThread is alive,
    ''' the request is refused and _cancel stays False. Otherwise the flag is set and the waiting
    ''' timer acts on it at its next tick.
    ''' </summary>
    Private Sub CancelProcessButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancelProcessButton.Click

        'Verify action relevance
        If MessageBox.Show("Are you sure that you want to interrupt the synchronization process?", _
            String.Empty, _
            MessageBoxButtons.YesNo, _
            MessageBoxIcon.Question, _
            MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then

            If Not IsNothing(uploadThread) AndAlso uploadThread.IsAlive Then
                MessageBox.Show("Can not cancel upload once it is started")
                _cancel = False
                Exit Sub
            ElseIf Not IsNothing(downloadThread) AndAlso downloadThread.IsAlive Then
                MessageBox.Show("Can not cancel download once it is started")
                _cancel = False
                Exit Sub
            Else
                _cancel = True
            End If

            ' Restores the controls with the same first-time-sync rule as the constructor, so a
            ' new run can be started.
            synchronizeButton.Enabled = True
            cancelProcessButton.Enabled = False
            fileMenuItem.Enabled = True
            helpMenuItem.Enabled = True
            downloadRadioButton.Enabled = True
            If SyncParameters.FirstTimeSync Then
                uploadRadioButton.Enabled = False
                fullRadioButton.Enabled = False
                downloadRadioButton.Checked = True
            Else
                uploadRadioButton.Enabled = True
                fullRadioButton.Enabled = True

            End If
            Return 'Cancellation has been issued 
        End If

    End Sub

    Private Sub aboutMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles aboutMenuItem.Click
        MessageBox.Show("Synchronization - Developed by Example Vendor")
    End Sub

    ''' <summary>
    ''' CR and LF characters put the server and database names on separate lines.
    ''' </summary>
    Private Sub ServerInfoMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles serverInfoMenuItem.Click
        MessageBox.Show("Server Name: " & System.Environment.MachineName & Chr(13) & Chr(10) & "Database Name: " & SyncParameters.instanceName)
    End Sub

    ''' <summary>
    ''' Opened without ShowDialog, so it stays open alongside this form.
    ''' </summary>
    Private Sub DisplayFFIDMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DisplayFFIDMenuItem.Click
        Dim ffidListForm As New FFIDList
        ffidListForm.Show()
        ffidListForm.Refresh()
    End Sub

    ''' <summary>
    ''' The log path is made by plain concatenation, so any separator must already be at the end of
    ''' LogFilePath. The reader and stream are closed in Finally whether or not reading succeeds.
    ''' </summary>
    Private Sub viewPrevLogMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles viewPrevLogMenuItem.Click

        Dim fileStream As FileStream = Nothing
        Dim streamReader As StreamReader = Nothing

        Dim previousLog As String
        Dim logViewerForm As New ViewLog()
        Try
            If File.Exists(SyncParameters.LogFilePath & SyncParameters.LogFileName) Then

                fileStream = File.Open(SyncParameters.LogFilePath & SyncParameters.LogFileName, FileMode.Open)
                If fileStream IsNot Nothing Then
                    streamReader = New StreamReader(fileStream)
                    previousLog = streamReader.ReadToEnd()
                    ' An existing but empty file gets a message instead of an empty viewer.
                    If previousLog.Length > 0 Then
                        Dim fileInfo As New FileInfo(SyncParameters.LogFilePath & SyncParameters.LogFileName)
                        logViewerForm.fileNameLabel.Text = fileInfo.Name
                        fileInfo = Nothing
                        logViewerForm.fileContentsTextBox.Text = previousLog
                        logViewerForm.MyParentForm = Me
                        logViewerForm.StartPosition = FormStartPosition.CenterParent
                        logViewerForm.ShowDialog()
                    Else
                        MessageBox.Show("The log file is empty")
                    End If
                End If
            Else
                MessageBox.Show("No log file exists." & ControlChars.CrLf & "This is normal if this computer has not been synchronized before")
            End If

        Catch ex As Exception
            MessageBox.Show("A problem was encountered when attempting to open the log file.")
            SyncLogger.LogSyncErrorRecord("Failed to open the log file " & ex.Message)
        Finally
            If streamReader IsNot Nothing Then
                streamReader.Close()
            End If
            If fileStream IsNot Nothing Then
                fileStream.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' A new LogDetails is created on each click and shown modally, with this form as its
    ''' MyParentForm.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles showLogButon.Click
        'Create a new instance of the LogDetails Form
        detailLogForm = New LogDetails
        With detailLogForm
            .MyParentForm = Me
            .StartPosition = FormStartPosition.CenterParent
            .ShowDialog()
        End With
    End Sub

    ''' <summary>
    ''' Builds one log entry and appends it to the buffer returned by StatusDetails, and returns the
    ''' current _cancel through the ByRef parameter. The timestamp text is padded with dots to 25
    ''' characters, so a 19-character timestamp gets 6 dots, and the message follows. Because each
    ''' entry starts with CRLF and a CRLF separator is also added when the buffer is non-empty,
    ''' entries after the first are separated by a blank line.
    ''' </summary>
    Private Sub DisplayError(ByVal message As String, ByRef cancel As Boolean)
        cancel = _cancel
        _detailMessage = System.DateTime.Now
        _detailMessage = _detailMessage.PadRight(25, "."c)
        _detailMessage += message
        _detailMessage = ControlChars.CrLf & _detailMessage
        If _detailMessageBuffer <> "" Then
            _detailMessageBuffer += ControlChars.CrLf
        End If
        _detailMessageBuffer += _detailMessage

    End Sub

    ''' <summary>
    ''' The comparison ignores case because both sides are lowercased. Any other value leaves the
    ''' current image unchanged.
    ''' </summary>
    Public Sub DisplayPic(ByRef picBox As PictureBox, ByVal pic As String)
        Select Case pic.ToLower
            Case "Pass".ToLower
                picBox.Image = My.Resources.Pass
            Case "Fail".ToLower
                picBox.Image = My.Resources.Fail
            Case "Warning".ToLower
                picBox.Image = My.Resources.warning

        End Select
    End Sub

    ''' <summary>
    ''' Clears the upload and both download step marks before a new run; the initialize mark set at
    ''' load is kept.
    ''' </summary>
    Private Sub ResetPictureBoxes()
        If Not IsNothing(uploadPictureBox) Then
            uploadPictureBox.Image = Nothing
        End If
        If Not IsNothing(downloadWaitPictureBox) Then
            downloadWaitPictureBox.Image = Nothing
        End If
        If Not IsNothing(downloadPictureBox) Then
            downloadPictureBox.Image = Nothing
        End If

    End Sub

    Private _activeTab As String = ""
    ''' <summary>
    ''' Setting the value repaints the panels through formatTab. Nothing in this class assigns it.
    ''' </summary>
    Private Property activeTab() As String
        Set(ByVal Value As String)
            _activeTab = Value
            formatTab()
        End Set
        Get
            activeTab = _activeTab
        End Get
    End Property

    Public ReadOnly Property StatusDetails() As String
        Get
            Return _detailMessageBuffer
        End Get
    End Property

    Private _myPen As New Pen(Color.Black, 1)
    ''' <summary>
    ''' The active panel gets top, left and bottom borders and stays open on its right side, like a
    ''' selected tab. Every other panel gets only a right edge. Coordinates end at Width - 1 and
    ''' Height - 1 because pixels are numbered from 0.
    ''' </summary>
    Private Sub TabPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles downloadTabPanel.Paint, uploadTabPanel.Paint, initializeTabPanel.Paint, downloadWaitTabPanel.Paint
        Dim panel As Panel = CType(sender, Panel)
        If _activeTab = "Initialize" And panel Is initializeTabPanel _
        Or _activeTab = "Upload" And panel Is uploadTabPanel _
        Or _activeTab = "DownloadWait" And panel Is downloadWaitTabPanel _
        Or _activeTab = "Download" And panel Is downloadTabPanel Then

            e.Graphics.DrawLine(_myPen, 0, 0, panel.Width - 1, 0)
            e.Graphics.DrawLine(_myPen, 0, 0, 0, panel.Height - 1)
            e.Graphics.DrawLine(_myPen, 0, panel.Height - 1, panel.Width - 1, panel.Height - 1)
        Else
            e.Graphics.DrawLine(_myPen, panel.Width - 1, 0, panel.Width - 1, panel.Height - 1)
        End If

    End Sub


    ''' <summary>
    ''' All four panels are cleared before one is highlighted, so an unknown tab name leaves none
    ''' highlighted. Refresh forces an immediate repaint, so TabPanel_Paint redraws the borders for
    ''' the new active tab.
    ''' </summary>
    Private Sub formatTab()
        initializeTabPanel.BackColor = Color.FromKnownColor(KnownColor.Transparent)
        uploadTabPanel.BackColor = Color.FromKnownColor(KnownColor.Transparent)
        downloadWaitTabPanel.BackColor = Color.FromKnownColor(KnownColor.Transparent)
        downloadTabPanel.BackColor = Color.FromKnownColor(KnownColor.Transparent)
        Select Case _activeTab
            Case "Initialize"
                initializeTabPanel.BackColor = Color.LightSteelBlue
            Case "Upload"
                uploadTabPanel.BackColor = Color.LightSteelBlue
            Case "DownloadWait"
                downloadWaitTabPanel.BackColor = Color.LightSteelBlue
            Case "Download"
                downloadTabPanel.BackColor = Color.LightSteelBlue
        End Select
        initializeTabPanel.Refresh()
        uploadTabPanel.Refresh()
        downloadWaitTabPanel.Refresh()
        downloadTabPanel.Refresh()
    End Sub

    ''' <summary>
    ''' Ends the process directly, so the log is saved here rather than left to the Closing handler.
    ''' </summary>
    Private Sub exitMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles exitMenuItem.Click
        SyncLogger.SaveLogToFile()
        Environment.Exit(0)
    End Sub

#End Region

    ''' <summary>
    ''' result stays False when the service call throws, so a failed check blocks the run just as a
    ''' missing session does. Only the not-active case shows a message to the user.
    ''' </summary>
    Private Function CheckForSession() As Boolean

        Dim result As Boolean
        Try
            SyncLogger.LogSyncInfoRecord("Checking for Session")
            Dim ssClient As New SecurityProxyService()
            result = ssClient.IsSessionExist(SyncParameters.SessionId)
            If (Not result) Then
                MessageBox.Show("Session is not active. " + ControlChars.CrLf + "Please start the Sync from Main Application.")
            End If
            SyncLogger.LogSyncInfoRecord("Session Checked")

        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Failed to check Session")

        End Try
        Return result
    End Function
    ''' <summary>
    ''' Exceptions are ignored, so the end-of-run steps that call this always complete on the UI
    ''' side, even if the security service cannot be reached.
    ''' </summary>
    Public Sub DeactivateSession()

        Try


            Dim ssClient As New SecurityProxyService()

            ssClient.DeactivateSession(SyncParameters.SessionId)

        Catch ex As Exception
            'Do nothing
        End Try

    End Sub
End Class
