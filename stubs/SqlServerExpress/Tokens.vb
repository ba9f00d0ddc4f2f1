' Stand-in for SQL Server Express: reading and writing TDS tokens and values.

Public Class TokenWriter
    Private ReadOnly _out As New MemoryStream

    Public Sub Write(ByVal bytes As Byte())
        _out.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub [Byte](ByVal value As Integer)
        _out.WriteByte(CByte(value And &HFF))
    End Sub

    Public Sub Word(ByVal value As Integer)
        Write(BitConverter.GetBytes(CUShort(value And &HFFFF)))
    End Sub

    Public Sub BVarChar(ByVal text As String)
        [Byte](text.Length)
        Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Function ToArray() As Byte()
        Return _out.ToArray()
    End Function

    Public Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        [Byte](&HE3)
        Word(3 + (newValue.Length + oldValue.Length) * 2)
        [Byte](type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Public Sub ErrorToken(ByVal number As Integer, ByVal message As String, ByVal severity As Byte)
        ' The server name, the state and line number of 1 and the empty procedure name are fixed
        ' here, where SQL Server sends its own name and the state, line and procedure of the
        ' actual error.
        Dim server As String = "SQLEXPRESS"
        [Byte](&HAA)
        Word(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4)
        Write(BitConverter.GetBytes(number))
        [Byte](1)
        [Byte](severity)
        Word(message.Length)
        Write(Encoding.Unicode.GetBytes(message))
        BVarChar(server)
        [Byte](0)
        Write(BitConverter.GetBytes(1))
    End Sub

    Public Sub ResultSet(ByVal columns As List(Of ColumnInfo), ByVal rows As List(Of Object()))
        [Byte](&H81)
        Word(columns.Count)
        For Each c As ColumnInfo In columns
            Write(BitConverter.GetBytes(0))
            Word(&H5)
            [Byte](c.Type)
            Select Case c.Type
                Case TdsType.NVarChar
                    ' Every NVarChar column goes out with the max length marker and one fixed
                    ' collation, where SQL Server sends the column's declared length and its own
                    ' collation.
                    Word(&HFFFF)
                    Write(New Byte() {&H9, &H4, &HD0, &H0, &H34})
                Case TdsType.VarBinary
                    Word(&HFFFF)
                Case Else
                    [Byte](c.Size)
            End Select
            BVarChar(c.Name)
        Next
        For Each row As Object() In rows
            [Byte](&HD1)
            For i As Integer = 0 To columns.Count - 1
                Value(columns(i), row(i))
            Next
        Next
    End Sub

    Private Sub Value(ByVal c As ColumnInfo, ByVal v As Object)
        Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case c.Type
            Case TdsType.NVarChar, TdsType.VarBinary
                If isNull Then
                    Write(BitConverter.GetBytes(ULong.MaxValue))
                    Return
                End If
                Dim data As Byte() = If(c.Type = TdsType.NVarChar, Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)), DirectCast(v, Byte()))
                Write(BitConverter.GetBytes(CULng(data.Length)))
                If data.Length > 0 Then
                    Write(BitConverter.GetBytes(data.Length))
                    Write(data)
                End If
                Write(BitConverter.GetBytes(0))
                Return
        End Select
        If isNull Then
            [Byte](0)
            Return
        End If
        [Byte](c.Size)
        Select Case c.Type
            Case TdsType.IntN
                Dim n As Long = Convert.ToInt64(v)
                Write(BitConverter.GetBytes(n).Take(c.Size).ToArray())
            Case TdsType.BitN
                [Byte](If(Convert.ToBoolean(v), 1, 0))
            Case TdsType.GuidN
                Write(DirectCast(v, Guid).ToByteArray())
            Case TdsType.FloatN
                Write(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case TdsType.DateTimeN
                Dim d As DateTime = DirectCast(v, DateTime)
                Write(BitConverter.GetBytes(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)))
                Write(BitConverter.GetBytes(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))))
        End Select
    End Sub
End Class

