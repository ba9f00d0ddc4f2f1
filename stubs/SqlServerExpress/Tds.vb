' Stand-in for SQL Server Express: the TDS side of one client connection (pre-login without
' encryption, LOGIN7 with SQL logins, SQL batches, RPC sp_executesql, bulk load, attention).
Imports System.Net.Sockets

''' <summary>
''' A SQL Server error as the client sees it: number, class and text.
''' </summary>
Public Class SqlServerError
    Inherits Exception

    Public ReadOnly Number As Integer
    Public ReadOnly Severity As Byte

    Public Sub New(ByVal number As Integer, ByVal message As String, Optional ByVal severity As Byte = 16)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class

''' <summary>
''' One result of a statement: its columns and rows when it returns a result set, and the count of
''' rows it touched when it has one (-1 otherwise).
''' </summary>
Public Class StatementResult
    Public Columns As List(Of ColumnInfo)
    Public Rows As New List(Of Object())
    Public RowCount As Long = -1
    Public NewDatabase As String
End Class

Public Enum TdsType As Byte
    IntN = &H26
    BitN = &H68
    GuidN = &H24
    DateTimeN = &H6F
    FloatN = &H6D
    NVarChar = &HE7
    VarBinary = &HA5
End Enum

Public Class ColumnInfo
    Public Name As String
    Public Type As TdsType
    Public Size As Byte

    Public Sub New(ByVal name As String, ByVal type As TdsType, Optional ByVal size As Byte = 0)
        Me.Name = name
        Me.Type = type
        Me.Size = size
    End Sub
End Class

Public Class TdsSession

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly _server As Server
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _engine As Engine
    Private _loginDatabase As String = "master"

    Public Sub New(ByVal server As Server, ByVal client As TcpClient)
        _server = server
        _client = client
        _stream = client.GetStream()
        _engine = New Engine(server)
    End Sub

    Public Sub Run()
        Try
            While True
                Dim status As Byte = 0
                Dim type As Byte = 0
                Dim message As Byte() = ReadMessage(type, status)
                If message Is Nothing Then Exit While
                ' A connection reset only restores the login database. The engine's foreign key
                ' setting and other session state carry over, whereas SQL Server resets the whole
                ' session.
                If (status And &H18) <> 0 Then _engine.Database = _loginDatabase
                Select Case type
                    Case &H12 : Send(4, PreLoginResponse())
                    Case &H10 : If Not Login(message) Then Exit While
                    Case &H1 : Send(4, Batch(Encoding.Unicode.GetString(message, HeadersLength(message), message.Length - HeadersLength(message))))
                    Case &H3 : Send(4, Rpc(message))
                    Case &H7 : Send(4, BulkLoad(message))
                    ' An attention is acknowledged at once without cancelling anything, because
                    ' each request has already run to completion before the next message is read.
                    Case &H6 : Send(4, Done(&H20, 0, &HFD))
                    ' Transaction manager requests get a bare DONE. Begin, commit and rollback
                    ' from the client therefore have no effect, and no transaction descriptor is
                    ' sent back, unlike with SQL Server.
                    Case &HE : Send(4, Done(0, 0, &HFD))
                    Case Else : Exit While
                End Select
            End While
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Finally
            _client.Close()
        End Try
    End Sub

#Region "Packets"

    Private Function ReadExactly(ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim offset As Integer = 0
        While offset < count
            Dim read As Integer = _stream.Read(buffer, offset, count - offset)
            If read = 0 Then Return Nothing
            offset += read
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' One client message: the data of its packets up to the one marked end of message.
    ''' </summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim data As New MemoryStream
        Dim first As Boolean = True
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            If first Then
                type = header(0)
                status = header(1)
                first = False
            End If
            Dim length As Integer = header(2) * 256 + header(3)
            Dim body As Byte() = ReadExactly(length - 8)
            If body Is Nothing Then Return Nothing
            data.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Exit Do
        Loop
        Return data.ToArray()
    End Function

    Private Sub Send(ByVal type As Byte, ByVal data As Byte())
        Const maxData As Integer = 4096 - 8
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(maxData, data.Length - offset)
            Dim packet(size + 7) As Byte
            packet(0) = type
            packet(1) = If(offset + size >= data.Length, CByte(1), CByte(0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Array.Copy(data, offset, packet, 8, size)
            _stream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
        Loop While offset < data.Length
    End Sub

    Private Shared Function HeadersLength(ByVal message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

#End Region

#Region "Login"

    Private Shared Function PreLoginResponse() As Byte()
        ' VERSION 15.0.2000, ENCRYPTION not supported, INSTOPT accepted, THREADID, MARS off.
        Dim options As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim output As New MemoryStream
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            output.WriteByte(CByte(i))
            output.WriteByte(CByte(offset >> 8)) : output.WriteByte(CByte(offset And &HFF))
            output.WriteByte(0) : output.WriteByte(CByte(options(i).Length))
            offset += options(i).Length
        Next
        output.WriteByte(&HFF)
        For Each o As Byte() In options
            output.Write(o, 0, o.Length)
        Next
        Return output.ToArray()
    End Function

    Private Shared Function LoginField(ByVal message As Byte(), ByVal position As Integer) As String
        Dim offset As Integer = BitConverter.ToUInt16(message, position)
        Dim length As Integer = BitConverter.ToUInt16(message, position + 2)
        Return Encoding.Unicode.GetString(message, offset, length * 2)
    End Function

    ''' <summary>
    ''' Only sa logs in, with its current password (else 18456); the login's database must exist
    ''' (else 4060).
    ''' </summary>
    Private Function Login(ByVal message As Byte()) As Boolean
        Dim user As String = LoginField(message, 40)
        Dim passwordOffset As Integer = BitConverter.ToUInt16(message, 44)
        Dim password(BitConverter.ToUInt16(message, 46) * 2 - 1) As Byte
        For i As Integer = 0 To password.Length - 1
            Dim b As Integer = message(passwordOffset + i) Xor &HA5
            password(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Dim database As String = LoginField(message, 68)
        If database.Length = 0 Then database = "master"

        Dim w As New TokenWriter
        If Not user.Equals("sa", StringComparison.OrdinalIgnoreCase) OrElse Encoding.Unicode.GetString(password) <> _server.SaPassword Then
            w.ErrorToken(18456, "Login failed for user '" & user & "'.", 14)
            w.Write(Done(2, 0, &HFD))
            Send(4, w.ToArray())
            Return False
        End If
        If Not _engine.DatabaseExists(database) Then
            w.ErrorToken(4060, "Cannot open database """ & database & """ requested by the login. The login failed.", 11)
            w.Write(Done(2, 0, &HFD))
            Send(4, w.ToArray())
            Return False
        End If
        _loginDatabase = database
        _engine.Database = database

        w.EnvChange(1, database, "master")
        w.Byte(&HE3) : w.Word(1 + 1 + 5 + 1) : w.Byte(7) : w.Byte(5) : w.Write(Collation) : w.Byte(0)
        w.EnvChange(2, "us_english", "")
        ' The packet size stays 4096 whatever the client asked for in LOGIN7, and Send always
        ' splits at that size, whereas SQL Server normally grants the requested size.
        w.EnvChange(4, "4096", "4096")
        Dim progName As Byte() = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        w.Byte(&HAD) : w.Word(1 + 4 + 1 + progName.Length + 4)
        w.Byte(1) : w.Write(New Byte() {&H74, 0, 0, 4})
        w.Byte(CByte(progName.Length \ 2)) : w.Write(progName)
        w.Write(New Byte() {15, 0, 7, &HD0})
        If (message(27) And &H10) <> 0 Then w.Byte(&HAE) : w.Byte(&HFF)
        w.Write(Done(0, 0, &HFD))
        Send(4, w.ToArray())
        Return True
    End Function

#End Region

#Region "Requests"

    ''' <summary>
    ''' A DONE, DONEINPROC or DONEPROC token. The client counts rows affected only when the
    ''' command is not a SELECT (command &HC1).
    ''' </summary>
    Public Shared Function Done(ByVal status As Integer, ByVal count As Long, ByVal token As Byte, Optional ByVal command As Integer = 0) As Byte()
        Dim w As New TokenWriter
        w.Byte(token) : w.Word(status) : w.Word(command) : w.Write(BitConverter.GetBytes(count))
        Return w.ToArray()
    End Function

    ''' <summary>
    ''' The tokens of a batch's results: each statement's result set, then a DONE (doneToken) with
    ''' its row count. An error ends the batch.
    ''' </summary>
    Private Function Respond(ByVal run As Func(Of List(Of StatementResult)), ByVal doneToken As Byte, ByVal isRpc As Boolean) As Byte()
        Dim w As New TokenWriter
        Dim failed As Boolean = False
        Try
            Dim results As List(Of StatementResult) = run()
            For i As Integer = 0 To results.Count - 1
                Dim r As StatementResult = results(i)
                If r.NewDatabase IsNot Nothing Then w.EnvChange(1, r.NewDatabase, "")
                If r.Columns IsNot Nothing Then w.ResultSet(r.Columns, r.Rows)
                Dim status As Integer = If(r.RowCount >= 0, &H10, 0)
                If isRpc OrElse i < results.Count - 1 Then status = status Or 1
                w.Write(Done(status, Math.Max(r.RowCount, 0), doneToken, If(r.Columns Is Nothing, 0, &HC1)))
            Next
            If results.Count = 0 AndAlso Not isRpc Then w.Write(Done(0, 0, &HFD))
        Catch ex As SqlServerError
            w.ErrorToken(ex.Number, ex.Message, ex.Severity)
            failed = True
        Catch ex As Exception
            w.ErrorToken(50000, ex.Message, 16)
            failed = True
        End Try
        If isRpc Then
            w.Byte(&H79) : w.Write(BitConverter.GetBytes(If(failed, -6, 0)))
            w.Write(Done(If(failed, 2, 0), 0, &HFE))
        ElseIf failed Then
            w.Write(Done(2, 0, &HFD))
        End If
        Return w.ToArray()
    End Function

    Private Function Batch(ByVal sql As String) As Byte()
        Return Respond(Function() _engine.ExecuteBatch(sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)), &HFD, False)
    End Function

    ''' <summary>
    ''' sp_executesql (procedure ID 10 or by name): the statement, its parameter list, then the
    ''' parameters' values.
    ''' </summary>
    Private Function Rpc(ByVal message As Byte()) As Byte()
        Dim r As New TokenReader(message, HeadersLength(message))
        Dim nameLength As Integer = r.Word()
        Dim name As String = If(nameLength = &HFFFF, "#" & r.Word(), r.Text(nameLength))
        r.Word()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        ' Only the first call of an RPC message is read. The loop stops at a batch flag, so any
        ' further calls in the same message are never run, unlike with SQL Server.
        While r.Position < message.Length AndAlso message(r.Position) <> &HFF AndAlso message(r.Position) <> &H80
            Dim paramName As String = r.Text(r.Byte())
            r.Byte()
            Dim info As TypeInfo = r.TypeInfo(False)
            values.Add(New KeyValuePair(Of String, Object)(paramName, r.Value(info)))
        End While
        ' Any procedure other than sp_executesql fails with 2812, even one made with CREATE
        ' PROCEDURE, which only EXEC inside a batch reaches.
        If Not (name = "#10" OrElse name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase)) Then
            Return Respond(Function()
                               Throw New SqlServerError(2812, "Could not find stored procedure '" & name & "'.")
                           End Function, &HFF, True)
        End If
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each p As KeyValuePair(Of String, Object) In values.Skip(2)
            parameters(p.Key) = p.Value
        Next
        ' Output parameters are never sent back, as no RETURNVALUE token is written.
        Return Respond(Function() _engine.ExecuteBatch(CStr(values(0).Value), parameters), &HFF, True)
    End Function

    ''' <summary>
    ''' The rows of an INSERT BULK: the client's COLMETADATA, then a ROW token a row.
    ''' </summary>
    Private Function BulkLoad(ByVal message As Byte()) As Byte()
        Return Respond(Function()
                           Dim r As New TokenReader(message, 0)
                           Dim columns As New List(Of TypeInfo)
                           Dim rows As New List(Of Object())
                           While r.Position < message.Length
                               Select Case r.Byte()
                                   Case &H81
                                       Dim count As Integer = r.Word()
                                       For i As Integer = 1 To count
                                           r.Skip(6)
                                           Dim info As TypeInfo = r.TypeInfo(True)
                                           r.Text(r.Byte())
                                           columns.Add(info)
                                       Next
                                   Case &HD1
                                       rows.Add(columns.Select(Function(c) r.Value(c)).ToArray())
                                   Case Else
                                       Exit While
                               End Select
                           End While
                           Return New List(Of StatementResult) From {_engine.InsertBulkRows(rows)}
                       End Function, &HFD, False)
    End Function

#End Region

End Class
