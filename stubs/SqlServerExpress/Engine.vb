' Stand-in for SQL Server Express: runs the T-SQL that the sync client and its downloaded scripts
' send, translated to SQLite. Anything else is answered with an error.
Imports Mono.Data.Sqlite

Public Class Engine

    Private Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private ReadOnly _server As Server
    Private _foreignKeys As Boolean = True
    Private _bulkTable As String
    Private _bulkColumns As List(Of String)

    Public Property Database As String

    Public Sub New(ByVal server As Server)
        _server = server
    End Sub

    Public Shared Sub CreateDatabaseFile(ByVal server As Server, ByVal name As String)
        If File.Exists(server.DatabaseFile(name)) Then Return
        Using c As New SqliteConnection("Data Source=" & server.DatabaseFile(name))
            c.Open()
            Using cmd As New SqliteCommand("CREATE TABLE IF NOT EXISTS __procedures (name TEXT PRIMARY KEY COLLATE NOCASE, body TEXT)", c)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function DatabaseExists(ByVal name As String) As Boolean
        Return File.Exists(_server.DatabaseFile(name))
    End Function

    Private Function Open() As SqliteConnection
        If Not DatabaseExists(Database) Then Throw New SqlServerError(911, "Database '" & Database & "' does not exist. Make sure that the name is entered correctly.")
        Dim c As New SqliteConnection("Data Source=" & _server.DatabaseFile(Database) & ";Pooling=False")
        c.Open()
        Using cmd As New SqliteCommand("PRAGMA busy_timeout = 60000; PRAGMA foreign_keys = " & If(_foreignKeys, "ON", "OFF"), c)
            cmd.ExecuteNonQuery()
        End Using
        Return c
    End Function

    Private Shared Function Name(ByVal text As String) As String
        Return Regex.Replace(text.Trim(), "^(\[?dbo\]?\.)", "", Options).Trim("["c, "]"c)
    End Function

