' Starts the laptop synchronization client and decides, from an encrypted local settings file and
' a server check of the activation code, whether to run first-time setup, reinitialize, or go
' straight to replication. Main holds a named mutex for the whole session, fills SyncParameters
' from the arguments, then reads the settings file and compares the stored agency and clinic with
' the current ones. Validation calls the proxy service, stores the returned laptop id, and may
' reset the local SQL Server sa password to one derived from agency and clinic. The settings file
' is written from SyncParameters only after validation and any password reset succeed, so the
' stored agency and clinic always describe the password currently in force.
Imports System.IO
Imports System.Threading
Imports TALMEBEX.SyncProxyService.Services

Public Class SyncController

    ''' <summary>
    ''' Main is the entry point. The mutex is held until Application.Run returns, so the whole form
    ''' session counts as the running instance.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main(ByVal args As String())
        Try
            Dim createdNew As Boolean

            ' The mutex is named after the process name, so a second process with the same
            ' executable name gets createdNew = False and only sees the message box.
            Using appMutex As New System.Threading.Mutex(True, System.Diagnostics.Process.GetCurrentProcess.ProcessName, createdNew)

                If createdNew Then

                    ' Command-line arguments must be applied before anything else, because every
                    ' later step reads SyncParameters, including the settings file path.
                    SyncParameters.initializeParameters(args)

                    ' A missing settings file means the laptop was never activated, so setup runs
                    ' without reinitialization.
                    If NeedsInitialization() Then

                        ' Both local databases must pass their checks before any form starts; if
                        ' either fails, Main simply ends.
                        If SyncParameters.CheckLocalMasterDatabase AndAlso SyncParameters.CheckLocalWICDatabase Then
                            Application.Run(New LaptopInitialization(False))
                        End If
                    Else
                        ' This fills the FromConfig agency and clinic values that the comparison
                        ' below uses. An agency value of 0 from the file is ignored, but any
                        ' clinic difference triggers reinitialization.
                        ReadSyncSettingsFile()

                        'TFS 2342 local agency or clinic changed at laptop level
                        If (SyncParameters.LocalAgencyNumberFromConfig <> 0 AndAlso SyncParameters.LocalAgencyNumber <> SyncParameters.LocalAgencyNumberFromConfig) OrElse (SyncParameters.ClinicIdFromConfig <> SyncParameters.ClinicId) Then
                            If (SyncParameters.CheckLocalMasterDatabase AndAlso SyncParameters.CheckLocalWICDatabase) Then
                                SyncLogger.LogSyncInfoRecord("Reinitializing Laptop for new Local Agency/clinic.")
                                Application.Run(New LaptopInitialization(True))
                            End If

                        Else
                            If SyncParameters.CheckLocalMasterDatabase AndAlso SyncParameters.CheckLocalWICDatabase Then

                                ' The activation code comes from the settings file just read, and
                                ' the server is asked whether it is still valid for the current
                                ' agency and clinic.
                                Dim status As Byte = RevalidateLaptop(SyncParameters.ActivationCode)

                                If status = LaptopDataStatusCode.LaptopValid Then
                                    ' The file is rewritten with the current parameters, for
                                    ' example adding the environment and machine fields to an
                                    ' older file that has only four.
                                    RecreateSyncSettingsFile()

                                    ' With DefaultPasswordReset set, sa is moved from the
                                    ' configured connection's password to the derived one before
                                    ' replication opens any connection.
                                    If SyncParameters.DefaultPasswordReset Then
                                        InitializeLocalDatabase(SyncParameters.localMasterSAConnectionString)
                                    End If

                                    Application.Run(New WICReplication)
                                    ' Return skips the reinitialization path below once
                                    ' replication has finished.
                                    Return
                                End If

                                ' The flag is set by ReadSyncSettingsFile when the file had fewer
                                ' than six fields.
                                If SyncParameters.CreateNewSyncSettings Then
                                    RecreateSyncSettingsFile()
                                End If

                                SyncLogger.LogSyncInfoRecord("Reinitializing Laptop for new activation key.")
                                ' The server's status code is passed to the initialization form so
                                ' it can act on the specific failure.
                                Application.Run(New LaptopInitialization(True, status))

                            End If

                        End If

                    End If
                Else
                    ' The message notes that a second environment on the same computer counts as
                    ' another instance, because the mutex name is the same.
                    MessageBox.Show("There is already an instance of the Synchronization running on this computer." & vbCrLf & "Please note that the system considers synchronization started in other environments on the same computer as a second instance.", "Synchronization", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If

            End Using

        Catch ex As Exception
            'Log exception 
            SyncLogger.LogSyncErrorRecord("An Error Occurred, Terminating Application. " & ex.Message)
            ' The stack trace is logged separately so the message and the trace each become their
            ' own record in the buffer and on the server.
            SyncLogger.LogSyncErrorRecord("An Error Occurred, Terminating Application. " & ex.StackTrace)
            MessageBox.Show("An Error Occurred, Terminating Application.")
            ' This writes the in-memory log to disk, since the remote logging may have failed.
            SyncLogger.SaveLogToFile()
        End Try

    End Sub

    Public Shared Function NeedsInitialization() As Boolean

        If Not SyncSettingsFileExists() Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function SyncSettingsFileExists() As Boolean

        Return File.Exists(SyncParameters.syncSettingsFile)

    End Function

    ''' <summary>
    ''' This validates an activation code entered on the initialization form. On success it stores
    ''' the code and laptop id, resets the sa password when needed, writes the settings file, and
    ''' swaps the form for WICReplication. It returns the server status, or InvalidActivationCode
    ''' when the service returns Nothing.
    ''' </summary>
    Public Shared Function ValidateLaptop(ByVal activationCode As String, ByVal initForm As LaptopInitialization, ByVal reinitialize As Boolean) As Byte

        Dim status As Byte = LaptopDataStatusCode.InvalidActivationCode

        Try
            Dim laptopData As TALMEBEX.Services.Synchronization.BusinessObjects.LaptopData = (New TALMEBEX.SyncProxyService.Services.SyncProxyService).ValidateLaptopNew(SyncParameters.LapTopSyncId, activationCode, SyncParameters.LocalAgencyNumber, SyncParameters.ClinicId, SyncParameters.isNDTClinic)

            ' Any non-valid status, including a Nothing result, shows the help-desk message. Only
            ' a non-Nothing result replaces the default status.
            If laptopData Is Nothing OrElse laptopData.StatusCode <> LaptopDataStatusCode.LaptopValid Then
                If laptopData IsNot Nothing AndAlso laptopData.StatusCode <> LaptopDataStatusCode.LaptopValid Then
                    status = laptopData.StatusCode
                End If
                SyncLogger.LogSyncErrorRecord("Laptop validation failed")
                MessageBox.Show("Validation failed. Please contact help desk for another key.")

            Else
                status = laptopData.StatusCode

                SyncLogger.LogSyncInfoRecord("Successfully validated the Laptop")

                SyncParameters.ActivationCode = activationCode
                SyncParameters.LapTopId = laptopData.LaptopID
                ' This runs after LapTopId is set, presumably so the window time is computed for
                ' the validated laptop.
                SyncParameters.SetUploadDownloadWindowTime()

                ' On reinitialization, the current sa password was derived from the agency and
                ' clinic stored in the settings file, not from the new ones.
                If reinitialize Then

                    Dim sqlConnectionString As String
                    ' INC0036726  -  Issue -
                    ' If reinitialize, get from the config file if the DefaultPasswordReset is set to 0, to update the password to auto-generated. Else reset password. 
                    If (SyncParameters.DefaultPasswordReset = True) Then
                        sqlConnectionString = SyncParameters.localMasterSAConnectionString
                    Else
                        ' For example, if the file holds agency 12 and clinic 3 while the laptop
                        ' is now configured for clinic 4, the connection uses the password from
                        ' "123" and InitializeLocalDatabase then sets it from "124".
                        sqlConnectionString = SyncController.GetAutoGeneratedMasterConnectSting(SyncParameters.LocalAgencyNumberFromConfig, SyncParameters.ClinicIdFromConfig)
                    End If

                    ' IncomingPassword skips the reset, leaving the sa password as it is.
                    If Not SyncParameters.IncomingPassword Then
                        InitializeLocalDatabase(sqlConnectionString)
                    End If

                    ' The file is rewritten only after the reset succeeds. If the reset throws,
                    ' the old agency and clinic stay on disk and still match the unchanged
                    ' password.
                    RecreateSyncSettingsFile()

                Else

                    If Not SyncParameters.IncomingPassword Then
                        InitializeLocalDatabase(SyncParameters.localMasterSAConnectionString)
                    End If

                    ' On first setup, CreateSyncSettingsFile overwrites or creates the file
                    ' directly, since none is expected to exist.
                    CreateSyncSettingsFile()

                End If

                ' The initialization form is hidden rather than closed, and replication is shown
                ' as a separate form.
                initForm.Hide()    'TFS 3032
                Dim startupForm As New WICReplication
                startupForm.Show()

            End If


        Catch ex As Exception
            Throw
        End Try

        Return status

    End Function

    ''' <summary>
    ''' This connects with the given connection string and sets sa to the password derived from the
    ''' current agency and clinic. Failures are logged with the SQL error number when available and
    ''' rethrown to the caller.
    ''' </summary>
    Private Shared Sub InitializeLocalDatabase(ByVal connectionString As String)

        Dim sqlConnect As SqlClient.SqlConnection = New SqlClient.SqlConnection(connectionString)
        Try
            SyncLogger.LogSyncInfoRecord("Resetting sa password for local database")
            sqlConnect.Open()
            ' Single quotes are doubled so the generated password stays inside the T-SQL string
            ' literal.
            Dim resetSaPasswordSQL As String = "ALTER LOGIN sa WITH PASSWORD = '" & GetAutoGeneratedPassword().Replace("'", "''") & "'"

            Dim sqlCommand = New SqlClient.SqlCommand(resetSaPasswordSQL, sqlConnect)
            sqlCommand.CommandType = CommandType.Text
            sqlCommand.ExecuteNonQuery()

            SyncLogger.LogSyncInfoRecord("Reset sa password for local database successful")
        Catch seex As SqlClient.SqlException
            SyncLogger.LogSyncInfoRecord("Failed to change sa password for local database with code - " & seex.Number.ToString())
            Throw
        Catch ex As Exception
            SyncLogger.LogSyncInfoRecord("Failed to change sa password for local database")
            Throw
        Finally
            ' The connection is closed on both success and failure paths.
            If sqlConnect IsNot Nothing Then
                sqlConnect.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This is the silent counterpart of ValidateLaptop, used at startup. It shows no UI and writes
    ''' no files; it updates only LapTopId and the window time, and returns the server status for
    ''' Main to branch on.
    ''' </summary>
    Public Shared Function RevalidateLaptop(ByVal activationCode As String) As Byte

        Dim status As Byte = LaptopDataStatusCode.InvalidActivationCode

        Try
            Dim laptopData As TALMEBEX.Services.Synchronization.BusinessObjects.LaptopData = (New TALMEBEX.SyncProxyService.Services.SyncProxyService).ValidateLaptopNew(SyncParameters.LapTopSyncId, activationCode, SyncParameters.LocalAgencyNumber, SyncParameters.ClinicId, SyncParameters.isNDTClinic)

            If laptopData Is Nothing OrElse laptopData.StatusCode <> LaptopDataStatusCode.LaptopValid Then
                If laptopData IsNot Nothing AndAlso laptopData.StatusCode <> LaptopDataStatusCode.LaptopValid Then
                    status = laptopData.StatusCode
                End If
            Else
                status = laptopData.StatusCode
                SyncLogger.LogSyncInfoRecord("Successfully revalidated the Laptop")

                SyncParameters.LapTopId = laptopData.LaptopID
                SyncParameters.SetUploadDownloadWindowTime()

            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return status

    End Function

    ''' <summary>
    ''' Six fields are joined in a fixed order: activation code, app version, agency, clinic,
    ''' environment and machine. ReadSyncSettingsFile reads them back by these positions, so the
    ''' order must not change.
    ''' </summary>
    Private Shared Sub GenerateSyncSettings()
        Dim syncSettings As String = SyncParameters.ActivationCode & SyncParameters.SyncSettingsDelimiter & SyncParameters.AppVersionCode & SyncParameters.SyncSettingsDelimiter & SyncParameters.LocalAgencyNumber.ToString() & SyncParameters.SyncSettingsDelimiter & SyncParameters.ClinicId.ToString() & SyncParameters.SyncSettingsDelimiter & SyncParameters.Environment & SyncParameters.SyncSettingsDelimiter & SyncParameters.Machine
        EncryptAndWriteFile(syncSettings, SyncParameters.syncSettingsFile)
    End Sub

    ''' <summary>
    ''' FileMode.Create in EncryptAndWriteFile replaces any existing file. Failures are logged and
    ''' rethrown.
    ''' </summary>
    Public Shared Sub CreateSyncSettingsFile()

        SyncLogger.LogSyncInfoRecord("Generating Sync Settings")

        Try
            GenerateSyncSettings()
            SyncLogger.LogSyncInfoRecord("Generated Sync Settings")
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Failed to Generate Sync Settings")
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' The existing file is deleted before regeneration, so a failure during regeneration leaves no
    ''' settings file. The next start then goes through first-time setup.
    ''' </summary>
    Public Shared Sub RecreateSyncSettingsFile()

        SyncLogger.LogSyncInfoRecord("Regenerating Sync Settings")
        Try
            If File.Exists(SyncParameters.syncSettingsFile) Then
                File.Delete(SyncParameters.syncSettingsFile)
            End If

            GenerateSyncSettings()
            SyncLogger.LogSyncInfoRecord("Regenerated Sync Settings")
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Failed to Regenerate Sync Settings")
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' The reader tolerates older, shorter files: 2 fields give only code and version, and 4 also
    ''' give agency and clinic. Fewer than 6 fields sets CreateNewSyncSettings so Main rewrites the
    ''' file. Fewer than 2 leaves all values untouched.
    ''' </summary>
    Public Shared Sub ReadSyncSettingsFile()

        SyncLogger.LogSyncInfoRecord("Reading Sync Settings")

        Try

            ' Decryption must reverse CryptTool.Encrypt as used by EncryptAndWriteFile.
            Dim syncSettings() As String = ReadAndDecryptFile(SyncParameters.syncSettingsFile).Split(";"c)

            If syncSettings.Length >= 2 Then

                SyncParameters.ActivationCode = syncSettings(0)
                SyncParameters.AppVersionCode = syncSettings(1)

                If syncSettings.Length >= 4 Then


                    ' A non-numeric agency or clinic field throws and is reported as a generic
                    ' read failure.
                    SyncParameters.LocalAgencyNumberFromConfig = Convert.ToInt32(syncSettings(2).Trim())
                    SyncParameters.ClinicIdFromConfig = Convert.ToInt32(syncSettings(3).Trim())

                    If syncSettings.Length >= 6 Then
                        SyncParameters.EnvironmentFromConfig = syncSettings(4)
                        SyncParameters.MachineFromConfig = syncSettings(5)
                    Else
                        SyncParameters.CreateNewSyncSettings = True
                    End If
                Else
                    SyncParameters.CreateNewSyncSettings = True
                End If

            End If
            SyncLogger.LogSyncInfoRecord("Successfully read Sync Settings")
        Catch ex As Exception
            SyncLogger.LogSyncInfoRecord("Failed to read Sync Settings")
            ' The original exception is replaced, so callers see only this message. Main's handler
            ' then logs it and ends the application.
            Throw New Exception("Failed to read Sync Settings")

        End Try
    End Sub

    ''' <summary>
    ''' FileMode.Open throws when the file is missing, and the exception propagates after the reader
    ''' and stream are closed.
    ''' </summary>
    Public Shared Function ReadAndDecryptFile(ByVal filepath As String) As String

        Dim readStream As FileStream = Nothing
        Dim reader As StreamReader = Nothing

        Dim decryptedSyncSettings As String = ""
        Dim encryptTool As New CryptTool
        Try
            readStream = New FileStream(filepath, FileMode.Open)

            If readStream IsNot Nothing Then

                reader = New StreamReader(readStream)
                Dim encryptedSyncSettings As String = reader.ReadToEnd()
                decryptedSyncSettings = encryptTool.Decrypt(encryptedSyncSettings)

            End If

        Catch ex As Exception
            Throw ex
        Finally
            If reader IsNot Nothing Then
                reader.Close()
            End If
            If readStream IsNot Nothing Then
                readStream.Close()
            End If
        End Try

        Return decryptedSyncSettings

    End Function

    ''' <summary>
    ''' The writer is closed before the stream so that its buffered encrypted text is flushed to
    ''' disk.
    ''' </summary>
    Public Shared Function EncryptAndWriteFile(ByVal fileText As String, ByVal filepath As String) As Boolean

        Dim success As Boolean = False
        Dim writeStream As FileStream = Nothing
        Dim writer As StreamWriter = Nothing
        Dim encryptTool As New CryptTool

        Try

            writeStream = New FileStream(filepath, FileMode.Create)

            If writeStream IsNot Nothing Then

                writer = New StreamWriter(writeStream)
                writer.Write(encryptTool.Encrypt(fileText))
                success = True
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If writer IsNot Nothing Then
                writer.Close()
            End If
            If writeStream IsNot Nothing Then
                writeStream.Close()
            End If
        End Try

        Return success

    End Function

    ''' <summary>
    ''' This targets the local SQL Express master database as SA, with the password derived from the
    ''' current agency and clinic.
    ''' </summary>
    Public Shared Function GetAutoGeneratedMasterConnectSting() As String

        Return "Data Source=.\sqlexpress;Initial Catalog=master;user id=SA;password=" & GetAutoGeneratedPassword()

    End Function

    ''' <summary>
    ''' This overload takes explicit values so a connection can use a password derived from an
    ''' earlier agency and clinic.
    ''' </summary>
    Public Shared Function GetAutoGeneratedMasterConnectSting(ByVal laID As Integer, ByVal clinicID As Integer) As String

        Return "Data Source=.\sqlexpress;Initial Catalog=master;user id=SA;password=" & GetAutoGeneratedPassword(laID, clinicID)

    End Function

    Public Shared Function GetAutoGeneratedWICConnectSting() As String

        Return "Data Source=.\sqlexpress;Initial Catalog=WIC;user id=SA;password=" & GetAutoGeneratedPassword()

    End Function

    ''' <summary>
    ''' GetAutoGeneratedWICConnectSting
    ''' </summary>
    ''' <remarks>CHANGE #15</remarks>
    Public Shared Function GetAutoGeneratedWICConnectSting(ByVal serverName As String, ByVal intialCatalog As String)

        If Not serverName Is Nothing And Not intialCatalog Is Nothing Then
            Return "Data Source=" & serverName & "\sqlexpress;" & intialCatalog & ";user id=SA;password=" & GetAutoGeneratedPassword()
        Else
            Return "Data Source=.\sqlexpress;Initial Catalog=WIC;user id=SA;password=" & GetAutoGeneratedPassword()
        End If

    End Function

    Public Shared Function GetAutoGeneratedWICConnectSting(ByVal laID As Integer, ByVal clinicID As Integer) As String

        Return "Data Source=.\sqlexpress;Initial Catalog=WIC;user id=SA;password=" & GetAutoGeneratedPassword(laID, clinicID)

    End Function


    ''' <summary>
    ''' The passphrase is the agency number, with the clinic id appended when it is nonzero. For
    ''' example, agency 12 and clinic 0 give "12", while clinic 3 gives "123".
    ''' </summary>
    Public Shared Function GetAutoGeneratedPassword() As String

        Dim saPassword As String = String.Empty
        Try
            ' INC0036385 - Adjust parameters depending on clinicId. If clinicId is 0, does not have clinic; else, yes has clinic
            Dim passPharse As String = SyncParameters.LocalAgencyNumber.ToString()
            If SyncParameters.ClinicId <> 0 Then
                passPharse = SyncParameters.LocalAgencyNumber.ToString() & SyncParameters.ClinicId.ToString()
            End If

            Dim encryptTool As New CryptTool            'SEP20
            ' Mid keeps at most the first 121 characters of the CryptTool output.
            saPassword = Mid(encryptTool.Encryptpwd(passPharse), 1, 121)
        Catch ex As Exception
            SyncLogger.LogSyncInfoRecord("Failed to Generate SA Password")
            Throw ex
        End Try

        Return saPassword
    End Function

    ''' <summary>
    ''' This is the same derivation as the parameterless overload, but it uses the given agency and
    ''' clinic instead of the current SyncParameters.
    ''' </summary>
    Public Shared Function GetAutoGeneratedPassword(ByVal laID As Integer, clinicID As Integer) As String

        Dim saPassword As String = ""
        Try


            Dim passPharse As String = laID.ToString()
            If clinicID <> 0 Then
                passPharse = laID.ToString() & clinicID.ToString()
            End If

            Dim encryptTool As New CryptTool            'SEP20
            saPassword = Mid(encryptTool.Encryptpwd(passPharse), 1, 121)
        Catch ex As Exception
            SyncLogger.LogSyncInfoRecord("Failed to Generate SA Password")
            Throw ex
        End Try

        Return saPassword
    End Function


End Class
