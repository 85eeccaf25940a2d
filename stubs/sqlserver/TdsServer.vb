' Stand-in for SQL Server: a TDS 7.4 server on 127.0.0.1 for Mono's own System.Data.SqlClient
' (pre-login without encryption, login, SQL batches, RPC sp_executesql with parameters and
' transaction requests). Every statement is translated from the T-SQL that MiniCAD uses
' (SqlTranslator) and run by SQLite (Microsoft.Data.Sqlite) on one database file.
' usage: SqlServerStandIn <port> <data folder> [schema folder]
' Database X of the connection string is the file <data folder>/X.db; when it is new and the
' schema folder holds X.sql, that T-SQL script creates it ("GO" lines separate its batches).
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Data
Imports Microsoft.Data.Sqlite

Module TdsServer

    Private _dataFolder As String
    Private _schemaFolder As String
    Private ReadOnly _created As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        SQLitePCL.raw.SetProvider(New SQLitePCL.SQLite3Provider_e_sqlite3())
        Dim port = CInt(args(0))
        _dataFolder = Path.GetFullPath(args(1))
        _schemaFolder = If(args.Length > 2, Path.GetFullPath(args(2)), Nothing)
        Directory.CreateDirectory(_dataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1,{port} ({_dataFolder})")
        While True
            Dim client = listener.AcceptTcpClient()
            Dim session As New TdsSession(client)
            Call New Thread(AddressOf session.Run) With {.IsBackground = True}.Start()
        End While
    End Sub

    ''' <summary>The SQLite connection string of a database, creating the database from its script the first time.</summary>
    Friend Function ConnectionStringFor(database As String) As String
        ' Characters other than letters, digits and underscores are dropped from the requested
        ' database name, and an empty result opens master. Names that differ only in other
        ' characters therefore share one file, whereas SQL Server keeps them as separate
        ' databases.
        Dim name = String.Concat(database.Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c))
        If name.Length = 0 Then name = "master"
        Dim file = Path.Combine(_dataFolder, name & ".db")
        Dim cs = "Data Source=" & file & ";Default Timeout=30"
        SyncLock _created
            If _created.Add(file) Then
                Dim isNew = Not IO.File.Exists(file)
                Using db As New SqliteConnection(cs)
                    db.Open()
                    Using wal = db.CreateCommand()
                        wal.CommandText = "PRAGMA journal_mode=WAL"
                        wal.ExecuteNonQuery()
                    End Using
                    Dim script = If(_schemaFolder Is Nothing, Nothing, Path.Combine(_schemaFolder, name & ".sql"))
                    If isNew AndAlso script IsNot Nothing AndAlso IO.File.Exists(script) Then
                        For Each batch In RegularExpressions.Regex.Split(IO.File.ReadAllText(script), "^\s*GO\s*$", RegularExpressions.RegexOptions.Multiline Or RegularExpressions.RegexOptions.IgnoreCase)
                            If batch.Trim().Length = 0 Then Continue For
                            Using cmd = db.CreateCommand()
                                cmd.CommandText = SqlTranslator.Translate(batch)
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                    End If
                End Using
            End If
        End SyncLock
        Return cs
    End Function

End Module

''' <summary>One client connection: reads TDS messages and answers them.</summary>
Friend Class TdsSession

    Private Const TabularResult As Byte = &H4
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private _db As SqliteConnection
    Private _tx As SqliteTransaction
    Private _packetSize As Integer = 4096
    Private _txId As Long

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub New(client As TcpClient)
        _client = client
        _stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(PreloginResponse())
                    Case &H10 : Send(Login(msg))
                    Case &H1 : Send(Batch(msg))
                    Case &H3 : Send(Rpc(msg))
                    Case &HE : Send(TransactionRequest(msg))
                    ' The attention reply is an acknowledgement only. Batches run to the end
                    ' before the next message is read, so nothing is cancelled, whereas SQL Server
                    ' stops the running request when it gets an attention.
                    Case &H6 : Send(Done(&HFD, &H20, 0, 0))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            ' The connection is dropped; the server goes on with the others.
            Console.Error.WriteLine(ex)
        Finally
            If _tx IsNot Nothing Then _tx.Dispose()
            If _db IsNot Nothing Then _db.Dispose()
            _client.Close()
        End Try
    End Sub

#Region "Packets"

    Private Function ReadExact(count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        Dim read = 0
        While read < count
            Dim n = _stream.Read(buf, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buf
    End Function

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Using ms As New MemoryStream()
            Do
                Dim header = ReadExact(8)
                If header Is Nothing Then Return Nothing
                type = header(0)
                Dim length = header(2) * 256 + header(3)
                Dim body = ReadExact(length - 8)
                If body Is Nothing Then Return Nothing
                ms.Write(body, 0, body.Length)
                If (header(1) And 1) = 1 Then Return ms.ToArray()
            Loop
        End Using
    End Function

    Private Sub Send(payload As Byte())
        If Environment.GetEnvironmentVariable("TDS_DEBUG") IsNot Nothing Then Console.Error.WriteLine(BitConverter.ToString(payload))
        Dim max = _packetSize - 8
        Dim offset = 0
        Dim id As Byte = 1
        Do
            Dim n = Math.Min(max, payload.Length - offset)
            Dim last = offset + n >= payload.Length
            Dim total = n + 8
            Dim header As Byte() = {TabularResult, CByte(If(last, 1, 0)), CByte(total >> 8), CByte(total And &HFF), 0, &H33, id, 0}
            _stream.Write(header, 0, 8)
            _stream.Write(payload, offset, n)
            offset += n
            id = CByte((id + 1) Mod 256)
            If last Then Exit Do
        Loop
        _stream.Flush()
    End Sub

#End Region

#Region "Pre-login, login, transactions"

    ''' <summary>
    ''' The ENCRYPTION option is answered as not supported, so the session never switches to TLS. A
    ''' SQL Server that offers encryption can negotiate it here instead.
    ''' </summary>
    Private Function PreloginResponse() As Byte()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, terminator.
        Dim data As New List(Of Byte)
        Dim options = {(0, New Byte() {16, 0, 0, 0, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (3, New Byte() {}), (4, New Byte() {0})}
        Dim offset = options.Length * 5 + 1
        Dim values As New List(Of Byte)
        For Each o In options
            data.AddRange({CByte(o.Item1), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(o.Item2.Length)})
            values.AddRange(o.Item2)
            offset += o.Item2.Length
        Next
        data.Add(&HFF)
        data.AddRange(values)
        Return data.ToArray()
    End Function

    ''' <summary>
    ''' The user name and password in the login record are never read. Any login succeeds, whereas
    ''' SQL Server rejects bad credentials. Only the requested packet size and the database name are
    ''' used.
    ''' </summary>
    Private Function Login(msg As Byte()) As Byte()
        Dim requested = BitConverter.ToInt32(msg, 8)
        Dim dbOffset = BitConverter.ToUInt16(msg, 68), dbChars = BitConverter.ToUInt16(msg, 70)
        Dim database = If(dbChars > 0, Encoding.Unicode.GetString(msg, dbOffset, dbChars * 2), "master")
        _db = New SqliteConnection(TdsServer.ConnectionStringFor(database))
        _db.Open()
        SqlTranslator.RegisterFunctions(_db)
        Dim w As New TokenWriter()
        w.EnvChange(1, BVarChar(database), BVarChar("master"))
        w.EnvChange(7, BVarByte(Collation), BVarByte({}))
        If requested >= 512 AndAlso requested <= 32767 Then _packetSize = requested
        w.EnvChange(4, BVarChar(_packetSize.ToString()), BVarChar("4096"))
        Dim ack As New List(Of Byte) From {1, &H74, 0, 0, &H4}
        ack.AddRange(BVarChar("MiniCAD SQL Server stand-in"))
        ack.AddRange({16, 0, 0, 0})
        w.Token(&HAD, ack.ToArray())
        w.Raw(Done(&HFD, 0, 0, 0))
        Return w.ToArray()
    End Function

    Private Function TransactionRequest(msg As Byte()) As Byte()
        Dim pos = BitConverter.ToInt32(msg, 0)
        Dim request = BitConverter.ToUInt16(msg, pos)
        Dim w As New TokenWriter()
        Select Case request
            Case 5 ' begin
                ' A second begin while a transaction is open only raises the id, and the single
                ' SQLite transaction stays open. The first commit or rollback then ends all the
                ' work. SQL Server instead counts nested begins and commits only when the
                ' outermost one commits.
                If _tx Is Nothing Then _tx = _db.BeginTransaction()
                _txId += 1
                w.EnvChange(8, BVarByte(BitConverter.GetBytes(_txId)), BVarByte({}))
            Case 7, 8 ' commit, rollback
                If _tx IsNot Nothing Then
                    If request = 7 Then _tx.Commit() Else _tx.Rollback()
                    _tx.Dispose()
                    _tx = Nothing
                End If
                w.EnvChange(CByte(If(request = 7, 9, 10)), BVarByte({}), BVarByte(BitConverter.GetBytes(_txId)))
        End Select
        w.Raw(Done(&HFD, 0, 0, 0))
        Return w.ToArray()
    End Function

#End Region

#Region "Batches and RPC"

    Private Function Batch(msg As Byte()) As Byte()
        Dim headers = BitConverter.ToInt32(msg, 0)
        Dim sql = Encoding.Unicode.GetString(msg, headers, msg.Length - headers)
        Return Execute(sql, New Dictionary(Of String, Object)(), False)
    End Function

    Private Function Rpc(msg As Byte()) As Byte()
        Dim pos = BitConverter.ToInt32(msg, 0)
        Dim nameLen = BitConverter.ToUInt16(msg, pos) : pos += 2
        Dim procName As String
        If nameLen = &HFFFF Then
            procName = If(BitConverter.ToUInt16(msg, pos) = 10, "sp_executesql", "proc" & BitConverter.ToUInt16(msg, pos))
            pos += 2
        Else
            procName = Encoding.Unicode.GetString(msg, pos, nameLen * 2)
            pos += nameLen * 2
        End If
        pos += 2 ' option flags
        Dim values As New List(Of Object)
        Dim named As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While pos < msg.Length
            Dim n = msg(pos)
            Dim name = Encoding.Unicode.GetString(msg, pos + 1, n * 2)
            pos += 1 + n * 2 + 1
            Dim value = TdsValues.Read(msg, pos)
            If name.Length > 0 Then named(name) = value Else values.Add(value)
        End While
        ' Any procedure other than sp_executesql is refused with an error, whereas SQL Server runs
        ' it. For sp_executesql, the first unnamed value is the statement, and the named values
        ' are bound as its parameters.
        If Not procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Return ErrorResponse("Only sp_executesql is supported by this stand-in: " & procName, True)
        End If
        Return Execute(CStr(values(0)), named, True)
    End Function

    Private Function Execute(sql As String, parameters As Dictionary(Of String, Object), inRpc As Boolean) As Byte()
        Dim w As New TokenWriter()
        Try
            Dim affected = Run(sql, parameters, w, inRpc)
            If inRpc Then
                w.Raw(Done(&HFF, CUShort(If(affected >= 0, &H10, 0)), &HC5, Math.Max(0, affected)))
                w.Token(&H79, BitConverter.GetBytes(0), withLength:=False)
                w.Raw(Done(&HFE, 0, 0, 0))
            Else
                w.Raw(Done(&HFD, CUShort(If(affected >= 0, &H10, 0)), &HC5, Math.Max(0, affected)))
            End If
            Return w.ToArray()
        Catch ex As Exception
            Return ErrorResponse(ex.Message, inRpc)
        End Try
    End Function

    ''' <summary>Runs one batch; result sets go to the writer. Returns the rows changed, -1 when none.</summary>
    Private Function Run(sql As String, parameters As Dictionary(Of String, Object), w As TokenWriter, inRpc As Boolean) As Integer
        Dim conditional = SqlTranslator.SplitIfExists(sql)
        If conditional IsNot Nothing Then
            Dim exists = CLng(Scalar("SELECT EXISTS " & conditional.Item1, parameters)) <> 0
            Return Run(If(exists Xor conditional.Item4, conditional.Item2, conditional.Item3), parameters, w, inRpc)
        End If
        Using cmd = _db.CreateCommand()
            cmd.Transaction = _tx
            cmd.CommandText = SqlTranslator.Translate(sql)
            Bind(cmd, parameters)
            Using reader = cmd.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then WriteResultSet(reader, w, inRpc)
                Loop While reader.NextResult()
                Return reader.RecordsAffected
            End Using
        End Using
    End Function

    Private Function Scalar(sql As String, parameters As Dictionary(Of String, Object)) As Object
        Using cmd = _db.CreateCommand()
            cmd.Transaction = _tx
            cmd.CommandText = SqlTranslator.Translate(sql)
            Bind(cmd, parameters)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Sub Bind(cmd As SqliteCommand, parameters As Dictionary(Of String, Object))
        For Each p In parameters
            Dim name = If(p.Key.StartsWith("@"), p.Key, "@" & p.Key)
            If cmd.CommandText.IndexOf(name, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
            cmd.Parameters.AddWithValue(name, TdsValues.ToSqlite(p.Value))
        Next
    End Sub

    Private Shared Sub WriteResultSet(reader As SqliteDataReader, w As TokenWriter, inRpc As Boolean)
        ' Table columns keep their declared type; expressions (no base column) get theirs from
        ' the values. The schema is read before the rows.
        Dim schema = reader.GetSchemaTable()
        Dim declaredTypes As New List(Of String)
        Dim identity As New List(Of Boolean)
        For Each info As DataRow In schema.Rows
            Dim isColumn = Not IsDBNull(info("BaseColumnName"))
            declaredTypes.Add(If(isColumn, Convert.ToString(info("DataTypeName")), ""))
            identity.Add(isColumn AndAlso Not IsDBNull(info("IsAutoIncrement")) AndAlso CBool(info("IsAutoIncrement")))
        Next
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            rows.Add(row)
        End While
        Dim columns As New List(Of TdsColumn)
        For i = 0 To reader.FieldCount - 1
            columns.Add(TdsColumn.For(reader.GetName(i), declaredTypes(i), rows.Select(Function(r) r(i)), identity(i), declaredTypes(i).Length > 0))
        Next
        Dim meta As New List(Of Byte)(BitConverter.GetBytes(CUShort(columns.Count)))
        For Each c In columns
            meta.AddRange(c.Metadata())
        Next
        w.Raw(&H81)
        w.Raw(meta.ToArray())
        For Each r In rows
            w.Raw(&HD1)
            For i = 0 To columns.Count - 1
                w.Raw(columns(i).Encode(r(i)))
            Next
        Next
        w.Raw(Done(CByte(If(inRpc, &HFF, &HFD)), &H11, &HC1, rows.Count))
    End Sub

    Private Function ErrorResponse(message As String, inRpc As Boolean) As Byte()
        Dim w As New TokenWriter()
        Dim body As New List(Of Byte)
        ' Every failure is reported as error number 50000, state 1, class 16, carrying the SQLite
        ' message. SQL Server sends the number and severity of the actual error.
        body.AddRange(BitConverter.GetBytes(50000))
        body.Add(1) : body.Add(16)
        Dim text = If(message, "error")
        body.AddRange(BitConverter.GetBytes(CUShort(text.Length)))
        body.AddRange(Encoding.Unicode.GetBytes(text))
        body.AddRange(BVarChar("MiniCAD"))
        body.AddRange(BVarChar(""))
        body.AddRange(BitConverter.GetBytes(1))
        w.Token(&HAA, body.ToArray())
        If inRpc Then
            w.Raw(Done(&HFF, 2, 0, 0))
            w.Raw(Done(&HFE, 2, 0, 0))
        Else
            w.Raw(Done(&HFD, 2, 0, 0))
        End If
        Return w.ToArray()
    End Function

#End Region

    Friend Shared Function Done(token As Byte, status As UShort, curCmd As UShort, rowCount As Long) As Byte()
        Dim b As New List(Of Byte) From {token}
        b.AddRange(BitConverter.GetBytes(status))
        b.AddRange(BitConverter.GetBytes(curCmd))
        b.AddRange(BitConverter.GetBytes(rowCount))
        Return b.ToArray()
    End Function

    Friend Shared Function BVarChar(s As String) As Byte()
        Dim b As New List(Of Byte) From {CByte(s.Length)}
        b.AddRange(Encoding.Unicode.GetBytes(s))
        Return b.ToArray()
    End Function

    Private Shared Function BVarByte(data As Byte()) As Byte()
        Dim b As New List(Of Byte) From {CByte(data.Length)}
        b.AddRange(data)
        Return b.ToArray()
    End Function

End Class

''' <summary>Builds a response: tokens with their length prefix, or raw bytes.</summary>
Friend Class TokenWriter
    Private ReadOnly _ms As New MemoryStream()

    Public Sub Raw(ParamArray bytes As Byte())
        _ms.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Token(type As Byte, body As Byte(), Optional withLength As Boolean = True)
        Raw(type)
        If withLength Then Raw(BitConverter.GetBytes(CUShort(body.Length)))
        Raw(body)
    End Sub

    Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        Dim body As New List(Of Byte) From {type}
        body.AddRange(newValue)
        body.AddRange(oldValue)
        Token(&HE3, body.ToArray())
    End Sub

    Public Function ToArray() As Byte()
        Return _ms.ToArray()
    End Function
End Class
