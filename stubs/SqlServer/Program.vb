' Stand-in for SQL Server. SQL Server can't be had on this machine, so this small TDS 7.4 endpoint
' takes what System.Data.SqlClient (Mono 6.8) sends (PRELOGIN, LOGIN7, SQLBatch, RPC sp_executesql,
' TransactionManager begin/commit/rollback) and hands each statement on to PostgreSQL through Npgsql,
' after the few T-SQL rewrites the project's SQL needs. One PostgreSQL connection per client
' connection; a client transaction is a PostgreSQL transaction on it. Result columns come back
' spelled as the db/ scripts and the statement spell them.
' Usage: SqlServer --port 14330 --pg "Host=127.0.0.1;Username=postgres;Password=postgres" --load ../../db
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql

Module Program
    ''' <summary>Chinese_Taiwan_Stroke_CI_AS: LCID 0x0404, code page 950.</summary>
    Private ReadOnly Collation As Byte() = {&H4, &H4, &HD0, &H0, &H0}
    Private CodePage As Encoding
    Private PgConnString As String = "Host=127.0.0.1;Username=postgres;Password=postgres"
    ''' <summary>Lower-case name to the spelling of the db/ scripts.</summary>
    Private ReadOnly SchemaNames As New Dictionary(Of String, String)

    Sub Main(args As String())
        Dim port As Integer = 14330, loadDir As String = Nothing
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--pg" : PgConnString = args(i + 1)
                Case "--load" : loadDir = args(i + 1)
            End Select
        Next
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        CodePage = Encoding.GetEncoding(950)
        If loadDir IsNot Nothing Then LoadScripts(loadDir, "EMail")
        ' This stub listens only on the loopback address, unlike SQL Server, which accepts
        ' connections on every configured address.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

