' Stand-in for SQL Server, used only where no SQL Server runs: one client connection, speaking the
' part of TDS 7.4 that Mono's SqlClient and FreeTDS's ODBC driver use (PRELOGIN without
' encryption, LOGIN7, SQL batches, sp_executesql and FreeTDS's sp_prepare family, attention,
' result sets, row counts, errors).
Imports System.Net.Sockets
Imports System.Numerics

Class Session
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly client As TcpClient
    Private ReadOnly net As NetworkStream
    Private ReadOnly out As New Buf
    Private packetSize As Integer = 4096
    Private loginDb As String = "master"
    Private db As Database
    Private ReadOnly prepared As New Dictionary(Of Integer, String())
    Private ReadOnly inbox As New Concurrent.BlockingCollection(Of Tuple(Of Byte, Byte, Byte()))

    Sub New(c As TcpClient)
        client = c
        client.NoDelay = True
        net = c.GetStream()
    End Sub

    Sub Run()
        Dim reader As New Threading.Thread(AddressOf Receive)
        reader.IsBackground = True
        reader.Start()
        Try
            For Each item In inbox.GetConsumingEnumerable()
                Dim type = item.Item1, status = item.Item2, msg = item.Item3
                Try
                    ' A pooled connection taken again by SqlClient goes back to its login database.
                    If (status And &H18) <> 0 AndAlso db IsNot Nothing AndAlso Not db.Name.Equals(loginDb, StringComparison.OrdinalIgnoreCase) Then
                        db.Dispose()
                        db = Database.Open(loginDb)
                    End If
                    Select Case type
                        Case &H12 : PreLogin()
                        Case &H10 : Login(msg)
                        Case &H1 : Execute(Encoding.Unicode.GetString(msg, BitConverter.ToInt32(msg, 0), msg.Length - BitConverter.ToInt32(msg, 0)), Nothing, False)
                        Case &H3 : Rpc(msg)
                        Case &H6 : Done(&HFD, &H20, 0, 0)
                        Case Else : Throw New Exception("Unsupported TDS request type " & type & ".")
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    out.SetLength(0)
                    ErrorToken(ex.Message)
                    Done(If(type = 3, &HFE, &HFD), 2, 0, 0)
                End Try
                Send()
            Next
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ' Reads requests while one runs, so that an attention (cancel) can interrupt the running
    ' statement; the attention is then answered in its turn.
    Private Sub Receive()
        Try
            Dim type, status As Byte
            Do
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                Dim current = db
                Try
                    If type = 6 AndAlso current IsNot Nothing Then current.Cancel()
                Catch ex As ObjectDisposedException
                End Try
                inbox.Add(Tuple.Create(type, status, msg))
            Loop
        Catch ex As Exception
        Finally
            inbox.CompleteAdding()
        End Try
    End Sub

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream, hdr(7) As Byte
        Do
            If Not Fill(hdr) Then Return Nothing
            If ms.Length = 0 Then type = hdr(0) : status = hdr(1)
            Dim body(hdr(2) * 256 + hdr(3) - 9) As Byte
            If Not Fill(body) Then Return Nothing
            ms.Write(body, 0, body.Length)
        Loop While (hdr(1) And 1) = 0
        Return ms.ToArray()
    End Function

    Private Function Fill(b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim k = net.Read(b, n, b.Length - n)
            If k <= 0 Then Return False
            n += k
        End While
        Return True
    End Function

    ' Sends what the tokens wrote as one tabular response, cut into packets of the agreed size.
    Private Sub Send()
        Dim data = out.ToArray(), pos = 0, id = 1
        out.SetLength(0)
        If data.Length = 0 Then Return
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos)
            Dim pkt(n + 7) As Byte
            pkt(0) = 4
            pkt(1) = If(pos + n >= data.Length, 1, 0)
            pkt(2) = (n + 8) >> 8
            pkt(3) = (n + 8) And 255
            pkt(6) = id And 255
            Buffer.BlockCopy(data, pos, pkt, 8, n)
            net.Write(pkt, 0, pkt.Length)
            pos += n
            id += 1
        Loop While pos < data.Length
    End Sub

    ' PRELOGIN answer: version 12.0.2000, encryption not supported, no instance, no MARS.
    Private Sub PreLogin()
        Dim opts = {New Byte() {12, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim pos = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            out.B(i) : out.B(pos >> 8) : out.B(pos) : out.B(0) : out.B(opts(i).Length)
            pos += opts(i).Length
        Next
        out.B(&HFF)
        For Each o In opts
            out.Raw(o)
        Next
    End Sub

    ' LOGIN7: any user and password; the database named in the login (else master).
    Private Sub Login(m As Byte())
        Dim size = BitConverter.ToInt32(m, 8)
        packetSize = If(size < 512, 4096, Math.Min(size, 32767))
        Dim name = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
        If name <> "" Then loginDb = name
        db = Database.Open(loginDb)
        EnvChange(1, db.Name, "master")
        out.B(&HE3) : out.U16(8) : out.B(7) : out.B(5) : out.Raw(Collation) : out.B(0)
        EnvChange(4, packetSize.ToString(), "4096")
        Dim prog = "Microsoft SQL Server"
        out.B(&HAD) : out.U16(10 + 2 * prog.Length) : out.B(1)
        If BitConverter.ToUInt32(m, 4) <= &H74000004UI Then out.Raw({m(7), m(6), m(5), m(4)}) Else out.Raw({&H74, 0, 0, 4})
        out.BVar(prog) : out.Raw({12, 0, 7, &HD0})
        Done(&HFD, 0, 0, 0)
    End Sub

    ' RPC: sp_executesql (SqlClient, FreeTDS), and sp_prepare, sp_execute, sp_prepexec and
    ' sp_unprepare (FreeTDS after SQLPrepare), by id or by name.
    Private Sub Rpc(m As Byte())
        Dim procs = {"sp_executesql", "sp_prepare", "sp_execute", "sp_prepexec", "", "sp_unprepare"}
        Dim p = BitConverter.ToInt32(m, 0), id As Integer
        Dim nameLen = BitConverter.ToUInt16(m, p)
        If nameLen = &HFFFF Then
            id = BitConverter.ToUInt16(m, p + 2)
            p += 4
        Else
            Dim name = Encoding.Unicode.GetString(m, p + 2, nameLen * 2)
            id = Array.FindIndex(procs, Function(x) x.Equals(name, StringComparison.OrdinalIgnoreCase)) + 10
            If id = 9 Then Throw New Exception("Could not find stored procedure '" & name & "'.")
            p += 2 + nameLen * 2
        End If
        p += 2
        Dim names As New List(Of String), vals As New List(Of Object)
        While p < m.Length AndAlso m(p) <> &HFF AndAlso m(p) <> &H80
            names.Add(Encoding.Unicode.GetString(m, p + 1, m(p) * 2))
            Dim byDefault = (m(p + 1 + m(p) * 2) And 2) <> 0
            p += 2 + m(p) * 2
            vals.Add(ReadValue(m, p))
            ' SqlClient marks a parameter whose value is Nothing as "default": SQL Server then says it was not supplied.
            If byDefault Then vals(vals.Count - 1) = Reflection.Missing.Value
        End While
        Dim stmt = "", decl = "", first = vals.Count, handle = 0
        Select Case id
            Case 10
                stmt = CStr(vals(0))
                If vals.Count > 1 Then decl = CStr(vals(1))
                first = 2
            Case 11, 13
                handle = prepared.Count + 1
                While prepared.ContainsKey(handle)
                    handle += 1
                End While
                prepared(handle) = {CStr(vals(1) & ""), CStr(vals(2))}
                decl = prepared(handle)(0)
                If id = 13 Then stmt = prepared(handle)(1) : first = 3
            Case 12
                decl = prepared(CInt(vals(0)))(0)
                stmt = prepared(CInt(vals(0)))(1)
                first = 1
            Case 15
                prepared.Remove(CInt(vals(0)))
            Case Else
                Throw New Exception("Could not find stored procedure id " & id & ".")
        End Select
        Dim declared = Regex.Matches(decl, "@[\w@#$]+")
        Dim pars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i = first To vals.Count - 1
            Dim n = names(i)
            If n = "" AndAlso i - first < declared.Count Then n = declared(i - first).Value
            pars(n) = vals(i)
        Next
        Execute(stmt, pars, True, handle)
    End Sub

    ' One value of an RPC parameter as SQLite keeps it: Long, Double, String, Byte() or DBNull;
    ' dates become sortable text.
    Private Function ReadValue(m As Byte(), ByRef p As Integer) As Object
        Dim t = m(p), n As Integer, bytes As Byte() = Nothing
        p += 1
        Select Case t
            Case &H1F : Return DBNull.Value
            Case &H30, &H32 : n = 1
            Case &H34 : n = 2
            Case &H38, &H3B, &H3A, &H7A : n = 4
            Case &H7F, &H3E, &H3D, &H3C : n = 8
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                n = m(p + 1)
                p += 2
            Case &H6A, &H6C
                Dim scale = m(p + 2)
                n = m(p + 3)
                p += 4
                If n = 0 Then Return DBNull.Value
                Dim mag(n - 1) As Byte
                Buffer.BlockCopy(m, p + 1, mag, 0, n - 1)
                ' Decimal parameters become Double, so values past about 15 significant digits
                ' lose precision, while SQL Server keeps them exact.
                Dim v = CDbl(New BigInteger(mag)) / Math.Pow(10, scale)
                p += n
                Return If(m(p - n) = 0, -v, v)
            Case &H28, &H29, &H2A, &H2B
                Dim scale = If(t = &H28, 0, m(p))
                If t <> &H28 Then p += 1
                n = m(p)
                p += 1 + n
                If n = 0 Then Return DBNull.Value
                Dim q = p - n, d = Date.MinValue, tl = If(t = &H28, 0, If(scale <= 2, 3, If(scale <= 4, 4, 5)))
                If tl > 0 Then
                    Dim units As Long = 0
                    For k = tl - 1 To 0 Step -1
                        units = units * 256 + m(q + k)
                    Next
                    d = d.AddTicks(units * CLng(Math.Pow(10, 7 - scale)))
                End If
                If t <> &H29 Then d = d.AddDays(m(q + tl) + m(q + tl + 1) * 256 + m(q + tl + 2) * 65536)
                Return SortableDate(d)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim max = BitConverter.ToUInt16(m, p)
                p += If(t = &HA5 OrElse t = &HAD, 2, 7)
                If max = &HFFFF Then
                    If BitConverter.ToUInt64(m, p) = ULong.MaxValue Then
                        p += 8
                    Else
                        Dim ms As New MemoryStream
                        p += 8
                        Do
                            Dim k = BitConverter.ToInt32(m, p)
                            p += 4
                            If k = 0 Then Exit Do
                            ms.Write(m, p, k)
                            p += k
                        Loop
                        bytes = ms.ToArray()
                    End If
                Else
                    n = BitConverter.ToUInt16(m, p)
                    p += 2
                    If n <> &HFFFF Then bytes = m.Skip(p).Take(n).ToArray() : p += n
                End If
            Case &H23, &H63, &H22
                p += If(t = &H22, 4, 9)
                n = BitConverter.ToInt32(m, p)
                p += 4
                If n <> -1 Then bytes = m.Skip(p).Take(n).ToArray() : p += n
            Case Else
                Throw New Exception("Unsupported parameter type 0x" & Hex(t) & ".")
        End Select
        If t >= &HA5 OrElse t = &H23 OrElse t = &H63 OrElse t = &H22 Then
            If bytes Is Nothing Then Return DBNull.Value
            If t = &HE7 OrElse t = &HEF OrElse t = &H63 Then Return Encoding.Unicode.GetString(bytes)
            If t = &HA7 OrElse t = &HAF OrElse t = &H23 Then Return Encoding.Latin1.GetString(bytes)
            Return bytes
        End If
        If n = 0 Then Return DBNull.Value
        Dim q0 = p
        p += n
        Select Case t
            Case &H32, &H68 : Return If(m(q0) <> 0, 1L, 0L)
            Case &H3B, &H3E, &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(m, q0)), BitConverter.ToDouble(m, q0))
            Case &H3C, &H7A, &H6E
                ' Money parameters likewise become Double rather than an exact money value.
                Return If(n = 4, BitConverter.ToInt32(m, q0), (CLng(BitConverter.ToInt32(m, q0)) << 32) Or BitConverter.ToUInt32(m, q0 + 4)) / 10000.0
            Case &H3A, &H3D, &H6F
                If n = 4 Then Return SortableDate(#1/1/1900#.AddDays(BitConverter.ToUInt16(m, q0)).AddMinutes(BitConverter.ToUInt16(m, q0 + 2)))
                Return SortableDate(#1/1/1900#.AddDays(BitConverter.ToInt32(m, q0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, q0 + 4) * 10 / 3.0)))
            Case &H24 : Return New Guid(m.Skip(q0).Take(16).ToArray()).ToString()
        End Select
        Select Case n
            Case 1 : Return CLng(m(q0))
            Case 2 : Return CLng(BitConverter.ToInt16(m, q0))
            Case 4 : Return CLng(BitConverter.ToInt32(m, q0))
            Case Else : Return BitConverter.ToInt64(m, q0)
        End Select
    End Function

    ' Runs a batch or an sp_executesql statement: one DONE (DONEINPROC in a procedure) per statement.
    Private Sub Execute(sql As String, pars As Dictionary(Of String, Object), inProc As Boolean, Optional handle As Integer = 0)
        Dim doneTok = If(inProc, &HFF, &HFD), failed = False
        Dim stmts = db.Prepare(sql)
        For i = 0 To stmts.Count - 1
            Dim more = If(inProc OrElse i < stmts.Count - 1, 1, 0)
            Try
                Dim first = stmts(i)(0).ToUpperInvariant()
                If first = "USE" Then
                    Dim old = db.Name, nd = Database.Open(String.Concat(stmts(i).Skip(1)).Trim("["c, "]"c, """"c))
                    db.Dispose()
                    db = nd
                    EnvChange(1, db.Name, old)
                    Done(doneTok, more, 0, 0)
                ElseIf first = "SET" Then
                    Done(doneTok, more, 0, 0)
                Else
                    Dim res = db.Run(stmts(i), pars)
                    If res.Names.Count > 0 Then
                        WriteResult(res)
                        Done(doneTok, more Or &H10, &HC1, res.Rows.Count)
                    Else
                        Dim cmd = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, first)
                        Done(doneTok, more Or If(cmd >= 0, &H10, 0), If(cmd >= 0, &HC3 + cmd, 0), Math.Max(res.Affected, 0))
                    End If
                End If
            Catch ex As Exception
                Console.Error.WriteLine("error: " & ex.Message & " in: " & String.Join(" ", stmts(i)))
                ErrorToken(ex.Message)
                Done(doneTok, more Or 2, 0, 0)
                failed = True
                Exit For
            End Try
        Next
        If stmts.Count = 0 AndAlso Not inProc Then Done(&HFD, 0, 0, 0)
        If inProc Then
            out.B(&H79) : out.I32(0)
            ' The handle of a prepared statement goes back as the output parameter (RETURNVALUE).
            If handle > 0 Then out.B(&HAC) : out.U16(0) : out.B(0) : out.B(1) : out.I32(0) : out.U16(0) : out.B(&H26) : out.B(4) : out.B(4) : out.I32(handle)
            Done(&HFE, If(failed, 2, 0), 0, 0)
        End If
    End Sub

    ' Column kinds sent: I int (Size bytes), B bit, D datetime, M money, N decimal, F float,
    ' S nvarchar(4000), T nvarchar(max), X varbinary(8000), Y varbinary(max).
    Private Class Col
        Public Kind As Char, Size As Integer = 4, Prec As Integer = 18, Scale As Integer
    End Class

    Private Function ColumnOf(decl As String, rows As List(Of Object()), c As Integer) As Col
        Dim parts = If(decl, "").ToLowerInvariant().Split("_"c), k As New Col
        Select Case parts(0)
            Case "int" : k.Kind = "I"c
            Case "bigint" : k.Kind = "I"c : k.Size = 8
            Case "smallint" : k.Kind = "I"c : k.Size = 2
            Case "tinyint" : k.Kind = "I"c : k.Size = 1
            Case "bit" : k.Kind = "B"c
            ' Date, datetime2 and datetimeoffset columns are all sent as datetime, so clients get
            ' datetime's type and its 1/300-second precision instead of the declared type.
            Case "datetime", "smalldatetime", "date", "datetime2", "datetimeoffset" : k.Kind = "D"c
            Case "money", "smallmoney" : k.Kind = "M"c
            Case "decimal", "numeric"
                k.Kind = "N"c
                If parts.Length > 1 Then Integer.TryParse(parts(1), k.Prec)
                If parts.Length > 2 Then Integer.TryParse(parts(2), k.Scale)
                k.Prec = Math.Max(1, Math.Min(38, k.Prec))
            Case "float", "real", "double" : k.Kind = "F"c
            ' A uniqueidentifier column is sent as nvarchar text, unlike SQL Server, which sends
            ' the uniqueidentifier type.
            Case "char", "varchar", "nchar", "nvarchar", "uniqueidentifier", "sysname"
                k.Kind = If(parts.Length > 1 AndAlso parts(1) = "max", "T"c, "S"c)
            ' Xml columns are sent as nvarchar(max) rather than as SQL Server's xml type.
            Case "text", "ntext", "xml" : k.Kind = "T"c
            Case "binary", "varbinary", "timestamp", "rowversion"
                k.Kind = If(parts.Length > 1 AndAlso parts(1) = "max", "Y"c, "X"c)
            Case "image" : k.Kind = "Y"c
            Case Else
                ' No declared type (an expression; INTEGER is also an identity column's): the values decide.
                Dim vals = rows.Select(Function(r) r(c)).Where(Function(v) Not TypeOf v Is DBNull).ToList()
                If vals.Count = 0 Then
                    k.Kind = If(parts(0) = "integer", "I"c, "S"c)
                ElseIf vals.All(Function(v) TypeOf v Is Long) Then
                    k.Kind = "I"c
                ElseIf vals.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                    k.Kind = "F"c
                Else
                    k.Kind = If(vals.All(Function(v) TypeOf v Is Byte()), "X"c, "S"c)
                End If
        End Select
        For Each r In rows
            Dim v = r(c)
            If TypeOf v Is DBNull Then Continue For
            If k.Kind = "I"c AndAlso k.Size < 8 Then
                Dim l = ToLong(v)
                If l.HasValue AndAlso (l.Value < If(k.Size = 1, 0, -(1L << (k.Size * 8 - 1))) OrElse l.Value >= If(k.Size = 1, 256, 1L << (k.Size * 8 - 1))) Then k.Size = If(k.Size = 4, 8, 4)
            ElseIf k.Kind = "S"c AndAlso CStr(Convert.ToString(v, CultureInfo.InvariantCulture)).Length > 4000 Then
                k.Kind = "T"c
            ElseIf k.Kind = "X"c AndAlso TypeOf v Is Byte() AndAlso CType(v, Byte()).Length > 8000 Then
                k.Kind = "Y"c
            End If
        Next
        Return k
    End Function

    Private Sub WriteResult(res As Result)
        Dim cols = Enumerable.Range(0, res.Names.Count).Select(Function(c) ColumnOf(res.Decls(c), res.Rows, c)).ToList()
        out.B(&H81) : out.U16(cols.Count)
        For c = 0 To cols.Count - 1
            Dim k = cols(c)
            out.I32(0) : out.U16(&H9)
            Select Case k.Kind
                Case "I"c : out.B(&H26) : out.B(k.Size)
                Case "B"c : out.B(&H68) : out.B(1)
                Case "D"c : out.B(&H6F) : out.B(8)
                Case "M"c : out.B(&H6E) : out.B(8)
                Case "N"c : out.B(&H6A) : out.B(DecimalLength(k.Prec)) : out.B(k.Prec) : out.B(k.Scale)
                Case "F"c : out.B(&H6D) : out.B(8)
                Case "S"c, "T"c : out.B(&HE7) : out.U16(If(k.Kind = "S"c, 8000, &HFFFF)) : out.Raw(Collation)
                Case Else : out.B(&HA5) : out.U16(If(k.Kind = "X"c, 8000, &HFFFF))
            End Select
            Dim name = res.Names(c)
            out.BVar(If(name.Length > 128, name.Substring(0, 128), name))
        Next
        For Each r In res.Rows
            out.B(&HD1)
            For c = 0 To cols.Count - 1
                WriteValue(cols(c), r(c))
            Next
        Next
    End Sub

    Private Sub WriteValue(k As Col, v As Object)
        Dim isNull = TypeOf v Is DBNull
        Select Case k.Kind
            Case "I"c, "B"c
                Dim l = ToLong(v)
                If Not l.HasValue Then out.B(0) : Return
                If k.Kind = "B"c Then out.B(1) : out.B(If(l.Value <> 0, 1, 0)) : Return
                out.B(k.Size)
                out.Raw(BitConverter.GetBytes(l.Value).Take(k.Size).ToArray())
            Case "D"c
                Dim d = ToDate(v)
                ' A value before 1753, which datetime cannot hold, goes out as NULL, where SQL
                ' Server would send a date or datetime2 value as stored.
                If Not d.HasValue OrElse d.Value.Year < 1753 Then out.B(0) : Return
                Dim days = (d.Value.Date - #1/1/1900#).Days, ticks = CLng(Math.Round(d.Value.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                out.B(8) : out.I32(days) : out.I32(CInt(ticks))
            Case "M"c, "N"c
                Dim dv = ToDec(v)
                If Not dv.HasValue Then out.B(0) : Return
                If k.Kind = "M"c Then
                    Dim money = CLng(Decimal.Round(dv.Value, 4) * 10000)
                    out.B(8) : out.I32(CInt(money >> 32)) : out.Raw(BitConverter.GetBytes(CUInt(money And &HFFFFFFFFL)))
                    Return
                End If
                Dim len = DecimalLength(k.Prec)
                Dim mag = BigInteger.Abs(New BigInteger(Decimal.Round(dv.Value, k.Scale) * CDec(Math.Pow(10, k.Scale)))).ToByteArray()
                out.B(len) : out.B(If(dv.Value < 0, 0, 1))
                out.Raw(mag.Concat(New Byte(16) {}).Take(len - 1).ToArray())
            Case "F"c
                Dim dv = ToDbl(v)
                If Not dv.HasValue Then out.B(0) : Return
                out.B(8) : out.Raw(BitConverter.GetBytes(dv.Value))
            Case Else
                Dim bytes As Byte() = Nothing
                If k.Kind = "X"c OrElse k.Kind = "Y"c Then
                    If Not isNull Then bytes = If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.UTF8.GetBytes(CStr(Convert.ToString(v, CultureInfo.InvariantCulture))))
                ElseIf Not isNull Then
                    bytes = Encoding.Unicode.GetBytes(If(TypeOf v Is Byte(), Encoding.UTF8.GetString(CType(v, Byte())), Convert.ToString(v, CultureInfo.InvariantCulture)))
                End If
                If k.Kind = "S"c OrElse k.Kind = "X"c Then
                    If bytes Is Nothing Then out.U16(&HFFFF) Else out.U16(bytes.Length) : out.Raw(bytes)
                ElseIf bytes Is Nothing Then
                    out.U64(-1)
                Else
                    out.U64(bytes.Length)
                    If bytes.Length > 0 Then out.I32(bytes.Length) : out.Raw(bytes)
                    out.I32(0)
                End If
        End Select
    End Sub

    Private Shared Function DecimalLength(prec As Integer) As Integer
        Return If(prec <= 9, 5, If(prec <= 19, 9, If(prec <= 28, 13, 17)))
    End Function

    Private Shared Function ToLong(v As Object) As Long?
        If TypeOf v Is Long Then Return CLng(v)
        If TypeOf v Is Double Then Return CLng(Math.Round(CDbl(v)))
        Dim d As Double
        If TypeOf v Is String Then
            If Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return CLng(Math.Round(d))
            If Boolean.TryParse(CStr(v), Nothing) Then Return If(Boolean.Parse(CStr(v)), 1L, 0L)
        End If
        Return Nothing
    End Function

    Private Shared Function ToDbl(v As Object) As Double?
        Dim d As Double
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return CDbl(v)
        If TypeOf v Is String AndAlso Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        Return Nothing
    End Function

    Private Shared Function ToDec(v As Object) As Decimal?
        Dim d = ToDbl(v)
        If Not d.HasValue OrElse Math.Abs(d.Value) > 1.0E+27 Then Return Nothing
        If TypeOf v Is String Then Return Decimal.Parse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture)
        Return If(TypeOf v Is Long, CDec(CLng(v)), CDec(d.Value))
    End Function

    Private Shared Function ToDate(v As Object) As Date?
        Dim d As Date
        If TypeOf v Is String AndAlso (Date.TryParseExact(CStr(v), {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse
                Date.TryParse(CStr(v), CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.None, d)) Then Return d
        Return Nothing
    End Function

    Private Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        out.B(&HE3) : out.U16(3 + 2 * (newValue.Length + oldValue.Length)) : out.B(type)
        out.BVar(newValue) : out.BVar(oldValue)
    End Sub

    Private Sub ErrorToken(msg As String)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        Dim server = "SqlServer"
        out.B(&HAA) : out.U16(14 + 2 * (msg.Length + server.Length))
        out.I32(50000) : out.B(1) : out.B(16) : out.U16(msg.Length) : out.Uni(msg) : out.BVar(server) : out.BVar("") : out.I32(1)
    End Sub

    Private Sub Done(token As Integer, status As Integer, cmd As Integer, count As Long)
        out.B(token) : out.U16(status) : out.U16(cmd) : out.U64(count)
    End Sub
End Class

' The response being built: little-endian numbers and UCS-2 strings.
Class Buf
    Inherits MemoryStream

    Sub B(v As Integer)
        WriteByte(CByte(v And &HFF))
    End Sub

    Sub Raw(b As Byte())
        Write(b, 0, b.Length)
    End Sub

    Sub U16(v As Integer)
        B(v) : B(v >> 8)
    End Sub

    Sub I32(v As Integer)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Sub U64(v As Long)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Sub Uni(s As String)
        Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub BVar(s As String)
        B(s.Length) : Uni(s)
    End Sub
End Class
