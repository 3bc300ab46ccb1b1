' Stands in for SQL Server: a TDS 7.4 listener on 127.0.0.1:1433 that hands every SQL batch,
' sp_executesql call and stored-procedure call on to MariaDB (database ACC) through MySqlConnector.
Module Program
    Public MariaDbConnectionString As String
    Public Cp950 As Encoding

    Sub Main()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Cp950 = Encoding.GetEncoding(950)
        MariaDbConnectionString = If(Environment.GetEnvironmentVariable("ACC_MARIADB"), "Server=127.0.0.1;Port=3306;Database=ACC;User ID=acc;Password=acc") &
            ";AllowUserVariables=True;ConvertZeroDateTime=True"
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:1433")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New Session(client).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module

' A TDS type as it appears in TYPE_INFO: type byte, max length, precision, scale, collation.
Class TI
    Public T As Byte, L As Integer, P As Byte, S As Byte, C As Byte()
    Sub New(t As Byte, Optional l As Integer = 0, Optional p As Byte = 0, Optional s As Byte = 0)
        Me.T = t : Me.L = l : Me.P = p : Me.S = s
    End Sub
End Class

Class RpcParam
    Public Name As String, Output As Boolean, Type As TI, Value As Object
End Class

Class Session
    Shared ReadOnly Collation As Byte() = {&H4, &H4, &HD0, 0, 0} ' LCID 0x0404 (zh-TW, code page 950), CI_AS
    Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Shared TranIds As Long
    ReadOnly Client As TcpClient, Net As NetworkStream
    ReadOnly Buf As New MemoryStream()
    ReadOnly W As BinaryWriter
    Dim Db As MySqlConnection
    Dim PacketSize As Integer = 4096
    Dim TranId As Long
    ReadOnly Temps As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Sub New(c As TcpClient)
        Client = c : Net = c.GetStream() : W = New BinaryWriter(Buf)
    End Sub

    Sub Run()
        Try
            Do
                Dim type, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                Dim r As New BinaryReader(New MemoryStream(msg), Encoding.Unicode)
                Try
                    ' The reset flags only roll back and drop this session's temporary tables,
                    ' unlike SQL Server, whose connection reset also restores other session state
                    ' such as SET options.
                    If (status And &H18) <> 0 Then Reset((status And 8) <> 0)
                    Select Case type
                        Case &H12 : PreLogin()
                        Case &H10 : Login()
                        Case 1
                            SkipHeaders(r)
                            If RunText(New String(r.ReadChars(CInt((msg.Length - r.BaseStream.Position) \ 2))), Nothing, False) Then Done(&HFD, 0, 0, 0)
                        Case 3 : SkipHeaders(r) : Rpc(r)
                        Case 14 : SkipHeaders(r) : TranRequest(r)
                        ' An attention is only read between requests, so it cancels nothing and is
                        ' answered at once with an attention-acknowledging done, unlike SQL
                        ' Server, which stops the running request.
                        Case 6 : Done(&HFD, &H20, 0, 0)
                        Case Else : Throw New InvalidDataException("TDS packet type " & type)
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    Console.WriteLine(ex)
                    ErrorToken(50000, ex.Message, 16)
                    Done(&HFD, 2, 0, 0)
                End Try
                Send(True)
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
        Catch ex As Exception
            Console.WriteLine(ex)
        Finally
            Db?.Dispose()
            Client.Close()
        End Try
    End Sub

    ' ---- packets ----
    Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream(), hdr(7) As Byte, first = True
        Do
            If Not ReadFull(hdr) Then Return Nothing
            Dim body(hdr(2) * 256 + hdr(3) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            If first Then type = hdr(0) : status = hdr(1) : first = False
            ms.Write(body, 0, body.Length)
            If (hdr(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Function ReadFull(buf As Byte()) As Boolean
        Dim n = 0
        While n < buf.Length
            Dim k = Net.Read(buf, n, buf.Length - n)
            If k <= 0 Then Return False
            n += k
        End While
        Return True
    End Function

    ' Sends the buffered tokens as type 4 packets; the last, short packet only when final.
    Sub Send(final As Boolean)
        Dim data = Buf.ToArray(), pos = 0, room = PacketSize - 8
        While data.Length - pos > room OrElse (final AndAlso (pos < data.Length OrElse pos = 0))
            Dim n = Math.Min(room, data.Length - pos), last = final AndAlso pos + n = data.Length
            ' Every packet carries packet number 1 and session id 0, unlike SQL Server, which
            ' numbers the packets of a response in turn.
            Dim hdr As Byte() = {4, If(last, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, 1, 0}
            Net.Write(hdr, 0, 8) : Net.Write(data, pos, n)
            pos += n
            If last Then Exit While
        End While
        Buf.SetLength(0)
        Buf.Write(data, pos, data.Length - pos)
    End Sub

    ' ---- tokens ----
    Sub BVar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token whose body starts with a 2-byte length.
    Sub Tok(type As Byte, body As Action(Of BinaryWriter))
        Dim ms As New MemoryStream(), bw As New BinaryWriter(ms)
        body(bw)
        W.Write(type) : W.Write(CUShort(ms.Length)) : W.Write(ms.ToArray())
    End Sub

    Sub EnvChange(kind As Byte, newVal As Byte(), oldVal As Byte())
        Tok(&HE3, Sub(w)
                      w.Write(kind)
                      w.Write(CByte(newVal.Length)) : w.Write(newVal)
                      w.Write(CByte(oldVal.Length)) : w.Write(oldVal)
                  End Sub)
    End Sub

    Sub EnvString(kind As Byte, newVal As String, oldVal As String)
        Tok(&HE3, Sub(w)
                      w.Write(kind) : BVar(w, newVal) : BVar(w, oldVal)
                  End Sub)
    End Sub

    Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        W.Write(token) : W.Write(CUShort(status)) : W.Write(CUShort(curCmd)) : W.Write(count)
    End Sub

    Sub ErrorToken(number As Integer, message As String, severity As Byte)
        Console.WriteLine($"error {number}: {message}")
        Tok(&HAA, Sub(w)
                      w.Write(number) : w.Write(CByte(1)) : w.Write(severity)
                      w.Write(CUShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
                      BVar(w, "ACC") : BVar(w, "") : w.Write(1)
                  End Sub)
    End Sub

    ' ---- login ----
    Sub PreLogin()
        ' The same fixed option values answer every pre-login, whatever the client sent, so
        ' nothing such as encryption is negotiated, unlike SQL Server.
        Dim data As Byte() = {16, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
        Dim opts As Integer()() = {({0, 6}), ({1, 1}), ({2, 1}), ({3, 4}), ({4, 1})}
        Dim off = opts.Length * 5 + 1
        For Each o In opts
            W.Write(CByte(o(0))) : W.Write(CByte(off >> 8)) : W.Write(CByte(off And 255)) : W.Write(CByte(0)) : W.Write(CByte(o(1)))
            off += o(1)
        Next
        W.Write(CByte(&HFF)) : W.Write(data)
    End Sub

    ''' <summary>
    ''' The login packet is never read: any user name and password is accepted whenever MariaDB
    ''' opens, unlike SQL Server, which checks the login.
    ''' </summary>
    Sub Login()
        Try
            Db = New MySqlConnection(MariaDbConnectionString)
            Db.Open()
            Exec("SET SESSION TRANSACTION ISOLATION LEVEL READ COMMITTED")
        Catch ex As Exception
            ErrorToken(4060, "Cannot open database ""ACC"" requested by the login. " & ex.Message, 11)
            Done(&HFD, 2, 0, 0)
            Return
        End Try
        EnvString(1, "ACC", "master")
        EnvChange(7, Collation, {})
        ' The packet size stays 4096 and is reported as unchanged, whatever size the client asked
        ' for, unlike SQL Server, which takes the client's requested size.
        EnvString(4, PacketSize.ToString(), PacketSize.ToString())
        Tok(&HAD, Sub(w)
                      ' The TDS version in this acknowledgement is fixed whatever the client
                      ' proposed, unlike SQL Server, which answers with the version it agrees to.
                      w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
                      BVar(w, "Microsoft SQL Server") : w.Write(New Byte() {16, 0, 0, 0})
                  End Sub)
        Done(&HFD, 0, 0, 0)
    End Sub

    Sub SkipHeaders(r As BinaryReader)
        r.BaseStream.Position = r.ReadInt32()
    End Sub

    ' Reset flag of a pooled connection: drop the session's temporary tables, and roll back unless told to keep the transaction.
    Sub Reset(withTran As Boolean)
        If withTran Then Exec("ROLLBACK") : TranId = 0
        DropTemps(Temps)
        EnvChange(18, {}, {})
    End Sub

    Sub DropTemps(names As IEnumerable(Of String))
        For Each t In names.ToList()
            Exec("DROP TEMPORARY TABLE IF EXISTS " & t)
            Temps.Remove(t)
        Next
    End Sub

    Sub Exec(sql As String)
        If Db.State <> ConnectionState.Open Then Db.Close() : Db.Open()
        Using cmd As New MySqlCommand(sql, Db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ---- transactions ----
    Sub TranRequest(r As BinaryReader)
        Dim kind = r.ReadUInt16()
        Try
            ' Only begin, commit and rollback are acted on, and the isolation level and name sent
            ' with a begin are ignored. Any other request is answered with success without doing
            ' anything, unlike SQL Server.
            Select Case kind
                Case 5 ' begin
                    Exec("START TRANSACTION")
                    TranId = Interlocked.Increment(TranIds)
                    EnvChange(8, BitConverter.GetBytes(TranId), {})
                Case 7, 8 ' commit, rollback
                    Exec(If(kind = 7, "COMMIT", "ROLLBACK"))
                    EnvChange(CByte(kind + 2), {}, BitConverter.GetBytes(TranId))
                    TranId = 0
            End Select
            Done(&HFD, 0, 0, 0)
        Catch ex As MySqlException
            SendError(ex, "")
            Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    ' ---- RPC ----
    Sub Rpc(r As BinaryReader)
        Dim nameLen = r.ReadUInt16(), name As String
        If nameLen = &HFFFF Then
            Dim id = r.ReadUInt16()
            ' Only id 10 is mapped, to sp_executesql. SQL Server also runs the other well-known
            ' procedures by id, but here they are sought as procedures named # followed by the id.
            name = If(id = 10, "sp_executesql", "#" & id)
        Else
            name = New String(r.ReadChars(nameLen))
        End If
        r.ReadUInt16()
        Dim prms As New List(Of RpcParam)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim p As New RpcParam With {.Name = New String(r.ReadChars(r.ReadByte()))}
            p.Output = (r.ReadByte() And 1) <> 0
            p.Type = ReadTI(r)
            p.Value = ReadVal(r, p.Type)
            prms.Add(p)
        End While
        If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim values = prms.Skip(2).Select(Function(p) New MySqlParameter(p.Name, p.Value)).ToList()
            Dim ok = RunText(CStr(prms(0).Value), values, True)
            Done(&HFE, If(ok, 0, 2), &HE0, 0)
        Else
            CallProc(name, prms)
        End If
    End Sub

    Sub CallProc(name As String, prms As List(Of RpcParam))
        name = name.Split("."c).Last().Trim("["c, "]"c)
        Dim args As New List(Of String), outs As New List(Of (Index As Integer, Var As String))
        Dim values As New List(Of MySqlParameter), found = False
        Using cmd As New MySqlCommand("SELECT p.PARAMETER_NAME, p.PARAMETER_MODE FROM information_schema.ROUTINES r LEFT JOIN information_schema.PARAMETERS p " &
                "ON p.SPECIFIC_SCHEMA = r.ROUTINE_SCHEMA AND p.SPECIFIC_NAME = r.ROUTINE_NAME AND p.ORDINAL_POSITION > 0 " &
                "WHERE r.ROUTINE_SCHEMA = DATABASE() AND r.ROUTINE_NAME = @n AND r.ROUTINE_TYPE = 'PROCEDURE' ORDER BY p.ORDINAL_POSITION", Db)
            cmd.Parameters.AddWithValue("@n", name)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    found = True
                    If rd.IsDBNull(0) Then Continue While
                    Dim i = args.Count, pn = rd.GetString(0), mode = rd.GetString(1)
                    Dim k = prms.FindIndex(Function(p) p.Name.TrimStart("@"c).Equals(pn, StringComparison.OrdinalIgnoreCase))
                    If k >= 0 Then values.Add(New MySqlParameter("@p" & i, prms(k).Value))
                    If mode = "IN" Then
                        args.Add(If(k >= 0, "@p" & i, "NULL"))
                    Else
                        args.Add("@_o" & i)
                        If k >= 0 AndAlso prms(k).Output Then outs.Add((k, "@_o" & i))
                    End If
                End While
            End Using
        End Using
        If Not found Then
            ErrorToken(2812, $"找不到預存程序 '{name}'。", 16)
            Done(&HFE, 2, &HE0, 0)
            Return
        End If
        Try
            Run($"CALL `{name}`({String.Join(", ", args)})", values, True, True)
            ' The return status is always 0 whatever the procedure did, unlike SQL Server, which
            ' sends the procedure's RETURN value.
            W.Write(CByte(&H79)) : W.Write(0)
            If outs.Count > 0 Then
                Using cmd As New MySqlCommand("SELECT " & String.Join(", ", outs.Select(Function(o) o.Var)), Db), rd = cmd.ExecuteReader()
                    rd.Read()
                    For j = 0 To outs.Count - 1
                        Dim p = prms(outs(j).Index)
                        W.Write(CByte(&HAC)) : W.Write(CUShort(outs(j).Index)) : BVar(W, p.Name)
                        W.Write(CByte(1)) : W.Write(0) : W.Write(CUShort(1))
                        WriteTI(p.Type) : WriteVal(p.Type, rd.GetValue(j))
                    Next
                End Using
            End If
            Done(&HFE, 0, &HE0, 0)
        Catch ex As MySqlException
            SendError(ex, "EXECUTE " & name)
            Done(&HFE, 2, &HE0, 0)
        End Try
    End Sub

    ' ---- statements ----
    ' Runs T-SQL text statement by statement; stops at the first error. Returns False after an error.
    Function RunText(sql As String, values As List(Of MySqlParameter), inProc As Boolean) As Boolean
        Dim made As New List(Of String), stmt = sql
        Try
            For Each stmt In TSql.Translate(sql)
                Dim m = Regex.Match(stmt, "^CREATE TEMPORARY TABLE (`#\w+`)")
                If m.Success Then
                    Exec("DROP TEMPORARY TABLE IF EXISTS " & m.Groups(1).Value)
                    Temps.Add(m.Groups(1).Value) : made.Add(m.Groups(1).Value)
                End If
                Run(stmt, values, inProc, True)
            Next
            Return True
        Catch ex As MySqlException
            SendError(ex, stmt)
            ' The batch stops at the first MariaDB error, unlike SQL Server, where many statement
            ' errors, such as a key violation, end only that statement and the batch goes on.
            If Not inProc Then Done(&HFD, 2, 0, 0)
            Return False
        Finally
            If inProc Then DropTemps(made)
        End Try
    End Function

    ' Runs one MariaDB statement, sending its result sets and its row count.
    Sub Run(sql As String, values As List(Of MySqlParameter), inProc As Boolean, count As Boolean)
        Dim tok As Byte = If(inProc, &HFF, &HFD)
        If Db.State <> ConnectionState.Open Then Db.Close() : Db.Open()
        Using cmd As New MySqlCommand(sql, Db) With {.CommandTimeout = 0}
            If values IsNot Nothing Then
                For Each v In values
                    cmd.Parameters.Add(New MySqlParameter(v.ParameterName, v.Value))
                Next
            End If
            Using rd = cmd.ExecuteReader()
                Do
                    If rd.FieldCount > 0 Then
                        Dim types = ColumnTypes(rd)
                        W.Write(CByte(&H81)) : W.Write(CUShort(types.Length))
                        For i = 0 To types.Length - 1
                            W.Write(0) : W.Write(CUShort(9)) : WriteTI(types(i))
                            Dim n = rd.GetName(i)
                            BVar(W, If(n.Length > 128, n.Substring(0, 128), n))
                        Next
                        Dim rows = 0L
                        While rd.Read()
                            W.Write(CByte(&HD1))
                            For i = 0 To types.Length - 1
                                WriteVal(types(i), rd.GetValue(i))
                            Next
                            rows += 1
                            If Buf.Length > 65536 Then Send(False)
                        End While
                        Done(tok, &H11, &HC1, rows)
                    End If
                Loop While rd.NextResult()
                rd.Close()
                If count AndAlso rd.RecordsAffected >= 0 Then Done(tok, &H11, &HC3, rd.RecordsAffected)
            End Using
        End Using
    End Sub

    Sub SendError(ex As MySqlException, sql As String)
        Dim e = TSql.MapError(ex.Number, ex.Message, sql)
        ErrorToken(e.Number, e.Message, e.Severity)
    End Sub

    ' ---- types and values ----
    Function ColumnTypes(rd As MySqlDataReader) As TI()
        Dim schema = rd.GetColumnSchema()
        Dim res(rd.FieldCount - 1) As TI
        For i = 0 To res.Length - 1
            Dim c = schema(i), t = rd.GetFieldType(i)
            Select Case Type.GetTypeCode(t)
                Case TypeCode.Boolean : res(i) = New TI(&H68, 1)
                Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : res(i) = New TI(&H26, 4)
                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : res(i) = New TI(&H26, If(String.IsNullOrEmpty(c.BaseTableName), 4, 8))
                Case TypeCode.Single, TypeCode.Double : res(i) = New TI(&H6D, 8)
                Case TypeCode.DateTime : res(i) = New TI(&H6F, 8)
                Case TypeCode.Decimal
                    Dim p = If(c.NumericPrecision, 18), s = If(c.NumericScale, 0)
                    If p > 38 Then p = 38
                    s = Math.Min(s, Math.Min(p, 20))
                    res(i) = New TI(&H6A, DecLen(p), CByte(Math.Max(p, 1)), CByte(s))
                Case Else
                    If t Is GetType(Byte()) Then
                        res(i) = New TI(&HA5, &HFFFF)
                    Else
                        Dim size = If(c.ColumnSize, 0)
                        res(i) = New TI(&HE7, If(size > 0 AndAlso size <= 4000, size * 2, &HFFFF))
                    End If
            End Select
        Next
        Return res
    End Function

    Shared Function DecLen(p As Integer) As Integer
        Return If(p <= 9, 5, If(p <= 19, 9, If(p <= 28, 13, 17)))
    End Function

    Sub WriteTI(ti As TI)
        W.Write(ti.T)
        Select Case ti.T
            Case &H26, &H68, &H6D, &H6F : W.Write(CByte(ti.L))
            Case &H6A, &H6C : W.Write(CByte(ti.L)) : W.Write(ti.P) : W.Write(ti.S)
            Case &HA5 : W.Write(CUShort(ti.L))
            Case &HA7, &HAF, &HE7, &HEF : W.Write(CUShort(ti.L)) : W.Write(If(ti.C, Collation))
        End Select
    End Sub

    Sub WriteVal(ti As TI, v As Object)
        Dim isNull = v Is Nothing OrElse IsDBNull(v)
        ' Dates before 1753 go out as NULL rather than failing, since SQL Server's datetime cannot
        ' hold them.
        If TypeOf v Is DateTime AndAlso CDate(v) < #1/1/1753# Then isNull = True
        Select Case ti.T
            Case &HA5, &HA7, &HAF, &HE7, &HEF
                Dim b As Byte() = Nothing
                If Not isNull Then
                    If TypeOf v Is Byte() AndAlso ti.T = &HA5 Then
                        b = DirectCast(v, Byte())
                    Else
                        Dim s = If(TypeOf v Is Byte(), Encoding.UTF8.GetString(DirectCast(v, Byte())), Convert.ToString(v, Inv))
                        b = If(ti.T = &HA7 OrElse ti.T = &HAF, Cp950.GetBytes(s), Encoding.Unicode.GetBytes(s))
                    End If
                End If
                If ti.L = &HFFFF Then
                    If isNull Then W.Write(ULong.MaxValue) : Return
                    W.Write(CULng(b.Length))
                    If b.Length > 0 Then W.Write(b.Length) : W.Write(b)
                    W.Write(0)
                ElseIf isNull Then
                    W.Write(UShort.MaxValue)
                Else
                    W.Write(CUShort(b.Length)) : W.Write(b)
                End If
                Return
        End Select
        If isNull Then W.Write(CByte(0)) : Return
        Select Case ti.T
            Case &H26
                W.Write(CByte(ti.L))
                If ti.L = 4 Then W.Write(Convert.ToInt32(v)) Else W.Write(Convert.ToInt64(v))
            Case &H68 : W.Write(CByte(1)) : W.Write(CByte(If(Convert.ToBoolean(v), 1, 0)))
            Case &H6D : W.Write(CByte(8)) : W.Write(Convert.ToDouble(v))
            Case &H6F
                Dim d = Convert.ToDateTime(v, Inv), days = (d.Date - #1/1/1900#).Days
                Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                W.Write(CByte(8)) : W.Write(days) : W.Write(CUInt(ticks))
            Case &H6A, &H6C
                Dim d = Decimal.Round(Convert.ToDecimal(v, Inv), ti.S)
                Dim big = BigInteger.Parse(Math.Abs(d).ToString("F" & ti.S, Inv).Replace(".", ""))
                Dim len = DecLen(ti.P), mag(len - 2) As Byte, raw = big.ToByteArray()
                Array.Copy(raw, mag, Math.Min(raw.Length, mag.Length))
                W.Write(CByte(len)) : W.Write(CByte(If(d < 0, 0, 1))) : W.Write(mag)
            Case Else
                Throw New NotSupportedException("TDS type " & ti.T)
        End Select
    End Sub

    Function ReadTI(r As BinaryReader) As TI
        Dim ti As New TI(r.ReadByte())
        Select Case ti.T
            Case &H26, &H68, &H6D, &H6F : ti.L = r.ReadByte()
            Case &H6A, &H6C : ti.L = r.ReadByte() : ti.P = r.ReadByte() : ti.S = r.ReadByte()
            Case &HA5, &HAD : ti.L = r.ReadUInt16()
            Case &HA7, &HAF, &HE7, &HEF : ti.L = r.ReadUInt16() : ti.C = r.ReadBytes(5)
            Case Else : Throw New NotSupportedException("TDS parameter type " & ti.T)
        End Select
        Return ti
    End Function

    ' VarChar bytes are code page 950; Chr(255) arrives as 0xFF (U+F8F8) and goes on as U+FFFF, which sorts after every ID.
    Shared Function Chr255ToMaxChar(s As String) As String
        Return s.Replace(ChrW(&HF8F8), ChrW(&HFFFF)).Replace(ChrW(&HFF), ChrW(&HFFFF))
    End Function

    Function ReadVal(r As BinaryReader, ti As TI) As Object
        Select Case ti.T
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF
                Dim b As Byte()
                If ti.L = &HFFFF Then
                    If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                    Dim ms As New MemoryStream()
                    Do
                        Dim n = r.ReadInt32()
                        If n = 0 Then Exit Do
                        ms.Write(r.ReadBytes(n))
                    Loop
                    b = ms.ToArray()
                Else
                    Dim n = r.ReadUInt16()
                    If n = &HFFFF Then Return DBNull.Value
                    b = r.ReadBytes(n)
                End If
                If ti.T = &HA5 OrElse ti.T = &HAD Then Return b
                Return Chr255ToMaxChar(If(ti.T = &HA7 OrElse ti.T = &HAF, Cp950, Encoding.Unicode).GetString(b))
        End Select
        Dim len = r.ReadByte()
        If len = 0 Then Return DBNull.Value
        Dim v = r.ReadBytes(len)
        Select Case ti.T
            Case &H26 : Return If(len = 1, CInt(v(0)), If(len = 2, BitConverter.ToInt16(v, 0), If(len = 4, BitConverter.ToInt32(v, 0), BitConverter.ToInt64(v, 0))))
            Case &H68 : Return v(0) <> 0
            Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(v, 0)), BitConverter.ToDouble(v, 0))
            Case &H6F
                If len = 4 Then Return #1/1/1900#.AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2))
                Return #1/1/1900#.AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v, 4) / 0.3))
            Case Else ' &H6A, &H6C
                Dim m(11) As Byte
                Array.Copy(v, 1, m, 0, Math.Min(12, len - 1))
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), v(0) = 0, ti.S)
        End Select
    End Function
End Class
