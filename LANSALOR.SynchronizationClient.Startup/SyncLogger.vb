' Logs synchronization messages twice: each line is appended to a shared in-memory buffer with a
' timestamp, then sent to the proxy service under the laptop's sync id. Remote failures only add a
' note to the buffer, so logging never throws to callers. SaveLogToFile later writes the buffer to
' disk, first moving any existing log aside under a timestamped name. The sync-record helpers pass
' straight through to the proxy service and do propagate its exceptions.
Imports System.IO

Public Class SyncLogger

    ''' <summary>
    ''' The buffer holds every line logged in this process, newline-separated, until SaveLogToFile
    ''' writes it out. It is never cleared here.
    ''' </summary>
    Public Shared detailMessageBuffer As String

    ''' <summary>
    ''' The buffer is written before the remote call, so the local record survives even when the
    ''' service is unreachable.
    ''' </summary>
    Public Shared Sub LogSyncInfoRecord(ByVal info As String)

        DisplayStatus(info)

        Try
            Dim syncProxy As New TALMEBEX.SyncProxyService.Services.SyncProxyService
            syncProxy.LogSyncInfoRecord(info, SyncParameters.LapTopSyncId)
        Catch ex As Exception
            DisplayStatus("Failed to log Information")
        End Try


    End Sub

    ''' <summary>
    ''' This works like LogSyncInfoRecord, but it calls the service's error log. A remote failure is
    ''' noted as a status line.
    ''' </summary>
    Public Shared Sub LogSyncErrorRecord(ByVal errorMsg As String)

        DisplayError(errorMsg)

        Try
            Dim syncProxy As New TALMEBEX.SyncProxyService.Services.SyncProxyService
            syncProxy.LogSyncErrorRecord(errorMsg, SyncParameters.LapTopSyncId)
        Catch ex As Exception
            DisplayStatus("Failed to log Error")
        End Try

    End Sub

    ''' <summary>
    ''' This returns the Guid the service assigns to a new sync record for the laptop, staff id and
    ''' user. These record helpers have no error handling.
    ''' </summary>
    Public Shared Function CreateSyncRecord(ByVal lapTopID As Guid, ByVal stfpId As Guid, ByVal userId As String) As Guid

        Dim syncProxy As New TALMEBEX.SyncProxyService.Services.SyncProxyService
        Dim guidSyncID As Guid
        guidSyncID = syncProxy.CreateSyncRecordNew(lapTopID, stfpId, userId)
        Return guidSyncID
    End Function

    Public Shared Sub UpdateSyncRecordForUploadInfo(ByVal syncID As Guid, ByVal StartTime As Date, ByVal EndTime As Date)

        Dim syncProxy As New TALMEBEX.SyncProxyService.Services.SyncProxyService

        syncProxy.UpdateSyncRecordForUploadInfo(syncID, StartTime, EndTime)

    End Sub

    Public Shared Sub UpdateSyncRecordForDownloadInfo(ByVal syncID As Guid, ByVal StartTime As Date, ByVal EndTime As Date)

        Dim syncProxy As New TALMEBEX.SyncProxyService.Services.SyncProxyService

        syncProxy.UpdateSyncRecordForDownloadInfo(syncID, StartTime, EndTime)

    End Sub

    Private Shared Sub DisplayStatus(ByVal logMessage As String)

        Dim line As String
        line = CStr(Date.Now)
        ' The timestamp is padded with dots to 25 characters before the message. For example, a
        ' 20-character timestamp gets 5 dots, so messages line up.
        line = line.PadRight(25, "."c)
        line = line & logMessage
        ' The newline is added only between lines, so the buffer never starts with a blank line.
        If detailMessageBuffer <> "" Then detailMessageBuffer = detailMessageBuffer & vbCrLf
        detailMessageBuffer = detailMessageBuffer & line

    End Sub

    Private Shared Sub DisplayError(ByVal logError As String)

        Dim line As String
        line = CStr(Date.Now)
        line = line.PadRight(25, "."c)
        line = line & logError
        If detailMessageBuffer <> "" Then detailMessageBuffer = detailMessageBuffer & vbCrLf
        detailMessageBuffer = detailMessageBuffer & line

    End Sub

    ''' <summary>
    ''' This rotates the previous log file and writes the whole buffer as the new log. Errors appear
    ''' in a message box instead of being thrown. LogFilePath must end with a path separator,
    ''' because the file name is appended directly.
    ''' </summary>
    Public Shared Sub SaveLogToFile()

        Dim writeStream As StreamWriter = Nothing
        Try

            If Not Directory.Exists(SyncParameters.LogFilePath) Then Directory.CreateDirectory(SyncParameters.LogFilePath)
            If File.Exists(SyncParameters.LogFilePath & SyncParameters.LogFileName) Then

                Dim tempFileName As Object = String.Format("{0:G}", DateTime.Now) & ".txt"
                ' The characters '/' and ':' in the general date format are not allowed in file
                ' names, so both become '-'.
                tempFileName = tempFileName.Replace("/", "-")
                tempFileName = tempFileName.Replace(":", "-")

                File.Copy(SyncParameters.LogFilePath & SyncParameters.LogFileName, SyncParameters.LogFilePath & tempFileName)
                File.Delete(SyncParameters.LogFilePath & SyncParameters.LogFileName)

            End If

            ' The log is created fresh here, since any previous file was copied aside and deleted
            ' above.
            writeStream = New StreamWriter(SyncParameters.LogFilePath & SyncParameters.LogFileName)

            writeStream.Write(detailMessageBuffer)

        Catch ex As Exception
            MessageBox.Show("ERROR creating log file: " & ex.Message)
        Finally
            If writeStream IsNot Nothing Then
                writeStream.Close()
            End If
        End Try

    End Sub

End Class
