' Stand-in for SQL Server: a small TDS 7.4 server that hands every statement to PostgreSQL through Npgsql.
' Usage: SqlServerStandIn <port> "<npgsql connection string>"
Module Program
    Public Pg As NpgsqlDataSource

    Sub Main(args As String())
        Pg = NpgsqlDataSource.Create(args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SqlServerStandIn listening on 127.0.0.1:" & args(0))
        Do
            Dim clientSession As New Session(listener.AcceptTcpClient())
            Dim worker As New Thread(AddressOf clientSession.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub
End Module

' One client connection. A PostgreSQL connection is taken from the pool per batch, or held while a transaction is open.
Class Session
    Shared ReadOnly None As Byte() = {}
    Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, 0} ' Latin1_General_CI_AS
    Shared ReadOnly PreLoginReply As Byte() = {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
        15, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0} ' VERSION, ENCRYPT_NOT_SUP, INSTOPT, THREADID, MARS off
    Shared LastTx As Long
    ReadOnly Client As TcpClient, Net As NetworkStream
    ReadOnly Reply As New MemoryStream, Writer As BinaryWriter
    Dim PacketSize As Integer = 4096, Failed As Boolean
    Dim Conn As NpgsqlConnection, Tx As NpgsqlTransaction, TxId As Long

    Sub New(c As TcpClient)
        Client = c : c.NoDelay = True : Net = c.GetStream() : Writer = New BinaryWriter(Reply)
    End Sub

    Sub Run()
        Try
            Do
                Dim ty, st As Integer
                Dim m = ReadMsg(ty, st)
                If m Is Nothing Then Exit Do
                Failed = False
                ' On a pool reset this only rolls back an open transaction and acknowledges it,
                ' unlike SQL Server, which also resets the session's settings and temporary
                ' objects.
                If (st And 8) <> 0 Then ' RESETCONNECTION from the client's pool
                    Try : EndTx(False) : Catch : End Try
                    Env(18, None, None)
                End If
                Select Case ty
                    Case 18 : Writer.Write(PreLoginReply)
                    Case 16 : Login(m)
                    ' The batch text goes to PostgreSQL as it is, with no translation of T-SQL,
                    ' unlike SQL Server; only statements PostgreSQL accepts will run.
                    Case 1 : Dim h = BitConverter.ToInt32(m, 0) : Exec(Encoding.Unicode.GetString(m, h, m.Length - h), Nothing, False)
                    Case 3 : Rpc(m)
                    Case 14 : TranMgr(m)
                    ' An attention is only acknowledged and nothing is cancelled, since each
                    ' request is answered in full before the next one is read.
                    Case 6 : Done(&HFD, &H20, 0, 0) ' attention
                    Case Else : Err(New Exception("Unsupported TDS request type " & ty)) : Done(&HFD, 2, 0, 0)
                End Select
                Flush()
            Loop
        Catch
        Finally
            Try : EndTx(False) : Catch : End Try
            Client.Close()
        End Try
    End Sub

    ' ---- packets ----
    Function ReadMsg(ByRef ty As Integer, ByRef st As Integer) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte, first = True
        Do
            If Not Fill(h) Then Return Nothing
            If first Then ty = h(0) : st = h(1) : first = False
            Dim b(h(2) * 256 + h(3) - 9) As Byte
            If Not Fill(b) Then Return Nothing
            ms.Write(b, 0, b.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Function Fill(b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim r = Net.Read(b, n, b.Length - n)
            If r <= 0 Then Return False
            n += r
        End While
        Return True
    End Function

    Sub Flush()
        Dim data = Reply.ToArray(), pos = 0, id = 1
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - pos)
            Dim pk(n + 7) As Byte
            pk(0) = 4 : pk(1) = If(pos + n >= data.Length, 1, 0) : pk(2) = (n + 8) >> 8 : pk(3) = (n + 8) And 255 : pk(6) = id And 255
            Array.Copy(data, pos, pk, 8, n)
            Net.Write(pk, 0, pk.Length)
            pos += n : id += 1
        Loop While pos < data.Length
        Reply.SetLength(0)
    End Sub

    ' ---- tokens ----
    Shared Function Utf16(s As String) As Byte()
        Return Encoding.Unicode.GetBytes(s)
    End Function

    Sub WriteBytes(ParamArray v As Integer())
        For Each x In v : Writer.Write(CByte(x)) : Next
    End Sub

    Sub Env(t As Integer, nv As Byte(), ov As Byte(), Optional div As Integer = 1)
        WriteBytes(&HE3) : Writer.Write(CShort(3 + nv.Length + ov.Length)) : WriteBytes(t, nv.Length \ div) : Writer.Write(nv) : WriteBytes(ov.Length \ div) : Writer.Write(ov)
    End Sub

    Sub Done(tok As Integer, st As Integer, cmd As Integer, n As Long)
        WriteBytes(tok) : Writer.Write(CShort(st)) : Writer.Write(CShort(cmd)) : Writer.Write(n)
    End Sub

    Sub Err(ex As Exception)
        Dim pe = TryCast(ex, PostgresException)
        Dim msg = If(pe IsNot Nothing, pe.MessageText, ex.Message)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        Dim mb = Utf16(msg), sb = Utf16("StandIn")
        ' Every error goes out as number 50000, state 1, class 16, whatever PostgreSQL reported,
        ' unlike SQL Server, which sends the real error number and severity.
        WriteBytes(&HAA) : Writer.Write(CShort(15 + mb.Length + sb.Length)) : Writer.Write(50000) : WriteBytes(1, 16)
        Writer.Write(CShort(msg.Length)) : Writer.Write(mb) : WriteBytes(sb.Length \ 2) : Writer.Write(sb) : WriteBytes(0) : Writer.Write(0)
        Failed = True
    End Sub

    ' ---- requests ----
    Sub Login(m As Byte())
        Dim ps = BitConverter.ToInt32(m, 8)
        If ps >= 512 AndAlso ps <= 32767 Then PacketSize = ps
        Dim db = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
        ' Any login is accepted without checking user or password, unlike SQL Server; the
        ' requested database name is only echoed back, and every statement runs on the one
        ' PostgreSQL data source.
        Env(1, Utf16(If(db = "", "master", db)), Utf16("master"), 2)
        Env(7, Collation, None)
        Env(4, Utf16(CStr(PacketSize)), Utf16(CStr(PacketSize)), 2)
        Dim pn = Utf16("SqlServerStandIn")
        WriteBytes(&HAD) : Writer.Write(CShort(10 + pn.Length)) : WriteBytes(1, &H74, 0, 0, 4, pn.Length \ 2) : Writer.Write(pn) : WriteBytes(15, 0, 7, &HD0)
        If (m(27) And &H10) <> 0 Then WriteBytes(&HAE, &HFF) ' empty FEATUREEXTACK
        Done(&HFD, 0, 0, 0)
    End Sub

    Sub TranMgr(m As Byte())
        Dim rt = BitConverter.ToUInt16(m, BitConverter.ToInt32(m, 0))
        Try
            If rt = 5 Then ' TM_BEGIN_XACT
                EndTx(False)
                Dim c = Pg.OpenConnection()
                Tx = c.BeginTransaction() : Conn = c
                TxId = Interlocked.Increment(LastTx)
                Env(8, BitConverter.GetBytes(TxId), None)
            ElseIf rt = 7 OrElse rt = 8 Then ' TM_COMMIT_XACT / TM_ROLLBACK_XACT
                Dim old = BitConverter.GetBytes(TxId)
                Try
                    EndTx(rt = 7)
                Finally
                    Env(If(rt = 7, 9, 10), None, old)
                End Try
            End If
        Catch ex As Exception
            Err(ex)
        End Try
        Done(&HFD, If(Failed, 2, 0), 0, 0)
    End Sub

    Sub EndTx(commit As Boolean)
        If Conn Is Nothing Then Return
        Try
            If commit Then Tx.Commit()
        Finally
            Conn.Dispose() : Conn = Nothing : Tx = Nothing ' closing rolls back anything left open
        End Try
    End Sub

    Sub Rpc(m As Byte())
        Dim ps As New List(Of NpgsqlParameter), name As String
        Try
            Dim p = BitConverter.ToInt32(m, 0), nl As Integer = BitConverter.ToUInt16(m, p)
            If nl = &HFFFF Then
                nl = BitConverter.ToUInt16(m, p + 2)
                name = If(nl = 10, "sp_executesql", "procedure id " & nl) : p += 6
            Else
                name = Encoding.Unicode.GetString(m, p + 2, nl * 2) : p += nl * 2 + 4
            End If
            While p < m.Length AndAlso m(p) <> &H80
                ps.Add(Param(m, p))
            End While
            ' Only sp_executesql is run; any other procedure call is answered with an error, where
            ' SQL Server would run the procedure.
            If Not name.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Throw New Exception("Only sp_executesql is supported, not " & name)
        Catch ex As Exception
            Err(ex) : WriteBytes(&H79) : Writer.Write(0) : Done(&HFE, 2, 0, 0)
            Return
        End Try
        Exec(CStr(ps(0).Value), ps.Skip(2).ToList(), True)
    End Sub

    ' Reads one RPC parameter. Numbers and dates go typed; strings and bits go as 'unknown' so PostgreSQL infers their type.
    Function Param(m As Byte(), ByRef p As Integer) As NpgsqlParameter
        Dim name = Encoding.Unicode.GetString(m, p + 1, m(p) * 2)
        p += m(p) * 2 + 2
        Dim t As Integer = m(p), ty = NpgsqlDbType.Unknown, v As Object = DBNull.Value, l As Integer
        p += 1
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F ' INTN BITN FLTN MONEYN DATETIMN
                If t = &H26 Then ty = If(m(p) = 8, NpgsqlDbType.Bigint, NpgsqlDbType.Integer)
                If t = &H6D Then ty = NpgsqlDbType.Double
                If t = &H6E Then ty = NpgsqlDbType.Numeric
                If t = &H6F Then ty = NpgsqlDbType.Timestamp
                l = m(p + 1) : p += 2
                If l > 0 Then v = Fixed(t, m, p, l)
            Case &H6A, &H6C ' DECIMALN NUMERICN
                ty = NpgsqlDbType.Numeric
                Dim sc = m(p + 2) : l = m(p + 3) : p += 4
                If l > 0 Then
                    Dim mag(15) As Byte
                    Array.Copy(m, p + 1, mag, 0, l - 1)
                    v = New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), m(p) = 0, sc)
                End If
            Case &H28, &H2A ' DATEN DATETIME2N
                ty = NpgsqlDbType.Timestamp
                Dim sc = 0
                If t = &H2A Then sc = m(p) : p += 1
                l = m(p) : p += 1
                If l > 0 Then
                    Dim tm As Long = 0
                    For i = l - 4 To 0 Step -1 : tm = tm * 256 + m(p + i) : Next
                    v = New DateTime(1, 1, 1).AddDays(m(p + l - 3) + m(p + l - 2) * 256 + m(p + l - 1) * 65536).AddTicks(tm * CLng(10 ^ (7 - sc)))
                End If
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR NCHAR VARCHAR CHAR
                Dim e = If(t = &HE7 OrElse t = &HEF, Encoding.Unicode, Encoding.Latin1)
                If BitConverter.ToUInt16(m, p) = &HFFFF Then ' PLP
                    p += 15
                    If BitConverter.ToInt64(m, p - 8) <> -1 Then
                        Dim ms As New MemoryStream
                        Do
                            l = BitConverter.ToInt32(m, p) : ms.Write(m, p + 4, l) : p += l + 4
                        Loop While l > 0
                        v = e.GetString(ms.ToArray())
                    End If
                    l = 0
                Else
                    l = BitConverter.ToUInt16(m, p + 7) : p += 9
                    If l = &HFFFF Then l = 0 Else v = e.GetString(m, p, l)
                End If
            Case &H63, &H23 ' NTEXT TEXT
                l = BitConverter.ToInt32(m, p + 9) : p += 13
                If l = -1 Then l = 0 Else v = If(t = &H63, Encoding.Unicode, Encoding.Latin1).GetString(m, p, l)
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & Hex(t) & " is not supported")
        End Select
        p += l
        Return New NpgsqlParameter(name, ty) With {.Value = v}
    End Function

    Shared Function Fixed(t As Integer, m As Byte(), p As Integer, l As Integer) As Object
        Select Case t
            Case &H26
                If l = 8 Then Return BitConverter.ToInt64(m, p)
                Return CInt(If(l = 4, BitConverter.ToInt32(m, p), If(l = 2, BitConverter.ToInt16(m, p), m(p))))
            Case &H68 : Return If(m(p) <> 0, "1", "0")
            Case &H6D : Return If(l = 4, CDbl(BitConverter.ToSingle(m, p)), BitConverter.ToDouble(m, p))
            Case &H6E : Return If(l = 4, CDec(BitConverter.ToInt32(m, p)), CDec((CLng(BitConverter.ToInt32(m, p)) << 32) Or BitConverter.ToUInt32(m, p + 4))) / 10000D
            Case Else
                If l = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(m, p)).AddMinutes(BitConverter.ToUInt16(m, p + 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, p)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, p + 4) * 10 / 3.0))
        End Select
    End Function

    ' Runs a batch on PostgreSQL and answers each result set; rpc = inside sp_executesql.
    Sub Exec(sql As String, ps As List(Of NpgsqlParameter), rpc As Boolean)
        Dim tok = If(rpc, &HFF, &HFD), c = Conn
        Try
            If c Is Nothing Then c = Pg.OpenConnection()
            Using cmd As New NpgsqlCommand(sql, c, Tx)
                If ps IsNot Nothing Then cmd.Parameters.AddRange(ps.ToArray())
                Using r = cmd.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then Rows(r, tok)
                    Loop While r.NextResult()
                    Done(tok, If(r.RecordsAffected >= 0, &H10, 0) Or If(rpc, 1, 0), 0, Math.Max(0, r.RecordsAffected))
                End Using
            End Using
        Catch ex As Exception
            Err(ex)
            If Not rpc Then Done(tok, 2, 0, 0)
        Finally
            If Conn Is Nothing AndAlso c IsNot Nothing Then c.Dispose()
        End Try
        If rpc Then WriteBytes(&H79) : Writer.Write(0) : Done(&HFE, If(Failed, 2, 0), 0, 0)
    End Sub

    Sub Rows(r As NpgsqlDataReader, tok As Integer)
        Dim n = r.FieldCount, tc(n - 1) As TypeCode, sc(n - 1) As Integer, rows As New List(Of Object())
        While r.Read()
            Dim v(n - 1) As Object
            r.GetValues(v)
            rows.Add(v)
        End While
        WriteBytes(&H81) : Writer.Write(CShort(n))
        For i = 0 To n - 1
            Dim ft = r.GetFieldType(i)
            tc(i) = If(ft Is GetType(DateOnly), TypeCode.DateTime, Type.GetTypeCode(ft))
            ' Every result column is marked nullable, small integers widen to int, decimals are
            ' declared with precision 38 and the largest scale found in the column, and every
            ' other type, text included, is sent as nvarchar(max), unlike SQL Server, which
            ' reports each column's own type and nullability.
            Writer.Write(0) : Writer.Write(CShort(1)) ' user type, nullable
            Select Case tc(i)
                Case TypeCode.Int16, TypeCode.Int32, TypeCode.Byte, TypeCode.SByte : tc(i) = TypeCode.Int32 : WriteBytes(&H26, 4)
                Case TypeCode.Int64 : WriteBytes(&H26, 8)
                Case TypeCode.Decimal
                    For Each v In rows
                        If Not IsDBNull(v(i)) Then sc(i) = Math.Max(sc(i), (Decimal.GetBits(v(i))(3) >> 16) And 255)
                    Next
                    WriteBytes(&H6A, 17, 38, sc(i))
                Case TypeCode.Single : WriteBytes(&H6D, 4)
                Case TypeCode.Double : WriteBytes(&H6D, 8)
                Case TypeCode.Boolean : WriteBytes(&H68, 1)
                Case TypeCode.DateTime : WriteBytes(&H6F, 8)
                Case Else : tc(i) = TypeCode.String : WriteBytes(&HE7, &HFF, &HFF) : Writer.Write(Collation) ' NVARCHAR(MAX)
            End Select
            Dim nm = Utf16(r.GetName(i))
            WriteBytes(nm.Length \ 2) : Writer.Write(nm)
        Next
        For Each v In rows
            WriteBytes(&HD1)
            For i = 0 To n - 1
                Dim x = v(i)
                If tc(i) = TypeCode.String Then ' PLP
                    If IsDBNull(x) Then Writer.Write(-1L) : Continue For
                    If TypeOf x Is TimeOnly Then x = CType(x, TimeOnly).ToTimeSpan()
                    Dim s = Utf16(If(TypeOf x Is String, x, Convert.ToString(x, CultureInfo.InvariantCulture)))
                    Writer.Write(CLng(s.Length))
                    If s.Length > 0 Then Writer.Write(s.Length) : Writer.Write(s)
                    Writer.Write(0)
                    Continue For
                End If
                If IsDBNull(x) Then WriteBytes(0) : Continue For
                Select Case tc(i)
                    Case TypeCode.Int32 : WriteBytes(4) : Writer.Write(CInt(x))
                    Case TypeCode.Int64 : WriteBytes(8) : Writer.Write(CLng(x))
                    Case TypeCode.Single : WriteBytes(4) : Writer.Write(CSng(x))
                    Case TypeCode.Double : WriteBytes(8) : Writer.Write(CDbl(x))
                    Case TypeCode.Boolean : WriteBytes(1, If(x, 1, 0))
                    Case TypeCode.Decimal
                        Dim d As Decimal = x, mag(15) As Byte
                        Dim bi = BigInteger.Parse(Math.Abs(d).ToString("F" & sc(i), CultureInfo.InvariantCulture).Replace(".", "")).ToByteArray()
                        Array.Copy(bi, mag, Math.Min(16, bi.Length))
                        WriteBytes(17, If(d < 0, 0, 1)) : Writer.Write(mag)
                    Case TypeCode.DateTime ' SQL datetime: days since 1900-01-01, 1/300 s ticks
                        Dim t As DateTime = If(TypeOf x Is DateOnly, CType(x, DateOnly).ToDateTime(TimeOnly.MinValue), x)
                        If t.Kind = DateTimeKind.Utc Then t = t.ToLocalTime()
                        Dim days = (t.Date - New DateTime(1900, 1, 1)).Days, tk = CLng(Math.Round(t.TimeOfDay.Ticks * 3 / 100000.0))
                        If tk >= 25920000 Then days += 1 : tk = 0
                        WriteBytes(8) : Writer.Write(days) : Writer.Write(CInt(tk))
                End Select
            Next
        Next
        Done(tok, &H11, &HC1, rows.Count)
    End Sub
End Class
