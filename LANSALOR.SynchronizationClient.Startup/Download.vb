Imports TALMEBEX.SyncProxyService.Services
Imports TALMEBEX.Services.Synchronization.BusinessObjects
Imports System.ServiceModel
Imports ClinicProxyService
Imports OperationProxyService
Imports ErrorLoggingProxyService
Imports SchedulerProxyService
Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Imports System.Data.Sql
Imports XeroxEBTHostProxyService
Imports CDPEBTHostProxyService
Imports SystemAdminProxyService
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Threading
Imports System.IO
Imports System.Collections.Concurrent
Imports System.Windows.Forms
Imports System.Data.SqlClient

''' <summary>
''' Rebuilds the local WIC SQL Server database from server data and reports progress through the
''' WICReplication instance given to the constructor. Start runs DownloadData. DownloadData backs up
''' unapplied deltas and FFIDs from the old database while it fetches the script zip, then drops and
''' recreates WIC, loads its objects and fills it through InsertData. InsertData downloads clinic,
''' agency and state tables as compressed chunk files while a background task bulk-copies each
''' finished table; the two share a ConcurrentDictionary of chunk file paths and an EndFile.dat
''' marker. Afterwards the backups are restored, FFIDs are cross-checked with the server and the log
''' file is shrunk.
''' </summary>
Public Class Download
    ''' <summary>
    ''' Size constant of 524288 bytes, that is 512 × 1024; being Friend, it can also be read by
    ''' other types in the assembly.
    ''' </summary>
    Friend Const _bufferSize As Integer = 524288
    ''' <summary>
    ''' Every label, picture, progress and button change goes through this object, and it also
    ''' carries the download start and finish times that Start records.
    ''' </summary>
    Private _wicReplication As WICReplication

    ''' <summary>
    ''' Only stores the caller's WICReplication; nothing else is prepared here, so all work begins
    ''' in Start.
    ''' </summary>
    Public Sub New(ByRef objectWicReplication As WICReplication)
        _wicReplication = objectWicReplication
    End Sub

    ''' <summary>
    ''' Runs a whole download and always finishes with bookkeeping. A clean run, where DownloadData
    ''' returns False, shows pass and removes the database backup folder; a run with warnings shows
    ''' Warning and keeps that folder. The temp files are removed in both of these cases. An
    ''' exception skips that removal, shows a failure message and logs both message and stack. The
    ''' Finally block then stores the finish time, re-enables the UI for download or full mode,
    ''' shows any final report and ends the session, even after a failure.
    ''' </summary>
    Public Sub Start()
        SyncLogger.LogSyncInfoRecord("Download Started")
        _wicReplication.UpdateLabelUI("Download in progress...")
        Try
            ' True means some table failed or a whole data level came back empty; errors in any
            ' step do not produce False but land in the Catch below.
            Dim warning As Boolean = DownloadData()
            If Not warning Then
                _wicReplication.UpdateDisplayPicUI("downloadPictureBox", "pass")
                _wicReplication.UpdateLabelUI("Download complete")
                SyncLogger.LogSyncInfoRecord("Download - Download complete")
                ' The backup folder is deleted only after a warning-free download, so after a
                ' download with warnings it is left in place.
                If System.IO.Directory.Exists(SyncParameters.DatabaseBackupFilePath) Then
                    ' delete the database backup folder
                    System.IO.Directory.Delete(SyncParameters.DatabaseBackupFilePath, True)
                End If
            Else
                _wicReplication.UpdateDisplayPicUI("downloadPictureBox", "Warning")
                _wicReplication.UpdateLabelUI("Download complete with Warnings")
                SyncLogger.LogSyncInfoRecord("Download - Download complete")
            End If

            ' deleting the temp files
            If System.IO.Directory.Exists(SyncParameters.TempFilePath) Then
                ' Reached only when DownloadData did not throw, so after a failure the downloaded
                ' scripts and chunk files stay in the temp folder.
                System.IO.Directory.Delete(SyncParameters.TempFilePath, True)
            End If

        Catch ex As Exception
            _wicReplication.UpdateLabelUI("Failed to Download data...")
            _wicReplication.UpdateDisplayPicUI("downloadPictureBox", "fail")
            MessageBox.Show("Failed to Download Data")
            SyncLogger.LogSyncErrorRecord("Download - Failed to Download data " + ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to Download data " + ex.StackTrace)
        Finally
            _wicReplication._finishDownload = Date.Now

            ' cannot call UpdateSyncRecord because down- and up-load can be started and stopped at different points
            SyncLogger.UpdateSyncRecordForDownloadInfo(SyncParameters.LapTopSyncId, _wicReplication._startDownload, _wicReplication._finishDownload)
            ' The UI is re-enabled here only in download-only or full mode; in any other mode it
            ' is left as it is.
            If _wicReplication.downloadRadioButton.Checked Or _wicReplication.fullRadioButton.Checked Then
                _wicReplication.DisableUI(False)
            End If

            ' FinalReport is shared state; InsertData appends a Download heading and one section
            ' per level to it, so once InsertData has started the summary box appears.
            If SyncParameters.FinalReport.ToString().Length > 0 Then
                MessageBox.Show(SyncParameters.FinalReport.ToString(), "Synchronization Final Report Summary", MessageBoxButtons.OK)
            End If

            ' Sits in Finally, so the session is ended on every path out of Start, failures
            ' included.
            _wicReplication.DeactivateSession()
        End Try
    End Sub

#Region "Check For New Application Version"
    ''' <summary>
    ''' Asks the sync service for the latest application version code for this laptop and compares
    ''' it with the local code by plain string inequality. A Nothing reply counts as no new version.
    ''' Any other differing value returns True, even one that is older, because no ordering is
    ''' checked: local 3.2 against server 3.1 still gives True.
    ''' </summary>
    Public Function CheckForNewAppVersion() As Boolean
        SyncLogger.LogSyncInfoRecord("Download - Checking for newer Application Version")
        Dim syncProxy As SyncProxyService = New SyncProxyService
        Dim latestAppVersionCode As String
        Dim isNewAppVersionFound As Boolean = False
        latestAppVersionCode = syncProxy.GetLatestAppVersionNew(SyncParameters.LapTopSyncId)

        If latestAppVersionCode IsNot Nothing And SyncParameters.AppVersionCode <> latestAppVersionCode Then
            isNewAppVersionFound = True
            SyncLogger.LogSyncInfoRecord("Download - New Application Version is detected")
        Else
            isNewAppVersionFound = False
            SyncLogger.LogSyncInfoRecord("Download - New Application Version is not found")
        End If
        Return isNewAppVersionFound
    End Function
#End Region

    ''' <summary>
    ''' Fetches DatabaseScripts.zip into the temp folder and extracts it there. It runs inside
    ''' Parallel.Invoke next to the two backups, and the extracted scripts are needed later by
    ''' LoadDatabaseObjects, DropAuditTriggers and the two constraint steps.
    ''' </summary>
    Private Sub DownloadAndPrepareDBScriptFile()
        _wicReplication.UpdateLabelUI("Setting up local database in progress...")
        ' Download the Database script file
        DownloadFile()

        ' Unzip the folder
        UnzipFolder()
    End Sub

    ''' <summary>
    ''' Drives the full rebuild in a fixed order and returns the warning flag from InsertData. Each
    ''' later step depends on the one before it: the schema script needs the unzipped files, the
    ''' trigger script needs the schema, and the restores need loaded tables. Any failure is logged
    ''' and rethrown to Start.
    ''' </summary>
    Private Function DownloadData() As Boolean
        Dim result As Boolean = False
        Try
            SyncLogger.LogSyncInfoRecord("Download - Starting Data Download")
            _wicReplication.UpdateProgressUI(-1)

            ' The three actions run at the same time and Parallel.Invoke waits for all of them.
            ' Both backups read the existing WIC database, so they must finish before
            ' CreateDatabase drops it. An exception in any of the actions reaches the Catch as an
            ' AggregateException.
            Parallel.Invoke(
                New Action(AddressOf BackupUnappliedDiffgrams),
                New Action(AddressOf BackupFFIDs),
                New Action(AddressOf DownloadAndPrepareDBScriptFile))

            ' create db
            CreateDatabase()

            ' load db objects
            LoadDatabaseObjects()

            ' Drop Audit Triggers
            DropAuditTriggers()

            ' load data
            result = InsertData()

            ' Restoration comes after InsertData. The backed-up deltas are added to the freshly
            ' loaded LaptopDiffgram table, and the backed-up FFIDs replace the downloaded
            ' ForwardFacingID rows.
            _wicReplication.UpdateLabelUI("Restoring unapplied delta, reseeding FFIDs in progress...")
            ' The two restores write to different tables and run at the same time; both must
            ' finish before reseeding reads ForwardFacingID.
            Parallel.Invoke(
                New Action(AddressOf RestoreDiffGram),
                New Action(AddressOf restoreFFIDs))
            ' False makes reseedFFIDs read the just-restored local ranges and send them to the
            ' server for a cross-check before the table is overwritten with the server's reply.
            reseedFFIDs(False)

            ' Runs last, after all bulk loads and restores. Its own failures are swallowed, so it
            ' cannot turn a finished download into a failed one.
            ClearTransactionalLog()
            _wicReplication.UpdateLabelUI("Download in progress...")
            SyncLogger.LogSyncInfoRecord("Download - Completed Data Download")
        Catch ex As Exception
            SyncLogger.LogSyncInfoRecord("Download - Failed to Download Data " + ex.Message)
            SyncLogger.LogSyncInfoRecord("Download - Failed to Download Data " + ex.StackTrace)
            ' Throw keeps the original stack. The two lines above log at info level, and Start
            ' adds the error entries.
            Throw
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Switches WIC to the simple recovery model and truncates its wic_log file, both in one batch.
    ''' ExecuteReader is used on a batch that returns no rows, and the reader is closed at once.
    ''' Errors are logged as info and are not rethrown.
    ''' </summary>
    Private Sub ClearTransactionalLog()
        Try
            SyncLogger.LogSyncInfoRecord("Download - Clearing the SQL logs")

            Dim wicLocalDbConnection As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting)
            Dim sqlcmd As New SqlCommand()
            sqlcmd.CommandText = "ALTER DATABASE wic SET RECOVERY SIMPLE;DBCC SHRINKFILE('wic_log', 0, TRUNCATEONLY)"
            sqlcmd.CommandType = CommandType.Text
            sqlcmd.Connection = wicLocalDbConnection
            wicLocalDbConnection.Open()
            Dim dataReader As SqlDataReader = sqlcmd.ExecuteReader()
            dataReader.Close()
            wicLocalDbConnection.Close()

            SyncLogger.LogSyncInfoRecord("Download - Cleared the SQL logs")
        Catch ex As Exception
            SyncLogger.LogSyncInfoRecord("Download - Unable to clear the SQL logs - " + ex.Message)
        End Try
    End Sub

