' Holds the process-wide synchronization settings as shared fields and prepares the local SQL
' Server connection before a sync run. initializeParameters fills the fields from positional
' command-line arguments and the application config, and derives the file paths and the WIC
' instance name. CheckLocalMasterDatabase then tries a chain of master connections and may reset
' the sa login through TryResetSAPassword, recording the outcome in IncomingPassword and
' DefaultPasswordReset. CheckLocalWICDatabase reads those two flags to choose its connection
' string, so it must run after the master check. SetUploadDownloadWindowTime asks the sync proxy
' service for the download window and stores it.
Imports System.IO
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports Microsoft.ServiceModel.Samples
Imports System.Text
Imports System.Configuration

Public Class SyncParameters

    Public Shared AppVersionCode As String = "0.0.0.0"
    ''' <summary>
    ''' Starts as a fresh Guid; initializeParameters replaces it with the id returned by
    ''' SyncLogger.CreateSyncRecord, and the window-time request passes it to the proxy service.
    ''' </summary>
    Public Shared LapTopSyncId As Guid = Guid.NewGuid()

    Public Shared ActivationCode As String
    Public Shared FirstTimeSync As Boolean

    'Parameters from the config file
    Public Shared LocalAgencyNumber As Integer
    Public Shared UserId As String
    Public Shared StfpId As Guid
    Public Shared SessionId As Guid
    Public Shared NDTClinic As Guid
    Public Shared isNDTClinic As Boolean
    Public Shared AssemblyFileName As String
    Public Shared isEBTState As Boolean
    Public Shared isFarmersMarketState As Boolean
    Public Shared downloadStatewide As Boolean
    Public Shared Environment As String
    Public Shared Machine As String
    Public Shared DeliveryHost As String

    ''' <summary>
    ''' The *FromConfig values are not assigned in this class; the master and WIC checks pass the
    ''' agency and clinic values to SyncController when a sync settings file exists.
    ''' </summary>
    Public Shared LocalAgencyNumberFromConfig As Integer
    Public Shared ClinicIdFromConfig As Integer
    Public Shared EnvironmentFromConfig As String
    Public Shared MachineFromConfig As String

    ''' <summary>
    ''' initializeParameters does not assign this; SetUploadDownloadWindowTime sends whatever value
    ''' it holds when called.
    ''' </summary>
    Public Shared LapTopId As Guid
    Public Shared localWICConnectionString As String
    Public Shared localWICSAConnectionString As String
    Public Shared localMasterWinConnectionString As String
    Public Shared localMasterSAConnectionString As String
    Public Shared syncSettingsFile As String

    Public Shared TempFilePath As String
    Public Shared LogFilePath As String
    Public Shared LogFileName As String
    Public Shared FFIDBackupFIle As String
    Public Shared DatabaseBackupFile As String
    Public Shared DatabaseBackupFilePath As String

    Public Shared UploadStartTime As DateTime
    Public Shared UploadEndTime As DateTime
    Public Shared DownloadStartTime As DateTime
    Public Shared DownloadEndTime As DateTime

    Public Shared CreateNewSyncSettings As Boolean = False

    Public Shared NoMaxConnection As Boolean

    Public Shared SyncSettingsDelimiter As Object = ";"
    Public Shared NoWaitByPassScheduler As Boolean = False

    Public Shared DefaultPasswordReset As Boolean = False
    Public Shared IncomingPassword As Boolean = False

    Public Shared FFIDReason As String = String.Empty

    Public Shared ClinicId As Integer = 0
    Public Shared TempLapTopId As Guid = Guid.NewGuid()


    ''' <summary>
    ''' Filled by initializeParameters from the Initial Catalog value of localWICConnectionString.
    ''' </summary>
    Public Shared instanceName As String = String.Empty

    ''' <summary>
    ''' Set True only when the WIC check actually opens the WIC database, not when that database is
    ''' missing.
    ''' </summary>
    Public Shared LocalDBExists As Boolean = False
    Public Shared FinalReport As New StringBuilder


    ''' <summary>
    ''' Expects at least 12 positional arguments: agency number, user id, session Guid, clinic id,
    ''' NDT clinic Guid, assembly file name, EBT flag, farmers-market flag, laptop Guid,
    ''' statewide-download flag, environment and machine, plus an optional delivery host as the
    ''' 13th.
    ''' </summary>
    Public Shared Sub initializeParameters(ByVal args As String())
        Try

            If (args.Length >= 12) Then

                ' The laptop Guid in the ninth argument only identifies the sync record; it is not
                ' stored in LapTopId.
                Dim localLapTopId As Guid = New Guid(args(8))
                Dim localUserId As String = args(1)
                ' The sync record is created before any other logging here, and its id replaces
                ' the Guid that LapTopSyncId was initialised with.
                LapTopSyncId = SyncLogger.CreateSyncRecord(Nothing, localLapTopId, localUserId)
                SyncLogger.LogSyncInfoRecord("Created Synchronization Record")

                SyncLogger.LogSyncInfoRecord("Initializing Sync Parameters")

                'first value has to be the local agency number
                LocalAgencyNumber = CInt(args(0))

                SessionId = New Guid(args(2))
                ClinicId = CInt(args(3))
                NDTClinic = New Guid(args(4))
                ' isNDTClinic is True only when the fifth argument parses to a non-empty Guid.
                If Not NDTClinic.Equals(Nothing) AndAlso Not NDTClinic.Equals(Guid.Empty) Then
                    isNDTClinic = True
                Else
                    isNDTClinic = False
                End If
                AssemblyFileName = args(5)

                ' Convert.ToBoolean accepts only "True" or "False" in any letter case; any other
                ' text throws, and the outer Catch turns that into the generic initialization
                ' failure.
                isEBTState = Convert.ToBoolean(args(6))
                isFarmersMarketState = Convert.ToBoolean(args(7))
                downloadStatewide = Convert.ToBoolean(args(9))
                Environment = args(10)
                Machine = args(11)

                ' With exactly 12 arguments DeliveryHost becomes an empty string rather than
                ' staying Nothing.
                If args.Length >= 13 Then
                    DeliveryHost = args(12)
                Else
                    DeliveryHost = String.Empty
                End If


                SyncLogger.LogSyncInfoRecord("LA = " & LocalAgencyNumber.ToString() & ", Clinic = " & ClinicId.ToString())
            Else

                SyncLogger.LogSyncErrorRecord("Invalid Program Arguments, Existing Application (Args = " & args.ToString() & " )")
                ' Also raised for too few arguments; the outer Catch below logs it again and
                ' rethrows the same generic message.
                Throw New Exception("Failed to Initialize Application")

            End If

            ' These four AppSettings keys are read even if missing, in which case the fields are
            ' Nothing, and the instance-name parse below then fails.
            localWICConnectionString = ConfigurationManager.AppSettings("localWICConnectionString")
            localWICSAConnectionString = ConfigurationManager.AppSettings("localWICSAConnectionString")
            localMasterWinConnectionString = ConfigurationManager.AppSettings("localMasterWinConnectionString")
            localMasterSAConnectionString = ConfigurationManager.AppSettings("localMasterSAConnectionString")
            ' The sync settings file lives in the parent of the startup folder, while the temp,
            ' log and FFID backup paths sit under the startup folder itself.
            ' The folders are joined with the platform's separator: Mono's directory and
            ' file-existence calls do not map backslashes.
            syncSettingsFile = Path.Combine(Directory.GetParent(Windows.Forms.Application.StartupPath).ToString, ConfigurationManager.AppSettings("SyncSettingsFile"))
            TempFilePath = Path.Combine(Application.StartupPath, "SyncTemp") & Path.DirectorySeparatorChar
            LogFilePath = Path.Combine(Application.StartupPath, "SyncLog") & Path.DirectorySeparatorChar
            LogFileName = ConfigurationManager.AppSettings("LogFile")
            FFIDBackupFIle = Path.Combine(Application.StartupPath, ConfigurationManager.AppSettings("FFIDBackupFile"))
            ' The database backup folder sits at the root of the drive holding the startup folder,
            ' not under the startup folder.
            DatabaseBackupFilePath = Path.Combine(Path.GetPathRoot(Application.StartupPath), "TALMEBEX DBBackup") & Path.DirectorySeparatorChar
            DatabaseBackupFile = DatabaseBackupFilePath & ConfigurationManager.AppSettings("DBBackupFile")

            'instanceName
            Dim initCat As Int16 = InStr(localWICConnectionString, "Initial Catalog=") + 16
            ' npos is the length of the catalog value, so the value must be followed by a
            ' semicolon. Example: for "Initial Catalog=WIC;User ID=x", initCat is 1 + 16 = 17, the
            ' semicolon is found at 20, npos is 3 and Mid returns "WIC".
            Dim npos As Int16 = InStr(initCat, localWICConnectionString, ";") - initCat
            instanceName = Mid(localWICConnectionString, initCat, npos)

            SyncLogger.LogSyncInfoRecord("Initialized Sync Parameters")

        Catch ex As Exception
            ' Every failure in this method, including a bad Guid, a non-numeric id or the parse
            ' above, ends here and is replaced by the same generic exception, so the original
            ' message is not passed on.
            SyncLogger.LogSyncInfoRecord("Failed to Initialize Sync Parameters")
            Throw New Exception("Failed to Initialize Application")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True if the sa connection string already works, or if the sa password was changed
    ''' through the Windows-authenticated master connection; any other outcome returns False after
    ''' at most a message box.
    ''' </summary>
    Public Shared Function TryResetSAPassword() As Boolean
        Dim dbConnect As SqlConnection = Nothing
        Dim sysCommand As SqlCommand
        Dim DBConnectionMaster As SqlConnection = Nothing
        Dim result As Boolean = False
        Try
            dbConnect = New SqlConnection(localMasterSAConnectionString)
            dbConnect.Open()
            sysCommand = New SqlCommand("Use Master", dbConnect)
            sysCommand.ExecuteNonQuery()
            result = True
        Catch ex As SqlException
            Select Case ex.Number
                ' 18456 is SQL Server's login-failed error; SQL errors with any other number fall
                ' through this Select and leave result False.
                Case 18456 ' defaultpassword may be wrong, lets change password.
                    Try
                        DBConnectionMaster = New SqlConnection(localMasterWinConnectionString)
                        DBConnectionMaster.Open()
                        Dim strChangeSaPassword As String
                        strChangeSaPassword = "ALTER LOGIN sa WITH PASSWORD = 'SA_PASSWORD_PLACEHOLDER'"
                        Dim resetCmd As SqlCommand = New SqlCommand(strChangeSaPassword, DBConnectionMaster)
                        resetCmd.CommandType = CommandType.Text
                        ' ALTER LOGIN needs server-level rights on the Windows login, which is why
                        ' the permission failure is handled separately below.
                        resetCmd.ExecuteNonQuery()

                        'try connecting now with the default password
                        result = True
                    Catch ex2 As SqlException
                        Select Case ex2.Number
                            ' The message for this error code tells the user that a non-admin
                            ' Windows login could not reset the password.
                            Case 15151
                                MessageBox.Show("SA password is incorrect. Trying to reset the password to default failed." + vbNewLine + _
                                                "This is probably due to user logged into machine being non-admin could not reset the password" + vbNewLine + _
                                                "Please have a admin user to reset the SA password to default and try again.", "Initiating Synchronization...")
                            Case Else
                                MessageBox.Show("SA password is incorrect. Trying to reset the password to default failed wiht code - " + ex2.Number.ToString() + vbNewLine + _
                                                "Please have a admin user to reset the SA password to default and try again.", "Initiating Synchronization...")
                        End Select

                    Catch genEx2 As Exception
                        MessageBox.Show("Unable to reset SA password ", "Initiating Synchronization...")
                    Finally
                        ' Closes only the Windows-authenticated connection opened in this branch;
                        ' the first sa connection is closed by the outer Finally.
                        If DBConnectionMaster IsNot Nothing AndAlso DBConnectionMaster.State = ConnectionState.Open Then
                            DBConnectionMaster.Close()
                        End If
                    End Try
            End Select
        Catch genEx As Exception
            MessageBox.Show("Unable to check default SA password ", "Initiating Synchronization...")
        Finally
            If dbConnect IsNot Nothing AndAlso dbConnect.State = ConnectionState.Open Then
                dbConnect.Close()
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Opens master through up to three credential sources in turn: the settings-file or app-config
    ''' sa string, then the no-argument generated string, then an sa password reset. Returns True if
    ''' any of them succeeds.
    ''' </summary>
    Public Shared Function CheckLocalMasterDatabase() As Boolean
        Dim masterDatabaseExists As Boolean = False
        Dim dbConnectMaster As SqlConnection

        ' When a sync settings file exists, the connection string is built from the agency and
        ' clinic values rather than read from the app config.
        If SyncController.SyncSettingsFileExists() Then
            dbConnectMaster = New SqlConnection(SyncController.GetAutoGeneratedMasterConnectSting(LocalAgencyNumberFromConfig, ClinicIdFromConfig))
        Else
            dbConnectMaster = New SqlConnection(localMasterSAConnectionString)
        End If
        Try
            SyncLogger.LogSyncInfoRecord("Checking for database")
            dbConnectMaster.Open()
            Dim sysCommand As New SqlCommand("Use Master", dbConnectMaster)
            sysCommand.ExecuteNonQuery()
            masterDatabaseExists = True
            SyncLogger.LogSyncInfoRecord("Master database exists")
        Catch ex As SqlException
            ' Each error number here shows a message and leaves the result False, except 18456,
            ' which starts the fallback chain.
            Select Case ex.Number
                Case -1
                    MessageBox.Show("Please check if SQL Server express is installed and try again.", "Initiating Synchronization...")
                Case 2
                    MessageBox.Show("Please check SQL server service is running and try again.", "Initiating Synchronization...")
                Case 4060
                    MessageBox.Show("Database - Master does not exist. Please check and try again after reinstalling the SQL Server express.", "Initiating Synchronization...")
                Case 18452
                    MessageBox.Show("SQL Express was not installed in mixed mode. " & vbNewLine & _
                                    "Please reinstall the SQL Server Express in Mixed mode or " & vbNewLine & _
                                    "change the server authentication mode to mixed.", "Initiating Synchronization...")
                Case 18456
                    'try to access master database using default password 
                    'incase user already installed it properly. (new install)
                    Try
                        ' The failed connection is closed before the variable is reused, so the
                        ' Finally below only closes and disposes the last connection opened.
                        If dbConnectMaster IsNot Nothing Then
                            dbConnectMaster.Close()
                        End If
                        dbConnectMaster = New SqlConnection(SyncController.GetAutoGeneratedMasterConnectSting())
                        dbConnectMaster.Open()
                        Dim sysCommand As New SqlCommand("Use Master", dbConnectMaster)
                        sysCommand.ExecuteNonQuery()
                        masterDatabaseExists = True
                        ' Records that the no-argument generated credentials worked;
                        ' CheckLocalWICDatabase then uses the matching generated WIC string.
                        IncomingPassword = True
                        SyncLogger.LogSyncInfoRecord("Master database exists")
                    Catch ex2 As SqlException
                        Select Case ex2.Number
                            Case 18456
                                ' A second login failure falls back to resetting the sa password.
                                ' DefaultPasswordReset makes the WIC check use
                                ' localWICSAConnectionString instead of the generated string.
                                masterDatabaseExists = TryResetSAPassword()
                                DefaultPasswordReset = masterDatabaseExists
                            Case Else
                                MessageBox.Show("Checking for Master DB failed with code - " + ex2.Number.ToString(), "Initiating Synchronization...")
                        End Select

                    Catch genEx2 As Exception
                        SyncLogger.LogSyncErrorRecord("Failed to check local database exists or not")
                        Throw
                    End Try
                Case 18470
                    MessageBox.Show("SQL Login is disabled, please enable the login or reinstall the SQL Server express", "Initiating Synchronization...")
                Case Else
                    MessageBox.Show("Checking for Master DB failed with code - " + ex.Number.ToString(), "Initiating Synchronization...")
            End Select
        Catch genEx As Exception
            SyncLogger.LogSyncErrorRecord("Failed to check local database exists or not")
            Throw genEx
        Finally
            If dbConnectMaster IsNot Nothing Then
                dbConnectMaster.Close()
                dbConnectMaster.Dispose()
            End If
            ' Clearing all pools makes later opens in this process authenticate anew instead of
            ' reusing a pooled connection made with earlier credentials, which matters once the sa
            ' password may have changed.
            SqlConnection.ClearAllPools()
        End Try
        Return masterDatabaseExists
    End Function

    ''' <summary>
    ''' Despite its name, the return value means the check finished usably: it is True both when WIC
    ''' opens and when WIC is missing (a first-time sync), and False only after other SQL errors.
    ''' </summary>
    Public Shared Function CheckLocalWICDatabase() As Boolean
        Dim wicDatabaseExists As Boolean = False
        Dim dbConnect As SqlConnection
        ' The choice of credentials follows the flags set by CheckLocalMasterDatabase: generated
        ' default credentials first, then settings-file credentials unless the sa password was
        ' just reset, else the app-config sa string.
        If IncomingPassword Then
            ' go with defaultpassword
            dbConnect = New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting())
        Else
            If SyncController.SyncSettingsFileExists() AndAlso Not DefaultPasswordReset Then
                dbConnect = New SqlConnection(SyncController.GetAutoGeneratedWICConnectSting(LocalAgencyNumberFromConfig, ClinicIdFromConfig))
            Else
                dbConnect = New SqlConnection(localWICSAConnectionString)
            End If
        End If

        Try
            SyncLogger.LogSyncInfoRecord("Checking for WIC database")
            dbConnect.Open()
            Dim sysCommand As New SqlCommand("Use WIC", dbConnect)
            sysCommand.ExecuteNonQuery()
            FirstTimeSync = False
            SyncLogger.LogSyncInfoRecord("Local WIC database exists")
            LocalDBExists = True
            wicDatabaseExists = True
        Catch ex As SqlException
            Select Case ex.Number
                ' 4060 means the WIC database cannot be opened; it is treated as a first-time
                ' sync, so the check still returns True while LocalDBExists stays False.
                Case 4060
                    wicDatabaseExists = True
                    FirstTimeSync = True
                    SyncLogger.LogSyncErrorRecord("There is no offline WIC database.")
                Case Else
                    MessageBox.Show("Checking for WIC DB failed with code - " + ex.Number.ToString(), "Initiating Synchronization...")
            End Select
        Catch genEx As Exception
            SyncLogger.LogSyncErrorRecord("Failed to check WIC database exists or not")
            ' Non-SQL failures are logged and rethrown after the Finally block closes, disposes
            ' and clears the pools.
            Throw genEx
        Finally
            If dbConnect IsNot Nothing Then
                dbConnect.Close()
                dbConnect.Dispose()
            End If
            SqlConnection.ClearAllPools()
        End Try
        Return wicDatabaseExists
    End Function

    ''' <summary>
    ''' Only the download window is set from the reply; UploadStartTime and UploadEndTime are not
    ''' touched here.
    ''' </summary>
    Public Shared Sub SetUploadDownloadWindowTime()

        Dim dataByteResults() As Byte
        Dim dsUpDownTimewithoutNew As DataSet

        SyncLogger.LogSyncInfoRecord("Reading Upload Download Window Time")

        Dim hostDateTime As TALMEBEX.SyncProxyService.Services.SyncProxyService = New TALMEBEX.SyncProxyService.Services.SyncProxyService()
        ' The service returns the window as a compressed byte array, keyed by the sync record id
        ' and the laptop id.
        dataByteResults = hostDateTime.UpDownWindowTimeNew(LapTopSyncId, LapTopId)

        Using proxy As GZipCompression(Of DataSet) = New GZipCompression(Of DataSet)()
            ' The reply is decompressed back into a DataSet; the proxy object is disposed as soon
            ' as this is done.
            dsUpDownTimewithoutNew = proxy.Decompress(dataByteResults)
        End Using

        If dsUpDownTimewithoutNew IsNot Nothing Then
            ' An empty first table leaves both download times unchanged; the first table must
            ' exist, because Tables(0) is read directly.
            If dsUpDownTimewithoutNew.Tables(0).Rows.Count > 0 Then
                Dim result As DataRow = dsUpDownTimewithoutNew.Tables(0).Rows(0)
                ' CDate converts the startTime and endTime columns of the first row only; any
                ' further rows are ignored.
                DownloadStartTime = CDate(result("startTime"))
                DownloadEndTime = CDate(result("endTime"))
            End If
        End If

        SyncLogger.LogSyncInfoRecord("Upload Download Window Time Complete")

    End Sub

End Class