#Region "db/ scripts"

    ''' <summary>Creates the database when missing and, when it has no dbo schema yet, runs the scripts in name order.</summary>
    Private Sub LoadScripts(dir As String, database As String)
        Dim files As String() = Directory.GetFiles(dir, "*.sql")
        Array.Sort(files, StringComparer.Ordinal)
        For Each f As String In files
            AddNames(SchemaNames, File.ReadAllText(f))
        Next
        Using cn As New NpgsqlConnection(PgConnString & ";Database=postgres")
            cn.Open()
            If New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname='" & database & "'", cn).ExecuteScalar() Is Nothing Then
                Call New NpgsqlCommand("CREATE DATABASE """ & database & """", cn).ExecuteNonQuery()
            End If
        End Using
        Using cn As NpgsqlConnection = OpenPg(database)
            If New NpgsqlCommand("SELECT 1 FROM pg_namespace WHERE nspname='dbo'", cn).ExecuteScalar() IsNot Nothing Then Exit Sub
            Dim tran As NpgsqlTransaction = cn.BeginTransaction()
            Call New NpgsqlCommand("CREATE SCHEMA dbo", cn).ExecuteNonQuery()
            For Each f As String In files
                For Each batch As String In Regex.Split(File.ReadAllText(f), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If batch.Trim <> "" Then ExecuteTSql(cn, batch, New List(Of NpgsqlParameter)).Dispose()
                Next
                Console.WriteLine("loaded " & f)
            Next
            tran.Commit()
        End Using
    End Sub

    Private Function OpenPg(database As String) As NpgsqlConnection
        Dim cn As New NpgsqlConnection(PgConnString & ";Database=" & database & ";Search Path=dbo,public")
        cn.Open()
        Return cn
    End Function

    Private Sub AddNames(names As Dictionary(Of String, String), sql As String)
        For Each m As Match In Regex.Matches(sql, "[A-Za-z_]\w*")
            If Not names.ContainsKey(m.Value.ToLowerInvariant) Then names(m.Value.ToLowerInvariant) = m.Value
        Next
    End Sub

#End Region

#Region "T-SQL to PostgreSQL"

    ''' <summary>Rewrites outside string literals: [name], IsNull(, and the column types of the scripts.</summary>
    Friend Function Translate(sql As String) As String
        Dim parts As String() = Regex.Split(sql, "('(?:[^']|'')*')")
        For i As Integer = 0 To parts.Length - 1 Step 2
            Dim s As String = parts(i)
            s = Regex.Replace(s, "\[([^\]]+)\]", Function(m) """" & m.Groups(1).Value.ToLowerInvariant & """")
            ' ISNULL in SQL Server returns the type of its first argument, whereas coalesce here
            ' takes the common type of all its arguments.
            s = Regex.Replace(s, "\bIsNull\s*\(", "coalesce(", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\b(n?varchar|varbinary)\s*\(\s*max\s*\)", Function(m) If(m.Groups(1).Value.ToLower = "varbinary", "bytea", "text"), RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bvarbinary\b(\s*\(\s*\d+\s*\))?", "bytea", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bnvarchar\b", "varchar", RegexOptions.IgnoreCase)
            ' SQL Server's datetime keeps time to 1/300 of a second, while the timestamp here
            ' keeps microseconds, so stored and compared values can differ.
            s = Regex.Replace(s, "\bdatetime\b", "timestamp", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bIDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "GENERATED BY DEFAULT AS IDENTITY", RegexOptions.IgnoreCase)
            parts(i) = s
        Next
        Return String.Concat(parts)
    End Function

    ''' <summary>
    ''' Only inline table functions become PostgreSQL functions here; any other CREATE FUNCTION
    ''' batch is only translated and passed on, whereas SQL Server supports the other forms.
    ''' </summary>
    Private ReadOnly FunctionPattern As New Regex("^(?:\s*--[^\n]*\n)*\s*CREATE\s+FUNCTION\s+([\w.]+)\s*\((.*?)\)\s*RETURNS\s+TABLE\s+AS\s+RETURN\s*\((.*)\)\s*;?\s*$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)

    ''' <summary>
    ''' An inline table function becomes a SQL function returning TABLE(...); its columns are read
    ''' from a temporary view of the body with each parameter as a typed NULL.
    ''' </summary>
    Private Sub CreateFunction(cn As NpgsqlConnection, m As Match)
        Dim body As String = Translate(m.Groups(3).Value)
        Dim viewBody As String = body, fnBody As String = body
        Dim types As New List(Of String)
        For Each p As Match In Regex.Matches(m.Groups(2).Value, "@(\w+)\s+(\w+(?:\s*\([^)]*\))?)")
            ' A smallint argument is taken as integer, so that int parameters find the function too.
            Dim pgType As String = Regex.Replace(Translate(p.Groups(2).Value), "^smallint$", "integer", RegexOptions.IgnoreCase)
            types.Add(pgType)
            viewBody = Regex.Replace(viewBody, "@" & p.Groups(1).Value & "\b", "CAST(NULL AS " & pgType & ")", RegexOptions.IgnoreCase)
            fnBody = Regex.Replace(fnBody, "@" & p.Groups(1).Value & "\b", "$" & types.Count, RegexOptions.IgnoreCase)
        Next
        Call New NpgsqlCommand("CREATE TEMP VIEW tds_fn_cols AS " & viewBody, cn).ExecuteNonQuery()
        Dim cols As New List(Of String)
        Using r As NpgsqlDataReader = New NpgsqlCommand("SELECT attname, format_type(atttypid, atttypmod) FROM pg_attribute WHERE attrelid='tds_fn_cols'::regclass AND attnum>0 ORDER BY attnum", cn).ExecuteReader()
            While r.Read()
                cols.Add("""" & r.GetString(0) & """ " & r.GetString(1))
            End While
        End Using
        Call New NpgsqlCommand("DROP VIEW tds_fn_cols", cn).ExecuteNonQuery()
        Call New NpgsqlCommand("CREATE OR REPLACE FUNCTION " & m.Groups(1).Value & "(" & String.Join(",", types) & ") RETURNS TABLE(" & String.Join(",", cols) & ") LANGUAGE sql STABLE AS $tds$ " & fnBody & " $tds$", cn).ExecuteNonQuery()
    End Sub

    ''' <summary>Runs one T-SQL batch; the caller reads (and disposes) the reader, which is Nothing after CREATE FUNCTION.</summary>
    Private Function ExecuteTSql(cn As NpgsqlConnection, sql As String, params As List(Of NpgsqlParameter)) As NpgsqlDataReader
        Dim m As Match = FunctionPattern.Match(sql)
        If m.Success Then
            CreateFunction(cn, m)
            Return New NpgsqlCommand("SELECT 1 WHERE false", cn).ExecuteReader()
        End If
        Dim cmd As New NpgsqlCommand(Translate(sql), cn)
        cmd.Parameters.AddRange(params.ToArray)
        Return cmd.ExecuteReader()
    End Function

#End Region

#Region "TDS"

    Private Class Session
        Public Stream As NetworkStream
        Public Pg As NpgsqlConnection
        Public TranId As Long
        Public InTran As Boolean
    End Class

    Private Sub Serve(client As TcpClient)
        Dim ses As New Session With {.Stream = client.GetStream()}
        Try
            Do
                Dim status As Integer
                Dim type As Integer
                Dim payload As Byte() = ReadMessage(ses.Stream, type, status)
                If payload Is Nothing Then Exit Do
                ' SQL Server's connection reset also clears session settings and temporary tables;
                ' this stub only rolls back the open transaction.
                If (status And &H8) <> 0 AndAlso ses.InTran Then
                    RunPg(ses, "ROLLBACK")
                    ses.InTran = False
                End If
                Select Case type
                    Case &H12
                        Send(ses.Stream, New Byte() {0, 0, &H1A, 0, 6, 1, 0, &H20, 0, 1, 2, 0, &H21, 0, 1, 3, 0, &H22, 0, 0, 4, 0, &H22, 0, 1, &HFF, &HB, 0, &HB, &HB8, 0, 0, 2, 0, 0})
                    Case &H10
                        Dim dbOffset As Integer = BitConverter.ToUInt16(payload, 68), dbLen As Integer = BitConverter.ToUInt16(payload, 70)
                        ' Only the database name is read from the login; the user name and
                        ' password are not checked, unlike SQL Server.
                        ses.Pg = OpenPg(Encoding.Unicode.GetString(payload, dbOffset, dbLen * 2))
                        Send(ses.Stream, LoginReply())
                    Case &H1
                        Dim pos As Integer = BitConverter.ToInt32(payload, 0)
                        Send(ses.Stream, Execute(ses, Encoding.Unicode.GetString(payload, pos, payload.Length - pos), New List(Of NpgsqlParameter)))
                    Case &H3
                        Dim params As New List(Of NpgsqlParameter)
                        Dim sql As String = ReadRpc(payload, params)
                        Send(ses.Stream, Execute(ses, sql, params))
                    Case &HE
                        Send(ses.Stream, Transaction(ses, BitConverter.ToUInt16(payload, BitConverter.ToInt32(payload, 0))))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine(ex)
        Finally
            If ses.Pg IsNot Nothing Then ses.Pg.Dispose()
            client.Close()
        End Try
    End Sub

    ''' <summary>Reads the packets of one message; Nothing at the end of the stream.</summary>
    Private Function ReadMessage(s As Stream, ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim ms As New MemoryStream
        Dim header(7) As Byte
        Dim first As Boolean = True
        Do
            If Not ReadFull(s, header, 8) Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFull(s, body, body.Length) Then Return Nothing
            ms.Write(body, 0, body.Length)
        Loop While (header(1) And 1) = 0
        Return ms.ToArray
    End Function

    Private Function ReadFull(s As Stream, buf As Byte(), count As Integer) As Boolean
        Dim got As Integer = 0
        While got < count
            Dim n As Integer = s.Read(buf, got, count - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply as type-4 packets of at most 4096 bytes.</summary>
    Private Sub Send(s As Stream, data As Byte())
        Dim pos As Integer = 0, packetId As Integer = 1
        Do
            Dim n As Integer = Math.Min(4088, data.Length - pos)
            Dim last As Boolean = pos + n >= data.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(packetId And &HFF), 0}
            s.Write(header, 0, 8)
            s.Write(data, pos, n)
            pos += n : packetId += 1
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub

    Private Function LoginReply() As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
        Dim prog As Byte() = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + prog.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(prog.Length \ 2)}) : w.Write(prog) : w.Write(New Byte() {&HB, 0, &HC, &H38})
        WriteDone(w, 0, 0, 0)
        Return CType(w.BaseStream, MemoryStream).ToArray
    End Function

    Private Sub RunPg(ses As Session, sql As String)
        Call New NpgsqlCommand(sql, ses.Pg).ExecuteNonQuery()
    End Sub

    ''' <summary>TransactionManager: 5 begin, 7 commit, 8 rollback; answered with ENVCHANGE 8, 9 or 10.</summary>
    Private Function Transaction(ses As Session, request As Integer) As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        Try
            Select Case request
                Case 5
                    RunPg(ses, "BEGIN")
                    ses.InTran = True : ses.TranId += 1
                    w.Write(New Byte() {&HE3, 11, 0, 8, 8}) : w.Write(ses.TranId) : w.Write(CByte(0))
                Case 7, 8
                    RunPg(ses, If(request = 7, "COMMIT", "ROLLBACK"))
                    ses.InTran = False
                    w.Write(New Byte() {&HE3, 11, 0, CByte(If(request = 7, 9, 10)), 0, 8}) : w.Write(ses.TranId)
            End Select
            WriteDone(w, 0, 0, 0)
        Catch ex As Exception
            WriteError(w, ex.Message)
        End Try
        Return CType(w.BaseStream, MemoryStream).ToArray
    End Function

    ''' <summary>RPC sp_executesql: statement, declarations, then the named parameters.</summary>
    Private Function ReadRpc(p As Byte(), params As List(Of NpgsqlParameter)) As String
        Dim pos As Integer = BitConverter.ToInt32(p, 0)
        ' Only sp_executesql calls are accepted; calling a stored procedure by name fails, while
        ' SQL Server runs it.
        If BitConverter.ToUInt16(p, pos) <> &HFFFF Then Throw New NotSupportedException("stored procedures")
        pos += 6
        Dim sql As String = Nothing, index As Integer = 0
        While pos < p.Length
            Dim name As String = Encoding.Unicode.GetString(p, pos + 1, p(pos) * 2)
            pos += 1 + p(pos) * 2 + 1
            Dim value As Object = ReadValue(p, pos)
            index += 1
            If index = 1 Then
                sql = value
            ElseIf index > 2 Then
                ' The declaration string is skipped, so each parameter's PostgreSQL type comes
                ' from its .NET value, unlike SQL Server, which uses the declared types.
                params.Add(New NpgsqlParameter(name, value))
            End If
        End While
        Return sql
    End Function

    ''' <summary>Reads one TYPE_INFO and its value; DBNull for NULL.</summary>
    Private Function ReadValue(p As Byte(), ByRef pos As Integer) As Object
        Dim type As Byte = p(pos)
        pos += 1
        Select Case type
            Case &H26, &H68, &H6F, &H6D, &H24
                pos += 1
                Dim n As Integer = p(pos)
                pos += 1 + n
                If n = 0 Then Return DBNull.Value
                Select Case type
                    Case &H26
                        Select Case n
                            Case 1 : Return CShort(p(pos - 1))
                            Case 2 : Return BitConverter.ToInt16(p, pos - n)
                            Case 4 : Return BitConverter.ToInt32(p, pos - n)
                        End Select
                        Return BitConverter.ToInt64(p, pos - n)
                    Case &H68 : Return p(pos - 1) <> 0
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(p, pos - n)), BitConverter.ToDouble(p, pos - n))
                    Case &H24 : Return New Guid(p.AsSpan(pos - n, n))
                    Case Else
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(p, pos - 8)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(p, pos - 4) / 0.3))
                End Select
            Case &H6A, &H6C
                Dim scale As Integer = p(pos + 2)
                pos += 3
                Dim n As Integer = p(pos)
                pos += 1 + n
                If n = 0 Then Return DBNull.Value
                Dim mag As New BigInteger(p.AsSpan(pos - n + 1, n - 1), isUnsigned:=True)
                Dim d As Decimal = CDec(mag) / CDec(Math.Pow(10, scale))
                Return If(p(pos - n) = 1, d, -d)
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                Dim maxLen As Integer = BitConverter.ToUInt16(p, pos)
                pos += 2 + If(type = &HA5 OrElse type = &HAD, 0, 5)
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = ReadPlp(p, pos)
                Else
                    Dim n As Integer = BitConverter.ToUInt16(p, pos)
                    pos += 2
                    If n = &HFFFF Then Return DBNull.Value
                    data = p.AsSpan(pos, n).ToArray : pos += n
                End If
                If data Is Nothing Then Return DBNull.Value
                Return DecodeBytes(type, data)
            Case &H63, &H23, &H22
                pos += 4 + If(type = &H22, 0, 5)
                Dim n As UInteger = BitConverter.ToUInt32(p, pos)
                pos += 4
                If n = UInteger.MaxValue Then Return DBNull.Value
                Dim data As Byte() = p.AsSpan(pos, CInt(n)).ToArray
                pos += CInt(n)
                Return DecodeBytes(type, data)
        End Select
        Throw New NotSupportedException("TDS type 0x" & Hex(type))
    End Function

    Private Function DecodeBytes(type As Byte, data As Byte()) As Object
        Select Case type
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(data)
            Case &HA7, &HAF, &H23 : Return CodePage.GetString(data)
        End Select
        Return data
    End Function

    Private Function ReadPlp(p As Byte(), ByRef pos As Integer) As Byte()
        Dim total As ULong = BitConverter.ToUInt64(p, pos)
        pos += 8
        If total = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n As Integer = BitConverter.ToInt32(p, pos)
            pos += 4
            If n = 0 Then Exit Do
            ms.Write(p, pos, n) : pos += n
        Loop
        Return ms.ToArray
    End Function

    ''' <summary>Runs a batch and answers with its result sets, DONE counts, or an ERROR token.</summary>
    Private Function Execute(ses As Session, sql As String, params As List(Of NpgsqlParameter)) As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        Dim names As New Dictionary(Of String, String)
        AddNames(names, sql)
        For Each kv In SchemaNames
            If Not names.ContainsKey(kv.Key) Then names(kv.Key) = kv.Value
        Next
        Try
            Using r As NpgsqlDataReader = ExecuteTSql(ses.Pg, sql, params)
                Do
                    If r.FieldCount > 0 Then
                        Dim scales As Integer() = WriteColumns(w, r, names)
                        Dim rows As Long = 0
                        While r.Read()
                            WriteRow(w, r, scales)
                            rows += 1
                        End While
                        WriteDone(w, &H11, &HC1, rows)
                    End If
                Loop While r.NextResult()
                r.Close()
                ' One DONE with one row count covers the whole batch, whereas SQL Server reports a
                ' count for each statement.
                If r.RecordsAffected >= 0 Then WriteDone(w, &H10, &HC5, r.RecordsAffected) Else WriteDone(w, 0, 0, 0)
            End Using
        Catch ex As Exception
            ' Every failure becomes error 50000, so checks of SqlException.Number for SQL Server's
            ' own error numbers find nothing. After an error inside a transaction, PostgreSQL
            ' rejects all further statements until rollback, whereas SQL Server usually lets the
            ' transaction go on.
            WriteError(w, ex.Message)
        End Try
        Return CType(w.BaseStream, MemoryStream).ToArray
    End Function

    ''' <summary>COLMETADATA; returns the decimal scale of each column (-1 for others).</summary>
    Private Function WriteColumns(w As BinaryWriter, r As NpgsqlDataReader, names As Dictionary(Of String, String)) As Integer()
        Dim scales(r.FieldCount - 1) As Integer
        Dim schema = r.GetColumnSchema()
        w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
        For i As Integer = 0 To r.FieldCount - 1
            w.Write(0) : w.Write(CUShort(1))
            scales(i) = -1
            Dim t As Type = r.GetFieldType(i)
            If t Is GetType(Short) OrElse t Is GetType(Byte) Then
                w.Write(New Byte() {&H26, 2})
            ElseIf t Is GetType(Integer) Then
                w.Write(New Byte() {&H26, 4})
            ElseIf t Is GetType(Long) Then
                w.Write(New Byte() {&H26, 8})
            ElseIf t Is GetType(Boolean) Then
                w.Write(New Byte() {&H68, 1})
            ElseIf t Is GetType(DateTime) Then
                w.Write(New Byte() {&H6F, 8})
            ElseIf t Is GetType(Double) OrElse t Is GetType(Single) Then
                ' Single values go out as 8-byte floats, unlike a SQL Server real column.
                w.Write(New Byte() {&H6D, 8})
            ElseIf t Is GetType(Decimal) Then
                ' A decimal column without a declared scale is sent with scale 4, whereas SQL
                ' Server reports the column's own scale.
                scales(i) = If(schema(i).NumericScale, 4)
                w.Write(New Byte() {&H6A, 17, 38, CByte(scales(i))})
            ElseIf t Is GetType(Byte()) Then
                w.Write(New Byte() {&HA5, &HFF, &HFF})
            Else
                ' Any type not listed above, such as text or varchar columns, is sent as
                ' nvarchar(max) instead of the column's declared type and length.
                w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Collation)
            End If
            Dim name As String = r.GetName(i)
            Dim spelled As String = Nothing
            If names.TryGetValue(name, spelled) Then name = spelled
            w.Write(CByte(name.Length)) : w.Write(Encoding.Unicode.GetBytes(name))
        Next
        Return scales
    End Function

    Private Sub WriteRow(w As BinaryWriter, r As NpgsqlDataReader, scales As Integer())
        w.Write(CByte(&HD1))
        For i As Integer = 0 To r.FieldCount - 1
            Dim t As Type = r.GetFieldType(i)
            Dim isNull As Boolean = r.IsDBNull(i)
            If t Is GetType(Byte()) OrElse Not (t.IsPrimitive OrElse t Is GetType(Decimal) OrElse t Is GetType(DateTime)) Then
                If isNull Then
                    w.Write(ULong.MaxValue)
                Else
                    Dim data As Byte() = If(t Is GetType(Byte()), CType(r.GetValue(i), Byte()), Encoding.Unicode.GetBytes(Convert.ToString(r.GetValue(i), Globalization.CultureInfo.InvariantCulture)))
                    w.Write(CULng(data.Length))
                    If data.Length > 0 Then w.Write(data.Length) : w.Write(data)
                    w.Write(0)
                End If
            ElseIf isNull Then
                w.Write(CByte(0))
            ElseIf t Is GetType(Short) OrElse t Is GetType(Byte) Then
                w.Write(CByte(2)) : w.Write(Convert.ToInt16(r.GetValue(i)))
            ElseIf t Is GetType(Integer) Then
                w.Write(CByte(4)) : w.Write(r.GetInt32(i))
            ElseIf t Is GetType(Long) Then
                w.Write(CByte(8)) : w.Write(r.GetInt64(i))
            ElseIf t Is GetType(Boolean) Then
                w.Write(CByte(1)) : w.Write(CByte(If(r.GetBoolean(i), 1, 0)))
            ElseIf t Is GetType(DateTime) Then
                Dim d As DateTime = r.GetDateTime(i)
                w.Write(CByte(8)) : w.Write(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)) : w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            ElseIf t Is GetType(Decimal) Then
                Dim d As Decimal = Math.Round(r.GetDecimal(i) * CDec(Math.Pow(10, scales(i))))
                Dim mag As Byte() = BigInteger.Abs(New BigInteger(d)).ToByteArray(isUnsigned:=True)
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(mag) : w.Write(New Byte(15 - mag.Length) {})
            Else
                w.Write(CByte(8)) : w.Write(Convert.ToDouble(r.GetValue(i)))
            End If
        Next
    End Sub

    Private Sub WriteDone(w As BinaryWriter, status As Integer, curCmd As Integer, rows As Long)
        w.Write(CByte(&HFD)) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(rows)
    End Sub

    ''' <summary>ERROR 50000, class 16, with the database's message, then DONE_ERROR.</summary>
    Private Sub WriteError(w As BinaryWriter, message As String)
        Dim msg As Byte() = Encoding.Unicode.GetBytes(message)
        w.Write(CByte(&HAA)) : w.Write(CUShort(4 + 1 + 1 + 2 + msg.Length + 1 + 1 + 4))
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(message.Length)) : w.Write(msg) : w.Write(CByte(0)) : w.Write(CByte(0)) : w.Write(1)
        WriteDone(w, 2, 0, 0)
    End Sub

#End Region

End Module
