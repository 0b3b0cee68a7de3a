' One client connection of the SQL Server stand-in: TDS packets in and out, login, SQL batches,
' sp_executesql, transactions, bulk load and attention, run against one PostgreSQL connection.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql
Imports NpgsqlTypes

Public Class Session
    Private Class Message
        Public Type As Integer, Status As Integer, Data As Byte()
    End Class

    Private Shared NextTx As Long, SchemaVersion As Integer
    Private NamesVersion As Integer = -1, Names As New Dictionary(Of String, String)
    Private ReadOnly Client As TcpClient, Net As NetworkStream
    Private ReadOnly Gate As New Object
    Private Pg As NpgsqlConnection
    Private TxId As Long
    Private Busy As Boolean, Cancelled As Boolean, Running As NpgsqlCommand
    Private Worker As Task = Task.CompletedTask
    Private BulkTable As String, BulkCols As List(Of String)

    Private Shared ReadOnly FmtOnlyRx As New Regex("^\s*select\s+@@trancount\s*;?\s*SET\s+FMTONLY\s+ON\s+select\s+\*\s+from\s+(.+?)\s+SET\s+FMTONLY\s+OFF\s+exec\s+\S*sp_tablecollations_100\s+N'(.*)'\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private Shared ReadOnly InsertBulkRx As New Regex("^\s*insert\s+bulk\s+(.+?)\s*\((.*)\)\s*(with\s*\(.*\))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private Shared ReadOnly BulkColRx As New Regex("\[((?:[^\]]|\]\])+)\]\s+\w+")

    Public Sub New(c As TcpClient)
        Client = c : Net = c.GetStream()
    End Sub

    ' ---------------------------------------------------------------- packets

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim r = Net.Read(b, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return b
    End Function

    Private Function ReadMessage() As Message
        Dim ms As New MemoryStream, m As New Message
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            Dim len = (CInt(h(2)) << 8) Or h(3)
            If ms.Length = 0 Then m.Type = h(0) : m.Status = h(1)
            Dim body = ReadExact(len - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) = 1 Then Exit Do
        Loop
        m.Data = ms.ToArray()
        Return m
    End Function

    Private Sub Send(payload As Byte(), Optional type As Integer = 4)
        SyncLock Net
            Dim pos = 0, id = 1
            Do
                Dim n = Math.Min(8000 - 8, payload.Length - pos)
                Dim last = pos + n >= payload.Length
                Dim p(n + 7) As Byte
                p(0) = CByte(type) : p(1) = CByte(If(last, 1, 0)) : p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And &HFF)
                p(6) = CByte(id And &HFF)
                Array.Copy(payload, pos, p, 8, n)
                Net.Write(p, 0, p.Length)
                pos += n : id += 1
                If last Then Exit Do
            Loop
        End SyncLock
    End Sub

    Private Sub SendDoneAttn()
        Dim w As New TdsWriter
        w.Done(&HFD, &H20, 0, 0)
        Send(w.Buf.ToArray())
    End Sub

    ' ---------------------------------------------------------------- connection loop

    Public Sub Run()
        Try
            Do
                Dim m = ReadMessage()
                If m Is Nothing Then Exit Do
                Select Case m.Type
                    Case &H12
                        ' Every PRELOGIN gets this same fixed reply whatever options the client
                        ' sent, whereas SQL Server builds its reply from the options in the
                        ' client's request.
                        Send(New Byte() {0, 0, &H1A, 0, 6, 1, 0, &H20, 0, 1, 2, 0, &H21, 0, 1, 3, 0, &H22, 0, 0, 4, 0, &H22, 0, 1, &HFF,
                                         &HF, 0, 7, &HD0, 0, 0, 2, 0, 0})
                    Case &H10
                        If Not Login(m.Data) Then Exit Do
                    Case 6
                        SyncLock Gate
                            If Busy Then
                                Cancelled = True
                                Try
                                    Running?.Cancel()
                                Catch
                                End Try
                            Else
                                SendDoneAttn()
                            End If
                        End SyncLock
                    Case Else
                        Worker.Wait()
                        SyncLock Gate
                            Busy = True : Cancelled = False
                        End SyncLock
                        Worker = Task.Run(Sub() Handle(m))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            SyncLock Gate
                Try
                    If Busy Then Running?.Cancel()
                Catch
                End Try
            End SyncLock
            Try
                Worker.Wait(10000)
            Catch
            End Try
            Pg?.Dispose()
            Client.Close()
        End Try
    End Sub

    Private Function Login(d As Byte()) As Boolean
        Dim r As New TdsReader(d)
        ' Only the database name is read from LOGIN7; the user name and password are never
        ' checked, so any login succeeds here, unlike SQL Server, which authenticates the login
        ' before accepting it.
        r.Pos = 68 : Dim dbOff = r.U16(), dbLen = r.U16()
        Dim db = If(dbLen > 0, Encoding.Unicode.GetString(d, dbOff, dbLen * 2), "master")
        Dim w As New TdsWriter
        Try
            Pg = Program.Connect(db)
        Catch ex As Exception
            w.Error(4060, 14, "Cannot open database """ & db & """: " & ex.Message)
            w.Done(&HFD, 2, 0, 0)
            Send(w.Buf.ToArray())
            Return False
        End Try
        w.EnvStr(1, db, "master")
        w.EnvBytes(7, TdsWriter.Collation, New Byte() {})
        Dim name = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        w.B(&HAD) : w.U16(10 + name.Length) : w.B(1) : w.Bytes(New Byte() {&H74, 0, 0, 4}) : w.B(20) : w.Bytes(name) : w.Bytes(New Byte() {&HF, 0, 7, &HD0})
        ' The packet size is announced as 8000 whatever size the client asked for in LOGIN7, while
        ' SQL Server normally grants the size the client requested.
        w.EnvStr(4, "8000", "4096")
        w.Done(&HFD, 0, 0, 0)
        Send(w.Buf.ToArray())
        Return True
    End Function

    Private Sub Handle(m As Message)
        Dim w As New TdsWriter
        Try
            ' A reset-connection flag here only rolls back an open transaction and drops temporary
            ' tables; SQL Server's reset also restores session settings and other per-session
            ' state.
            If (m.Status And &H18) <> 0 Then ResetSession()
            Dim r As New TdsReader(m.Data)
            Select Case m.Type
                Case 1
                    r.SkipAllHeaders()
                    Batch(w, r.Ucs((m.Data.Length - r.Pos) \ 2), New List(Of NpgsqlParameter), False)
                    w.EndBatch()
                Case 3
                    r.SkipAllHeaders()
                    Rpc(w, r)
                Case &HE
                    r.SkipAllHeaders()
                    TransactionRequest(w, r)
                Case 7
                    BulkLoad(w, r)
            End Select
        Catch ex As Exception
            w = New TdsWriter
            ' Any failure outside statement execution is reported as error 50000, class 16, with
            ' the exception text, rather than the specific error number SQL Server would raise.
            w.Error(50000, 16, ex.Message)
            w.Done(&HFD, 2, 0, 0)
        End Try
        SyncLock Gate
            Try
                If Cancelled Then SendDoneAttn() Else Send(w.Buf.ToArray())
            Catch
            End Try
            Busy = False : Cancelled = False : Running = Nothing
        End SyncLock
    End Sub

    Private Sub ResetSession()
        If TxId <> 0 Then Exec("ROLLBACK") : TxId = 0
        Exec("DISCARD TEMP")
    End Sub

    Private Sub Exec(sql As String)
        Using c As New NpgsqlCommand(sql, Pg)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ' ---------------------------------------------------------------- requests

    Private Sub TransactionRequest(w As TdsWriter, r As TdsReader)
        Select Case r.U16()
            Case 5
                Dim iso = r.U8()
                ' Every isolation level other than the one mapped to SERIALIZABLE starts a plain
                ' BEGIN with PostgreSQL's default level, so those requested levels are not applied
                ' as SQL Server would apply them.
                Exec(If(iso = 4, "BEGIN ISOLATION LEVEL SERIALIZABLE", "BEGIN"))
                TxId = Interlocked.Increment(NextTx)
                w.EnvBytes(8, BitConverter.GetBytes(TxId), New Byte() {})
            Case 7, 8
                Dim commit = r.Data(r.Pos - 2) = 7
                Dim old = TxId
                TxId = 0
                Try
                    Exec(If(commit, "COMMIT", "ROLLBACK"))
                Catch ex As PostgresException
                    w.EnvBytes(&HA, New Byte() {}, BitConverter.GetBytes(old))
                    w.Error(ErrorNumber(ex), 16, ex.MessageText)
                    w.Done(&HFD, 2, 0, 0)
                    Return
                End Try
                w.EnvBytes(If(commit, 9, &HA), New Byte() {}, BitConverter.GetBytes(old))
            Case Else
                ' Transaction manager requests other than begin, commit and rollback are refused,
                ' whereas SQL Server also handles requests such as saving a transaction.
                Throw New NotSupportedException("transaction request")
        End Select
        w.Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Rpc(w As TdsWriter, r As TdsReader)
        Dim nameLen = r.U16()
        Dim proc = If(nameLen = &HFFFF, r.U16().ToString, r.Ucs(nameLen))
        ' Only sp_executesql, called by name or by its numeric procedure id, is accepted as an
        ' RPC; SQL Server runs any stored procedure called this way.
        If proc <> "10" AndAlso Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("RPC " & proc)
        r.U16()
        Dim sql As String = Nothing, prms As New List(Of NpgsqlParameter), idx = 0
        While Not r.AtEnd
            Dim pname = r.Ucs(r.U8())
            r.U8()
            Dim ti = r.ReadTypeInfo(False)
            Dim v = r.ReadValue(ti, False)
            If idx = 0 Then
                sql = CStr(v)
            ElseIf idx > 1 Then
                prms.Add(MakeParam(pname.TrimStart("@"c).ToLowerInvariant, ti, v))
            End If
            idx += 1
        End While
        Batch(w, sql, prms, True)
        w.B(&H79) : w.I32(0)
        w.Done(&HFE, 0, &HE0, 0)
    End Sub

    Private Shared Function MakeParam(name As String, ti As TypeInfo, v As Object) As NpgsqlParameter
        Dim t As NpgsqlDbType
        Select Case ti.Type
            Case &H26, &H30, &H34, &H38, &H7F
                t = If(ti.Len = 8, NpgsqlDbType.Bigint, If(ti.Len = 4, NpgsqlDbType.Integer, NpgsqlDbType.Smallint))
            Case &H68, &H32 : t = NpgsqlDbType.Boolean
            Case &H6A, &H6C, &H6E, &H3C, &H7A : t = NpgsqlDbType.Numeric
            Case &H6D, &H3B, &H3E : t = NpgsqlDbType.Double
            Case &H24 : t = NpgsqlDbType.Uuid
            Case &H28 : t = NpgsqlDbType.Date
            Case &H6F, &H3D, &H3A, &H2A, &H2B : t = NpgsqlDbType.Timestamp
            Case &HA5, &HAD, &H22 : t = NpgsqlDbType.Bytea
            Case Else : t = NpgsqlDbType.Unknown
        End Select
        If TypeOf v Is DateTime Then v = DateTime.SpecifyKind(CDate(v), DateTimeKind.Unspecified)
        Return New NpgsqlParameter(name, t) With {.Value = v}
    End Function

    Private Function IdentityOf(table As String) As String
        Using c As New NpgsqlCommand("SELECT attname::text FROM pg_attribute WHERE attrelid = to_regclass(@t) AND attidentity <> '' AND attnum > 0", Pg)
            c.Parameters.AddWithValue("t", Translator.Q(table))
            Return TryCast(c.ExecuteScalar(), String)
        End Using
    End Function

    ''' <summary>Runs a batch of T-SQL, writing its tokens; per-statement DONEs carry the MORE bit.</summary>
    Private Sub Batch(w As TdsWriter, sql As String, prms As List(Of NpgsqlParameter), rpc As Boolean)
        Dim fm = FmtOnlyRx.Match(sql)
        If fm.Success Then BulkMetadata(w, fm.Groups(1).Value) : Return
        Dim ib = InsertBulkRx.Match(sql)
        If ib.Success Then
            BulkTable = PgName(ib.Groups(1).Value)
            BulkCols = BulkColRx.Matches(ib.Groups(2).Value).Select(Function(x) x.Groups(1).Value.Replace("]]", "]")).ToList
            w.Done(&HFD, &H1, 0, 0)
            Return
        End If
        Dim tr As New Translator(AddressOf IdentityOf)
        Dim stmts As List(Of PgStmt)
        Try
            stmts = tr.Translate(sql)
        Catch ex As Exception
            WriteError(w, 102, "Incorrect syntax: " & ex.Message, rpc)
            Return
        End Try
        Try
            For Each st In stmts
                If Not RunStmt(w, st, prms, rpc) Then Exit For
            Next
        Finally
            For Each tv In tr.TableVars
                Try
                    Exec("DROP TABLE IF EXISTS " & tv)
                Catch
                End Try
            Next
        End Try
    End Sub

    Private Sub WriteError(w As TdsWriter, number As Integer, msg As String, rpc As Boolean)
        w.Error(number, 16, msg)
        w.Done(If(rpc, &HFF, &HFD), 3, 0, 0)
    End Sub

    Private Shared Function ErrorNumber(ex As PostgresException) As Integer
        Select Case ex.SqlState
            Case "23505" : Return 2627
            Case "23503" : Return 547
            Case "23502" : Return 515
            Case "42P01" : Return 208
            Case "42703" : Return 207
            Case "42P07" : Return 2714
            Case "42601" : Return 102
            Case "57014" : Return 3621
            Case "22P02", "22007", "22008" : Return 245
            Case "22003" : Return 8115
            Case "22001" : Return 8152
            ' Every SQLSTATE not listed above maps to 50000, so clients see that number where SQL
            ' Server would raise a specific error.
            Case Else : Return 50000
        End Select
    End Function

    Private Function RunStmt(w As TdsWriter, st As PgStmt, prms As List(Of NpgsqlParameter), rpc As Boolean) As Boolean
        Dim inTx = TxId <> 0, wrap = TxId = 0 AndAlso st.Parts.Count > 1
        Dim doneTok = If(rpc, &HFF, &HFD), total As Long = 0, results = 0
        If NamesVersion <> SchemaVersion Then LoadNames()
        If inTx Then Exec("SAVEPOINT tsql_stmt")
        If wrap Then Exec("BEGIN")
        Try
            For Each part In st.Parts
                Using c As New NpgsqlCommand(part, Pg)
                    c.CommandTimeout = 0
                    For Each p In prms
                        c.Parameters.Add(p.Clone())
                    Next
                    SyncLock Gate
                        Running = c
                        If Cancelled Then Throw New OperationCanceledException()
                    End SyncLock
                    Using rd = c.ExecuteReader()
                        Do
                            If rd.FieldCount > 0 Then
                                Dim n = WriteResult(w, rd, part.Contains("""sys""."))
                                w.Done(doneTok, &H11, &HC1, n)
                                results += 1
                            End If
                        Loop While rd.NextResult()
                        rd.Close()
                        If rd.RecordsAffected > 0 Then total += rd.RecordsAffected
                    End Using
                End Using
            Next
            If wrap Then Exec("COMMIT")
            If inTx Then Exec("RELEASE SAVEPOINT tsql_stmt")
        Catch ex As Exception
            Try
                If wrap Then Exec("ROLLBACK")
                If inTx Then Exec("ROLLBACK TO SAVEPOINT tsql_stmt")
            Catch
            End Try
            Dim pe = TryCast(ex, PostgresException)
            Console.WriteLine("failed: " & ex.Message & " in: " & String.Join("; ", st.Parts))
            WriteError(w, If(pe Is Nothing, 50000, ErrorNumber(pe)), If(pe Is Nothing, ex.Message, pe.MessageText), rpc)
            Return False
        End Try
        If st.Cmd = 0 AndAlso Not st.Parts.Any(Function(x) x.Contains("""#")) Then
            Interlocked.Increment(SchemaVersion)
            Exec("CALL sys.retryviews()")
        End If
        If results = 0 AndAlso st.Cmd >= 0 Then
            If st.Cmd = 0 Then w.Done(doneTok, 1, 0, 0) Else w.Done(doneTok, &H11, st.Cmd, total)
        End If
        Return True
    End Function

    ''' <summary>Result columns of tables come back under their declared names, as SQL Server returns them.</summary>
    Private Sub LoadNames()
        NamesVersion = SchemaVersion
        Names.Clear()
        Using c As New NpgsqlCommand("SELECT a.attname::text, sys.part(d.description, 1) FROM pg_description d JOIN pg_attribute a ON a.attrelid = d.objoid AND a.attnum = d.objsubid WHERE d.classoid = 'pg_class'::regclass AND d.objsubid > 0", Pg)
            Using rd = c.ExecuteReader()
                While rd.Read()
                    If Not rd.IsDBNull(1) Then Names(rd.GetString(0)) = rd.GetString(1)
                End While
            End Using
        End Using
    End Sub

    ''' <summary>Writes COLMETADATA and the rows of the current result; returns the row count. In sys.* reads
    ''' the smallint columns SQL Server types as tinyint (precision, scale, ...) go out as tinyint.</summary>
    Private Function WriteResult(w As TdsWriter, rd As NpgsqlDataReader, catalogRead As Boolean) As Integer
        Dim cols As New List(Of ColInfo)
        For i = 0 To rd.FieldCount - 1
            Dim name As String = Nothing
            If Not Names.TryGetValue(rd.GetName(i), name) Then name = rd.GetName(i)
            cols.Add(ColFor(name, rd.GetDataTypeName(i), catalogRead))
        Next
        Dim rows As New List(Of Object())
        While rd.Read()
            Dim v(rd.FieldCount - 1) As Object
            rd.GetValues(v)
            rows.Add(v)
        End While
        For i = 0 To cols.Count - 1
            If cols(i).Kind = ColKind.Dec AndAlso cols(i).Precision = 0 Then
                Dim sc = 0
                For Each r In rows
                    If TypeOf r(i) Is Decimal Then sc = Math.Max(sc, (Decimal.GetBits(CDec(r(i)))(3) >> 16) And &HFF)
                Next
                cols(i).Precision = 38 : cols(i).Scale = CByte(Math.Min(sc, 20))
            End If
        Next
        w.ColMetadata(cols)
        For Each r In rows
            w.Row(cols, r)
        Next
        Return rows.Count
    End Function

    Private Shared ReadOnly TinyNames As New HashSet(Of String) From {"precision", "scale", "key_ordinal", "type", "delete_referential_action", "update_referential_action"}
    Private Shared ReadOnly TypeRx As New Regex("^([a-z ]+?)(?:\((\d+)(?:,\s*(\d+))?\))?( without time zone| with time zone)?$")

    Private Shared Function ColFor(name As String, pgType As String, Optional catalogRead As Boolean = False) As ColInfo
        Dim m = TypeRx.Match(pgType)
        Dim baseT = If(m.Success, m.Groups(1).Value & m.Groups(4).Value, pgType)
        Dim a1 = If(m.Success AndAlso m.Groups(2).Success, CInt(m.Groups(2).Value), -1)
        Dim a2 = If(m.Success AndAlso m.Groups(3).Success, CInt(m.Groups(3).Value), 0)
        Select Case baseT
            Case "smallint" : Return New ColInfo(name, ColKind.Int, If(catalogRead AndAlso TinyNames.Contains(name), 1, 2))
            Case "integer", "oid" : Return New ColInfo(name, ColKind.Int, 4)
            Case "bigint" : Return New ColInfo(name, ColKind.Int, 8)
            Case "boolean" : Return New ColInfo(name, ColKind.Bit)
            Case "numeric" : Return New ColInfo(name, ColKind.Dec, 17, If(a1 > 0, a1, 0), a2)
            Case "double precision" : Return New ColInfo(name, ColKind.Flt, 8)
            Case "real" : Return New ColInfo(name, ColKind.Flt, 4)
            Case "uuid" : Return New ColInfo(name, ColKind.Guid)
            Case "timestamp without time zone", "timestamp with time zone", "timestamp"
                Return New ColInfo(name, If(a1 >= 0 AndAlso a1 <= 3, ColKind.DateTime, ColKind.DateTime2))
            Case "date" : Return New ColInfo(name, ColKind.Date)
            Case "bytea" : Return New ColInfo(name, ColKind.VarBinary, -1)
            Case "character varying", "character" : Return New ColInfo(name, ColKind.NVarChar, If(a1 > 0 AndAlso a1 <= 4000, a1, -1))
            Case Else : Return New ColInfo(name, ColKind.NVarChar, -1)
        End Select
    End Function

    ' ---------------------------------------------------------------- bulk copy

    Private Shared Function PgName(tsql As String) As String
        Dim parts = tsql.Trim().Split("."c).Select(Function(x) x.Trim("["c, "]"c, """"c)).Where(Function(x) x <> "").ToList
        Return Translator.Q(parts.Last())
    End Function

    ''' <summary>Answers SqlBulkCopy's metadata batch: @@trancount, the destination columns and their collations.</summary>
    Private Sub BulkMetadata(w As TdsWriter, table As String)
        Dim tbl = PgName(table)
        w.ColMetadata({New ColInfo("", ColKind.Int, 4)})
        w.Row({New ColInfo("", ColKind.Int, 4)}, {If(TxId <> 0, 1, 0)})
        w.Done(&HFD, &H11, &HC1, 1)
        Dim names As New List(Of String)
        Using c As New NpgsqlCommand("SELECT COALESCE(sys.part(col_description(a.attrelid, a.attnum), 1), a.attname) FROM pg_attribute a WHERE a.attrelid = to_regclass(@t) AND a.attnum > 0 AND NOT a.attisdropped ORDER BY a.attnum", Pg)
            c.Parameters.AddWithValue("t", tbl)
            Using rd = c.ExecuteReader()
                While rd.Read() : names.Add(rd.GetString(0)) : End While
            End Using
        End Using
        Dim cols As New List(Of ColInfo)
        Using c As New NpgsqlCommand("SELECT * FROM " & tbl & " LIMIT 0", Pg)
            Using rd = c.ExecuteReader()
                For i = 0 To rd.FieldCount - 1
                    Dim ci = ColFor(rd.GetName(i), rd.GetDataTypeName(i))
                    If ci.Kind = ColKind.Dec AndAlso ci.Precision = 0 Then ci.Precision = 38 : ci.Scale = 10
                    ci.Name = If(i < names.Count, names(i), ci.Name)
                    cols.Add(ci)
                Next
            End Using
        End Using
        w.ColMetadata(cols)
        w.Done(&HFD, &H11, &HC1, 0)
        Dim cc = {New ColInfo("colid", ColKind.Int, 4), New ColInfo("name", ColKind.NVarChar, 128), New ColInfo("tds_collation", ColKind.VarBinary, 5), New ColInfo("collation_name", ColKind.NVarChar, 128)}
        w.ColMetadata(cc)
        For i = 0 To cols.Count - 1
            Dim isStr = cols(i).Kind = ColKind.NVarChar
            w.Row(cc, {i + 1, cols(i).Name, If(isStr, TdsWriter.Collation, Nothing), If(isStr, "SQL_Latin1_General_CP1_CI_AS", Nothing)})
        Next
        w.Done(&HFF, &H11, &HC1, cols.Count)
        w.B(&H79) : w.I32(0)
        w.Done(&HFE, 1, &HE0, 0)
        w.Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>The BulkLoad message: COLMETADATA and ROWs, written to the table of the last insert bulk by binary COPY.</summary>
    Private Sub BulkLoad(w As TdsWriter, r As TdsReader)
        If r.U8() <> &H81 Then Throw New InvalidDataException("bulk load without COLMETADATA")
        Dim n = r.U16(), tis As New List(Of TypeInfo)
        For i = 1 To n
            r.I32() : r.U16()
            tis.Add(r.ReadTypeInfo(True))
            r.Ucs(r.U8())
        Next
        Dim rows As New List(Of Object())
        While Not r.AtEnd
            Dim tok = r.U8()
            If tok <> &HD1 Then Exit While
            Dim v(n - 1) As Object
            For i = 0 To n - 1 : v(i) = r.ReadValue(tis(i), True) : Next
            rows.Add(v)
        End While
        Dim pgTypes As New Dictionary(Of String, String)
        Using c As New NpgsqlCommand("SELECT a.attname::text, format_type(a.atttypid, NULL) FROM pg_attribute a WHERE a.attrelid = to_regclass(@t) AND a.attnum > 0 AND NOT a.attisdropped", Pg)
            c.Parameters.AddWithValue("t", BulkTable)
            Using rd = c.ExecuteReader()
                While rd.Read() : pgTypes(rd.GetString(0)) = rd.GetString(1) : End While
            End Using
        End Using
        Dim cols = BulkCols.Select(Function(x) x.ToLowerInvariant).ToList
        Dim inTx = TxId <> 0
        If inTx Then Exec("SAVEPOINT tsql_stmt")
        Try
            Using imp = Pg.BeginBinaryImport("COPY " & BulkTable & " (" & String.Join(", ", cols.Select(Function(x) Translator.Q(x))) & ") FROM STDIN (FORMAT BINARY)")
                For Each row In rows
                    imp.StartRow()
                    For i = 0 To cols.Count - 1
                        WriteCopy(imp, row(i), pgTypes(cols(i)))
                    Next
                Next
                imp.Complete()
            End Using
            If inTx Then Exec("RELEASE SAVEPOINT tsql_stmt")
        Catch ex As Exception
            If inTx Then Exec("ROLLBACK TO SAVEPOINT tsql_stmt")
            Dim pe = TryCast(ex, PostgresException)
            WriteError(w, If(pe Is Nothing, 4815, ErrorNumber(pe)), If(pe Is Nothing, ex.Message, pe.MessageText), False)
            Return
        End Try
        w.Done(&HFD, &H10, 0, rows.Count)
    End Sub

    Private Shared Sub WriteCopy(imp As NpgsqlBinaryImporter, v As Object, pgType As String)
        If v Is Nothing OrElse TypeOf v Is DBNull Then imp.WriteNull() : Return
        Select Case pgType
            Case "integer" : imp.Write(Convert.ToInt32(v), NpgsqlDbType.Integer)
            Case "bigint" : imp.Write(Convert.ToInt64(v), NpgsqlDbType.Bigint)
            Case "smallint" : imp.Write(Convert.ToInt16(v), NpgsqlDbType.Smallint)
            Case "boolean" : imp.Write(Convert.ToBoolean(v), NpgsqlDbType.Boolean)
            Case "numeric" : imp.Write(Convert.ToDecimal(v), NpgsqlDbType.Numeric)
            Case "double precision" : imp.Write(Convert.ToDouble(v), NpgsqlDbType.Double)
            Case "real" : imp.Write(Convert.ToSingle(v), NpgsqlDbType.Real)
            Case "uuid" : imp.Write(If(TypeOf v Is Guid, CType(v, Guid), Guid.Parse(CStr(v))), NpgsqlDbType.Uuid)
            Case "date" : imp.Write(CDate(v), NpgsqlDbType.Date)
            Case "timestamp without time zone" : imp.Write(DateTime.SpecifyKind(CDate(v), DateTimeKind.Unspecified), NpgsqlDbType.Timestamp)
            Case "bytea" : imp.Write(CType(v, Byte()), NpgsqlDbType.Bytea)
            Case Else : imp.Write(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), NpgsqlDbType.Text)
        End Select
    End Sub
End Class
