' Stand-in for the central TALMEBEX services: the synchronization service proxy. Every answer is
' computed from the server folder (see ServerFolder.vb); every record the client sends lands there.
Imports System.Collections.Concurrent
Imports System.IO.Compression
Imports TALMEBEX.ServicesStandIn
Imports TALMEBEX.Services.Synchronization.BusinessObjects

Namespace TALMEBEX.SyncProxyService.Services

    Public Class SyncProxyService

        ''' <summary>
        ''' Tables split into chunks by a Find call, kept until their last chunk is fetched.
        ''' </summary>
        Private Shared ReadOnly _pendingCalls As New ConcurrentDictionary(Of Guid, Tuple(Of DataTable, Integer))

        Private Shared ReadOnly _levelFiles As String() = {"Clinic", "LocalAgency", "State"}

#Region "Sync records"

        Public Function CreateSyncRecordNew(ByVal lapTopID As Guid, ByVal stfpId As Guid, ByVal userId As String) As Guid
            Dim syncId As Guid = Guid.NewGuid()
            LogToSyncRecord(syncId, "CREATED", "Laptop=" & lapTopID.ToString() & " Staff=" & stfpId.ToString() & " User=" & userId)
            Return syncId
        End Function

        Public Sub LogSyncInfoRecord(ByVal info As String, ByVal syncId As Guid)
            LogToSyncRecord(syncId, "INFO", info)
        End Sub

        Public Sub LogSyncErrorRecord(ByVal errorMessage As String, ByVal syncId As Guid)
            LogToSyncRecord(syncId, "ERROR", errorMessage)
        End Sub

        Public Sub UpdateSyncRecordForUploadInfo(ByVal syncId As Guid, ByVal startTime As Date, ByVal endTime As Date)
            LogToSyncRecord(syncId, "UPLOAD", startTime.ToString("s") & " - " & endTime.ToString("s"))
        End Sub

        Public Sub UpdateSyncRecordForDownloadInfo(ByVal syncId As Guid, ByVal startTime As Date, ByVal endTime As Date)
            LogToSyncRecord(syncId, "DOWNLOAD", startTime.ToString("s") & " - " & endTime.ToString("s"))
        End Sub

#End Region

#Region "Laptop"

        ''' <summary>
        ''' Looks the activation code up in Register.txt (code;laptop id;agency;clinic;NDT
        ''' authorization key;NDT server).
        ''' </summary>
        Public Function ValidateLaptopNew(ByVal syncId As Guid, ByVal activationCode As String, ByVal localAgency As Integer, ByVal clinicId As Integer, ByVal isNDTClinic As Boolean) As LaptopData
            Dim result As New LaptopData With {.StatusCode = LaptopDataStatusCode.InvalidActivationCode}
            Dim entry As String() = Records("Register.txt").FirstOrDefault(Function(r) r(0) = activationCode)
            If entry IsNot Nothing Then
                If entry.Length < 6 OrElse CInt(entry(2)) <> localAgency OrElse CInt(entry(3)) <> clinicId Then
                    result.StatusCode = LaptopDataStatusCode.ValidationFailed
                ElseIf isNDTClinic AndAlso entry(4).Length = 0 Then
                    result.StatusCode = LaptopDataStatusCode.MissingNDTAuthorizationKey
                ElseIf isNDTClinic AndAlso entry(5).Length = 0 Then
                    result.StatusCode = LaptopDataStatusCode.UnknownNDTServer
                Else
                    result.StatusCode = LaptopDataStatusCode.LaptopValid
                    result.LaptopID = New Guid(entry(1))
                End If
            End If
            LogToSyncRecord(syncId, "VALIDATE", "Agency=" & localAgency & " Clinic=" & clinicId & " Status=" & result.StatusCode)
            Return result
        End Function

        ''' <summary>
        ''' The download window of today from Schedule.txt (start;end as times of the day).
        ''' </summary>
        Public Function UpDownWindowTimeNew(ByVal syncId As Guid, ByVal laptopId As Guid) As Byte()
            Dim table As New DataTable("UpDownWindowTime")
            table.Columns.Add("startTime", GetType(Date))
            table.Columns.Add("endTime", GetType(Date))
            For Each window As String() In Records("Schedule.txt").Take(1)
                table.Rows.Add(Date.Today.Add(TimeSpan.Parse(window(0))), Date.Today.Add(TimeSpan.Parse(window(1))))
            Next
            Return Compress(table)
        End Function

        Public Function GetSyncGroupNew(ByVal syncId As Guid, ByVal localAgency As Integer, ByVal clinicId As Integer) As Integer
            Dim group As String() = Records("SyncGroups.txt").FirstOrDefault(Function(r) CInt(r(0)) = localAgency AndAlso CInt(r(1)) = clinicId)
            Return If(group Is Nothing, 0, CInt(group(2)))
        End Function

        Public Sub UpdateNDTClinic(ByVal syncId As Guid, ByVal localAgency As Integer, ByVal clinicId As Integer, ByVal synchronized As Boolean, ByVal updateTime As Date)
            AppendLine("NDTClinicUpdates.txt", String.Join(";", syncId, localAgency, clinicId, synchronized, updateTime.ToString("s")))
        End Sub