#Region "Batches"

    Public Function ExecuteBatch(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim results As New List(Of StatementResult)
        Dim text As String = sql.Trim()
        Dim m As Match = Regex.Match(text, "^select @@trancount; SET FMTONLY ON select \* from (.+?) SET FMTONLY OFF", Options)
        If m.Success Then Return BulkCopyMetadata(Name(m.Groups(1).Value))

        m = Regex.Match(text, "^insert bulk (\S+) \((.*)\)", Options)
        If m.Success Then
            _bulkTable = Name(m.Groups(1).Value)
            _bulkColumns = Regex.Matches(m.Groups(2).Value, "\[([^\]]+)\]").Cast(Of Match)().Select(Function(c) c.Groups(1).Value).ToList()
            Return results
        End If

        m = Regex.Match(text, "^create\s+proc(edure)?\s+(\S+)\s+as\s+(.*)$", Options)
        If m.Success Then
            Using c As SqliteConnection = Open(), cmd As New SqliteCommand("INSERT OR REPLACE INTO __procedures (name, body) VALUES (@name, @body)", c)
                cmd.Parameters.AddWithValue("@name", Name(m.Groups(2).Value))
                cmd.Parameters.AddWithValue("@body", m.Groups(3).Value)
                cmd.ExecuteNonQuery()
            End Using
            Return results
        End If

        For Each statement As String In Split(text)
            results.AddRange(Execute(statement, parameters))
        Next
        Return results
    End Function

    ''' <summary>
    ''' The statements of a batch, split on semicolons outside quotes and brackets.
    ''' </summary>
    Private Shared Function Split(ByVal text As String) As List(Of String)
        Dim statements As New List(Of String)
        Dim current As New StringBuilder
        Dim quote As Char = Nothing
        For Each ch As Char In text
            If quote <> Nothing Then
                If ch = quote Then quote = Nothing
            ElseIf ch = "'"c Then
                quote = "'"c
            ElseIf ch = "["c Then
                quote = "]"c
            ElseIf ch = ";"c Then
                statements.Add(current.ToString())
                current.Clear()
                Continue For
            End If
            current.Append(ch)
        Next
        statements.Add(current.ToString())
        Return statements.Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToList()
    End Function

    Private Function Execute(ByVal statement As String, ByVal parameters As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim done As New List(Of StatementResult) From {New StatementResult}
        Dim m As Match

        m = Regex.Match(statement, "^use\s+\[?(\w+)\]?$", Options)
        If m.Success Then
            If Not DatabaseExists(m.Groups(1).Value) Then Throw New SqlServerError(911, "Database '" & m.Groups(1).Value & "' does not exist. Make sure that the name is entered correctly.")
            Database = m.Groups(1).Value
            done(0).NewDatabase = Database
            Return done
        End If

        ' Every SET option is accepted and ignored, so NOCOUNT, FMTONLY and the rest change
        ' nothing here, unlike SQL Server, which applies them to the session.
        If Regex.IsMatch(statement, "^set\s+\w+\s+(on|off)$", Options) Then Return done
        ' @@TRANCOUNT is always 0 here, whereas SQL Server reports the number of transactions the
        ' session has open.
        If Regex.IsMatch(statement, "^select\s+@@trancount$", Options) Then Return {Scalar(0)}.ToList()

        m = Regex.Match(statement, "^if\s+exists\s*\(\s*select\s+\*\s+from\s+sys\.objects\s+where\s+object_id\s*=\s*object_id\s*\(\s*N?'([^']+)'\s*\)\s*\)\s*select\s+1\s+else\s+select\s+0$", Options)
        If m.Success Then Return {Scalar(If(ObjectExists(Name(m.Groups(1).Value)), 1, 0))}.ToList()

        m = Regex.Match(statement, "^if\s+exists\s*\(\s*select\s+\*\s+from\s+sys\.databases\s+where\s+name\s*=\s*N?'(\w+)'\s*\)\s*(.+)$", Options)
        If m.Success Then
            If DatabaseExists(m.Groups(1).Value) Then Return Execute(m.Groups(2).Value.Trim(), parameters)
            Return done
        End If

        m = Regex.Match(statement, "^drop\s+database\s+\[?(\w+)\]?$", Options)
        If m.Success Then
            If Not DatabaseExists(m.Groups(1).Value) Then Throw New SqlServerError(3701, "Cannot drop the database '" & m.Groups(1).Value & "', because it does not exist or you do not have permission.")
            ' The file is deleted even while other sessions are using the database, whereas SQL
            ' Server refuses to drop a database that is in use.
            File.Delete(_server.DatabaseFile(m.Groups(1).Value))
            Return done
        End If

        m = Regex.Match(statement, "^create\s+database\s+\[?(\w+)\]?$", Options)
        If m.Success Then
            If DatabaseExists(m.Groups(1).Value) Then Throw New SqlServerError(1801, "Database '" & m.Groups(1).Value & "' already exists. Choose a different database name.")
            CreateDatabaseFile(_server, m.Groups(1).Value)
            Return done
        End If

        m = Regex.Match(statement, "^(backup|restore)\s+database\s+\[?(\w+)\]?\s+(to|from)\s+disk\s*=\s*(@\w+|N?'[^']*')(\s+with\s+replace)?$", Options)
        If m.Success Then
            Dim target As String = m.Groups(4).Value
            target = If(target.StartsWith("@"), CStr(parameters(target)), target.Substring(target.IndexOf("'"c) + 1).TrimEnd("'"c))
            target = target.Replace("\"c, Path.DirectorySeparatorChar)
            If m.Groups(1).Value.Equals("backup", StringComparison.OrdinalIgnoreCase) Then
                If Not DatabaseExists(m.Groups(2).Value) Then Throw New SqlServerError(911, "Database '" & m.Groups(2).Value & "' does not exist.")
                ' Missing folders of the backup path are created here, where SQL Server fails the
                ' backup instead; the backup is a plain copy of the SQLite file, not a SQL Server
                ' backup set.
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(target)))
                File.Copy(_server.DatabaseFile(m.Groups(2).Value), target, True)
            Else
                If Not File.Exists(target) Then Throw New SqlServerError(3201, "Cannot open backup device '" & target & "'. Operating system error 2(The system cannot find the file specified.).")
                File.Copy(target, _server.DatabaseFile(m.Groups(2).Value), True)
            End If
            Return done
        End If

        ' Changing the recovery model and shrinking a file do nothing here, though SQL Server
        ' carries both out.
        If Regex.IsMatch(statement, "^(alter\s+database\s+\w+\s+set\s+recovery\s+\w+|dbcc\s+shrinkfile\s*\(.*\))$", Options) Then Return done

        m = Regex.Match(statement, "^alter\s+login\s+sa\s+with\s+password\s*=\s*N?'((?:[^']|'')*)'$", Options)
        If m.Success Then
            _server.SaPassword = m.Groups(1).Value.Replace("''", "'")
            Return done
        End If

        ' One flag on this engine turns foreign key checks on or off for every table the session
        ' touches, while SQL Server changes only the named table's constraints and keeps that
        ' setting in the database for all sessions.
        m = Regex.Match(statement, "^alter\s+table\s+\S+\s+(with\s+check\s+check|check|nocheck)\s+constraint\s+all$", Options)
        If m.Success Then
            _foreignKeys = Not m.Groups(1).Value.Equals("nocheck", StringComparison.OrdinalIgnoreCase)
            Return done
        End If

        m = Regex.Match(statement, "^exec(ute)?\s+(\S+)$", Options)
        If m.Success Then Return ExecuteProcedure(Name(m.Groups(2).Value), parameters)

        Return Sqlite(statement, parameters)
    End Function

    Private Shared Function Scalar(ByVal value As Integer) As StatementResult
        Dim r As New StatementResult With {.Columns = New List(Of ColumnInfo) From {New ColumnInfo("", TdsType.IntN, 4)}}
        r.Rows.Add(New Object() {value})
        r.RowCount = 1
        Return r
    End Function

    Private Function ObjectExists(ByVal objectName As String) As Boolean
        Using c As SqliteConnection = Open(), cmd As New SqliteCommand("SELECT (SELECT COUNT(*) FROM sqlite_master WHERE name = @n COLLATE NOCASE) + (SELECT COUNT(*) FROM __procedures WHERE name = @n)", c)
            cmd.Parameters.AddWithValue("@n", objectName)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Private Function ExecuteProcedure(ByVal procedure As String, ByVal parameters As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim body As Object
        Using c As SqliteConnection = Open(), cmd As New SqliteCommand("SELECT body FROM __procedures WHERE name = @n", c)
            cmd.Parameters.AddWithValue("@n", procedure)
            body = cmd.ExecuteScalar()
        End Using
        If body Is Nothing Then Throw New SqlServerError(2812, "Could not find stored procedure '" & procedure & "'.")
        Dim text As String = Regex.Replace(CStr(body).Trim(), "^begin\s+(.*)\s+end$", "$1", Options)
        Dim results As New List(Of StatementResult)
        For Each statement As String In Split(text)
            results.AddRange(Execute(statement, parameters))
        Next
        Return results
    End Function

#End Region

#Region "SQLite"

    ''' <summary>
    ''' The T-SQL spellings that SQLite writes otherwise.
    ''' </summary>
    Private Shared Function Translate(ByVal statement As String) As String
        Dim s As String = Regex.Replace(statement, "\[?\bdbo\]?\.", "", Options)
        s = Regex.Replace(s, "with\s*\(\s*nolock\s*\)", "", Options)
        s = Regex.Replace(s, "\bN'", "'", Options)
        s = Regex.Replace(s, "\(\s*max\s*\)", "(-1)", Options)
        s = Regex.Replace(s, "\bisnull\s*\(", "ifnull(", Options)
        s = Regex.Replace(s, "\bgetdate\s*\(\s*\)", "datetime('now', 'localtime')", Options)
        Return s
    End Function

    Private Function Sqlite(ByVal statement As String, ByVal parameters As Dictionary(Of String, Object)) As List(Of StatementResult)
        Dim result As New StatementResult
        Using c As SqliteConnection = Open(), cmd As New SqliteCommand(Translate(statement), c)
            For Each p As KeyValuePair(Of String, Object) In parameters
                If Regex.IsMatch(statement, Regex.Escape(p.Key) & "\b", RegexOptions.IgnoreCase) Then cmd.Parameters.AddWithValue(p.Key, p.Value)
            Next
            Try
                If Regex.IsMatch(statement, "^(select|with)\b", Options) Then
                    Using reader As SqliteDataReader = cmd.ExecuteReader()
                        ReadResult(reader, result)
                    End Using
                Else
                    result.RowCount = cmd.ExecuteNonQuery()
                End If
            Catch ex As SqliteException
                Dim missing As Match = Regex.Match(ex.Message, "no such table: (\S+)")
                If missing.Success Then Throw New SqlServerError(208, "Invalid object name '" & missing.Groups(1).Value & "'.")
                ' Any other SQLite failure comes back as error 102, whatever its cause, where SQL
                ' Server gives each kind of error its own number.
                Throw New SqlServerError(102, ex.Message.Replace(Environment.NewLine, " "))
            End Try
        End Using
        Return New List(Of StatementResult) From {result}
    End Function

    Private Shared Sub ReadResult(ByVal reader As SqliteDataReader, ByVal result As StatementResult)
        Dim declared As New List(Of String)
        For i As Integer = 0 To reader.FieldCount - 1
            declared.Add(reader.GetDataTypeName(i))
        Next
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            For i As Integer = 0 To reader.FieldCount - 1
                row(i) = If(reader.IsDBNull(i), DBNull.Value, reader.GetValue(i))
            Next
            result.Rows.Add(row)
        End While
        result.Columns = New List(Of ColumnInfo)
        For i As Integer = 0 To reader.FieldCount - 1
            Dim index As Integer = i
            Dim sample As Object = result.Rows.Select(Function(r) r(index)).FirstOrDefault(Function(v) Not TypeOf v Is DBNull)
            result.Columns.Add(ColumnFor(reader.GetName(i), declared(i), sample))
        Next
        For Each row As Object() In result.Rows
            For i As Integer = 0 To row.Length - 1
                row(i) = ToColumn(result.Columns(i), row(i))
            Next
        Next
        result.RowCount = result.Rows.Count
    End Sub

    ''' <summary>
    ''' The TDS type of a column: from its declared SQL Server type, or from its values when it is
    ''' an expression.
    ''' </summary>
    Private Shared Function ColumnFor(ByVal columnName As String, ByVal declared As String, ByVal sample As Object) As ColumnInfo
        Dim t As String = If(declared, "").ToLowerInvariant()
        If t.Length = 0 OrElse t = "integer" OrElse t = "real" OrElse t = "text" OrElse t = "blob" OrElse t = "numeric" Then
            If TypeOf sample Is Long OrElse TypeOf sample Is Integer Then
                Dim n As Long = Convert.ToInt64(sample)
                Return New ColumnInfo(columnName, TdsType.IntN, If(n >= Integer.MinValue AndAlso n <= Integer.MaxValue, CByte(4), CByte(8)))
            End If
            If TypeOf sample Is Double Then Return New ColumnInfo(columnName, TdsType.FloatN, 8)
            If TypeOf sample Is Byte() Then Return New ColumnInfo(columnName, TdsType.VarBinary)
            Return New ColumnInfo(columnName, TdsType.NVarChar)
        End If
        If t.Contains("uniqueidentifier") Then Return New ColumnInfo(columnName, TdsType.GuidN, 16)
        If t.StartsWith("bigint") Then Return New ColumnInfo(columnName, TdsType.IntN, 8)
        If t.StartsWith("smallint") Then Return New ColumnInfo(columnName, TdsType.IntN, 2)
        If t.StartsWith("tinyint") Then Return New ColumnInfo(columnName, TdsType.IntN, 1)
        If t.StartsWith("int") Then Return New ColumnInfo(columnName, TdsType.IntN, 4)
        If t.StartsWith("bit") Then Return New ColumnInfo(columnName, TdsType.BitN, 1)
        If t.Contains("date") Then Return New ColumnInfo(columnName, TdsType.DateTimeN, 8)
        ' Decimal, numeric and money columns come back as float, so the client reads Double values
        ' instead of the Decimal values SQL Server would send.
        If t.StartsWith("float") OrElse t.StartsWith("real") OrElse t.StartsWith("decimal") OrElse t.StartsWith("numeric") OrElse t.Contains("money") Then Return New ColumnInfo(columnName, TdsType.FloatN, 8)
        If t.Contains("binary") OrElse t.StartsWith("image") Then Return New ColumnInfo(columnName, TdsType.VarBinary)
        Return New ColumnInfo(columnName, TdsType.NVarChar)
    End Function

    Private Shared Function ToColumn(ByVal c As ColumnInfo, ByVal v As Object) As Object
        If TypeOf v Is DBNull Then Return v
        Select Case c.Type
            Case TdsType.GuidN
                If TypeOf v Is Byte() Then Return New Guid(DirectCast(v, Byte()))
                If TypeOf v Is String Then Return New Guid(CStr(v))
            Case TdsType.DateTimeN
                If TypeOf v Is String Then Return DateTime.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)
            Case TdsType.VarBinary
                If Not TypeOf v Is Byte() Then Return Encoding.UTF8.GetBytes(Convert.ToString(v))
        End Select
        Return v
    End Function

