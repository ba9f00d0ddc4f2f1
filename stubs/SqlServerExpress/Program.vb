' Stand-in for SQL Server Express: answers the SQL Server Browser's instance query (SSRP, UDP 1434)
' for SQLEXPRESS and speaks enough TDS on a loopback TCP port for System.Data.SqlClient. Each
' database is a SQLite file in the data folder; sa's password is kept there too.
'   SqlServerExpress.exe <data folder> [initial sa password]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Program

    Public Sub Main(ByVal args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: SqlServerExpress.exe <data folder> [initial sa password]")
            Environment.Exit(2)
        End If
        Dim server As New Server(args(0), If(args.Length > 1, args(1), Nothing))
        Dim port As Integer = server.Start()
        Console.WriteLine("SQLEXPRESS listening on 127.0.0.1:" & port & ", data folder " & server.DataFolder)
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module

Public Class Server

    Public ReadOnly DataFolder As String
    Private _tcp As TcpListener

    Public Sub New(ByVal dataFolder As String, ByVal initialPassword As String)
        Me.DataFolder = Path.GetFullPath(dataFolder)
        Directory.CreateDirectory(Me.DataFolder)
        If Not File.Exists(PasswordFile) Then
            If initialPassword Is Nothing Then Throw New ArgumentException("The data folder has no sa password yet: give the initial one.")
            File.WriteAllText(PasswordFile, initialPassword)
        End If
        Engine.CreateDatabaseFile(Me, "master")
    End Sub

    Public ReadOnly Property PasswordFile As String
        Get
            Return Path.Combine(DataFolder, "sa.password")
        End Get
    End Property

    Public Property SaPassword As String
        Get
            SyncLock Me
                Return File.ReadAllText(PasswordFile)
            End SyncLock
        End Get
        Set(ByVal value As String)
            SyncLock Me
                File.WriteAllText(PasswordFile, value)
            End SyncLock
        End Set
    End Property

    Public Function DatabaseFile(ByVal name As String) As String
        Return Path.Combine(DataFolder, name.ToUpperInvariant() & ".db")
    End Function

    Public Function Start() As Integer
        _tcp = New TcpListener(IPAddress.Loopback, 0)
        _tcp.Start()
        Dim port As Integer = CType(_tcp.LocalEndpoint, IPEndPoint).Port
        StartThread(Sub() AcceptLoop(_tcp))
        Try
            Dim tcp6 As New TcpListener(IPAddress.IPv6Loopback, port)
            tcp6.Start()
            StartThread(Sub() AcceptLoop(tcp6))
        Catch ex As SocketException
            ' No IPv6 loopback here: IPv4 alone serves.
        End Try
        ' The browser port is bound on loopback only, so clients on other machines get no answer,
        ' as they would from the SQL Server Browser.
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        StartThread(Sub() BrowserLoop(udp, port))
        Return port
    End Function

    Private Shared Sub StartThread(ByVal work As ThreadStart)
        Dim t As New Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub AcceptLoop(ByVal listener As TcpListener)
        While True
            Dim client As TcpClient = listener.AcceptTcpClient()
            StartThread(Sub() Call New TdsSession(Me, client).Run())
        End While
    End Sub

    ''' <summary>
    ''' SSRP: a CLNT_UCAST_INST request (0x04, instance name, 0) for SQLEXPRESS is answered with
    ''' SVR_RESP (0x05, length, "ServerName;…;tcp;port;;").
    ''' </summary>
    Private Shared Sub BrowserLoop(ByVal udp As UdpClient, ByVal port As Integer)
        While True
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim request As Byte() = udp.Receive(from)
            ' Only the unicast instance request is answered here. Other SSRP requests, such as the
            ' broadcast or instance-list queries, get no reply, unlike with the SQL Server
            ' Browser.
            If request.Length < 2 OrElse request(0) <> 4 Then Continue While
            Dim instance As String = Encoding.ASCII.GetString(request, 1, request.Length - 1).TrimEnd(ChrW(0))
            If Not instance.Equals("SQLEXPRESS", StringComparison.OrdinalIgnoreCase) Then Continue While
            Dim text As Byte() = Encoding.ASCII.GetBytes("ServerName;" & Environment.MachineName & ";InstanceName;SQLEXPRESS;IsClustered;No;Version;15.0.2000.5;tcp;" & port & ";;")
            Dim answer(text.Length + 2) As Byte
            answer(0) = 5
            BitConverter.GetBytes(CUShort(text.Length)).CopyTo(answer, 1)
            text.CopyTo(answer, 3)
            udp.Send(answer, answer.Length, from)
        End While
    End Sub

End Class
