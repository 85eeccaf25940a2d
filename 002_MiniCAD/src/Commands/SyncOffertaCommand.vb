' Synchronises the drawing with the article positions of a linked offer. It loads the offer's
' articles from a SQL database or a REST API and compares their position labels with the labels on
' the 2D-WIRE block references. Blocks whose label the offer no longer lists are deleted, and the
' missing positions are placed by the user as one row. Activate does the comparison and
' confirmation, then PrepareGroupPlacement builds the row and starts a two-click interaction: the
' first left click fixes the insertion point, mouse movement sets the rotation, and the second
' click inserts every block, numbering unlabeled ones and writing those numbers back to the offer.
' After insertion, outlines are drawn around the rows whose locale the user agreed to create, and
' _placeState, the parallel group lists, the insertion point, scale and rotation are the state
' that the mouse, key, preview and creation methods share.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Text
Imports MiniCAD

Imports MiniCAD.Entities
Imports MiniCAD.Drawing
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient
Imports MiniCADLicensing
Imports MiniCAD.Licensing

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Sincronizza il disegno (modalità AsOfferte) con una delle offerte compatibili col cliente associato al file.
    ''' Confronta posizioni definitive vs blocchi presenti nel DWG:
    '''  1. Rimuove i blocchi non più presenti in offerta
    '''  2. Aggiunge iterativamente gli articoli mancanti, assegnando un'etichetta automatica
    '''     (prefisso_numero_suffisso) e persistendo posiz+qta.
    ''' </summary>
    Public Class SyncOffertaCommand
        Inherits CommandBase

        ' Elemento da piazzare: raggruppa i dati del simbolo/articolo
        Friend Class PendingAddition
            ''' <summary>
            ''' An empty Label marks an item that still needs a number: at placement it receives
            ''' NextAutoLabel and that label is persisted to its article, while a non-empty Label is
            ''' an offer position that already exists.
            ''' </summary>
            Public Property Label As String = ""
            Public Property Locale As String = ""
            Public Property Modello As String = ""
            Public Property Dwg2DPath As String = ""
            Public Property Dwg3DPath As String = ""
            ''' <summary>
            ''' Identifier of the offer article that PersistNewLabel appends a newly generated
            ''' position to.
            ''' </summary>
            Public Property ArticoloIdx As Integer = 0
        End Class

        ' Riepilogo del sync
        Private _removedCount As Integer = 0
        ''' <summary>
        ''' Summary counters shown by ShowFinalSummaryAndFinish. _removedCount and _unnumberedCount
        ''' come from the comparison in Activate, and the placement counters are reset there just
        ''' before the group is prepared.
        ''' </summary>
        Private _placedCount As Integer = 0
        Private _skippedNoDwg As Integer = 0
        Private _unnumberedCount As Integer = 0
        Private _localesCreatedCount As Integer = 0
        ''' <summary>
        ''' Locale names, compared case-insensitively, that the user agreed to create.
        ''' AskAboutMissingLocales fills it before placement and CreateLocaleRectangles reads it
        ''' after insertion.
        ''' </summary>
        Private _localesToCreate As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' 0 = Idle, 1 = posizionamento gruppo (sposta), 2 = rotazione gruppo
        Private _placeState As Integer = 0

        ' Gruppo di blocchi da posizionare (insieme coerente)
        Private _groupItems As List(Of PendingAddition) = New List(Of PendingAddition)
        ''' <summary>
        ''' _groupItems, _groupBlocks and _groupOffsetsX are parallel lists: index i of each
        ''' describes the same item, its block definition and its unscaled X offset along the row,
        ''' so they are always appended to together.
        ''' </summary>
        Private _groupBlocks As List(Of BlockDefinition) = New List(Of BlockDefinition)
        Private _groupOffsetsX As List(Of Double) = New List(Of Double)

        ' Punto d'inserimento corrente
        Private _insertPt As PointF
        ''' <summary>
        ''' _insertPt is fixed by the first click and is the origin of the group's local frame.
        ''' _currentPt follows the mouse and drives both the move preview and the rotation handle.
        ''' </summary>
        Private _currentPt As PointF
        ''' <summary>
        ''' Scale and rotation apply to the whole group and are reset to 1, 1 and 0 each time a
        ''' group is prepared.
        ''' </summary>
        Private _scaleX As Double = 1
        Private _scaleY As Double = 1
        Private _rotationDeg As Double = 0

        Public Sub New(canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            Try
                ' Every early exit calls Finish, so the command does not stay active with nothing
                ' to place.
                If Not AppSettings.UseAsOfferte Then
                    MessageBox.Show(Localization.Loc.T("SyncOffertaCommand_Msg_NotAsOfferteMode"), Localization.Loc.T("SyncOffertaCommand_Title"),
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Finish()
                    Return
                End If
                ' API mode needs only a base URL and SQL mode needs only a connection string. The
                ' same warning text covers either missing setting.
                Dim usesApi As Boolean = AppSettings.AsOfferteUsesApi
                Dim connStr As String = AppSettings.AsOfferteConnectionString
                If usesApi Then
                    If String.IsNullOrWhiteSpace(AppSettings.AsOfferteApiBaseUrl) Then
                        MessageBox.Show(Localization.Loc.T("SyncOffertaCommand_Msg_NoConnectionString"), Localization.Loc.T("SyncOffertaCommand_Title"),
                                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Finish()
                        Return
                    End If
                Else
                    If String.IsNullOrWhiteSpace(connStr) Then
                        MessageBox.Show(Localization.Loc.T("SyncOffertaCommand_Msg_NoConnectionString"), Localization.Loc.T("SyncOffertaCommand_Title"),
                                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Finish()
                        Return
                    End If
                End If

                ' Offer: leggi dal file, altrimenti scegli (o riutilizza la stessa)
                Dim offerIdx As Integer = 0
                Dim offerName As String = ""
                ' An offer already linked to the file is reused without asking; otherwise the
                ' picker chooses one. The link is stored only when the document has a file name,
                ' so an unsaved drawing is asked again on the next run.
                If Not OffertaLink.TryLoad(Document.FileName, offerIdx, offerName) Then
                    Using pick As New OffertaLinkPickerDialog()
                        If pick.ShowDialog(_canvas.FindForm()) <> DialogResult.OK Then
                            Finish()
                            Return
                        End If
                        offerIdx = pick.SelectedOfferIdx
                        offerName = pick.SelectedOfferName
                    End Using
                    If Not String.IsNullOrEmpty(Document.FileName) Then
                        OffertaLink.Save(Document.FileName, offerIdx, offerName)
                    End If
                End If

                ' Posizioni/articoli dalla DB (o dall'API REST in modalità as-offerte)
                Dim articles As List(Of MiniCADLicensing.OfferteRepository.OfferArticleRow)
                ' The cursor is restored in Finally so a failed query or call does not leave the
                ' wait cursor showing; the exception itself still reaches the outer Catch.
                Cursor.Current = Cursors.WaitCursor
                Try
                    If usesApi Then
                        ' The API request is scoped by the current license's key, table name and
                        ' customer code, together with the offer index.
                        Dim lic = LicenseGate.CurrentLicense
                        articles = MiniCADLicensing.AcadSelectorApiClient.GetArticlesForOffer(
                            AppSettings.AsOfferteApiBaseUrl, lic.ApiKey, lic.TableName, lic.CodiceCliente, offerIdx)
                    Else
                        Using conn As New SqlConnection(connStr)
                            conn.Open()
                            articles = OfferteRepository.GetArticlesForOffer(conn, offerIdx)
                        End Using
                    End If
                Finally
                    Cursor.Current = Cursors.Default
                End Try

                ' Indice posizione singola → articolo
                Dim definedPositions As New Dictionary(Of String, OfferteRepository.OfferArticleRow)(StringComparer.OrdinalIgnoreCase)
                Dim positionsToEnrich As New List(Of PendingAddition)
                ' Each comma-separated, trimmed, non-empty position becomes a key to its article,
                ' and a position listed by two articles keeps the later one. Quantity beyond the
                ' listed positions becomes unlabeled additions. For example, Posizione "P1, P2"
                ' with Quantita 4 indexes P1 and P2 and queues two items to be numbered, while a
                ' quantity at or below the listed count queues nothing because the loop range is
                ' empty.
                For Each art In articles
                    Dim assigned As Integer = 0
                    For Each p In art.Posizione.Split(","c)
                        Dim pp = p.Trim()
                        If pp.Length <> 0 Then
                            definedPositions(pp) = art
                            assigned += 1
                        End If
                    Next
                    For i As Integer = 1 To (art.Quantita - assigned)
                        positionsToEnrich.Add(New PendingAddition With {
                            .Label = "",
                            .Locale = art.Locale,
                            .Modello = art.Modello,
                            .Dwg2DPath = art.AcadBlk2D,
                            .Dwg3DPath = art.AcadBlk3D,
                            .ArticoloIdx = art.ArticoloIdx})
                    Next
                Next

                ' Blocchi presenti nel DWG (i 2D-WIRE): con attribute [3] non vuoto vanno indicizzati, gli altri contati
                Dim drawnLabels As New Dictionary(Of String, BlockReference)(StringComparer.OrdinalIgnoreCase)
                ' Only block references on layer 2D-WIRE that are not locale blocks are examined,
                ' and attribute slot 3 holds the position label. Blocks without a label are only
                ' counted: they never enter the removal or addition lists. When two blocks share a
                ' label, the later one in Document.Entities is the one indexed.
                Dim unnumbered As Integer = 0
                For Each ent As EntityBase In Document.Entities
                    Dim br = TryCast(ent, BlockReference)
                    If br Is Nothing Then Continue For
                    If CreaOffertaCommand.IsLocaleBlock(br) Then Continue For
                    If Not String.Equals(br.Layer, "2D-WIRE", StringComparison.OrdinalIgnoreCase) Then Continue For
                    Dim lab = If(br.Attributes IsNot Nothing AndAlso br.Attributes.Length > 3, br.Attributes(3), "")
                    If String.IsNullOrEmpty(lab) Then
                        unnumbered += 1
                    Else
                        drawnLabels(lab) = br
                    End If
                Next
                _unnumberedCount = unnumbered

                ' Calcolo insiemistico tra articoli definiti e blocchi trovati nel DWG
                Dim toRemove As New List(Of BlockReference)
                ' I blocchi non definiti in nessuna posiz vanno tutti rimossi
                For Each kv In drawnLabels
                    ' A labelled block is removed when no article lists its label; the comparison
                    ' ignores case.
                    If Not definedPositions.ContainsKey(kv.Key) Then
                        toRemove.Add(kv.Value)
                    End If
                Next

                Dim toAdd As New List(Of PendingAddition)
                For Each kv In definedPositions
                    ' An offer position with no block of that label in the drawing becomes an
                    ' addition that keeps its offer label.
                    If Not drawnLabels.ContainsKey(kv.Key) Then

                        toAdd.Add(New PendingAddition With {
                                .Label = kv.Key,
                                .Locale = kv.Value.Locale,
                                .Modello = kv.Value.Modello,
                                .Dwg2DPath = kv.Value.AcadBlk2D,
                                .Dwg3DPath = kv.Value.AcadBlk3D,
                                .ArticoloIdx = kv.Value.ArticoloIdx})
                    End If
                Next
                ' Aggiungi anche le posizioni ancora senza numero
                toAdd.AddRange(positionsToEnrich)

                ' With nothing to remove and nothing to add, the drawing already matches the
                ' offer, so the command reports that and ends.
                If toRemove.Count = 0 AndAlso toAdd.Count = 0 Then
                    MessageBox.Show(Localization.Loc.T("SyncOffertaCommand_Msg_NoDifferences", offerName),
                                    Localization.Loc.T("SyncOffertaCommand_Title"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Finish()
                    Return
                End If

                ' Conferma all'utente
                Dim selectedToAdd As List(Of PendingAddition)
                ' The dialog returns only the chosen additions. Every block in toRemove is deleted
                ' once the user confirms, whatever is selected for adding.
                Using dlg As New SyncConfirmDialog(offerName, toRemove, toAdd)
                    If dlg.ShowDialog(_canvas.FindForm()) <> DialogResult.OK Then
                        Finish()
                        Return
                    End If
                    selectedToAdd = dlg.SelectedToAdd
                End Using

                ' Rimozione immediata dei blocchi obsoleti
                _removedCount = toRemove.Count
                If toRemove.Count > 0 Then
                    ' Removal happens before placement starts, so it stays applied even if the
                    ' user later ends placement with Escape or placement fails.
                    Document.RemoveEntities(toRemove.Cast(Of EntityBase)())
                    _canvas.Invalidate()
                End If

                ' Inserimento iterativo delle posizioni mancanti, con numerazione auto
                _placedCount = 0
                _skippedNoDwg = 0
                _localesCreatedCount = 0

                ' Control then returns to the event loop. The rest of the work happens in the
                ' mouse handlers once PrepareGroupPlacement has set _placeState to 1.
                PrepareGroupPlacement(selectedToAdd)
            Catch ex As Exception
                ' Any failure during loading, comparison or removal reports the message and ends
                ' the command.
                MessageBox.Show(Localization.Loc.T("SyncOffertaCommand_Msg_SyncError", ex.Message),
                                Localization.Loc.T("SyncOffertaCommand_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finish()
            End Try
        End Sub

        ''' <summary>Prepara un gruppo di blocchi da piazzare, calcolando gli offset.</summary>
        Private Sub PrepareGroupPlacement(items As List(Of PendingAddition))
            _groupItems = New List(Of PendingAddition)()
            _groupBlocks = New List(Of BlockDefinition)()
            _groupOffsetsX = New List(Of Double)()

            ' Sorting by locale, ignoring case, keeps items of the same locale next to each other.
            ' CreateLocaleRectangles relies on this when it groups consecutive items into one
            ' outline.
            Dim sorted = items.OrderBy(Function(it) it.Locale, StringComparer.OrdinalIgnoreCase).ToList()
            Dim acc As Double = 0
            ' Offsets are the running sum of the preceding block widths, so blocks sit edge to
            ' edge along local X: widths 40, 60 and 30 give offsets 0, 40 and 100. A block without
            ' a bounding box adds no width. An item whose 2D file yields no definition is skipped
            ' and counted in _skippedNoDwg without taking an offset.
            For Each it In sorted
                Dim dwg2D = ResolveDwg2DPath(it.Dwg2DPath)
                Dim blockDef = DwgBlockImportHelper.BuildBlockDefinition(Me.Document, dwg2D)
                If blockDef Is Nothing Then
                    _skippedNoDwg += 1
                    Continue For
                End If
                _groupItems.Add(it)
                _groupBlocks.Add(blockDef)
                _groupOffsetsX.Add(acc)
                Dim bbox = blockDef.GetBoundingBox()
                acc += If(bbox.HasValue, bbox.Value.Width, 0)
            Next

            If _groupItems.Count = 0 Then
                ' Nessun blocco valido — chiudi ma mostra riepilogo (con i conteggi di rimozione)
                ShowFinalSummaryAndFinish()
                Return
            End If

            ' Chiedi conferma per locali mancanti
            AskAboutMissingLocales()

            ' The locale questions are asked before the first click, so placement itself is not
            ' interrupted. Scale and rotation then start neutral, and the preview begins at the
            ' canvas centre converted to world coordinates.
            _scaleX = 1 : _scaleY = 1 : _rotationDeg = 0
            _placeState = 1
            _currentPt = _canvas.Viewport.ScreenToWorld(_canvas.Width / 2, _canvas.Height / 2)
            Dim who As String
            ' The prompt names the model when a single block is placed and gives the count
            ' otherwise.
            If _groupItems.Count = 1 Then
                who = Localization.Loc.T("SyncOffertaCommand_What_SingleModel", _groupItems(0).Modello)
            Else
                who = Localization.Loc.T("SyncOffertaCommand_What_MultipleBlocks", _groupItems.Count)
            End If
            SetPrompt(Localization.Loc.T("SyncOffertaCommand_Prompt_PlaceGroup", who))
            _canvas.Invalidate()
        End Sub

        ''' <summary>
        ''' Asks once per distinct locale name, ignoring case and blank names, and only for names
        ''' that match no locale already in the document. Only Yes answers are kept. Clearing the
        ''' set first drops answers left over from an earlier group.
        ''' </summary>
        Private Sub AskAboutMissingLocales()
            _localesToCreate.Clear()
            Dim allLocales = CreaOffertaCommand.BuildLocaleList(Document)
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each it In _groupItems
                If String.IsNullOrWhiteSpace(it.Locale) Then Continue For
                If seen.Add(it.Locale) Then
                    If Not allLocales.Any(Function(l) String.Equals(l.Name, it.Locale, StringComparison.OrdinalIgnoreCase)) Then
                        Dim res = MessageBox.Show(
                            Localization.Loc.T("SyncOffertaCommand_Msg_ConfirmCreateLocale", it.Locale),
                            Localization.Loc.T("SyncOffertaCommand_Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        If res = DialogResult.Yes Then
                            _localesToCreate.Add(it.Locale)
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Rotates a point of the group's local frame by the group angle and moves it to _insertPt.
        ''' With rotation 90°, cos is 0 and sin is 1, so local (10, 0) maps to _insertPt plus (0,
        ''' 10).
        ''' </summary>
        Private Function GroupLocalToWorld(lx As Double, ly As Double, cos As Double, sin As Double) As PointF
            Return New PointF(CSng(_insertPt.X + lx * cos - ly * sin),
                              CSng(_insertPt.Y + lx * sin + ly * cos))
        End Function

        ''' <summary>
        ''' Inverse of GroupLocalToWorld: it subtracts _insertPt and rotates by the negative angle
        ''' using the transposed rotation matrix. A point sent through both functions therefore
        ''' returns unchanged apart from rounding.
        ''' </summary>
        Private Function WorldToGroupLocal(worldPt As PointF, cos As Double, sin As Double) As (Double, Double)
            Dim dx As Double = worldPt.X - _insertPt.X
            Dim dy As Double = worldPt.Y - _insertPt.Y
            Return (dx * cos + dy * sin, -dx * sin + dy * cos)
        End Function

        ''' <summary>
        ''' Geometry of one locale outline in the group's local frame, with X along the row and Y up
        ''' from the insertion point. Raw values are the extent of the blocks themselves and Ideal
        ''' values add margins. The four outer X values let the top and bottom corners of a side
        ''' differ, so the outline can become a quadrilateral with slanted sides where neighbours
        ''' meet.
        ''' </summary>
        Private Class LocaleGeom
            Public Property Name As String = ""
            Public Property RawLeft As Double
            Public Property RawRight As Double
            Public Property RawBottom As Double
            Public Property IdealLeft As Double
            Public Property IdealRight As Double
            Public Property IdealTop As Double
            Public Property IdealBottom As Double
            ''' <summary>
            ''' Minimum room from the left edge needed for the label: the estimated text width plus
            ''' 2 units on each side.
            ''' </summary>
            Public Property RequiredWidthFromLeft As Double

            ' Outer boundaries of the rectangle
            Public Property LeftTopX As Double
            Public Property LeftBottomX As Double
            Public Property RightTopX As Double
            Public Property RightBottomX As Double
        End Class

        ''' <summary>
        ''' Builds outline blocks around each run of adjacent items whose locale is in
        ''' _localesToCreate. All geometry is computed in the group's local frame using the final
        ''' scale and rotation. It is then adjusted against neighbouring new outlines and against
        ''' existing locales before being mapped to world coordinates.
        ''' </summary>
        Private Sub CreateLocaleRectangles()
            If _localesToCreate.Count = 0 Then Return
            ' The label height is 14 screen pixels converted to world units at the current zoom.
            ' Both the text size and the room reserved for it therefore depend on the view at the
            ' moment of placement.
            Dim labelHeightWorld As Double = _canvas.Viewport.ScreenLenToWorld(14)
            Dim cos = Math.Cos(_rotationDeg * Math.PI / 180.0)
            Dim sin = Math.Sin(_rotationDeg * Math.PI / 180.0)

            ' Group consecutive items by exact locale name. Skip if it's not in _localesToCreate
            Dim geometries As New List(Of LocaleGeom)()
            ' For a run from i to j - 1 with the same locale, setting i to j - 1 at the end of the
            ' body makes the next iteration start at j. Each run is therefore visited once, and
            ' runs whose locale is not to be created are skipped the same way.
            For i = 0 To _groupItems.Count - 1
                Dim loc = _groupItems(i).Locale
                Dim j = i
                While j < _groupItems.Count AndAlso String.Equals(_groupItems(j).Locale, loc, StringComparison.OrdinalIgnoreCase)
                    j += 1
                End While
                If Not String.IsNullOrWhiteSpace(loc) AndAlso _localesToCreate.Contains(loc) Then
                    Dim geom As New LocaleGeom() With {
                        .Name = loc
                    }

                    ' Raw horizontal extents: flush against the module edges
                    geom.RawLeft = _groupOffsetsX(i) * _scaleX
                    ' The run spans from the first item's offset to the last item's offset plus
                    ' its width, both scaled. Offsets 40 and 100 with a last width of 30 at scale
                    ' 1 give a span from 40 to 130.
                    Dim widthBB = _groupBlocks(j - 1).GetBoundingBox()
                    Dim singleW = If(widthBB.HasValue, widthBB.Value.Width, 0.0)
                    geom.RawRight = (_groupOffsetsX(j - 1) + singleW) * _scaleX

                    ' Raw vertical extent
                    Dim maxH As Double = 0
                    ' The height is that of the tallest scaled block in the run. The outline
                    ' treats the blocks as reaching from local Y 0 down to -maxH.
                    For k = i To j - 1
                        Dim bb = _groupBlocks(k).GetBoundingBox()
                        If bb.HasValue Then maxH = Math.Max(maxH, bb.Value.Height * _scaleY)
                    Next
                    geom.RawBottom = -maxH

                    ' Ideal extents: margin of 10% of the size, at least 10
                    Dim rawW = geom.RawRight - geom.RawLeft
                    Dim rawH_total = maxH
                    ' Margins are 10% of the extent, with a minimum of 10. A run 200 wide and 50
                    ' high gets 20 horizontally and 10 vertically.
                    Dim offsetX = Math.Max(rawW * 0.1, 10.0)
                    Dim offsetY = Math.Max(rawH_total * 0.1, 10.0)
                    geom.IdealLeft = geom.RawLeft - offsetX
                    geom.IdealRight = geom.RawRight + offsetX
                    geom.IdealTop = offsetY
                    geom.IdealBottom = geom.RawBottom - offsetY

                    ' Label occupies exactly: 2px margin, text width (dynamic), then 2px margin at the right.
                    Dim estimatedTextWidth = labelHeightWorld * loc.Length * 0.6
                    Dim textStartY = labelHeightWorld + 4.0
                    If textStartY > offsetY Then
                        geom.IdealBottom = geom.RawBottom - textStartY
                    End If

                    ' Requirement is geometrically derived from the texts widths
                    geom.RequiredWidthFromLeft = 2.0 + estimatedTextWidth + 2.0

                    ' A run narrower than its label is widened to the right only, so the left edge
                    ' stays put.
                    If geom.IdealRight - geom.IdealLeft < geom.RequiredWidthFromLeft Then
                        geom.IdealRight = geom.IdealLeft + geom.RequiredWidthFromLeft
                    End If

                    ' Initialize outer boundaries to ideal boundaries
                    geom.LeftTopX = geom.IdealLeft
                    geom.LeftBottomX = geom.IdealLeft
                    geom.RightTopX = geom.IdealRight
                    geom.RightBottomX = geom.IdealRight

                    geometries.Add(geom)
                End If
                i = j - 1
            Next

            If geometries.Count = 0 Then Return

            ' Resolve preliminary overlaps between each consecutive pair of new locals
            For i = 0 To geometries.Count - 2
                Dim g1 = geometries(i)
                Dim g2 = geometries(i + 1)
                If g1.IdealRight <= g2.IdealLeft Then Continue For

                ' True geometric overlap between ideal rectangles
                Dim middleXReal = (g1.IdealRight + g2.IdealLeft) / 2.0

                ' The width constraint is applied: g2 cannot be shifted left of its RequiredWidthFromLeft of space.
                Dim reqX As Double = g2.RawLeft - g2.RequiredWidthFromLeft

                ' Example: g1 blocks span 0 to 100, g2 blocks span 130 to 230, margins are 20 and
                ' g2 needs 40 of label room. IdealRight 120 overlaps IdealLeft 110, the midpoint
                ' is 115 and reqX is 90. bWorld is min(115, 90) = 90, raised to g1's 100; topX
                ' stays 115, within g2's 130. The shared edge runs from 115 at the top to 100 at
                ' the bottom.
                Dim bWorld = Math.Min(middleXReal, reqX)
                Dim topX = Math.Max(middleXReal, g1.RawRight)

                ' bWorld cannot be further left than the right edge of g1's modules.
                bWorld = Math.Max(bWorld, g1.RawRight)
                ' topX cannot be further right than the left edge of g2's modules.
                topX = Math.Min(topX, g2.RawLeft)

                g1.RightTopX = topX
                g1.RightBottomX = bWorld

                g2.LeftTopX = topX
                g2.LeftBottomX = bWorld
            Next

            ' Collision check with existing locale blocks (transformed into module local space)
            Dim existingLocaleBoxes = GetExistingLocaleLocalBoxes(cos, sin)
            For Each geom In geometries
                For Each eb In existingLocaleBoxes
                    ' The overlap on each axis is the length of the intersection, and zero or less
                    ' means the boxes only touch or are apart. The smaller overlap decides the
                    ' direction, so the outline gives way along its shallower intersection.
                    Dim minX_b = Math.Min(geom.LeftTopX, geom.LeftBottomX)
                    Dim maxX_b = Math.Min(Math.Max(geom.RightTopX, geom.RightBottomX), eb.Right)
                    Dim ovX = maxX_b - Math.Max(minX_b, eb.Left)

                    Dim ovY = Math.Min(geom.IdealTop, eb.Bottom) - Math.Max(geom.IdealBottom, eb.Top)
                    If ovX <= 0 OrElse ovY <= 0 Then Continue For

                    If ovX <= ovY Then
                        ' Lateral overlap: resolve horizontal compression
                        Dim masterCenterX = (geom.RawLeft + geom.RawRight) / 2.0
                        Dim existingCenterX = (eb.Left + eb.Right) / 2.0

                        If existingCenterX >= masterCenterX Then
                            ' Existing is to the right: pull our right edges back
                            Dim targetLimit = Math.Max(eb.Left - 5.0, geom.RawRight)
                            If geom.RightTopX > targetLimit Then geom.RightTopX = targetLimit
                            If geom.RightBottomX > targetLimit Then geom.RightBottomX = targetLimit
                        Else
                            ' Existing is to the left: pull our left edges in
                            Dim targetLimit = Math.Min(eb.Right + 5.0, geom.RawLeft)
                            If geom.LeftTopX < targetLimit Then geom.LeftTopX = targetLimit
                            If geom.LeftBottomX < targetLimit Then geom.LeftBottomX = targetLimit
                        End If
                    Else
                        ' Vertical overlap
                        Dim masterCenterY = geom.RawBottom / 2.0
                        ' The centre of the blocks' own vertical span, halfway between 0 and
                        ' RawBottom, is compared with the centre of the existing box.
                        Dim existingCenterY = (eb.Top + eb.Bottom) / 2.0

                        If existingCenterY >= masterCenterY Then
                            ' Existing is above: lower our top edge
                            Dim targetLimit = Math.Max(eb.Top - 5.0, 0.0)
                            If geom.IdealTop > targetLimit Then geom.IdealTop = targetLimit
                        Else
                            ' Existing is below: raise our bottom edge
                            Dim targetLimit = Math.Min(eb.Bottom + 5.0, geom.RawBottom)
                            If geom.IdealBottom < targetLimit Then geom.IdealBottom = targetLimit
                        End If
                    End If
                Next
            Next

            ' Create the final locale blocks (outline + label)
            Document.EnsureLayer("Locali")
            ' Outlines and labels go on the Locali layer, which is created if needed, and are
            ' drawn in cyan.
            Dim localeColor = Color.Cyan

            For Each geom In geometries
                ' Transform local corners to world coords
                Dim p1 = GroupLocalToWorld(geom.LeftTopX, geom.IdealTop, cos, sin)
                Dim p2 = GroupLocalToWorld(geom.RightTopX, geom.IdealTop, cos, sin)
                Dim p3 = GroupLocalToWorld(geom.RightBottomX, geom.IdealBottom, cos, sin)
                Dim p4 = GroupLocalToWorld(geom.LeftBottomX, geom.IdealBottom, cos, sin)
                Dim poly As New PolylineEntity(New List(Of PointF) From {p1, p2, p3, p4}, True) With {
                    .Layer = "Locali", .EntityColor = localeColor
                }

                ' Text label at the bottom left. Y increases upwards, so the "Bottom" coordinate
                ' is numerically lower than the "Top" coordinate.
                ' We need to place text starting at the lower edge (BottomY + 2.0).

                Dim pText = GroupLocalToWorld(geom.LeftBottomX + 2.0, geom.IdealBottom + 2.0, cos, sin)
                Dim txt As New TextEntity(pText, geom.Name, labelHeightWorld) With {
                    .Layer = "Locali", .EntityColor = localeColor
                }

                ' Align text horizontally and vertically
                txt.HorizontalAlignment = 0 ' left
                txt.VerticalAlignment = 1   ' middle

                ' A name already used by a block definition gets the first free suffix counting up
                ' from 2. With Cucina and Cucina_2 taken, Cucina_3 is used.
                Dim bname = geom.Name
                If Document.Blocks.ContainsKey(bname) Then
                    Dim suffix = 2
                    Do While Document.Blocks.ContainsKey($"{bname}_{suffix}")
                        suffix += 1
                    Loop
                    bname = $"{bname}_{suffix}"
                End If
                ' The definition's base point and the reference's insertion point are both p1. The
                ' outline and text already hold rotated world coordinates, and the reference is
                ' given no rotation or scale of its own.
                Dim bdef As New BlockDefinition(bname) With {.BasePoint = p1}
                bdef.AddEntity(poly)
                bdef.AddEntity(txt)
                Document.AddBlock(bdef)
                Dim bref As New BlockReference(bname, p1) With {.Definition = bdef, .Layer = "Locali"}
                Document.AddEntity(bref)
                _localesCreatedCount += 1
            Next
        End Sub

        ''' <summary>
        ''' Returns the bounds of every document locale that has vertices, expressed in the group's
        ''' local frame. Because each vertex is rotated first, each box is aligned with the group
        ''' rather than with the world axes.
        ''' </summary>
        Private Function GetExistingLocaleLocalBoxes(cos As Double, sin As Double) As List(Of RectangleF)
            Dim boxes As New List(Of RectangleF)()
            For Each locale In CreaOffertaCommand.BuildLocaleList(Document)
                If locale.WorldVertices.Count = 0 Then Continue For
                Dim minX As Double = Double.MaxValue, maxX As Double = Double.MinValue
                Dim minY As Double = Double.MaxValue, maxY As Double = Double.MinValue
                For Each pt In locale.WorldVertices
                    Dim localPt = WorldToGroupLocal(pt, cos, sin)
                    If localPt.Item1 < minX Then minX = localPt.Item1
                    If localPt.Item1 > maxX Then maxX = localPt.Item1
                    If localPt.Item2 < minY Then minY = localPt.Item2
                    If localPt.Item2 > maxY Then maxY = localPt.Item2
                Next
                boxes.Add(New RectangleF(CSng(minX), CSng(minY), CSng(maxX - minX), CSng(maxY - minY)))
            Next
            Return boxes
        End Function

        ''' <summary>
        ''' In state 1 the preview simply follows the mouse. In state 2 the angle is that of the
        ''' vector from the insertion point to the cursor, and holding Shift rounds it to a multiple
        ''' of 45°, so dx 10, dy 9 (about 42°) gives 45°. A zero vector is skipped and the previous
        ''' angle kept.
        ''' </summary>
        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            If _placeState = 1 Then
                _currentPt = worldPt
                _canvas.Invalidate()
            ElseIf _placeState = 2 Then
                _currentPt = worldPt
                Dim dx As Double = worldPt.X - _insertPt.X
                Dim dy As Double = worldPt.Y - _insertPt.Y
                If dx <> 0 OrElse dy <> 0 Then
                    Dim ang = Math.Atan2(dy, dx) * 180.0 / Math.PI
                    If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                        ang = Math.Round(ang / 45.0) * 45.0
                    End If
                    _rotationDeg = ang
                End If
                _canvas.Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Only left clicks act. The first click fixes the insertion point and switches to
        ''' rotation; the second commits the whole group.
        ''' </summary>
        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button <> MouseButtons.Left Then Return
            If _placeState = 1 Then
                _insertPt = worldPt
                _currentPt = worldPt
                _placeState = 2
                SetPrompt(Localization.Loc.T("SyncOffertaCommand_Prompt_Rotate"))
                _canvas.Invalidate()
            ElseIf _placeState = 2 Then
                Try
                    Document.EnsureLayer("2D-WIRE")
                    ' Per ogni elemento del gruppo, calcola la posizione e inserisci il blocco
                    Dim cos = Math.Cos(_rotationDeg * Math.PI / 180.0)
                    Dim sin = Math.Sin(_rotationDeg * Math.PI / 180.0)
                    ' Each block sits at its scaled offset along the rotated local X axis from the
                    ' insertion point and takes the group's scale and rotation.
                    For i = 0 To _groupItems.Count - 1
                        Dim it = _groupItems(i)
                        Dim blockDef = _groupBlocks(i)
                        Dim lx = _groupOffsetsX(i) * _scaleX
                        Dim worldIns As New PointF(
                            CSng(_insertPt.X + lx * cos),
                            CSng(_insertPt.Y + lx * sin))

                        ' Labels are generated one at a time, and each block is added before the
                        ' next call. NextAutoLabel therefore sees the previous block, and
                        ' successive items get increasing numbers.
                        Dim justAssigned = String.IsNullOrEmpty(it.Label)
                        Dim label = If(justAssigned, NextAutoLabel(), it.Label)
                        Dim blockRef As New BlockReference(blockDef.Name, worldIns) With {
                            .ScaleX = _scaleX, .ScaleY = _scaleY, .RotationDeg = _rotationDeg,
                            .Definition = blockDef, .Layer = "2D-WIRE"}
                        ' The attribute slots used here are 1 for the resolved 3D path, 3 for the
                        ' position label that the sync reads back, and 4 for the locale.
                        blockRef.Attributes(1) = ResolveDwg3DPath(it.Dwg3DPath)
                        blockRef.Attributes(3) = label
                        blockRef.Attributes(4) = it.Locale
                        Document.AddEntity(blockRef)

                        ' Persisti posiz+qta solo se l'etichetta è stata assegnata dal sync.
                        If justAssigned Then
                            PersistNewLabel(it.ArticoloIdx, label)
                        End If

                        _placedCount += 1
                    Next
                    ' Genera i rettangoli dei locali mancanti prima di chiudere
                    CreateLocaleRectangles()
                    ' Locale outlines are built after all blocks are inserted, using the final
                    ' insertion point, scale and rotation. The scene is then refreshed and the
                    ' summary ends the command.
                    _canvas.InvalidateScene()
                    _placeState = 0
                    ShowFinalSummaryAndFinish()
                Catch ex As Exception
                    ' A failure partway leaves the blocks already inserted in place. The summary
                    ' then reports how many items of the group were not placed.
                    MessageBox.Show(Localization.Loc.T("SyncOffertaCommand_Msg_PlacementError", ex.Message),
                                    Localization.Loc.T("SyncOffertaCommand_Title"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    _placeState = 0
                    ShowFinalSummaryAndFinish()
                End Try
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        ''' <summary>
        ''' Escape during placement ends with the summary, keeping the removals and any inserted
        ''' blocks; when idle, Escape cancels. Plus and minus change both scales together in steps
        ''' of 0.1, kept between 0.1 and 100.
        ''' </summary>
        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                If _placeState <> 0 Then
                    ' Durante il posizionamento, Escape chiude l'inserimento corrente
                    _placeState = 0
                    ShowFinalSummaryAndFinish()
                Else
                    Cancel()
                End If
                Return
            End If

            If _placeState <> 0 Then
                If e.KeyCode = Keys.Add OrElse e.KeyCode = Keys.Oemplus Then
                    ' Starting from 1, one press of plus gives 1.1 and one press of minus gives
                    ' 0.9.
                    _scaleX = Math.Min(_scaleX + 0.1, 100.0)
                    _scaleY = Math.Min(_scaleY + 0.1, 100.0)
                    _canvas.Invalidate()
                End If
                If e.KeyCode = Keys.Subtract OrElse e.KeyCode = Keys.OemMinus Then
                    _scaleX = Math.Max(_scaleX - 0.1, 0.1)
                    _scaleY = Math.Max(_scaleY - 0.1, 0.1)
                    _canvas.Invalidate()
                End If
            End If
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            ' Nothing is drawn when idle or when no group is prepared. Cancel and the summary
            ' guarantee this by clearing the blocks.
            If _groupBlocks.Count = 0 OrElse _placeState = 0 Then Return
            If _placeState = 1 Then
                ' Preview di posizionamento: disegna i blocchi nella posizione del mouse,
                ' affiancati secondo il loro offset.
                For i = 0 To _groupBlocks.Count - 1
                    Dim bd = _groupBlocks(i)

                    ' The move preview applies no rotation: blocks are laid out along world X from
                    ' the cursor by their scaled offsets. Each block is drawn in screen space,
                    ' shifted so its base point lands on the preview point and scaled around the
                    ' base point's screen position.
                    Dim wp As New PointF(CSng(_currentPt.X + _groupOffsetsX(i) * _scaleX), _currentPt.Y)
                    Dim sp_base = vp.WorldToScreen(bd.BasePoint)
                    Dim sp_preview = vp.WorldToScreen(wp)
                    Dim px As Single = sp_preview.X - sp_base.X
                    Dim py As Single = sp_preview.Y - sp_base.Y
                    Dim gstate = g.Save()
                    Try
                        g.TranslateTransform(px, py)
                        g.TranslateTransform(sp_base.X, sp_base.Y)
                        g.ScaleTransform(CSng(_scaleX), CSng(_scaleY))
                        g.TranslateTransform(-sp_base.X, -sp_base.Y)
                        For Each ent In bd.Entities
                            ' A failing entity is skipped, so one bad element does not stop the
                            ' rest of the preview from painting.
                            Try
                                ent.Draw(g, vp)
                            Catch
                            End Try
                        Next
                    Finally
                        g.Restore(gstate)
                    End Try
                Next
                ' A cyan cross reaching 12 pixels each way marks the cursor.
                Dim sp = vp.WorldToScreen(_currentPt)
                Using p As New Pen(Color.Cyan, 1.0F)
                    Dim s = 12.0F
                    g.DrawLine(p, sp.X - s, sp.Y, sp.X + s, sp.Y)
                    g.DrawLine(p, sp.X, sp.Y - s, sp.X, sp.Y + s)
                End Using
            ElseIf _placeState = 2 Then
                ' Preview rotazione: ruota il gruppo di blocchi attorno a _insertPt.
                Dim cos = Math.Cos(_rotationDeg * Math.PI / 180.0)
                Dim sin = Math.Sin(_rotationDeg * Math.PI / 180.0)
                For i = 0 To _groupBlocks.Count - 1
                    Dim bd = _groupBlocks(i)
                    Dim lx = _groupOffsetsX(i) * _scaleX
                    Dim wpX = _insertPt.X + lx * cos
                    Dim wpY = _insertPt.Y + lx * sin
                    Dim wp = New PointF(CSng(wpX), CSng(wpY))
                    Try
                        bd.Draw(g, vp, wp, _scaleX, _scaleY, _rotationDeg, False, 0.0, False, False)
                    Catch
                    End Try
                Next
                ' A dashed line from the insertion point to the cursor shows the rotation handle,
                ' and the angle in degrees is written next to the cursor.
                Dim sp0 = vp.WorldToScreen(_insertPt)
                Dim sp1 = vp.WorldToScreen(_currentPt)
                Using p As New Pen(Color.FromArgb(180, Color.Cyan), 1.0F) With {.DashStyle = DashStyle.Dash}
                    g.DrawLine(p, sp0, sp1)
                End Using
                g.FillEllipse(Brushes.Cyan, sp0.X - 2.5F, sp0.Y - 2.5F, 5.0F, 5.0F)
                Dim angTxt As String = $"{_rotationDeg:0.0}°"
                Using f As New Font("Segoe UI", 9.0F)
                    g.DrawString(angTxt, f, Brushes.Yellow, sp1.X + 10, sp1.Y + 10)
                End Using
            End If
        End Sub

        Public Overrides Sub Cancel()
            ' Clearing the blocks stops DrawPreview from drawing anything before the base class
            ' ends the command.
            _placeState = 0
            _groupBlocks.Clear()
            _canvas.Invalidate()
            MyBase.Cancel()
        End Sub

        Private Sub ShowFinalSummaryAndFinish()
            Dim sb As New StringBuilder()
            ' Optional lines are added only when their count is non-zero.
            sb.AppendLine(Localization.Loc.T("SyncOffertaCommand_Msg_Completed"))
            sb.AppendLine(Localization.Loc.T("SyncOffertaCommand_Msg_Removed", _removedCount))
            sb.AppendLine(Localization.Loc.T("SyncOffertaCommand_Msg_Added", _placedCount))
            If _skippedNoDwg > 0 Then
                sb.AppendLine(Localization.Loc.T("SyncOffertaCommand_Msg_SkippedNoDwg", _skippedNoDwg))
            End If
            If _localesCreatedCount > 0 Then
                sb.AppendLine(Localization.Loc.T("SyncOffertaCommand_Msg_LocalesCreated", _localesCreatedCount))
            End If
            ' notPlaced is the size of the prepared group minus the blocks inserted. A group of 5
            ' ended with Escape before the second click reports 5.
            Dim notPlaced As Integer = _groupItems.Count - _placedCount
            If notPlaced > 0 Then
                sb.AppendLine(Localization.Loc.T("SyncOffertaCommand_Msg_NotPlaced", notPlaced))
            End If
            If _unnumberedCount > 0 Then
                sb.AppendLine(Localization.Loc.T("SyncOffertaCommand_Msg_Unnumbered", _unnumberedCount))
            End If
            MessageBox.Show(sb.ToString(), Localization.Loc.T("SyncOffertaCommand_Title"),
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            _placeState = 0
            _groupBlocks.Clear()
            Finish()
        End Sub

        ''' <summary>Calcola il path effettivo del DWG 2D combinando acada2D con il blocksBasePath configurato.</summary>
        Private Function ResolveDwg2DPath(acadBlk2D As String) As String
            ' A blank name gives an empty path, and with no base folder the name is returned
            ' unchanged. Otherwise Path.Combine joins the two, returning the name itself when it
            ' is already rooted.
            If String.IsNullOrWhiteSpace(acadBlk2D) Then Return ""
            Dim basePath = AppSettings.BlocksBasePath
            If String.IsNullOrWhiteSpace(basePath) Then Return acadBlk2D
            Return IO.Path.Combine(basePath, acadBlk2D)
        End Function

        ''' <summary>Calcola il path effettivo del DWG 3D combinando acada3D con il blocks3DBasePath configurato.</summary>
        Private Function ResolveDwg3DPath(acadBlk3D As String) As String
            ' Same rule as the 2D path, but with the 3D base folder. The result is stored in
            ' attribute slot 1 of the placed block.
            If String.IsNullOrWhiteSpace(acadBlk3D) Then Return ""
            Dim basePath = AppSettings.Blocks3DBasePath
            If String.IsNullOrWhiteSpace(basePath) Then Return acadBlk3D
            Return IO.Path.Combine(basePath, acadBlk3D)
        End Function

        ''' <summary>
        ''' Calcola la prossima etichetta automatica dal numero massimo già usato tra i blocchi attuali (solo la parte numerica).
        ''' </summary>
        Private Function NextAutoLabel() As String
            ' The next number is one above the largest number found in attribute slot 3 of any
            ' block reference in the document, on any layer. With prefix P and suffix b, labels
            ' P3b and P7b give P8b, and a drawing with no numbered blocks gives P1b.
            Dim maxN As Integer = 0
            For Each ent As EntityBase In Document.Entities
                Dim br = TryCast(ent, BlockReference)
                If br Is Nothing Then Continue For
                If br.Attributes Is Nothing OrElse br.Attributes.Length <= 3 Then Continue For
                Dim n = ExtractNumber(br.Attributes(3))
                If n > maxN Then maxN = n
            Next
            Return AppSettings.NumberBlockPrefix & (maxN + 1).ToString() & AppSettings.NumberBlockSuffix
        End Function

        ''' <summary>Estrae tutte le cifre della stringa, concatenate (ignorando prefisso/suffisso).</summary>
        Private Shared Function ExtractNumber(s As String) As Integer
            If String.IsNullOrEmpty(s) Then Return 0
            Dim pre As String = AppSettings.NumberBlockPrefix
            Dim suf As String = AppSettings.NumberBlockSuffix
            ' The prefix and suffix are each removed case-insensitively, and only when configured
            ' and present.
            If Not String.IsNullOrEmpty(pre) AndAlso s.StartsWith(pre, StringComparison.OrdinalIgnoreCase) Then s = s.Substring(pre.Length)
            If Not String.IsNullOrEmpty(suf) AndAlso s.EndsWith(suf, StringComparison.OrdinalIgnoreCase) Then s = s.Substring(0, s.Length - suf.Length)
            ' After the configured prefix and suffix are removed, all remaining digits are joined
            ' regardless of position: "A1-2" gives 12 and "X" gives 0. A digit string beyond the
            ' Int32 range fails TryParse and also counts as 0.
            Dim sb As New StringBuilder()
            For Each c In s
                If Char.IsDigit(c) Then sb.Append(c)
            Next
            Dim v As Integer
            If sb.Length > 0 AndAlso Integer.TryParse(sb.ToString(), v) Then Return v
            Return 0
        End Function

        ''' <summary>Persiste posiz+qta per preservare la coerenza tra disegno e DB.</summary>
        Private Sub PersistNewLabel(articoloIdx As Integer, label As String)
            ' The append goes through the API when that mode is on, and otherwise through a SQL
            ' transaction committed after the single append. A failure only shows a warning, so
            ' placement continues and the block keeps its label even though the offer may not
            ' record it.
            Try
                If AppSettings.AsOfferteUsesApi Then
                    Dim lic = LicenseGate.CurrentLicense
                    MiniCADLicensing.AcadSelectorApiClient.AppendPosizione(
                        AppSettings.AsOfferteApiBaseUrl, lic.ApiKey, lic.TableName, lic.CodiceCliente,
                        articoloIdx, label)
                    Return
                End If
                Dim connStr = AppSettings.AsOfferteConnectionString
                Using conn As New SqlConnection(connStr)
                    conn.Open()
                    Using tx As SqlTransaction = conn.BeginTransaction()
                        OfferteRepository.AppendPosizione(conn, tx, articoloIdx, label)
                        tx.Commit()
                    End Using
                End Using
            Catch ex As Exception
                MessageBox.Show(Localization.Loc.T("SyncOffertaCommand_Msg_PersistLabelError", ex.Message), Localization.Loc.T("SyncOffertaCommand_Title"),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

    End Class

End Namespace
