' Stand-in for SQL Server, for running and testing this project here: one client connection.
' Speaks the part of TDS 7.4 that SqlClient uses: PRELOGIN (no encryption), LOGIN7, SQL batches,
' RPC sp_executesql, transaction-manager requests and attention; results come from SQLite.
Imports System.Globalization
Imports System.Net.Sockets

Friend Class TdsSession
    Private ReadOnly ns As NetworkStream, cn As SqliteConnection
    Private ReadOnly o As New MemoryStream, w As BinaryWriter
    Private db As String = "master", inTx As Boolean, txId As Long
    Private Const PacketSize = 4096
    ' Latin1_General_CI_AS; the stub answers text as NVARCHAR, so only VARCHAR parameters use its code page 1252.
    Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Sub New(stream As NetworkStream, dbFile As String)
        ns = stream : w = New BinaryWriter(o)
        cn = New SqliteConnection("Data Source=" & dbFile)
        cn.Open()
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                Try
                    Dim r As New BinaryReader(New MemoryStream(msg))
                    Select Case type
                        Case &H12 ' PRELOGIN: version 11.0.3100, ENCRYPT_NOT_SUP, no instance, thread 0, no MARS
                            ' Encryption is always answered as not supported, whatever the client
                            ' asks. SQL Server can negotiate TLS, so a client that demands
                            ' encryption is refused by this stub.
                            w.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                                                11, 0, 12, 28, 0, 0, 2, 0, 0, 0, 0, 0, 0})
                        Case &H10 : Login(msg)
                        Case 1, 3, &HE ' SQL batch, RPC, transaction manager: ALL_HEADERS first
                            ' RESETCONNECTION (pooled connection reused): drop what the last user left open.
                            If (status And 8) <> 0 AndAlso inTx Then inTx = False : Exec("ROLLBACK")
                            r.BaseStream.Position = r.ReadInt32()
                            If type = 1 Then
                                Dim ok = RunSql(Encoding.Unicode.GetString(msg, CInt(r.BaseStream.Position), msg.Length - CInt(r.BaseStream.Position)), {}, &HFD)
                                Done(&HFD, If(ok, 0, 2), 0, 0)
                            ElseIf type = 3 Then
                                Rpc(r)
                            Else
                                TransactionRequest(r)
                            End If
                        ' Nothing is cancelled here, because each request has run to its end
                        ' before the next message is read. SQL Server stops the running request
                        ' when it gets an attention.
                        Case 6 : Done(&HFD, &H20, 0, 0) ' attention: the request is already answered
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    Console.Error.WriteLine("SqlServerStub: " & OneLine(ex.Message))
                    o.SetLength(0) : WriteError(ex.Message) : Done(&HFD, 2, 0, 0)
                End Try
                Send()
            Loop
        Finally
            cn.Dispose()
        End Try
    End Sub

    '---------------- packets ----------------
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream, h(7) As Byte, first = True
        Do
            If Not ReadFull(h) Then Return Nothing
            If first Then type = h(0) : status = h(1) : first = False
            Dim d((CInt(h(2)) << 8 Or h(3)) - 9) As Byte
            If Not ReadFull(d) Then Return Nothing
            body.Write(d, 0, d.Length)
            If (h(1) And 1) <> 0 Then Return body.ToArray
        Loop
    End Function

    Private Function ReadFull(b As Byte()) As Boolean
        Dim p = 0
        While p < b.Length
            Dim k = ns.Read(b, p, b.Length - p)
            If k <= 0 Then Return False
            p += k
        End While
        Return True
    End Function

    ''' <summary>Sends what was written as tabular-result packets (type 4).</summary>
    Private Sub Send()
        Dim data = o.ToArray, pos = 0, id = 1
        o.SetLength(0)
        Do
            Dim n = Math.Min(PacketSize - 8, data.Length - pos)
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = If(pos + n >= data.Length, 1, 0) : p(2) = (n + 8) >> 8 : p(3) = (n + 8) And 255 : p(6) = id Mod 256
            Array.Copy(data, pos, p, 8, n)
            ns.Write(p, 0, p.Length)
            pos += n : id += 1
        Loop While pos < data.Length
    End Sub

    '---------------- tokens ----------------
    Private Shared Function BVar(s As String) As Byte()
        Return New Byte() {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray
    End Function

    Private Sub Token(t As Byte, ParamArray parts As Byte()())
        Dim b = parts.SelectMany(Function(x) x).ToArray
        w.Write(t) : w.Write(CUShort(b.Length)) : w.Write(b)
    End Sub

    Private Sub Done(tok As Byte, status As Integer, curCmd As Integer, count As Long)
        w.Write(tok) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub

    Private Shared Function OneLine(msg As String) As String
        Return Regex.Replace(msg, "\s*\r?\n\s*", ": ")
    End Function

    Private Sub WriteError(msg As String)
        msg = OneLine(msg)
        Dim b As New MemoryStream, bw As New BinaryWriter(b)
        ' Every error carries number 50000, state 1 and class 16, whatever went wrong. SQL Server
        ' gives each kind of error its own number, so code that tests SqlException.Number sees
        ' only 50000 here.
        bw.Write(50000) : bw.Write(CByte(1)) : bw.Write(CByte(16))
        bw.Write(CUShort(msg.Length)) : bw.Write(Encoding.Unicode.GetBytes(msg))
        bw.Write(BVar("SqlServerStub")) : bw.Write(CByte(0)) : bw.Write(1)
        Token(&HAA, b.ToArray)
    End Sub

    ''' <summary>
    ''' The user name and password in LOGIN7 are never read, so every login succeeds, unlike SQL
    ''' Server, which checks them. Only the database name whose offset and length sit at bytes 68
    ''' and 70 is taken.
    ''' </summary>
    Private Sub Login(m As Byte())
        Dim off = BitConverter.ToUInt16(m, 68), len = BitConverter.ToUInt16(m, 70)
        If len > 0 Then db = Encoding.Unicode.GetString(m, off, len * 2)
        Token(&HAD, {1, &H74, 0, 0, 4}, BVar("Microsoft SQL Server"), {11, 0, 12, 28}) ' LOGINACK, TDS 7.4
        Token(&HE3, {1}, BVar(db), BVar("master"))
        Token(&HE3, {7, 5}, Collation, {0})
        ' The packet size is fixed at 4096, and the size the client asked for in LOGIN7 is
        ' ignored. SQL Server answers with the size the client requested.
        Token(&HE3, {4}, BVar(PacketSize.ToString), BVar(PacketSize.ToString))
        Done(&HFD, 0, 0, 0)
    End Sub

    '---------------- requests ----------------
    Private Sub Rpc(r As BinaryReader)
        Dim nameLen = r.ReadUInt16()
        Dim proc = If(nameLen = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2)))
        r.ReadUInt16() ' option flags
        Dim prms As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte() ' status flags
            prms.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        Dim ok = False
        ' Only sp_executesql is run, by name or by its id 10. Any other procedure gives an error
        ' here, where SQL Server would run the stored procedure.
        If proc = "#10" OrElse proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ok = RunSql(CStr(prms(0).Value), prms.Skip(2), &HFF)
        Else
            WriteError("Could not find stored procedure '" & proc & "'.")
        End If
        If ok Then w.Write(CByte(&H79)) : w.Write(0) ' RETURNSTATUS 0
        Done(&HFE, If(ok, 0, 2), 0, 0)
    End Sub

    Private Sub TransactionRequest(r As BinaryReader)
        Dim req = r.ReadUInt16()
        If req = 5 Then ' BEGIN_XACT: isolation level, name
            ' The isolation level sent with BEGIN_XACT is not read, so every transaction starts
            ' the same way. SQL Server applies the level that was asked for.
            BeginTx()
        ElseIf req = 7 OrElse req = 8 Then ' COMMIT_XACT / ROLLBACK_XACT: name, flags (1 = begin a new one)
            r.ReadBytes(r.ReadByte() * 2)
            Dim flags = r.ReadByte()
            Try
                Exec(If(req = 7, "COMMIT", "ROLLBACK"))
            Catch ex As Exception When Not inTx ' nothing open here: SqlClient's view is all that counts
            End Try
            inTx = False
            Token(&HE3, {CByte(If(req = 7, 9, 10)), 0, 8}, BitConverter.GetBytes(txId))
            If (flags And 1) <> 0 Then BeginTx()
        Else
            ' Other transaction-manager requests, such as save points, raise an error here, while
            ' SQL Server accepts them.
            Throw New NotSupportedException("transaction manager request " & req)
        End If
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub BeginTx()
        Exec("BEGIN IMMEDIATE") ' writers queue at BEGIN, so two serializable transactions never deadlock
        inTx = True : txId += 1
        Token(&HE3, {8, 8}, BitConverter.GetBytes(txId), {0}) ' the 8-byte descriptor SqlClient sends back
    End Sub

    Private Sub Exec(sql As String)
        Using c As New SqliteCommand(sql, cn)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs each statement, writing its results and a DONE (tok) each; False after the first error.</summary>
    Private Function RunSql(sql As String, prms As IEnumerable(Of KeyValuePair(Of String, Object)), tok As Byte) As Boolean
        For Each s In SqlText.Split(sql)
            s = SqlText.Translate(s, db)
            If s Is Nothing Then Continue For
            Try
                Using c As New SqliteCommand(s, cn)
                    For Each p In prms
                        Dim v = p.Value
                        If TypeOf v Is DateTime Then v = CDate(v).ToString("yyyy/MM/dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        If TypeOf v Is Decimal Then v = CDbl(v)
                        c.Parameters.AddWithValue(If(p.Key.StartsWith("@"), p.Key, "@" & p.Key), v)
                    Next
                    Using rd = c.ExecuteReader()
                        If rd.FieldCount > 0 Then
                            Done(tok, &H11, &HC1, WriteResult(rd))
                        ElseIf Regex.IsMatch(s, "^(INSERT|UPDATE|DELETE|REPLACE)\s", RegexOptions.IgnoreCase) Then
                            Done(tok, &H11, &HC3, rd.RecordsAffected)
                        Else
                            Done(tok, 1, 0, 0)
                        End If
                    End Using
                End Using
            Catch ex As Exception
                WriteError(ex.Message)
                Return False
            End Try
        Next
        Return True
    End Function

    '---------------- results ----------------
    ' Column kinds: 0 NVARCHAR, 1 INT, 2 BIGINT, 3 FLOAT, 4 VARBINARY.
    Private Shared Function KindOf(vals As List(Of Object), fieldType As Type) As Integer
        Dim ints = {GetType(Long), GetType(Integer), GetType(Short), GetType(Byte), GetType(SByte), GetType(Boolean), GetType(UShort), GetType(UInteger)}
        Dim reals = {GetType(Double), GetType(Single), GetType(Decimal)}
        Dim ts = If(vals.Count > 0, vals.Select(Function(v) v.GetType).Distinct.ToList, New List(Of Type) From {fieldType})
        If ts.All(Function(t) ints.Contains(t)) Then
            Return If(vals.All(Function(v) Math.Abs(Convert.ToInt64(v)) <= Integer.MaxValue), 1, 2)
        ElseIf ts.All(Function(t) ints.Contains(t) OrElse reals.Contains(t)) Then
            Return 3
        End If
        Return If(ts.All(Function(t) t Is GetType(Byte())), 4, 0)
    End Function

    Private Shared Function ToText(v As Object) As String
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Writes COLMETADATA and the ROWs of a reader; returns the row count.</summary>
    Private Function WriteResult(rd As SqliteDataReader) As Long
        Dim n = rd.FieldCount, rows As New List(Of Object())
        While rd.Read()
            Dim v(n - 1) As Object
            For i = 0 To n - 1
                Try
                    v(i) = rd.GetValue(i)
                Catch ex As Exception ' a value Mono.Data.Sqlite cannot convert to its declared type
                    v(i) = rd.GetString(i)
                End Try
            Next
            rows.Add(v)
        End While
        Dim kind(n - 1) As Integer, plp(n - 1) As Boolean
        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For i = 0 To n - 1
            Dim col = i
            Dim vals = rows.Select(Function(x) x(col)).Where(Function(x) Not IsDBNull(x)).ToList
            kind(i) = KindOf(vals, rd.GetFieldType(i))
            If kind(i) = 0 Then
                For Each row In rows
                    If Not IsDBNull(row(i)) Then row(i) = Encoding.Unicode.GetBytes(ToText(row(i)))
                Next
            End If
            plp(i) = rows.Any(Function(x) TypeOf x(col) Is Byte() AndAlso CType(x(col), Byte()).Length > 8000)
            w.Write(0) : w.Write(CUShort(1)) ' user type, flags: nullable
            Select Case kind(i)
                Case 0 : w.Write(CByte(&HE7)) : w.Write(CUShort(If(plp(i), &HFFFF, 8000))) : w.Write(Collation)
                Case 1, 2 : w.Write(CByte(&H26)) : w.Write(CByte(If(kind(i) = 1, 4, 8)))
                Case 3 : w.Write(CByte(&H6D)) : w.Write(CByte(8))
                Case 4 : w.Write(CByte(&HA5)) : w.Write(CUShort(If(plp(i), &HFFFF, 8000)))
            End Select
            w.Write(BVar(rd.GetName(i)))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim x = row(i), nul = IsDBNull(x)
                Select Case kind(i)
                    Case 0, 4
                        Dim d = If(nul, Nothing, CType(x, Byte()))
                        If Not plp(i) Then
                            w.Write(CUShort(If(nul, &HFFFF, d.Length)))
                            If Not nul Then w.Write(d)
                        ElseIf nul Then
                            w.Write(-1L)
                        Else
                            w.Write(CLng(d.Length))
                            If d.Length > 0 Then w.Write(d.Length) : w.Write(d)
                            w.Write(0)
                        End If
                    Case 1 : w.Write(CByte(If(nul, 0, 4))) : If Not nul Then w.Write(Convert.ToInt32(x))
                    Case 2 : w.Write(CByte(If(nul, 0, 8))) : If Not nul Then w.Write(Convert.ToInt64(x))
                    Case 3 : w.Write(CByte(If(nul, 0, 8))) : If Not nul Then w.Write(Convert.ToDouble(x))
                End Select
            Next
        Next
        Return rows.Count
    End Function

    '---------------- RPC parameter values ----------------
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim t = r.ReadByte()
        Select Case t
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN BITN FLTN MONEYN DATETIMN GUID
                r.ReadByte()
                Dim n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim d = r.ReadBytes(n)
                Select Case t
                    Case &H26 : Return If(n = 1, d(0), If(n = 2, BitConverter.ToInt16(d, 0), If(n = 4, BitConverter.ToInt32(d, 0), BitConverter.ToInt64(d, 0))))
                    Case &H68 : Return CLng(d(0))
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(d, 0)), BitConverter.ToDouble(d, 0))
                    Case &H6E : Return If(n = 4, BitConverter.ToInt32(d, 0), (CLng(BitConverter.ToInt32(d, 0)) << 32) Or BitConverter.ToUInt32(d, 4)) / 10000D
                    Case &H6F
                        If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(d, 0)).AddMinutes(BitConverter.ToUInt16(d, 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, 4) * 10 / 3.0))
                    Case Else : Return New Guid(d).ToString
                End Select
            Case &H6A, &H6C ' DECIMALN NUMERICN: precision, scale, sign, magnitude
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte(), n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim negative = r.ReadByte() = 0, m(15) As Byte
                Array.Copy(r.ReadBytes(n - 1), m, Math.Min(16, n - 1))
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), negative, scale)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR NCHAR VARCHAR CHAR VARBINARY BINARY
                Dim max = r.ReadUInt16()
                If t <> &HA5 AndAlso t <> &HAD Then r.ReadBytes(5) ' collation
                Dim d As Byte()
                If max = &HFFFF Then ' PLP: total length, chunks, 0 terminator
                    If r.ReadInt64() = -1 Then Return DBNull.Value
                    Dim ms As New MemoryStream
                    Do
                        Dim c = r.ReadInt32()
                        If c = 0 Then Exit Do
                        ms.Write(r.ReadBytes(c), 0, c)
                    Loop
                    d = ms.ToArray
                Else
                    Dim n = r.ReadUInt16()
                    If n = &HFFFF Then Return DBNull.Value
                    d = r.ReadBytes(n)
                End If
                If t = &HE7 OrElse t = &HEF Then Return Encoding.Unicode.GetString(d)
                If t = &HA7 OrElse t = &HAF Then Return Encoding.GetEncoding(1252).GetString(d)
                Return d
            Case &H28, &H29, &H2A, &H2B ' DATE TIME DATETIME2 DATETIMEOFFSET: time (10^-scale s), days since 0001-01-01
                Dim scale = If(t = &H28, 7, r.ReadByte()), n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim d = r.ReadBytes(n), tl = n - If(t = &H28 OrElse t = &H2A, 3, If(t = &H2B, 5, 0)), ticks = 0L
                For i = tl - 1 To 0 Step -1 : ticks = ticks * 256 + d(i) : Next
                ticks *= CLng(10 ^ (7 - scale))
                If t = &H29 Then Return New TimeSpan(ticks).ToString()
                Return New DateTime(1, 1, 1).AddDays(d(tl) Or CInt(d(tl + 1)) << 8 Or CInt(d(tl + 2)) << 16).AddTicks(ticks)
        End Select
        Throw New NotSupportedException("parameter type 0x" & Hex(t))
    End Function

End Class
