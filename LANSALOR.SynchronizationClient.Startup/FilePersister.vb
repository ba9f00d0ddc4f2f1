Imports LANSALOR.SynchronizationClient
Imports System.IO
''' <summary>
''' Moves whole files as byte arrays: service downloads keyed by the laptop sync id, table data
''' files, and one-byte end marker files.
''' </summary>
Public Class FilePersister

    Public Function DownloadScriptFile(ByVal strOutFile As String) As Long

        Dim success As Boolean
        success = False
        Dim data As Byte() = Nothing
        Dim wsSync As New TALMEBEX.SyncProxyService.Services.SyncProxyService()
        ' A Nothing reply writes no file and leaves success as False.
        data = wsSync.downloadScriptFileFromDatabaseNew(SyncParameters.LapTopSyncId)

        If (Not data Is Nothing) Then

            Dim dataLength As Long = -1
            dataLength = data.Length
            Dim outStream As New FileStream(strOutFile, FileMode.Create, FileAccess.Write)


            outStream.Write(data, 0, dataLength)
            outStream.Close()

            success = True
        End If

        ' The return type is Long, so True converts to -1 and False to 0.
        Return success
    End Function


    Public Function DownloadAppFile(ByVal strOutFile As String) As Boolean

        Dim success As Boolean
        success = False
        Dim data As Byte() = Nothing
        Dim wsSync As New TALMEBEX.SyncProxyService.Services.SyncProxyService()
        ' Same as DownloadScriptFile but for the application package; DownloadApplication treats
        ' False as a failed download.
        data = wsSync.downloadAppFileFromDatabaseNew(SyncParameters.LapTopSyncId)

        If (Not data Is Nothing) Then

            Dim dataLength As Long = -1
            dataLength = data.Length
            ' FileMode.Create overwrites any existing file at the path.
            Dim outStream As New FileStream(strOutFile, FileMode.Create, FileAccess.Write)


            outStream.Write(data, 0, dataLength)
            outStream.Close()

            success = True
        End If

        Return success
    End Function

    Public Sub SaveTableData(ByVal outFile As String, ByVal data As Byte())
        Try
            Using fs As New FileStream(outFile, FileMode.Create, FileAccess.Write)
                Using bw As New BinaryWriter(fs)
                    ' Writes the raw bytes with no length prefix, so ReadTableData can read the
                    ' file back by its size.
                    bw.Write(data)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Function ReadTableData(ByVal inFile As String) As Byte()

        Dim data As Byte() = Nothing

        Try
            Dim fInfo As New FileInfo(inFile)
            ' The size comes from the file itself, so the returned array matches the file's
            ' length; a missing file throws here.
            Dim numBytes As Long = fInfo.Length
            Using fs As New FileStream(inFile, FileMode.Open, FileAccess.Read)
                Using br As New BinaryReader(fs)
                    data = br.ReadBytes(numBytes)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try

        Return data

    End Function


    Public Sub WriteEndFile(ByVal endFile As String)

        Try

            ' Declares a one-element array holding a single zero byte.
            Dim dataArray(0) As Byte
            'Write a single byte to create the end file.
            Using fs As New FileStream(endFile, FileMode.Create, FileAccess.Write)
                fs.Write(dataArray, 0, dataArray.GetLongLength(0))
            End Using

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Function CheckIfEndFileExists(ByVal endFile As String) As Boolean

        Dim fileExists As Boolean = False

        Try
            ' Checks only whether the file exists, not its content.
            fileExists = File.Exists(endFile)
        Catch ex As Exception
            Throw
        End Try

        Return fileExists
    End Function
End Class
