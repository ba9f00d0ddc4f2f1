' Stand-in for the central TALMEBEX services: the server folder that the proxies work on. Its path
' is the appSetting TalmebexServerFolder of the calling program. Files written here are what the
' services received; files read here are what they answer from.
Imports System.Configuration
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text

Namespace TALMEBEX.ServicesStandIn

    Friend Module ServerFolder

        Friend ReadOnly Lock As New Object

        Friend Function Root() As String
            Dim folder As String = ConfigurationManager.AppSettings("TalmebexServerFolder")
            If String.IsNullOrEmpty(folder) Then
                Throw New InvalidOperationException("The central services are not reachable: appSetting TalmebexServerFolder is not set.")
            End If
            Return Path.GetFullPath(folder)
        End Function

        Friend Function PathOf(ParamArray parts As String()) As String
            Return Path.Combine({Root()}.Concat(parts).ToArray())
        End Function

        ''' <summary>
        ''' The data lines of a file split on ";": blank lines and lines starting with # are left out.
        ''' A missing file has none.
        ''' </summary>
        Friend Function Records(ByVal fileName As String) As List(Of String())
            Dim result As New List(Of String())
            Dim file As String = PathOf(fileName)
            If Not IO.File.Exists(file) Then Return result
            SyncLock Lock
                For Each line As String In IO.File.ReadAllLines(file)
                    If line.Trim().Length > 0 AndAlso Not line.TrimStart().StartsWith("#") Then
                        result.Add(line.Split(";"c).Select(Function(f) f.Trim()).ToArray())
                    End If
                Next
            End SyncLock
            Return result
        End Function

        Friend Sub AppendLine(ByVal fileName As String, ByVal line As String)
            Dim file As String = PathOf(fileName)
            SyncLock Lock
                Directory.CreateDirectory(Path.GetDirectoryName(file))
                IO.File.AppendAllText(file, line & Environment.NewLine)
            End SyncLock
        End Sub

        Friend Sub WriteRecords(ByVal fileName As String, ByVal rows As IEnumerable(Of String()))
            SyncLock Lock
                IO.File.WriteAllLines(PathOf(fileName), rows.Select(Function(r) String.Join(";", r)))
            End SyncLock
        End Sub

        Friend Sub LogToSyncRecord(ByVal syncId As Guid, ByVal kind As String, ByVal text As String)
            AppendLine(Path.Combine("SyncRecords", syncId.ToString() & ".txt"), DateTime.Now.ToString("s") & " " & kind & " " & text)
        End Sub

        ''' <summary>
        ''' Keeps what a service received under Received\service\kind, one file a call: the public
        ''' properties of an object, or the bytes as they came.
        ''' </summary>
        Friend Function Store(ByVal service As String, ByVal kind As String, ByVal sessionId As Guid, ByVal received As Object) As String
            Dim folder As String = PathOf("Received", service, kind)
            Directory.CreateDirectory(folder)
            Dim file As String = Path.Combine(folder, DateTime.Now.ToString("yyyyMMddHHmmssfff") & "_" & Guid.NewGuid().ToString("N"))
            If TypeOf received Is Byte() Then
                IO.File.WriteAllBytes(file & ".dat", DirectCast(received, Byte()))
            Else
                Dim text As New StringBuilder("Session=" & sessionId.ToString() & Environment.NewLine & "Type=" & received.GetType().FullName & Environment.NewLine)
                For Each p As PropertyInfo In received.GetType().GetProperties()
                    Dim value As Object = p.GetValue(received, Nothing)
                    If TypeOf value Is Byte() Then
                        value = Convert.ToBase64String(DirectCast(value, Byte()))
                    ElseIf TypeOf value Is Array Then
                        value = String.Join(",", DirectCast(value, Array).Cast(Of Object)())
                    End If
                    text.AppendLine(p.Name & "=" & Convert.ToString(value))
                Next
                IO.File.WriteAllText(file & ".txt", text.ToString())
            End If
            Return file
        End Function

        ''' <summary>
        ''' The payload format of the services: the object written with the BinaryFormatter, gzip
        ''' compressed.
        ''' </summary>
        Friend Function Compress(ByVal value As Object) As Byte()
            Using output As New MemoryStream
                Using zip As New GZipStream(output, CompressionMode.Compress)
                    Call New BinaryFormatter().Serialize(zip, value)
                End Using
                Return output.ToArray()
            End Using
        End Function

        Friend Function Compress(ByVal table As DataTable) As Byte()
            Dim ds As New DataSet
            ds.Tables.Add(table)
            Return Compress(CObj(ds))
        End Function

        ''' <summary>
        ''' A table of the server's data: Data\name.txt, whose first line names the columns as
        ''' Name:Type (Int16, Int32, Int64, Boolean, String, Guid, DateTime, Double, Byte[] as base 64)
        ''' and each further line holds one row; an empty field is NULL.
        ''' </summary>
        Friend Function LoadTable(ByVal tableName As String, ByVal resultName As String) As DataTable
            Dim file As String = PathOf("Data", tableName & ".txt")
            If Not IO.File.Exists(file) Then Throw New FileNotFoundException("No data is kept for table " & tableName)
            Dim lines As String()
            SyncLock Lock
                lines = IO.File.ReadAllLines(file).Where(Function(l) l.Length > 0).ToArray()
            End SyncLock
            Dim table As New DataTable(resultName)
            For Each definition As String In lines(0).Split(";"c)
                Dim parts As String() = definition.Split(":"c)
                table.Columns.Add(parts(0).Trim(), Type.GetType("System." & parts(1).Trim(), True))
            Next
            For Each line As String In lines.Skip(1)
                Dim fields As String() = line.Split(";"c)
                Dim row As DataRow = table.NewRow()
                For i As Integer = 0 To table.Columns.Count - 1
                    Dim column As DataColumn = table.Columns(i)
                    If i >= fields.Length OrElse fields(i).Length = 0 Then
                        row(i) = DBNull.Value
                    ElseIf column.DataType Is GetType(Guid) Then
                        row(i) = New Guid(fields(i))
                    ElseIf column.DataType Is GetType(Byte()) Then
                        row(i) = Convert.FromBase64String(fields(i))
                    ElseIf column.DataType Is GetType(Boolean) Then
                        row(i) = fields(i) = "1" OrElse fields(i).Equals("true", StringComparison.OrdinalIgnoreCase)
                    Else
                        row(i) = Convert.ChangeType(fields(i), column.DataType, Globalization.CultureInfo.InvariantCulture)
                    End If
                Next
                table.Rows.Add(row)
            Next
            Return table
        End Function

    End Module

End Namespace