#Region "Backup unapplied diffgrams"
    ''' <summary>
    ''' Saves the rows of dbo.usp_GetUnappliedDiffgrams to UnappliedDiffgrams.txt, a
    ''' BinaryFormatter-serialized DataSet in the current working directory, so that RestoreDiffGram
    ''' can put them back after the rebuild. Nothing is done on a first sync. An existing file is
    ''' left untouched: RestoreDiffGram deletes it only after a successful restore, so an existing
    ''' file holds deltas not yet restored, and overwriting it could lose them. A missing
    ''' LaptopDiffgram table is only logged.
    ''' </summary>
    Private Sub BackupUnappliedDiffgrams()
        Dim diffgramSavedData As New DataSet()
        Dim wicLocalDbConnection As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting)
        Dim dataAdapter As SqlDataAdapter
        Dim diffgramFilePath As String = "UnappliedDiffgrams.txt"
        Dim File As IO.FileStream = Nothing
        Dim binaryFormatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim isPreviousDownloadBackupExist As Boolean

        Try
            If Not SyncParameters.FirstTimeSync Then
                If IO.File.Exists(diffgramFilePath) Then
                    SyncLogger.LogSyncInfoRecord("Download - Previous backup of Deltas exists, skipping backup of Unapplied Deltas")
                Else
                    SyncLogger.LogSyncInfoRecord("Download - Checking for any Unapplied Deltas")
                    Dim sqlCheckDiffTable As String = "if exists(SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'LaptopDiffgram')) Select 1 else select 0"
                    Dim checkDiffTableData As New SqlCommand(sqlCheckDiffTable, wicLocalDbConnection)
                    wicLocalDbConnection.Open()
                    ' The query yields 1 or 0, which Convert.ToBoolean turns into True or False.
                    isPreviousDownloadBackupExist = Convert.ToBoolean(checkDiffTableData.ExecuteScalar)

                    If isPreviousDownloadBackupExist Then
                        dataAdapter = New SqlDataAdapter("EXEC dbo.usp_GetUnappliedDiffgrams", wicLocalDbConnection)
                        dataAdapter.Fill(diffgramSavedData, "UnappliedDiffgrams")

                        If diffgramSavedData IsNot Nothing Then
                            If diffgramSavedData.Tables.Count > 0 Then
                                ' A file is written only when at least one row exists, so with no
                                ' pending deltas RestoreDiffGram finds no file and does nothing.
                                If diffgramSavedData.Tables(0).Rows.Count > 0 Then
                                    _wicReplication.UpdateLabelUI("Upload data still exists in the database." + Environment.NewLine + "backing up Deltas.")
                                    SyncLogger.LogSyncInfoRecord("Download - Upload data still exists in the database, backing up Deltas")
                                    File = New IO.FileStream(diffgramFilePath, IO.FileMode.Create)
                                    ' Binary RemotingFormat makes the DataSet write its tables in
                                    ' binary form rather than XML inside the BinaryFormatter
                                    ' stream.
                                    diffgramSavedData.RemotingFormat = SerializationFormat.Binary
                                    binaryFormatter.Serialize(File, diffgramSavedData)
                                    SyncLogger.LogSyncInfoRecord("Download - Backed up Deltas complete")
                                End If
                            End If
                        End If
                    Else
                        SyncLogger.LogSyncInfoRecord("Download - Missing LaptopDiffgram table. Last Sync might not have created the database completely")
                    End If
                End If
            Else
                SyncLogger.LogSyncInfoRecord("Download - There is no offline database, skipping Back of Deltas")
            End If

        Catch ex As SqlException
            SyncLogger.LogSyncErrorRecord("Download - Failed to back up the Deltas" + ex.Message)
            ' The SqlException branch rethrows with Throw, which keeps the stack; the general
            ' branch below uses Throw ex, which restarts the stack trace at this method.
            Throw
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Download - Failed to back up the Deltas")
            SyncLogger.LogSyncErrorRecord("Download - Failed to back up the Deltas " + ex.StackTrace)
            Throw ex
        Finally
            If File IsNot Nothing Then
                File.Close()
            End If
            If wicLocalDbConnection IsNot Nothing Then
                wicLocalDbConnection.Close()
                ' ClearAllPools closes idle pooled connections, so none from this process is still
                ' attached to WIC when CreateDatabase drops it later.
                SqlConnection.ClearAllPools()
            End If
        End Try
    End Sub
#End Region

#Region "Restore unapplied diffgrams"
    ''' <summary>
    ''' Reads UnappliedDiffgrams.txt back into a DataSet and bulk-copies its first table into the
    ''' new LaptopDiffgram table. The file is deleted only after WriteToServer succeeds; if the
    ''' saved table has no rows, the file stays. Read and write errors are logged and rethrown. When
    ''' no file exists, the method does nothing.
    ''' </summary>
    Private Sub RestoreDiffGram()
        Dim diffgramSavedData As New DataSet("UnappliedDiffgrams")
        Dim wicLocalDbConnection As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting)
        Dim diffgramFilePath As String = "UnappliedDiffgrams.txt"

        If IO.File.Exists(diffgramFilePath) Then
            SyncLogger.LogSyncInfoRecord("Download - Backup of Deltas exists, restoring to Database")
            Dim File As New IO.FileStream(diffgramFilePath, IO.FileMode.Open)
            Dim binaryFormatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Try
                diffgramSavedData.RemotingFormat = SerializationFormat.Binary
                ' The deserialized DataSet replaces the instance created above, so its name and
                ' tables come from the file.
                diffgramSavedData = DirectCast(binaryFormatter.Deserialize(File), DataSet)
            Catch ex2 As Exception
                SyncLogger.LogSyncErrorRecord("Download - Failed to read the Deltas backup " + ex2.Message)
                SyncLogger.LogSyncErrorRecord("Download - Failed to read the Deltas backup " + ex2.StackTrace)
                Throw
            Finally
                If File IsNot Nothing Then
                    File.Close()
                End If
            End Try

            Try
                wicLocalDbConnection.Open()
                ' With no column mappings, SqlBulkCopy matches columns by ordinal, so the saved
                ' columns must be in the same order as the LaptopDiffgram columns in the new
                ' schema.
                Dim bulkCopy As New SqlBulkCopy(wicLocalDbConnection)

                bulkCopy.DestinationTableName = "LaptopDiffgram"

                If diffgramSavedData.Tables.Count > 0 Then
                    If diffgramSavedData.Tables(0).Rows.Count > 0 Then
                        bulkCopy.WriteToServer(diffgramSavedData.Tables(0))
                        ' Delete the Previously Backed Up Deltas File
                        IO.File.Delete(diffgramFilePath)
                        _wicReplication.UpdateLabelUI("Deltas that were not uploaded are restored back.")
                        SyncLogger.LogSyncInfoRecord("Download - Deltas that were not uploaded are restored back")
                    End If
                End If

            Catch ex As Exception
                SyncLogger.LogSyncErrorRecord("Download - Failed to restore the Deltas " + ex.Message)
                SyncLogger.LogSyncErrorRecord("Download - Failed to restore the Deltas " + ex.StackTrace)
                Throw
            Finally
                If wicLocalDbConnection IsNot Nothing Then
                    wicLocalDbConnection.Close()
                End If
            End Try
        End If

    End Sub
#End Region