#End Region

#Region "Bulk copy"

    Private Function TableColumns(ByVal table As String) As List(Of ColumnInfo)
        Dim columns As New List(Of ColumnInfo)
        Using c As SqliteConnection = Open(), cmd As New SqliteCommand("PRAGMA table_info(""" & table.Replace("""", "") & """)", c)
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    columns.Add(ColumnFor(reader.GetString(1), reader.GetString(2), Nothing))
                End While
            End Using
        End Using
        If columns.Count = 0 Then Throw New SqlServerError(208, "Invalid object name '" & table & "'.")
        Return columns
    End Function

    ''' <summary>
    ''' What SqlBulkCopy asks first: @@trancount, the table's columns (no rows) and each column's
    ''' collation (in the fourth column).
    ''' </summary>
    Private Function BulkCopyMetadata(ByVal table As String) As List(Of StatementResult)
        Dim columns As List(Of ColumnInfo) = TableColumns(table)
        Dim collations As New StatementResult With {.Columns = New List(Of ColumnInfo) From {
            New ColumnInfo("colid", TdsType.IntN, 4), New ColumnInfo("name", TdsType.NVarChar),
            New ColumnInfo("tds_collation", TdsType.VarBinary), New ColumnInfo("collation", TdsType.NVarChar)}}
        For i As Integer = 0 To columns.Count - 1
            collations.Rows.Add(New Object() {i + 1, columns(i).Name, DBNull.Value,
                                              If(columns(i).Type = TdsType.NVarChar, CObj("Latin1_General_CI_AS"), DBNull.Value)})
        Next
        collations.RowCount = columns.Count
        Return New List(Of StatementResult) From {Scalar(0), New StatementResult With {.Columns = columns}, collations}
    End Function

    Public Function InsertBulkRows(ByVal rows As List(Of Object())) As StatementResult
        If _bulkTable Is Nothing Then Throw New SqlServerError(4804, "A bulk load came without INSERT BULK.")
        Dim names As String = String.Join(", ", _bulkColumns.Select(Function(n) """" & n & """"))
        Dim values As String = String.Join(", ", _bulkColumns.Select(Function(n, i) "@p" & i))
        Using c As SqliteConnection = Open(), tx As SqliteTransaction = c.BeginTransaction()
            Using cmd As New SqliteCommand("INSERT INTO """ & _bulkTable & """ (" & names & ") VALUES (" & values & ")", c, tx)
                For Each row As Object() In rows
                    cmd.Parameters.Clear()
                    For i As Integer = 0 To _bulkColumns.Count - 1
                        cmd.Parameters.AddWithValue("@p" & i, row(i))
                    Next
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As SqliteException
                        ' Each failed row is reported as error 547, whatever SQLite's reason was.
                        ' Foreign keys are checked unless the session turned them off, whereas
                        ' SqlBulkCopy by default asks SQL Server not to check constraints.
                        Throw New SqlServerError(547, ex.Message.Replace(Environment.NewLine, " "))
                    End Try
                Next
            End Using
            tx.Commit()
        End Using
        _bulkTable = Nothing
        Return New StatementResult With {.RowCount = rows.Count}
    End Function

#End Region

End Class
