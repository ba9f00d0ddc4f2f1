Imports System.Configuration

''' <summary>
''' Turns a zipped application package from the sync service into a ClickOnce deployment on a share
''' named after this machine. DeployApplication is the entry point and runs the private steps in a
''' fixed order, each building paths from the fields below and from latestAppVersion.
''' </summary>
Public Class DownloadApplication
    ''' <summary>
    ''' These file names are matched exactly against paths inside the unzipped version folder.
    ''' RenameApplicationFiles moves or deletes files with these names so they stay out of the
    ''' versioned application manifest.
    ''' </summary>
    Dim _mageExeFileName As String = "mage.exe"
    Dim _publishFileName As String = "Publish.htm"
    Dim _TransformXSLTFileName As String = "Transform.xslt"
    Dim _clickOnceKeyFileName As String = "ClickOnceDeployment_TemporaryKey.pfx"
    Dim _PresentationCoreFileName As String = "PresentationCore.dll"
    Dim _systemDataFileName As String = "System.Data.dll"
    Dim _systemPrintingFileName As String = "System.Printing.dll"
    ''' <summary>
    ''' Read from app settings in New. A missing key leaves Nothing, which concatenates as an empty
    ''' string in the paths built from it.
    ''' </summary>
    Dim _zipFileName As String
    Dim _version As String
    Dim _appName As String
    Dim _tempFolder As String
    Dim _unzipPath As String
    Dim _shareDirName As String
    Dim _applicationDestinationDirectory As String

    Dim _wicReplication As WICReplication
    ''' <summary>
    ''' Set only by CheckForNewAppVersion. Every later step uses it both as the name of the version
    ''' subfolder under Application and as the manifest version, so DeployApplication must run the
    ''' check first.
    ''' </summary>
    Dim latestAppVersion As String

    Public Sub New()
        _zipFileName = ConfigurationManager.AppSettings("ZipFileName")
        _version = ConfigurationManager.AppSettings("Version")
        _appName = ConfigurationManager.AppSettings("AppName")
        _tempFolder = "c:\temp\"
        ' The unzip tree lives under the temp folder, so CleanUpOldFiles can clear both the zip
        ' and the extracted files from one place.
        _unzipPath = _tempFolder & "TalmebexFiles\"

        _shareDirName = "TALMEBEXApp"
        ' UNC path to a share on this machine; for example, machine PC01 gives
        ' \\PC01\TALMEBEXApp\. It is both the copy target and the codebase written into the
        ' deployment manifest.
        _applicationDestinationDirectory = "\\" & Environment.MachineName & "\" & _shareDirName & "\"
    End Sub

    Private Function CheckForNewAppExistence() As Boolean
        ' Returns True only when the version folder already exists on the share. Otherwise the
        ' function value is never assigned and stays at its default of False.
        If System.IO.Directory.Exists(_applicationDestinationDirectory & latestAppVersion & "\") Then
            CheckForNewAppExistence = True
            SyncLogger.LogSyncInfoRecord("Download - New Application Version already exists")
        End If
    End Function

    Public Sub DeployApplication(ByRef objectWicReplication As WICReplication)
        _wicReplication = objectWicReplication
        Try
            If CheckForNewAppVersion() Then
                SyncLogger.LogSyncInfoRecord("Download - Starting Application Deployment")
                If Not CheckForNewAppExistence() Then
                    ' Progress goes -1, 30, 60, 90 across the steps, and the step order matters.
                    ' Config edits need the unzipped .deploy file, and renaming must put mage.exe
                    ' and the key into the Application root before signing. Signing must finish
                    ' before files are copied to the share.
                    _wicReplication.UpdateProgressUI(-1)
                    CleanUpOldFiles()
                    DownloadAppFile()
                    UnzipTalmebexFiles()
                    _wicReplication.UpdateProgressUI(30)
                    UpdateApplicationConfigFile()
                    RenameApplicationFiles()
                    _wicReplication.UpdateProgressUI(60)
                    UpdateApplicationCodebase()
                    signManifest()
                    CopyApplicationFiles()
                    DeployPublishHtm()
                    ' The second cleanup removes the zip and the unzip tree once everything has
                    ' been copied to the share.
                    CleanUpOldFiles()
                    _wicReplication.UpdateProgressUI(90)
                End If
                ' Runs even when the version folder already existed, so the recorded version
                ' catches up with the server and the next check reports no new version.
                SyncParameters.AppVersionCode = latestAppVersion
                SyncController.RecreateSyncSettingsFile()
                SyncLogger.LogSyncInfoRecord("Download - Completed Application Deployment")
            End If
        Catch ex As Exception
            ' Message and stack trace are logged separately, then the exception is rethrown with
            ' its original stack so the caller sees the failure.
            SyncLogger.LogSyncErrorRecord("Download - Failed to Deploy Application " & ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to Deploy Application " & ex.StackTrace)
            Throw
        End Try
    End Sub

    Public Function CheckForNewAppVersion() As Boolean
        SyncLogger.LogSyncInfoRecord("Download - Checking for newer Application Version")
        Dim isNewVersionAvailable As Boolean
        isNewVersionAvailable = False

        Dim syncProxy As New TALMEBEX.SyncProxyService.Services.SyncProxyService()
        ' The result is kept in latestAppVersion for all later steps, not only compared here.
        latestAppVersion = syncProxy.GetLatestAppVersionNew(SyncParameters.LapTopSyncId)

        If (Not (latestAppVersion Is Nothing) And (SyncParameters.AppVersionCode <> latestAppVersion)) Then
            isNewVersionAvailable = True
            SyncLogger.LogSyncInfoRecord("Download - New Application Version is available")
        Else
            isNewVersionAvailable = False
            SyncLogger.LogSyncInfoRecord("Download - New Application Version is not available")
            SyncLogger.LogSyncInfoRecord("Download - Skipping Application Deployment")
        End If

        CheckForNewAppVersion = isNewVersionAvailable
    End Function


    ''' <summary>
    ''' Deletes the downloaded zip and the extracted tree, then makes sure the temp folder exists so
    ''' the download has somewhere to write.
    ''' </summary>
    Private Sub CleanUpOldFiles()
        SyncLogger.LogSyncInfoRecord("Download - Cleaning up the Temp Directory")
        If System.IO.File.Exists(_tempFolder & _zipFileName) Then
            System.IO.File.Delete(_tempFolder & _zipFileName)
        End If
        If System.IO.Directory.Exists(_unzipPath) Then
            System.IO.Directory.Delete(_unzipPath, True)
        End If
        If Not System.IO.Directory.Exists(_tempFolder) Then
            System.IO.Directory.CreateDirectory(_tempFolder)
        End If
        SyncLogger.LogSyncInfoRecord("Download - Done with the Clean up of Temp Directory")


    End Sub
    Public Sub DownloadAppFile()
        SyncLogger.LogSyncInfoRecord("Download - Downloading the Application file")
        Try
            Dim filePersister As New FilePersister
            ' FilePersister returns False when the service sends no data. That result is turned
            ' into an exception so DeployApplication stops before unzipping a missing file.
            If filePersister.DownloadAppFile(_tempFolder & _zipFileName) Then
                ' Waits five seconds after the file is written before the caller moves on to
                ' unzipping.
                System.Threading.Thread.Sleep(5000)
                SyncLogger.LogSyncInfoRecord("Download - Downloaded the Application file")
            Else
                SyncLogger.LogSyncErrorRecord("Download - Application file did not get downloaded")
                Throw New Exception("Application file did not get downloaded")
            End If
        Catch ex As Exception
            SyncLogger.LogSyncErrorRecord("Download - Failed to Download the Application file " & ex.Message)
            SyncLogger.LogSyncErrorRecord("Download - Failed to Download the Application file " & ex.StackTrace)
            ' The rethrow keeps the original stack, and DeployApplication logs the same failure
            ' again.
            Throw
        End Try
    End Sub

    Private Sub UnzipTalmebexFiles()
        SyncLogger.LogSyncInfoRecord("Download - Unzipping the Application Files")
        Dim zipClass As New ZipClass
        ' Extracts into the unzip tree. Later steps expect an Application folder there, containing
        ' a subfolder named after latestAppVersion.
        zipClass.UnZipThisFile(_tempFolder & _zipFileName, _unzipPath)
        SyncLogger.LogSyncInfoRecord("Download - Unzipped the Application Files")
    End Sub

    Private Sub UpdateApplicationConfigFile()


        SyncLogger.LogSyncInfoRecord("Download - Updating the Application Config File")
        Dim configFileName As String

        ' The config is edited while it still carries the .deploy suffix, so this must run before
        ' RenameApplicationFiles strips it.
        configFileName = _unzipPath & "Application\" & latestAppVersion & "\" & "LANSALOR.exe.config.deploy"
        Dim xmlConfigDoc As New System.Xml.XmlDocument
        Dim newConnectionString As String

        xmlConfigDoc.Load(configFileName)

        Dim xmlConnectionStrings As System.Xml.XmlNodeList
        xmlConnectionStrings = xmlConfigDoc.SelectNodes("/configuration/connectionStrings/add")

        For Each loc As System.Xml.XmlNode In xmlConnectionStrings
            Dim connectionString As String = loc.Attributes("connectionString").Value
            ' Takes the second semicolon-separated part of the stored string; for example, "a;b;c"
            ' gives "b", and a string with no semicolon throws IndexOutOfRangeException. That part
            ' is passed on as the database name to build a connection string for this machine.
            Dim disconnectedDBName As String = connectionString.Split(";")(1)
            newConnectionString = SyncController.GetAutoGeneratedWICConnectSting(Environment.MachineName, disconnectedDBName)
            loc.Attributes("connectionString").Value = newConnectionString
        Next


        Dim xmlAppSetting As System.Xml.XmlNodeList
        xmlAppSetting = xmlConfigDoc.SelectNodes("/configuration/appSettings/add")

        For Each loc As System.Xml.XmlNode In xmlAppSetting
            Dim appConfigKey As String = loc.Attributes("key").Value
            ' NDT and Connected are forced to 0, while LA and Clinic take their values from
            ' SyncParameters. Other keys keep what the package shipped with, and keys are matched
            ' case-sensitively.
            If appConfigKey.Equals("NDT") Or appConfigKey.Equals("Connected") Then
                loc.Attributes("value").Value = "0"
            ElseIf appConfigKey.Equals("LA") Then
                loc.Attributes("value").Value = SyncParameters.LocalAgencyNumber.ToString
            ElseIf appConfigKey.Equals("Clinic") Then
                loc.Attributes("value").Value = SyncParameters.ClinicId.ToString
            End If
        Next

        ' Saves over the same .deploy file, so the edited config is what later gets renamed,
        ' hashed and signed.
        xmlConfigDoc.Save(configFileName)
        SyncLogger.LogSyncInfoRecord("Download - Updated the Application Config File")
    End Sub

    Private Sub RenameApplicationFiles()
        SyncLogger.LogSyncInfoRecord("Download - Renaming Application Files")
        Dim files() As String
        ' Lists only the top level of the version folder, so files in subfolders keep their
        ' .deploy suffix.
        files = System.IO.Directory.GetFiles(_unzipPath & "Application\" & latestAppVersion)

        For Each file As String In files
            ' Only .deploy files are touched, matched without regard to case; files without the
            ' suffix are left alone.
            If (file.EndsWith(".deploy", StringComparison.CurrentCultureIgnoreCase)) Then
                ' ChangeExtension with Nothing drops only the last extension; for example,
                ' LANSALOR.exe.config.deploy becomes LANSALOR.exe.config.
                Dim newFileName As String = System.IO.Path.ChangeExtension(file, Nothing)
                System.IO.File.Move(file, newFileName)
                System.IO.File.Delete(file)


                ' The comparison is an exact, case-sensitive match on the full path, built from
                ' the same parts passed to GetFiles.
                If newFileName.Equals(_unzipPath & "Application\" & latestAppVersion & "\" & _mageExeFileName) Then
                    'if the mage.exe file is already in the root Application folder, then delete it
                    If System.IO.File.Exists(_unzipPath & "Application\" & _mageExeFileName) Then
                        ' File.Move fails when the target exists, so any copy already in the
                        ' Application root is deleted first.
                        System.IO.File.Delete(_unzipPath & "Application\" & _mageExeFileName)
                    End If
                    'Move the mage.exe file to the root Application folder
                    System.IO.File.Move(newFileName, _unzipPath & "Application\" & _mageExeFileName)
                ElseIf newFileName.Equals(_unzipPath & "Application\" & latestAppVersion & "\" & _clickOnceKeyFileName) Then
                    'if the ClickOnce key file is already in the root Application folder, then delete it
                    If System.IO.File.Exists(_unzipPath & "Application\" & _clickOnceKeyFileName) Then
                        ' Same pre-delete as for mage.exe, here for the key file that signManifest
                        ' passes to mage as the certificate.
                        System.IO.File.Delete(_unzipPath & "Application\" & _clickOnceKeyFileName)
                    End If
                    'Move the ClickOnce key file to the root Application folder
                    System.IO.File.Move(newFileName, _unzipPath & "Application\" & _clickOnceKeyFileName)
                ElseIf newFileName.Equals(_unzipPath & "Application\" & latestAppVersion & "\" & _publishFileName) Or newFileName.Equals(_unzipPath & "Application\" & latestAppVersion & "\" & _TransformXSLTFileName) Or _
                    newFileName.Equals(_unzipPath & "Application\" & latestAppVersion & "\" & _PresentationCoreFileName) Or newFileName.Equals(_unzipPath & "Application\" & latestAppVersion & "\" & _systemDataFileName) Or _
                    newFileName.Equals(_unzipPath & "Application\" & latestAppVersion & "\" & _systemPrintingFileName) Then

                    'These files must not be part of the versioned application manifest
                    'Delete these files
                    System.IO.File.Delete(newFileName)

                End If
            End If
        Next
        SyncLogger.LogSyncInfoRecord("Download - Renaming Application Files Done")
    End Sub

    Private Sub UpdateApplicationCodebase()
        SyncLogger.LogSyncInfoRecord("Download - Updating the Application File")
        Dim applicationFileName As String
        'Move the Deployment Manifest to its final Location
        applicationFileName = _unzipPath & "Application\" & _appName & ".application"
        Dim deployApplicationFile() As String

        ' Takes the first .application file found in the Application root and renames it to the
        ' app name, so later steps can open it by a fixed path. With none found, the Load below
        ' throws.
        deployApplicationFile = System.IO.Directory.GetFiles(_unzipPath & "Application\", "*.application")
        If deployApplicationFile.Length > 0 Then
            System.IO.File.Move(deployApplicationFile(0), applicationFileName)
        End If
        'Delete the Application Manifest File in the version specific directory
        Dim deleteApplicationFile() As String

        ' Removes one .manifest from the version folder; signManifest then writes a fresh
        ' application manifest there with mage.
        deleteApplicationFile = System.IO.Directory.GetFiles(_unzipPath & "Application\" & latestAppVersion & "\", "*.manifest")
        If deleteApplicationFile.Length > 0 Then
            System.IO.File.Delete(deleteApplicationFile(0))
        End If

        'Update the Deployment Manifest to have right path for the codebase
        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.Load(applicationFileName)

        Dim xmlNamespaceMang As New System.Xml.XmlNamespaceManager(xmlDoc.NameTable)

        ' Deployment manifests use the asm.v2 namespace, so XPath needs a prefix bound to it;
        ' without the prefix the query finds nothing.
        xmlNamespaceMang.AddNamespace("xy", "urn:schemas-microsoft-com:asm.v2")

        Dim deploymentprovider As System.Xml.XmlElement
        deploymentprovider = xmlDoc.SelectSingleNode("//xy:deploymentProvider", xmlNamespaceMang)

        If Not deploymentprovider Is Nothing Then
            ' If no deploymentProvider element exists, the file is saved unchanged.
            deploymentprovider.SetAttribute("codebase", _applicationDestinationDirectory & _appName & ".application")
        End If

        xmlDoc.Save(applicationFileName)
        SyncLogger.LogSyncInfoRecord("Download - Updated the Application File")
    End Sub

    Public Sub signManifest()
        SyncLogger.LogSyncInfoRecord("Download - Signing Manifest and Application Files")
        ' All paths here point into the unzip tree. The share appears only as the provider URL
        ' text, so a failure in this method leaves the share untouched.
        Dim deployPath As String = _unzipPath & "Application"
        Dim appManifestPath As String = _unzipPath & "Application\" & latestAppVersion
        Dim versionSpecificApplicationManifest As String = _unzipPath & "Application\" & latestAppVersion & "\" & _appName & ".exe.manifest"
        Dim appName As String = _appName
        Dim appVersion As String = latestAppVersion
        Dim ClickOncePfxPath As String = _unzipPath & "Application\" & _clickOnceKeyFileName
        Dim deployApplicationManifest As String = _unzipPath & "Application\" & _appName & ".application"
        Dim deployApplicationCodeBase As String = _applicationDestinationDirectory & _appName & ".application" 'is the final URL for the application once it is deployed.
        Try
            'Create Application Manifest
            'CMD: -New Application -ToFile Application.exe.manifest -Name "APPNAME" -Version 1.0.0.0 -fd bin\debug
            Dim arguments As String = " -New Application -ToFile " & QuoteArgument(versionSpecificApplicationManifest) & " -Name " & QuoteArgument(appName) & " -Version " & QuoteArgument(appVersion) & " -fd " & QuoteArgument(appManifestPath)

            Dim bProcess As New Process
            ' mage.exe runs from the Application root, where RenameApplicationFiles moved it,
            ' which also keeps it out of the listed folder.
            Dim mageExeFileName As String = deployPath & "\" & _mageExeFileName
            bProcess.StartInfo = New System.Diagnostics.ProcessStartInfo(mageExeFileName)
            'Build Arguments
            bProcess.StartInfo.Arguments = arguments

            bProcess.Start()
            ' Wait for mage to complete
            bProcess.WaitForExit()
            ' A non-zero exit code throws and skips the remaining mage runs.
            If bProcess.ExitCode <> 0 Then Throw New Exception("mage.exe failed with exit code " & bProcess.ExitCode)
            bProcess.Close()

            'Sign Application Manifest
            arguments = " -Sign " & QuoteArgument(versionSpecificApplicationManifest) & " -CertFile " & QuoteArgument(ClickOncePfxPath)
            Dim bProcess1 As New Process
            bProcess1.StartInfo = New System.Diagnostics.ProcessStartInfo(mageExeFileName)
            'Build Arguments
            bProcess1.StartInfo.Arguments = arguments

            bProcess1.Start()
            ' Wait for mage to complete
            bProcess1.WaitForExit()
            If bProcess1.ExitCode <> 0 Then Throw New Exception("mage.exe failed with exit code " & bProcess1.ExitCode)
            bProcess1.Close()

            'Create Deployment Manifest
            'CMD: -New Deployment -ToFile Application.application -Name "APPNAME" -Version 1.0.0.0 -AppManifest App.exe.manifest -providerUrl <path to deployment manifest> 
            arguments = " -New Deployment -ToFile " & QuoteArgument(deployApplicationManifest) & " -Name " & QuoteArgument(appName) & " -Version " & QuoteArgument(appVersion) & " -AppManifest " & QuoteArgument(versionSpecificApplicationManifest) & " -providerUrl " & QuoteArgument(deployApplicationCodeBase) & " -I True "
            Dim bProcess2 As New Process
            bProcess2.StartInfo = New System.Diagnostics.ProcessStartInfo(mageExeFileName)
            'Build Arguments
            bProcess2.StartInfo.Arguments = arguments
            bProcess2.Start()
            ' Wait for mage to complete
            bProcess2.WaitForExit()
            If bProcess2.ExitCode <> 0 Then Throw New Exception("mage.exe failed with exit code " & bProcess2.ExitCode)
            bProcess2.Close()

            'Sign Deployment Manifest
            arguments = " -Sign " & QuoteArgument(deployApplicationManifest) & " -CertFile " & QuoteArgument(ClickOncePfxPath)

            Dim bProcess3 As New Process
            bProcess3.StartInfo = New System.Diagnostics.ProcessStartInfo(mageExeFileName)
            'Build Arguments
            bProcess3.StartInfo.Arguments = arguments
            bProcess3.Start()
            ' Wait for mage to complete
            bProcess3.WaitForExit()
            If bProcess3.ExitCode <> 0 Then Throw New Exception("mage.exe failed with exit code " & bProcess3.ExitCode)
            bProcess3.Close()

            SyncLogger.LogSyncInfoRecord("Download - Signing Manifest and Application Files Complete")
        Catch ex As Exception
            ' Only a fixed message is logged here; DeployApplication logs the exception text and
            ' stack after the rethrow.
            SyncLogger.LogSyncErrorRecord("Download - Failed to Sign Manifest and Application Files")
            Throw
        End Try

    End Sub

    Private Function QuoteArgument(ByVal value As String) As String
        If value Is Nothing Then
            value = ""
        End If
        ' Drops any embedded double quotes and wraps the rest in quotes, so paths with spaces stay
        ' one argument. For example, C:\My "App" becomes "C:\My App", and Nothing becomes "".
        Return """" & value.Replace("""", "") & """"
    End Function

    Private Sub CopyApplicationFiles()
        SyncLogger.LogSyncInfoRecord("Download - Copying the Application Files")

        'Copy all the Application files from the temp folder to the Application folder.
        Dim applicationFolderPath As String
        applicationFolderPath = _applicationDestinationDirectory
        Dim versionSpecificAppDirectory As String
        versionSpecificAppDirectory = _applicationDestinationDirectory & latestAppVersion & "\"

        ' The version folder on the share is rebuilt from scratch, so no file from an earlier
        ' partial copy survives.
        If System.IO.Directory.Exists(versionSpecificAppDirectory) Then
            System.IO.Directory.Delete(versionSpecificAppDirectory, True)
        End If
        System.IO.Directory.CreateDirectory(versionSpecificAppDirectory)

        Dim applicationFiles() As String
        'on the root app folder
        applicationFiles = System.IO.Directory.GetFiles(_unzipPath & "\Application\")

        For Each applicationFile As String In applicationFiles
            ' The last backslash-separated part is the file name; for example,
            ' c:\temp\x\App.application gives App.application.
            Dim fileBreakup() As String = applicationFile.Split("\")
            'Copy the Updated Latest App Version file to the Application Directory
            If System.IO.File.Exists(applicationFolderPath & fileBreakup(fileBreakup.Length - 1)) Then
                System.IO.File.Delete(applicationFolderPath & fileBreakup(fileBreakup.Length - 1))
            End If
            System.IO.File.Copy(applicationFile, applicationFolderPath & fileBreakup(fileBreakup.Length - 1))
        Next

        'on the version folder
        Dim versionDirApplicationFiles() As String
        ' This second pass copies the signed application manifest and the application files into
        ' the version folder created above.
        versionDirApplicationFiles = System.IO.Directory.GetFiles(_unzipPath & "\Application\" & latestAppVersion & "\")

        For Each applicationFile As String In versionDirApplicationFiles
            Dim fileBreakup() As String = applicationFile.Split("\")
            'Copy the Updated Latest App Version file to the Application Directory
            If System.IO.File.Exists(versionSpecificAppDirectory & fileBreakup(fileBreakup.Length - 1)) Then
                System.IO.File.Delete(versionSpecificAppDirectory & fileBreakup(fileBreakup.Length - 1))
            End If
            System.IO.File.Copy(applicationFile, versionSpecificAppDirectory & fileBreakup(fileBreakup.Length - 1))
        Next

        SyncLogger.LogSyncInfoRecord("Download - Done with Copying the Application Files")
    End Sub

    Private Sub DeployPublishHtm()
        SyncLogger.LogSyncInfoRecord("Download - Creating the Publish.htm File")
        ' Reads Publish.htm from the share root. If it is missing, this throws after the
        ' application files have already been copied.
        Dim sr As New System.IO.StreamReader(_applicationDestinationDirectory & "Publish.htm")
        Dim publishHtmString As String = sr.ReadToEnd
        sr.Close()

        'Change some params
        publishHtmString = publishHtmString.Replace("<TITLE>???</TITLE>", "<TITLE>" & _appName & "</TITLE>")
        publishHtmString = publishHtmString.Replace("<SPAN CLASS=""BannerTextApplication"" id=""BannerAppName"">???</SPAN>", "<SPAN CLASS=""BannerTextApplication"" id=""BannerAppName"">" & _appName & "</SPAN>")
        publishHtmString = publishHtmString.Replace("<TD id=""AppName"">???</TD>", "<TD id=""AppName"">" & _appName & "</TD>")
        publishHtmString = publishHtmString.Replace("<TD id=""Version"">???</TD>", "<TD id=""Version"">" & latestAppVersion & "</TD>")
        ' The install link is relative, so it resolves to the .application file next to
        ' Publish.htm on the share.
        publishHtmString = publishHtmString.Replace("<A ID=""InstallButton"" HREF=""???"">Install</A>", "<A ID=""InstallButton"" HREF=""" & _appName & ".application"">Install</A>")

        'Delete File if Existing, so that it can be updating with latest info.
        If System.IO.File.Exists(_applicationDestinationDirectory & "Publish.htm") Then
            System.IO.File.Delete(_applicationDestinationDirectory & "Publish.htm")
        End If

        Dim sw As New System.IO.StreamWriter(_applicationDestinationDirectory & "Publish.htm")
        sw.Write(publishHtmString)
        sw.Close()

        SyncLogger.LogSyncInfoRecord("Download - Created the Publish.htm File")
    End Sub

    Private Sub RemoveTempFolder()
        ' Removes only the unzip tree; the downloaded zip stays in the temp folder.
        If System.IO.Directory.Exists(_unzipPath) Then
            System.IO.Directory.Delete(_unzipPath, True)
        End If
    End Sub

End Class