#Region "Backup used FFIDs"
    ''' <summary>
    ''' Saves the current ForwardFacingID rows to OriginalFFIDs.txt before the database is dropped,
    ''' and restoreFFIDs puts them back afterwards. Nothing happens on a first sync. The table is
    ''' read only when SyncParameters.LocalDBExists is set and the table exists. When the read
    ''' yields rows, any older backup is deleted and a new one is written. When it yields nothing,
    ''' an existing backup is kept as it is, and if there is none, no file is created.
    ''' </summary>
    Public Sub BackupFFIDs()
        ' Backup the FFIDs to the text file to store the FFIDs that is used
        If Not SyncParameters.FirstTimeSync Then
            SyncLogger.LogSyncInfoRecord("Download - Backing up FFIDs")
            Dim FFIDs As New DataSet("OriginalFFIDs")
            Dim wicLocalDbConnection As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting)
            Dim cmd As SqlCommand

            Dim FFIDsBackupFilePath As String = "OriginalFFIDs.txt"
            Dim File As IO.FileStream = Nothing
            Dim binaryFormatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim isPreviousDownloadBackupExist As Boolean = False
            Try
                If SyncParameters.LocalDBExists Then
                    ' check whether the backup table exist.
                    Dim sqlCheckDiffTable As String = "if exists(SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'ForwardFacingID')) Select 1 else select 0"
                    Dim checkDiffTableData As New SqlCommand(sqlCheckDiffTable, wicLocalDbConnection)
                    wicLocalDbConnection.Open()
                    isPreviousDownloadBackupExist = Convert.ToBoolean(checkDiffTableData.ExecuteScalar)
                    If isPreviousDownloadBackupExist Then
                        Dim sql As String = "SELECT * FROM ForwardFacingID"
                        cmd = New SqlCommand(sql, wicLocalDbConnection)

                        Dim adapter = New SqlDataAdapter(cmd)
                        adapter.Fill(FFIDs, "OriginalFFIDs")

                        ' The flag is reused: from here on it means there are rows worth saving,
                        ' not just that the table exists.
                        If FFIDs IsNot Nothing AndAlso FFIDs.Tables.Count > 0 AndAlso FFIDs.Tables(0).Rows.Count > 0 Then
                            isPreviousDownloadBackupExist = True
                        Else
                            isPreviousDownloadBackupExist = False
                        End If
                    Else
                        SyncLogger.LogSyncInfoRecord("Download - Missing LaptopDiffgram table. Last Sync might not have created the database completely")
                    End If
                End If

                ' Example: an earlier run left OriginalFFIDs.txt and the table now has 4 rows, so
                ' the old file is deleted and rewritten below; with an empty table the old file is
                ' kept.
                If IO.File.Exists(FFIDsBackupFilePath) Then
                    If isPreviousDownloadBackupExist Then
                        IO.File.Delete(FFIDsBackupFilePath)
                    Else
                        SyncLogger.LogSyncInfoRecord("Download - Previous FFID backup exists, skipping Back up of FFIDs")
                    End If
                End If
                If isPreviousDownloadBackupExist Then
                    File = New IO.FileStream(FFIDsBackupFilePath, IO.FileMode.Create)

                    FFIDs.RemotingFormat = SerializationFormat.Binary
                    binaryFormatter.Serialize(File, FFIDs)
                    SyncLogger.LogSyncInfoRecord("Download - Backed up the FFIDs")
                End If
            Catch ex As SqlException
                SyncLogger.LogSyncErrorRecord("Download - Unable to backup FFIDs due to SQL Error " + ex.Message)
                SyncLogger.LogSyncErrorRecord("Download - Unable to backup FFIDs  due to SQL Error " + ex.StackTrace)
                Throw ex
            Catch ex As Exception
                SyncLogger.LogSyncErrorRecord("Download - Unable to backup FFIDs " + ex.Message)
                SyncLogger.LogSyncErrorRecord("Download - Unable to backup FFIDs " + ex.StackTrace)
                Throw ex
            Finally
                If File IsNot Nothing Then
                    File.Close()
                End If
                If wicLocalDbConnection IsNot Nothing Then
                    wicLocalDbConnection.Close()
                    SqlConnection.ClearAllPools()
                End If
            End Try
        End If
    End Sub
#End Region

#Region "Restore FFIDs"
    ''' <summary>
    ''' Replaces the ForwardFacingID rows loaded by InsertData with those saved in
    ''' OriginalFFIDs.txt. Nothing happens on a first sync or when no backup file exists. The table
    ''' is emptied even if the backup holds no rows. The file is deleted once the delete and the
    ''' copy succeed, so a later run will not restore it again.
    ''' </summary>
    Private Sub restoreFFIDs()
        If Not SyncParameters.FirstTimeSync Then
            SyncLogger.LogSyncInfoRecord("Download - Restoring the FFIDs")
            Dim FFIDsSavedData As New DataSet("OriginalFFIDs")
            Dim wicLocalDbConnection As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting)
            Dim FFIDsBackupFilePath As String = "OriginalFFIDs.txt"
            If IO.File.Exists(FFIDsBackupFilePath) Then
                Dim File As New IO.FileStream(FFIDsBackupFilePath, IO.FileMode.Open)
                Dim binaryFormatter = New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                Try
                    FFIDsSavedData.RemotingFormat = SerializationFormat.Binary
                    FFIDsSavedData = DirectCast(binaryFormatter.Deserialize(File), DataSet)
                Catch ex2 As Exception
                    SyncLogger.LogSyncErrorRecord("Download - Failed to read the FFID backup data " + ex2.Message)
                    SyncLogger.LogSyncErrorRecord("Download - Failed to read the FFID backup data " + ex2.StackTrace)
                    Throw
                Finally
                    If File IsNot Nothing Then
                        File.Close()
                    End If
                End Try

                Try
                    wicLocalDbConnection.Open()
                    Dim sql As String

                    ' Delete the existing downloaded FFIDs
                    sql = "DELETE FROM ForwardFacingID"

                    Dim cmd = New SqlCommand(sql, wicLocalDbConnection)
                    cmd.CommandType = CommandType.Text

                    ' Runs before the bulk copy so the restored rows replace the downloaded ones
                    ' instead of being added next to them.
                    cmd.ExecuteNonQuery()

                    Dim bulkCopy As New SqlBulkCopy(wicLocalDbConnection)
                    bulkCopy.DestinationTableName = "ForwardFacingID"
                    If FFIDsSavedData.Tables.Count > 0 Then
                        If FFIDsSavedData.Tables(0).Rows.Count > 0 Then
                            bulkCopy.WriteToServer(FFIDsSavedData.Tables(0))
                            SyncLogger.LogSyncInfoRecord("Download - FFIDs are restored back")
                        End If
                    End If
                    IO.File.Delete(FFIDsBackupFilePath)

                Catch ex As Exception
                    SyncLogger.LogSyncErrorRecord("Download - Failed to restore the FFIDs " + ex.Message)
                    SyncLogger.LogSyncErrorRecord("Download - Failed to restore the FFIDs " + ex.StackTrace)
                    Throw ex
                Finally
                    If wicLocalDbConnection IsNot Nothing Then
                        wicLocalDbConnection.Close()
                    End If
                End Try
            End If
        End If
    End Sub

#End Region

#Region "Utility Functions: Create Database, Download Files, Unzip Files"
    ' Download the Script files only if the error file does not exist
    Sub DownloadFile()
        ' FilePersister.DownloadScriptFile writes DatabaseScripts.zip into the temp folder, which
        ' is created first if it is missing, and returns the file size. A size of 0 is treated as
        ' a failed download and raised as an exception, which fails the Parallel.Invoke in
        ' DownloadData.
        SyncLogger.LogSyncInfoRecord("Download - Downloading the script file")
        Try
            ' Check if Directory Exist and Create if it Does Not
            If Not System.IO.Directory.Exists(SyncParameters.TempFilePath) Then
                System.IO.Directory.CreateDirectory(SyncParameters.TempFilePath)
            End If
            Dim filePersister As FilePersister = New FilePersister
            Dim fileSize As Long = filePersister.DownloadScriptFile(SyncParameters.TempFilePath + "DatabaseScripts.zip")
            If Not fileSize = 0 Then
                ' Waits 5000 ms before moving progress to 30; UnzipFolder and LoadDatabaseObjects
                ' pause the same way before setting 60 and 90.
                Threading.Thread.Sleep(5000)
                _wicReplication.UpdateProgressUI(30)
                SyncLogger.LogSyncInfoRecord("Download - Downloaded the script file")
            Else
                SyncLogger.LogSyncErrorRecord("Download - DB Script file did not get downloaded")
                Throw New Exception("DB Script file did not get downloaded")
            End If

        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Download - Failed to Download the script file " + ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to Download the script file " + ex.StackTrace)
            Throw
        End Try
    End Sub

    ' Unzip the Files
    Public Sub UnzipFolder()
        ' unzip the file
        SyncLogger.LogSyncInfoRecord("Download - Unzipping the script file")
        ' UnZipThisFile extracts into the temp folder itself. Later steps expect a DatabaseScripts
        ' subfolder there holding DatabaseScript.sql, DropAuditTriggers.sql and the two constraint
        ' scripts. Any error is logged and rethrown.
        Dim zipClassInstance As New ZipClass
        Try
            zipClassInstance.UnZipThisFile(SyncParameters.TempFilePath + "DatabaseScripts.zip", SyncParameters.TempFilePath)

            Threading.Thread.Sleep(5000)
            _wicReplication.UpdateProgressUI(60)
            SyncLogger.LogSyncInfoRecord("Download - script files unzipped")
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Download - Failed to unzip script files " + ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to unzip script files " + ex.StackTrace)
            Throw
        End Try
    End Sub

    ' Create Database 
    Public Sub CreateDatabase()
        ' Connects to master, because a database cannot be dropped through a connection that is
        ' using it, and drops and recreates WIC in one batch. All local data is lost here, which
        ' is why both backups in DownloadData must already be finished. A failing command is
        ' logged by the inner handler and again by the outer one before it is rethrown.
        SyncLogger.LogSyncInfoRecord("Download - Dropping the WIC Database and creating an empty databse")
        Dim sqlCreateDB As String = "IF EXISTS(SELECT * FROM sys.databases WHERE NAME = 'WIC') DROP database WIC; CREATE database WIC"

        Dim localWICMasterConnection As New SqlConnection(SyncController.GetAutoGeneratedMasterConnectSting())

        Try
            localWICMasterConnection.Open()

            Using command As SqlCommand = localWICMasterConnection.CreateCommand()
                command.Connection = localWICMasterConnection
                Try

                    command.CommandText = sqlCreateDB
                    command.CommandType = CommandType.Text
                    command.ExecuteNonQuery()
                    SyncLogger.LogSyncInfoRecord("Download - Created an empty WIC database")
                Catch ex As SqlException
                    SyncLogger.LogSyncErrorRecord("Download - Failed to create WIC database. " + ex.Message)
                    SyncLogger.LogSyncErrorRecord("Download - Failed to create WIC database. " + ex.StackTrace)
                    Throw
                Catch ex As Exception
                    SyncLogger.LogSyncErrorRecord("Download - Failed to create WIC database. " + ex.Message)
                    SyncLogger.LogSyncErrorRecord("Download - Failed to create WIC database. " + ex.StackTrace)
                    Throw
                End Try
            End Using

        Catch sqlEx As SqlClient.SqlException
            SyncLogger.LogSyncErrorRecord("Download - Failed to create WIC database. " + sqlEx.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to create WIC database. " + sqlEx.StackTrace)
            Throw
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Download - Failed to create WIC database. " + ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to create WIC database. " + ex.StackTrace)
            Throw
        Finally
            If localWICMasterConnection IsNot Nothing Then
                localWICMasterConnection.Close()
            End If
        End Try
    End Sub


    ' Populate Database objects that excludes the data
    Public Sub LoadDatabaseObjects()
        ' Runs DatabaseScript.sql from the unzipped folder against the new, empty WIC database one
        ' batch at a time. The first batch that fails stops the load and is rethrown, leaving the
        ' database partly built. Progress moves to 90 after a five-second pause.
        Dim fileName As String = SyncParameters.TempFilePath + "DatabaseScripts\DatabaseScript.sql"
        Dim script As String = String.Empty
        Dim localWICConnection As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting())

        Try
            localWICConnection.Open()

            Using scriptStream As FileStream = File.OpenRead(fileName)
                script = New StreamReader(scriptStream).ReadToEnd
            End Using


            ' GO is a batch separator for client tools, not part of T-SQL, so the script is split
            ' on it. Multiline lets ^ match at the start of every line, and IgnoreCase also
            ' accepts go or Go. Example: CREATE TABLE A, a line GO, then CREATE VIEW V gives two
            ' batches; whatever follows GO on its line starts the next batch.
            Dim splitRegEx As Regex = New Regex("^GO", (RegexOptions.Multiline Or RegexOptions.IgnoreCase))
            Dim statments As String() = splitRegEx.Split(script)
            SyncLogger.LogSyncInfoRecord("Download - Loading database objects")

            Using command As SqlCommand = localWICConnection.CreateCommand()
                command.Connection = localWICConnection
                For Each statment In statments
                    ' Splitting yields empty strings, for example when the script begins with GO,
                    ' and these are skipped.
                    If statment.Length > 0 Then
                        command.CommandText = statment
                        command.CommandType = CommandType.Text
                        Try
                            command.ExecuteNonQuery()
                        Catch ex As SqlException
                            SyncLogger.LogSyncErrorRecord("Download - Failed to load database objects. " + ex.Message)
                            SyncLogger.LogSyncErrorRecord("Download - Failed to load database objects. " + ex.StackTrace)
                            Throw
                        Catch ex As Exception
                            SyncLogger.LogSyncErrorRecord("Download - Failed to load database objects. " + ex.Message)
                            SyncLogger.LogSyncErrorRecord("Download - Failed to load database objects. " + ex.StackTrace)
                            Throw
                        End Try
                    End If
                Next
            End Using
            SyncLogger.LogSyncInfoRecord("Download - Done with loading database objects")
            Threading.Thread.Sleep(5000)
            _wicReplication.UpdateProgressUI(90)

        Catch ex As SqlException
            SyncLogger.LogSyncErrorRecord("Download - Failed to load database objects. " + ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to load database objects. " + ex.StackTrace)
            Throw
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Download - Failed to load database objects. " + ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to load database objects. " + ex.StackTrace)
            Throw
        Finally
            If localWICConnection IsNot Nothing Then
                localWICConnection.Close()
            End If
        End Try
    End Sub
#End Region

#Region "Insert Data - Main"
    ''' <summary>
    ''' Loads all table data into WIC as a producer and consumer pair and returns True when any
    ''' warning arose. This thread downloads clinic (level 0), agency (1) and state (2) tables in
    ''' that order through GetTableData, which saves compressed chunk files and lists them in
    ''' tablesSaved. UploadSavedData runs on another task and bulk-copies each table once its list
    ''' ends with End. Both share the one open connection, and constraints stay disabled for the
    ''' whole load. The report gets one section per level plus one for the copy.
    ''' </summary>
    Public Function InsertData() As Boolean
        Dim hasWarning As Boolean = False
        SyncParameters.FinalReport.AppendLine("Download")
        Dim syncProxy As New SyncProxyService()
        Dim localWICConnection As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting())

        Try
            localWICConnection.Open()

            ' Constraints stay off while tables arrive in whatever order their downloads finish,
            ' and are turned back on only after the copy task has ended.
            DisableConstraints(localWICConnection)
            SyncLogger.LogSyncInfoRecord("Download - Disabled constraints to load the data")
            _wicReplication.UpdateProgressUI(-1)

            ' uploadTablesFailed collects tables the copy task could not insert. tablesFailed
            ' collects tables that could not be fetched or saved, and it is replaced after each
            ' level. tablesSaved maps a table name to its chunk file paths, with End appended once
            ' all of that table's chunks are saved.
            Dim uploadTablesFailed As New System.Collections.Concurrent.BlockingCollection(Of String)
            Dim tablesFailed As New System.Collections.Concurrent.BlockingCollection(Of String)
            Dim tablesSaved As New System.Collections.Concurrent.ConcurrentDictionary(Of String, List(Of String))
            Dim filePersister As New FilePersister
            Dim isStatewideDownload As String = String.Empty
            If SyncParameters.downloadStatewide Then
                isStatewideDownload = "Yes"
            Else
                isStatewideDownload = "No"
            End If

            ' The sync group id is fetched once and passed to every clinic and agency fetch; the
            ' state fetches do not take it.
            Dim syncGroupId As Integer = syncProxy.GetSyncGroupNew(SyncParameters.LapTopSyncId,
                                                                   SyncParameters.LocalAgencyNumber,
                                                                   SyncParameters.ClinicId)
            SyncLogger.LogSyncInfoRecord("LA : " + SyncParameters.LocalAgencyNumber.ToString + ", Clinic : " + SyncParameters.ClinicId.ToString +
                                         ", Sync GroupID : " + CStr(syncGroupId) + ", Statewide Download : " + isStatewideDownload)

            ' An EndFile.dat left by an earlier run would let UploadSavedData stop as soon as no
            ' finished table is waiting, so it is removed before the copy task starts.
            If File.Exists(SyncParameters.TempFilePath + "EndFile.dat") Then
                File.Delete(SyncParameters.TempFilePath + "EndFile.dat")
            End If

            ' Started before any data is fetched; until the first table is complete, the task
            ' keeps polling tablesSaved.
            Dim uploadSavedDataTask As Task(Of Boolean) =
                Task.Factory.StartNew(Function()
                                          Return UploadSavedData(localWICConnection, uploadTablesFailed, tablesSaved, filePersister)
                                      End Function)

            ' DownloadClinic Level data

            Dim dsClinicLevel As DataSet
            ' Each level first fetches a gzip-compressed DataSet whose first table lists the
            ' tables to load at that level; Decompress turns the bytes back into that DataSet.
            Dim clinicLevelData As Byte() = syncProxy.GetClinicLevelTablesNew(SyncParameters.LapTopSyncId)
            Using gZipClinicLevel As New Microsoft.ServiceModel.Samples.GZipCompression(Of DataSet)
                dsClinicLevel = gZipClinicLevel.Decompress(clinicLevelData)
            End Using


            SyncLogger.LogSyncInfoRecord("Download - Loading Clinic specific data")
            _wicReplication.UpdateLabelUI("Downloading Clinic level data in progress...")

            ' Animates the progress bar until the copy task completes; it is waited on near the
            ' end of this method.
            Dim updateProgressBarTask As Task = Task.Factory.StartNew(Sub() UpdateProgressBar(uploadSavedDataTask))


            ' A missing or empty list counts as a warning. The clinic level assigns hasWarning
            ' directly because it comes first, and the later levels OR into it so that an earlier
            ' warning is kept.
            If dsClinicLevel IsNot Nothing AndAlso dsClinicLevel.Tables(0).Rows.Count > 0 Then
                hasWarning = GetTableData(0, syncGroupId, dsClinicLevel, tablesFailed, tablesSaved, filePersister, syncProxy)
                If tablesFailed.Count > 0 Then
                    SyncParameters.FinalReport.AppendLine(vbTab + "Error occurred while downloading Clinic specific tables. The following tables were not downloaded")
                    For Each tb In tablesFailed
                        SyncParameters.FinalReport.AppendLine(vbTab & vbTab + tb)
                    Next
                Else
                    SyncParameters.FinalReport.AppendLine(vbTab + "All Clinic specific tables were downloaded successfully")
                End If

            Else
                hasWarning = True
                SyncParameters.FinalReport.AppendLine(vbTab + "No Clinic specific tables were downloaded")
                _wicReplication.UpdateLabelUI("No Clinic Specific data found.")
                SyncLogger.LogSyncInfoRecord("Download - No Clinic Specific data found.")
            End If
            ' A fresh collection for each level keeps each report section to that level's
            ' failures; a table that failed at clinic level is not listed again under the agency
            ' level.
            tablesFailed.Dispose()
            tablesFailed = Nothing
            tablesFailed = New System.Collections.Concurrent.BlockingCollection(Of String)

            ' Download la Level data
            Dim dsLaLevel As DataSet
            Dim laLevelData As Byte() = syncProxy.GetLocalAgencyTablesNew(SyncParameters.LapTopSyncId)

            Using gZipLaLevel As New Microsoft.ServiceModel.Samples.GZipCompression(Of DataSet)
                dsLaLevel = gZipLaLevel.Decompress(laLevelData)
            End Using

            SyncLogger.LogSyncInfoRecord("Download - Loading Local Agency specific data")
            _wicReplication.UpdateLabelUI("Downloading Agency level data in progress...")
            Dim itemCount As Integer
            If dsLaLevel IsNot Nothing AndAlso dsLaLevel.Tables(0).Rows.Count > 0 Then
                _wicReplication.UpdateProgressUI(-1)
                itemCount = CInt(90 / dsLaLevel.Tables(0).Rows.Count)
                hasWarning = GetTableData(1, syncGroupId, dsLaLevel, tablesFailed, tablesSaved, filePersister, syncProxy) Or hasWarning
                If tablesFailed.Count > 0 Then
                    SyncParameters.FinalReport.AppendLine(vbTab + "Error occurred while downloading Agency specific tables. The following tables were not downloaded")
                    For Each tb In tablesFailed
                        SyncParameters.FinalReport.AppendLine(vbTab & vbTab + tb)
                    Next
                Else
                    SyncParameters.FinalReport.AppendLine(vbTab + "All Agency specific tables were downloaded successfully")
                End If
            Else
                hasWarning = True
                SyncParameters.FinalReport.AppendLine(vbTab + "No Agency specific tables were downloaded")
                _wicReplication.UpdateLabelUI("No Local Agency Specific data found.")
                SyncLogger.LogSyncInfoRecord("Download - No Local Agency Specific data found.")
            End If
            tablesFailed.Dispose()
            tablesFailed = Nothing
            tablesFailed = New System.Collections.Concurrent.BlockingCollection(Of String)

            ' Download State Level Data
            Dim dsState As DataSet
            SyncLogger.LogSyncInfoRecord("Download - Loading Statewide data")
            _wicReplication.UpdateLabelUI("Downloading State level data in progress...")

            Dim stateLevelData As Byte() = syncProxy.GetStateTablesNew(SyncParameters.LapTopSyncId)

            Using gZipState As New Microsoft.ServiceModel.Samples.GZipCompression(Of DataSet)
                dsState = gZipState.Decompress(stateLevelData)
            End Using

            If dsState IsNot Nothing AndAlso dsState.Tables(0).Rows.Count > 0 Then
                hasWarning = GetTableData(2, syncGroupId, dsState, tablesFailed, tablesSaved, filePersister, syncProxy) Or hasWarning

                If tablesFailed.Count > 0 Then
                    SyncParameters.FinalReport.AppendLine(vbTab + "Error occurred while downloading State specific tables. The following tables were not downloaded")
                    For Each tb In tablesFailed
                        SyncParameters.FinalReport.AppendLine(vbTab & vbTab + tb)
                    Next
                Else
                    SyncParameters.FinalReport.AppendLine(vbTab + "All State specific tables were downloaded successfully")
                End If
            Else
                hasWarning = True
                SyncParameters.FinalReport.AppendLine(vbTab + "No state specific tables were downloaded")
                _wicReplication.UpdateLabelUI("No data to download at the state level")
                SyncLogger.LogSyncInfoRecord("Download - No data to download at the state level")
            End If

            ' Written only after all three levels have returned, and GetTableData waits for all of
            ' its fetches, so every table fetched without error already carries its End marker.
            ' The copy task stops once this file exists and no marked table is left.
            filePersister.WriteEndFile(SyncParameters.TempFilePath + "EndFile.dat")
            _wicReplication.UpdateLabelUI("Copying data onto local server still continues...")
            ' If the copy task faulted, Wait throws an AggregateException, which the Catch below
            ' flattens and rethrows; the report lines here are written only for a task that ran to
            ' completion.
            uploadSavedDataTask.Wait()
            If Not uploadSavedDataTask.IsFaulted Then
                If uploadSavedDataTask.IsCompleted Then
                    ' The copy warning comes from uploadTablesFailed, not from the Boolean result
                    ' of the task.
                    If uploadTablesFailed.Count > 0 Then
                        hasWarning = True
                        SyncParameters.FinalReport.AppendLine(vbTab + "Error occurred while copying data onto clinic server. The following tables were not loaded")
                        For Each tb In uploadTablesFailed
                            SyncParameters.FinalReport.AppendLine(vbTab & vbTab + tb)
                        Next
                    Else
                        SyncParameters.FinalReport.AppendLine(vbTab + "All tables were copied successfully")
                    End If
                End If
            End If

            ' UpdateProgressBar ends once the copy task is complete, so by this point the wait is
            ' short.
            updateProgressBarTask.Wait()

            _wicReplication.UpdateLabelUI("Enabling Constraints...")
            _wicReplication.UpdateProgressUI(-1)
            ' Runs on the same connection after all bulk copies; any error from the script
            ' propagates out of InsertData and fails the download.
            EnableConstraints(localWICConnection)
            SyncLogger.LogSyncInfoRecord("Download - Enabled constraints to load the data")
            _wicReplication.UpdateProgressUI(45)

            ' CBG-315
            If SyncParameters.NDTClinic <> Guid.Empty Then
                ' Runs only when NDTClinic holds a non-empty Guid. On a separate connection it
                ' sets AllowLogonIn to 0 on every Clinic row and advances CacheNr on every
                ' staffperson row, wrapping 255 to 0, so 7 becomes 8 and 255 becomes 0. Errors
                ' here are logged and do not fail the download.
                Dim localWICConnection1 As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting())
                Try
                    Dim cmd = "Update dbo.Clinic set AllowLogonIn = 0;update dbo.staffperson Set CacheNr = CASE CacheNr WHEN 255 THEN 0 ELSE CacheNr + 1 END"
                    Dim cda = New SqlCommand(cmd, localWICConnection1)
                    localWICConnection1.Open()
                    ' ExecuteNonQuery returns the total rows changed by both statements, so only a
                    ' negative count is logged as a failure.
                    Dim a = cda.ExecuteNonQuery()
                    If a < 0 Then
                        SyncLogger.LogSyncErrorRecord("Update Clinic Table on Local Server Failed")
                    Else
                        SyncLogger.LogSyncInfoRecord("Updated Clinic Table on Local Server")
                    End If
                    cda.Dispose()
                Catch ex As Exception
                    SyncLogger.LogSyncErrorRecord("Update Clinic Table on Local Server Failed " + ex.Message)
                    SyncLogger.LogSyncErrorRecord("Update Clinic Table on Local Server Failed " + ex.StackTrace)
                Finally
                    If localWICConnection1 IsNot Nothing Then
                        localWICConnection1.Close()
                    End If
                End Try

            End If
            _wicReplication.UpdateProgressUI(90)

        Catch ex As AggregateException
            ' Flatten merges nested AggregateExceptions, such as those coming from Task.WaitAll
            ' inside GetTableData, into a single level before passing them up.
            Throw ex.Flatten()
        Catch ex As Exception
            Throw ex
        Finally
            If localWICConnection IsNot Nothing Then
                localWICConnection.Close()
            End If
        End Try
        Return hasWarning
    End Function

    ''' <summary>
    ''' Moves the bar one step every two seconds, wrapping to 1 after the bar's Maximum, until the
    ''' copy task completes or faults. With a Maximum of 100 the values run 1, 2, up to 100, then 1
    ''' again. The bar shows activity, not real progress.
    ''' </summary>
    Private Sub UpdateProgressBar(task As Task(Of Boolean))
        Dim i As Integer = 0
        While Not task.IsCompleted AndAlso Not task.IsFaulted
            i += 1
            If i > _wicReplication.DownloadProgressBar.Maximum Then
                i = 1
            End If
            _wicReplication.UpdateProgressUI(i)
            Thread.Sleep(2000)
        End While
    End Sub

    ''' <summary>
    ''' Writes one chunk's bytes, still compressed, to TempFilePath plus table name plus chunk
    ''' number plus .dat; table Foo, chunk 3 gives Foo3.dat. It then appends that path to the
    ''' table's list in tablesSaved, creating the list for the first chunk. On failure it returns
    ''' True after logging and adding the table to tablesFailed.
    ''' </summary>
    Private Function SaveDataInAFile(chunkNr As Integer, data() As Byte, insertTable As String, tablesFailed As BlockingCollection(Of String),
                                     tablesSaved As ConcurrentDictionary(Of String, List(Of String)),
                                     filePersister As FilePersister) As Boolean

        Dim hasError As Boolean = False
        Try
            Dim fileName As String = SyncParameters.TempFilePath + insertTable + chunkNr.ToString() + ".dat"
            filePersister.SaveTableData(fileName, data)
            If Not tablesSaved.ContainsKey(insertTable) Then
                Dim fileNameList = New List(Of String)
                fileNameList.Add(fileName)
                ' SpinUntil repeats TryAdd until it returns True.
                SpinWait.SpinUntil(Function() tablesSaved.TryAdd(insertTable, fileNameList))
            Else
                tablesSaved.Item(insertTable).Add(fileName)
            End If

        Catch ex As Exception
            hasError = True
            SyncLogger.LogSyncErrorRecord("Download - Failed to Save data for " + insertTable + " " + ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to Save data for " + insertTable + " " + ex.StackTrace)
            SpinWait.SpinUntil(Function() tablesFailed.TryAdd(insertTable))
        End Try
        Return hasError
    End Function

    ''' <summary>
    ''' Pages through a table by row range when its configuration sets ChunkAtDB. Each call asks the
    ''' service for rows fromRow to toRow at the given level and saves the reply as the next chunk
    ''' file. A page with fewer rows than requested is saved and ends the loop; an empty page ends
    ''' it without saving. With 1000 requested and 2300 rows: 1–1000, 1001–2000, then 2001–3000
    ''' returns 300 and stops, giving three files. With exactly 2000 rows the third page is empty
    ''' and only two files are saved.
    ''' </summary>
    Private Function GetDataInMultipleFetch(dataLevel As Byte, groupId As Integer,
                           insertTable As String, insertStoredProc As String,
                           requestedRows As Integer, tablesFailed As BlockingCollection(Of String),
                           tablesSaved As ConcurrentDictionary(Of String, List(Of String)), filePersister As FilePersister,
                               syncProxy As SyncProxyService) As Boolean
        Dim hasError As Boolean = False
        Dim fromRow As Integer = 1
        Dim toRow As Integer = requestedRows
        Dim data() As Byte = Nothing
        Dim processFurther As Boolean = True
        Dim chunkNr As Integer = 0
        ' hasError stops paging at the first fetch, decompress or save failure; the table is then
        ' in tablesFailed and gets no End marker, so it is never copied.
        While processFurther AndAlso Not hasError
            chunkNr += 1
            Try
                Select Case dataLevel
                    Case 0
                        data = syncProxy.GetClinicDataInChunk(SyncParameters.LapTopSyncId, groupId,
                                                            SyncParameters.downloadStatewide,
                                                            insertStoredProc, insertTable,
                                                            fromRow, toRow)
                    Case 1
                        data = syncProxy.GetLADataInChunk(SyncParameters.LapTopSyncId,
                                                          groupId, SyncParameters.LocalAgencyNumber,
                                                          SyncParameters.downloadStatewide,
                                                          insertStoredProc, insertTable,
                                                          fromRow, toRow)
                    Case Else
                        data = syncProxy.GetStateDataInChunk(SyncParameters.LapTopSyncId,
                                                        insertStoredProc, insertTable,
                                                        fromRow, toRow)
                End Select

            Catch ex As Exception
                hasError = True
                SyncLogger.LogSyncErrorRecord("Download - Failed to Get data for " + insertTable + " " + ex.Message)
                SyncLogger.LogSyncErrorRecord("Download - Failed to Get data for " + insertTable + " " + ex.StackTrace)
                SpinWait.SpinUntil(Function() tablesFailed.TryAdd(insertTable))
            End Try

            ' A failed fetch or a Nothing reply skips this block and reaches the statement that
            ' ends the loop.
            If data IsNot Nothing Then
                Dim tableDataCollection As DataSet = Nothing
                Try
                    Using gZipProvider As New Microsoft.ServiceModel.Samples.GZipCompression(Of DataSet)
                        tableDataCollection = gZipProvider.Decompress(data)
                    End Using
                    If tableDataCollection IsNot Nothing AndAlso Not tableDataCollection.Tables("SourceTable") Is Nothing Then
                        If tableDataCollection.Tables("SourceTable").Rows.Count > 0 Then
                            If tableDataCollection.Tables("SourceTable").Rows.Count < requestedRows Then
                                processFurther = False
                            Else
                                fromRow += requestedRows
                                toRow += requestedRows
                            End If
                            hasError = SaveDataInAFile(chunkNr, data, insertTable, tablesFailed, tablesSaved, filePersister)
                        Else
                            processFurther = False
                        End If
                    Else
                        processFurther = False
                    End If
                    ' Skips the statement after this block, which would end the loop; whether
                    ' another page is fetched then depends on processFurther and hasError as set
                    ' above.
                    Continue While
                Catch ex As Exception
                    hasError = True
                    SyncLogger.LogSyncErrorRecord("Download - Failed to continue to fetch data for " + insertTable + " " + ex.Message)
                    SyncLogger.LogSyncErrorRecord("Download - Failed to continue to fetch data for " + insertTable + " " + ex.StackTrace)
                    SpinWait.SpinUntil(Function() tablesFailed.TryAdd(insertTable))
                Finally
                    ' Cleared on each pass so that a later failed fetch cannot reuse the previous
                    ' page's bytes.
                    data = Nothing
                    If Not IsNothing(tableDataCollection) Then tableDataCollection = Nothing
                End Try
            End If
            processFurther = False
        End While

        ' A table whose first page was empty has no entry in tablesSaved and gets no marker, so it
        ' is only logged and nothing is copied for it.
        If Not hasError Then
            If tablesSaved.ContainsKey(insertTable) Then
                SyncLogger.LogSyncInfoRecord("Download - Downloaded and saved " + insertTable)
                tablesSaved.Item(insertTable).Add("End")
            Else
                SyncLogger.LogSyncInfoRecord("Download - No data loaded for " + insertTable + ". Please check the configuration for this table data.")
            End If
        End If
        Return hasError
    End Function

    ''' <summary>
    ''' Fetches a table whose data the service splits into chunks. The Find call returns a
    ''' DataInformation with TotalChunks, a CallID and, for a single chunk, the data itself. Zero
    ''' chunks is only logged. One chunk is saved directly from Data. More chunks are requested one
    ''' by one with the CallID, with the last one flagged. Each call sends a fresh Guid. Returns
    ''' True if any call or save failed.
    ''' </summary>
    Private Function FindAndGetData(dataLevel As Byte, groupId As Integer,
                           insertTable As String, insertStoredProc As String,
                           requestedRows As Integer, tablesFailed As BlockingCollection(Of String),
                           tablesSaved As ConcurrentDictionary(Of String, List(Of String)), filePersister As FilePersister,
                               syncProxy As SyncProxyService) As Boolean
        Dim hasError As Boolean = False
        Dim dataInfo As DataInformation = Nothing
        Try
            Select Case dataLevel
                Case 0
                    dataInfo = syncProxy.FindClinicData(SyncParameters.LapTopSyncId, groupId,
                                                        SyncParameters.downloadStatewide,
                                                        insertStoredProc, insertTable, requestedRows, Guid.NewGuid)
                Case 1
                    dataInfo = syncProxy.FindLAData(SyncParameters.LapTopSyncId,
                                                      groupId, SyncParameters.LocalAgencyNumber,
                                                      SyncParameters.downloadStatewide,
                                                      insertStoredProc, insertTable,
                                                      requestedRows, Guid.NewGuid)
                Case Else
                    dataInfo = syncProxy.FindStateData(SyncParameters.LapTopSyncId,
                                                  insertStoredProc, insertTable, requestedRows, Guid.NewGuid)
            End Select

        Catch ex As Exception
            hasError = True
            SyncLogger.LogSyncErrorRecord("Download - Failed to Find data for " + insertTable + " " + ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to Find data for " + insertTable + " " + ex.StackTrace)
            SpinWait.SpinUntil(Function() tablesFailed.TryAdd(insertTable))
        End Try

        If Not dataInfo Is Nothing Then
            Select Case dataInfo.TotalChunks
                Case 0
                    SyncLogger.LogSyncInfoRecord("Download - No data loaded for " + insertTable + ". Please check the configuration for this table data.")
                Case 1
                    hasError = SaveDataInAFile(1, dataInfo.Data, insertTable, tablesFailed, tablesSaved, filePersister)
                    If Not hasError Then
                        tablesSaved.Item(insertTable).Add("End")
                        SyncLogger.LogSyncInfoRecord("Download - Downloaded and saved " + insertTable)
                    End If
                Case Else
                    Dim j As Byte = 1
                    ' With TotalChunks 3, chunks 1, 2 and 3 are requested, and only chunk 3 is
                    ' sent with isLastChunk True; j advances only when a chunk has arrived.
                    While j <= dataInfo.TotalChunks AndAlso Not hasError
                        Dim isLastChunk As Boolean = False
                        If j = dataInfo.TotalChunks Then
                            isLastChunk = True
                        End If
                        Dim data() As Byte = Nothing
                        Try
                            Select Case dataLevel
                                Case 0
                                    data = syncProxy.GetClinicData(SyncParameters.LapTopSyncId, insertTable,
                                                                   dataInfo.CallID, j,
                                                                   isLastChunk, Guid.NewGuid)
                                Case 1
                                    data = syncProxy.GetLAData(SyncParameters.LapTopSyncId, insertTable,
                                                               dataInfo.CallID, j,
                                                               isLastChunk, Guid.NewGuid)
                                Case Else
                                    data = syncProxy.GetStateData(SyncParameters.LapTopSyncId, insertTable,
                                                              dataInfo.CallID, j,
                                                              isLastChunk, Guid.NewGuid)
                            End Select
                        Catch ex As Exception
                            hasError = True
                            SyncLogger.LogSyncErrorRecord("Download - Failed to Get data for " + insertTable + " " + ex.Message)
                            SyncLogger.LogSyncErrorRecord("Download - Failed to Get data for " + insertTable + " " + ex.StackTrace)
                            SpinWait.SpinUntil(Function() tablesFailed.TryAdd(insertTable))
                        End Try

                        If Not data Is Nothing Then
                            hasError = SaveDataInAFile(j, data, insertTable, tablesFailed, tablesSaved, filePersister)
                            data = Nothing
                            j += 1
                        End If
                    End While
                    ' After a failed chunk no marker is added, so the chunks already saved for
                    ' this table are not copied.
                    If Not hasError Then
                        tablesSaved.Item(insertTable).Add("End")
                        SyncLogger.LogSyncInfoRecord("Download - Downloaded and saved " + insertTable)
                    End If
            End Select
            dataInfo = Nothing
        End If
        Return hasError
    End Function

    ''' <summary>
    ''' Fetches every table listed in ds.Tables(0) for one level and returns True if any fetch
    ''' reported an error. Each row gives TableNm, OutputSPNm and RowsInChunkNr, and optionally
    ''' ChunkAtDB. Rows with ChunkAtDB True and a positive row count use row-range paging; the rest
    ''' use service-side chunks. With NoMaxConnection the tables are fetched one after another on
    ''' this thread; otherwise one task per table runs and all are awaited.
    ''' </summary>
    Private Function GetTableData(dataLevel As Byte, groupId As Integer, ds As DataSet, tablesFailed As BlockingCollection(Of String),
                                  tablesSaved As ConcurrentDictionary(Of String, List(Of String)),
                                  filePersister As FilePersister, syncProxy As SyncProxyService) As Boolean
        Dim result As Boolean = False
        Dim drc As DataRowCollection = ds.Tables(0).Rows
        result = False
        Dim itemCount As Integer = CInt(90 / drc.Count)
        If SyncParameters.NoMaxConnection Then
            Try
                For Each dr As DataRow In drc
                    ' An exception anywhere in this loop is logged and ends it, so the remaining
                    ' tables of the level are not fetched, and result keeps only what had been
                    ' gathered so far.
                    Dim tableName As String = dr.Item("TableNm")
                    Dim outputSPName As String = dr.Item("OutputSPNm")
                    Dim requestedRows As Integer = dr.Item("RowsInChunkNr")
                    Dim chunkAtDB As Boolean = False
                    If ds.Tables(0).Columns.Contains("ChunkAtDB") Then
                        chunkAtDB = dr.Item("ChunkAtDB")
                    End If
                    If chunkAtDB AndAlso requestedRows > 0 Then
                        result = GetDataInMultipleFetch(dataLevel, groupId, tableName, outputSPName, requestedRows, tablesFailed, tablesSaved, filePersister, syncProxy) Or result
                    Else
                        result = FindAndGetData(dataLevel, groupId, tableName, outputSPName, requestedRows, tablesFailed, tablesSaved, filePersister, syncProxy) Or result
                    End If
                Next
            Catch ex As Exception
                SyncLogger.LogSyncErrorRecord("Download - Failed to Get data " + ex.Message)
                SyncLogger.LogSyncErrorRecord("Download - Failed to Get data " + ex.StackTrace)
            End Try
        Else
            Dim taskList As List(Of Task(Of Boolean)) = New List(Of Task(Of Boolean))
            Try
                For Each dr As DataRow In drc
                    Dim tableName As String = dr.Item("TableNm")
                    Dim outputSPName As String = dr.Item("OutputSPNm")
                    Dim requestedRows As Integer = dr.Item("RowsInChunkNr")
                    Dim chunkAtDB As Boolean = False
                    If ds.Tables(0).Columns.Contains("ChunkAtDB") Then
                        chunkAtDB = dr.Item("ChunkAtDB")
                    End If
                    If chunkAtDB AndAlso requestedRows > 0 Then
                        ' tableName and the other values are declared inside the loop, so each
                        ' lambda captures its own values rather than those of the last row.
                        taskList.Add(Task(Of Boolean).Factory.StartNew(Function() GetDataInMultipleFetch(dataLevel, groupId, tableName, outputSPName, requestedRows, tablesFailed, tablesSaved, filePersister, syncProxy)))
                    Else
                        taskList.Add(Task(Of Boolean).Factory.StartNew(Function() FindAndGetData(dataLevel, groupId, tableName, outputSPName, requestedRows, tablesFailed, tablesSaved, filePersister, syncProxy)))
                    End If
                Next

                ' An exception in any task surfaces here as an AggregateException, after all tasks
                ' have ended.
                Task.WaitAll(taskList.ToArray())

                ' Result is read only after WaitAll, so it does not block; the first True is
                ' enough to report a warning.
                For Each gatheringTask As Task(Of Boolean) In taskList
                    If gatheringTask.Result Then
                        result = True
                        Exit For
                    End If
                Next
            Catch ex As AggregateException
                ' Each inner exception is logged. Because the predicate returns False for all of
                ' them, Handle throws a new AggregateException holding them, and that exception
                ' leaves this method.
                ex.Handle(Function(thisEx)
                              SyncLogger.LogSyncErrorRecord("Download - Failed to Get data " + thisEx.Message)
                              SyncLogger.LogSyncErrorRecord("Download - Failed to Get data " + thisEx.StackTrace)
                              Return False
                          End Function)
            Catch ex As Exception
                Throw
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Consumer side of InsertData, run on its own task over the shared open connection. In a loop
    ''' it takes any table whose list contains End, removes it from tablesSaved, reads and
    ''' decompresses its chunk files in order, merges them into one DataSet and bulk-copies its
    ''' SourceTable into WIC. It stops once EndFile.dat exists and no marked table remains. The loop
    ''' polls without pausing, and failures go to tablesFailed, which is uploadTablesFailed in
    ''' InsertData.
    ''' </summary>
    Private Function UploadSavedData(localWICConnection As SqlConnection, tablesFailed As BlockingCollection(Of String),
                                     tablesSaved As ConcurrentDictionary(Of String, List(Of String)),
                                   filePersister As FilePersister) As Boolean
        Dim dc As DataSet = Nothing
        Dim bulkCopyHasWarning As Boolean = False
        Dim processFurther As Boolean = True
        Try
            While processFurther
                ' Both conditions are needed. The end file alone does not stop the loop while
                ' finished tables are still queued, and an empty queue alone does not stop it
                ' while downloads may still add tables.
                If filePersister.CheckIfEndFileExists(SyncParameters.TempFilePath + "EndFile.dat") AndAlso Not tablesSaved.Values.Any(Function(saved) saved.Contains("End")) Then
                    processFurther = False
                Else
                    If tablesSaved.Count <> 0 Then
                        ' When nothing matches, FirstOrDefault returns a default KeyValuePair
                        ' whose Value is Nothing, which the next check treats as nothing ready
                        ' yet.
                        Dim element As KeyValuePair(Of String, List(Of String)) = tablesSaved.FirstOrDefault(Function(el) el.Value.Contains("End"))

                        If element.Value IsNot Nothing Then
                            Dim insertTable As String = element.Key
                            Dim chunks As New List(Of String)
                            ' The entry is removed before copying, so each table is picked up only
                            ' once; chunks receives the removed list.
                            tablesSaved.TryRemove(insertTable, chunks)

                            Dim i As Integer = 1
                            Try
                                For Each chunk As String In chunks
                                    ' The End marker is the last item in the list and is skipped;
                                    ' only the file paths are read.
                                    If Not chunk.Equals("end", StringComparison.CurrentCultureIgnoreCase) Then
                                        Dim data As Byte() = filePersister.ReadTableData(chunk)

                                        If Not data Is Nothing Then
                                            Dim tableDataCollection As DataSet = Nothing
                                            Using gZipProvider As New Microsoft.ServiceModel.Samples.GZipCompression(Of DataSet)
                                                tableDataCollection = gZipProvider.Decompress(data)
                                            End Using
                                            ' The first chunk's schema is cloned into a fresh dc
                                            ' for each table, then every chunk, the first
                                            ' included, is merged into it. Three chunk files of
                                            ' 1000, 1000 and 300 rows give one SourceTable holding
                                            ' the rows of all three.
                                            If i = 1 Then
                                                dc = New DataSet
                                                dc = tableDataCollection.Clone
                                            End If
                                            If dc IsNot Nothing Then
                                                dc.Merge(tableDataCollection)
                                            End If
                                            i += 1
                                        End If
                                    End If
                                Next
                                ' The flag is assigned per table, not ORed, so the value returned
                                ' is the outcome of the last table handled; InsertData takes its
                                ' warning from uploadTablesFailed instead.
                                bulkCopyHasWarning = BulkCopyDataset(dc, localWICConnection, insertTable, tablesFailed)
                            Catch ex As Exception
                                bulkCopyHasWarning = True
                                ' A read or decompress error skips the bulk copy for the whole
                                ' table.
                                tablesFailed.Add(insertTable)
                                SyncLogger.LogSyncErrorRecord("Download - Failed to read data for " + insertTable + " " + ex.Message)
                                SyncLogger.LogSyncErrorRecord("Download - Failed to read data for " + insertTable + " " + ex.StackTrace)
                            End Try
                        End If
                    End If
                End If
            End While
        Catch ex As Exception
            Throw
        End Try

        Return bulkCopyHasWarning
    End Function

    ''' <summary>
    ''' Bulk-copies the SourceTable of the merged DataSet into insertTable. KeepIdentity keeps the
    ''' identity values from the source, and the timeout is 1800 seconds, that is 30 minutes. On
    ''' error it returns True and records the table in tablesFailed. The SourceTable is removed from
    ''' the DataSet afterwards in either case. A Nothing DataSet returns False and nothing is
    ''' copied.
    ''' </summary>
    Private Function BulkCopyDataset(dataContainerDataSet As DataSet, localWICConnection As SqlConnection, insertTable As String, tablesFailed As BlockingCollection(Of String)) As Boolean
        Dim hasError As Boolean = False
        If dataContainerDataSet IsNot Nothing Then
            Dim transaction As SqlTransaction = Nothing
            ' transaction is Nothing, so the copy runs without an external transaction on the
            ' shared connection.
            Using bulkCopy As New SqlBulkCopy(localWICConnection, SqlBulkCopyOptions.KeepIdentity, transaction)
                Dim rowCount As Integer = 0
                If dataContainerDataSet.Tables("SourceTable") IsNot Nothing Then
                    rowCount = dataContainerDataSet.Tables("SourceTable").Rows.Count
                End If

                Try
                    bulkCopy.BulkCopyTimeout = 1800
                    bulkCopy.DestinationTableName = insertTable
                    bulkCopy.WriteToServer(dataContainerDataSet.Tables("SourceTable"))
                    bulkCopy.Close()
                    SyncLogger.LogSyncInfoRecord("Download - copied " + rowCount.ToString + " row(s) for " + insertTable)
                Catch ex As Exception
                    hasError = True
                    tablesFailed.Add(insertTable)
                    SyncLogger.LogSyncErrorRecord("Download - Failed to copy " + rowCount.ToString + " row(s) for " + insertTable + " " + ex.Message)
                    SyncLogger.LogSyncErrorRecord("Download - Failed to copy data for " + insertTable + " " + ex.StackTrace)
                End Try
            End Using
            dataContainerDataSet.Tables.Remove("SourceTable")
        End If
        Return hasError
    End Function
#End Region

#Region "Drop Audit Triggers"
    ''' <summary>
    ''' Executes DropAuditTriggers.sql as a single command without splitting on GO, so the script
    ''' must be one batch. It runs after the schema is loaded and before InsertData; errors are
    ''' logged and rethrown.
    ''' </summary>
    Private Sub DropAuditTriggers()
        Dim script As String = String.Empty
        SyncLogger.LogSyncInfoRecord("Download - Dropping Audit Triggers")
        Dim localWICConnection As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting())

        Try
            localWICConnection.Open()

            Using scriptStream As FileStream = File.OpenRead(SyncParameters.TempFilePath + "DatabaseScripts\DropAuditTriggers.sql")
                script = New StreamReader(scriptStream).ReadToEnd
            End Using


            Using command As SqlCommand = localWICConnection.CreateCommand()
                command.Connection = localWICConnection
                command.CommandText = script
                command.CommandType = CommandType.Text
                command.ExecuteNonQuery()
            End Using
            SyncLogger.LogSyncInfoRecord("Download - Dropped Audit Triggers")


        Catch ex As SqlException
            SyncLogger.LogSyncErrorRecord("Download - Failed to drop Audit Triggers. " + ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to drop Audit Triggers. " + ex.StackTrace)
            Throw
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Download - Failed to drop Audit Triggers. " + ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to drop Audit Triggers. " + ex.StackTrace)
            Throw
        Finally
            If localWICConnection IsNot Nothing Then
                localWICConnection.Close()
            End If
        End Try
    End Sub
