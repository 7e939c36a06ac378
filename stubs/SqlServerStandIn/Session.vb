' Stands in for Microsoft SQL Server: one client connection (login, batches, RPC, transactions,
' bulk load), each request run on the session's own PostgreSQL connection.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Npgsql

Friend Class Session
    Public Shared PgBase As String, Trace As Boolean = Environment.GetEnvironmentVariable("STANDIN_TRACE") IsNot Nothing
    Private ReadOnly tds As TdsStream
    Private pg As NpgsqlConnection
    Private inTran As Boolean, tranId As Long
    Private bulkTable As String

    Public Sub New(client As TcpClient)
        tds = New TdsStream(client.GetStream())
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim msg = tds.ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                Dim r As New BinaryReader(New MemoryStream(msg), Encoding.Unicode)
                Dim o As New TokenWriter
                Select Case type
                    Case 18 : tds.WriteMessage(4, PreLoginReply()) : Continue Do
                    Case 16 : Login(r, o)
                    Case 6 : o.Done(&HFD, &H20, 0)
                    Case Else
                        If (status And 8) <> 0 AndAlso inTran Then EndTran(False)
                        Handle(type, r, o)
                End Select
                tds.WriteMessage(4, o.ToArray())
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex.ToString())
        Finally
            If pg IsNot Nothing Then pg.Dispose()
        End Try
    End Sub

    Private Shared Function PreLoginReply() As Byte()
        ' VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS, terminator
        Dim opts()() As Byte = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim ms As New MemoryStream, off = opts.Length * 5 + 1
        For i = 0 To opts.Length - 1
            ms.WriteByte(CByte(i)) : ms.WriteByte(CByte(off >> 8)) : ms.WriteByte(CByte(off And 255))
            ms.WriteByte(0) : ms.WriteByte(CByte(opts(i).Length))
            off += opts(i).Length
        Next
        ms.WriteByte(&HFF)
        For Each b In opts
            ms.Write(b, 0, b.Length)
        Next
        Return ms.ToArray()
    End Function

    Private Sub Login(r As BinaryReader, o As TokenWriter)
        Dim data = DirectCast(r.BaseStream, MemoryStream).ToArray()
        Dim packetSize = BitConverter.ToInt32(data, 8)
        Dim field = Function(at As Integer) Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, at), BitConverter.ToUInt16(data, at + 2) * 2)
        Dim db = field(68)
        If db = "" Then db = "master"
        Try
            pg = New NpgsqlConnection(New NpgsqlConnectionStringBuilder(PgBase) With {.Pooling = False, .Database = PgDatabase(db)}.ConnectionString)
            pg.Open()
            Prepare(pg)
        Catch ex As Exception
            o.Error(4060, 11, "Cannot open database """ & db & """ requested by the login. " & ex.Message, "")
            o.Done(&HFD, 2, 0)
            Return
        End Try
        If packetSize >= 512 AndAlso packetSize <= 32767 Then tds.PacketSize = packetSize
        o.EnvChange(1, db, "master")
        o.EnvChangeBytes(7, New Byte() {9, 4, &HD0, 0, &H34}, New Byte() {})
        o.EnvChange(4, tds.PacketSize.ToString(), "4096")
        o.Sized(&HAD, Sub(t)
                          t.W.Write(CByte(1)) : t.W.Write(New Byte() {&H74, 0, 0, 4})
                          t.BVar("Microsoft SQL Server") : t.W.Write(New Byte() {15, 0, 7, &HD0})
                      End Sub)
        o.Done(&HFD, 0, 0)
    End Sub

    ''' <summary>The PostgreSQL database a SQL Server database name stands for.</summary>
    Private Shared Function PgDatabase(db As String) As String
        Return If(db.ToLowerInvariant() = "master", "postgres", db.ToLowerInvariant())
    End Function

    ''' <summary>Gives a PostgreSQL database the functions and the string + that T-SQL takes for granted.</summary>
    Private Shared Sub Prepare(c As NpgsqlConnection)
        Using cmd As New NpgsqlCommand("SELECT count(*) FROM pg_proc WHERE proname='getdate'", c)
            If CLng(cmd.ExecuteScalar()) > 0 Then Return
        End Using
        Using cmd As New NpgsqlCommand(TSql.Functions, c)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Handle(type As Byte, r As BinaryReader, o As TokenWriter)
        If type <> 7 Then r.BaseStream.Position = r.ReadInt32() ' past ALL_HEADERS
        Dim sp = inTran
        Try
            If sp Then Exec("SAVEPOINT standin")
            Select Case type
                Case 1 : Batch(New StreamReader(r.BaseStream, Encoding.Unicode).ReadToEnd(), o)
                Case 3 : Rpc(r, o)
                Case 14 : Tm(r, o)
                Case 7 : BulkLoad(r, o)
            End Select
            If sp AndAlso inTran Then Exec("RELEASE SAVEPOINT standin")
        Catch ex As Exception
            If sp AndAlso inTran Then Exec("ROLLBACK TO SAVEPOINT standin")
            Dim pe = TryCast(ex, PostgresException)
            Console.Error.WriteLine(ex.Message)
            o.Ms.SetLength(0)
            o.Error(ErrorNumber(ex), 16, If(pe IsNot Nothing, pe.MessageText, ex.Message), "")
            o.Done(If(type = 3, CByte(&HFE), CByte(&HFD)), 2, 0)
        End Try
    End Sub

    Private Shared Function ErrorNumber(ex As Exception) As Integer
        Dim pe = TryCast(ex, PostgresException)
        If pe Is Nothing Then Return If(ex.Message.StartsWith("Could not find"), 2812, 50000)
        Select Case pe.SqlState
            Case "23505" : Return 2627
            Case "23503" : Return 547
            Case "23502" : Return 515
            Case "42P01" : Return 208
            Case "42883" : Return 2812
            Case "42703" : Return 207
            Case Else : Return 50000
        End Select
    End Function

    Private Sub Exec(sql As String)
        Using cmd As New NpgsqlCommand(sql, pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Tm(r As BinaryReader, o As TokenWriter)
        Dim kind = r.ReadUInt16()
        Select Case kind
            Case 5
                Exec("BEGIN") : inTran = True : tranId += 1
                o.EnvChangeBytes(8, BitConverter.GetBytes(tranId), New Byte() {})
            Case 7, 8
                EndTran(kind = 7)
                o.EnvChangeBytes(CByte(If(kind = 7, 9, 10)), New Byte() {}, BitConverter.GetBytes(tranId))
        End Select
        o.Done(&HFD, 0, 0)
    End Sub

    Private Sub EndTran(commit As Boolean)
        inTran = False
        Exec(If(commit, "COMMIT", "ROLLBACK"))
    End Sub

    ''' <summary>A SQL batch: each statement is translated and run; results go back in order.</summary>
    Private Sub Batch(text As String, o As TokenWriter)
        If text.StartsWith("select @@trancount; SET FMTONLY ON select * from ", StringComparison.OrdinalIgnoreCase) Then BulkQuery(text, o) : Return
        If text.StartsWith("insert bulk ", StringComparison.OrdinalIgnoreCase) Then
            bulkTable = TSql.Translate(TSql.Lex(text.Substring(12)).TakeWhile(Function(t) t.Text <> "(").ToList(), False)
            o.Done(&HFD, 0, 0) : Return
        End If
        Dim stmts = TSql.TranslateBatch(text)
        Dim n = 0
        For Each s In stmts
            n += 1
            Query(s, Nothing, o, &HFD, n < stmts.Count)
        Next
        If stmts.Count = 0 Then o.Done(&HFD, 0, 0)
    End Sub

    ''' <summary>Runs one PostgreSQL statement and writes its rows (if any) and its DONE token.</summary>
    Private Sub Query(sql As String, ps As IEnumerable(Of NpgsqlParameter), o As TokenWriter, doneToken As Byte, more As Boolean)
        If Trace Then Console.WriteLine(sql)
        Using cmd As New NpgsqlCommand(sql, pg)
            If ps IsNot Nothing Then cmd.Parameters.AddRange(ps.ToArray())
            Using rd = cmd.ExecuteReader()
                Dim rows As Long = 0, isSelect = False
                Do
                    If rd.FieldCount > 0 Then
                        isSelect = True
                        Dim cols = Columns(rd, pg.ConnectionString)
                        o.ColMetadata(cols)
                        Dim vals(rd.FieldCount - 1) As Object
                        While rd.Read()
                            rd.GetValues(vals)
                            o.Row(cols, vals)
                            rows += 1
                        End While
                    End If
                Loop While rd.NextResult()
                If Not isSelect AndAlso rd.RecordsAffected >= 0 Then rows = rd.RecordsAffected
                Dim counted = isSelect OrElse rd.RecordsAffected >= 0
                o.Done(doneToken, If(more, 1, 0) Or If(counted, &H10, 0), rows)
            End Using
        End Using
    End Sub

    Private Shared ReadOnly DeclaredTypes As New Concurrent.ConcurrentDictionary(Of String, String)

    ''' <summary>The type a table column was declared with (a domain such as geometry, where results name only its base type).</summary>
    Private Shared Function DeclaredType(cs As String, table As UInteger, attnum As Short) As String
        Return DeclaredTypes.GetOrAdd(cs & "|" & table & "|" & attnum,
            Function(k)
                Using c As New NpgsqlConnection(cs), cmd As New NpgsqlCommand("SELECT t.typname::text FROM pg_attribute a JOIN pg_type t ON t.oid = a.atttypid WHERE a.attrelid = @t AND a.attnum = @n", c)
                    c.Open()
                    cmd.Parameters.AddWithValue("t", NpgsqlTypes.NpgsqlDbType.Oid, table)
                    cmd.Parameters.AddWithValue("n", attnum)
                    Return CStr(cmd.ExecuteScalar())
                End Using
            End Function)
    End Function

    Private Shared ReadOnly WrittenNames As New Concurrent.ConcurrentDictionary(Of String, String)

    ''' <summary>The name a table column was created with (CREATE TABLE keeps it as the column's comment).</summary>
    Private Shared Function WrittenName(cs As String, table As UInteger, attnum As Short) As String
        Return WrittenNames.GetOrAdd(cs & "|" & table & "|" & attnum,
            Function(k)
                Using c As New NpgsqlConnection(cs), cmd As New NpgsqlCommand("SELECT col_description(@t, @n)", c)
                    c.Open()
                    cmd.Parameters.AddWithValue("t", NpgsqlTypes.NpgsqlDbType.Oid, table)
                    cmd.Parameters.AddWithValue("n", CInt(attnum))
                    Dim v = cmd.ExecuteScalar()
                    Return If(IsDBNull(v), Nothing, CStr(v))
                End Using
            End Function)
    End Function

    Private Shared Function Columns(rd As NpgsqlDataReader, cs As String) As List(Of ColType)
        Dim cols As New List(Of ColType)
        Dim schema = rd.GetColumnSchema()
        For i = 0 To rd.FieldCount - 1
            Dim s = schema(i)
            Dim scale = If(s.NumericScale.HasValue AndAlso s.NumericPrecision.HasValue AndAlso s.NumericPrecision > 0, s.NumericScale.Value, -1)
            Dim c = ColType.ForClr(rd.GetFieldType(i), If(rd.GetDataTypeName(i) = "bytea" AndAlso s.TableOID <> 0, DeclaredType(cs, s.TableOID, CShort(s.ColumnAttributeNumber)), rd.GetDataTypeName(i)), If(s.ColumnSize, -1), scale)
            c.Name = rd.GetName(i)
            Dim written As String = If(s.TableOID <> 0 AndAlso s.ColumnAttributeNumber.HasValue, WrittenName(cs, s.TableOID, CShort(s.ColumnAttributeNumber)), Nothing)
            If written IsNot Nothing AndAlso String.Equals(written, c.Name, StringComparison.OrdinalIgnoreCase) Then
                c.Name = written
            ElseIf TSql.Names.TryGetValue(c.Name, written) Then
                c.Name = written
            End If
            If c.Name = "?column?" Then c.Name = ""
            c.Flags = If(s.AllowDBNull = False, 0, 1) Or If(s.IsIdentity = True OrElse s.IsAutoIncrement = True, &H10, 0)
            cols.Add(c)
        Next
        Return cols
    End Function

    Private Class RpcParam
        Public Name As String, Output As Boolean, Type As ColType, Value As Object
    End Class

    Private Sub Rpc(r As BinaryReader, o As TokenWriter)
        Dim nameLen = r.ReadUInt16(), proc As String
        If nameLen = &HFFFF Then
            Dim id = r.ReadUInt16()
            If id <> 10 Then Throw New NotSupportedException("RPC procedure id " & id)
            proc = "sp_executesql"
        Else
            proc = Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2))
        End If
        r.ReadUInt16() ' option flags
        Dim ps As New List(Of RpcParam)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim p As New RpcParam
            p.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            p.Output = (r.ReadByte() And 1) = 1
            p.Type = ColType.Read(r)
            p.Value = p.Type.ReadValue(r)
            ps.Add(p)
        End While
        If proc = "sp_executesql" Then
            Dim stmts = TSql.TranslateBatch(CStr(ps(0).Value))
            Dim np = ps.Skip(2).Select(Function(p) New NpgsqlParameter(p.Name.TrimStart("@"c), p.Value)).ToList()
            For i = 0 To stmts.Count - 1
                Query(stmts(i), np.Select(Function(p) p.Clone()), o, &HFF, True)
            Next
            o.Done(&HFE, 0, 0)
        Else
            CallProc(proc, ps, o)
        End If
    End Sub

    ''' <summary>
    ''' Calls the PostgreSQL function a CREATE PROCEDURE became: its result sets come back as
    ''' cursors, its return value and OUTPUT parameters as columns of its one row.
    ''' </summary>
    Private Sub CallProc(proc As String, ps As List(Of RpcParam), o As TokenWriter)
        Dim fn = TSql.Translate(TSql.Lex(proc), False)
        Dim args As New Dictionary(Of String, String)
        Using cmd As New NpgsqlCommand("SELECT pg_get_function_identity_arguments(p.oid) FROM pg_proc p WHERE p.proname = @n", pg)
            cmd.Parameters.AddWithValue("n", fn.Split("."c).Last().Trim(""""c).ToLowerInvariant())
            Dim sig = cmd.ExecuteScalar()
            If sig Is Nothing Then Throw New Exception("Could not find stored procedure '" & proc & "'.")
            For Each a In CStr(sig).Split(New String() {", "}, StringSplitOptions.RemoveEmptyEntries)
                Dim w = a.Split(" "c).ToList()
                If w(0) = "INOUT" OrElse w(0) = "IN" Then w.RemoveAt(0)
                args(w(0)) = String.Join(" ", w.Skip(1))
            Next
        End Using
        Dim sql As New StringBuilder("SELECT * FROM " & fn & "(")
        Dim np As New List(Of NpgsqlParameter)
        Dim argNames = args.Keys.ToList()
        For i = 0 To ps.Count - 1
            Dim a = If(ps(i).Name = "", argNames(i), "_" & ps(i).Name.TrimStart("@"c).ToLowerInvariant())
            If Not args.ContainsKey(a) Then Throw New Exception("Procedure or function " & proc & " has too many arguments specified.")
            If np.Count > 0 Then sql.Append(", ")
            sql.Append(a & " => @p" & i & "::" & args(a))
            np.Add(New NpgsqlParameter("p" & i, If(ps(i).Value, DBNull.Value)))
        Next
        sql.Append(")")
        Dim sp = Not inTran
        If sp Then Exec("BEGIN")
        Try
            Dim result As New Dictionary(Of String, Object)
            Using cmd As New NpgsqlCommand(sql.ToString(), pg)
                cmd.Parameters.AddRange(np.ToArray())
                Using rd = cmd.ExecuteReader()
                    rd.Read()
                    For i = 0 To rd.FieldCount - 1
                        result(rd.GetName(i)) = rd.GetValue(i)
                    Next
                End Using
            End Using
            If TypeOf result("__cur") Is Array Then
                For Each c In DirectCast(result("__cur"), Array)
                    Query("FETCH ALL FROM """ & CStr(c) & """", Nothing, o, &HFF, True)
                Next
            End If
            If sp Then Exec("COMMIT")
            o.W.Write(CByte(&H79)) : o.W.Write(If(IsDBNull(result("__ret")), 0, CInt(result("__ret"))))
            For i = 0 To ps.Count - 1
                If Not ps(i).Output Then Continue For
                Dim v = result("_" & ps(i).Name.TrimStart("@"c).ToLowerInvariant())
                Dim t = ColType.ForClr(If(IsDBNull(v), GetType(String), v.GetType()), "", 4000, 4)
                o.W.Write(CByte(&HAC)) : o.W.Write(CUShort(i)) : o.BVar(ps(i).Name) : o.W.Write(CByte(1))
                o.W.Write(0) : o.W.Write(CUShort(1)) : t.Write(o.W) : t.WriteValue(o.W, v)
            Next
            o.Done(&HFE, 0, 0)
        Catch
            If sp Then Exec("ROLLBACK")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' SqlBulkCopy's first question: the transaction count, the destination's columns (metadata
    ''' only) and the columns' collations (none here).
    ''' </summary>
    Private Sub BulkQuery(text As String, o As TokenWriter)
        Dim table = TSql.Translate(TSql.Lex(text.Substring(49)).TakeWhile(Function(t) t.U <> "SET").ToList(), False)
        Query("SELECT " & If(inTran, 1, 0), Nothing, o, &HFD, True)
        Query("SELECT * FROM " & table & " LIMIT 0", Nothing, o, &HFD, True)
        Query("SELECT a.attnum::int AS colid, a.attname::text AS name, NULL::bytea AS tds_collation, NULL::text AS collation_name FROM pg_attribute a WHERE a.attrelid = @t::regclass AND a.attnum > 0 AND NOT a.attisdropped ORDER BY a.attnum",
              {New NpgsqlParameter("t", table)}, o, &HFD, False)
    End Sub

    ''' <summary>The rows SqlBulkCopy sends after "insert bulk": one INSERT per row.</summary>
    Private Sub BulkLoad(r As BinaryReader, o As TokenWriter)
        Dim cols As New List(Of ColType), n As Long = 0
        Dim sp = Not inTran
        If sp Then Exec("BEGIN")
        Try
            Dim cmd As NpgsqlCommand = Nothing
            Do
                Dim tok = r.ReadByte()
                If tok = &H81 Then
                    Dim cnt = r.ReadUInt16()
                    For i = 1 To cnt
                        r.ReadInt32() : r.ReadUInt16()
                        Dim c = ColType.Read(r)
                        c.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                        cols.Add(c)
                    Next
                    cmd = New NpgsqlCommand("INSERT INTO " & bulkTable & " (" & String.Join(", ", cols.Select(Function(c) TSql.Name(c.Name))) & ") VALUES (" &
                                            String.Join(", ", cols.Select(Function(c, i) "@p" & i)) & ")", pg)
                ElseIf tok = &HD1 Then
                    cmd.Parameters.Clear()
                    For i = 0 To cols.Count - 1
                        cmd.Parameters.Add(New NpgsqlParameter("p" & i, cols(i).ReadValue(r)))
                    Next
                    cmd.ExecuteNonQuery() : n += 1
                Else
                    Exit Do
                End If
            Loop
            If sp Then Exec("COMMIT")
        Catch
            If sp Then Exec("ROLLBACK")
            Throw
        End Try
        o.Done(&HFD, &H10, n)
    End Sub
End Class
