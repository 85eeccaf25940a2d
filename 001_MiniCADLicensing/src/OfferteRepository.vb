' Reads and writes the offer tree kept in SQL Server. Each node is a row in [Offerte], and its Idx
' is reused as the key of a matching detail row in the folders, chapters or articles table. So
' each insert first calls InsertNode and then writes the detail row with the returned Idx, and
' each delete removes the detail row before the master row. Offers own chapters and chapters own
' articles through Father, and the read queries join on that column and sort by Sequenza. Write
' methods run on the caller's connection and usually its transaction, so a multi-step change
' commits or rolls back as one unit. Two caches keyed by connection string record whether the
' optional lavorazioni price columns exist, and the SQL adds or drops those columns to match.
Imports System.Data.SqlClient

''' <summary>
''' Static helpers for the Offerte database tree.
'''
''' Tree model: [Offerte] holds the tree nodes.
'''   parts    → nodes with Type = 1 in [Offerte]
'''   folders  → nodes with Type = 2 in [Offerte]; offer header stored in [Offerte\_Folders]
'''   chapters → nodes with Type = 4 in [Offerte]; detail stored in [Offerte\_Chapters]
'''   articles → nodes with Type = 8 in [Offerte]; detail stored in [Offerte\Articoli]
'''
''' The caller passes the open connection and, where needed, an open transaction.
''' </summary>
Public Module OfferteRepository

    ''' <summary>Table names. Bracketed because of backslashes.</summary>
    Public Const MasterTable As String = "[Offerte]"
    Public Const PartsTable As String = "[Offerte\_Parts]"
    Public Const FoldersTable As String = "[Offerte\_Folders]"
    Public Const ChaptersTable As String = "[Offerte\_Chapters]"
    ''' <summary>
    ''' ArticoliTable is Offerte\Articoli, with no underscore unlike the other detail tables. The
    ''' metadata checks strip its brackets to compare it with INFORMATION_SCHEMA.TABLE_NAME.
    ''' </summary>
    Public Const ArticoliTable As String = "[Offerte\Articoli]"

    ''' <summary>Node-type codes (stored in [Offerte].Type).</summary>
    Public Const PartType As Short = 1
    ''' <summary>
    ''' These codes are the values InsertNode writes to [Offerte].Type and the values the part and
    ''' folder queries filter on. Each is a distinct single bit (1, 2, 4, 8), and all are passed as
    ''' Short.
    ''' </summary>
    Public Const FolderType As Short = 2
    Public Const ChapterType As Short = 4
    Public Const ArticoloType As Short = 8

    Public Const AliRootFather As Integer = -1

    ' ── Header info for new offer ──

    Public Class OfferHeaderInfo
        ''' <summary>
        ''' Every property defaults to empty text, so InsertOffer writes blanks instead of NULL for
        ''' any field the caller leaves unset. A property explicitly set to Nothing is also turned
        ''' into an empty string there.
        ''' </summary>
        Public Property RagioneSociale As String = ""
        Public Property Indirizzo As String = ""
        Public Property CAP As String = ""
        Public Property Localita As String = ""
        Public Property Provincia As String = ""
        Public Property Nazione As String = ""
        Public Property Tel1 As String = ""
        Public Property Tel2 As String = ""
        Public Property Email As String = ""
        Public Property PartitaIVA As String = ""
        Public Property CodiceFiscale As String = ""
        Public Property Listino As String = "L01"
        Public Property Descrizione As String = ""  ' Oggetto nuova offerta
    End Class

    ' ── PARTS ──────────────────────────────────────────────────────────────

    Public Class OffertaPart
        ''' <summary>
        ''' Father reads as 0 when the stored value is NULL, because GetParts coalesces it. Nome is
        ''' trimmed and becomes empty when NULL.
        ''' </summary>
        Public Property Idx As Integer
        Public Property Father As Integer
        Public Property Nome As String = String.Empty
    End Class

    ' ── FOLDERS ────────────────────────────────────────────────────────────

    Public Class OffertaFolder
        ''' <summary>
        ''' Filled the same way as OffertaPart: a NULL Father reads as 0 and Nome is trimmed.
        ''' </summary>
        Public Property Idx As Integer
        Public Property Father As Integer
        Public Property Nome As String = String.Empty
    End Class

    ''' <summary>[Offerte]: parts (Type=PartType).</summary>
    Public Function GetParts(conn As SqlConnection) As List(Of OffertaPart)
        ' Returns every node of type PartType, or an empty list, never Nothing. Sorting uses the
        ' raw stored Nome, so leading spaces affect order even though the returned names are
        ' trimmed.
        Dim result As New List(Of OffertaPart)()
        Using cmd As New SqlCommand(
            "SELECT Idx, COALESCE(Father, 0) AS Father, COALESCE(Nome, '') AS Nome " &
            "FROM [Offerte] WHERE Type = @t ORDER BY Nome", conn)
            cmd.Parameters.AddWithValue("@t", PartType)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    result.Add(New OffertaPart() With {
                        .Idx = CInt(rdr("Idx")),
                        .Father = CInt(rdr("Father")),
                        .Nome = rdr("Nome").ToString().Trim()
                    })
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>[Offerte]: folders (Type=FolderType), skipping those flagged as deleted in [Offerte\_Folders].</summary>
    Public Function GetFolders(conn As SqlConnection) As List(Of OffertaFolder)
        ' A folder is left out only when its [Offerte\_Folders] row exists with Deleted = 1. A
        ' folder node with no detail row, or with Deleted NULL or 0, is still returned.
        Dim result As New List(Of OffertaFolder)()
        Using cmd As New SqlCommand(
            "SELECT Idx, COALESCE(Father, 0) AS Father, COALESCE(Nome, '') AS Nome " &
            "FROM [Offerte] o " &
            "WHERE Type = @t AND NOT EXISTS (SELECT 1 FROM [Offerte\_Folders] f WHERE f.Idx = o.Idx AND f.Deleted = 1) " &
            "ORDER BY Nome", conn)
            cmd.Parameters.AddWithValue("@t", FolderType)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    result.Add(New OffertaFolder() With {
                        .Idx = CInt(rdr("Idx")),
                        .Father = CInt(rdr("Father")),
                        .Nome = rdr("Nome").ToString().Trim()
                    })
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Insert a row into [Offerte] (master table) and return the new Idx.
    ''' The caller passes the transaction, because the insert is multi-step
    ''' (master + detail table).
    ''' </summary>
    Private Function InsertNode(conn As SqlConnection,
                                 tx As SqlTransaction,
                                 father As Integer,
                                 nodeType As Short,
                                 refTab As String,
                                 nome As String) As Integer
        ' Idx is not supplied, so the database generates it and OUTPUT INSERTED.Idx returns it in
        ' the same statement. Callers reuse that value as the key of the detail row, which is what
        ' pairs master and detail. A null nome is stored as empty text.
        Dim newIdx As Integer
        Using cmd As New SqlCommand(
            "INSERT INTO [Offerte] (Father, Type, RefTab, Nome) " &
            "OUTPUT INSERTED.Idx " &
            "VALUES (@f, @t, @rt, @n)", conn, tx)
            cmd.Parameters.AddWithValue("@f", father)
            cmd.Parameters.AddWithValue("@t", nodeType)
            cmd.Parameters.AddWithValue("@rt", refTab)
            cmd.Parameters.AddWithValue("@n", If(nome, ""))
            newIdx = CInt(cmd.ExecuteScalar())
        End Using
        Return newIdx
    End Function

    ''' <summary>
    ''' Insert a new OFFER folder [Offerte\_Folders] row under a given father.
    ''' Returns the new Idx. Caller owns the transaction.
    ''' header supplies client/project info; nome is Offerta ID (displayed in tree).
    ''' </summary>
    Public Function InsertOffer(conn As SqlConnection,
                                 tx As SqlTransaction,
                                 father As Integer,
                                 nome As String,
                                 Optional header As OfferHeaderInfo = Nothing) As Integer
        ' The master node is written first because the folder row needs its generated Idx. Both
        ' commands run on tx, so the caller can roll back the node if the second insert fails.
        Dim offerIdx = InsertNode(conn, tx, father, FolderType, "_Folders", nome)

        ' Listino falls back to L01 both when no header is given and when its value is blank, e.g.
        ' Listino = "  " is stored as L01.
        Dim listino = If(header IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(header.Listino),
                         header.Listino, "L01")
        Using cmd As New SqlCommand(
            "INSERT INTO [Offerte\_Folders] " &
            "(Idx, Father, Offerta, [Data offerta], " &
            " [Ragione sociale], Indirizzo, CAP, Località, Provincia, Nazione, " &
            " Tel_1, Tel_2, [E-Mail], [Partita IVA], [Codice fiscale], Descrizione, " &
            " Listino, Valuta, [Nazione Valuta], [Tasso di cambio], " &
            " Sconto01, Sconto02, Sconto03) " &
            "VALUES (@idx, @f, @o, @d, " &
            " @rs, @ind, @cap, @loc, @prov, @naz, " &
            " @tel1, @tel2, @email, @piva, @cf, @descr, " &
            " @listino, @valuta, @nazval, @cambio, " &
            " @sc1, @sc2, @sc3)", conn, tx)
            ' Idx repeats the master node's Idx and Father repeats its parent, so the folder row
            ' mirrors its tree node.
            cmd.Parameters.AddWithValue("@idx", offerIdx)
            cmd.Parameters.AddWithValue("@f", father)
            ' Offerta stores the same text as the node's Nome, and the offer date is today's date
            ' at insert time.
            cmd.Parameters.AddWithValue("@o", If(nome, ""))
            cmd.Parameters.AddWithValue("@d", Date.Today)
            ' Header fields
            cmd.Parameters.AddWithValue("@rs", If(header?.RagioneSociale, ""))
            ' These header parameters use header?.X, which gives Nothing when header is Nothing;
            ' If(..., "") then stores an empty string, so a missing header produces blank client
            ' fields rather than NULLs.
            cmd.Parameters.AddWithValue("@ind", If(header?.Indirizzo, ""))
            cmd.Parameters.AddWithValue("@cap", If(header?.CAP, ""))
            cmd.Parameters.AddWithValue("@loc", If(header?.Localita, ""))
            cmd.Parameters.AddWithValue("@prov", If(header?.Provincia, ""))
            cmd.Parameters.AddWithValue("@naz", If(header?.Nazione, ""))
            cmd.Parameters.AddWithValue("@tel1", If(header?.Tel1, ""))
            cmd.Parameters.AddWithValue("@tel2", If(header?.Tel2, ""))
            cmd.Parameters.AddWithValue("@email", If(header?.Email, ""))
            cmd.Parameters.AddWithValue("@piva", If(header?.PartitaIVA, ""))
            cmd.Parameters.AddWithValue("@cf", If(header?.CodiceFiscale, ""))
            cmd.Parameters.AddWithValue("@descr", If(header?.Descrizione, ""))
            cmd.Parameters.AddWithValue("@listino", listino)
            ' New offers start in € with currency area Europa, an exchange rate of 1 and three
            ' zero discounts. 1.0F and 0.0F are Single, so AddWithValue sends them as real.
            cmd.Parameters.AddWithValue("@valuta", "€")
            cmd.Parameters.AddWithValue("@nazval", "Europa")
            cmd.Parameters.AddWithValue("@cambio", 1.0F)
            cmd.Parameters.AddWithValue("@sc1", 0.0F)
            cmd.Parameters.AddWithValue("@sc2", 0.0F)
            cmd.Parameters.AddWithValue("@sc3", 0.0F)
            cmd.ExecuteNonQuery()
        End Using

        Return offerIdx
    End Function

    ''' <summary>
    ''' Insert a new [Offerte\_Chapters] row under the new offer.
    ''' Returns the new chapter Idx.
    ''' </summary>
    Public Function InsertChapter(conn As SqlConnection,
                                   tx As SqlTransaction,
                                   offerIdx As Integer,
                                   nomeLocale As String,
                                   sequenza As Integer) As Integer
        ' The chapter's master node hangs under the offer. The same offerIdx is written to both
        ' Father and OffertaId of the chapter row.
        Dim chapIdx = InsertNode(conn, tx, offerIdx, ChapterType, "_Chapters", nomeLocale)

        Dim command = "INSERT INTO [Offerte\_Chapters] (" &
            "Idx, Father, Sequenza, db_Italiano, OffertaId, Stato) " &
            "VALUES (@idx, @f, @seq, @n, @offid, @stato)"

        Using cmd As New SqlCommand(command, conn, tx)
            cmd.Parameters.AddWithValue("@idx", chapIdx)
            cmd.Parameters.AddWithValue("@f", offerIdx)
            ' Sequenza is sent as Short with the upper end clamped, e.g. 40000 becomes 32767,
            ' while in-range values pass unchanged.
            cmd.Parameters.AddWithValue("@seq", CShort(Math.Min(sequenza, 32767)))
            ' db_Italiano holds the chapter name. UpdateChapterRow rewrites it together with
            ' [Offerte].Nome so the two stay equal.
            cmd.Parameters.AddWithValue("@n", If(nomeLocale, ""))
            cmd.Parameters.AddWithValue("@offid", offerIdx)
            cmd.Parameters.AddWithValue("@stato", True)
            cmd.ExecuteNonQuery()
        End Using

        Return chapIdx
    End Function

    ''' <summary>
    ''' Keyed by connection string and kept for the life of the process. Entries are never removed,
    ''' so the first cached result for a connection string is reused on every later call.
    ''' </summary>
    Private ReadOnly _hasPrezzoLavColumnsCache As New Dictionary(Of String, Boolean)()

    Private Function HasPrezzoConLavorazioniColumns(conn As SqlConnection, tx As SqlTransaction) As Boolean
        ' Connections opened with the same connection string share one answer. The cache is
        ' checked before any query, so the metadata round-trip happens once rather than on every
        ' insert or update.
        Dim connKey As String = conn.ConnectionString
        Dim cached As Boolean
        ' After a successful ALTER the method returns without caching, so the next call misses
        ' here, finds both columns through the same transaction and only then stores True.
        If _hasPrezzoLavColumnsCache.TryGetValue(connKey, cached) Then
            Return cached
        End If
        Dim result As Boolean = False
        Try
            Using metaCmd As New SqlCommand(
                        "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @t AND COLUMN_NAME IN (@c1, @c2)",
                        conn, tx)
                ' The count is 2 only when both columns exist; one of them alone counts as
                ' missing.
                metaCmd.Parameters.AddWithValue("@t", ArticoliTable.Trim("["c, "]"c))
                metaCmd.Parameters.AddWithValue("@c1", "PrezzoUnitConLavorazioni")
                metaCmd.Parameters.AddWithValue("@c2", "PrezzoTotConLavorazioni")
                result = (CInt(metaCmd.ExecuteScalar()) = 2)
            End Using
            ' The ALTER runs on the caller's transaction, so the new columns are visible to the
            ' INSERT or UPDATE that follows in that same transaction, and a rollback removes them
            ' again.
            If Not result Then
                ' Columns not found: attempt to add them (requires ALTER permission)
                Using alterCmd As New SqlCommand(
                            "ALTER TABLE [Offerte\Articoli] ADD PrezzoUnitConLavorazioni real NULL, PrezzoTotConLavorazioni real NULL",
                            conn, tx)
                    alterCmd.ExecuteNonQuery()
                End Using
                ' Not cached: the caller's transaction may still roll the ALTER back.
                Return True   ' assume added
            End If
        Catch
            ' Any exception, from the metadata query or the ALTER, ends here as False, which is
            ' then cached, and callers build their SQL without the two price columns.
            result = False
        End Try
        ' Cache the result per connection string for the session.
        _hasPrezzoLavColumnsCache(connKey) = result
        Return result
    End Function

    ''' <summary>
    ''' Insert a new article row under a chapter, copying its data from the
    ''' catalog article in [Articoli] that matches lookupModello.
    ''' Returns True when the Articoli lookup succeeded, False when the fallback
    ''' insert was used (article not found in catalog).
    ''' </summary>
    Public Function InsertArticolo(conn As SqlConnection,
                                    tx As SqlTransaction,
                                    fatherChapterIdx As Integer,
                                    sequenza As Integer,
                                    posizione As String,
                                    lookupModello As String,
                                    baseBlockName As String,
                                    quantita As Integer,
                                    ByRef newIdx As Integer) As Boolean
        ' The tree label is lookupModello when it has text, otherwise baseBlockName, e.g.
        ' lookupModello "" with baseBlockName "BLK_A" names the node BLK_A.
        Dim nameGuess = If(Not String.IsNullOrWhiteSpace(lookupModello), lookupModello, baseBlockName)
        ' The master node is inserted before the catalog lookup, so it exists whichever branch
        ' runs below, and newIdx is set even when the method returns False.
        Dim idx = InsertNode(conn, tx, fatherChapterIdx, ArticoloType, "Articoli", nameGuess)
        newIdx = idx

        Dim seq = CShort(Math.Min(sequenza, 32767))
        ' The check runs inside tx and may add the two columns; its answer decides whether the
        ' INSERT ... SELECT lists them.
        Dim hasLav = HasPrezzoConLavorazioniColumns(conn, tx)
        Dim prezzoSelect = If(hasLav,
            ", PrezzoUnitConLavorazioni, PrezzoTotConLavorazioni",
            String.Empty)
        ' With the columns present, the lavorazioni unit price starts as the catalog L01 unit
        ' price and the total as that price times the quantity, e.g. L01_PrezzoUnit 120 and
        ' quantita 3 store 120 and 360.
        Dim prezzoInsert = If(hasLav,
            ", L01_PrezzoUnit, L01_PrezzoUnit * @qta",
            String.Empty)
        ' INSERT ... SELECT copies the catalog columns from Articoli in one statement. TOP 1 caps
        ' it at one row when Modello repeats in the catalog, and with no match it inserts nothing.
        Dim selectCmd = "INSERT INTO [Offerte\Articoli] " &
            "(Idx, Father, Sequenza, Posizione, [Quantità], Modello, " &
            "db_Italiano, Marca, Fornitore, " &
            " Dimensioni, Peso, KCal, KWatt, Larghezza, [Profondità], Altezza, " &
            " Alimentazione_Italiano, Immagine, AcadBlk2D, AcadBlk3D, " &
            " L01_PrezzoUnit" & prezzoSelect & ") " &
            "SELECT TOP 1 @idx, @f, @seq, @pos, @qta, Modello, " &
            "db_Italiano, Marca, Fornitore, " &
            " Dimensioni, Peso, KCal, KWatt, Larghezza, [Profondità], Altezza, " &
            " Alimentazione_Italiano, Immagine, AcadBlk2D, AcadBlk3D, " &
            " L01_PrezzoUnit" & prezzoInsert & " " &
            "FROM Articoli WHERE Modello = @m"

        Dim insertCount As Integer
        Using cmd As New SqlCommand(selectCmd, conn, tx)
            cmd.Parameters.AddWithValue("@idx", idx)
            cmd.Parameters.AddWithValue("@f", fatherChapterIdx)
            cmd.Parameters.AddWithValue("@seq", seq)
            ' An empty or null posizione is stored as NULL here, while UpdateArticleRow stores an
            ' empty string for the same input.
            cmd.Parameters.AddWithValue("@pos", If(String.IsNullOrEmpty(posizione), CObj(DBNull.Value), posizione))
            ' The integer quantity is sent as Double, e.g. 3 becomes 3.0, and the same value feeds
            ' the total computed in the SELECT.
            cmd.Parameters.AddWithValue("@qta", CDbl(quantita))
            ' A null lookupModello is searched as "", so it matches only catalog rows whose
            ' Modello is empty text.
            cmd.Parameters.AddWithValue("@m", If(lookupModello, ""))
            ' The affected-row count is 1 on a catalog match and 0 otherwise, and that count picks
            ' the return path below.
            insertCount = cmd.ExecuteNonQuery()
        End Using

        If insertCount > 0 Then
            Return True
        End If

        ' Article not found in catalog: insert with at least the posizione and quantità.
        Using fbCmd As New SqlCommand(
                    "INSERT INTO [Offerte\Articoli] " &
                    "(Idx, Father, Sequenza, Posizione, [Quantità], Modello) " &
                    "VALUES (@idx, @f, @seq, @pos, @qta, @mb)", conn, tx)
            ' The fallback reuses the same Idx, so the master node inserted above gets a detail
            ' row in either case. Modello here is baseBlockName, not lookupModello, and no catalog
            ' columns or prices are filled.
            fbCmd.Parameters.AddWithValue("@idx", idx)
            fbCmd.Parameters.AddWithValue("@f", fatherChapterIdx)
            fbCmd.Parameters.AddWithValue("@seq", seq)
            fbCmd.Parameters.AddWithValue("@pos", If(String.IsNullOrEmpty(posizione), CObj(DBNull.Value), posizione))
            fbCmd.Parameters.AddWithValue("@qta", CDbl(quantita))
            fbCmd.Parameters.AddWithValue("@mb", If(baseBlockName, ""))
            fbCmd.ExecuteNonQuery()
        End Using
        Return False
    End Function

    ' ── INVENTARIO ──────────────────────────────────────────────────────────

    Public Class OfferArticleRow
        Public Property ArticoloIdx As Integer
        Public Property Locale As String = String.Empty
        Public Property Modello As String = String.Empty
        Public Property Posizione As String = String.Empty
        ''' <summary>
        ''' Filled with CInt of the stored quantity, which rounds to the nearest integer with ties
        ''' to even, e.g. 2.5 becomes 2 and 3.5 becomes 4.
        ''' </summary>
        Public Property Quantita As Integer
        Public Property AcadBlk2D As String = String.Empty
        Public Property AcadBlk3D As String = String.Empty
    End Class

    ''' <summary>
    ''' Inner join from chapters whose Father is the offer to articles whose Father is the chapter.
    ''' Chapters without articles add no rows, and only the two levels below the offer are searched.
    ''' With no ORDER BY, rows come in whatever order the server returns.
    ''' </summary>
    Public Function GetArticlesForOffer(conn As SqlConnection, offerIdx As Integer) As List(Of OfferArticleRow)
        Dim result As New List(Of OfferArticleRow)()
        Using cmd As New SqlCommand(
            "SELECT a.Idx AS ArticoloIdx, COALESCE(ch.db_Italiano, '') AS Locale, " &
            " COALESCE(a.Modello, '') AS Modello, COALESCE(a.Posizione, '') AS Posizione, " &
            " COALESCE(a.[Quantità], 0) AS Quantita, " &
            " COALESCE(a.AcadBlk2D, '') AS AcadBlk2D, COALESCE(a.AcadBlk3D, '') AS AcadBlk3D " &
            "FROM [Offerte\_Chapters] ch " &
            "JOIN [Offerte\Articoli] a ON a.Father = ch.Idx " &
            "WHERE ch.Father = @offerIdx", conn)
            cmd.Parameters.AddWithValue("@offerIdx", offerIdx)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    result.Add(New OfferArticleRow() With {
                        .ArticoloIdx = CInt(rdr("ArticoloIdx")),
                        .Locale = rdr("Locale").ToString().Trim(),
                        .Modello = rdr("Modello").ToString().Trim(),
                        .Posizione = rdr("Posizione").ToString().Trim(),
                        .Quantita = CInt(rdr("Quantita")),
                        .AcadBlk2D = rdr("AcadBlk2D").ToString().Trim(),
                        .AcadBlk3D = rdr("AcadBlk3D").ToString().Trim()
                    })
                End While
            End Using
        End Using
        Return result
    End Function

    ' ── ARTICLE DETAIL ─────────────────────────────────────────────────────

    Private ReadOnly OfferArticleDetailColumns As String() = _
        {"db_Italiano", "Marca", "Fornitore", "AcadBlk2D", "AcadBlk3D", "Immagine",
         "L01_Codice", "L01_Validità", "L01_PrezzoUnit",
         "Dimensioni", "Peso", "Volume", "KCal", "KWatt", "Alimentazione_Italiano",
         "Larghezza", "Profondità", "Altezza"}

    ''' <summary>
    ''' Reads one article into a dictionary keyed by column name and returns Nothing when no row has
    ''' this Idx. Values pass through ReadCol, so NULL becomes "" and numbers use the invariant
    ''' culture, which is the format UpdateOfferArticleDetail parses back.
    ''' </summary>
    Public Function GetOfferArticleDetail(conn As SqlConnection, articoloIdx As Integer) As Dictionary(Of String, String)
        Dim allegatoMin As Integer = 1
        Dim allegatoMax As Integer = AllegatoLabels.Length
        ' Enumerable.Range takes a start and a count, so Range(1, 21) yields 1 to 21 and the list
        ' reads Allegato_01, Allegato_02 and so on up to Allegato_21; the :00 format pads single
        ' digits.
        Dim allegatoNames As String = String.Join(", ", Enumerable.Range(allegatoMin, allegatoMax).Select(Function(i) $"Allegato_{i:00}"))
        ' The join with "], [" plus the outer brackets wraps each name, e.g. {"Marca", "Peso"}
        ' becomes [Marca], [Peso].
        Dim sql As String = "SELECT " &
            "Modello, [" & String.Join("], [", OfferArticleDetailColumns) & "], " &
            allegatoNames & " " &
            "FROM [Offerte\Articoli] WHERE Idx = @idx"
        Using cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@idx", articoloIdx)
            Using rdr = cmd.ExecuteReader()
                ' Returning inside the Using blocks still disposes the reader and the command.
                If Not rdr.Read() Then Return Nothing
                Dim data As New Dictionary(Of String, String)()
                data("Modello") = ReadCol(rdr, "Modello")
                For Each col In OfferArticleDetailColumns
                    data(col) = ReadCol(rdr, col)
                Next
                ' Blank attachments are left out of the dictionary rather than stored as "", so
                ' callers use ContainsKey to find out whether an attachment is set.
                For j As Integer = 1 To AllegatoLabels.Length
                    Dim aCol = $"Allegato_{j:00}"
                    Dim aVal = ReadCol(rdr, aCol)
                    If Not String.IsNullOrWhiteSpace(aVal) Then
                        data(aCol) = aVal
                    End If
                Next
                Return data
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds one UPDATE that sets every column in OfferArticleDetailColumns. A column missing from
    ''' values is written as "", or as NULL for a numeric column, so callers pass the full
    ''' dictionary from GetOfferArticleDetail. Modello is set only when its key is present.
    ''' </summary>
    Public Sub UpdateOfferArticleDetail(conn As SqlConnection,
                                         articoloIdx As Integer,
                                         values As Dictionary(Of String, String),
                                         Optional tx As SqlTransaction = Nothing)
        ' Only these columns are parsed as numbers. The rest, including Dimensioni and
        ' L01_Validità, are bound as trimmed text.
        Dim numericCols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "L01_PrezzoUnit",
            "Peso", "Volume", "KCal", "KWatt", "Larghezza", "Profondità", "Altezza"}
        Dim setClauses As New List(Of String)()
        Dim cmd As New SqlCommand()
        cmd.Connection = conn
        ' tx may be Nothing, in which case the update runs outside any transaction.
        cmd.Transaction = tx
        If values.ContainsKey("Modello") Then
            setClauses.Add("[Modello] = @modello")
            cmd.Parameters.AddWithValue("@modello", values("Modello").Trim())
        End If
        For i As Integer = 0 To OfferArticleDetailColumns.Length - 1
            Dim col = OfferArticleDetailColumns(i)
            ' Parameter names follow the array index, e.g. L01_PrezzoUnit at index 8 binds to @p8,
            ' which keeps each SET clause paired with its value.
            Dim pName = $"@p{i}"
            setClauses.Add("[" & col & "] = " & pName)
            ' A missing key becomes "", which for a numeric column turns into NULL below.
            Dim raw = If(values.ContainsKey(col), values(col), "").Trim()
            If numericCols.Contains(col) Then
                Dim parsedValue As Double
                ' Numbers are parsed with the invariant culture, so a period is the decimal
                ' separator, matching the text ReadCol produces. "12.5" is stored as 12.5, while
                ' empty or unparseable text such as "abc" is stored as NULL.
                cmd.Parameters.AddWithValue(pName,
                    If(raw.Length > 0 AndAlso Double.TryParse(raw, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, parsedValue),
                       CObj(parsedValue), CObj(DBNull.Value)))
            Else
                cmd.Parameters.AddWithValue(pName, raw)
            End If
        Next
        cmd.Parameters.AddWithValue("@idx", articoloIdx)
        ' The SET list is joined only after the loop because its length depends on whether Modello
        ' was supplied.
        cmd.CommandText = "UPDATE [Offerte\Articoli] SET " &
            String.Join(", ", setClauses) & " WHERE Idx = @idx"
        cmd.ExecuteNonQuery()
    End Sub

    Private Function ReadCol(r As SqlDataReader, col As String) As String
        ' GetOrdinal throws when the name is not in the result set, so every column read here must
        ' appear in the SELECT.
        Dim ordinal As Integer = r.GetOrdinal(col)
        If r.IsDBNull(ordinal) Then Return ""
        Dim v = r.GetValue(ordinal)
        ' real columns arrive as Single. Widening to Double and formatting with "0.##" keeps at
        ' most two decimals and drops float noise and trailing zeros, e.g. a stored 0.1 widens to
        ' about 0.100000001 and prints "0.1", and 7.0 prints "7".
        If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is [Decimal] Then
            Return CDbl(v).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
        End If
        Return v.ToString().Trim()
    End Function

    ''' <summary>
    ''' Comma-join a new posizione label onto an existing Posizione column,
    ''' or set it when the column is empty.
    ''' </summary>
    Public Sub AppendPosizione(conn As SqlConnection,
                                tx As SqlTransaction,
                                articoloIdx As Integer,
                                newLabel As String)
        ' The CASE treats NULL and empty alike. With Posizione NULL and @lbl "P3" the result is
        ' "P3"; with Posizione "P1, P2" it becomes "P1, P2, P3". A label already in the list is
        ' appended again.
        Using cmd As New SqlCommand(
            "UPDATE [Offerte\Articoli] SET Posizione = CASE WHEN COALESCE(Posizione, '') = '' " &
            "THEN @lbl ELSE Posizione + ', ' + @lbl END WHERE Idx = @idx", conn, tx)
            cmd.Parameters.AddWithValue("@lbl", newLabel)
            cmd.Parameters.AddWithValue("@idx", articoloIdx)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Unlike ReadCol, S reads through the indexer and leaves numbers in their current-culture
    ''' ToString form; both map NULL to "" and trim.
    ''' </summary>
    Private Function S(rdr As SqlDataReader, col As String) As String
        Dim v = rdr(col)
        If v Is Nothing OrElse v Is DBNull.Value Then Return ""
        Return v.ToString().Trim()
    End Function

    ''' <summary>
    ''' A NULL date reads as today's date, so a printed header always has a date.
    ''' </summary>
    Private Function D(rdr As SqlDataReader, col As String) As Date
        Dim v = rdr(col)
        If v Is Nothing OrElse v Is DBNull.Value Then Return Date.Today
        Return CDate(v)
    End Function

    ''' <summary>
    ''' CDbl accepts Single, Integer or Decimal values alike. The caller chooses the NULL default,
    ''' e.g. 1.0 for quantity and exchange rate.
    ''' </summary>
    Private Function Nz(rdr As SqlDataReader, col As String, defaultValue As Double) As Double
        Dim v = rdr(col)
        If v Is Nothing OrElse v Is DBNull.Value Then Return defaultValue
        Return CDbl(v)
    End Function

    ''' <summary>
    ''' CInt rounds with ties to even, e.g. a stored width of 599.5 becomes 600 and 600.5 also
    ''' becomes 600.
    ''' </summary>
    Private Function Ni(rdr As SqlDataReader, col As String, defaultValue As Integer) As Integer
        Dim v = rdr(col)
        If v Is Nothing OrElse v Is DBNull.Value Then Return defaultValue
        Return CInt(v)
    End Function

    ' ── PRINT ──────────────────────────────────────────────────────────────

    Public Class OfferPrintHeader
        ''' <summary>
        ''' These defaults survive only when GetOfferHeaderForPrint finds no row. When a row is
        ''' found, text fields are overwritten even with "", e.g. a NULL Valuta replaces € with an
        ''' empty string.
        ''' </summary>
        Public Property Numero As String = ""
        Public Property Data As Date = Date.Today
        Public Property RagioneSociale As String = ""
        Public Property Indirizzo As String = ""
        Public Property CAP As String = ""
        Public Property Localita As String = ""
        Public Property Provincia As String = ""
        Public Property PartitaIVA As String = ""
        Public Property Oggetto As String = ""
        Public Property Contatti As String = ""
        Public Property CompilataDa As String = ""
        Public Property Agente As String = ""
        Public Property Validita As String = ""
        Public Property OneriFiscali As String = ""
        Public Property Imballo As String = ""
        Public Property Trasporto As String = ""
        Public Property Consegna As String = ""
        Public Property TempoConsegna As String = ""
        Public Property PredisposizioneAttacchi As String = ""
        Public Property Facchinaggio As String = ""
        Public Property Installazione As String = ""
        Public Property Allacciamento As String = ""
        Public Property Collaudo As String = ""
        Public Property Garanzia As String = ""
        Public Property Acconto As String = ""
        Public Property Pagamento As String = ""
        Public Property Preambolo As String = ""
        Public Property Postambolo As String = ""
        Public Property Note As String = ""
        Public Property Listino As String = "L01"
        Public Property Valuta As String = "€"
        Public Property TassoCambio As Double = 1.0
        Public Property Sconto01 As Double
        Public Property Sconto02 As Double
        Public Property Sconto03 As Double
        Public Property CostoTrasporto As Double
        Public Property CostoMontaggio As Double
        Public Property CostoAltro As Double
    End Class

    Public Class OfferPrintArticle
        ''' <summary>
        ''' ReadArticleRow fills every property for offer rows. GetCatalogArticleForPrint leaves
        ''' chapter, position, status, quantity, discount and total fields at their defaults, e.g.
        ''' Quantita stays 1.0.
        ''' </summary>
        Public Property CapIdx As Integer
        Public Property CapNome As String = ""
        Public Property Posizione As String = ""
        Public Property Status As Integer
        Public Property Modello As String = ""
        Public Property Marca As String = ""
        Public Property DescBreve As String = ""
        Public Property DescMedia As String = ""
        Public Property DescLunga As String = ""
        Public Property Larghezza As Integer
        Public Property Profondita As Integer
        Public Property Altezza As Integer
        Public Property Peso As Double
        Public Property Volume As Double
        Public Property Alimentazione As String = ""
        Public Property KWatt As Double
        Public Property KCal As Double
        Public Property Quantita As Double = 1.0
        Public Property Sconto As Double
        Public Property L01Codice As String = ""
        Public Property L01PrezzoUnit As Double
        Public Property L01PrezzoTot As Double
        Public Property L02Codice As String = ""
        Public Property L02PrezzoUnit As Double
        Public Property L02PrezzoTot As Double
        Public Property L03Codice As String = ""
        Public Property L03PrezzoUnit As Double
        Public Property L03PrezzoTot As Double
        Public Property PrezzoUnitConLavorazioni As Double
        Public Property PrezzoTotConLavorazioni As Double
        Public Property ImmagineBytes As Byte() = Nothing
        Public Property ImmagineFileName As String = ""
    End Class

    ''' <summary>Reads header fields from [Offerte\_Folders] for OFFERTA stampa.</summary>
    Public Function GetOfferHeaderForPrint(conn As SqlConnection, offerIdx As Integer) As OfferPrintHeader
        ' With no folder row for offerIdx, a new OfferPrintHeader with its defaults is returned
        ' rather than Nothing.
        Dim hdr As New OfferPrintHeader()
        Using cmd As New SqlCommand(
            "SELECT Offerta, [Data offerta], [Ragione sociale], Indirizzo, CAP, Località, Provincia, " &
            "[Partita IVA], Descrizione, Contatti, [Compilata da], Agente, " &
            "[Validità prezzi], [Oneri fiscali], Imballo, Trasporto, Consegna, [Tempo consegna], " &
            "[Predisposizione attacchi], Facchinaggio, Installazione, [Allacciamento impianti], " &
            "Collaudo, Garanzia, Acconto, Pagamento, Preambolo, Postambolo, Note, " &
            "Listino, Valuta, [Tasso di cambio], Sconto01, Sconto02, Sconto03, " &
            "[+ Trasporto], [+ Montaggio], [+ Altro] " &
            "FROM [Offerte\_Folders] WHERE Idx = @idx", conn)
            cmd.Parameters.AddWithValue("@idx", offerIdx)
            Using rdr = cmd.ExecuteReader()
                If rdr.Read() Then
                    hdr.Numero = S(rdr, "Offerta")
                    hdr.Data = D(rdr, "Data offerta")
                    hdr.RagioneSociale = S(rdr, "Ragione sociale")
                    hdr.Indirizzo = S(rdr, "Indirizzo")
                    hdr.CAP = S(rdr, "CAP")
                    hdr.Localita = S(rdr, "Località")
                    hdr.Provincia = S(rdr, "Provincia")
                    hdr.PartitaIVA = S(rdr, "Partita IVA")
                    hdr.Oggetto = S(rdr, "Descrizione")
                    hdr.Contatti = S(rdr, "Contatti")
                    hdr.CompilataDa = S(rdr, "Compilata da")
                    hdr.Agente = S(rdr, "Agente")
                    hdr.Validita = S(rdr, "Validità prezzi")
                    hdr.OneriFiscali = S(rdr, "Oneri fiscali")
                    hdr.Imballo = S(rdr, "Imballo")
                    hdr.Trasporto = S(rdr, "Trasporto")
                    hdr.Consegna = S(rdr, "Consegna")
                    hdr.TempoConsegna = S(rdr, "Tempo consegna")
                    hdr.PredisposizioneAttacchi = S(rdr, "Predisposizione attacchi")
                    hdr.Facchinaggio = S(rdr, "Facchinaggio")
                    hdr.Installazione = S(rdr, "Installazione")
                    hdr.Allacciamento = S(rdr, "Allacciamento impianti")
                    hdr.Collaudo = S(rdr, "Collaudo")
                    hdr.Garanzia = S(rdr, "Garanzia")
                    hdr.Acconto = S(rdr, "Acconto")
                    hdr.Pagamento = S(rdr, "Pagamento")
                    hdr.Preambolo = S(rdr, "Preambolo")
                    hdr.Postambolo = S(rdr, "Postambolo")
                    hdr.Note = S(rdr, "Note")
                    Dim listinoVal As String = S(rdr, "Listino")
                    ' A blank Listino reads as L01, the same fallback InsertOffer applies when
                    ' writing.
                    hdr.Listino = If(String.IsNullOrWhiteSpace(listinoVal), "L01", listinoVal)
                    hdr.Valuta = S(rdr, "Valuta")
                    ' NULL reads as 1.0 for the exchange rate and as 0.0 for the discounts and
                    ' extra costs. Reader keys are the unbracketed column names, e.g. [+
                    ' Trasporto] is read as "+ Trasporto".
                    hdr.TassoCambio = Nz(rdr, "Tasso di cambio", 1.0)
                    hdr.Sconto01 = Nz(rdr, "Sconto01", 0.0)
                    hdr.Sconto02 = Nz(rdr, "Sconto02", 0.0)
                    hdr.Sconto03 = Nz(rdr, "Sconto03", 0.0)
                    hdr.CostoTrasporto = Nz(rdr, "+ Trasporto", 0.0)
                    hdr.CostoMontaggio = Nz(rdr, "+ Montaggio", 0.0)
                    hdr.CostoAltro = Nz(rdr, "+ Altro", 0.0)
                End If
            End Using
        End Using
        Return hdr
    End Function

    ''' <summary>
    ''' This cache is separate from _hasPrezzoLavColumnsCache. This check never runs ALTER: it
    ''' reports only columns already present, and reading never changes the schema. Only a True
    ''' result is cached, so a False result is checked again on the next call.
    ''' </summary>
    Private ReadOnly _hasPrezzoLavColumnsReadCache As New Dictionary(Of String, Boolean)()

    Private Function HasPrezzoConLavorazioniColumnsReadOnly(conn As SqlConnection) As Boolean
        Dim connKey As String = conn.ConnectionString
        Dim cached As Boolean
        If _hasPrezzoLavColumnsReadCache.TryGetValue(connKey, cached) Then Return cached
        Dim result As Boolean = False
        Try
            Using cmd As New SqlCommand(
                        "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @t AND COLUMN_NAME IN (@c1, @c2)",
                        conn)
                cmd.Parameters.AddWithValue("@t", ArticoliTable.Trim("["c, "]"c))
                cmd.Parameters.AddWithValue("@c1", "PrezzoUnitConLavorazioni")
                cmd.Parameters.AddWithValue("@c2", "PrezzoTotConLavorazioni")
                result = (CInt(cmd.ExecuteScalar()) = 2)
            End Using
        Catch
            result = False
        End Try
        ' Because False is not stored, columns that appear later, for instance after
        ' HasPrezzoConLavorazioniColumns adds them, are detected on the next read.
        If result Then _hasPrezzoLavColumnsReadCache(connKey) = result
        Return result
    End Function

    ''' <summary>Reads article list for OFFERTA stampa: chapters → articles in offer order.</summary>
    Public Function GetArticlesForPrintFromOffer(conn As SqlConnection,
                                                  offerIdx As Integer) As List(Of OfferPrintArticle)
        ' When the columns are missing, the query still returns both aliases as constant real
        ' zeros, so ReadArticleRow reads the same names in either case.
        Dim result As New List(Of OfferPrintArticle)()
        Dim prezzoLavCols As String = If(
            HasPrezzoConLavorazioniColumnsReadOnly(conn),
            " COALESCE(a.PrezzoUnitConLavorazioni,0) AS PrezzoUnitConLavorazioni, " &
            "COALESCE(a.PrezzoTotConLavorazioni,0) AS PrezzoTotConLavorazioni,",
            " CAST(0 AS real) AS PrezzoUnitConLavorazioni, " &
            "CAST(0 AS real) AS PrezzoTotConLavorazioni,")
        ' The text before prezzoLavCols ends with "L03PrezzoTot," and each fragment ends with a
        ' comma before a.Embedded_Immagine, so the column list stays valid. Keep those commas when
        ' editing either piece.
        Using cmd As New SqlCommand(
            "SELECT ch.Idx AS CapIdx, COALESCE(ch.db_Italiano,'') AS CapNome, " &
            "COALESCE(a.Posizione,'') AS Posizione, COALESCE(a.Status,0) AS Status, " &
            "COALESCE(a.Modello,'') AS Modello, COALESCE(a.Marca,'') AS Marca, " &
            "COALESCE(a.db_Italiano,'') AS DescBreve, " &
            "COALESCE(a.dm_Italiano,'') AS DescMedia, COALESCE(a.dl_Italiano,'') AS DescLunga, " &
            "COALESCE(a.Larghezza,0) AS Larghezza, COALESCE(a.[Profondità],0) AS Profondita, " &
            "COALESCE(a.Altezza,0) AS Altezza, COALESCE(a.Peso,0) AS Peso, " &
            "COALESCE(a.Volume,0) AS Volume, COALESCE(a.Alimentazione_Italiano,'') AS Alimentazione, " &
            "COALESCE(a.KWatt,0) AS KWatt, COALESCE(a.KCal,0) AS KCal, " &
            "COALESCE(a.[Quantità],1) AS Quantita, COALESCE(a.Sconto,0) AS Sconto, " &
            "COALESCE(a.L01_Codice,'') AS L01Codice, COALESCE(a.L01_PrezzoUnit,0) AS L01PrezzoUnit, " &
            "COALESCE(a.L01_PrezzoTot,0) AS L01PrezzoTot, " &
            "COALESCE(a.L02_Codice,'') AS L02Codice, COALESCE(a.L02_PrezzoUnit,0) AS L02PrezzoUnit, " &
            "COALESCE(a.L02_PrezzoTot,0) AS L02PrezzoTot, " &
            "COALESCE(a.L03_Codice,'') AS L03Codice, COALESCE(a.L03_PrezzoUnit,0) AS L03PrezzoUnit, " &
            "COALESCE(a.L03_PrezzoTot,0) AS L03PrezzoTot," & prezzoLavCols & " " &
            "a.Embedded_Immagine, COALESCE(a.Immagine,'') AS ImmagineFileName " &
            "FROM [Offerte\_Chapters] ch " &
            "JOIN [Offerte\Articoli] a ON a.Father = ch.Idx " &
            "WHERE ch.Father = @offerIdx " &
            "ORDER BY ch.Sequenza, a.Sequenza", conn)
            cmd.Parameters.AddWithValue("@offerIdx", offerIdx)
            Using rdr = cmd.ExecuteReader()
                ' Rows arrive sorted by chapter Sequenza and then by article Sequenza within each
                ' chapter, so the list is already in print order.
                While rdr.Read()
                    result.Add(ReadArticleRow(rdr))
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Reads by the aliases of the print query, so renaming an alias there means renaming it here.
    ''' Embedded_Immagine is cast directly to Byte(), and a NULL image leaves ImmagineBytes as
    ''' Nothing.
    ''' </summary>
    Private Function ReadArticleRow(rdr As SqlDataReader) As OfferPrintArticle
        Dim art As New OfferPrintArticle()
        art.CapIdx = Ni(rdr, "CapIdx", 0)
        art.CapNome = S(rdr, "CapNome")
        art.Posizione = S(rdr, "Posizione")
        art.Status = Ni(rdr, "Status", 0)
        art.Modello = S(rdr, "Modello")
        art.Marca = S(rdr, "Marca")
        art.DescBreve = S(rdr, "DescBreve")
        art.DescMedia = S(rdr, "DescMedia")
        art.DescLunga = S(rdr, "DescLunga")
        art.Larghezza = Ni(rdr, "Larghezza", 0)
        art.Profondita = Ni(rdr, "Profondita", 0)
        art.Altezza = Ni(rdr, "Altezza", 0)
        art.Peso = Nz(rdr, "Peso", 0.0)
        art.Volume = Nz(rdr, "Volume", 0.0)
        art.Alimentazione = S(rdr, "Alimentazione")
        art.KWatt = Nz(rdr, "KWatt", 0.0)
        art.KCal = Nz(rdr, "KCal", 0.0)
        ' A NULL quantity is already replaced by 1 in SQL, and the 1.0 default here gives the same
        ' result.
        art.Quantita = Nz(rdr, "Quantita", 1.0)
        art.Sconto = Nz(rdr, "Sconto", 0.0)
        art.L01Codice = S(rdr, "L01Codice")
        art.L01PrezzoUnit = Nz(rdr, "L01PrezzoUnit", 0.0)
        art.L01PrezzoTot = Nz(rdr, "L01PrezzoTot", 0.0)
        art.L02Codice = S(rdr, "L02Codice")
        art.L02PrezzoUnit = Nz(rdr, "L02PrezzoUnit", 0.0)
        art.L02PrezzoTot = Nz(rdr, "L02PrezzoTot", 0.0)
        art.L03Codice = S(rdr, "L03Codice")
        art.L03PrezzoUnit = Nz(rdr, "L03PrezzoUnit", 0.0)
        art.L03PrezzoTot = Nz(rdr, "L03PrezzoTot", 0.0)
        art.PrezzoUnitConLavorazioni = Nz(rdr, "PrezzoUnitConLavorazioni", 0.0)
        art.PrezzoTotConLavorazioni = Nz(rdr, "PrezzoTotConLavorazioni", 0.0)
        Dim imgV = rdr("Embedded_Immagine")
        If imgV IsNot Nothing AndAlso imgV IsNot DBNull.Value Then
            art.ImmagineBytes = DirectCast(imgV, Byte())
        End If
        art.ImmagineFileName = S(rdr, "ImmagineFileName")
        Return art
    End Function

    ''' <summary>Reads catalog article prices and BLOB for a single modello from [Articoli].</summary>
    Public Function GetCatalogArticleForPrint(conn As SqlConnection, modello As String) As OfferPrintArticle
        ' Returns Nothing when no catalog row has this Modello, and a null modello is searched as
        ' "". TOP 1 keeps a single row when Modello repeats in the catalog.
        Using cmd As New SqlCommand(
            "SELECT TOP 1 COALESCE(Modello,'') AS Modello, COALESCE(Marca,'') AS Marca, " &
            "COALESCE(db_Italiano,'') AS DescBreve, COALESCE(dm_Italiano,'') AS DescMedia, " &
            "COALESCE(dl_Italiano,'') AS DescLunga, COALESCE(Larghezza,0) AS Larghezza, " &
            "COALESCE([Profondità],0) AS Profondita, COALESCE(Altezza,0) AS Altezza, " &
            "COALESCE(Peso,0) AS Peso, COALESCE(Volume,0) AS Volume, " &
            "COALESCE(Alimentazione_Italiano,'') AS Alimentazione, COALESCE(KWatt,0) AS KWatt, " &
            "COALESCE(KCal,0) AS KCal, COALESCE(L01_Codice,'') AS L01Codice, " &
            "COALESCE(L01_PrezzoUnit,0) AS L01PrezzoUnit, " &
            "COALESCE(L02_Codice,'') AS L02Codice, COALESCE(L02_PrezzoUnit,0) AS L02PrezzoUnit, " &
            "COALESCE(L03_Codice,'') AS L03Codice, COALESCE(L03_PrezzoUnit,0) AS L03PrezzoUnit, " &
            "Embedded_Immagine, COALESCE(Immagine,'') AS ImmagineFileName " &
            "FROM Articoli WHERE Modello = @m", conn)
            cmd.Parameters.AddWithValue("@m", If(modello, ""))
            Using rdr = cmd.ExecuteReader()
                If Not rdr.Read() Then Return Nothing
                Dim art As New OfferPrintArticle()
                art.Modello = S(rdr, "Modello")
                art.Marca = S(rdr, "Marca")
                art.DescBreve = S(rdr, "DescBreve")
                art.DescMedia = S(rdr, "DescMedia")
                art.DescLunga = S(rdr, "DescLunga")
                art.Larghezza = Ni(rdr, "Larghezza", 0)
                art.Profondita = Ni(rdr, "Profondita", 0)
                art.Altezza = Ni(rdr, "Altezza", 0)
                art.Peso = Nz(rdr, "Peso", 0.0)
                art.Volume = Nz(rdr, "Volume", 0.0)
                art.Alimentazione = S(rdr, "Alimentazione")
                art.KWatt = Nz(rdr, "KWatt", 0.0)
                art.KCal = Nz(rdr, "KCal", 0.0)
                art.L01Codice = S(rdr, "L01Codice")
                art.L01PrezzoUnit = Nz(rdr, "L01PrezzoUnit", 0.0)
                art.L02Codice = S(rdr, "L02Codice")
                art.L02PrezzoUnit = Nz(rdr, "L02PrezzoUnit", 0.0)
                art.L03Codice = S(rdr, "L03Codice")
                art.L03PrezzoUnit = Nz(rdr, "L03PrezzoUnit", 0.0)
                Dim imgV = rdr("Embedded_Immagine")
                If imgV IsNot Nothing AndAlso imgV IsNot DBNull.Value Then
                    art.ImmagineBytes = DirectCast(imgV, Byte())
                End If
                art.ImmagineFileName = S(rdr, "ImmagineFileName")
                Return art
            End Using
        End Using
    End Function

    ' ── UNIFIED EDIT ────────────────────────────────────────────────────────

    Public Class OfferChapterEditRow
        Public Property ChapterIdx As Integer
        Public Property Nome As String = ""
        Public Property Sequenza As Integer
    End Class

    Public Class OfferArticleEditRow
        Public Property ArticoloIdx As Integer
        Public Property ChapterIdx As Integer
        Public Property Sequenza As Integer
        Public Property Posizione As String = ""
        Public Property Modello As String = ""
        Public Property Descrizione As String = ""
        Public Property PrezzoUnitario As Double
        Public Property Quantita As Double = 1
    End Class

    ''' <summary>
    ''' Returns only chapters whose Father is the offer, sorted by Sequenza, with a NULL name read
    ''' as "".
    ''' </summary>
    Public Function GetChaptersForOffer(conn As SqlConnection, offerIdx As Integer) As List(Of OfferChapterEditRow)
        Dim result As New List(Of OfferChapterEditRow)()
        Using cmd As New SqlCommand(
            "SELECT Idx, COALESCE(db_Italiano,'') AS Nome, COALESCE(Sequenza,0) AS Sequenza " &
            "FROM [Offerte\_Chapters] WHERE Father = @offerIdx ORDER BY Sequenza", conn)
            cmd.Parameters.AddWithValue("@offerIdx", offerIdx)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    result.Add(New OfferChapterEditRow() With {
                        .ChapterIdx = CInt(rdr("Idx")),
                        .Nome = rdr("Nome").ToString().Trim(),
                        .Sequenza = CInt(rdr("Sequenza"))
                    })
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' PrezzoUnitario is the lavorazioni unit price when those columns exist, else the L01 unit
    ''' price. UpdateArticleRow and UpdateArticleFields write a price back only to the lavorazioni
    ''' columns.
    ''' </summary>
    Public Function GetArticlesForOfferEdit(conn As SqlConnection, offerIdx As Integer) As List(Of OfferArticleEditRow)
        Dim result As New List(Of OfferArticleEditRow)()
        Dim prezzoLavCol As String = If(
            HasPrezzoConLavorazioniColumnsReadOnly(conn),
            "COALESCE(a.PrezzoUnitConLavorazioni,0)",
            "COALESCE(a.L01_PrezzoUnit,0)")
        Using cmd As New SqlCommand(
            "SELECT a.Idx AS ArticoloIdx, a.Father AS ChapterIdx, " &
            "COALESCE(a.Sequenza,0) AS Sequenza, COALESCE(a.Posizione,'') AS Posizione, " &
            "COALESCE(a.Modello,'') AS Modello, COALESCE(a.db_Italiano,'') AS Descrizione, " &
            prezzoLavCol & " AS PrezzoUnitario, " &
            "COALESCE(a.[Quantità],1) AS Quantita " &
            "FROM [Offerte\Articoli] a " &
            "JOIN [Offerte\_Chapters] ch ON a.Father = ch.Idx " &
            "WHERE ch.Father = @offerIdx " &
            "ORDER BY ch.Sequenza, a.Sequenza", conn)
            cmd.Parameters.AddWithValue("@offerIdx", offerIdx)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    result.Add(New OfferArticleEditRow() With {
                        .ArticoloIdx = CInt(rdr("ArticoloIdx")),
                        .ChapterIdx = CInt(rdr("ChapterIdx")),
                        .Sequenza = CInt(rdr("Sequenza")),
                        .Posizione = rdr("Posizione").ToString().Trim(),
                        .Modello = rdr("Modello").ToString().Trim(),
                        .Descrizione = rdr("Descrizione").ToString().Trim(),
                        .PrezzoUnitario = CDbl(rdr("PrezzoUnitario")),
                        .Quantita = CDbl(rdr("Quantita"))
                    })
                End While
            End Using
        End Using
        Return result
    End Function

    ''' <summary>Returns the Father of an offer node.</summary>
    Public Function GetOfferFather(conn As SqlConnection, offerIdx As Integer) As Integer
        Using cmd As New SqlCommand("SELECT Father FROM [Offerte] WHERE Idx = @i", conn)
            cmd.Parameters.AddWithValue("@i", offerIdx)
            Dim r = cmd.ExecuteScalar()
            ' -1 comes back both for an unknown Idx, where ExecuteScalar gives Nothing, and for a
            ' NULL Father; -1 is also the value of AliRootFather.
            Return If(r Is Nothing OrElse r Is DBNull.Value, -1, CInt(r))
        End Using
    End Function

    ''' <summary>
    ''' Writes the name to [Offerte].Nome and [Offerte\_Chapters].db_Italiano in one transaction,
    ''' keeping the tree label and chapter name equal. Sequenza is clamped at 32767 as in
    ''' InsertChapter.
    ''' </summary>
    Public Sub UpdateChapterRow(conn As SqlConnection, tx As SqlTransaction,
                                 chapterIdx As Integer, nome As String, sequenza As Integer)
        Using cmd As New SqlCommand("UPDATE [Offerte] SET Nome = @n WHERE Idx = @i", conn, tx)
            cmd.Parameters.AddWithValue("@n", If(nome, ""))
            cmd.Parameters.AddWithValue("@i", chapterIdx)
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As New SqlCommand(
            "UPDATE [Offerte\_Chapters] SET db_Italiano = @n, Sequenza = @seq WHERE Idx = @i",
            conn, tx)
            cmd.Parameters.AddWithValue("@n", If(nome, ""))
            cmd.Parameters.AddWithValue("@seq", CShort(Math.Min(sequenza, 32767)))
            cmd.Parameters.AddWithValue("@i", chapterIdx)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub UpdateArticleRow(conn As SqlConnection, tx As SqlTransaction,
                                 articoloIdx As Integer, chapterIdx As Integer,
                                 sequenza As Integer, posizione As String,
                                 modello As String, descrizione As String,
                                 prezzoUnitario As Double, quantita As Double)
        ' Keep the [Offerte] master node (father and name) in sync with the article row.
        Using cmd As New SqlCommand("UPDATE [Offerte] SET Father = @f, Nome = @n WHERE Idx = @i", conn, tx)
            cmd.Parameters.AddWithValue("@f", chapterIdx)
            ' The node name is modello when it has text, else descrizione, else "", e.g. modello "
            ' " with descrizione "Forno" gives Forno.
            cmd.Parameters.AddWithValue("@n", If(Not String.IsNullOrWhiteSpace(modello), modello, If(descrizione, "")))
            cmd.Parameters.AddWithValue("@i", articoloIdx)
            cmd.ExecuteNonQuery()
        End Using
        ' The check can add the columns inside tx, so it must run before the UPDATE that may
        ' reference them.
        Dim hasLav = HasPrezzoConLavorazioniColumns(conn, tx)
        ' The total is computed by the server from the same parameters, e.g. prezzo 50 and qta 4
        ' store 50 and 200.
        Dim prezzoUpdate = If(hasLav,
            ", PrezzoUnitConLavorazioni = @prezzo, PrezzoTotConLavorazioni = @prezzo * @qta",
            String.Empty)
        Using cmd As New SqlCommand(
            "UPDATE [Offerte\Articoli] SET Father = @f, Sequenza = @seq, " &
            "Posizione = @pos, Modello = @mod, db_Italiano = @descr, " &
            "[Quantità] = @qta" & prezzoUpdate & " WHERE Idx = @i", conn, tx)
            ' Changing chapterIdx moves the article, since Father changes in both [Offerte] and
            ' the article row, and the edit and print queries then list it under the new chapter.
            cmd.Parameters.AddWithValue("@f", chapterIdx)
            cmd.Parameters.AddWithValue("@seq", CShort(Math.Min(sequenza, 32767)))
            cmd.Parameters.AddWithValue("@pos", If(posizione, ""))
            cmd.Parameters.AddWithValue("@mod", If(modello, ""))
            cmd.Parameters.AddWithValue("@descr", If(descrizione, ""))
            cmd.Parameters.AddWithValue("@qta", CDbl(quantita))
            ' @prezzo is added only when the SQL references it.
            If hasLav Then cmd.Parameters.AddWithValue("@prezzo", CDbl(prezzoUnitario))
            cmd.Parameters.AddWithValue("@i", articoloIdx)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Same field update as UpdateArticleRow but Father and Sequenza stay untouched, so the article
    ''' keeps its chapter and position.
    ''' </summary>
    Public Sub UpdateArticleFields(conn As SqlConnection, tx As SqlTransaction,
                                    articoloIdx As Integer,
                                    posizione As String, modello As String, descrizione As String,
                                    prezzoUnitario As Double, quantita As Double)
        Dim hasLav = HasPrezzoConLavorazioniColumns(conn, tx)
        Dim prezzoUpdate = If(hasLav,
            ", PrezzoUnitConLavorazioni = @prezzo, PrezzoTotConLavorazioni = @prezzo * @qta",
            String.Empty)
        Using cmd As New SqlCommand(
            "UPDATE [Offerte\Articoli] SET Posizione = @pos, Modello = @mod, " &
            "db_Italiano = @descr, [Quantità] = @qta" & prezzoUpdate & " WHERE Idx = @i",
            conn, tx)
            cmd.Parameters.AddWithValue("@pos", If(posizione, ""))
            cmd.Parameters.AddWithValue("@mod", If(modello, ""))
            cmd.Parameters.AddWithValue("@descr", If(descrizione, ""))
            cmd.Parameters.AddWithValue("@qta", CDbl(quantita))
            If hasLav Then cmd.Parameters.AddWithValue("@prezzo", CDbl(prezzoUnitario))
            cmd.Parameters.AddWithValue("@i", articoloIdx)
            cmd.ExecuteNonQuery()
        End Using
        ' Keep the [Offerte] master name in sync so the treeview label stays current.
        Using cmd As New SqlCommand("UPDATE [Offerte] SET Nome = @n WHERE Idx = @i", conn, tx)
            cmd.Parameters.AddWithValue("@n", If(Not String.IsNullOrWhiteSpace(modello), modello, If(descrizione, "")))
            cmd.Parameters.AddWithValue("@i", articoloIdx)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The detail row goes first and then the master node, both on tx. An Idx that does not exist
    ''' affects no rows and raises no error.
    ''' </summary>
    Public Sub DeleteArticolo(conn As SqlConnection, tx As SqlTransaction, articoloIdx As Integer)
        Using cmd As New SqlCommand("DELETE FROM [Offerte\Articoli] WHERE Idx = @i", conn, tx)
            cmd.Parameters.AddWithValue("@i", articoloIdx)
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As New SqlCommand("DELETE FROM [Offerte] WHERE Idx = @i", conn, tx)
            cmd.Parameters.AddWithValue("@i", articoloIdx)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub DeleteChapter(conn As SqlConnection, tx As SqlTransaction, chapterIdx As Integer)
        ' First delete all articles under this chapter
        Dim articleIdxs As New List(Of Integer)()
        ' Idx values are gathered and the reader closed before any delete runs, because SqlClient
        ' allows one open reader per connection unless MARS is enabled.
        Using cmd As New SqlCommand("SELECT Idx FROM [Offerte\Articoli] WHERE Father = @f", conn, tx)
            cmd.Parameters.AddWithValue("@f", chapterIdx)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    articleIdxs.Add(CInt(rdr("Idx")))
                End While
            End Using
        End Using
        For Each artIdx In articleIdxs
            DeleteArticolo(conn, tx, artIdx)
        Next
        ' Only articles directly under the chapter were removed above; the chapter's own detail
        ' row and master node go last.
        Using cmd As New SqlCommand("DELETE FROM [Offerte\_Chapters] WHERE Idx = @i", conn, tx)
            cmd.Parameters.AddWithValue("@i", chapterIdx)
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As New SqlCommand("DELETE FROM [Offerte] WHERE Idx = @i", conn, tx)
            cmd.Parameters.AddWithValue("@i", chapterIdx)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ── ARTICLE COMPLETE EDIT ───────────────────────────────────────────────

    Private Function EditableArticleTextColumns() As List(Of String)
        ' 17 fixed names, plus 14 per language (3 description and 11 technical prefixes) for 11
        ' languages, plus 21 attachments, give 192 column names, e.g. dm_Inglese or Gas_Ceco.
        Dim cols As New List(Of String) From {
          "Posizione", "Modello", "Marca", "Fornitore", "Un_misura",
          "Dimensioni", "Note", "AcadBlk2D", "AcadBlk3D",
          "Immagine", "Immagine_01", "Immagine_02", "Immagine_03", "Immagine_04",
          "Alternative", "Accessori", "WebSite"}
        For Each lingua In ArticleLanguages
            ' Short, medium and long descriptions for each language.
            For Each fieldSpec In DescriptionFieldSpecs
                cols.Add($"{fieldSpec.ColumnPrefix}{lingua}")
            Next
            ' Technical fields for the same language.
            For Each fieldSpec In TechFieldSpecs
                cols.Add($"{fieldSpec.ColumnPrefix}{lingua}")
            Next
        Next
        ' Attachment columns Allegato_01 .. Allegato_21.
        For i As Integer = 1 To 21
            ' The literal 21 equals AllegatoLabels.Length, which GetOfferArticleDetail uses for
            ' the same Allegato_NN columns, so a change to one needs the same change to the other.
            cols.Add($"Allegato_{i:00}")
        Next
        Return cols
    End Function

    ''' <summary>Full editable row of [Offerte\Articoli]; text columns are kept in Fields keyed by column name.</summary>
    Public Class OfferArticleFullRow
        Public Property ArticoloIdx As Integer
        Public Property Status As Integer
        Public Property Larghezza As Integer
        Public Property Profondita As Integer
        Public Property Altezza As Integer
        Public Property Peso As Double
        Public Property Volume As Double
        Public Property KCal As Double
        Public Property KWatt As Double
        Public Property Sequenza As Integer
        Public Property ArticoloUfficiale As Boolean
        Public Property SubTotale As Double
        ''' <summary>
        ''' UpdateArticleFullRow writes every key held here as a column name, so any key added must
        ''' be a real column of [Offerte\Articoli].
        ''' </summary>
        Public Property Fields As New Dictionary(Of String, String)
    End Class

    Public Structure ArticleFieldSpec
        Public ReadOnly ColumnPrefix As String
        Public ReadOnly Label As String

        ''' <summary>
        ''' ColumnPrefix is joined directly to a language name, e.g. "dm_" + "Inglese" gives
        ''' dm_Inglese, while Label holds display text.
        ''' </summary>
        Public Sub New(prefix As String, lbl As String)
            ColumnPrefix = prefix
            Label = lbl
        End Sub
    End Structure

    ''' <summary>
    ''' Each entry is a column-name suffix, and the order here sets the order of the per-language
    ''' columns in EditableArticleTextColumns.
    ''' </summary>
    Public ReadOnly ArticleLanguages As String() = {
      "Italiano", "Inglese", "Francese", "Tedesco", "Spagnolo",
      "Russo", "Portoghese", "Polacco", "Norvegese", "Svedese", "Ceco"}

    Public ReadOnly DescriptionFieldSpecs As ArticleFieldSpec() = {
      New ArticleFieldSpec("db_", "Descrizione breve"),
      New ArticleFieldSpec("dm_", "Descrizione media"),
      New ArticleFieldSpec("dl_", "Descrizione lunga")
    }

    Public ReadOnly TechFieldSpecs As ArticleFieldSpec() = {
      New ArticleFieldSpec("Alimentazione_", "Alimentazione"),
      New ArticleFieldSpec("AcquaAddolcita_", "Acqua addolcita"),
      New ArticleFieldSpec("AcquaCalda_", "Acqua calda"),
      New ArticleFieldSpec("AcquaFredda_", "Acqua fredda"),
      New ArticleFieldSpec("ArrivoElettrico1_", "Arrivo elettrico 1"),
      New ArticleFieldSpec("ArrivoElettrico2_", "Arrivo elettrico 2"),
      New ArticleFieldSpec("Vapore_", "Vapore"),
      New ArticleFieldSpec("Scarico1_", "Scarico 1"),
      New ArticleFieldSpec("Scarico2_", "Scarico 2"),
      New ArticleFieldSpec("Gas_", "Gas"),
      New ArticleFieldSpec("Freon_", "Freon")
    }

    ''' <summary>
    ''' Its length, 21, fixes how many Allegato_NN columns GetOfferArticleDetail selects and reads.
    ''' </summary>
    Public ReadOnly AllegatoLabels As String() = {
      "Scheda tecnica IT", "Scheda tecnica EN", "Scheda tecnica DE", "Scheda tecnica FR", "Scheda tecnica SP",
      "Allegato 06", "Depliant", "Libretto istruzioni", "Certificato di conformità",
      "Allegato 10", "Allegato 11", "Allegato 12", "Allegato 13", "Allegato 14", "Allegato 15",
      "Allegato 16", "Allegato 17", "Allegato 18", "Allegato 19", "Allegato 20", "Allegato 21"}

    ''' <summary>Reads the full editable column set for a single article into a dictionary keyed by column name.</summary>
    Public Function GetArticleFullRow(conn As SqlConnection, articoloIdx As Integer) As OfferArticleFullRow
        ' Each text column is coalesced and bracketed in SQL, e.g. COALESCE([dm_Inglese],'') AS
        ' [dm_Inglese], and Profondità is aliased as Profondita, the name read below.
        Dim textCols = EditableArticleTextColumns()
        Dim selectParts As New List(Of String)
        For Each c In textCols
            selectParts.Add($"COALESCE([{c}],'') AS [{c}]")
        Next
        Dim sql = "SELECT Idx, COALESCE(Status,0) AS Status, " &
                  "COALESCE(Larghezza,0) AS Larghezza, COALESCE([Profondità],0) AS Profondita, " &
                  "COALESCE(Altezza,0) AS Altezza, COALESCE(Peso,0) AS Peso, " &
                  "COALESCE(Volume,0) AS Volume, COALESCE(KCal,0) AS KCal, COALESCE(KWatt,0) AS KWatt, " &
                  "COALESCE(Sequenza,0) AS Sequenza, COALESCE(ArticoloUfficiale,0) AS ArticoloUfficiale, " &
                  "COALESCE(SubTotale,0) AS SubTotale, " &
                  String.Join(", ", selectParts) & " " &
                  "FROM [Offerte\Articoli] WHERE Idx = @i"
        Using cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@i", articoloIdx)
            Using rdr = cmd.ExecuteReader()
                ' Returns Nothing when no article has this Idx; otherwise Fields receives every
                ' one of the 192 text columns.
                If Not rdr.Read() Then Return Nothing
                Dim row As New OfferArticleFullRow()
                row.ArticoloIdx = CInt(rdr("Idx"))
                row.Status = Ni(rdr, "Status", 0)
                row.Larghezza = Ni(rdr, "Larghezza", 0)
                row.Profondita = Ni(rdr, "Profondita", 0)
                row.Altezza = Ni(rdr, "Altezza", 0)
                row.Peso = Nz(rdr, "Peso", 0.0)
                row.Volume = Nz(rdr, "Volume", 0.0)
                row.KCal = Nz(rdr, "KCal", 0.0)
                row.KWatt = Nz(rdr, "KWatt", 0.0)
                row.Sequenza = Ni(rdr, "Sequenza", 0)
                row.ArticoloUfficiale = Nb(rdr, "ArticoloUfficiale")
                row.SubTotale = Nz(rdr, "SubTotale", 0.0)
                For Each c In textCols
                    row.Fields(c) = S(rdr, c)
                Next
                Return row
            End Using
        End Using
    End Function

    ''' <summary>
    ''' CBool turns any non-zero stored value into True, and NULL reads as False.
    ''' </summary>
    Private Function Nb(rdr As SqlDataReader, col As String) As Boolean
        Dim v = rdr(col)
        If v Is Nothing OrElse v Is DBNull.Value Then Return False
        Return CBool(v)
    End Function

    ''' <summary>Persists every editable column on [Offerte\Articoli] from a fully populated row object.</summary>
    Public Sub UpdateArticleFullRow(conn As SqlConnection, tx As SqlTransaction, row As OfferArticleFullRow)
        ' Status is read by GetArticleFullRow but is not in this SET list, so this method leaves
        ' it as it is. The fixed numeric columns are always written, and text columns only for
        ' keys present in row.Fields.
        Dim setParts As New List(Of String) From {
          "[Larghezza] = @Larghezza",
          "[Profondità] = @Profondita",
          "[Altezza] = @Altezza",
          "[Peso] = @Peso",
          "[Volume] = @Volume",
          "[KCal] = @KCal",
          "[KWatt] = @KWatt",
          "[Sequenza] = @Sequenza",
          "[ArticoloUfficiale] = @ArticoloUfficiale",
          "[SubTotale] = @SubTotale"}
        Using cmd As New SqlCommand("", conn, tx)
            cmd.Parameters.AddWithValue("@Larghezza", row.Larghezza)
            cmd.Parameters.AddWithValue("@Profondita", row.Profondita)
            cmd.Parameters.AddWithValue("@Altezza", row.Altezza)
            cmd.Parameters.AddWithValue("@Peso", row.Peso)
            cmd.Parameters.AddWithValue("@Volume", row.Volume)
            cmd.Parameters.AddWithValue("@KCal", row.KCal)
            cmd.Parameters.AddWithValue("@KWatt", row.KWatt)
            ' Sequenza is clamped to both Short bounds before conversion, e.g. 40000 becomes 32767
            ' and -40000 becomes -32768.
            cmd.Parameters.AddWithValue("@Sequenza", CShort(Math.Min(Math.Max(row.Sequenza, Short.MinValue), Short.MaxValue)))
            cmd.Parameters.AddWithValue("@ArticoloUfficiale", row.ArticoloUfficiale)
            cmd.Parameters.AddWithValue("@SubTotale", row.SubTotale)
            Dim i As Integer = 0
            For Each kv In row.Fields
                Dim pn = $"@p{i}"
                ' Keys become column names with any ] doubled so each name stays inside its
                ' brackets. Values bind to @p0, @p1 and so on in dictionary order, and a Nothing
                ' value is stored as "".
                setParts.Add("[" & kv.Key.Replace("]", "]]") & "] = " & pn)
                cmd.Parameters.AddWithValue(pn, If(kv.Value, ""))
                i += 1
            Next
            ' CommandText is set only after the loop because the SET list grows with Fields; @i is
            ' added last and cannot clash with the @p names.
            cmd.CommandText = "UPDATE [Offerte\Articoli] SET " & String.Join(", ", setParts) & " WHERE Idx = @i"
            cmd.Parameters.AddWithValue("@i", row.ArticoloIdx)
            cmd.ExecuteNonQuery()
        End Using
        ' Keep [Offerte].Nome in sync so the node label tracks Modello.
        Dim mod_ = If(row.Fields.ContainsKey("Modello"), row.Fields("Modello"), "")
        ' The node name is Modello unless it is blank, then db_Italiano, and a Fields dictionary
        ' lacking both keys sets Nome to "".
        Dim descr = If(row.Fields.ContainsKey("db_Italiano"), row.Fields("db_Italiano"), "")
        Using cmd As New SqlCommand("UPDATE [Offerte] SET Nome = @n WHERE Idx = @i", conn, tx)
            cmd.Parameters.AddWithValue("@n", If(String.IsNullOrWhiteSpace(mod_), descr, mod_))
            cmd.Parameters.AddWithValue("@i", row.ArticoloIdx)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module
