' Part of the SQL Server stand-in: one client connection. Reads TDS requests (PRELOGIN, LOGIN7,
' SQLBatch, RPC, transaction manager, ATTENTION), has PostgreSQL do the work and answers in TDS.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Public Class RpcParam
    Public Name As String, Status As Byte, Type As TdsType, Value As Object
End Class

Public Class Session
    Private ReadOnly client As TcpClient, net As NetworkStream, pgConnString As String
    Private ReadOnly outp As New TdsWriter()
    Private pg As NpgsqlConnection          ' this client connection's PostgreSQL connection
    Private userTx As NpgsqlTransaction     ' the client's transaction (BeginTransaction), if any
    Private Shared ReadOnly TxId As Byte() = BitConverter.GetBytes(1L)

    ' Client housekeeping that PostgreSQL can't run: leading T-SQL SET statements and sp_reset_connection.
    Private Shared ReadOnly Housekeeping As New Regex(
        "^\s*(SET\s+(NOCOUNT|ANSI_\w+|ARITHABORT|QUOTED_IDENTIFIER|TEXTSIZE|XACT_ABORT|DATEFORMAT|DATEFIRST|LANGUAGE|" &
        "CONCAT_NULL_YIELDS_NULL|NUMERIC_ROUNDABORT|DEADLOCK_PRIORITY|LOCK_TIMEOUT|IMPLICIT_TRANSACTIONS|" &
        "CURSOR_CLOSE_ON_COMMIT|FMTONLY|ROWCOUNT|NO_BROWSETABLE|TRANSACTION\s+ISOLATION\s+LEVEL)\b[^;\r\n]*;?" &
        "|(EXEC(UTE)?\s+)?sp_reset_connection\b\s*;?)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly Ident As New Regex("^[A-Za-z_][A-Za-z0-9_$]*$")

    Public Sub New(client As TcpClient, pgConnString As String)
        Me.client = client : net = client.GetStream() : Me.pgConnString = pgConnString
    End Sub

    Public Sub Run()
        Try
            Do
                Dim msg = ReadMessage()
                If msg.Data Is Nothing Then Exit Do
                If (msg.Status And &H18) <> 0 Then EndUserTx(False)   ' pooled connection reset
                Dim r As New BinaryReader(New MemoryStream(msg.Data), Encoding.Unicode)
                Try
                    Select Case msg.Type
                        Case &H12 : PreLogin()
                        Case &H10 : Login(msg.Data)
                        Case 1 : Batch(r)
                        Case 3 : Rpc(r)
                        Case &HE : TransactionRequest(r)
                        Case 6
                            If Trace Then Log("attention")
                            ' Messages are handled one at a time, so by the time this is read the
                            ' earlier request has already run to its end. SQL Server instead
                            ' cancels a request that is still running before it acknowledges.
                            outp.Done(&HFD, TdsWriter.DoneAttn)
                        Case Else : Throw New InvalidDataException($"TDS packet type {msg.Type} is not supported")
                    End Select
                Catch ex As Exception When Not (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException)
                    ' A request the stand-in can't read: the client gets an error, the connection lives on.
                    Log("request failed: " & ex.ToString())
                    outp.Buf.SetLength(0)
                    outp.Message(True, "SQL Server stand-in: " & ex.Message, "")
                    outp.Done(&HFD, TdsWriter.DoneError)
                End Try
                outp.Send(net)
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
        Catch ex As Exception
            Log("connection dropped: " & ex.ToString())
        Finally
            userTx = Nothing
            pg?.Dispose()
            client.Dispose()
        End Try
    End Sub

    Private Function ReadFull(buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim k = net.Read(buf, got, n - got)
            If k = 0 Then Return False
            got += k
        End While
        Return True
    End Function

    ' A message is one or more packets; the last has the EOM bit (0x01) in its status.
    Private Function ReadMessage() As (Type As Byte, Status As Byte, Data As Byte())
        Dim ms As New MemoryStream(), hdr(7) As Byte, type As Byte = 0, status As Byte = 0, first = True
        Do
            If Not ReadFull(hdr, 8) Then Return (0, 0, Nothing)
            If first Then type = hdr(0) : status = hdr(1) : first = False
            Dim n = ((CInt(hdr(2)) << 8) Or hdr(3)) - 8
            Dim body(n - 1) As Byte
            If Not ReadFull(body, n) Then Return (0, 0, Nothing)
            ms.Write(body, 0, n)
            If (hdr(1) And 1) <> 0 Then Return (type, status, ms.ToArray())
        Loop
    End Function

    Private Sub PreLogin()
        ' Options VERSION, ENCRYPTION (NOT_SUP), INSTOPT, THREADID, MARS (off), then their data.
        Dim opts = {(0, 6), (1, 1), (2, 1), (3, 4), (4, 1)}
        Dim off = opts.Length * 5 + 1
        For Each o In opts
            outp.W.Write(CByte(o.Item1)) : outp.W.Write(CByte(off >> 8)) : outp.W.Write(CByte(off And &HFF))
            outp.W.Write(CByte(0)) : outp.W.Write(CByte(o.Item2)) : off += o.Item2
        Next
        outp.W.Write(CByte(&HFF))
        ' ENCRYPTION is answered as not supported, so a client that requires encryption cannot
        ' connect here, whereas SQL Server can negotiate TLS.
        outp.W.Write(New Byte() {16, 0, 0, 1, 0, 0, 2, 0, 0, 0, 0, 0, 0})
    End Sub

    Private Sub Login(d As Byte())
        Dim field = Function(off As Integer) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, off), BitConverter.ToUInt16(d, off + 2) * 2)
        Dim db = field(68)
        If db = "" Then db = "master"
        Try
            OpenPg()
        Catch ex As Exception
            Log("login: PostgreSQL: " & ex.Message)
            outp.Message(True, "The stand-in can't reach PostgreSQL: " & ex.Message, "")
            outp.Done(&HFD, TdsWriter.DoneError)
            Return
        End Try
        ' The database named at login is only echoed back; every query goes to the PostgreSQL
        ' database in the connection string, whereas SQL Server switches the session to the named
        ' database.
        outp.EnvChange(1, db, "master")
        outp.Message(False, $"Changed database context to '{db}'.", "")
        outp.EnvChangeBytes(7, TdsType.Collation, {})
        outp.EnvChange(4, "4096", "4096")
        outp.LoginAck("SQL Server stand-in")
        outp.Done(&HFD, 0)
    End Sub

    Private Shared Sub SkipHeaders(r As BinaryReader)
        Dim total = r.ReadUInt32()
        r.BaseStream.Position += total - 4
    End Sub

    ''' <summary>
    ''' Leading SET options are dropped, not applied: SET NOCOUNT ON still leaves row counts in the
    ''' reply and SET XACT_ABORT has no effect here, while SQL Server applies each option to the
    ''' session.
    ''' </summary>
    Private Shared Function StripHousekeeping(sql As String) As String
        Do
            Dim m = Housekeeping.Match(sql)
            If Not m.Success OrElse m.Length = 0 Then Return sql
            sql = sql.Substring(m.Length)
        Loop
    End Function

    Private Sub Batch(r As BinaryReader)
        SkipHeaders(r)
        Dim sql = StripHousekeeping(TdsType.Chars(r, CInt((r.BaseStream.Length - r.BaseStream.Position) \ 2)))
        If Trace Then Log("batch: " & sql)
        If sql.Trim() = "" Then outp.Done(&HFD, 0) : Return
        Dim res = Execute("batch", Function(c) Query(New NpgsqlCommand(sql, c)))
        If res Is Nothing Then outp.Done(&HFD, TdsWriter.DoneError) : Return
        For Each rs In res : WriteResult(rs, &HFD) : Next
        outp.Done(&HFD, 0)
    End Sub

    Private Sub WriteResult(rs As ResultSet, doneTag As Byte)
        If rs.Count >= 0 Then outp.Done(doneTag, TdsWriter.DoneMore Or TdsWriter.DoneCount, &HC3, rs.Count) : Return
        outp.ResultSet(rs)
        outp.Done(doneTag, TdsWriter.DoneMore Or TdsWriter.DoneCount, &HC1, rs.Rows.Count)
    End Sub

    ' ---- RPC: stored procedure calls and sp_executesql ----

    Private Sub Rpc(r As BinaryReader)
        SkipHeaders(r)
        Dim calls As New List(Of (Name As String, Params As List(Of RpcParam)))
        Dim s = r.BaseStream
        Do While s.Position < s.Length
            Dim nl = r.ReadUInt16()
            Dim name = If(nl = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "sp_unsupported"), TdsType.Chars(r, nl))
            r.ReadUInt16()   ' option flags
            Dim ps As New List(Of RpcParam)
            Do While s.Position < s.Length
                Dim b = r.ReadByte()
                If b = &HFF OrElse b = &HFE Then Exit Do   ' next RPC in the same message
                s.Position -= 1
                Dim p As New RpcParam With {.Name = TdsType.BVarChar(r), .Status = r.ReadByte(), .Type = TdsType.Read(r)}
                p.Value = p.Type.ReadValue(r)
                ps.Add(p)
            Loop
            calls.Add((name, ps))
        Loop
        For i = 0 To calls.Count - 1
            RunProc(calls(i).Name, calls(i).Params, i = calls.Count - 1)
        Next
    End Sub

    Private Sub RunProc(name As String, ps As List(Of RpcParam), last As Boolean)
        Dim parts = name.Split("."c).Select(Function(x) x.Trim().Trim("["c, "]"c)).ToArray()
        Dim proc = parts(parts.Length - 1)
        Dim schema = If(parts.Length > 1 AndAlso parts(parts.Length - 2) <> "", parts(parts.Length - 2), "dbo")
        If Trace Then Log($"rpc {schema}.{proc}(" & String.Join(", ", ps.Select(Function(p) $"{p.Name}={p.Value}")) & ")")
        Dim res As List(Of ResultSet)
        Select Case proc.ToLowerInvariant()
            Case "sp_reset_connection" : res = New List(Of ResultSet)
            Case "sp_executesql" : res = Execute(proc, Function(c) ExecSql(c, ps))
            Case Else : res = Execute(proc, Function(c) CallFunction(c, schema, proc, ps))
        End Select
        Dim more = If(last, 0US, TdsWriter.DoneMore)
        If res Is Nothing Then outp.Done(&HFE, TdsWriter.DoneError Or more) : Return
        ' A result set whose columns all name output parameters carries output values only: SQL Server
        ' returns those as parameters, so it is not sent.
        Dim outs As New HashSet(Of String)(ps.Where(Function(p) (p.Status And 1) <> 0).Select(Function(p) p.Name.TrimStart("@"c)), StringComparer.OrdinalIgnoreCase)
        For Each rs In res
            If rs.Count >= 0 OrElse rs.Names.Count = 0 OrElse Not rs.Names.All(AddressOf outs.Contains) Then WriteResult(rs, &HFF)
        Next
        ' The return status is always 0 here, while SQL Server sends the value the procedure
        ' returned.
        outp.ReturnStatus(0)
        ' An output parameter takes the same-named column of the last row of the first result set that
        ' has that column and a row.
        For i = 0 To ps.Count - 1
            If (ps(i).Status And 1) = 0 Then Continue For
            Dim pname = ps(i).Name.TrimStart("@"c)
            Dim v As Object = DBNull.Value
            For Each rs In res.Where(Function(x) x.Count < 0 AndAlso x.Rows.Count > 0)
                Dim col = rs.Names.FindIndex(Function(n) String.Equals(n, pname, StringComparison.OrdinalIgnoreCase))
                If col >= 0 Then v = rs.Rows(rs.Rows.Count - 1)(col) : Exit For
            Next
            outp.ReturnValue(i, ps(i).Name, ps(i).Type.ForOutput(), v)
        Next
        outp.Done(&HFE, more)
    End Sub

    ' schema.proc(name => value, ...) as SELECT * FROM; the values go as untyped text, so that
    ' PostgreSQL converts each to the type the function declares for it. Output parameters that
    ' the function doesn't declare as input parameters are left out.
    Private Function CallFunction(c As NpgsqlConnection, schema As String, proc As String, ps As List(Of RpcParam)) As List(Of ResultSet)
        If Not Ident.IsMatch(schema) OrElse Not Ident.IsMatch(proc) Then Throw New ArgumentException($"Bad procedure name '{schema}.{proc}'.")
        Dim declared As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), found = False
        Using q As New NpgsqlCommand("SELECT a.name FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace " &
                "LEFT JOIN LATERAL unnest(p.proargnames, p.proargmodes::text[]) a(name, mode) ON coalesce(a.mode, 'i') IN ('i', 'b', 'v') " &
                "WHERE n.nspname = lower($1) AND p.proname = lower($2)", c)
            q.Parameters.AddWithValue(schema) : q.Parameters.AddWithValue(proc)
            Using rd = q.ExecuteReader()
                While rd.Read()
                    found = True
                    If Not rd.IsDBNull(0) Then declared.Add(rd.GetString(0))
                End While
            End Using
        End Using
        If Not found Then Throw New InvalidOperationException($"Could not find stored procedure '{schema}.{proc}'.")
        Dim cmd As New NpgsqlCommand() With {.Connection = c}
        Dim args As New List(Of String)
        For Each p In ps
            Dim nm = p.Name.TrimStart("@"c)
            If Not declared.Contains(nm) Then
                If (p.Status And 1) <> 0 Then Continue For
                Throw New ArgumentException($"{p.Name} is not a parameter for procedure {schema}.{proc}.")
            End If
            If Not Ident.IsMatch(nm) Then Throw New ArgumentException($"Bad parameter name '{p.Name}'.")
            cmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = AsText(p.Value)})
            ' quoted (folded to lower case, as PostgreSQL folds unquoted names), so that a name that is a
            ' PostgreSQL keyword (@End, @InOut) still reaches its parameter
            args.Add($"""{nm.ToLowerInvariant()}"" => ${cmd.Parameters.Count}")
        Next
        cmd.CommandText = $"SELECT * FROM {schema}.{proc}({String.Join(", ", args)})"
        Return Query(cmd)
    End Function

    Private Shared Function AsText(v As Object) As Object
        Dim inv = CultureInfo.InvariantCulture
        Select Case True
            Case TypeOf v Is DBNull : Return v
            Case TypeOf v Is Boolean : Return If(CBool(v), "1", "0")
            Case TypeOf v Is DateTime : Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.ffffff", inv)
            Case TypeOf v Is DateTimeOffset : Return DirectCast(v, DateTimeOffset).ToString("yyyy-MM-dd HH:mm:ss.ffffffzzz", inv)
            Case TypeOf v Is TimeSpan : Return DirectCast(v, TimeSpan).ToString("hh\:mm\:ss\.ffffff", inv)
            Case TypeOf v Is Byte() : Return "\x" & Convert.ToHexString(DirectCast(v, Byte()))
            Case TypeOf v Is Double : Return CDbl(v).ToString("R", inv)
            Case Else : Return Convert.ToString(v, inv)
        End Select
    End Function

    ' sp_executesql: @stmt, @params (declarations), then the named values, typed.
    Private Function ExecSql(c As NpgsqlConnection, ps As List(Of RpcParam)) As List(Of ResultSet)
        Dim cmd As New NpgsqlCommand(StripHousekeeping(CStr(ps(0).Value)), c)
        If Trace Then Log("sql: " & cmd.CommandText)
        For Each p In ps.Skip(2)
            Dim v = p.Value
            If TypeOf v Is DateTimeOffset Then v = DirectCast(v, DateTimeOffset).UtcDateTime
            cmd.Parameters.Add(New NpgsqlParameter(p.Name.TrimStart("@"c), PgType(p.Type)) With {.Value = v})
        Next
        Return Query(cmd)
    End Function

    Private Shared Function PgType(t As TdsType) As NpgsqlDbType
        Select Case t.Tag
            Case &H26, &H30, &H34, &H38, &H7F
                Return If(t.Len = 8, NpgsqlDbType.Bigint, If(t.Len = 4, NpgsqlDbType.Integer, NpgsqlDbType.Smallint))
            Case &H68, &H32 : Return NpgsqlDbType.Boolean
            Case &H6A, &H6C, &H6E, &H3C, &H7A : Return NpgsqlDbType.Numeric
            Case &H6D, &H3B, &H3E : Return NpgsqlDbType.Double
            Case &H6F, &H3D, &H3A, &H2A : Return NpgsqlDbType.Timestamp
            Case &H2B : Return NpgsqlDbType.TimestampTz
            Case &H28 : Return NpgsqlDbType.Date
            Case &H29 : Return NpgsqlDbType.Time
            Case &H24 : Return NpgsqlDbType.Uuid
            Case &HA5, &HAD, &H22 : Return NpgsqlDbType.Bytea
            Case &HF3 : Return NpgsqlDbType.Jsonb
            Case Else : Return NpgsqlDbType.Text
        End Select
    End Function

    ' ---- PostgreSQL ----

    ' One PostgreSQL connection per client connection, opened again if it broke.
    Private Sub OpenPg()
        If pg IsNot Nothing AndAlso pg.State <> ConnectionState.Open Then pg.Dispose() : pg = Nothing : userTx = Nothing
        If pg Is Nothing Then pg = New NpgsqlConnection(pgConnString) : pg.Open()
    End Sub

    ' Runs one call in its own transaction (or under a savepoint of the client's transaction).
    ' On failure: rolls back, writes an ERROR token and returns Nothing.
    Private Function Execute(what As String, work As Func(Of NpgsqlConnection, List(Of ResultSet))) As List(Of ResultSet)
        Dim tx As NpgsqlTransaction = Nothing
        Try
            OpenPg()
            ' With no client transaction, a whole batch or call commits or rolls back as one unit.
            ' SQL Server in autocommit mode commits each statement on its own, so statements that
            ' ran before a failing one stay committed there.
            If userTx Is Nothing Then tx = pg.BeginTransaction() Else userTx.Save("standin_call")
            Dim res = work(pg)
            If tx IsNot Nothing Then tx.Commit() Else userTx.Release("standin_call")
            Return res
        Catch ex As Exception
            Try
                If tx IsNot Nothing Then tx.Rollback() Else userTx?.Rollback("standin_call")
            Catch
                userTx = Nothing   ' the connection broke, and the client's transaction with it
            End Try
            Dim pgEx = TryCast(ex, PostgresException)
            Dim msg = If(pgEx IsNot Nothing, pgEx.MessageText, ex.Message)
            Log($"{what}: error: {If(pgEx IsNot Nothing, pgEx.SqlState & " ", "")}{msg}")
            outp.Message(True, msg, If(what = "batch", "", what))
            Return Nothing
        Finally
            tx?.Dispose()
        End Try
    End Function

    ' Every result of the command, in order. A result that is one refcursor column stands for the
    ' cursors it names (fetched in order, one result set each); a void result is left out.
    Private Shared Function Query(cmd As NpgsqlCommand) As List(Of ResultSet)
        Dim res As New List(Of ResultSet), cursors As New List(Of String), conn = cmd.Connection
        Using rd = cmd.ExecuteReader()
            Do
                If rd.FieldCount = 1 AndAlso rd.GetDataTypeName(0) = "refcursor" Then
                    While rd.Read()
                        If Not rd.IsDBNull(0) Then cursors.Add(rd.GetString(0))
                    End While
                ElseIf rd.FieldCount > 0 AndAlso Not (rd.FieldCount = 1 AndAlso rd.GetDataTypeName(0) = "void") Then
                    res.Add(ReadRows(rd))
                End If
            Loop While rd.NextResult()
            ' rows that INSERT/UPDATE/DELETE statements changed (-1 when there were none)
            If rd.RecordsAffected >= 0 Then res.Add(New ResultSet With {.Count = rd.RecordsAffected})
        End Using
        cmd.Dispose()
        For Each cur In cursors
            res.AddRange(Query(New NpgsqlCommand("FETCH ALL FROM """ & cur.Replace("""", """""") & """", conn)))
        Next
        Return res
    End Function

    Private Shared Function ReadRows(rd As NpgsqlDataReader) As ResultSet
        Dim rs As New ResultSet(), n = rd.FieldCount, tz(n - 1) As Boolean
        For i = 0 To n - 1
            Dim pgName = Regex.Replace(rd.GetDataTypeName(i), "\(.*?\)", "")
            tz(i) = pgName = "timestamp with time zone"
            rs.Names.Add(If(rd.GetName(i) = "?column?", "", rd.GetName(i)))
            rs.Types.Add(PgToTds(pgName))
        Next
        While rd.Read()
            Dim row(n - 1) As Object
            For i = 0 To n - 1
                Dim v = If(rd.IsDBNull(i), DBNull.Value, rd.GetValue(i))
                If tz(i) AndAlso TypeOf v Is DateTime Then v = CDate(v).ToLocalTime()
                If rs.Types(i).Tag = &HE7 AndAlso TypeOf v Is Array Then
                    v = "{" & String.Join(",", DirectCast(v, Array).Cast(Of Object)()) & "}"
                End If
                row(i) = v
            Next
            rs.Rows.Add(row)
        End While
        ' A decimal column's scale is the largest scale among its values.
        For i = 0 To n - 1
            If rs.Types(i).Tag <> &H6A Then Continue For
            Dim col = i
            rs.Types(i).Scale = CByte(rs.Rows.Where(Function(x) TypeOf x(col) Is Decimal).
                Select(Function(x) (Decimal.GetBits(CDec(x(col)))(3) >> 16) And &HFF).DefaultIfEmpty(0).Max())
        Next
        Return rs
    End Function

    ' The TDS type a PostgreSQL column type is sent as.
    Private Shared Function PgToTds(pgName As String) As TdsType
        Select Case pgName
            Case "smallint" : Return New TdsType(&H26, 2)
            Case "integer" : Return New TdsType(&H26, 4)
            Case "bigint" : Return New TdsType(&H26, 8)
            Case "boolean" : Return New TdsType(&H68, 1)
            Case "numeric", "money" : Return New TdsType(&H6A, 17, 38, 0)
            Case "real", "double precision" : Return New TdsType(&H6D, 8)
            Case "date" : Return New TdsType(&H28)
            Case "time without time zone" : Return New TdsType(&H29, 0, 0, 7)
            Case "timestamp without time zone", "timestamp with time zone" : Return New TdsType(&H2A, 0, 0, 7)
            Case "uuid" : Return New TdsType(&H24, 16)
            Case "bytea" : Return New TdsType(&HA5, &HFFFF)
            Case Else : Return New TdsType(&HE7, &HFFFF)
        End Select
    End Function

    ' ---- the client's transactions (SqlConnection.BeginTransaction) ----

    Private Sub EndUserTx(commit As Boolean)
        If userTx Is Nothing Then Return
        Dim t = userTx
        userTx = Nothing
        Using t
            If commit Then t.Commit() : Return
            Try
                t.Rollback()
            Catch ex As Exception   ' the connection broke, and the transaction with it
            End Try
        End Using
    End Sub

    Private Sub TransactionRequest(r As BinaryReader)
        SkipHeaders(r)
        Dim kind = r.ReadUInt16()
        Try
            Select Case kind
                Case 5   ' begin: isolation level, name
                    Dim iso = r.ReadByte()
                    EndUserTx(False)
                    OpenPg()
                    ' Isolation level 1 (read uncommitted) becomes read committed and level 5
                    ' (snapshot) becomes repeatable read, so uncommitted rows are never read here,
                    ' unlike SQL Server at read uncommitted.
                    userTx = pg.BeginTransaction(If(iso = 4, IsolationLevel.Serializable,
                                                 If(iso = 3 OrElse iso = 5, IsolationLevel.RepeatableRead, IsolationLevel.ReadCommitted)))
                    ' Every transaction gets the same descriptor, 1, where SQL Server issues a
                    ' distinct descriptor for each transaction.
                    outp.EnvChangeBytes(8, TxId, {})
                Case 7, 8   ' commit / rollback: name (a savepoint for rollback), flags
                    Dim name = TdsType.BVarChar(r)
                    If kind = 8 AndAlso name <> "" AndAlso userTx IsNot Nothing Then
                        userTx.Rollback(name)
                    Else
                        EndUserTx(kind = 7)
                        outp.EnvChangeBytes(CByte(If(kind = 7, 9, 10)), {}, TxId)
                    End If
                ' A savepoint requested with no open transaction is silently ignored here, while
                ' SQL Server answers SAVE TRANSACTION outside a transaction with an error.
                Case 9 : userTx?.Save(TdsType.BVarChar(r))
                Case Else : Throw New NotSupportedException($"transaction request {kind} is not supported")
            End Select
            outp.Done(&HFD, 0)
        Catch ex As Exception
            Log("transaction: error: " & ex.Message)
            outp.Message(True, ex.Message, "")
            outp.Done(&HFD, TdsWriter.DoneError)
        End Try
    End Sub
End Class
