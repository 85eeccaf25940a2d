' Part of the SQL Server stand-in: turns the T-SQL that MiniCAD's own SQL uses into SQLite SQL
' (TOP n, OUTPUT INSERTED/DELETED, ISNULL, LEN, GETDATE, NEWID, SCOPE_IDENTITY, N'' literals,
' string concatenation with +, table hints, the SET options the client sends, INFORMATION_SCHEMA.COLUMNS, sys.tables,
' multi-column ALTER TABLE ADD, IDENTITY columns, case-insensitive text columns, IF EXISTS ... ELSE,
' the seat batch's DECLARE/SELECT @v =/IF ... BEGIN ... END, index names per table).
' Bracketed names such as [Offerte\Articoli] are valid SQLite as they are.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Friend Module SqlTranslator

    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Public Sub RegisterFunctions(db As SqliteConnection)
        db.CreateFunction("LEN", Function(s As String) If(s Is Nothing, CType(Nothing, Long?), CLng(s.TrimEnd(" "c).Length)))
        db.CreateFunction("GETDATE", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture))
        db.CreateFunction("NEWID", Function() Guid.NewGuid().ToString().ToUpperInvariant())
    End Sub

    Public Function Translate(sql As String) As String
        Dim s = TranslateVariables(sql)
        ' Index names are per table in SQL Server and per database in SQLite.
        s = Regex.Replace(s, "\bCREATE\s+(UNIQUE\s+)?INDEX\s+(\w+)\s+ON\s+\[((?:[^\]]|\]\])+)\]", "CREATE $1INDEX [$3_$2] ON [$3]", Opts)
        s = Regex.Replace(s, "\bSET\s+(NOCOUNT|FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", "", Opts)
        s = Regex.Replace(s, "\bWITH\s*\(\s*(NOLOCK|UPDLOCK|HOLDLOCK|ROWLOCK|READPAST|TABLOCK)(\s*,\s*(NOLOCK|UPDLOCK|HOLDLOCK|ROWLOCK|READPAST|TABLOCK))*\s*\)", "", Opts)
        s = Regex.Replace(s, "(?<![\w'])N'", "'")
        s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", Opts)
        s = Regex.Replace(s, "\bSCOPE_IDENTITY\s*\(\s*\)|@@IDENTITY", "last_insert_rowid()", Opts)
        s = Regex.Replace(s, "'\s*\+(?!\s*\d)", "' ||")
        s = Regex.Replace(s, "(?<![\d\s])\s*\+\s*'", " || '")
        s = Regex.Replace(s, "\bINFORMATION_SCHEMA\.COLUMNS\b",
                          "(SELECT m.name AS TABLE_NAME, p.name AS COLUMN_NAME, p.type AS DATA_TYPE FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table')", Opts)
        s = Regex.Replace(s, "\bsys\.tables\b", "(SELECT name FROM sqlite_master WHERE type = 'table')", Opts)
        s = Regex.Replace(s, "\b(int|bigint)\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?", "INTEGER PRIMARY KEY AUTOINCREMENT", Opts)
        s = Regex.Replace(s, "\b(n?varchar|varbinary)\s*\(\s*max\s*\)", "$1", Opts)
        If Regex.IsMatch(s, "^\s*CREATE\s+TABLE", Opts) Then
            s = Regex.Replace(s, "\b(n?varchar|n?char|ntext|text)(\s*\(\s*\d+\s*\))?", "$0 COLLATE NOCASE", Opts)
        End If
        s = SplitAlterAdd(s)
        s = MoveToEnd(s, "\bOUTPUT\s+((?:INSERTED|DELETED)\.\[?\w+\]?(?:\s*,\s*(?:INSERTED|DELETED)\.\[?\w+\]?)*)\s*",
                      Function(m) " RETURNING " & Regex.Replace(m.Groups(1).Value, "(INSERTED|DELETED)\.", "", Opts))
        s = MoveToEnd(s, "(?<=\bSELECT\s+(DISTINCT\s+)?)TOP\s*\(?\s*(\d+|@\w+)\s*\)?\s*",
                      Function(m) " LIMIT " & m.Groups(2).Value)
        Return s
    End Function

    ''' <summary>
    ''' A batch with DECLARE @v keeps its variables in a temporary table: "SELECT @v = expr ..."
    ''' stores a value, @v reads it, and "IF cond BEGIN INSERT ... VALUES (...); END" becomes
    ''' "INSERT ... SELECT ... WHERE cond". BEGIN/COMMIT TRANSACTION are SQLite as they are.
    ''' </summary>
    Private Function TranslateVariables(s As String) As String
        Const DeclarePattern = "\bDECLARE\s+@(\w+)\s+\w+(\s*\([^)]*\))?\s*;"
        Dim names = Regex.Matches(s, DeclarePattern, Opts).Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
        If names.Count = 0 Then Return s
        s = Regex.Replace(s, "\bIF\s+(.+?)\s+BEGIN\s+(INSERT\s+INTO\s+.+?\))\s*VALUES\s*\((.*?)\)\s*;\s*END\b", "$2 SELECT $3 WHERE $1;", Opts)
        s = Regex.Replace(s, DeclarePattern, "CREATE TEMP TABLE IF NOT EXISTS __vars (name TEXT PRIMARY KEY, value);", Opts)
        s = Regex.Replace(s, "\bSELECT\s+@(\w+)\s*=\s*", "INSERT OR REPLACE INTO __vars SELECT '$1', ", Opts)
        For Each name In names
            s = Regex.Replace(s, "@" & name & "\b", "(SELECT value FROM __vars WHERE name = '" & name & "')", Opts)
        Next
        Return s
    End Function

    ''' <summary>
    ''' Removes each match and puts <paramref name="clause"/> at the end of the statement it belongs
    ''' to: before the closing parenthesis of a subquery, or before ";" or the end of the batch.
    ''' </summary>
    Private Function MoveToEnd(s As String, pattern As String, clause As Func(Of Match, String)) As String
        Do
            Dim m = Regex.Match(s, pattern, Opts)
            If Not m.Success Then Return s
            Dim endPos = StatementEnd(s, m.Index + m.Length)
            Dim tail = clause(m)
            s = s.Substring(0, endPos).TrimEnd() & tail & s.Substring(endPos)
            s = s.Remove(m.Index, m.Length).Insert(m.Index, If(m.Value.EndsWith(" "), "", " "))
        Loop
    End Function

    Private Function StatementEnd(s As String, from As Integer) As Integer
        Dim depth = 0
        Dim inString = False
        For i = from To s.Length - 1
            Dim c = s(i)
            If inString Then
                If c = "'"c Then inString = False
            ElseIf c = "'"c Then
                inString = True
            ElseIf c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                If depth = 0 Then Return i
                depth -= 1
            ElseIf c = ";"c AndAlso depth = 0 Then
                Return i
            End If
        Next
        Return s.Length
    End Function

    ''' <summary>SQLite adds one column per ALTER TABLE.</summary>
    Private Function SplitAlterAdd(s As String) As String
        Dim m = Regex.Match(s, "^\s*ALTER\s+TABLE\s+(\[[^\]]+\]|\S+)\s+ADD\s+(.+?);?\s*$", Opts)
        If Not m.Success Then Return s
        Dim columns = SplitTopLevel(m.Groups(2).Value, ","c)
        Return String.Join("; ", columns.Select(Function(c) "ALTER TABLE " & m.Groups(1).Value & " ADD COLUMN " & c.Trim()))
    End Function

    Private Function SplitTopLevel(s As String, separator As Char) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth = 0, start = 0
        For i = 0 To s.Length - 1
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then depth -= 1
            If s(i) = separator AndAlso depth = 0 Then parts.Add(s.Substring(start, i - start)) : start = i + 1
        Next
        parts.Add(s.Substring(start))
        Return parts
    End Function

    ''' <summary>
    ''' "IF [NOT] EXISTS (query) statement ELSE statement": the parenthesised query, the two
    ''' statements and whether the test is negated; Nothing for any other batch.
    ''' </summary>
    Public Function SplitIfExists(sql As String) As Tuple(Of String, String, String, Boolean)
        Dim m = Regex.Match(sql, "^\s*IF\s+(NOT\s+)?EXISTS\s*\(", Opts)
        If Not m.Success Then Return Nothing
        Dim open = m.Index + m.Length - 1
        Dim close = StatementEnd(sql, open + 1)
        Dim condition = sql.Substring(open, close - open + 1)
        Dim rest = sql.Substring(close + 1)
        Dim e = Regex.Match(rest, "\bELSE\b", Opts)
        Dim thenPart = If(e.Success, rest.Substring(0, e.Index), rest)
        Dim elsePart = If(e.Success, rest.Substring(e.Index + e.Length), "SELECT 1 WHERE 0")
        Return Tuple.Create(condition, thenPart, elsePart, m.Groups(1).Success)
    End Function

End Module
