' Stands in for Microsoft SQL Server's T-SQL dialect: turns the T-SQL that clients send (statements,
' table definitions, CREATE PROCEDURE) into PostgreSQL SQL and plpgsql functions.
Imports System.Text

Friend Class Tok
    ''' <summary>i identifier, q quoted identifier, v @variable, s string, n number, o operator.</summary>
    Public Kind As Char, Text As String

    Public Sub New(k As Char, t As String)
        Kind = k : Text = t
    End Sub

    Public ReadOnly Property U As String
        Get
            Return If(Kind = "i"c, Text.ToUpperInvariant(), "")
        End Get
    End Property
End Class

Friend Class TSql
    ''' <summary>
    ''' What PostgreSQL needs to accept the functions and the string + of T-SQL, its implicit conversions
    ''' (text compared with a uniqueidentifier, text divided as a number), OBJECT_ID and the catalog views; and
    ''' SQL Server's default collation, which compares text case-insensitively: the collation __ci of the text
    ''' columns, and LIKE, CHARINDEX, REPLACE, STRING_SPLIT (which PostgreSQL does not run under it) ignoring case.
    ''' </summary>
    Public Const Functions As String =
        "CREATE COLLATION __ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false);" &
        "CREATE FUNCTION __like(text, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT lower($1) COLLATE ""default"" LIKE lower($2) COLLATE ""default""';" &
        "CREATE FUNCTION __notlike(text, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT NOT __like($1, $2)';" &
        "CREATE OPERATOR ~~~ (LEFTARG = text, RIGHTARG = text, FUNCTION = __like);" &
        "CREATE OPERATOR !~~~ (LEFTARG = text, RIGHTARG = text, FUNCTION = __notlike);" &
        "CREATE FUNCTION __replace(text, text, text) RETURNS text LANGUAGE sql IMMUTABLE AS " &
        "$f$SELECT regexp_replace($1 COLLATE ""default"", regexp_replace($2 COLLATE ""default"", '([^[:alnum:]_ ])', '\\\1', 'g'), replace($3 COLLATE ""default"", '\', '\\'), 'gi')$f$;" &
        "CREATE FUNCTION year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM $1)::integer';" &
        "CREATE FUNCTION month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(month FROM $1)::integer';" &
        "CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT clock_timestamp()::timestamp';" &
        "CREATE FUNCTION newid() RETURNS uuid LANGUAGE sql AS 'SELECT gen_random_uuid()';" &
        "CREATE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';" &
        "CREATE FUNCTION charindex(text, text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT strpos(lower($2) COLLATE ""default"", lower($1) COLLATE ""default"")';" &
        "CREATE FUNCTION iif(boolean, anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $1 THEN $2 ELSE $3 END';" &
        "CREATE FUNCTION __isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';" &
        "CREATE FUNCTION __isnull(uuid, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1::text, $2)';" &
        "CREATE FUNCTION __isnull(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2 <> 0)';" &
        "CREATE FUNCTION scope_identity() RETURNS bigint LANGUAGE sql AS 'SELECT lastval()';" &
        "CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);" &
        "CREATE DOMAIN geometry AS bytea;" &
        "CREATE FUNCTION __text_uuid_eq(text, uuid) RETURNS boolean LANGUAGE sql IMMUTABLE AS $f$SELECT lower(btrim($1, '{}')) = $2::text$f$;" &
        "CREATE FUNCTION __uuid_text_eq(uuid, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS $f$SELECT $1::text = lower(btrim($2, '{}'))$f$;" &
        "CREATE OPERATOR = (LEFTARG = text, RIGHTARG = uuid, FUNCTION = __text_uuid_eq);" &
        "CREATE OPERATOR = (LEFTARG = uuid, RIGHTARG = text, FUNCTION = __uuid_text_eq);" &
        "CREATE FUNCTION __uuid_text_ne(uuid, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <> $2::uuid';" &
        "CREATE OPERATOR <> (LEFTARG = uuid, RIGHTARG = text, FUNCTION = __uuid_text_ne);" &
        "CREATE FUNCTION __bool_int_eq(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer = $2';" &
        "CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = __bool_int_eq);" &
        "CREATE FUNCTION __bool_int_ne(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer <> $2';" &
        "CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = __bool_int_ne);" &
        "UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;" &
        "CREATE FUNCTION __text_int_div(text, integer) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer / $2';" &
        "CREATE FUNCTION __text_int_mod(text, integer) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT $1::integer % $2';" &
        "CREATE OPERATOR / (LEFTARG = text, RIGHTARG = integer, FUNCTION = __text_int_div);" &
        "CREATE OPERATOR % (LEFTARG = text, RIGHTARG = integer, FUNCTION = __text_int_mod);" &
        "CREATE FUNCTION object_id(text) RETURNS integer LANGUAGE sql STABLE AS $f$SELECT to_regclass(string_agg(quote_ident(lower(btrim(p, '[]'))), '.' ORDER BY n))::oid::integer " &
        "FROM unnest(string_to_array($1, '.')) WITH ORDINALITY AS x(p, n) WHERE lower(btrim(p, '[]')) <> 'dbo'$f$;" &
        "CREATE FUNCTION isnumeric(anyelement) RETURNS integer LANGUAGE sql IMMUTABLE AS $f$SELECT CASE WHEN $1::text COLLATE ""default"" ~ '^\s*[-+]?([0-9]+\.?[0-9]*|\.[0-9]+)([eE][-+]?[0-9]+)?\s*$' THEN 1 ELSE 0 END$f$;" &
        "CREATE FUNCTION round(double precision, integer, integer) RETURNS double precision LANGUAGE sql IMMUTABLE AS 'SELECT (CASE WHEN $3 = 0 THEN round($1::numeric, $2) ELSE trunc($1::numeric, $2) END)::double precision';" &
        "CREATE FUNCTION datediff(text, timestamp, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS " &
        "$f$SELECT (CASE $1 WHEN 'month' THEN (extract(year FROM $3) - extract(year FROM $2)) * 12 + extract(month FROM $3) - extract(month FROM $2) END)::integer$f$;" &
        "CREATE FUNCTION string_split(text, text) RETURNS TABLE(value text) LANGUAGE sql IMMUTABLE AS 'SELECT unnest(string_to_array($1 COLLATE ""default"", $2))';" &
        "CREATE SCHEMA sys;" &
        "CREATE VIEW sys.schemas AS SELECT n.oid::integer AS schema_id, coalesce(obj_description(n.oid, 'pg_namespace'), n.nspname)::text AS name FROM pg_namespace n;" &
        "CREATE VIEW sys.objects AS SELECT c.oid::integer AS object_id, coalesce(obj_description(c.oid, 'pg_class'), c.relname)::text AS name, c.relnamespace::integer AS schema_id, " &
        "(CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::char(2) AS type FROM pg_class c WHERE c.relkind IN ('r', 'p', 'v');" &
        "CREATE VIEW sys.tables AS SELECT object_id, name, schema_id FROM sys.objects WHERE type = 'U';" &
        "CREATE VIEW sys.views AS SELECT object_id, name, schema_id FROM sys.objects WHERE type = 'V';" &
        "CREATE VIEW sys.columns AS SELECT a.attrelid::integer AS object_id, coalesce(col_description(a.attrelid, a.attnum), a.attname)::text AS name, a.attnum::integer AS column_id, NOT a.attnotnull AS is_nullable " &
        "FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid WHERE a.attnum > 0 AND NOT a.attisdropped AND c.relkind IN ('r', 'p', 'v');"

    ''' <summary>The names as T-SQL wrote them: PostgreSQL folds them to lower case, SQL Server returns them as written.</summary>
    Public Shared ReadOnly Names As New Concurrent.ConcurrentDictionary(Of String, String)

    Private Shared ReadOnly Reserved As New HashSet(Of String)(("all analyse analyze and any array as asc asymmetric both case cast check collate column constraint create " &
        "current_date current_time current_timestamp current_user default deferrable desc distinct do else end except false fetch for foreign from grant " &
        "group having in initially intersect into lateral leading limit localtime localtimestamp not null offset on only or order placing primary " &
        "references returning select session_user some symmetric table then to trailing true union unique user using variadic when where window with").Split(" "c))

    Private Shared ReadOnly StmtStart As New HashSet(Of String)(("SELECT INSERT UPDATE DELETE DECLARE SET IF ELSE BEGIN END RETURN CREATE ALTER DROP").Split(" "c))

    Public Shared Function Lex(sql As String) As List(Of Tok)
        Dim l As New List(Of Tok), i = 0, n = sql.Length
        While i < n
            Dim c = sql(i), st = i
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1 : st = i
                i += 1
                Do While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then i += 2 : Continue Do
                        Exit Do
                    End If
                    i += 1
                Loop
                i += 1
                l.Add(New Tok("s"c, sql.Substring(st, Math.Min(i, n) - st)))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c)
                Dim e = sql.IndexOf(close, i + 1)
                l.Add(New Tok("q"c, sql.Substring(i + 1, e - i - 1)))
                i = e + 1
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_@#$".Contains(sql(i))) : i += 1 : End While
                l.Add(New Tok(If(c = "@"c, "v"c, "i"c), sql.Substring(st, i - st)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "."c OrElse ((sql(i) = "-"c OrElse sql(i) = "+"c) AndAlso "eE".Contains(sql(i - 1)))) : i += 1 : End While
                Dim t = sql.Substring(st, i - st)
                If t.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then t = "'\x" & t.Substring(2) & "'::bytea"
                l.Add(New Tok("n"c, t))
            Else
                Dim two = If(i + 1 < n, sql.Substring(i, 2), "")
                If {"<>", "<=", ">=", "!=", "||", "::", "+=", "-=", "*=", "/=", "!<", "!>"}.Contains(two) Then i += 2 Else i += 1
                l.Add(New Tok("o"c, sql.Substring(st, i - st)))
            End If
        End While
        Return l
    End Function

    ''' <summary>Splits tokens into statements (T-SQL needs no semicolons between them).</summary>
    Public Shared Function Split(toks As List(Of Tok)) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok)), cur As New List(Of Tok), depth = 0, caseDepth = 0
        For Each t In toks
            If t.Text = "(" Then depth += 1
            If t.Text = ")" Then depth -= 1
            If t.U = "CASE" Then caseDepth += 1
            If t.Text = ";" AndAlso depth = 0 Then
                If cur.Count > 0 Then res.Add(cur) : cur = New List(Of Tok)
                Continue For
            End If
            Dim u = t.U
            If depth = 0 AndAlso cur.Count > 0 AndAlso StmtStart.Contains(u) AndAlso Not ((u = "END" OrElse u = "ELSE") AndAlso caseDepth > 0) Then
                Dim first = cur(0).U, prev = cur(cur.Count - 1).U
                Dim cont = (u = "SELECT" AndAlso ({"UNION", "ALL", "EXCEPT", "INTERSECT"}.Contains(prev) OrElse first = "WITH" OrElse (first = "INSERT" AndAlso Not cur.Any(Function(x) x.U = "VALUES" OrElse x.U = "SELECT")))) OrElse
                           (u = "SET" AndAlso first = "UPDATE" AndAlso Not cur.Any(Function(x) x.U = "SET")) OrElse
                           (u = "IF" AndAlso (first = "DROP" OrElse first = "CREATE")) OrElse
                           (first = "CREATE" OrElse first = "ALTER") AndAlso cur.Any(Function(x) x.U = "PROC" OrElse x.U = "PROCEDURE" OrElse x.U = "VIEW")
                If Not cont Then res.Add(cur) : cur = New List(Of Tok)
            End If
            If u = "END" AndAlso caseDepth > 0 Then caseDepth -= 1
            cur.Add(t)
        Next
        If cur.Count > 0 Then res.Add(cur)
        Return res
    End Function

    ''' <summary>The PostgreSQL statements for a T-SQL batch.</summary>
    Public Shared Function TranslateBatch(text As String) As List(Of String)
        Dim toks = Lex(text)
        Dim stmts = Split(toks)
        Dim res As New List(Of String)
        If stmts.Count = 0 Then Return res
        Dim s0 = stmts(0)
        If (s0(0).U = "CREATE" OrElse s0(0).U = "ALTER") AndAlso s0.Take(4).Any(Function(t) t.U = "PROC" OrElse t.U = "PROCEDURE" OrElse t.U = "FUNCTION") Then
            Return Procedure(toks)
        End If
        For Each s In stmts
            Dim t = Statement(s, False)
            If t IsNot Nothing Then res.Add(t)
        Next
        Return res
    End Function

    ''' <summary>One statement outside a procedure; Nothing for the session settings PostgreSQL has no need of.</summary>
    Private Shared Function Statement(s As List(Of Tok), inProc As Boolean) As String
        Select Case s(0).U
            Case "SET" : Return Nothing
            Case "UPDATE"
                Dim upd = UpdateFrom(s, inProc)
                If upd IsNot Nothing Then Return upd
            Case "CREATE"
                If s.Count > 1 AndAlso s(1).U = "TABLE" Then Return CreateTable(s, inProc) & Written("TABLE", s.Skip(2).TakeWhile(Function(t) t.Text <> "(").ToList(), inProc)
                If s.Count > 2 AndAlso s(1).U = "VIEW" Then Return Translate(s, inProc) & Written("VIEW", s.Skip(2).TakeWhile(Function(t) t.U <> "AS").ToList(), inProc)
                If s.Count > 2 AndAlso s(1).U = "SCHEMA" Then Return Translate(s, inProc) & Written("SCHEMA", s.Skip(2).Take(1).ToList(), inProc)
            Case "DROP"
                If s.Count > 1 AndAlso s(1).U = "DATABASE" Then Return Translate(s, inProc) & " WITH (FORCE)"
                If s.Count > 1 AndAlso (s(1).U = "PROC" OrElse s(1).U = "PROCEDURE") Then Return "DROP FUNCTION IF EXISTS " & Translate(s.Skip(2).ToList(), inProc)
        End Select
        Return Translate(s, inProc)
    End Function

    ''' <summary>
    ''' UPDATE alias SET alias.col = … FROM table AS alias INNER JOIN source ON condition [WHERE …] in
    ''' PostgreSQL's words: UPDATE table AS alias SET col = … FROM source WHERE condition [AND …].
    ''' </summary>
    Private Shared Function UpdateFrom(s As List(Of Tok), inProc As Boolean) As String
        If s.Count < 3 OrElse s(2).U <> "SET" Then Return Nothing
        Dim al = s(1).Text.ToLowerInvariant(), d = 0, from = -1, join = -1, onI = -1, where = -1
        For i = 2 To s.Count - 1
            If s(i).Text = "(" Then d += 1
            If s(i).Text = ")" Then d -= 1
            If d <> 0 Then Continue For
            Select Case s(i).U
                Case "FROM" : If from < 0 Then from = i
                Case "JOIN" : If from > 0 AndAlso join < 0 Then join = i
                Case "ON" : If join > 0 AndAlso onI < 0 Then onI = i
                Case "WHERE" : If from > 0 Then where = i
            End Select
        Next
        If from < 0 OrElse join < 0 OrElse onI < 0 OrElse s(join - 1).U = "LEFT" OrElse s(join - 1).U = "RIGHT" Then Return Nothing
        Dim target = s.Skip(from + 1).Take(join - from - 1).Where(Function(t) t.U <> "INNER").ToList()
        If target.Count = 0 OrElse target.Last().Text.ToLowerInvariant() <> al Then Return Nothing
        Dim sets = s.Skip(3).Take(from - 3).Where(Function(t, k) Not ((t.Text.ToLowerInvariant() = al AndAlso k + 4 < from AndAlso s(k + 4).Text = ".") OrElse (t.Text = "." AndAlso k > 0 AndAlso s(k + 2).Text.ToLowerInvariant() = al))).ToList()
        Dim cond = s.Skip(onI + 1).Take(If(where < 0, s.Count, where) - onI - 1).ToList()
        Dim sql = "UPDATE " & Translate(target, inProc) & " SET " & Translate(sets, inProc) & " FROM " & Translate(s.Skip(join + 1).Take(onI - join - 1).ToList(), inProc) &
            " WHERE (" & Translate(cond, inProc) & ")"
        If where > 0 Then sql &= " AND (" & Translate(s.Skip(where + 1).ToList(), inProc) & ")"
        Return sql
    End Function

    ''' <summary>
    ''' The name as written kept as the object's comment: PostgreSQL folds names to lower case, and the
    ''' catalog views (sys.tables, sys.views, sys.schemas) give the names as SQL Server would.
    ''' </summary>
    Private Shared Function Written(kind As String, nameToks As List(Of Tok), inProc As Boolean) As String
        Dim last = nameToks.LastOrDefault(Function(t) t.Kind = "q"c OrElse t.Kind = "i"c)
        If last Is Nothing OrElse last.Text.StartsWith("#") OrElse last.Text.ToLowerInvariant() = last.Text Then Return ""
        Return "; COMMENT ON " & kind & " " & Translate(nameToks, inProc) & " IS '" & last.Text.Replace("'", "''") & "'"
    End Function

    ''' <summary>IDENTITY(seed, increment) in PostgreSQL's words.</summary>
    Private Shared Function Identity(s As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0
        While i < s.Count
            If s(i).U = "IDENTITY" Then
                Dim seed = "1", inc = "1"
                If i + 1 < s.Count AndAlso s(i + 1).Text = "(" Then seed = s(i + 2).Text : inc = s(i + 4).Text : i += 6 Else i += 1
                r.AddRange(Lex("GENERATED BY DEFAULT AS IDENTITY (START WITH " & seed & " INCREMENT BY " & inc & ")"))
                Continue While
            End If
            r.Add(s(i)) : i += 1
        End While
        Return r
    End Function

    Private Shared Function CreateTable(s As List(Of Tok), inProc As Boolean) As String
        Dim open = s.FindIndex(Function(t) t.Text = "(")
        Dim sb As New StringBuilder(Translate(s.Take(open).ToList(), inProc) & " (")
        Dim first = True, written As New StringBuilder
        For Each el In Args(s, open)
            If Not first Then sb.Append(", ")
            first = False
            If {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK"}.Contains(el(0).U) Then
                sb.Append(Translate(el, inProc))
            Else
                sb.Append(ColumnDef(el, inProc))
                ' The column's name as written, for sys.columns (as the table's name for sys.tables).
                If el(0).Text.ToLowerInvariant() <> el(0).Text AndAlso Not s(2).Text.StartsWith("#") Then
                    written.Append("; COMMENT ON COLUMN " & Translate(s.Skip(2).Take(open - 2).ToList(), inProc) & "." & Name(el(0).Text) & " IS '" & el(0).Text.Replace("'", "''") & "'")
                End If
            End If
        Next
        Return sb.Append(")").Append(written).ToString()
    End Function

    Private Shared Function ColumnDef(el As List(Of Tok), inProc As Boolean) As String
        Dim i = 1
        Dim type = MapType(el, i)
        If type = "text" OrElse type.StartsWith("varchar") OrElse type.StartsWith("char") Then type &= " COLLATE __ci"
        Return Translate(el.Take(1).ToList(), inProc) & " " & type & " " & Translate(Identity(el.Skip(i).ToList()), inProc)
    End Function

    ''' <summary>The top-level comma-separated parts inside the parenthesis that starts at open.</summary>
    Private Shared Function Args(s As List(Of Tok), open As Integer, Optional ByRef close As Integer = 0) As List(Of List(Of Tok))
        Dim res As New List(Of List(Of Tok)), cur As New List(Of Tok), d = 0
        For i = open + 1 To s.Count - 1
            Dim t = s(i)
            If t.Text = "(" Then d += 1
            If t.Text = ")" Then
                If d = 0 Then close = i : Exit For
                d -= 1
            End If
            If t.Text = "," AndAlso d = 0 Then res.Add(cur) : cur = New List(Of Tok) : Continue For
            cur.Add(t)
        Next
        If cur.Count > 0 Then res.Add(cur)
        Return res
    End Function

    ''' <summary>Maps the T-SQL type at s(i) (with its size) to PostgreSQL; i moves past it.</summary>
    Private Shared Function MapType(s As List(Of Tok), ByRef i As Integer) As String
        If s(i).Text.ToLowerInvariant() = "dbo" AndAlso i + 1 < s.Count AndAlso s(i + 1).Text = "." Then i += 2
        Dim b = s(i).Text.ToLowerInvariant(), size = ""
        i += 1
        If i < s.Count AndAlso s(i).Text = "(" Then
            Dim close = 0
            Dim a = Args(s, i, close)
            size = "(" & String.Join(",", a.Select(Function(x) x(0).Text)) & ")"
            i = close + 1
        End If
        If b = "varying" Then i += 1
        Dim isMax = size.ToLowerInvariant() = "(max)"
        Select Case b
            Case "int", "integer" : Return "integer"
            Case "bigint", "smallint", "real", "date", "time", "xml" : Return b
            Case "tinyint" : Return "smallint"
            Case "bit" : Return "boolean"
            Case "float" : Return "double precision"
            Case "decimal", "numeric" : Return "numeric" & size
            Case "money" : Return "numeric(19,4)"
            Case "smallmoney" : Return "numeric(10,4)"
            Case "datetime", "datetime2", "smalldatetime" : Return "timestamp"
            Case "datetimeoffset" : Return "timestamptz"
            Case "char", "nchar" : Return "char" & size
            Case "varchar", "nvarchar" : Return If(isMax OrElse size = "", "text", "varchar" & size)
            Case "text", "ntext" : Return "text"
            Case "sysname" : Return "varchar(128)"
            Case "uniqueidentifier" : Return "uuid"
            Case "binary", "varbinary", "image", "timestamp", "rowversion" : Return "bytea"
        End Select
        Return b & size
    End Function

    ''' <summary>Translates the words of a statement or expression to PostgreSQL.</summary>
    Public Shared Function Translate(s As List(Of Tok), inProc As Boolean) As String
        Dim sb As New StringBuilder, limits As New Dictionary(Of Integer, String), depth = 0
        Dim i = 0
        While i < s.Count
            Dim t = s(i), u = t.U, out As String = t.Text
            Dim nxt = If(i + 1 < s.Count, s(i + 1), New Tok("o"c, ""))
            Select Case t.Kind
                Case "q"c
                    If t.Text.ToLowerInvariant() = "dbo" AndAlso nxt.Text = "." Then i += 2 : Continue While
                    Names.TryAdd(t.Text.ToLowerInvariant(), t.Text)
                    out = Name(t.Text)
                Case "v"c
                    Select Case t.Text.ToUpperInvariant()
                        Case "@@ROWCOUNT" : out = "__rowcount"
                        Case Else : out = If(inProc, "_" & t.Text.Substring(1).ToLowerInvariant(), t.Text)
                    End Select
                Case "i"c
                    If u = "DBO" AndAlso nxt.Text = "." Then i += 2 : Continue While
                    If t.Text.ToLowerInvariant() <> t.Text Then Names.TryAdd(t.Text.ToLowerInvariant(), t.Text)
                    If u = "ISNULL" AndAlso nxt.Text = "(" Then out = "__isnull"
                    If u = "REPLACE" AndAlso nxt.Text = "(" Then out = "__replace"
                    If u = "LIKE" Then out = "~~~"
                    If u = "NOT" AndAlso nxt.U = "LIKE" Then out = "!~~~" : i += 1
                    ' DATEDIFF's date part is a word in T-SQL, the text argument of datediff here.
                    If i > 1 AndAlso s(i - 1).Text = "(" AndAlso s(i - 2).U = "DATEDIFF" Then out = "'" & t.Text.ToLowerInvariant() & "'"
                    If u = "APPLY" AndAlso i > 0 AndAlso s(i - 1).U = "CROSS" Then out = "JOIN LATERAL"
                    ' T-SQL's common table expressions may refer to themselves without saying so.
                    If u = "WITH" AndAlso i = 0 Then out = "WITH RECURSIVE"
                    If u = "CONVERT" AndAlso nxt.Text = "(" Then
                        Dim close = 0, a = Args(s, i + 1, close), ti = 0
                        Dim type = MapType(a(0), ti)
                        ' A style (102 yyyy.mm.dd, 104 dd.mm.yyyy) gives the date's text form, or reads it.
                        Dim fmt = If(a.Count > 2, If(a(2)(0).Text = "102", "'YYYY.MM.DD'", If(a(2)(0).Text = "104", "'DD.MM.YYYY'", Nothing)), Nothing)
                        If fmt IsNot Nothing AndAlso type = "timestamp" Then
                            out = "to_timestamp(" & Translate(a(1), inProc) & ", " & fmt & ")::timestamp"
                        ElseIf fmt IsNot Nothing Then
                            out = "CAST(to_char(" & Translate(a(1), inProc) & ", " & fmt & ") AS " & type & ")"
                        Else
                            out = "CAST(" & Translate(a(1), inProc) & " AS " & type & ")"
                        End If
                        i = close
                    ElseIf u = "CAST" AndAlso nxt.Text = "(" Then
                        Dim close = 0, a = Args(s, i + 1, close)
                        Dim inner = s.Skip(i + 2).Take(close - i - 2).ToList()
                        Dim asI = inner.FindLastIndex(Function(x) x.U = "AS"), ti = asI + 1
                        out = "CAST(" & Translate(inner.Take(asI).ToList(), inProc) & " AS " & MapType(inner, ti) & ")"
                        i = close
                    ElseIf u = "TOP" Then
                        Dim n As String
                        If nxt.Text = "(" Then
                            Dim close = 0
                            n = "(" & Translate(Args(s, i + 1, close)(0), inProc) & ")"
                            i = close + 1
                        Else
                            n = nxt.Text : i += 2
                        End If
                        limits(depth) = n
                        Continue While
                    End If
                Case "s"c
                    If i > 0 AndAlso s(i - 1).U = "AS" Then out = Name(t.Text.Trim("'"c)) : Names.TryAdd(out.Trim(""""c), t.Text.Trim("'"c))
                Case "o"c
                    If t.Text = "(" Then depth += 1
                    If t.Text = ")" Then
                        If limits.ContainsKey(depth) Then sb.Append(" LIMIT " & limits(depth)) : limits.Remove(depth)
                        depth -= 1
                    End If
            End Select
            If sb.Length > 0 AndAlso out <> "." AndAlso sb(sb.Length - 1) <> "."c Then sb.Append(" ")
            sb.Append(out)
            i += 1
        End While
        If limits.ContainsKey(0) Then sb.Append(" LIMIT " & limits(0))
        Return sb.ToString()
    End Function

    Friend Shared Function Name(n As String) As String
        Dim l = n.ToLowerInvariant()
        If System.Text.RegularExpressions.Regex.IsMatch(l, "^[a-z_][a-z0-9_]*$") AndAlso Not Reserved.Contains(l) Then Return l
        Return """" & l & """"
    End Function

    ''' <summary>
    ''' CREATE PROCEDURE becomes a plpgsql function with its parameters as IN/INOUT arguments (@x
    ''' named _x), the return value in __ret and one cursor per result set in __cur.
    ''' </summary>
    Private Shared Function Procedure(toks As List(Of Tok)) As List(Of String)
        Dim i = toks.FindIndex(Function(t) t.U = "PROC" OrElse t.U = "PROCEDURE" OrElse t.U = "FUNCTION") + 1
        Dim nameToks As New List(Of Tok)
        While i < toks.Count AndAlso (toks(i).Kind = "q"c OrElse toks(i).Kind = "i"c OrElse toks(i).Text = ".") AndAlso toks(i).U <> "AS"
            nameToks.Add(toks(i)) : i += 1
        End While
        Dim fn = Translate(nameToks, False)
        Dim asI = i, d = 0
        While Not (d = 0 AndAlso toks(asI).U = "AS")
            If toks(asI).Text = "(" Then d += 1
            If toks(asI).Text = ")" Then d -= 1
            asI += 1
        End While
        Dim ps = toks.Skip(i).Take(asI - i).ToList()
        ' A scalar CREATE FUNCTION: its RETURNS type, and RETURN gives the value.
        Dim r = ps.FindIndex(Function(t) t.U = "RETURNS"), ret As String = Nothing
        Dim tableFn = r >= 0 AndAlso ps(r + 1).U = "TABLE"
        If r >= 0 Then ret = MapType(ps, r + 1) : ps = ps.Take(r).ToList()
        If ps.Count > 0 AndAlso ps(0).Text = "(" Then ps = ps.Skip(1).Take(ps.Count - 2).ToList()
        Dim pl As New List(Of String), hadDefault = False
        ps.Insert(0, New Tok("o"c, "("))
        ps.Add(New Tok("o"c, ")"))
        For Each p In If(ps.Count > 2, Args(ps, 0), New List(Of List(Of Tok)))
            Dim j = If(p(1).U = "AS", 2, 1)
            Dim type = MapType(p, j)
            Dim isOut = p.Any(Function(t) t.U = "OUT" OrElse t.U = "OUTPUT")
            Dim eq = p.FindIndex(Function(t) t.Text = "=")
            Dim def = ""
            If eq >= 0 Then
                def = " DEFAULT " & Translate(p.Skip(eq + 1).Where(Function(t) t.U <> "OUT" AndAlso t.U <> "OUTPUT" AndAlso t.U <> "READONLY").ToList(), True)
                hadDefault = True
            ElseIf hadDefault Then
                def = " DEFAULT NULL"
            End If
            pl.Add(If(isOut, "INOUT ", "") & "_" & p(0).Text.Substring(1).ToLowerInvariant() & " " & type & def)
        Next
        If tableFn Then Return InlineTable(fn, pl, toks.Skip(asI + 1).ToList())
        Dim body As New Body(Split(toks.Skip(asI + 1).ToList()), ret IsNot Nothing)
        If ret IsNot Nothing Then
            Return New List(Of String) From {"DROP FUNCTION IF EXISTS " & fn,
                "CREATE FUNCTION " & fn & "(" & String.Join(", ", pl) & ") RETURNS " & ret & " LANGUAGE plpgsql AS $body$" & vbLf &
                "DECLARE __c refcursor; __rowcount bigint := 0; " & body.Decls & vbLf & "BEGIN" & vbLf & body.Code & vbLf & "END $body$"}
        End If
        pl.Add("OUT __ret integer") : pl.Add("OUT __cur refcursor[]")
        Return New List(Of String) From {
            "DROP FUNCTION IF EXISTS " & fn,
            "CREATE FUNCTION " & fn & "(" & String.Join(", ", pl) & ") LANGUAGE plpgsql AS $body$" & vbLf &
            "#variable_conflict use_column" & vbLf & "DECLARE __c refcursor; __rowcount bigint := 0; " & body.Decls & vbLf &
            "BEGIN __ret := 0;" & vbLf & body.Code & vbLf & "END $body$"}
    End Function

    ''' <summary>
    ''' An inline table function (RETURNS TABLE AS RETURN (SELECT …)) becomes a set-returning SQL function;
    ''' its columns are named as the SELECT names them and given as text.
    ''' </summary>
    Private Shared Function InlineTable(fn As String, pl As List(Of String), body As List(Of Tok)) As List(Of String)
        Dim sel = body.SkipWhile(Function(t) t.U = "RETURN" OrElse t.Text = "(").ToList()
        Dim close = 0
        Args(sel.Prepend(New Tok("o"c, "(")).ToList(), 0, close)
        If close > 0 Then sel = sel.Take(close - 1).ToList()
        Dim from = 0, d = 0
        While from < sel.Count AndAlso Not (d = 0 AndAlso sel(from).U = "FROM")
            If sel(from).Text = "(" Then d += 1
            If sel(from).Text = ")" Then d -= 1
            from += 1
        End While
        Dim cols = Args(sel.Skip(1).Take(from - 1).Prepend(New Tok("o"c, "(")).Append(New Tok("o"c, ")")).ToList(), 0).Select(Function(c) Name(c.Last().Text)).ToList()
        Return New List(Of String) From {"DROP FUNCTION IF EXISTS " & fn,
            "CREATE FUNCTION " & fn & "(" & String.Join(", ", pl) & ") RETURNS TABLE(" & String.Join(", ", cols.Select(Function(c) c & " text")) &
            ") LANGUAGE sql AS $body$SELECT " & String.Join(", ", cols.Select(Function(c) "__t." & c & "::text")) & " FROM (" & Translate(sel, True) & ") AS __t$body$"}
    End Function

    ''' <summary>The plpgsql code of a procedure body.</summary>
    Private Class Body
        Public Decls As String = "", Code As String
        Private ReadOnly st As List(Of List(Of Tok)), inProc As Boolean = True, rowcount As Boolean, isFunc As Boolean
        Private i As Integer

        Public Sub New(stmts As List(Of List(Of Tok)), Optional isFunc As Boolean = False)
            st = stmts : Me.isFunc = isFunc
            rowcount = stmts.Any(Function(s) s.Any(Function(t) t.Text.ToUpperInvariant() = "@@ROWCOUNT"))
            Dim sb As New StringBuilder
            While i < st.Count
                sb.Append(Unit()).Append(vbLf)
            End While
            Code = sb.ToString()
        End Sub

        Private Function Unit() As String
            Dim s = st(i)
            i += 1
            Select Case s(0).U
                Case "BEGIN"
                    Dim sb As New StringBuilder
                    While i < st.Count AndAlso st(i)(0).U <> "END"
                        sb.Append(Unit()).Append(vbLf)
                    End While
                    i += 1
                    Return sb.ToString()
                Case "IF"
                    Dim r = "IF " & TSql.Translate(s.Skip(1).ToList(), inProc) & " THEN " & Unit()
                    If i < st.Count AndAlso st(i)(0).U = "ELSE" Then
                        If st(i).Count > 1 Then
                            st(i) = st(i).Skip(1).ToList()
                        Else
                            i += 1
                        End If
                        r &= " ELSE " & Unit()
                    End If
                    Return r & " END IF;"
                Case "DECLARE"
                    Dim r As New StringBuilder
                    For Each d In Args(s.Skip(1).Prepend(New Tok("o"c, "(")).Append(New Tok("o"c, ")")).ToList(), 0)
                        Dim j = 1, v = "_" & d(0).Text.Substring(1).ToLowerInvariant()
                        If j < d.Count AndAlso d(j).U = "AS" Then j += 1
                        Decls &= v & " " & MapType(d, j) & "; "
                        If j < d.Count AndAlso d(j).Text = "=" Then r.Append(v & " := " & TSql.Translate(d.Skip(j + 1).ToList(), inProc) & "; ")
                    Next
                    Return r.ToString()
                Case "SET"
                    If s.Count > 2 AndAlso s(1).Kind = "v"c Then
                        Dim v = TSql.Translate(s.Skip(1).Take(1).ToList(), inProc), op = s(2).Text
                        Dim e = TSql.Translate(s.Skip(3).ToList(), inProc)
                        Return v & " := " & If(op = "=", e, v & " " & op.Substring(0, 1) & " (" & e & ")") & ";"
                    End If
                    Return ""
                Case "RETURN"
                    If s.Count > 1 AndAlso isFunc Then Return "RETURN " & TSql.Translate(s.Skip(1).ToList(), inProc) & ";"
                    If s.Count > 1 Then Return "__ret := " & TSql.Translate(s.Skip(1).ToList(), inProc) & "; RETURN;"
                    Return "RETURN;"
                Case "SELECT"
                    Dim sel = s
                    Dim k = 1
                    If s(k).U = "TOP" Then k += If(s(k + 1).Text = "(", 4, 2)
                    If s.Count > k + 1 AndAlso s(k).Kind = "v"c AndAlso s(k + 1).Text = "=" Then
                        ' SELECT @a = x, @b = y FROM ... → SELECT x, y FROM ... INTO _a, _b
                        Dim vars As New List(Of String), rest As New List(Of Tok)(s.Take(k))
                        Dim d = 0, expectVar = True
                        For j = k To s.Count - 1
                            Dim t = s(j)
                            If d = 0 AndAlso expectVar AndAlso t.Kind = "v"c AndAlso j + 1 < s.Count AndAlso s(j + 1).Text = "=" Then
                                vars.Add(TSql.Translate({t}.ToList(), inProc)) : j += 1 : expectVar = False : Continue For
                            End If
                            If t.Text = "(" Then d += 1
                            If t.Text = ")" Then d -= 1
                            If t.Text = "," AndAlso d = 0 Then expectVar = True
                            rest.Add(t)
                        Next
                        Return TSql.Translate(rest, inProc) & " INTO " & String.Join(", ", vars) & ";" & Diag()
                    End If
                    Return "__c := NULL; OPEN __c FOR " & TSql.Translate(s, inProc) & "; __cur := array_append(__cur, __c);"
            End Select
            Dim sql = TSql.Statement(s, inProc)
            Return If(sql Is Nothing, "", sql & ";" & Diag())
        End Function

        Private Function Diag() As String
            Return If(rowcount, " GET DIAGNOSTICS __rowcount = ROW_COUNT;", "")
        End Function
    End Class
End Class