#End Region

#Region "Files"

        ''' <summary>
        ''' A zip of the DatabaseScripts folder, its files under DatabaseScripts/.
        ''' </summary>
        Public Function downloadScriptFileFromDatabaseNew(ByVal syncId As Guid) As Byte()
            Using output As New MemoryStream
                Using archive As New ZipArchive(output, ZipArchiveMode.Create)
                    For Each file As String In Directory.GetFiles(PathOf("DatabaseScripts"))
                        Using entry As Stream = archive.CreateEntry("DatabaseScripts/" & Path.GetFileName(file)).Open()
                            Dim bytes As Byte() = IO.File.ReadAllBytes(file)
                            entry.Write(bytes, 0, bytes.Length)
                        End Using
                    Next
                End Using
                Return output.ToArray()
            End Using
        End Function

        Public Function GetLatestAppVersionNew(ByVal syncId As Guid) As String
            Dim file As String = PathOf("AppVersion.txt")
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file).Trim(), Nothing)
        End Function

        Public Function downloadAppFileFromDatabaseNew(ByVal syncId As Guid) As Byte()
            Dim file As String = PathOf("Application.zip")
            Return If(IO.File.Exists(file), IO.File.ReadAllBytes(file), Nothing)
        End Function

#End Region

#Region "Table data"

        Public Function GetClinicLevelTablesNew(ByVal syncId As Guid) As Byte()
            Return TableList(0)
        End Function

        Public Function GetLocalAgencyTablesNew(ByVal syncId As Guid) As Byte()
            Return TableList(1)
        End Function

        Public Function GetStateTablesNew(ByVal syncId As Guid) As Byte()
            Return TableList(2)
        End Function

        ''' <summary>
        ''' Tables\level.txt: TableNm;OutputSPNm;RowsInChunkNr;ChunkAtDB for each table of the level.
        ''' </summary>
        Private Function TableList(ByVal level As Integer) As Byte()
            Dim table As New DataTable("Tables")
            table.Columns.Add("TableNm", GetType(String))
            table.Columns.Add("OutputSPNm", GetType(String))
            table.Columns.Add("RowsInChunkNr", GetType(Integer))
            table.Columns.Add("ChunkAtDB", GetType(Boolean))
            For Each r As String() In Records(Path.Combine("Tables", _levelFiles(level) & ".txt"))
                table.Rows.Add(r(0), r(1), CInt(r(2)), r(3) = "1")
            Next
            Return Compress(table)
        End Function

        Public Function FindClinicData(ByVal syncId As Guid, ByVal groupId As Integer, ByVal statewide As Boolean, ByVal storedProc As String, ByVal tableName As String, ByVal requestedRows As Integer, ByVal requestId As Guid) As DataInformation
            Return FindData(tableName, requestedRows)
        End Function

        Public Function FindLAData(ByVal syncId As Guid, ByVal groupId As Integer, ByVal localAgency As Integer, ByVal statewide As Boolean, ByVal storedProc As String, ByVal tableName As String, ByVal requestedRows As Integer, ByVal requestId As Guid) As DataInformation
            Return FindData(tableName, requestedRows)
        End Function

        Public Function FindStateData(ByVal syncId As Guid, ByVal storedProc As String, ByVal tableName As String, ByVal requestedRows As Integer, ByVal requestId As Guid) As DataInformation
            Return FindData(tableName, requestedRows)
        End Function

        ''' <summary>
        ''' No rows: no chunks. Rows that fit in requestedRows (or any when it is 0): one chunk sent
        ''' at once. Otherwise the number of chunks, fetched later under the CallID.
        ''' </summary>
        Private Function FindData(ByVal tableName As String, ByVal requestedRows As Integer) As DataInformation
            Dim table As DataTable = LoadTable(tableName, "SourceTable")
            Dim info As New DataInformation
            If table.Rows.Count = 0 Then
                info.TotalChunks = 0
            ElseIf requestedRows <= 0 OrElse table.Rows.Count <= requestedRows Then
                info.TotalChunks = 1
                info.Data = Compress(table)
            Else
                info.TotalChunks = CInt(Math.Ceiling(table.Rows.Count / requestedRows))
                info.CallID = Guid.NewGuid()
                _pendingCalls(info.CallID) = Tuple.Create(table, requestedRows)
            End If
            Return info
        End Function

        Public Function GetClinicData(ByVal syncId As Guid, ByVal tableName As String, ByVal callId As Guid, ByVal chunkNr As Integer, ByVal isLastChunk As Boolean, ByVal requestId As Guid) As Byte()
            Return GetChunk(callId, chunkNr, isLastChunk)
        End Function

        Public Function GetLAData(ByVal syncId As Guid, ByVal tableName As String, ByVal callId As Guid, ByVal chunkNr As Integer, ByVal isLastChunk As Boolean, ByVal requestId As Guid) As Byte()
            Return GetChunk(callId, chunkNr, isLastChunk)
        End Function

        Public Function GetStateData(ByVal syncId As Guid, ByVal tableName As String, ByVal callId As Guid, ByVal chunkNr As Integer, ByVal isLastChunk As Boolean, ByVal requestId As Guid) As Byte()
            Return GetChunk(callId, chunkNr, isLastChunk)
        End Function

        Private Function GetChunk(ByVal callId As Guid, ByVal chunkNr As Integer, ByVal isLastChunk As Boolean) As Byte()
            Dim pending As Tuple(Of DataTable, Integer) = Nothing
            If Not _pendingCalls.TryGetValue(callId, pending) Then
                Throw New InvalidOperationException("Unknown data call " & callId.ToString())
            End If
            If isLastChunk Then _pendingCalls.TryRemove(callId, pending)
            Return RowsOf(pending.Item1, (chunkNr - 1) * pending.Item2 + 1, chunkNr * pending.Item2)
        End Function

        Public Function GetClinicDataInChunk(ByVal syncId As Guid, ByVal groupId As Integer, ByVal statewide As Boolean, ByVal storedProc As String, ByVal tableName As String, ByVal fromRow As Integer, ByVal toRow As Integer) As Byte()
            Return RowsOf(LoadTable(tableName, "SourceTable"), fromRow, toRow)
        End Function

        Public Function GetLADataInChunk(ByVal syncId As Guid, ByVal groupId As Integer, ByVal localAgency As Integer, ByVal statewide As Boolean, ByVal storedProc As String, ByVal tableName As String, ByVal fromRow As Integer, ByVal toRow As Integer) As Byte()
            Return RowsOf(LoadTable(tableName, "SourceTable"), fromRow, toRow)
        End Function

        Public Function GetStateDataInChunk(ByVal syncId As Guid, ByVal storedProc As String, ByVal tableName As String, ByVal fromRow As Integer, ByVal toRow As Integer) As Byte()
            Return RowsOf(LoadTable(tableName, "SourceTable"), fromRow, toRow)
        End Function

        ''' <summary>
        ''' Rows fromRow to toRow, counted from 1.
        ''' </summary>
        Private Function RowsOf(ByVal table As DataTable, ByVal fromRow As Integer, ByVal toRow As Integer) As Byte()
            Dim chunk As DataTable = table.Clone()
            For i As Integer = fromRow - 1 To Math.Min(toRow, table.Rows.Count) - 1
                chunk.ImportRow(table.Rows(i))
            Next
            Return Compress(chunk)
        End Function

#End Region

#Region "Forward facing IDs"

        ''' <summary>
        ''' The laptop keeps each range it sent while it stays on the same machine, environment and
        ''' agency and the range is not used up; otherwise it gets the next block of the server's
        ''' counter (FFIDCounters.txt: Name;NextId;BlockSize;CacheReserveNr).
        ''' </summary>
        Public Function CrossCheckFFIDs(ByVal syncId As Guid, ByVal machineFromLaptop As String, ByVal machine As String, ByVal localAgency As Short, ByVal clinicId As Integer,
                                        ByVal isDifferentEnvironment As Boolean, ByVal isDifferentLA As Boolean,
                                        ByVal familyStartNr As Integer, ByVal familyEndNr As Integer, ByVal familyReserveStartNr As Integer, ByVal familyReserveEndNr As Integer,
                                        ByVal memberStartNr As Integer, ByVal memberEndNr As Integer, ByVal memberReserveStartNr As Integer, ByVal memberReserveEndNr As Integer,
                                        ByVal errorStartNr As Integer, ByVal errorEndNr As Integer, ByVal errorReserveStartNr As Integer, ByVal errorReserveEndNr As Integer,
                                        ByVal FIStartNr As Integer, ByVal FIEndNr As Integer, ByVal FIReserveStartNr As Integer, ByVal FIReserveEndNr As Integer,
                                        ByVal stfpId As Guid) As Byte()
            Dim sent As New Dictionary(Of String, Integer()) From {
                {"AssignedFFFamilyIDs", {familyStartNr, familyEndNr, familyReserveStartNr, familyReserveEndNr}},
                {"AssignedFFMemberIDs", {memberStartNr, memberEndNr, memberReserveStartNr, memberReserveEndNr}},
                {"AssignedFFErrorCollectionIDs", {errorStartNr, errorEndNr, errorReserveStartNr, errorReserveEndNr}},
                {"FINr", {FIStartNr, FIEndNr, FIReserveStartNr, FIReserveEndNr}}}
            Dim keep As Boolean = Not isDifferentEnvironment AndAlso Not isDifferentLA AndAlso String.Equals(machineFromLaptop, machine, StringComparison.OrdinalIgnoreCase)

            Dim table As New DataTable("ForwardFacingID")
            table.Columns.Add("Name", GetType(String))
            table.Columns.Add("LastID", GetType(Integer))
            table.Columns.Add("CurrentLimit", GetType(Integer))
            table.Columns.Add("NextStartPoint", GetType(Integer))
            table.Columns.Add("NextLimit", GetType(Integer))
            table.Columns.Add("CacheReserveNr", GetType(Integer))

            SyncLock Lock
                Dim counters As List(Of String()) = Records("FFIDCounters.txt")
                For Each counter As String() In counters
                    Dim range As Integer() = Nothing
                    If Not sent.TryGetValue(counter(0), range) Then Continue For
                    If Not (keep AndAlso range(1) > 0 AndAlso range(0) < range(1)) Then
                        range(0) = CInt(counter(1)) - 1
                        range(1) = NextBlock(counter)
                        range(3) = 0
                    End If
                    If Not (keep AndAlso range(3) > 0 AndAlso range(2) < range(3)) Then
                        range(2) = CInt(counter(1))
                        range(3) = NextBlock(counter)
                    End If
                    table.Rows.Add(counter(0), range(0), range(1), range(2), range(3), CInt(counter(3)))
                Next
                WriteRecords("FFIDCounters.txt", counters)
            End SyncLock
            LogToSyncRecord(syncId, "FFID", String.Join(", ", table.Rows.Cast(Of DataRow)().Select(Function(r) r(0) & " " & r(1) & "-" & r(2) & "/" & r(3) & "-" & r(4))))
            Return Compress(table)
        End Function

        ''' <summary>
        ''' Takes the next block of a counter and returns its last ID.
        ''' </summary>
        Private Shared Function NextBlock(ByVal counter As String()) As Integer
            Dim first As Integer = CInt(counter(1))
            counter(1) = (first + CInt(counter(2))).ToString()
            Return first + CInt(counter(2)) - 1
        End Function

#End Region

    End Class

End Namespace