#End Region

#Region "Disable Constraints"

    ''' <summary>
    ''' Runs DisableContrainst.sql from the unzipped scripts as one batch on the caller's already
    ''' open connection; the connection is neither opened nor closed here, and errors go straight up
    ''' to InsertData.
    ''' </summary>
    Private Sub DisableConstraints(localWICConnection As SqlConnection)
        Dim script As String = String.Empty

        Using scriptStream As FileStream = File.OpenRead(SyncParameters.TempFilePath + "DatabaseScripts\DisableContrainst.sql")
            script = New StreamReader(scriptStream).ReadToEnd
        End Using

        Using command As SqlCommand = localWICConnection.CreateCommand()
            command.Connection = localWICConnection
            command.CommandText = script
            command.CommandType = CommandType.Text
            command.ExecuteNonQuery()
        End Using
    End Sub
#End Region

#Region "Enable Constraints"
    ''' <summary>
    ''' Counterpart of DisableConstraints: it runs EnableConstraints.sql in the same way on the same
    ''' open connection.
    ''' </summary>
    Private Sub EnableConstraints(localWICConnection As SqlConnection)
        Dim script As String = String.Empty

        Using scriptStream As FileStream = File.OpenRead(SyncParameters.TempFilePath + "DatabaseScripts\EnableConstraints.sql")
            script = New StreamReader(scriptStream).ReadToEnd
        End Using

        Using command As SqlCommand = localWICConnection.CreateCommand()
            command.Connection = localWICConnection
            command.CommandText = script
            command.CommandType = CommandType.Text
            command.ExecuteNonQuery()
        End Using
    End Sub
#End Region

#Region "Reseed FFIDs"
    ' Read the forward facing Ids
    Private Sub ReadForwardFacingIds(ByRef familyStartNr As Integer,
                                     ByRef familyEndNr As Integer,
                                     ByRef familyReserveStartNr As Integer,
                                     ByRef familyReserveEndNr As Integer,
                                     ByRef memberStartNr As Integer,
                                     ByRef memberEndNr As Integer,
                                     ByRef memberReserveStartNr As Integer,
                                     ByRef memberReserveEndNr As Integer,
                                     ByRef errorStartNr As Integer,
                                     ByRef errorEndNr As Integer,
                                     ByRef errorReserveStartNr As Integer,
                                     ByRef errorReserveEndNr As Integer,
                                     ByRef FIStartNr As Integer,
                                     ByRef FIEndNr As Integer,
                                     ByRef FIReserveStartNr As Integer,
                                     ByRef FIReserveEndNr As Integer)
        ' Fills the sixteen ByRef values from the rows of dbo.ForwardFacingID, one group of four
        ' per Name. LastID gives the start, CurrentLimit the end, and NextStartPoint and NextLimit
        ' the reserve start and end, with NULL read as 0. Names other than the four checked are
        ' ignored. A group whose row is missing keeps the caller's values, which reseedFFIDs sets
        ' to 0.
        Dim wicLocalDbConnection As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting)
        ' read forward facing ids from the client database
        Try
            Dim da As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT * FROM dbo.ForwardFacingID", wicLocalDbConnection)
            da.CommandType = CommandType.Text
            wicLocalDbConnection.Open()
            Dim dr As SqlDataReader = da.ExecuteReader()
            Dim name As String
            Dim lastId, currentLimit, nextLimit, nextStartPoint As Integer
            If dr.HasRows Then
                While dr.Read()
                    name = dr("Name")
                    lastId = dr("LastID")
                    currentLimit = dr("CurrentLimit")
                    nextStartPoint = 0
                    If (Not dr("NextStartPoint").Equals(DBNull.Value)) Then
                        nextStartPoint = dr("NextStartPoint")
                    End If
                    nextLimit = 0
                    If (Not dr("NextLimit").Equals(DBNull.Value)) Then
                        ' When no exact match exists, the reader's column lookup falls back to a
                        ' case-insensitive one, so nextLimit finds the NextLimit column.
                        nextLimit = dr("nextLimit")
                    End If
                    If name = "AssignedFFErrorCollectionIDs" Then
                        errorStartNr = lastId
                        errorEndNr = currentLimit
                        errorReserveStartNr = nextStartPoint
                        errorReserveEndNr = nextLimit
                    ElseIf name = "AssignedFFMemberIDs" Then
                        memberStartNr = lastId
                        memberEndNr = currentLimit
                        memberReserveStartNr = nextStartPoint
                        memberReserveEndNr = nextLimit
                    ElseIf name = "FINr" Then
                        FIStartNr = lastId
                        FIEndNr = currentLimit
                        FIReserveStartNr = nextStartPoint
                        FIReserveEndNr = nextLimit
                    ElseIf name = "AssignedFFFamilyIDs" Then
                        familyStartNr = lastId
                        familyEndNr = currentLimit
                        familyReserveStartNr = nextStartPoint
                        familyReserveEndNr = nextLimit
                    End If
                End While
            End If
            dr.Close()
            da.Dispose()
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Download - Failed to read FFIDs " + ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to read FFIDs " + ex.StackTrace)
            Throw
        Finally
            If wicLocalDbConnection IsNot Nothing Then
                wicLocalDbConnection.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sends this laptop's FFID ranges to the service for a cross-check and replaces
    ''' ForwardFacingID with the ranges it returns. With forceReseed False the ranges are read from
    ''' the local table. With True they stay 0 and the OriginalFFIDs.txt backup is deleted, so a
    ''' later restoreFFIDs cannot put old ranges back over the new ones. Errors are logged and
    ''' rethrown.
    ''' </summary>
    Public Sub reseedFFIDs(forceReseed As Boolean)


        Dim wicLocalDbConnection As New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting)


        Try
            Dim errorStartNr, errorEndNr, memberStartNr, memberEndNr, familyStartNr, familyEndNr, FIStartNr, FIEndNr As Integer
            Dim errorReserveStartNr, errorReserveEndNr, memberReserveStartNr, memberReserveEndNr, familyReserveStartNr, familyReserveEndNr, FIReserveStartNr, FIReserveEndNr As Integer
            memberReserveEndNr = 0
            familyReserveEndNr = 0
            errorReserveEndNr = 0
            FIReserveEndNr = 0
            memberEndNr = 0
            familyEndNr = 0
            errorEndNr = 0
            FIEndNr = 0
            memberStartNr = 0
            familyStartNr = 0
            errorStartNr = 0
            FIStartNr = 0
            memberReserveStartNr = 0
            familyReserveStartNr = 0
            errorReserveStartNr = 0
            FIReserveStartNr = 0

            If forceReseed = False Then
                ReadForwardFacingIds(familyStartNr, familyEndNr, familyReserveStartNr, familyReserveEndNr, memberStartNr, memberEndNr, memberReserveStartNr, memberReserveEndNr, errorStartNr, errorEndNr, errorReserveStartNr, errorReserveEndNr, FIStartNr, FIEndNr, FIReserveStartNr, FIReserveEndNr)
            Else
                Dim originalFfidBackupFilePath As String = "OriginalFFIDs.txt"
                If IO.File.Exists(originalFfidBackupFilePath) Then
                    IO.File.Delete(originalFfidBackupFilePath)
                End If
            End If
            Dim syncProxy As New SyncProxyService
            Dim machineFromLaptop As String = SyncParameters.Machine
            Dim machine As String
            ' A non-blank machine name from the config replaces the laptop's own name, which is
            ' still sent alongside it.
            If String.IsNullOrWhiteSpace(SyncParameters.MachineFromConfig) Then
                machine = SyncParameters.Machine
            Else
                machine = SyncParameters.MachineFromConfig
            End If
            Dim laFromLaptop As Short = CShort(SyncParameters.LocalAgencyNumber)
            Dim clinicFromLaptop As Integer = SyncParameters.ClinicId
            ' Only a non-blank config environment that differs from the current one, ignoring
            ' case, counts as different: Test against TEST is not different, and a blank config
            ' value never is.
            Dim isDifferentEnvironment As Boolean = (Not String.IsNullOrWhiteSpace(SyncParameters.EnvironmentFromConfig) AndAlso Not SyncParameters.Environment.Equals(SyncParameters.EnvironmentFromConfig, StringComparison.CurrentCultureIgnoreCase))
            ' True when either the agency number or the clinic id differs from the config values;
            ' it is passed to the service but does not change the ranges here.
            Dim isDifferentLA = SyncParameters.LocalAgencyNumber <> SyncParameters.LocalAgencyNumberFromConfig OrElse SyncParameters.ClinicId <> SyncParameters.ClinicIdFromConfig
            Dim stfpId As Guid = SyncParameters.StfpId
            ' For a different environment all sixteen values are reset to 0, so the service
            ' receives zeros instead of the local ranges.
            If isDifferentEnvironment Then
                familyEndNr = 0
                familyReserveEndNr = 0
                errorEndNr = 0
                errorReserveEndNr = 0
                memberEndNr = 0
                memberReserveEndNr = 0
                FIEndNr = 0
                FIReserveEndNr = 0
                errorStartNr = 0
                memberStartNr = 0
                familyStartNr = 0
                FIStartNr = 0
                errorReserveStartNr = 0
                familyReserveStartNr = 0
                memberReserveStartNr = 0
                FIReserveStartNr = 0
            End If

            ' The reply is a gzip-compressed DataSet, unpacked just below.
            Dim data As Byte() = syncProxy.CrossCheckFFIDs(SyncParameters.LapTopSyncId, machineFromLaptop, machine, laFromLaptop, clinicFromLaptop,
                                                           isDifferentEnvironment, isDifferentLA,
                                                           familyStartNr, familyEndNr, familyReserveStartNr, familyReserveEndNr,
                                                           memberStartNr, memberEndNr, memberReserveStartNr, memberReserveEndNr,
                                                           errorStartNr, errorEndNr, errorReserveStartNr, errorReserveEndNr,
                                                           FIStartNr, FIEndNr, FIReserveStartNr, FIReserveEndNr, stfpId)
            Dim tableDataCollection As DataSet
            Using gZipProvider As New Microsoft.ServiceModel.Samples.GZipCompression(Of DataSet)
                tableDataCollection = gZipProvider.Decompress(data)
            End Using


            ' The existing rows are deleted only when the reply's first table has rows; otherwise
            ' the local ranges, restored or not, stay as they are and only an error line is
            ' logged. The rows written come from the reply table named ForwardFacingID.
            If Not tableDataCollection Is Nothing AndAlso tableDataCollection.Tables(0).Rows.Count > 0 Then
                ' Delete the existing FFIDs stored in the offline database
                Dim sql As String
                sql = "DELETE FROM ForwardFacingID"

                Dim cmd = New SqlCommand(sql, wicLocalDbConnection)
                cmd.CommandType = CommandType.Text
                wicLocalDbConnection.Open()

                cmd.ExecuteNonQuery()
                cmd.Dispose()
                ' Reseed the FFIDs
                Using bulkCopy As New SqlBulkCopy(wicLocalDbConnection)
                    Try
                        bulkCopy.DestinationTableName = "ForwardFacingID"
                        bulkCopy.WriteToServer(tableDataCollection.Tables("ForwardFacingID"))
                        bulkCopy.Close()
                        SyncLogger.LogSyncInfoRecord("Download - Reseeding of FFIDs is done")
                    Catch ex As Exception
                        Throw
                    End Try

                End Using
            Else
                SyncLogger.LogSyncErrorRecord("Download - Unable to reseed FFIDs, skipping Reseed ")
            End If
            ' After the copy, the ForwardFacingID table is removed from the reply DataSet.
            If Not tableDataCollection Is Nothing Then
                tableDataCollection.Tables.Remove("ForwardFacingID")
            End If
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Download - Failed to Reseed FFIDs " + ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to Reseed FFIDs " + ex.StackTrace)
            Throw
        Finally
            If wicLocalDbConnection IsNot Nothing Then
                wicLocalDbConnection.Close()
            End If
        End Try
    End Sub


#End Region

End Class
