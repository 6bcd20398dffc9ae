' SQL Server replacement: TDS listener that hands the work to PostgreSQL; stand-in for SQL Server, which cannot be had here.
' Usage: SqlServer <port> "<Npgsql connection string>". Listens on 127.0.0.1 only.
Module Program
    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server replacement listening on 127.0.0.1:" & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub()
                                    Dim s As New TdsSession(client, args(1))
                                    s.Run()
                                End Sub)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub
End Module

' One client connection: reads TDS messages, answers them, runs the work on its own PostgreSQL connection.
Class TdsSession
    Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' SQL_Latin1_General_CP1_CI_AS
    ReadOnly client As TcpClient, ns As NetworkStream, pgConn As String
    Dim pg As NpgsqlConnection
    Dim packetSize As Integer = 4096, packetId As Integer, resultStart As Long = -1
    ReadOnly o As New MemoryStream, w As New BinaryWriter(o)

    Sub New(c As TcpClient, cs As String)
        client = c : ns = c.GetStream() : pgConn = cs
    End Sub

    Sub Run()
        Try
            Do
                Dim hdr = ReadFull(8)
                If hdr Is Nothing Then Exit Do
                Dim type = hdr(0), msg As New MemoryStream
                Do  ' a message may span several packets; status bit 1 marks the last one (0x08, reset connection, is accepted as is)
                    Dim body = ReadFull(hdr(2) * 256 + hdr(3) - 8)
                    If body Is Nothing Then Exit Sub
                    msg.Write(body, 0, body.Length)
                    If (hdr(1) And 1) <> 0 Then Exit Do
                    hdr = ReadFull(8)
                    If hdr Is Nothing Then Exit Sub
                Loop
                Dim b = msg.ToArray()
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(b)
                    Case 1 : Batch(b)
                    Case 3 : Rpc(b)
                    Case 6 : Done(&HFD, &H20, 0, 0)   ' attention: the work is already done, acknowledge
                    Case Else : SendError("TDS message type " & type & " is not supported") : Done(&HFD, 2, 0, 0)
                End Select
                Flush()
            Loop
        Catch ex As IOException
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            client.Close()
        End Try
    End Sub

    Function ReadFull(n As Integer) As Byte()
        Dim buf(n - 1) As Byte, got = 0
        While got < n
            Dim k = ns.Read(buf, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return buf
    End Function

    ' Sends the collected tokens as tabular-result packets (type 4) of the negotiated size.
    Sub Flush()
        Dim data = o.ToArray(), pos = 0
        o.SetLength(0)
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos), last = pos + n >= data.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = 4 : pkt(1) = If(last, 1, 0) : pkt(2) = (n + 8) >> 8 : pkt(3) = (n + 8) And 255
            packetId = (packetId + 1) Mod 256 : pkt(6) = packetId
            Array.Copy(data, pos, pkt, 8, n)
            ns.Write(pkt, 0, pkt.Length)
            pos += n
            If last Then Exit Do
        Loop
    End Sub

    Sub PreLogin()
        ' VERSION (offset 11, 6 bytes), ENCRYPTION (offset 17, 1 byte) = ENCRYPT_NOT_SUP, terminator
        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
    End Sub

    ''' <summary>
    ''' Login never reads the user name or password in LOGIN7, so every login is accepted and given
    ''' a new PostgreSQL connection from the fixed connection string; SQL Server checks the
    ''' credentials and refuses a wrong password.
    ''' </summary>
    Sub Login(b As Byte())
        Dim version = BitConverter.ToUInt32(b, 4), size = BitConverter.ToInt32(b, 8)
        Dim db = Encoding.Unicode.GetString(b, BitConverter.ToUInt16(b, 68), BitConverter.ToUInt16(b, 70) * 2)
        Try
            pg = New NpgsqlConnection(pgConn)
            pg.Open()
        Catch ex As Exception
            SendError(ex.Message) : Done(&HFD, 2, 0, 0) : Return
        End Try
        ' The database the client named is only echoed back as current, with master as the old
        ' one, and never checked; SQL Server fails the login when it cannot open that database.
        EnvChange(1, db, "master")
        w.Write(CByte(&HE3)) : w.Write(CUShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        Dim name = "Microsoft SQL Server"
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + name.Length * 2)) : w.Write(CByte(1))
        w.Write(BitConverter.GetBytes(version).Reverse().ToArray())   ' the client's TDS version, high byte first
        BVar(name) : w.Write(New Byte() {16, 0, 0, 0})
        ' A requested size of 512 or more is taken with no upper bound, where SQL Server allows
        ' only 512 to 32767; a smaller request keeps 4096.
        If size >= 512 Then packetSize = size
        EnvChange(4, packetSize.ToString(), "4096")
        Done(&HFD, 0, 0, 0)
    End Sub

    Sub BVar(s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        w.Write(type) : BVar(newValue) : BVar(oldValue)
    End Sub

    Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub

    Sub SendError(message As String)
        Console.Error.WriteLine("error: " & message)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Dim server = "SqlServer"
        w.Write(CByte(&HAA)) : w.Write(CUShort(14 + 2 * (message.Length + server.Length)))
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
        BVar(server) : BVar("") : w.Write(0)
    End Sub

    ' Ends a request: a batch with DONE, an RPC with RETURNSTATUS and DONEPROC. count >= 0 reports rows affected.
    Sub Finish(rpc As Boolean, status As Integer, Optional count As Long = -1)
        If rpc Then
            If count >= 0 Then Done(&HFF, &H11, &HC5, count)
            ' The return status is always 0, where SQL Server sends the value the procedure
            ' returned.
            w.Write(CByte(&H79)) : w.Write(0)
            Done(&HFE, status, &HE0, 0)
        Else
            Done(&HFD, status Or If(count >= 0, &H10, 0), &HC5, Math.Max(count, 0))
        End If
    End Sub

    Sub Fail(ex As Exception, rpc As Boolean)
        If resultStart >= 0 Then o.SetLength(resultStart) : resultStart = -1   ' drop a half-written result set
        Dim pex = TryCast(ex, PostgresException)
        SendError(If(pex IsNot Nothing, pex.MessageText, ex.Message))
        Finish(rpc, 2)
    End Sub

    Sub EnsurePg()
        If pg.State <> ConnectionState.Open Then pg.Close() : pg.Open()
    End Sub

    Sub Batch(b As Byte())
        Dim skip = BitConverter.ToInt32(b, 0)   ' ALL_HEADERS
        RunSql(Encoding.Unicode.GetString(b, skip, b.Length - skip), New List(Of NpgsqlParameter), False)
    End Sub

    Sub Rpc(b As Byte())
        Dim r As New BinaryReader(New MemoryStream(b)), name = "", procId = 0
        r.ReadBytes(r.ReadInt32() - 4)   ' ALL_HEADERS
        Dim nameLen = r.ReadUInt16()
        If nameLen = &HFFFF Then procId = r.ReadUInt16() Else name = Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2))
        r.ReadUInt16()   ' option flags
        Dim names As New List(Of String), values As New List(Of Object)
        Try
            While r.BaseStream.Position < b.Length
                names.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c))
                r.ReadByte()   ' status flags (output parameters are taken as input)
                values.Add(ReadValue(r))
            End While
            If procId = 10 OrElse name.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                ' @stmt, @params (the declarations), then the values by name
                Dim ps As New List(Of NpgsqlParameter)
                For i = 2 To names.Count - 1
                    ps.Add(PgParam(names(i), values(i)))
                Next
                RunSql(CStr(values(0)), ps, True)
            ElseIf procId <> 0 Then
                Throw New NotSupportedException("RPC procedure id " & procId & " is not supported")
            Else
                CallProc(name, names, values)
            End If
        Catch ex As Exception
            Fail(ex, True)
        End Try
    End Sub

    ' A parameter value as the client sent it (TYPE_INFO then the value), as a .NET value; Nothing for NULL.
    Function ReadValue(r As BinaryReader) As Object
        Dim t = r.ReadByte()
        Select Case t
            Case &H26, &H68, &H6D, &H6F, &H24, &H6E   ' INTN, BITN, FLTN, DATETIMN, GUID, MONEYN
                r.ReadByte()
                Dim n = r.ReadByte()
                If n = 0 Then Return Nothing
                Dim v = r.ReadBytes(n)
                Select Case t
                    Case &H26 : Return If(n = 1, CLng(v(0)), If(n = 2, BitConverter.ToInt16(v, 0), If(n = 4, BitConverter.ToInt32(v, 0), BitConverter.ToInt64(v, 0))))
                    Case &H68 : Return v(0) <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(v, 0)), BitConverter.ToDouble(v, 0))
                    Case &H24 : Return New Guid(v)
                    Case &H6E : Return If(n = 4, BitConverter.ToInt32(v, 0), (CLng(BitConverter.ToInt32(v, 0)) << 32) Or BitConverter.ToUInt32(v, 4)) / 10000D
                    Case Else
                        If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddTicks(CLng(BitConverter.ToUInt32(v, 4) * 100000L / 3))
                End Select
            Case &H6A, &H6C   ' DECIMALN, NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte(), n = r.ReadByte()
                If n = 0 Then Return Nothing
                Dim sign = r.ReadByte(), m(15) As Byte
                Array.Copy(r.ReadBytes(n - 1), m, n - 1)
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), sign = 0, scale)
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD   ' NVARCHAR, VARCHAR, NCHAR, CHAR, VARBINARY, BINARY
                Dim max = r.ReadUInt16()
                If t <> &HA5 AndAlso t <> &HAD Then r.ReadBytes(5)   ' collation
                Dim data As Byte()
                If max = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    Dim n = r.ReadUInt16()
                    data = If(n = &HFFFF, Nothing, r.ReadBytes(n))
                End If
                Return Decode(t, data)
            Case &H63, &H23, &H22   ' NTEXT, TEXT, IMAGE
                r.ReadInt32()
                If t <> &H22 Then r.ReadBytes(5)
                Dim n = r.ReadInt32()
                Return Decode(t, If(n = -1, Nothing, r.ReadBytes(n)))
            Case Else
                Throw New NotSupportedException("parameter type 0x" & t.ToString("X2") & " is not supported")
        End Select
    End Function

    Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = r.ReadInt32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(r.ReadBytes(n), 0, n)
        Loop
    End Function

    Function Decode(t As Byte, data As Byte()) As Object
        If data Is Nothing Then Return Nothing
        Select Case t
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(data)
            Case &HA7, &HAF, &H23 : Return Encoding.Latin1.GetString(data)
            Case Else : Return data
        End Select
    End Function

    ' Values go to PostgreSQL as text of unknown type, so PostgreSQL converts them to the declared
    ' type of the function argument or column, as SQL Server converts implicitly.
    Function PgParam(name As String, v As Object) As NpgsqlParameter
        Dim p As New NpgsqlParameter(name, NpgsqlDbType.Unknown)
        If v Is Nothing Then
            p.Value = DBNull.Value
        ElseIf TypeOf v Is Boolean Then
            p.Value = If(v, "1", "0")
        ElseIf TypeOf v Is Byte() Then
            p.Value = "\x" & Convert.ToHexString(v)
        ElseIf TypeOf v Is DateTime Then
            p.Value = CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fffffff", CultureInfo.InvariantCulture)
        ElseIf TypeOf v Is IFormattable Then
            p.Value = CType(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        Else
            p.Value = v.ToString()
        End If
        Return p
    End Function

    Shared Function Quote(s As String) As String
        Return """" & s.Replace("""", """""") & """"
    End Function

    ' A statement (batch or sp_executesql): [names] become "names"; @names are bound by Npgsql by name.
    Sub RunSql(sql As String, ps As List(Of NpgsqlParameter), rpc As Boolean)
        ' Only bracketed names are rewritten; the first alternative takes a whole quoted literal
        ' and keeps it, so the brackets in 'a [b]' stay. Other T-SQL reaches PostgreSQL unchanged,
        ' so syntax only SQL Server accepts, such as TOP, fails.
        sql = Regex.Replace(sql, "'(?:[^']|'')*'|\[([^\]]*)\]", Function(m) If(m.Groups(1).Success, Quote(m.Groups(1).Value), m.Value))
        If sql.Trim().Trim(";"c) = "" Then Finish(rpc, 0) : Return
        Try
            EnsurePg()
            Using cmd As New NpgsqlCommand(sql, pg)
                cmd.Parameters.AddRange(ps.ToArray())
                Using rd = cmd.ExecuteReader()
                    Dim dml = False
                    Do
                        If rd.FieldCount > 0 Then SendResult(rd, If(rpc, &HFF, &HFD)) Else dml = True
                    Loop While rd.NextResult()
                    Finish(rpc, 0, If(dml, rd.RecordsAffected, -1))
                End Using
            End Using
        Catch ex As PostgresException When Not rpc AndAlso sql.TrimStart().StartsWith("SET ", StringComparison.OrdinalIgnoreCase)
            Finish(rpc, 0)   ' SQL Server session settings PostgreSQL does not know: harmless
        Catch ex As Exception
            Fail(ex, rpc)
        End Try
    End Sub

    ' A stored procedure call: the PostgreSQL function of that name (found case-insensitively, in any schema)
    ' with the sent parameters as named arguments. A function returning refcursors gives one result set per
    ' cursor; void gives none; any other result is sent as it is.
    Sub CallProc(raw As String, names As List(Of String), values As List(Of Object))
        EnsurePg()
        Dim name = raw.Split("."c).Last().Trim("["c, "]"c, """"c), fn = Quote(name)
        Dim argNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using look As New NpgsqlCommand("select n.nspname, p.proname, p.proargnames from pg_proc p join pg_namespace n on n.oid = p.pronamespace " &
                                        "where lower(p.proname) = lower(@n) order by pg_function_is_visible(p.oid) desc, p.proname = @n desc limit 1", pg)
            look.Parameters.AddWithValue("n", name)
            Using rd = look.ExecuteReader()
                If rd.Read() Then
                    fn = Quote(rd.GetString(0)) & "." & Quote(rd.GetString(1))
                    If Not rd.IsDBNull(2) Then
                        For Each a As String In rd.GetValue(2)
                            If a <> "" Then argNames(a) = a
                        Next
                    End If
                End If
            End Using
        End Using
        Dim args As New List(Of String)
        Using tx = pg.BeginTransaction(), cmd As New NpgsqlCommand("", pg, tx)
            For i = 0 To names.Count - 1
                Dim a As String = Nothing
                If Not argNames.TryGetValue(names(i), a) Then a = names(i)
                args.Add(Quote(a) & " => @p" & i)
                cmd.Parameters.Add(PgParam("p" & i, values(i)))
            Next
            cmd.CommandText = "select * from " & fn & "(" & String.Join(", ", args) & ")"
            Dim cursors As New List(Of String)
            Using rd = cmd.ExecuteReader()
                If rd.GetDataTypeName(0) = "refcursor" Then
                    While rd.Read()
                        For i = 0 To rd.FieldCount - 1
                            If Not rd.IsDBNull(i) Then cursors.Add(rd.GetString(i))
                        Next
                    End While
                ElseIf rd.GetDataTypeName(0) <> "void" Then
                    SendResult(rd, &HFF)
                End If
            End Using
            For Each c In cursors
                Using fetch As New NpgsqlCommand("fetch all from " & Quote(c), pg, tx), rd = fetch.ExecuteReader()
                    SendResult(rd, &HFF)
                End Using
            Next
            tx.Commit()
        End Using
        Finish(True, 0)
    End Sub

    ' One result set: COLMETADATA, the rows, DONE (or DONEINPROC) with the row count.
    Sub SendResult(rd As NpgsqlDataReader, doneToken As Byte)
        resultStart = o.Length
        Dim n = rd.FieldCount, rows As New List(Of Object())
        While rd.Read()
            Dim row(n - 1) As Object
            rd.GetValues(row)
            rows.Add(row)
        End While
        Dim kinds(n - 1) As TypeCode, big(n - 1) As Boolean, scales(n - 1) As Integer
        For i = 0 To n - 1
            Dim t = rd.GetFieldType(i)
            ' Columns get only these types: any other, such as a PostgreSQL uuid or interval, goes
            ' out as NVARCHAR text, and DateTime and DateOnly values as DATETIME, where SQL Server
            ' describes each column by its declared type.
            kinds(i) = If(t Is GetType(DateOnly), TypeCode.DateTime, Type.GetTypeCode(t))
            Select Case kinds(i)
                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Boolean, TypeCode.Double, TypeCode.Single, TypeCode.Decimal, TypeCode.DateTime
                Case Else : kinds(i) = If(t Is GetType(Byte()), TypeCode.Object, TypeCode.String)   ' Object: binary
            End Select
            For Each row In rows
                If row(i) Is DBNull.Value Then Continue For
                Select Case kinds(i)
                    Case TypeCode.String
                        row(i) = If(TypeOf row(i) Is IFormattable, CType(row(i), IFormattable).ToString(Nothing, CultureInfo.InvariantCulture), row(i).ToString())
                        big(i) = big(i) OrElse CStr(row(i)).Length > 4000
                    Case TypeCode.Object : big(i) = big(i) OrElse CType(row(i), Byte()).Length > 8000
                    Case TypeCode.Decimal : scales(i) = Math.Max(scales(i), (Decimal.GetBits(row(i))(3) >> 16) And 255)
                    Case TypeCode.DateTime
                        If TypeOf row(i) Is DateOnly Then row(i) = CType(row(i), DateOnly).ToDateTime(TimeOnly.MinValue)
                        If CDate(row(i)).Kind = DateTimeKind.Utc Then row(i) = CDate(row(i)).ToLocalTime()
                End Select
            Next
        Next
        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For i = 0 To n - 1
            w.Write(0) : w.Write(CUShort(1))   ' user type, flags: nullable
            Select Case kinds(i)
                Case TypeCode.Int16 : w.Write(New Byte() {&H26, 2})
                Case TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64 : w.Write(New Byte() {&H26, 8})
                Case TypeCode.Boolean : w.Write(New Byte() {&H68, 1})
                Case TypeCode.Double : w.Write(New Byte() {&H6D, 8})
                Case TypeCode.Single : w.Write(New Byte() {&H6D, 4})
                ' Decimals are always declared precision 38 with the largest scale in the rows:
                ' 1.5 and 2.25 give scale 2 and go out as 1.50 and 2.25, where SQL Server sends
                ' the declared precision and scale.
                Case TypeCode.Decimal : w.Write(New Byte() {&H6A, 17, 38, scales(i)})
                Case TypeCode.DateTime : w.Write(New Byte() {&H6F, 8})
                Case TypeCode.Object : w.Write(CByte(&HA5)) : w.Write(CUShort(If(big(i), &HFFFF, 8000)))
                Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(If(big(i), &HFFFF, 8000))) : w.Write(Collation)
            End Select
            BVar(rd.GetName(i))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                WriteValue(kinds(i), big(i), scales(i), row(i))
            Next
        Next
        Done(doneToken, &H11, &HC1, rows.Count)
        resultStart = -1
    End Sub

    Sub WriteValue(kind As TypeCode, big As Boolean, scale As Integer, v As Object)
        If v Is DBNull.Value Then
            If kind = TypeCode.String OrElse kind = TypeCode.Object Then
                If big Then w.Write(ULong.MaxValue) Else w.Write(CUShort(&HFFFF))
            Else
                w.Write(CByte(0))
            End If
            Return
        End If
        Select Case kind
            Case TypeCode.Int16 : w.Write(CByte(2)) : w.Write(CShort(v))
            Case TypeCode.Int32 : w.Write(CByte(4)) : w.Write(CInt(v))
            Case TypeCode.Int64 : w.Write(CByte(8)) : w.Write(CLng(v))
            Case TypeCode.Boolean : w.Write(CByte(1)) : w.Write(CByte(If(v, 1, 0)))
            Case TypeCode.Double : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case TypeCode.Single : w.Write(CByte(4)) : w.Write(CSng(v))
            Case TypeCode.Decimal
                Dim d = Math.Round(CDec(v), scale), bits = Decimal.GetBits(d)
                Dim m = ((New BigInteger(bits(2) And &HFFFFFFFFL) << 64) + (New BigInteger(bits(1) And &HFFFFFFFFL) << 32) + (bits(0) And &HFFFFFFFFL)) *
                        BigInteger.Pow(10, scale - ((bits(3) >> 16) And 255))
                Dim mb = m.ToByteArray(), buf(15) As Byte
                Array.Copy(mb, buf, Math.Min(16, mb.Length))
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(buf)
            Case TypeCode.DateTime
                Dim dt = CDate(v), days = (dt.Date - New DateTime(1900, 1, 1)).Days
                ' DATETIME counts 1/300 s, so finer parts round half to even: 12:00:00.005 gives
                ' 12960001.5, sent as 12960002 units, and a value reaching 25920000 units moves to
                ' the next day; a SQL Server datetime2 column keeps 100 ns.
                Dim t300 = CLng(Math.Round(dt.TimeOfDay.Ticks * 3 / 100000.0))
                If t300 >= 25920000 Then days += 1 : t300 -= 25920000
                w.Write(CByte(8)) : w.Write(days) : w.Write(CUInt(t300))
            Case Else
                Dim data = If(kind = TypeCode.Object, CType(v, Byte()), Encoding.Unicode.GetBytes(CStr(v)))
                If big Then
                    w.Write(CLng(data.Length))
                    If data.Length > 0 Then w.Write(data.Length) : w.Write(data)
                    w.Write(0)
                Else
                    w.Write(CUShort(data.Length)) : w.Write(data)
                End If
        End Select
    End Sub
End Class
