' Turns the article blocks of the current drawing into a quotation and stores it in the offers
' database. Activate runs the whole command in one pass: it checks settings, has CollectArticoli
' group article blocks into chapters by locale and into articles by model, asks the user for the
' offer header, and then writes either through a SQL transaction or one WebAPI call.
' BuildLocaleList and PointInPolygon place blocks that carry no locale attribute. The nested
' aggregate classes carry the grouped data from the collecting step to the writing step. Manual
' edits stored for the drawing are read during collection and cleared only after a successful SQL
' commit.
Imports System.Data.SqlClient
Imports System.IO
Imports MiniCADLicensing

Namespace MiniCAD.Commands
''' <summary>
''' Comando "Crea offerta": raccoglie gli articoli del disegno (100% in memoria)
''' raggruppandoli per Locale con una chiave unica indipendente dall'etichetta,
''' poi apre il dialog di conferma e infine scrive l'offerta (Offerta/Capitolo/Articolo)
''' su DB offerte in transazione oppure tramite WebAPI.
'''
''' Il LOOKUP_MODELLO salvato è l'attributo Modello dell'INSERT
''' (non l'etichetta dell'articolo). Eventuali modifiche manuali salvate
''' (per uniqueCode del blocco) sovrascrivono il Modello letto.
''' </summary>
Public Class CreaOffertaCommand
    Inherits CommandBase

    ''' <summary>
    ''' Articles are only blocks on this layer, matched case-insensitively; the same name is passed
    ''' into the "no articles found" message.
    ''' </summary>
    Friend Const ArticleLayer As String = "2D-WIRE"

    Public Sub New(canvas As Drawing.DrawingCanvas)
        MyBase.New(canvas)
    End Sub

    ''' <summary>
    ''' Runs the whole command at activation. Every exit path, including cancel, early validation
    ''' failures and caught exceptions, ends in Finish().
    ''' </summary>
    Public Overrides Sub Activate()
        MyBase.Activate()
        Try
            ' The command works only in offers mode; the API mode needs a base URL, while the SQL
            ' mode needs a connection string. Both failures show the same message.
            If Not Drawing.AppSettings.UseAsOfferte Then
                MessageBox.Show(Localization.Loc.T("CreaOffertaCommand_Msg_OnlyAsOfferteMode"), Localization.Loc.T("CreaOffertaCommand_Caption_CreaOfferta"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Finish()
                Return
            End If

            Dim useApi As Boolean = Drawing.AppSettings.AsOfferteUsesApi
            Dim cs As String = Drawing.AppSettings.AsOfferteConnectionString
            If useApi Then
                If String.IsNullOrWhiteSpace(Drawing.AppSettings.AsOfferteApiBaseUrl) Then
                    MessageBox.Show(Localization.Loc.T("CreaOffertaCommand_Msg_NoConnectionString"), Localization.Loc.T("CreaOffertaCommand_Caption_CreaOfferta"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Finish()
                    Return
                End If
            ElseIf String.IsNullOrWhiteSpace(cs) Then
                MessageBox.Show(Localization.Loc.T("CreaOffertaCommand_Msg_NoConnectionString"), Localization.Loc.T("CreaOffertaCommand_Caption_CreaOfferta"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Finish()
                Return
            End If

            ' === Step A: raccolta articoli 100% in memoria ===
            Dim capitoliOrder As New List(Of String)
            ' Chapters are keyed by locale name, ignoring case, so "Cucina" and "CUCINA" fall into
            ' one chapter named after the first spelling found; capitoliOrder keeps the order in
            ' which chapters were first met, which is the order they are written.
            Dim capitoli As New Dictionary(Of String, CapitoloAgg)(StringComparer.OrdinalIgnoreCase)
            ' Collection runs before the dialog, so an empty drawing never opens it.
            Dim articoliTrovati As Integer = CollectArticoli(capitoliOrder, capitoli)
            If articoliTrovati = 0 Then
                MessageBox.Show(Localization.Loc.T("CreaOffertaCommand_Msg_NoArticlesFound", ArticleLayer), Localization.Loc.T("CreaOffertaCommand_Caption_CreaOfferta"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Finish()
                Return
            End If

            ' === Step B: dialog (parent_father + nome offerta + intestazione) ===
            Dim defaultOffer As String = If(String.IsNullOrEmpty(Document.FileName),
                                            Localization.Loc.T("CreaOffertaCommand_Default_OfferName"),
                                            Path.GetFileNameWithoutExtension(Document.FileName))

            Dim parentFather As Integer
            Dim offerName As String
            Dim headerInfo As OfferteRepository.OfferHeaderInfo
            ' Parent, name and header come from the dialog; the default name is the drawing file
            ' name without extension.
            Using dlg As New CreaOffertaDialog(defaultOffer)
                If dlg.ShowDialog(_canvas.FindForm()) <> DialogResult.OK Then
                    Finish()
                    Return
                End If
                parentFather = dlg.SelectedParentFather
                offerName = dlg.OfferName
                headerInfo = dlg.HeaderInfo
            End Using

            ' === Step C: scrittura ===
            Dim nCapitoli As Integer = 0
            Dim nArticoli As Integer = 0
            Dim nFuoriCatalogo As Integer = 0
            Dim offerIdx As Integer = 0

            ' The Finally below restores the cursor even when the write throws; the exception then
            ' reaches the outer Catch.
            Cursor.Current = Cursors.WaitCursor
            Try
                If useApi Then
                    ' === WebAPI ===
                    Dim lic = Licensing.LicenseGate.CurrentLicense
                    Dim payload As New List(Of CreateOffertaCapitolo)
                    ' The API payload carries only name, lookup model, positions and count per
                    ' article; pending manual edits are not sent on this path and are not cleared
                    ' afterwards.
                    For Each chiave As String In capitoliOrder
                        Dim ch = capitoli(chiave)
                        Dim capPayload As New CreateOffertaCapitolo() With {.Nome = ch.Nome}
                        For Each mchiave As String In ch.ModelOrder
                            Dim A As ArticoloAgg = ch.Models(mchiave)
                            ' Blank positions are dropped and duplicates removed (case-sensitive)
                            ' before joining, e.g. "A1","A1","B2" gives "A1, B2".
                            Dim posStr As String = String.Join(", ",
                                A.Positions.Where(Function(p) Not String.IsNullOrWhiteSpace(p)).Distinct())
                            capPayload.Articoli.Add(New CreateOffertaArticolo() With {
                                .LookupModello = A.LookupModello,
                                .Posizione = posStr,
                                .Count = A.Count
                            })
                        Next
                        payload.Add(capPayload)
                    Next
                    ' Counts and the new offer index come back from the service rather than being
                    ' counted locally.
                    Dim created = AcadSelectorApiClient.CreateOfferta(
                        Drawing.AppSettings.AsOfferteApiBaseUrl,
                        lic.ApiKey, lic.TableName, lic.CodiceCliente,
                        parentFather, offerName, payload, headerInfo)
                    offerIdx = created.OfferIdx
                    nCapitoli = created.NCapitoli
                    nArticoli = created.NArticoli
                    nFuoriCatalogo = created.NFuoriCatalogo
                Else
                    ' === SQL diretto ===
                    Dim keysToCleanup As New List(Of String)
                    Using connection As New SqlConnection(cs)
                        connection.Open()
                        ' Offer, chapters, articles and detail edits share one transaction, so a
                        ' failure anywhere leaves nothing written.
                        Using tx As SqlTransaction = connection.BeginTransaction()
                            Try
                                offerIdx = OfferteRepository.InsertOffer(connection, tx, parentFather, offerName, headerInfo)

                                ' One ordinal sequence is shared by chapters and their articles:
                                ' the first chapter gets 0, its two articles 1 and 2, and the next
                                ' chapter 3.
                                Dim chapterOrd As Integer = 0
                                For Each chiave As String In capitoliOrder
                                    Dim ch = capitoli(chiave)
                                    Dim chapterIdx As Integer = OfferteRepository.InsertChapter(connection, tx, offerIdx, ch.Nome, chapterOrd)
                                    chapterOrd += 1

                                    For Each mchiave As String In ch.ModelOrder
                                        Dim A As ArticoloAgg = ch.Models(mchiave)
                                        Dim posStr As String = String.Join(", ",
                                            A.Positions.Where(Function(p) Not String.IsNullOrWhiteSpace(p)).Distinct())

                                        Dim articleOfferIdx As Integer = 0
                                        ' LOOKUP_ARTICOLO e LOOKUP_MODELLO entrambi = A.LookupModello
                                        ' (modello precomputato in A, eventualmente override manuale già applicato in aggregazione)
                                        If Not OfferteRepository.InsertArticolo(connection, tx,
                                                                           chapterIdx,
                                                                           chapterOrd,
                                                                           posStr,
                                                                           A.LookupModello,
                                                                           A.LookupModello,
                                                                           A.Count,
                                                                           articleOfferIdx) Then
                                            ' A False result is counted toward the "not found in
                                            ' catalog" total shown at the end; the article still
                                            ' counts in nArticoli.
                                            nFuoriCatalogo += 1
                                        End If

                                        ' Only the first edit dictionary met for the model is
                                        ' written, but the unique codes of all edited blocks
                                        ' merged into it are queued for cleanup.
                                        If A.PendingEdit IsNot Nothing Then
                                            OfferteRepository.UpdateOfferArticleDetail(connection, articleOfferIdx, A.PendingEdit, tx)
                                            keysToCleanup.AddRange(A.PendingEditKeys)
                                        End If
                                        nArticoli += 1
                                        chapterOrd += 1
                                    Next

                                    nCapitoli += 1
                                Next

                                tx.Commit()
                            Catch
                                ' Rolls back and rethrows so the outer Catch reports the error and
                                ' no cleanup runs.
                                tx.Rollback()
                                Throw
                            End Try
                        End Using
                    End Using

                    ' Pulizia delle modifiche manuali applicate all'offerta.
                    For Each k In keysToCleanup
                        ' Runs only after a successful commit, so edits survive a failed write and
                        ' are applied again on the next attempt.
                        PendingArticleEdits.Remove(Document.FileName, k)
                    Next
                End If
            Finally
                Cursor.Current = Cursors.Default
            End Try

            ' The totals come from the local counters on the SQL path and from the service
            ' response on the API path.
            Dim msg As String = Localization.Loc.T("CreaOffertaCommand_Msg_OfferCreated", offerName) & Environment.NewLine &
                                Localization.Loc.T("CreaOffertaCommand_Msg_ChaptersCount", nCapitoli) & Environment.NewLine &
                                Localization.Loc.T("CreaOffertaCommand_Msg_ArticlesCount", nArticoli)
            If nFuoriCatalogo > 0 Then
                msg &= Environment.NewLine & Localization.Loc.T("CreaOffertaCommand_Msg_NotFoundInCatalog", nFuoriCatalogo)
            End If

            ' The link between drawing and offer can only be stored when the drawing has a file
            ' name; otherwise the user is told to save first.
            If Not String.IsNullOrEmpty(Document.FileName) Then
                OffertaLink.Save(Document.FileName, offerIdx, offerName)
            Else
                msg &= Environment.NewLine & Environment.NewLine & Localization.Loc.T("CreaOffertaCommand_Msg_SaveToLink")
            End If
            MessageBox.Show(msg, Localization.Loc.T("CreaOffertaCommand_Caption_CreaOfferta"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' Any exception, from collection, dialog, SQL or API, ends here and is shown with its
            ' message; the command still finishes below.
            MessageBox.Show(Localization.Loc.T("CreaOffertaCommand_Msg_ErrorCreating", ex.Message), Localization.Loc.T("CreaOffertaCommand_Caption_CreaOfferta"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Finish()
    End Sub

    ''' <summary>Scansiona i BlockReference del layer articoli e produce gli aggregati per capitolo/modello.
    ''' Il modello letto dall'attributo Modello (non dall'etichetta) è usato come chiave e LOOKUP_MODELLO.
    ''' Un eventuale override manuale sul blocco (chiave 'Modello') prevale sul valore dell'INSERT.</summary>
    Friend Function CollectArticoli(capitoliOrder As List(Of String),
                                    capitoli As Dictionary(Of String, CapitoloAgg)) As Integer
        ' Locale polygons are built once per call and reused for every block. Returns the number
        ' of blocks counted, which equals the sum of all article counts.
        Dim localeList As List(Of LocaleInfo) = BuildLocaleList(Document)
        Dim NO_LOCALE As String = Localization.Loc.T("CreaOffertaCommand_Label_NoLocale")
        Dim totalMatched As Integer = 0

        For Each ent As MiniCAD.Entities.EntityBase In Document.Entities
            Dim br = TryCast(ent, MiniCAD.Entities.BlockReference)
            If br Is Nothing Then Continue For
            ' Locale blocks are skipped before the layer test, so they never become articles.
            If IsLocaleBlock(br) Then Continue For
            If Not String.Equals(br.Layer, ArticleLayer, StringComparison.OrdinalIgnoreCase) Then Continue For

            ' lookupModello BASE: primo attributo dell'INSERT (Modello) se valorizzato e diverso
            ' dal blocco; fallback a BlockName senza suffisso numerico e senza prefisso B2D_.
            Dim lookupBase As String = ""
            ' Attribute 0 is used as model only when it is non-blank and differs from the block
            ' name; a value equal to the block name falls back to the derived name.
            If br.Attributes IsNot Nothing AndAlso br.Attributes.Length > 0 Then
                Dim v0 As String = (If(br.Attributes(0), "")).Trim()
                If Not String.IsNullOrWhiteSpace(v0) AndAlso
                   Not String.Equals(v0, br.BlockName, StringComparison.OrdinalIgnoreCase) Then
                    lookupBase = v0
                End If
            End If
            ' Fallback example: "B2D_Sedia_3" becomes "B2D_Sedia", then "Sedia". A block still
            ' left with no model is ignored and not counted.
            If String.IsNullOrWhiteSpace(lookupBase) Then lookupBase = StripB2DPrefix(GetBaseBlockName(br.BlockName))
            If String.IsNullOrWhiteSpace(lookupBase) Then Continue For

            ' Locale: attributi[4] "Locale" o point-in-polygon
            Dim loc As String = ""
            ' Attribute 4 wins over geometry; it is tested only for empty, so a whitespace-only
            ' value becomes its own chapter name.
            If br.Attributes IsNot Nothing AndAlso br.Attributes.Length > 4 Then
                loc = If(br.Attributes(4), "")
            End If
            ' The first locale polygon containing the insertion point wins, in document entity
            ' order.
            If String.IsNullOrEmpty(loc) Then
                For Each li As LocaleInfo In localeList
                    If PointInPolygon(br.InsertionPoint, li.WorldVertices) Then
                        loc = li.Name
                        Exit For
                    End If
                Next
            End If
            ' Blocks outside every locale share one chapter named by the localized label.
            If String.IsNullOrEmpty(loc) Then loc = NO_LOCALE

            ' Lookup possibili override manuali (chiave = uniqueCode del blocco)
            Dim pos As String = If(br.Attributes IsNot Nothing AndAlso br.Attributes.Length > 3,
                                   If(br.Attributes(3), ""), "")
            ' Edits are looked up by the block's unique code and the drawing file name; a block
            ' without a code never has an edit.
            Dim uc As String = BlockUniqueCode.GetCode(br)

            Dim pend As Dictionary(Of String, String) = Nothing
            Dim haveEdit As Boolean = (Not String.IsNullOrWhiteSpace(uc)) AndAlso
                                      PendingArticleEdits.TryGet(Document.FileName, uc, pend)

            ' Modello finale: override manuale > attributo preso in import (già in lookupBase)
            Dim finalMod As String = lookupBase
            If haveEdit Then
                Dim nuovoMod As String = Nothing
                ' A non-blank "Modello" entry in the edit replaces the model, so the block is
                ' grouped under the edited model, not the original one.
                If pend.TryGetValue("Modello", nuovoMod) AndAlso Not String.IsNullOrWhiteSpace(nuovoMod) Then
                    finalMod = nuovoMod.Trim()
                End If
            End If

            Dim cap As CapitoloAgg = Nothing
            ' Creates the chapter on first use and records its order.
            If Not capitoli.TryGetValue(loc, cap) Then
                cap = New CapitoloAgg() With {.Nome = loc}
                capitoli(loc) = cap
                capitoliOrder.Add(loc)
            End If

            Dim art As ArticoloAgg = Nothing
            ' Models are keyed ignoring case within a chapter, so the same model in two locales
            ' gives two separate articles.
            If Not cap.Models.TryGetValue(finalMod, art) Then
                art = New ArticoloAgg() With {.LookupModello = finalMod}
                cap.Models(finalMod) = art
                cap.ModelOrder.Add(finalMod)
            End If

            art.Count += 1
            ' Positions are collected per block; blanks and duplicates are filtered only when
            ' written.
            If Not String.IsNullOrWhiteSpace(pos) Then art.Positions.Add(pos)

            ' The first edit dictionary is kept for the article, while every edited block's code
            ' is added for later cleanup.
            If haveEdit Then
                If art.PendingEdit Is Nothing Then art.PendingEdit = pend
                art.PendingEditKeys.Add(uc)
            End If

            totalMatched += 1
        Next

        Return totalMatched
    End Function

    ''' <summary>
    ''' A locale needs a definition whose first polyline has at least three vertices; others are
    ''' skipped. Its name is the first text entity's content, or the block name when that text is
    ''' missing or empty.
    ''' </summary>
    Friend Shared Function BuildLocaleList(doc As MiniCAD.Drawing.DrawingDocument) As List(Of LocaleInfo)
        Dim list As New List(Of LocaleInfo)
        For Each ent As MiniCAD.Entities.EntityBase In doc.Entities
            Dim br = TryCast(ent, MiniCAD.Entities.BlockReference)
            If br Is Nothing OrElse br.Definition Is Nothing Then Continue For
            If Not IsLocaleBlock(br) Then Continue For

            Dim polyline = br.Definition.Entities.OfType(Of MiniCAD.Entities.PolylineEntity)().FirstOrDefault()
            If polyline Is Nothing OrElse polyline.Vertices.Count < 3 Then Continue For
            ' Vertices are shifted by insertion point minus definition base point: base (0,0),
            ' insertion (100,50) and vertex (10,10) give (110,60).
            Dim offX As Single = br.InsertionPoint.X - br.Definition.BasePoint.X
            Dim offY As Single = br.InsertionPoint.Y - br.Definition.BasePoint.Y
            Dim world As New List(Of System.Drawing.PointF)
            For Each v In polyline.Vertices
                world.Add(New System.Drawing.PointF(v.X + offX, v.Y + offY))
            Next

            Dim textEnt = br.Definition.Entities.OfType(Of MiniCAD.Entities.TextEntity)().FirstOrDefault()
            Dim locName As String = If(textEnt IsNot Nothing AndAlso Not String.IsNullOrEmpty(textEnt.TextContent),
                                       textEnt.TextContent, br.BlockName)
            list.Add(New LocaleInfo() With {.Name = locName, .WorldVertices = world})
        Next
        Return list
    End Function

    ''' <summary>
    ''' Locale blocks are recognized only by their layer "Locali", ignoring case.
    ''' </summary>
    Friend Shared Function IsLocaleBlock(br As MiniCAD.Entities.BlockReference) As Boolean
        Return String.Equals(br.Layer, "Locali", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Ray casting: a horizontal ray to the right of the point toggles inside at each edge it
    ''' crosses; an odd number of crossings means inside. Fewer than three vertices is always
    ''' outside.
    ''' </summary>
    Friend Shared Function PointInPolygon(pt As System.Drawing.PointF, polygon As List(Of System.Drawing.PointF)) As Boolean
        Dim n As Integer = polygon.Count
        If n < 3 Then Return False
        Dim inside As Boolean = False
        Dim j As Integer = n - 1
        For i As Integer = 0 To n - 1
            Dim yi As Single = polygon(i).Y
            Dim yj As Single = polygon(j).Y
            Dim xi As Single = polygon(i).X
            Dim xj As Single = polygon(j).X
            ' The straddle test guarantees yi and yj differ, so the division cannot be by zero.
            ' For the square (0,0),(10,0),(10,10),(0,10) and point (5,5), only the right edge,
            ' crossing at x 10, lies to the right, giving one toggle and True.
            If (yi > pt.Y) <> (yj > pt.Y) Then
                If pt.X < (xj - xi) * (pt.Y - yi) / (yj - yi) + xi Then inside = Not inside
            End If
            j = i
        Next
        Return inside
    End Function

    ''' <summary>
    ''' Removes a single trailing underscore-plus-digits group: "Sedia_12" gives "Sedia", "X_1_2"
    ''' gives "X_1". Null becomes empty.
    ''' </summary>
    Private Shared Function GetBaseBlockName(name As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(If(name, ""), "_\d+$", "")
    End Function

    ''' <summary>
    ''' Case-insensitive; expects a non-null name, which GetBaseBlockName always returns.
    ''' </summary>
    Private Shared Function StripB2DPrefix(name As String) As String
        If name.StartsWith("B2D_", StringComparison.OrdinalIgnoreCase) Then
            Return name.Substring(4)
        End If
        Return name
    End Function

    ''' <summary>
    ''' Aggregate for one model within one chapter: block count, raw positions, the first pending
    ''' edit and the codes of all edited blocks.
    ''' </summary>
    Friend Class ArticoloAgg
        Public Property LookupModello As String = ""
        Public Property Count As Integer = 0
        Public Property Positions As New List(Of String)
        Public Property PendingEdit As Dictionary(Of String, String) = Nothing
        Public Property PendingEditKeys As New List(Of String)
    End Class

    ''' <summary>
    ''' Chapter aggregate; ModelOrder keeps the first-seen order used when writing, and Models uses
    ''' the same case-insensitive keys.
    ''' </summary>
    Friend Class CapitoloAgg
        Public Property Nome As String = ""
        Public Property ModelOrder As New List(Of String)
        Public Property Models As New Dictionary(Of String, ArticoloAgg)(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>
    ''' A locale's display name and its polygon already moved into drawing coordinates.
    ''' </summary>
    Friend Class LocaleInfo
        Public Property Name As String = ""
        Public Property WorldVertices As New List(Of System.Drawing.PointF)
    End Class

    ''' <summary>
    ''' The command takes no canvas input; all work happens in Activate, so the mouse handlers are
    ''' empty.
    ''' </summary>
    Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
    End Sub

    Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
    End Sub

    Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
    End Sub

End Class
End Namespace
