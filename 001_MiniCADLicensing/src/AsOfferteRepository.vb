' Data access for the Famiglie folder tree and the Articoli table over an already-open
' SqlConnection. Each call runs its own parameterized commands and opens no transaction. The
' folder methods load the whole Famiglie table and rebuild the hierarchy in memory from the Father
' links; the "[ EXTRAS ]" root has Idx -1 and is never a row in the table. InsertArticolo either
' builds a fresh row from only the non-blank values or copies an existing row and overrides a few
' columns.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient

Public Module AsOfferteRepository

    Public Const ExtraRootName As String = "EXTRA"

    Public Function GetOrCreateExtraRootIdx(conn As SqlConnection) As Integer
        Return -1
    End Function

    ''' <summary>
    ''' The OUTPUT INSERTED.Idx clause makes ExecuteScalar return the key the database generated for
    ''' the new row.
    ''' </summary>
    Public Function InsertFamiglia(conn As SqlConnection, father As Integer, nome As String) As Integer
        Using cmd As New SqlCommand("INSERT INTO Famiglie (Father, Italiano) OUTPUT INSERTED.Idx VALUES (@f, @n)", conn)
            cmd.Parameters.AddWithValue("@f", father)
            cmd.Parameters.AddWithValue("@n", nome)
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    Public Sub UpdateFamigliaNome(conn As SqlConnection, idx As Integer, nome As String)
        Using cmd As New SqlCommand("UPDATE Famiglie SET Italiano = @n WHERE Idx = @idx", conn)
            cmd.Parameters.AddWithValue("@n", nome)
            cmd.Parameters.AddWithValue("@idx", idx)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' One command and one Int parameter serve the whole loop, with one DELETE per id. A repeated
    ''' id, or one with no row, deletes nothing. If one statement fails, the earlier deletes stay in
    ''' place.
    ''' </summary>
    Public Sub DeleteFamiglie(conn As SqlConnection, ids As IEnumerable(Of Integer))
        Using cmd As New SqlCommand("DELETE FROM Famiglie WHERE Idx = @idx", conn)
            Dim prm As SqlParameter = cmd.Parameters.Add("@idx", SqlDbType.Int)
            For Each id As Integer In ids
                prm.Value = id
                cmd.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A folderIdx of zero or less means the root, so the result is just "EXTRA". For a real
    ''' folder, the result is the names from the top ancestor down to the folder, joined by
    ''' backslashes, with no "EXTRA" prefix. For example, rows 5 (Father -1, "Forni") and 9 (Father
    ''' 5, "Elettrici") give "Forni\Elettrici" for 9.
    ''' </summary>
    Public Function GetExtraFolderPath(conn As SqlConnection, folderIdx As Integer) As String
        If folderIdx <= 0 Then
            Return ExtraRootName
        End If

        Dim map As New Dictionary(Of Integer, FamigliaRow)()

        Using cmd As New SqlCommand(
                "SELECT Idx, COALESCE(Father, 0) AS Father, COALESCE(Italiano, '') AS Italiano " &
                "FROM Famiglie",
                conn)
            Using rdr As SqlDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    Dim idx As Integer = CInt(rdr("Idx"))
                    ' Assigning through the indexer, rather than calling Add, means a repeated Idx
                    ' replaces the earlier row instead of throwing.
                    map(idx) = New FamigliaRow() With {
                        .Idx = idx,
                        .Father = CInt(rdr("Father")),
                        .Nome = rdr("Italiano").ToString().Trim()
                    }
                End While
            End Using
        End Using

        Dim parts As New List(Of String)()
        Dim current As Integer = folderIdx
        Dim safe As Integer = 0
        ' The walk stops at a Father of 0 (the coalesced NULL), at any parent missing from the map
        ' (such as -1), or after 1000 steps, so a cycle in the Father links cannot loop forever.
        While current <> 0 AndAlso map.ContainsKey(current) AndAlso safe < 1000
            Dim row As FamigliaRow = map(current)
            ' Inserting at the front while climbing toward the root leaves the list in top-down
            ' order.
            parts.Insert(0, row.Nome)
            current = row.Father
            safe += 1
        End While

        Return String.Join("\", parts)
    End Function

    Public Function GetExtraFolders(conn As SqlConnection) As List(Of ExtraFolder)
        Dim all As New List(Of FamigliaRow)()
        Using cmd As New SqlCommand(
                "SELECT Idx, COALESCE(Father, 0) AS Father, COALESCE(Italiano, '') AS Italiano " &
                "FROM Famiglie",
                conn)
            Using rdr As SqlDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    all.Add(New FamigliaRow() With {
                        .Idx = CInt(rdr("Idx")),
                        .Father = CInt(rdr("Father")),
                        .Nome = rdr("Italiano").ToString().Trim()
                    })
                End While
            End Using
        End Using

        Dim result As New List(Of ExtraFolder)()
        ' The synthetic root comes first. Only rows whose Father is exactly -1 hang under it, so
        ' rows with a NULL or 0 Father never appear in this list.
        result.Add(New ExtraFolder() With {.Idx = -1, .Display = "[ EXTRAS ]"})
        AppendChildFolders(all, -1, 1, result)
        Return result
    End Function

    ''' <summary>
    ''' A depth-first walk that lists each folder straight before its own subtree. Siblings are
    ''' sorted by name, and each level adds four spaces of indent: depth 1 gives 4 spaces, depth 2
    ''' gives 8.
    ''' </summary>
    Private Sub AppendChildFolders(all As List(Of FamigliaRow), parentIdx As Integer, depth As Integer,
                                   result As List(Of ExtraFolder))
        Dim children As List(Of FamigliaRow) =
            (From f In all
             Where f.Father = parentIdx
             Order By f.Nome
             Select f).ToList()

        For Each child In children
            result.Add(New ExtraFolder() With {.Idx = child.Idx, .Display = New String(" "c, depth * 4) & child.Nome})
            AppendChildFolders(all, child.Idx, depth + 1, result)
        Next
    End Sub


    ''' <summary>
    ''' With sourceIdx of zero or less, a new row is built from the given values. Otherwise the
    ''' source row is copied and only Father, plus Modello and AcadBlk2D when they are non-blank,
    ''' are replaced; extra is ignored on that path. The new Idx is returned.
    ''' </summary>
    Public Function InsertArticolo(conn As SqlConnection, father As Integer, modello As String,
                                   sourceIdx As Integer,
                                   Optional acadBlk2D As String = Nothing,
                                   Optional extra As ExtraArticoloData = Nothing) As Integer
        Dim hasBlk As Boolean = Not String.IsNullOrWhiteSpace(acadBlk2D)

        ' Father is always written. Modello goes in as DBNull when blank. Every other column is
        ' added only when it has a usable value, so omitted columns keep their database defaults.
        If sourceIdx <= 0 Then
            Dim colNames As New List(Of String) From {"Father", "Modello"}
            Dim valNames As New List(Of String) From {"@f", "@m"}
            Dim params As New List(Of SqlParameter) From {
                New SqlParameter("@f", father),
                New SqlParameter("@m", DbValue(modello))
            }

            If hasBlk Then
                colNames.Add("AcadBlk2D") : valNames.Add("@b")
                params.Add(New SqlParameter("@b", acadBlk2D))
            End If

            If extra IsNot Nothing Then
                AddTextCol(colNames, valNames, params, "db_Italiano", "@dbit", extra.DbItaliano)
                AddTextCol(colNames, valNames, params, "Marca", "@marca", extra.Marca)
                AddTextCol(colNames, valNames, params, "Fornitore", "@forn", extra.Fornitore)
                AddTextCol(colNames, valNames, params, "Immagine", "@img", extra.Immagine)
                AddTextCol(colNames, valNames, params, "Alimentazione_Italiano", "@alim", extra.Alimentazione)
                AddNumCol(colNames, valNames, params, "Peso", "@peso", extra.Peso)
                AddNumCol(colNames, valNames, params, "KCal", "@kcal", extra.KCal)
                AddNumCol(colNames, valNames, params, "KWatt", "@kwatt", extra.KWatt)
                AddNumCol(colNames, valNames, params, "Larghezza", "@larg", extra.Larghezza)
                AddNumCol(colNames, valNames, params, "Profondità", "@prof", extra.Profondita)
                AddNumCol(colNames, valNames, params, "Altezza", "@alt", extra.Altezza)

                ' Only the three listini L01, L02 and L03, matched case-insensitively after
                ' trimming, get modello copied into their matching "_Codice" column. Any other
                ' Listino value adds nothing.
                Dim lstUpper As String = (If(extra.Listino, "")).Trim().ToUpperInvariant()
                If lstUpper = "L01" OrElse lstUpper = "L02" OrElse lstUpper = "L03" Then
                    If Not String.IsNullOrWhiteSpace(modello) Then
                        AddTextCol(colNames, valNames, params, lstUpper & "_Codice", "@lstcod", modello)
                    End If
                End If
            End If

            ' Each column name is wrapped in brackets so that names such as "Profondità" are valid
            ' in the SQL text. The value placeholders stay parameters.
            Dim colList As String = String.Join(", ",
                                                colNames.Select(Function(c)
                                                                    Return "[" & c & "]"
                                                                End Function))
            Using cmd As New SqlCommand(
                    "INSERT INTO Articoli (" & colList & ") " &
                    "OUTPUT INSERTED.Idx VALUES (" & String.Join(", ", valNames) & ")",
                    conn)
                cmd.Parameters.AddRange(params.ToArray())
                Return CInt(cmd.ExecuteScalar())
            End Using
        End If

        Dim cols As New List(Of String)()
        Using cmd As New SqlCommand("SELECT * FROM Articoli WHERE Idx = @s", conn)
            cmd.Parameters.AddWithValue("@s", sourceIdx)
            ' SchemaOnly returns column metadata without any rows, so this works even when
            ' sourceIdx matches nothing. KeyInfo is what fills in IsAutoIncrement and IsReadOnly
            ' for the filter below.
            Using rdr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.SchemaOnly Or CommandBehavior.KeyInfo)
                Dim t As DataTable = rdr.GetSchemaTable()
                If t IsNot Nothing Then
                    For i As Integer = 0 To t.Rows.Count - 1
                        Dim r As DataRow = t.Rows(i)
                        ' Identity and read-only columns are left out because they cannot be
                        ' listed in the INSERT column list.
                        If Not IsTrue(r, "IsAutoIncrement") AndAlso Not IsTrue(r, "IsReadOnly") Then
                            cols.Add(r("ColumnName").ToString())
                        End If
                    Next
                End If
            End Using
        End Using

        If cols.Count = 0 Then
            Throw New InvalidOperationException("Impossibile leggere lo schema della tabella Articoli.")
        End If

        Dim quoted As New List(Of String)()
        Dim vals As New List(Of String)()
        For Each col As String In cols
            quoted.Add("[" & col & "]")
            ' A column that is not overridden selects itself by its bracketed name, which copies
            ' the source row's value unchanged.
            If String.Equals(col, "Father", StringComparison.OrdinalIgnoreCase) Then
                vals.Add("@father")
            ElseIf String.Equals(col, "Modello", StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(modello) Then
                vals.Add("@modello")
            ElseIf String.Equals(col, "AcadBlk2D", StringComparison.OrdinalIgnoreCase) AndAlso hasBlk Then
                vals.Add("@b")
            Else
                vals.Add("[" & col & "]")
            End If
        Next

        ' INSERT … SELECT copies the row in one statement. If no row has Idx @src, nothing is
        ' inserted, ExecuteScalar yields Nothing, and CInt turns that into 0.
        Dim sql As String =
            "INSERT INTO Articoli (" & String.Join(", ", quoted) & ") " &
            "OUTPUT INSERTED.Idx " &
            "SELECT " & String.Join(", ", vals) & " " &
            "FROM Articoli WHERE Idx = @src"

        Using cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@father", father)
            ' These parameters are added under the same conditions that put their placeholders
            ' into vals, so every name in the SQL has a value.
            If Not String.IsNullOrWhiteSpace(modello) Then
                cmd.Parameters.AddWithValue("@modello", modello)
            End If
            If hasBlk Then cmd.Parameters.AddWithValue("@b", acadBlk2D)
            cmd.Parameters.AddWithValue("@src", sourceIdx)
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Gives False when the schema table lacks the column or holds NULL for it, because not every
    ''' provider fills every schema column.
    ''' </summary>
    Private Function IsTrue(row As DataRow, columnName As String) As Boolean
        If Not row.Table.Columns.Contains(columnName) Then Return False
        Dim v As Object = row(columnName)
        Return v IsNot Nothing AndAlso Not Convert.IsDBNull(v) AndAlso CBool(v)
    End Function

    ''' <summary>
    ''' Blank or whitespace-only text is stored as NULL instead of an empty string.
    ''' </summary>
    Private Function DbValue(s As String) As Object
        If String.IsNullOrWhiteSpace(s) Then Return DBNull.Value
        Return s
    End Function

    ''' <summary>
    ''' Blank values add no column at all. Non-blank values are stored trimmed.
    ''' </summary>
    Private Sub AddTextCol(cols As List(Of String), vals As List(Of String), ps As List(Of SqlParameter),
                           colName As String, paramName As String, value As String)
        If Not String.IsNullOrWhiteSpace(value) Then
            cols.Add(colName) : vals.Add(paramName)
            ps.Add(New SqlParameter(paramName, value.Trim()))
        End If
    End Sub

    ''' <summary>
    ''' A comma is read as the decimal separator: "3,5" becomes 3.5, and "1,234" becomes 1.234, not
    ''' 1234. Text that still fails to parse, such as "1.234,5" (which becomes "1.234.5"), is
    ''' skipped silently, and the column is left out.
    ''' </summary>
    Private Sub AddNumCol(cols As List(Of String), vals As List(Of String), ps As List(Of SqlParameter),
                          colName As String, paramName As String, value As String)
        If String.IsNullOrWhiteSpace(value) Then Return
        Dim d As Double
        If Double.TryParse(value.Trim().Replace(","c, "."c),
                           Globalization.NumberStyles.Any,
                           Globalization.CultureInfo.InvariantCulture, d) Then
            cols.Add(colName) : vals.Add(paramName)
            ps.Add(New SqlParameter(paramName, d))
        End If
    End Sub

    ''' <summary>
    ''' One entry of the list GetExtraFolders returns. Display already holds the indentation, so it
    ''' can be shown as is.
    ''' </summary>
    Public Class ExtraFolder
        Public Property Idx As Integer
        Public Property Display As String = String.Empty
    End Class

    ''' <summary>
    ''' Optional article values, all held as raw text. InsertArticolo trims them, or parses them
    ''' into numbers, and skips those that are blank.
    ''' </summary>
    Public Class ExtraArticoloData
        Public Property DbItaliano As String = String.Empty
        Public Property Marca As String = String.Empty
        Public Property Fornitore As String = String.Empty
        Public Property Immagine As String = String.Empty
        Public Property Alimentazione As String = String.Empty
        Public Property Peso As String = String.Empty
        Public Property KCal As String = String.Empty
        Public Property KWatt As String = String.Empty
        Public Property Larghezza As String = String.Empty
        Public Property Profondita As String = String.Empty
        Public Property Altezza As String = String.Empty
        Public Property Listino As String = String.Empty

        ''' <summary>
        ''' True when any of the twelve properties has non-whitespace text, Listino included, even
        ''' though Listino alone writes a column only together with a non-blank modello.
        ''' </summary>
        Public Function HasAny() As Boolean
            Return Not String.IsNullOrWhiteSpace(DbItaliano) OrElse
                   Not String.IsNullOrWhiteSpace(Marca) OrElse
                   Not String.IsNullOrWhiteSpace(Fornitore) OrElse
                   Not String.IsNullOrWhiteSpace(Immagine) OrElse
                   Not String.IsNullOrWhiteSpace(Alimentazione) OrElse
                   Not String.IsNullOrWhiteSpace(Peso) OrElse
                   Not String.IsNullOrWhiteSpace(KCal) OrElse
                   Not String.IsNullOrWhiteSpace(KWatt) OrElse
                   Not String.IsNullOrWhiteSpace(Larghezza) OrElse
                   Not String.IsNullOrWhiteSpace(Profondita) OrElse
                   Not String.IsNullOrWhiteSpace(Altezza) OrElse
                   Not String.IsNullOrWhiteSpace(Listino)
        End Function
    End Class

    ''' <summary>
    ''' An in-memory copy of one Famiglie row. Father is 0 where the column is NULL, and Nome is the
    ''' trimmed Italiano text.
    ''' </summary>
    Private Class FamigliaRow
        Public Property Idx As Integer
        Public Property Father As Integer
        Public Property Nome As String = String.Empty
    End Class

End Module
