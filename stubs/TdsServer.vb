' Stand-in for Microsoft SQL Server (no SQL Server can be had here). It listens on 127.0.0.1:1433,
' speaks the part of TDS 7.4 that Mono's SqlClient uses (PRELOGIN without encryption, LOGIN7,
' SQL batches, RPC sp_executesql and stored procedures) and does no SQL work itself: every statement goes on to
' PostgreSQL through Npgsql, after TSql.Rewrite, as the login's user and password.
Imports System.IO

Public Class TdsServer
    Private ReadOnly PgHost As String
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub New(pgHost As String)
        Me.PgHost = pgHost
    End Sub

    Public Sub Listen(port As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            session.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim pg As NpgsqlConnection = Nothing
        Try
            Dim stream As NetworkStream = client.GetStream()
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(stream, type)
                If message Is Nothing Then Exit Do
                Select Case type
                    ' The PRELOGIN reply is fixed and ignores every option the client sent: it
                    ' always says encryption is not supported and MARS is off, whereas SQL Server
                    ' negotiates these with the client.
                    Case &H12 : Send(stream, Prelogin())
                    Case &H10 : pg = Login(message, stream)
                    Case &H1 : Send(stream, Execute(pg, Text.Encoding.Unicode.GetString(message, HeadersLength(message), message.Length - HeadersLength(message)), Nothing, False))
                    Case &H3 : Send(stream, Rpc(pg, message))
                    ' An attention packet is answered at once with a DONE carrying the attention
                    ' flag. Unlike SQL Server, nothing is cancelled, because each request in this
                    ' session has already run to its end before the next packet is read.
                    Case &H6 : Send(stream, Done(&HFD, &H20, 0, 0))
                End Select
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine("TDS session ended: " & ex.ToString())
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            client.Close()
        End Try
    End Sub

    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim body As Byte() = ReadExactly(stream, (CInt(header(2)) << 8 Or header(3)) - 8)
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Shared Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    Private Shared Sub Send(stream As Stream, data As Byte())
        Dim offset As Integer = 0, packet As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim header As Byte() = {4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, packet, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, size)
            offset += size : packet = CByte((packet + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Function HeadersLength(message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    Private Shared Function Prelogin() As Byte()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, MARS (off), terminator; then their data.
        Return {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                15, 0, 7, &HD0, 0, 0, 2, 0, 0}
    End Function

    Private Function Login(message As Byte(), stream As Stream) As NpgsqlConnection
        Dim field = Function(at As Integer) Text.Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, at), 2 * BitConverter.ToUInt16(message, at + 2))
        Dim user As String = field(40), database As String = field(68)
        Dim hidden As Byte() = Text.Encoding.Unicode.GetBytes(field(44))
        Dim password(hidden.Length - 1) As Byte
        For i As Integer = 0 To hidden.Length - 1
            Dim b As Integer = hidden(i) Xor &HA5
            password(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim pg As New NpgsqlConnection(New NpgsqlConnectionStringBuilder With {
            .Host = PgHost, .Username = user, .Password = Text.Encoding.Unicode.GetString(password),
            .Database = If(database = "", user, database)}.ConnectionString)
        Dim reply As New MemoryStream()
        Try
            pg.Open()
        Catch ex As Exception
            ' A failed PostgreSQL connection is reported under SQL Server's login-failure number.
            ' Unlike SQL Server's own text, the message also carries PostgreSQL's reason.
            WriteError(reply, 18456, "Login failed for user '" & user & "'. " & ex.Message)
            reply.Write(Done(&HFD, 2, 0, 0))
            Send(stream, reply.ToArray())
            pg.Dispose()
            Return Nothing
        End Try
        Dim env As New MemoryStream()
        env.WriteByte(1) : WriteBString(env, pg.Database) : WriteBString(env, "master")
        env.WriteByte(7) : env.WriteByte(5) : env.Write(Collation) : env.WriteByte(0)
        WriteToken(reply, &HE3, env.ToArray())
        Dim ack As New MemoryStream()
        ' LOGINACK always reports the same TDS and server version bytes, whatever the client's
        ' LOGIN7 asked for.
        ack.WriteByte(1) : ack.Write({&H74, 0, 0, 4}) : WriteBString(ack, "Microsoft SQL Server") : ack.Write({15, 0, 7, &HD0})
        WriteToken(reply, &HAD, ack.ToArray())
        reply.Write(Done(&HFD, 0, 0, 0))
        Send(stream, reply.ToArray())
        Return pg
    End Function

    Private Function Rpc(pg As NpgsqlConnection, message As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message))
        r.BaseStream.Position = HeadersLength(message)
        Dim nameLength As Integer = r.ReadUInt16()
        ' An RPC by procedure id is always taken as sp_executesql, and the id read on the next
        ' line is ignored. SQL Server instead runs the special procedure that the id names.
        Dim procedure As String = If(nameLength = &HFFFF, "sp_executesql", Nothing)
        If procedure Is Nothing Then procedure = Text.Encoding.Unicode.GetString(r.ReadBytes(2 * nameLength)) Else r.ReadUInt16()
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < message.Length
            Dim name As String = Text.Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte()))
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        ' sp_executesql: the statement, the parameters' declarations, then their values. A stored
        ' procedure is the PostgreSQL function of that name (see TSql.Rewrite), its parameters in
        ' order; the rows it changed come back as the count.
        If procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Return Execute(pg, CStr(values(0).Value), values.Skip(2).ToList(), True)
        ' A stored procedure becomes a select of the PostgreSQL function, with its parameter names
        ' in the order sent. Only a DONEPROC with the count comes back; unlike SQL Server, no
        ' RETURNSTATUS or output parameter is sent.
        Return Execute(pg, "select " & procedure & "(" & String.Join(", ", values.Select(Function(v) v.Key)) & ")", values, True, True)
    End Function

    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F
                r.ReadByte()
                Dim size As Integer = r.ReadByte()
                If size = 0 Then Return DBNull.Value
                Dim data As Byte() = r.ReadBytes(size)
                Select Case type
                    Case &H26 : Return If(size = 8, CObj(BitConverter.ToInt64(data, 0)), If(size = 4, BitConverter.ToInt32(data, 0), If(size = 2, BitConverter.ToInt16(data, 0), data(0))))
                    Case &H68 : Return CInt(data(0))
                    Case &H6D : Return If(size = 8, BitConverter.ToDouble(data, 0), CDbl(BitConverter.ToSingle(data, 0)))
                    Case Else : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) * 10 / 3.0))
                End Select
            Case &H6A, &H6C
                r.ReadByte() : r.ReadByte()
                Dim scale As Byte = r.ReadByte()
                Dim size As Integer = r.ReadByte()
                If size = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim magnitude As Byte() = r.ReadBytes(size - 1).Concat(New Byte(15) {}).ToArray()
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not positive, scale)
            Case &HE7, &HA7
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    Dim size As Integer = r.ReadUInt16()
                    data = If(size = &HFFFF, Nothing, r.ReadBytes(size))
                End If
                If data Is Nothing Then Return DBNull.Value
                Return If(type = &HE7, Text.Encoding.Unicode.GetString(data), Text.Encoding.Latin1.GetString(data))
            Case &H23, &H63
                r.ReadInt32() : r.ReadBytes(5)
                Dim size As Integer = r.ReadInt32()
                If size = -1 Then Return DBNull.Value
                Dim data As Byte() = r.ReadBytes(size)
                Return If(type = &H63, Text.Encoding.Unicode.GetString(data), Text.Encoding.Latin1.GetString(data))
            Case Else
                Throw New NotSupportedException("TDS type " & type)
        End Select
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk As Integer = r.ReadInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(r.ReadBytes(chunk))
        Loop
    End Function

    Private Function Execute(pg As NpgsqlConnection, sql As String, values As List(Of KeyValuePair(Of String, Object)), rpc As Boolean, Optional procedure As Boolean = False) As Byte()
        Dim reply As New MemoryStream()
        Dim doneToken As Byte = If(rpc, &HFE, &HFD)
        Try
            Using command As New NpgsqlCommand(TSql.Rewrite(sql), pg)
                Dim given As List(Of KeyValuePair(Of String, Object)) = If(values, New List(Of KeyValuePair(Of String, Object)))
                Dim blank = Function(value As Object) TypeOf value Is String AndAlso CStr(value).Trim() = ""
                ' SQL Server reads a blank string as 0 where it expects an integer: PostgreSQL tells where that is.
                Dim integers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                If given.Any(Function(value) blank(value.Value)) Then
                    NpgsqlCommandBuilder.DeriveParameters(command)
                    integers.UnionWith(command.Parameters.Where(Function(p) {NpgsqlTypes.NpgsqlDbType.Smallint, NpgsqlTypes.NpgsqlDbType.Integer, NpgsqlTypes.NpgsqlDbType.Bigint}.Contains(p.NpgsqlDbType)).Select(Function(p) p.ParameterName))
                    command.Parameters.Clear()
                End If
                For Each value In given
                    command.Parameters.Add(PgParameter(value.Key, If(blank(value.Value) AndAlso integers.Contains(value.Key.TrimStart("@"c)), 0, value.Value)))
                Next
                Dim changed As Long = 0, anyChange As Boolean = procedure
                If procedure Then
                    changed = CLng(command.ExecuteScalar())
                Else
                    Using reader As NpgsqlDataReader = command.ExecuteReader()
                        Do
                            If reader.FieldCount > 0 Then WriteResult(reply, reader, sql, If(rpc, &HFF, &HFD))
                        Loop While reader.NextResult()
                        For Each statement In reader.Statements
                            If statement.StatementType <> StatementType.Select Then changed += CLng(statement.Rows) : anyChange = True
                        Next
                    End Using
                End If
                reply.Write(Done(doneToken, If(anyChange, &H10, 0), If(anyChange, &HC3, 0), changed))
            End Using
        Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is InvalidOperationException
            Dim message As String = If(TypeOf ex Is PostgresException, CType(ex, PostgresException).MessageText, ex.Message)
            Console.Error.WriteLine("SQL error: " & message & " in: " & sql.Replace(vbCr, " ").Replace(vbLf, " "))
            WriteError(reply, 50000, message)
            reply.Write(Done(doneToken, 2, 0, 0))
        End Try
        Return reply.ToArray()
    End Function

    Private Shared Function PgParameter(name As String, value As Object) As NpgsqlParameter
        Dim parameter As New NpgsqlParameter(name.TrimStart("@"c), value)
        ' Strings (and NULLs) go untyped, so PostgreSQL converts them as SQL Server would.
        If TypeOf value Is String OrElse value Is DBNull.Value Then parameter.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown
        If TypeOf value Is Date Then parameter.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Timestamp
        Return parameter
    End Function

    Private Shared Sub WriteResult(reply As Stream, reader As NpgsqlDataReader, sql As String, doneToken As Byte)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        Dim names As String() = TSql.ColumnNames(sql, Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToArray())
        Dim kinds(reader.FieldCount - 1) As Char
        Dim scales(reader.FieldCount - 1) As Byte
        Dim meta As New MemoryStream()
        meta.WriteByte(&H81) : meta.Write(BitConverter.GetBytes(CUShort(reader.FieldCount)))
        For i As Integer = 0 To reader.FieldCount - 1
            meta.Write({0, 0, 0, 0, 1, 0})
            Dim type As Type = reader.GetFieldType(i)
            Dim column As Integer = i
            Select Case True
                Case type Is GetType(Integer), type Is GetType(Short), type Is GetType(Long)
                    ' Every integer column, bigint included, is described and sent as a 4-byte
                    ' int, where SQL Server describes bigint with 8 bytes.
                    kinds(i) = "i"c : meta.Write({&H26, 4})
                Case type Is GetType(Boolean)
                    kinds(i) = "b"c : meta.Write({&H68, 1})
                Case type Is GetType(Double), type Is GetType(Single)
                    kinds(i) = "f"c : meta.Write({&H6D, 8})
                Case type Is GetType(Decimal)
                    kinds(i) = "d"c
                    scales(i) = CByte(rows.Where(Function(row) TypeOf row(column) Is Decimal).Select(Function(row) CInt((Decimal.GetBits(CDec(row(column)))(3) >> 16) And 255)).DefaultIfEmpty(0).Max())
                    meta.Write({&H6A, 17, 38, scales(i)})
                Case type Is GetType(Date)
                    kinds(i) = "t"c : meta.Write({&H6F, 8})
                Case Else
                    Dim isLong As Boolean = rows.Any(Function(row) row(column) IsNot DBNull.Value AndAlso Convert.ToString(row(column), Globalization.CultureInfo.InvariantCulture).Length > 4000)
                    kinds(i) = If(isLong, "p"c, "s"c)
                    ' Every type not matched above is sent as nvarchar, sized 4000 or max by its
                    ' longest value, instead of in its own SQL Server type.
                    meta.WriteByte(&HE7) : meta.Write(If(isLong, New Byte() {&HFF, &HFF}, New Byte() {&H40, &H1F})) : meta.Write(Collation)
            End Select
            WriteBString(meta, names(i))
        Next
        reply.Write(meta.ToArray())
        For Each row In rows
            reply.WriteByte(&HD1)
            For i As Integer = 0 To row.Length - 1
                WriteColumn(reply, kinds(i), scales(i), row(i))
            Next
        Next
        reply.Write(Done(doneToken, 1 Or &H10, &HC1, rows.Count))
    End Sub

    Private Shared Sub WriteColumn(reply As Stream, kind As Char, scale As Byte, value As Object)
        Dim isNull As Boolean = value Is DBNull.Value
        Select Case kind
            Case "i"c : If isNull Then reply.WriteByte(0) Else reply.WriteByte(4) : reply.Write(BitConverter.GetBytes(Convert.ToInt32(value)))
            Case "b"c : If isNull Then reply.WriteByte(0) Else reply.WriteByte(1) : reply.WriteByte(If(CBool(value), 1, 0))
            Case "f"c : If isNull Then reply.WriteByte(0) Else reply.WriteByte(8) : reply.Write(BitConverter.GetBytes(Convert.ToDouble(value)))
            Case "d"c
                If isNull Then reply.WriteByte(0) : Return
                Dim scaled As Decimal = Decimal.Round(CDec(value), scale) * CDec(Math.Pow(10, scale))
                Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(scaled)))
                reply.WriteByte(17) : reply.WriteByte(If(scaled < 0, 0, 1))
                For part As Integer = 0 To 2
                    reply.Write(BitConverter.GetBytes(bits(part)))
                Next
                reply.Write(BitConverter.GetBytes(0))
            Case "t"c
                If isNull Then reply.WriteByte(0) : Return
                Dim moment As Date = CDate(value)
                Dim since As TimeSpan = moment - New Date(1900, 1, 1)
                reply.WriteByte(8) : reply.Write(BitConverter.GetBytes(CInt(Math.Floor(since.TotalDays))))
                reply.Write(BitConverter.GetBytes(CUInt(Math.Round((moment.TimeOfDay.TotalMilliseconds) * 0.3))))
            Case "s"c
                If isNull Then reply.Write({&HFF, &HFF}) : Return
                Dim data As Byte() = Text.Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                reply.Write(BitConverter.GetBytes(CUShort(data.Length))) : reply.Write(data)
            Case Else
                If isNull Then reply.Write(BitConverter.GetBytes(ULong.MaxValue)) : Return
                Dim data As Byte() = Text.Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                reply.Write(BitConverter.GetBytes(CLng(data.Length))) : reply.Write(BitConverter.GetBytes(data.Length)) : reply.Write(data) : reply.Write(BitConverter.GetBytes(0))
        End Select
    End Sub

    Private Shared Function Done(token As Byte, status As Integer, command As Integer, count As Long) As Byte()
        Dim data As New MemoryStream()
        data.WriteByte(token) : data.Write(BitConverter.GetBytes(CUShort(status))) : data.Write(BitConverter.GetBytes(CUShort(command))) : data.Write(BitConverter.GetBytes(count))
        Return data.ToArray()
    End Function

    Private Shared Sub WriteError(reply As Stream, number As Integer, text As String)
        Dim data As New MemoryStream()
        data.Write(BitConverter.GetBytes(number)) : data.WriteByte(1) : data.WriteByte(16)
        data.Write(BitConverter.GetBytes(CUShort(text.Length))) : data.Write(Encoding.Unicode.GetBytes(text))
        WriteBString(data, "TDS stand-in") : WriteBString(data, "") : data.Write(BitConverter.GetBytes(1))
        WriteToken(reply, &HAA, data.ToArray())
    End Sub

    Private Shared Sub WriteToken(reply As Stream, token As Byte, data As Byte())
        reply.WriteByte(token) : reply.Write(BitConverter.GetBytes(CUShort(data.Length))) : reply.Write(data)
    End Sub

    Private Shared Sub WriteBString(data As Stream, text As String)
        data.WriteByte(CByte(text.Length)) : data.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Class