''' <summary>
''' The parts of a TYPE_INFO that decide how a value is read.
''' </summary>
Public Class TypeInfo
    Public Type As Byte
    Public Length As Integer
    Public Scale As Byte
    Public IsPlp As Boolean
End Class

Public Class TokenReader
    Private ReadOnly _data As Byte()
    Public Position As Integer

    Public Sub New(ByVal data As Byte(), ByVal position As Integer)
        _data = data
        Me.Position = position
    End Sub

    Public Function [Byte]() As Byte
        Position += 1
        Return _data(Position - 1)
    End Function

    Public Function Word() As Integer
        Position += 2
        Return BitConverter.ToUInt16(_data, Position - 2)
    End Function

    Public Function Bytes(ByVal count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Array.Copy(_data, Position, result, 0, count)
        Position += count
        Return result
    End Function

    Public Sub Skip(ByVal count As Integer)
        Position += count
    End Sub

    Public Function Text(ByVal characters As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(characters * 2))
    End Function

    Public Function TypeInfo(ByVal inMetadata As Boolean) As TypeInfo
        Dim info As New TypeInfo With {.Type = [Byte]()}
        Select Case info.Type
            Case &H30, &H32 : info.Length = 1
            Case &H34 : info.Length = 2
            Case &H38 : info.Length = 4
            Case &H7F, &H3D, &H3E : info.Length = 8
            Case &H26, &H68, &H24, &H6F, &H6D, &H6E : info.Length = [Byte]()
            Case &H6A, &H6C : info.Length = [Byte]() : [Byte]() : info.Scale = [Byte]()
            Case &H28
            Case &H29, &H2A, &H2B : info.Scale = [Byte]()
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                info.Length = Word()
                info.IsPlp = info.Length = &HFFFF
                If info.Type = &HA7 OrElse info.Type = &HAF OrElse info.Type = &HE7 OrElse info.Type = &HEF Then Skip(5)
            Case &H23, &H63, &H22
                info.Length = BitConverter.ToInt32(Bytes(4), 0)
                If info.Type <> &H22 Then Skip(5)
                If inMetadata Then
                    Dim parts As Integer = [Byte]()
                    For i As Integer = 1 To parts
                        Text(Word())
                    Next
                End If
            Case Else
                ' Any type not listed, such as xml or sql_variant, is refused here, where SQL
                ' Server accepts them.
                Throw New SqlServerError(8009, "The data type 0x" & info.Type.ToString("X2") & " is not supported by this server.")
        End Select
        Return info
    End Function

    Public Function Value(ByVal info As TypeInfo) As Object
        Dim length As Integer
        Select Case info.Type
            Case &H30, &H32, &H34, &H38, &H7F, &H3D, &H3E
                length = info.Length
            Case &H28
                length = [Byte]()
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                If info.IsPlp Then Return Plp(info)
                length = Word()
                If length = &HFFFF Then Return DBNull.Value
                Return Decode(info.Type, Bytes(length), info)
            Case &H23, &H63, &H22
                Dim textLength As Integer = BitConverter.ToInt32(Bytes(4), 0)
                If textLength = -1 Then Return DBNull.Value
                Return Decode(info.Type, Bytes(textLength), info)
            Case Else
                ' Money types and types with only a scale reach Decode's Case Else and come back
                ' as raw bytes, where SQL Server reads them as money, time and date values.
                length = [Byte]()
        End Select
        If length = 0 Then Return DBNull.Value
        Return Decode(info.Type, Bytes(length), info)
    End Function

    Private Function Plp(ByVal info As TypeInfo) As Object
        Dim total As ULong = BitConverter.ToUInt64(Bytes(8), 0)
        If total = ULong.MaxValue Then Return DBNull.Value
        Dim data As New MemoryStream
        Do
            Dim chunk As Integer = BitConverter.ToInt32(Bytes(4), 0)
            If chunk = 0 Then Exit Do
            Dim part As Byte() = Bytes(chunk)
            data.Write(part, 0, part.Length)
        Loop
        Return Decode(info.Type, data.ToArray(), info)
    End Function

    Private Shared Function Decode(ByVal type As Byte, ByVal b As Byte(), ByVal info As TypeInfo) As Object
        Select Case type
            Case &H30 : Return CLng(b(0))
            Case &H32, &H68 : Return b(0) <> 0
            Case &H34, &H38, &H7F, &H26
                Dim n As Long = 0
                For i As Integer = b.Length - 1 To 0 Step -1
                    n = (n << 8) Or b(i)
                Next
                If b.Length < 8 AndAlso (b(b.Length - 1) And &H80) <> 0 Then n -= 1L << (8 * b.Length)
                Return n
            Case &H24 : Return New Guid(b)
            Case &H3E, &H6D : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H3D, &H6F
                If b.Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
            Case &H6A, &H6C
                Dim magnitude As Decimal = 0
                For i As Integer = b.Length - 1 To 1 Step -1
                    magnitude = magnitude * 256 + b(i)
                Next
                magnitude /= CDec(Math.Pow(10, info.Scale))
                ' Decimal and numeric values come back as Double, so digits beyond its precision
                ' are lost, where SQL Server keeps them exact.
                Return CDbl(If(b(0) = 1, magnitude, -magnitude))
            Case &H28 : Return New DateTime(1, 1, 1).AddDays(b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16))
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(b)
            Case &HA7, &HAF, &H23 : Return Encoding.GetEncoding(1252).GetString(b)
            Case Else : Return b
        End Select
    End Function
End Class
