' T-SQL to PostgreSQL translation for the SQL Server stand-in: a token rewriter for the statement
' shapes the program sends. Identifiers fold to lower case and are quoted; SQL Server's declared
' names and types are kept as column comments (read back by the sys.* views, see Catalog.vb).
Imports System.Text

Public Class Tok
    Public K As Char   ' w word, q [quoted], t #temp, s string, n number, v @variable, o operator
    Public V As String
    Public Pos As Integer, [End] As Integer
    Public Function [Is](ParamArray words() As String) As Boolean
        If K <> "w"c Then Return False
        For Each w In words
            If String.Equals(V, w, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
    Public ReadOnly Property IsName As Boolean
        Get
            Return K = "w"c OrElse K = "q"c OrElse K = "t"c
        End Get
    End Property
End Class

Public Class PgStmt
    Public Parts As New List(Of String)
    Public Cmd As Integer       ' TDS CurCmd of the DONE token; 0 = no row count, -1 = no DONE at all
End Class

Public Class Translator
    Private ReadOnly IdentityOf As Func(Of String, String)
    Public ReadOnly TableVars As New List(Of String)
    Private Src As String
    Private Shared ReadOnly Types As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "int", "bigint", "smallint", "tinyint", "bit", "decimal", "numeric", "money", "smallmoney", "float", "real",
        "datetime", "smalldatetime", "datetime2", "date", "time", "datetimeoffset", "uniqueidentifier", "nvarchar",
        "varchar", "nchar", "char", "ntext", "text", "xml", "sysname", "varbinary", "binary", "image"}

    Public Sub New(identityOf As Func(Of String, String))
        Me.IdentityOf = identityOf
    End Sub

    ' ---------------------------------------------------------------- tokens

    Public Shared Function Tokenize(s As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0
        While i < s.Length
            Dim c = s(i), st = i
            Dim add = Sub(k As Char, v As String) r.Add(New Tok With {.K = k, .V = v, .Pos = st, .End = i})
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "-"c Then
                While i < s.Length AndAlso s(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "*"c Then
                ' Block comments end at the first closing marker here. A nested comment therefore
                ' ends early and leaves the rest of it to be read as code, whereas SQL Server lets
                ' block comments nest.
                Dim e = s.IndexOf("*/", i + 2) : i = If(e < 0, s.Length, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < s.Length AndAlso s(i + 1) = "'"c) Then
                i += If(c = "'"c, 1, 2)
                Dim sb As New StringBuilder
                While i < s.Length
                    If s(i) = "'"c Then
                        If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then
                            sb.Append("'"c) : i += 2 : Continue While
                        End If
                        i += 1 : Exit While
                    End If
                    sb.Append(s(i)) : i += 1
                End While
                add("s"c, sb.ToString)
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c), sb As New StringBuilder
                i += 1
                While i < s.Length
                    If s(i) = close Then
                        If i + 1 < s.Length AndAlso s(i + 1) = close Then
                            sb.Append(close) : i += 2 : Continue While
                        End If
                        i += 1 : Exit While
                    End If
                    sb.Append(s(i)) : i += 1
                End While
                add(If(sb.ToString.StartsWith("#"), "t"c, "q"c), sb.ToString)
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) Then
                While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
                add("n"c, s.Substring(st, i - st))
            ElseIf c = "@"c OrElse c = "#"c OrElse c = "$"c OrElse c = "_"c OrElse Char.IsLetter(c) Then
                i += 1
                While i < s.Length AndAlso (Char.IsLetterOrDigit(s(i)) OrElse "_@#$".IndexOf(s(i)) >= 0) : i += 1 : End While
                add(If(c = "@"c, "v"c, If(c = "#"c, "t"c, "w"c)), s.Substring(st, i - st))
            Else
                Dim two = If(i + 1 < s.Length, s.Substring(i, 2), "")
                If two = "<>" OrElse two = "<=" OrElse two = ">=" OrElse two = "!=" Then i += 2 Else i += 1
                add("o"c, s.Substring(st, i - st))
            End If
        End While
        Return r
    End Function

    Public Shared Function Q(name As String) As String
        Return """" & name.ToLowerInvariant.Replace("""", """""") & """"
    End Function
    Public Shared Function Lit(s As String) As String
        If s Is Nothing Then Return "NULL"
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Private Function Emit(k As Tok) As String
        Select Case k.K
            Case "q"c, "t"c : Return Q(k.V)
            Case "s"c : Return Lit(k.V)
            Case "v"c : Return If(TableVars.Contains(Q(k.V)), Q(k.V), k.V.ToLowerInvariant)
            Case Else : Return k.V
        End Select
    End Function

    Private Shared Function Op(t As List(Of Tok), i As Integer, v As String) As Boolean
        Return i < t.Count AndAlso t(i).K = "o"c AndAlso t(i).V = v
    End Function
    Private Shared Function Match(t As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For j = i To t.Count - 1
            If Op(t, j, "(") Then d += 1
            If Op(t, j, ")") Then d -= 1 : If d = 0 Then Return j
        Next
        Return t.Count - 1
    End Function
    ''' <summary>Index of the first word (one of words) at parenthesis depth 0 in [a, b), or b.</summary>
    Private Shared Function FindTop(t As List(Of Tok), a As Integer, b As Integer, ParamArray words() As String) As Integer
        Dim d = 0
        For j = a To b - 1
            If Op(t, j, "(") Then d += 1
            If Op(t, j, ")") Then d -= 1
            If d = 0 AndAlso t(j).Is(words) Then Return j
        Next
        Return b
    End Function
    Private Shared Function SplitTop(t As List(Of Tok), a As Integer, b As Integer) As List(Of (A As Integer, B As Integer))
        Dim r As New List(Of (A As Integer, B As Integer)), d = 0, st = a
        For j = a To b - 1
            If Op(t, j, "(") Then d += 1
            If Op(t, j, ")") Then d -= 1
            If d = 0 AndAlso Op(t, j, ",") Then r.Add((st, j)) : st = j + 1
        Next
        If b > st Then r.Add((st, b))
        Return r
    End Function
    ''' <summary>Reads a possibly qualified name and returns its last part.</summary>
    Private Shared Function NameAt(t As List(Of Tok), ByRef i As Integer) As String
        Dim n = t(i).V : i += 1
        While Op(t, i, ".")
            i += 1
            If Op(t, i, ".") Then Continue While
            n = t(i).V : i += 1
        End While
        Return n
    End Function
    Private Function Raw(t As List(Of Tok), a As Integer, b As Integer) As String
        If b <= a Then Return ""
        Return Src.Substring(t(a).Pos, t(b - 1).End - t(a).Pos)
    End Function

    ''' <summary>Maps a SQL Server type at t(i) (with its arguments) to PostgreSQL; sqlText gets the declared form.</summary>
    Private Shared Function ReadType(t As List(Of Tok), ByRef i As Integer, ByRef sqlText As String) As String
        Dim name = t(i).V.ToLowerInvariant
        i += 1
        Dim args As New List(Of String)
        If Op(t, i, "(") Then
            Dim e = Match(t, i)
            For j = i + 1 To e - 1
                If Not Op(t, j, ",") Then args.Add(t(j).V.ToLowerInvariant)
            Next
            i = e + 1
        End If
        sqlText = name & If(args.Count > 0, "(" & String.Join(",", args) & ")", "")
        Dim a1 = If(args.Count > 0, args(0), Nothing)
        Select Case name
            Case "int" : Return "integer"
            Case "bigint" : Return "bigint"
            ' tinyint becomes smallint, so the column accepts negative values and values up to
            ' 32767. SQL Server limits tinyint to 0 through 255.
            Case "smallint", "tinyint" : Return "smallint"
            Case "bit" : Return "boolean"
            Case "decimal", "numeric" : Return "numeric(" & If(a1, "18") & "," & If(args.Count > 1, args(1), "0") & ")"
            Case "money" : Return "numeric(19,4)"
            Case "smallmoney" : Return "numeric(10,4)"
            ' float becomes double precision whatever its argument, while SQL Server stores
            ' float(n) with n of 24 or less as real.
            Case "float" : Return "double precision"
            Case "real" : Return "real"
            ' timestamp(3) keeps whole milliseconds, while SQL Server's datetime rounds to steps
            ' of .000, .003 and .007 seconds, so the last digit of a stored value can differ.
            Case "datetime" : Return "timestamp(3)"
            Case "smalldatetime" : Return "timestamp(0)"
            Case "datetime2" : Return "timestamp(6)"
            Case "date" : Return "date"
            Case "time" : Return "time"
            Case "datetimeoffset" : Return "timestamptz"
            Case "uniqueidentifier" : Return "uuid"
            ' A varchar or nvarchar with no length becomes unbounded text here. SQL Server gives
            ' it length 1 in a declaration and length 30 in CAST or CONVERT.
            Case "nvarchar", "varchar" : Return If(a1 Is Nothing OrElse a1 = "max", "text", "varchar(" & a1 & ")")
            Case "nchar", "char" : Return "char(" & If(a1, "1") & ")"
            Case "sysname" : Return "varchar(128)"
            ' rowversion and timestamp become a plain bytea column that nothing fills in, whereas
            ' SQL Server sets a new value on every insert and update of the row.
            Case "varbinary", "binary", "image", "timestamp", "rowversion" : Return "bytea"
            Case Else : Return "text"
        End Select
    End Function

    ''' <summary>Rewrites the tokens [a, b) into PostgreSQL text.</summary>
    Private Function Gen(t As List(Of Tok), a As Integer, b As Integer) As String
        Dim sb As New StringBuilder, depth = 0
        Dim beforeClose As New Dictionary(Of Integer, String), afterClose As New Dictionary(Of Integer, String)
        Dim put = Sub(s As String)
                      If sb.Length > 0 AndAlso sb(sb.Length - 1) <> "."c AndAlso s <> "." Then sb.Append(" "c)
                      sb.Append(s)
                  End Sub
        Dim i = a
        While i < b
            Dim k = t(i)
            ' COLLATE and the collation name after it are dropped, so an explicit collation in an
            ' expression has no effect here.
            If k.Is("COLLATE") Then
                i += 2 : Continue While
            End If
            ' These table hints are removed. Neither the locks SQL Server takes for HOLDLOCK,
            ' TABLOCKX, UPDLOCK and the like nor the uncommitted reads of NOLOCK are reproduced.
            If k.Is("WITH") AndAlso Op(t, i + 1, "(") AndAlso i + 2 < b AndAlso t(i + 2).Is("HOLDLOCK", "TABLOCKX", "TABLOCK", "NOLOCK", "UPDLOCK", "ROWLOCK", "READPAST", "XLOCK", "PAGLOCK", "READCOMMITTED", "SERIALIZABLE") Then
                i = Match(t, i + 1) + 1 : Continue While
            End If
            If (k.K = "w"c OrElse k.K = "q"c) AndAlso k.V.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso Op(t, i + 1, ".") Then
                i += 2 : Continue While
            End If
            If k.Is("SELECT") Then
                put("SELECT") : i += 1
                If i < b AndAlso t(i).Is("DISTINCT") Then put("DISTINCT") : i += 1
                If i < b AndAlso t(i).Is("TOP") Then
                    Dim n As String
                    If Op(t, i + 1, "(") Then
                        Dim e = Match(t, i + 1)
                        n = Gen(t, i + 2, e) : i = e + 1
                    Else
                        n = t(i + 1).V : i += 2
                    End If
                    ' With PERCENT no LIMIT is added, so TOP n PERCENT returns every row instead
                    ' of n percent of them as in SQL Server.
                    If i < b AndAlso t(i).Is("PERCENT") Then
                        i += 1
                    Else
                        beforeClose(depth) = " LIMIT " & n
                    End If
                End If
                Continue While
            End If
            ' In PostgreSQL, LOCALTIMESTAMP stays fixed at the start of the current transaction,
            ' so repeated calls inside one transaction give the same value. GETDATE and
            ' SYSDATETIME in SQL Server give the current time of each statement.
            If k.Is("GETDATE", "SYSDATETIME") AndAlso Op(t, i + 1, "(") Then
                put("LOCALTIMESTAMP") : i += 3 : Continue While
            End If
            If k.Is("CONVERT") AndAlso Op(t, i + 1, "(") Then
                Dim e = Match(t, i + 1), args = SplitTop(t, i + 2, e), j = i + 2, st As String = Nothing
                put("CAST(" & Gen(t, args(1).A, args(1).B) & " AS " & ReadType(t, j, st) & ")") : i = e + 1 : Continue While
            End If
            If k.Is("COUNT", "COUNT_BIG") AndAlso Op(t, i + 1, "(") Then
                put("CAST(COUNT") : afterClose(depth + 1) = If(k.Is("COUNT"), " AS integer)", " AS bigint)") : i += 1 : Continue While
            End If
            If k.Is("AS") AndAlso i + 1 < b AndAlso t(i + 1).IsName AndAlso Types.Contains(t(i + 1).V) AndAlso (Op(t, i + 2, "(") OrElse Op(t, i + 2, ")")) Then
                Dim j = i + 1, st As String = Nothing
                put("AS " & ReadType(t, j, st)) : i = j : Continue While
            End If
            If Op(t, i, "(") Then
                put("(") : depth += 1 : i += 1 : Continue While
            End If
            If Op(t, i, ")") Then
                Dim s As String = Nothing
                If beforeClose.TryGetValue(depth, s) Then sb.Append(s) : beforeClose.Remove(depth)
                sb.Append(")")
                If afterClose.TryGetValue(depth, s) Then sb.Append(s) : afterClose.Remove(depth)
                depth -= 1 : i += 1 : Continue While
            End If
            ' ILIKE ignores case whatever the collation. PostgreSQL patterns also have no bracket
            ' classes, so a SQL Server pattern such as [a-c]% matches only a literal bracket here.
            If k.Is("LIKE") AndAlso i + 1 < b AndAlso "svqn".IndexOf(t(i + 1).K) >= 0 Then
                put("ILIKE " & Emit(t(i + 1)) & " COLLATE ""default""") : i += 2 : Continue While
            End If
            If k.K = "v"c AndAlso i + 1 < b AndAlso t(i + 1).Is("IS") AndAlso Not TableVars.Contains(Q(k.V)) Then
                put("CAST(" & Emit(k) & " AS text)") : i += 1 : Continue While
            End If
            ' COALESCE takes its result type from all of its arguments, while SQL Server's ISNULL
            ' returns the type of its first argument and can truncate the second.
            If k.Is("ISNULL") Then
                put("COALESCE")
            ElseIf k.Is("NEWID") Then
                put("gen_random_uuid")
            ElseIf k.Is("LEN") Then
                ' length counts the trailing spaces of a text value, whereas SQL Server's LEN
                ' leaves them out.
                put("length")
            Else
                put(Emit(k))
            End If
            i += 1
        End While
        Dim last As String = Nothing
        If beforeClose.TryGetValue(depth, last) Then sb.Append(last)
        Return sb.ToString
    End Function

    ' ---------------------------------------------------------------- statements

    Public Function Translate(sql As String) As List(Of PgStmt)
        Src = sql
        Dim t = Tokenize(sql), r As New List(Of PgStmt), d = 0, st = 0
        For j = 0 To t.Count
            If j < t.Count Then
                If Op(t, j, "(") Then d += 1
                If Op(t, j, ")") Then d -= 1
                If Not (d = 0 AndAlso Op(t, j, ";")) Then Continue For
            End If
            If j > st Then r.Add(Statement(t.GetRange(st, j - st)))
            st = j + 1
        Next
        Return r
    End Function

    Private Function Statement(t As List(Of Tok)) As PgStmt
        Dim s As New PgStmt, n = t.Count
        Dim f = t(0)
        If f.Is("SELECT", "WITH") Then
            s.Cmd = &HC1 : s.Parts.Add(Gen(t, 0, n))
        ElseIf f.Is("INSERT") Then
            s.Cmd = &HC3 : s.Parts.Add(InsertOrUpdate(t, FindTop(t, 1, n, "VALUES", "SELECT")))
        ElseIf f.Is("UPDATE") Then
            s.Cmd = &HC5 : s.Parts.Add(InsertOrUpdate(t, FindTop(t, 1, n, "WHERE", "FROM")))
        ElseIf f.Is("DELETE") Then
            s.Cmd = &HC4 : s.Parts.Add(Delete(t))
        ElseIf f.Is("MERGE") Then
            s.Cmd = &HC5 : Merge(t, s.Parts)
        ElseIf f.Is("DECLARE") AndAlso t.Count > 2 AndAlso t(2).Is("TABLE") Then
            s.Cmd = -1
            Dim tv = Q(t(1).V)
            TableVars.Add(tv)
            s.Parts.Add("DROP TABLE IF EXISTS " & tv)
            s.Parts.Add("CREATE TEMP TABLE " & tv & " (" & String.Join(", ", SplitTop(t, 4, Match(t, 3)).Select(Function(x) ColumnDef(t, x.A, x.B, Nothing, Nothing))) & ")")
        ElseIf f.Is("CREATE") AndAlso FindTop(t, 1, n, "TABLE") = 1 Then
            CreateTable(t, s.Parts)
        ElseIf f.Is("CREATE") AndAlso FindTop(t, 1, n, "INDEX") < 5 Then
            CreateIndex(t, s.Parts)
        ElseIf f.Is("CREATE", "ALTER") AndAlso t(1).Is("VIEW") Then
            Dim i = 2, name = NameAt(t, i)
            If f.Is("ALTER") Then s.Parts.Add("DROP VIEW IF EXISTS " & Q(name))
            s.Parts.Add("CREATE VIEW " & Q(name) & " AS " & Gen(t, i + 1, n))
            s.Parts.Add("COMMENT ON VIEW " & Q(name) & " IS " & Lit(name & "|" & Raw(t, 0, n)))
        ElseIf f.Is("ALTER") AndAlso t(1).Is("TABLE") Then
            AlterTable(t, s.Parts)
        ElseIf f.Is("DROP") AndAlso t(1).Is("TABLE", "VIEW") AndAlso Not t.Any(Function(x) x.K = "t"c) Then
            ' SQL Server keeps views over a dropped table (they work again once it is back); PostgreSQL
            ' does not, so such views are saved, dropped and re-created after later DDL.
            Dim i = 2, ifExists = t(2).Is("IF")
            If ifExists Then i = 4
            Dim name = NameAt(t, i)
            If t(1).Is("TABLE") Then
                s.Parts.Add("CALL sys.saveviews(" & Lit(Q(name)) & ")")
            Else
                s.Parts.Add("DELETE FROM tsql_state.pending_views WHERE name = " & Lit(name.ToLowerInvariant))
            End If
            s.Parts.Add("DROP " & t(1).V.ToUpperInvariant & If(ifExists, " IF EXISTS ", " ") & Q(name))
        ElseIf f.Is("DROP") AndAlso t(1).Is("INDEX") Then
            Dim i = 2, name = NameAt(t, i)
            s.Parts.Add("DROP INDEX IF EXISTS " & Q(name))
        ElseIf f.Is("EXEC", "EXECUTE") AndAlso t(1).V.EndsWith("sp_rename", StringComparison.OrdinalIgnoreCase) Then
            Dim args = t.Skip(2).Where(Function(x) x.K = "s"c).Select(Function(x) x.V.Replace("[", "").Replace("]", "")).ToList
            For k = 0 To 1
                If args(k).StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then args(k) = args(k).Substring(4)
            Next
            s.Parts.Add("CALL sys.rename(" & Lit(args(0)) & ", " & Lit(args(1)) & ", " & Lit(If(args.Count > 2, args(2), "OBJECT")) & ")")
        ElseIf f.Is("SET") Then
            s.Cmd = -1
            ' Only SET IDENTITY_INSERT ... OFF yields a statement. SET NOCOUNT, SET
            ' IDENTITY_INSERT ... ON and variable assignments such as SET @x = 1 produce no
            ' statement and so have no effect.
            If t(1).Is("IDENTITY_INSERT") AndAlso t(n - 1).Is("OFF") Then
                Dim i = 2
                s.Parts.Add("CALL sys.fixidentity(" & Lit(Q(NameAt(t, i))) & ")")
            End If
        Else
            s.Parts.Add(Gen(t, 0, n))
        End If
        Return s
    End Function

    ''' <summary>INSERT/UPDATE, with OUTPUT ... INTO @v turned into RETURNING; rest is the index of the clause that follows OUTPUT.</summary>
    Private Function InsertOrUpdate(t As List(Of Tok), rest As Integer) As String
        Dim n = t.Count, o = FindTop(t, 1, n, "OUTPUT")
        If o = n Then Return Gen(t, 0, n)
        Dim into = FindTop(t, o, rest, "INTO")
        Dim items = String.Join(", ", SplitTop(t, o + 1, into).Select(Function(x) OutItem(t, x.A, x.B)))
        If into = rest Then Return Gen(t, 0, o) & " " & Gen(t, rest, n) & " RETURNING " & items
        Dim after = into + 2
        If Op(t, after, "(") Then after = Match(t, after) + 1
        Return "WITH _o AS (" & Gen(t, 0, o) & " " & Gen(t, after, n) & " RETURNING " & items & ") INSERT INTO " & Gen(t, into + 1, after) & " SELECT * FROM _o"
    End Function

    Private Function OutItem(t As List(Of Tok), a As Integer, b As Integer) As String
        If b - a = 3 AndAlso t(a).Is("INSERTED", "DELETED") AndAlso Op(t, a + 1, ".") Then Return Q(t(a + 2).V)
        Return Gen(t, a, b)
    End Function

    Private Function Delete(t As List(Of Tok)) As String
        Dim n = t.Count
        If t(1).Is("FROM") Then Return Gen(t, 0, n)
        Dim fr = FindTop(t, 1, n, "FROM")
        If fr = n Then Return "DELETE FROM " & Gen(t, 1, n)
        ' DELETE alias FROM [T] alias INNER JOIN [S] s ON cond [WHERE w]
        Dim j = FindTop(t, fr, n, "INNER", "JOIN")
        If j = n Then Return "DELETE FROM " & Gen(t, fr + 1, n)
        Dim target = Gen(t, fr + 1, j)
        If t(j).Is("INNER") Then j += 1
        Dim onI = FindTop(t, j, n, "ON"), whereI = FindTop(t, onI, n, "WHERE")
        Return "DELETE FROM " & target & " USING " & Gen(t, j + 1, onI) & " WHERE (" & Gen(t, onI + 1, whereI) & ")" & If(whereI < n, " AND (" & Gen(t, whereI + 1, n) & ")", "")
    End Function

    Private Sub Merge(t As List(Of Tok), parts As List(Of String))
        Dim n = t.Count, i = 1
        If t(i).Is("INTO") Then i += 1
        Dim tgtName = NameAt(t, i), tgt = Q(tgtName)
        If t(i).Is("AS") Then i += 1
        Dim d = "d"
        If Not t(i).Is("USING") Then d = t(i).V : i += 1
        i += 1
        Dim src = Q(NameAt(t, i))
        If t(i).Is("AS") Then i += 1
        Dim s = "s"
        If Not t(i).Is("ON") Then s = t(i).V : i += 1
        Dim whenI = FindTop(t, i, n, "WHEN", "OUTPUT")
        Dim onCond = Gen(t, i + 1, whenI)
        Dim outI = FindTop(t, i, n, "OUTPUT")
        ' OUTPUT items: (kind, column or expression)
        Dim items As New List(Of (K As String, V As String)), tv As String = Nothing
        If outI < n Then
            Dim into = FindTop(t, outI, n, "INTO")
            For Each x In SplitTop(t, outI + 1, into)
                Dim a = x.A
                If x.B - a = 3 AndAlso Op(t, a + 1, ".") AndAlso t(a).IsName Then
                    Dim q0 = t(a).V.ToLowerInvariant
                    Dim kind = If(q0 = "inserted", "i", If(q0 = "deleted", "x", If(q0 = s.ToLowerInvariant, "s", If(q0 = d.ToLowerInvariant, "x", "e"))))
                    items.Add((kind, If(kind = "e", Gen(t, a, x.B), t(a + 2).V)))
                ElseIf x.B - a = 1 AndAlso t(a).V.Equals("$action", StringComparison.OrdinalIgnoreCase) Then
                    items.Add(("a", Nothing))
                Else
                    items.Add(("e", Gen(t, a, x.B)))
                End If
            Next
            If into < n Then tv = Gen(t, into + 1, into + 2)
        End If
        Dim wrap = Function(dml As String, action As String, map As Func(Of (K As String, V As String), String)) As String
                       If tv Is Nothing Then Return dml
                       Dim ret As New List(Of String), outer As New List(Of String)
                       For Each it In items
                           If it.K = "a" Then
                               outer.Add(Lit(action))
                           Else
                               Dim e = map(it)
                               If e = "NULL" Then
                                   outer.Add("NULL")
                               Else
                                   ret.Add(e & " AS _c" & ret.Count) : outer.Add("_c" & (ret.Count - 1))
                               End If
                           End If
                       Next
                       If ret.Count = 0 Then ret.Add("1 AS _c0")
                       Return "WITH _o AS (" & dml & " RETURNING " & String.Join(", ", ret) & ") INSERT INTO " & tv & " SELECT " & String.Join(", ", outer) & " FROM _o"
                   End Function
        Dim updates As New List(Of String), deletes As New List(Of String), inserts As New List(Of String)
        Dim w = whenI
        While w < outI
            Dim nextW = FindTop(t, w + 1, n, "WHEN", "OUTPUT")
            Dim thenI = FindTop(t, w, nextW, "THEN")
            Dim andI = FindTop(t, w, thenI, "AND")
            Dim cond = If(andI < thenI, "(" & Gen(t, andI + 1, thenI) & ")", Nothing)
            Dim notMatched = t(w + 1).Is("NOT")
            Dim bySource = notMatched AndAlso FindTop(t, w, andI, "SOURCE") < andI
            Dim act = t(thenI + 1)
            If Not notMatched AndAlso act.Is("UPDATE") Then
                Dim sets = SplitTop(t, thenI + 3, nextW).Select(Function(x)
                                                                      Dim eq = x.A
                                                                      While Not Op(t, eq, "=") : eq += 1 : End While
                                                                      Return Q(t(eq - 1).V) & " = " & Gen(t, eq + 1, x.B)
                                                                  End Function)
                Dim dml = "UPDATE " & tgt & " AS " & d & " SET " & String.Join(", ", sets) & " FROM " & src & " AS " & s & " WHERE (" & onCond & ")" & If(cond Is Nothing, "", " AND " & cond)
                updates.Add(wrap(dml, "UPDATE", Function(it) If(it.K = "i" OrElse it.K = "x", d & "." & Q(it.V), If(it.K = "s", s & "." & Q(it.V), it.V))))
            ElseIf act.Is("DELETE") Then
                Dim dml As String
                If bySource Then
                    dml = "DELETE FROM " & tgt & " AS " & d & " WHERE NOT EXISTS (SELECT 1 FROM " & src & " AS " & s & " WHERE " & onCond & ")" & If(cond Is Nothing, "", " AND " & cond)
                Else
                    dml = "DELETE FROM " & tgt & " AS " & d & " USING " & src & " AS " & s & " WHERE (" & onCond & ")" & If(cond Is Nothing, "", " AND " & cond)
                End If
                deletes.Add(wrap(dml, "DELETE", Function(it) If(it.K = "x", d & "." & Q(it.V), If(it.K = "e", it.V, If(it.K = "s" AndAlso Not bySource, s & "." & Q(it.V), "NULL")))))
            ElseIf notMatched AndAlso act.Is("INSERT") Then
                Dim c1 = thenI + 2, c2 = Match(t, c1)
                Dim cols = SplitTop(t, c1 + 1, c2).Select(Function(x) t(x.B - 1).V).ToList
                Dim v1 = FindTop(t, c2 + 1, nextW, "VALUES") + 1
                Dim vals = SplitTop(t, v1 + 1, Match(t, v1)).Select(Function(x) Gen(t, x.A, x.B)).ToList
                Dim needNew As String = Nothing
                For Each it In items
                    If it.K = "i" AndAlso Not cols.Any(Function(c) c.Equals(it.V, StringComparison.OrdinalIgnoreCase)) Then
                        Dim idc = IdentityOf(tgtName.ToLowerInvariant)
                        If idc IsNot Nothing AndAlso idc = it.V.ToLowerInvariant Then needNew = idc
                    End If
                Next
                Dim sel = "SELECT " & s & ".*" & If(needNew Is Nothing, "", ", nextval(pg_get_serial_sequence(" & Lit(tgt) & ", " & Lit(needNew) & ")) AS _newid") &
                    " FROM " & src & " AS " & s & " WHERE NOT EXISTS (SELECT 1 FROM " & tgt & " AS " & d & " WHERE " & onCond & ")" & If(cond Is Nothing, "", " AND " & cond)
                Dim insCols = cols.Select(Function(c) Q(c)).ToList, insVals = New List(Of String)(vals)
                If needNew IsNot Nothing Then insCols.Add(Q(needNew)) : insVals.Add(s & "._newid")
                Dim ins = "INSERT INTO " & tgt & " (" & String.Join(", ", insCols) & ") SELECT " & String.Join(", ", insVals) & " FROM _src AS " & s
                If tv Is Nothing Then
                    inserts.Add("WITH _src AS (" & sel & ") " & ins)
                Else
                    Dim outer = items.Select(Function(it)
                                                 Select Case it.K
                                                     Case "a" : Return Lit("INSERT")
                                                     Case "s" : Return s & "." & Q(it.V)
                                                     Case "e" : Return it.V
                                                     Case "i"
                                                         Dim ci = cols.FindIndex(Function(c) c.Equals(it.V, StringComparison.OrdinalIgnoreCase))
                                                         If ci >= 0 Then Return vals(ci)
                                                         Return If(needNew IsNot Nothing AndAlso it.V.ToLowerInvariant = needNew, s & "._newid", "NULL")
                                                     Case Else : Return "NULL"
                                                 End Select
                                             End Function)
                    inserts.Add("WITH _src AS MATERIALIZED (" & sel & "), _ins AS (" & ins & ") INSERT INTO " & tv & " SELECT " & String.Join(", ", outer) & " FROM _src AS " & s)
                End If
            Else
                ' A clause that SQL Server accepts, such as WHEN NOT MATCHED BY SOURCE THEN
                ' UPDATE, reaches this branch and throws here.
                Throw New NotSupportedException("MERGE clause not supported: " & Raw(t, w, nextW))
            End If
            w = nextW
        End While
        parts.AddRange(updates) : parts.AddRange(deletes) : parts.AddRange(inserts)
    End Sub

    ' ---------------------------------------------------------------- DDL

    ''' <summary>A column definition; meta receives the CALL that records its SQL Server name, type and default.</summary>
    Private Function ColumnDef(t As List(Of Tok), a As Integer, b As Integer, table As String, meta As List(Of String)) As String
        Dim col = t(a).V, i = a + 1, sqlText As String = Nothing
        Dim pg = ReadType(t, i, sqlText)
        Dim sb As New StringBuilder(Q(col) & " " & pg & If(IsText(pg), " COLLATE tsql_ci", ""))
        Dim conName As String = Nothing, dfName As String = Nothing, dfDef As String = Nothing
        While i < b
            Dim k = t(i)
            If k.Is("IDENTITY") Then
                Dim seed = "1", inc = "1"
                If Op(t, i + 1, "(") Then
                    Dim e = Match(t, i + 1), p = SplitTop(t, i + 2, e)
                    seed = Raw(t, p(0).A, p(0).B) : If p.Count > 1 Then inc = Raw(t, p(1).A, p(1).B)
                    i = e
                End If
                ' GENERATED BY DEFAULT accepts explicit values in an INSERT at any time, whereas
                ' SQL Server rejects them unless SET IDENTITY_INSERT is ON for the table.
                sb.Append(" GENERATED BY DEFAULT AS IDENTITY (START WITH " & seed & " INCREMENT BY " & inc & If(CLng(seed) < 1, " MINVALUE " & seed, "") & ")")
            ElseIf k.Is("CONSTRAINT") Then
                conName = t(i + 1).V : i += 1
            ElseIf k.Is("DEFAULT") Then
                Dim e = i + 2
                If Op(t, i + 1, "(") Then
                    e = Match(t, i + 1) + 1
                ElseIf Op(t, i + 2, "(") Then
                    e = Match(t, i + 2) + 1
                End If
                dfDef = DefaultText(Raw(t, i + 1, e))
                dfName = If(conName, "DF__" & table & "__" & col & "__" & Guid.NewGuid.ToString("N").Substring(0, 8).ToUpperInvariant)
                sb.Append(" DEFAULT " & Gen(t, i + 1, e)) : i = e - 1
            ElseIf k.Is("PRIMARY") Then
                sb.Append(" PRIMARY KEY") : i += 1
            ElseIf k.Is("COLLATE") Then
                i += 1
            ElseIf Not k.Is("CLUSTERED", "NONCLUSTERED", "ROWGUIDCOL", "SPARSE") Then
                sb.Append(" " & Gen(t, i, i + 1))
            End If
            i += 1
        End While
        If meta IsNot Nothing Then meta.Add("CALL sys.colmeta(" & Lit(Q(table)) & ", " & Lit(col.ToLowerInvariant) & ", ARRAY[" & Lit(col) & ", " & Lit(sqlText) & ", " & Lit(If(dfName, "")) & ", " & Lit(If(dfDef, "")) & "])")
        Return sb.ToString
    End Function

    ''' <summary>String columns compare case-insensitively, as under SQL Server's default collation.</summary>
    Public Shared Function IsText(pg As String) As Boolean
        Return pg = "text" OrElse pg.StartsWith("varchar") OrElse pg.StartsWith("char(")
    End Function

    ''' <summary>A default as sys.default_constraints shows it: ((0)) for numbers, (getdate()), (N'x').</summary>
    Private Shared Function DefaultText(raw As String) As String
        Dim core = raw.Trim()
        While core.StartsWith("(") AndAlso Match(Tokenize(core), 0) = Tokenize(core).Count - 1
            core = core.Substring(1, core.Length - 2).Trim()
        End While
        If RegularExpressions.Regex.IsMatch(core, "^[-+]?[0-9.]+$") Then Return "((" & core & "))"
        If RegularExpressions.Regex.IsMatch(core, "^\w+\(\)$") Then core = core.ToLowerInvariant
        Return "(" & core & ")"
    End Function

    Private Shared Function IsConstraint(k As Tok) As Boolean
        Return k.Is("CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK")
    End Function

    ''' <summary>A table constraint without CLUSTERED, ASC/DESC, WITH (...) and ON [filegroup].</summary>
    Private Function ConstraintDef(t As List(Of Tok), a As Integer, b As Integer, table As String, meta As List(Of String)) As String
        Dim keep As New List(Of Tok), isKey = False, i = a
        While i < b
            Dim k = t(i)
            If k.Is("PRIMARY", "UNIQUE") Then isKey = True
            If k.Is("FOREIGN", "REFERENCES") Then isKey = False
            If k.Is("CLUSTERED", "NONCLUSTERED") OrElse (isKey AndAlso k.Is("ASC", "DESC")) Then
                i += 1 : Continue While
            End If
            If k.Is("WITH") AndAlso Op(t, i + 1, "(") Then
                i = Match(t, i + 1) + 1 : Continue While
            End If
            If k.Is("ON") AndAlso i + 1 < b AndAlso t(i + 1).K = "q"c Then
                i += 2 : Continue While
            End If
            keep.Add(k) : i += 1
        End While
        If t(a).Is("CONSTRAINT") AndAlso meta IsNot Nothing Then
            Dim nm = t(a + 1).V
            If keep.Any(Function(x) x.Is("PRIMARY", "UNIQUE")) Then
                meta.Add("COMMENT ON INDEX " & Q(nm) & " IS " & Lit(nm & "|" & If(FindTop(t, a, b, "NONCLUSTERED") < b, "2", If(keep.Any(Function(x) x.Is("PRIMARY")) OrElse FindTop(t, a, b, "CLUSTERED") < b, "1", "2"))))
            Else
                meta.Add("COMMENT ON CONSTRAINT " & Q(nm) & " ON " & Q(table) & " IS " & Lit(nm))
            End If
        End If
        Return Gen(keep, 0, keep.Count)
    End Function

    Private Sub CreateTable(t As List(Of Tok), parts As List(Of String))
        Dim i = 2, name = NameAt(t, i), tbl = Q(name), temp = name.StartsWith("#")
        Dim e = Match(t, i), meta As New List(Of String), defs As New List(Of String)
        meta.Add("COMMENT ON TABLE " & tbl & " IS " & Lit(name))
        For Each x In SplitTop(t, i + 1, e)
            defs.Add(If(IsConstraint(t(x.A)), ConstraintDef(t, x.A, x.B, name, meta), ColumnDef(t, x.A, x.B, name, meta)))
        Next
        parts.Add("CREATE " & If(temp, "TEMP ", "") & "TABLE " & tbl & " (" & String.Join(", ", defs) & ")")
        parts.Add(String.Join("; ", meta))
    End Sub

    Private Sub CreateIndex(t As List(Of Tok), parts As List(Of String))
        Dim n = t.Count, ix = FindTop(t, 1, n, "INDEX"), name = t(ix + 1).V
        Dim clustered = FindTop(t, 1, ix, "CLUSTERED") < ix
        Dim onI = ix + 2, j = onI + 1
        Dim tbl = NameAt(t, j)
        Dim e = Match(t, j)
        Dim tail = e + 1
        Dim sql = "CREATE " & If(FindTop(t, 1, ix, "UNIQUE") < ix, "UNIQUE ", "") & "INDEX " & Q(name) & " ON " & Q(tbl) & " " & Gen(t, j, e + 1)
        If tail < n AndAlso t(tail).Is("INCLUDE") Then
            Dim e2 = Match(t, tail + 1)
            sql &= " INCLUDE " & Gen(t, tail + 1, e2 + 1) : tail = e2 + 1
        End If
        If tail < n AndAlso t(tail).Is("WHERE") Then sql &= " WHERE " & Gen(t, tail + 1, FindTop(t, tail, n, "WITH", "ON"))
        parts.Add(sql)
        parts.Add("COMMENT ON INDEX " & Q(name) & " IS " & Lit(name & "|" & If(clustered, "1", "2")))
    End Sub

    Private Sub AlterTable(t As List(Of Tok), parts As List(Of String))
        Dim n = t.Count, i = 2, name = NameAt(t, i), tbl = Q(name)
        If t(i).Is("WITH") Then i += 2
        Dim meta As New List(Of String)
        If t(i).Is("ADD") Then
            For Each x In SplitTop(t, i + 1, n)
                Dim a = x.A, conName As String = Nothing
                If t(a).Is("CONSTRAINT") AndAlso a + 2 < x.B AndAlso t(a + 2).Is("DEFAULT") Then conName = t(a + 1).V : a += 2
                If t(a).Is("DEFAULT") Then
                    Dim fr = FindTop(t, a, x.B, "FOR"), col = t(fr + 1).V
                    Dim def = DefaultText(Raw(t, a + 1, fr))
                    parts.Add("ALTER TABLE " & tbl & " ALTER COLUMN " & Q(col) & " SET DEFAULT " & Gen(t, a + 1, fr))
                    meta.Add("CALL sys.colmeta(" & Lit(tbl) & ", " & Lit(col.ToLowerInvariant) & ", ARRAY[NULL, NULL, " & Lit(If(conName, "DF__" & name & "__" & col & "__" & Guid.NewGuid.ToString("N").Substring(0, 8).ToUpperInvariant)) & ", " & Lit(def) & "])")
                ElseIf IsConstraint(t(a)) Then
                    parts.Add("ALTER TABLE " & tbl & " ADD " & ConstraintDef(t, a, x.B, name, meta))
                Else
                    parts.Add("ALTER TABLE " & tbl & " ADD COLUMN " & ColumnDef(t, a, x.B, name, meta))
                End If
            Next
        ElseIf t(i).Is("ALTER") Then
            Dim col = t(i + 2).V, j = i + 3, sqlText As String = Nothing
            Dim pg = ReadType(t, j, sqlText)
            Dim notNull = FindTop(t, j, n, "NOT") < n
            parts.Add("CALL sys.altercolumn(" & Lit(tbl) & ", " & Lit(col.ToLowerInvariant) & ", " & Lit(pg) & ", " & If(notNull, "true", "false") & ")")
            meta.Add("CALL sys.colmeta(" & Lit(tbl) & ", " & Lit(col.ToLowerInvariant) & ", ARRAY[" & Lit(col) & ", " & Lit(sqlText) & ", NULL, NULL])")
        ElseIf t(i).Is("DROP") Then
            Dim kind = "COLUMN"
            For Each x In SplitTop(t, i + 1, n)
                Dim a = x.A
                If t(a).Is("COLUMN", "CONSTRAINT") Then kind = t(a).V.ToUpperInvariant : a += 1
                If t(a).Is("IF") Then a += 2
                If kind = "COLUMN" Then
                    parts.Add("CALL sys.saveviews(" & Lit(tbl) & ")")
                    parts.Add("ALTER TABLE " & tbl & " DROP COLUMN " & Q(t(a).V))
                Else
                    parts.Add("CALL sys.dropconstraint(" & Lit(tbl) & ", " & Lit(t(a).V) & ")")
                End If
            Next
        End If
        ' SET (LOCK_ESCALATION = ...), CHECK/NOCHECK CONSTRAINT: nothing to do.
        If meta.Count > 0 Then parts.Add(String.Join("; ", meta))
    End Sub
End Class
