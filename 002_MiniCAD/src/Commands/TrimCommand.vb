Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Forms

Namespace MiniCAD.Commands

' ═══════════════════════════════════════════════════════════════
'   TrimCommand – tronca o estende un elemento, come AutoCAD
'   (taglio: Linea, Arco, Cerchio, Polilinea; estensione:
'   Linea, Arco, Polilinea aperta)
' ═══════════════════════════════════════════════════════════════
'   Il comando può partire sia dopo aver preselezionato gli
'   elementi di taglio/limite, sia direttamente: in quel caso,
'   se la modalità rapida è spenta, si raccolgono prima gli
'   elementi di taglio/limite. Il dialogo impostazioni resta
'   aperto e non modale: permette di passare da un'operazione
'   all'altra senza chiudere il comando e gestisce il "taglia
'   rapido". Il comando dura finché non lo si ferma.
' ═══════════════════════════════════════════════════════════════

Public Class TrimCommand
    Inherits CommandBase

    ' Fasi del comando:
    '   0 = si raccolgono gli elementi di taglio/limite
    '   1 = tagli/estensioni ripetuti
    Private _state As Integer = 0

    ' Gli oggetti di taglio/limite scelti; restano selezionati fino a
    ' Esc o al cambio degli elementi.
    Private ReadOnly _cutters As New List(Of EntityBase)()
    ''' <summary>
    ''' When Nothing, IsQuick reads True and IsExtend reads False.
    ''' </summary>
    Private _settings As TrimSettingsForm ' può anche essere nothing
    Private _trims As Integer = 0         ' numero di tagli eseguiti
    Private _currentPt As PointF
    ' Anteprima in trascinamento del tratto da cancellare/estendere
    Private _dragStart As PointF
    Private _dragging As Boolean = False
    ' Anteprima dell'elemento che verrebbe cancellato (rosso) /
    ' aggiunto (verde) al passaggio del mouse
    Private _hoverRemoved As EntityBase
    Private _hoverAdded As EntityBase

    Sub New(canvas As DrawingCanvas)
        MyBase.New(canvas)
    End Sub

    ' Dopo aver preselezionato gli elementi di taglio/limite si
    ' entra in modalità taglio/estensione (modalità rapida =
    ' spenta). In assenza di preselezione vale l'impostazione
    ' del dialogo.
    Public Overrides Sub Activate()
        MyBase.Activate()
        _cutters.Clear()
        _trims = 0
        ShowSettings()
        Dim pre = TakePreselection(Nothing) ' prende il pickfirst e deseleziona
        If pre.Count > 0 Then
            _cutters.AddRange(pre)
            ' ShowSettings above has just created _settings, so it is not Nothing here.
            ' Preselected cutters always start in normal mode.
            _settings.SetQuick(False) ' inizia con la modalità rapida spenta
        End If
        ' This runs last so the chosen phase reflects the preselected cutters and the quick flag.
        EnterStartState()
    End Sub

    ' Taglia rapido: attivo se impostato sul dialogo (o senza dialogo)
    Private ReadOnly Property IsQuick As Boolean
        Get
            Return _settings Is Nothing OrElse _settings.IsQuick
        End Get
    End Property

    ' l'operazione selezionata sul dialogo
    Private ReadOnly Property IsExtend As Boolean
        Get
            Return (Not _settings Is Nothing) AndAlso _settings.IsExtend
        End Get
    End Property

    ' Elementi nei cui confronti una modifica ha senso:
    ' in taglio Linee/Archi/Cerchi/Polilinee, in estensione solo
    ' Linee/Archi e Polilinee aperte che possono essere allungate
    Private Function SupportsOperation(ent As EntityBase) As Boolean
        Return If(IsExtend, TrimGeometry.SupportsExtend(ent),
                            TrimGeometry.SupportsTrim(ent))
    End Function

    ' ── Dialogo impostazioni (non modale) ──────────────────────

    Private Sub ShowSettings()
        ' Only one dialog per command. Reactivating reuses the existing one.
        If _settings IsNot Nothing Then Return
        _settings = New TrimSettingsForm()
        AddHandler _settings.SettingsChanged, Sub(s, e)
                                                  ' cambio operazione / taglia
                                                  ' rapido → si riparte col ciclo
                                                  ' da capo; passando al taglia
                                                  ' rapido gli elementi raccolti
                                                  ' non servono più
                                                  If IsQuick Then ClearCutters()
                                                  EnterStartState()
                                              End Sub
        AddHandler _settings.CancelRequested, Sub(s, e) EndCommand()
        _settings.ShowNear(_canvas.FindForm(), _canvas)
    End Sub

    Private Sub CloseSettings()
        If _settings IsNot Nothing Then
            Dim f = _settings
            ' The field is cleared before closing. If closing raises CancelRequested, the nested
            ' EndCommand then finds Nothing here and does not close the form again.
            _settings = Nothing
            f.CloseFromCommand()
        End If
    End Sub

    ' ── Stato e richieste ──────────────────────────────────────

    ' Torna al primo stato. Se ci sono già elementi di
    ' taglio/limite, oppure si è col taglia rapido, si entra subito
    ' in fase di taglio; altrimenti prima li si raccoglie. Il dialogo
    ' impostazioni segnala cosa fare.
    Private Sub EnterStartState()
        ' azzera anteprime e trascinamento
        _hoverRemoved = Nothing
        _hoverAdded = Nothing
        _dragging = False
        ' Quick mode needs no collected cutters, so it goes straight to phase 1 even with an empty
        ' list.
        If IsQuick OrElse _cutters.Count > 0 Then
            _state = 1
            Dim act = If(IsExtend, "Clic vicino all'estremità da allungare", "Clic sul tratto da togliere")
            Dim prompt = If(IsQuick,
                String.Format("TRIM – {0}, oppure trascinare una linea attraverso gli elementi  [Esc = fine]", act),
                String.Format("TRIM – {0} elementi di {1}. {2}, oppure trascinare una linea attraverso gli elementi  [clic destro = cambia elementi, Esc = fine]", _cutters.Count, If(IsExtend, "limite", "taglio"), act))
            SetPrompt(prompt)
            SetHint(act &
                    If(IsExtend, " (anteprima in verde).", " (evidenziato in rosso).") &
                    If(IsQuick, "", " Clic destro = scegli altri elementi."))
        Else
            _state = 0
            Dim obj = If(IsExtend, "limite (fino a cui estendere)", "taglio")
            SetPrompt(String.Format("TRIM – Clic sugli elementi di {0}, poi clic destro  [Esc = fine]", obj))
            SetHint(String.Format("Clic sugli elementi di {0}, poi clic destro.", obj))
        End If
        _canvas.InvalidateScene()
    End Sub

    Private Sub SetHint(text As String)
        If _settings IsNot Nothing Then _settings.SetHint(text)
    End Sub

    ' ── Raccolta degli elementi di taglio (stato 0) ────────────

    Public Overrides Sub OnMouseDown(e As System.Windows.Forms.MouseEventArgs, worldPt As PointF)
        Select Case _state
            Case 0
                ' Raccolta: clic sinistro → si accodano/tolgono elementi
                ' col clic; clic destro a elementi scelti → inizia la fase
                ' di taglio; clic destro senza elementi → finisce il comando
                If e.Button = MouseButtons.Left Then
                    ToggleCutter(worldPt)
                ElseIf e.Button = MouseButtons.Right Then
                    ' A right click with nothing collected ends the command instead of entering
                    ' phase 1 with no cutters.
                    If _cutters.Count = 0 Then
                        EndCommand()
                    Else
                        EnterStartState()
                    End If
                End If

            Case 1
                ' Pronto al taglio
                If e.Button = MouseButtons.Left Then
                    _dragStart = worldPt        ' punto di partenza
                    _currentPt = worldPt        ' e il punto corrente
                    ' Mouse down only records the start point. OnMouseUp decides between a single
                    ' pick and a fence line.
                    _dragging = True            ' inizia fase di trascinamento
                ElseIf e.Button = MouseButtons.Right Then
                    ' taglia rapido: finisce il comando col clic destro;
                    ' altrimenti: cambia gli elementi con cui tagliare
                    If IsQuick Then
                        EndCommand()
                    Else
                        ClearCutters()
                        EnterStartState()
                    End If
                End If

        End Select
    End Sub

    Public Overrides Sub OnMouseMove(e As System.Windows.Forms.MouseEventArgs, worldPt As PointF)
        _currentPt = worldPt

        ' In attesa del taglio, se non si sta trascinando, l'elemento che
        ' verrebbe modificato viene evidenziato in anteprima in colore rosso o
        ' verde a seconda dell'operazione
        If _state = 1 Then
            If _dragging Then
                ' While dragging, only the dashed fence line is previewed.
                _hoverRemoved = Nothing
                _hoverAdded = Nothing
            Else
                UpdateHover(worldPt)
            End If
            _canvas.Invalidate()
        End If
    End Sub

    Public Overrides Sub OnMouseUp(e As System.Windows.Forms.MouseEventArgs, worldPt As PointF)
        ' Clic semplice → usa punto singolo; trascinato → usa retta di taglio
        If _state = 1 AndAlso e.Button = MouseButtons.Left AndAlso _dragging Then
            _dragging = False
            ' A move under 5 screen pixels on both axes is treated as a click, so slight hand
            ' movement does not turn into a fence trim.
            Dim minDist = Viewport.ScreenLenToWorld(5)
            If Math.Abs(worldPt.X - _dragStart.X) < minDist AndAlso
               Math.Abs(worldPt.Y - _dragStart.Y) < minDist Then
                TrimAt(_dragStart)
            Else
                TrimAlongLine(_dragStart, worldPt)
            End If
            ' The hover is recomputed because the entity under the cursor may just have been
            ' replaced.
            UpdateHover(worldPt)
            _canvas.Invalidate()
        End If
    End Sub

    Public Overrides Sub OnKeyDown(e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Escape Then EndCommand()
    End Sub

    ' ── Raccolta degli elementi di taglio/limite ───────────────

    ' Clic sinistro: toglie o aggiunge alla selezione l'elemento
    ' di taglio/limite sotto il cursore.
    Private Sub ToggleCutter(worldPt As PointF)
        ' Any usable entity can be a cutter, with no type filter.
        Dim ent = FindEntityAt(worldPt, Function(en) True)
        If ent Is Nothing Then Return

        ' Remove returns True only if the entity was already a cutter, which makes the click a
        ' toggle.
        If _cutters.Remove(ent) Then
            ent.IsSelected = False
        Else
            _cutters.Add(ent)
            ent.IsSelected = True
        End If
        SetPrompt(String.Format("TRIM – {0} elementi di taglio. Clic per aggiungerne/toglierne, poi clic destro  [Esc = fine]", _cutters.Count))
        _canvas.InvalidateScene()
    End Sub

    ' toglie tutti gli elementi dalla selezione degli oggetti di taglio/limite
    Private Sub ClearCutters()
        For Each c In _cutters
            c.IsSelected = False
        Next
        _cutters.Clear()
    End Sub

    ' ── funzioni varie (per FindEntityAt) ──────────────

    ' Elemento visibile, non in layer bloccato, il cui layer è acceso
    Private Function IsUsable(ent As EntityBase) As Boolean
        Return ent.IsVisible AndAlso Not ent.IsOnLockedLayer AndAlso IsLayerVisible(ent.Layer)
    End Function

    ' Elemento (soddisfa accept e) sotto la soglia di vicinanza del punto,
    ' quello col punto più vicino o nothing
    Private Function FindEntityAt(worldPt As PointF, accept As Func(Of EntityBase, Boolean)) As EntityBase
        Dim tolerance = Viewport.ScreenLenToWorld(5)
        Dim best As EntityBase = Nothing
        Dim bestDist As Double = Double.MaxValue
        For Each ent In Document.Entities
            If IsUsable(ent) AndAlso accept(ent) AndAlso ent.HitTest(worldPt, tolerance) Then
                Dim np = ent.GetNearestPoint(worldPt)
                ' An entity that reports no nearest point is ranked at the tolerance distance.
                Dim dist = If(np.HasValue,
                              Math.Sqrt((np.Value.X - worldPt.X) ^ 2 + (np.Value.Y - worldPt.Y) ^ 2),
                              tolerance)
                ' With <=, the later entity in Document.Entities wins a tie.
                If dist <= bestDist Then
                    bestDist = dist
                    best = ent
                End If
            End If
        Next
        Return best
    End Function

    ' ── Elementi di taglio per l'elemento selezionato ──────────

    ' Curve di taglio/limite per il target: in modalità normale quelle degli
    ' elementi raccolti, in modalità rapida quelle degli elementi utilizzabili
    ' vicini al target.
    Private Function CuttersFor(target As EntityBase) As List(Of OsnapCurve)
        Dim curves As New List(Of OsnapCurve)()
        If Not IsQuick Then
            For Each c In _cutters
                ' The target is skipped so it never cuts or bounds itself.
                If Not ReferenceEquals(c, target) Then
                    TrimGeometry.CollectCuttingCurves(c, curves, 0)
                End If
            Next
            Return curves
        End If
        ' in modalità rapida si raccolgono gli elementi utilizzabili il cui
        ' riquadro tocca quello del target
        Dim bounds = target.GetBoundingBox()
        ' Without a bounding box, quick mode finds no cutters and the operation does nothing.
        If Not bounds.HasValue Then Return curves
        ' riquadro allargato di 1 unità
        Dim expanded = RectangleF.Inflate(bounds.Value, 1, 1)
        For Each ent In Document.Entities
            If Not ReferenceEquals(ent, target) AndAlso IsUsable(ent) Then
                Dim b = ent.GetBoundingBox()
                If b.HasValue Then
                    Dim bb = RectangleF.Inflate(b.Value, 1, 1)
                    ' in estensione conta se il prolungamento del target
                    ' raggiunge il riquadro dell'elemento
                    If If(IsExtend, TrimGeometry.ExtendReachHits(target, bb),
                                    bb.IntersectsWith(expanded)) Then
                        TrimGeometry.CollectCuttingCurves(ent, curves, 0)
                    End If
                End If
            End If
        Next
        Return curves
    End Function

    ' ── Hover (anteprima della modifica) ───────────────────────

    Private Sub UpdateHover(worldPt As PointF)
        _hoverRemoved = Nothing
        _hoverAdded = Nothing
        Dim target = FindEntityAt(worldPt, AddressOf SupportsOperation)
        If target Is Nothing Then Exit Sub
        ' The pick is snapped onto the target, falling back to the cursor, so the trimmed span
        ' matches the one that will be clicked.
        Dim pick = If(target.GetNearestPoint(worldPt), worldPt)
        If IsExtend Then
            Dim extended As EntityBase = Nothing
            If Not TrimGeometry.Extend(target, CuttersFor(target), pick, extended) Is Nothing Then _hoverAdded = extended
        Else
            Dim removed As EntityBase = Nothing
            If Not TrimGeometry.Trim(target, CuttersFor(target), pick, removed) Is Nothing Then _hoverRemoved = removed
        End If
    End Sub

    ' ── Taglio a clic singolo ──────────────────────────────────

    Private Sub TrimAt(worldPtP As PointF)
        Dim target = FindEntityAt(worldPtP, AddressOf SupportsOperation)
        If target Is Nothing Then
            SetPrompt(If(IsExtend,
                        "TRIM – Nessuna Linea/Arco/Polilinea aperta sotto il cursore",
                        "TRIM – Nessuna Linea/Arco/Cerchio/Polilinea sotto il cursore"))
            Exit Sub
        End If
        BeginUndoStep()
        If ApplyOperation(target, If(target.GetNearestPoint(worldPtP), worldPtP)) Then
            CompleteStep(1)
        Else
            ' BeginUndoStep and this discard share the _trims > 0 condition, so only a state saved
            ' by this attempt is dropped.
            If _trims > 0 Then Document.DiscardLastUndoState()
            SetPrompt(If(IsExtend,
                        "TRIM – Prolungando quell'estremità non si incontra nessun elemento",
                        "TRIM – L'elemento non è intersecato da nessun elemento di taglio in quel tratto"))
        End If
    End Sub

    Private Sub TrimAlongLine(p1 As PointF, p2 As PointF)
        Dim linia = OsnapCurve.Segment(p1, p2)
        Dim hits As New List(Of (EntityBase, PointF))
        ' Ricerca degli elementi attraversati dalla linea, col punto più vicino a p1
        For Each ent In Document.Entities
            If Not IsUsable(ent) OrElse Not SupportsOperation(ent) Then Continue For
            Dim best As PointF? = Nothing
            Dim bestParam As Double = Double.MaxValue
            For Each c In ent.GetOsnapCurves()
                For Each p In OsnapMath.IntersectCurves(linia, c)
                    ' Squared distance is enough to order crossings, so no square root is taken.
                    Dim param = (p.X - p1.X) ^ 2 + (p.Y - p1.Y) ^ 2
                    If param < bestParam Then
                        bestParam = param
                        best = p
                    End If
                Next
            Next
            ' Each entity gets at most one pick, at its crossing nearest the drag start.
            If best.HasValue Then hits.Add((ent, best.Value))
        Next
        ' Without any crossing, no undo point is saved.
        If hits.Count = 0 Then Exit Sub
        BeginUndoStep()
        Dim n As Integer = 0
        For Each h In hits
            ' Each operation sees the document as already changed by the earlier ones, because
            ' CuttersFor reads the current entity list and cutter list.
            If ApplyOperation(h.Item1, h.Item2) Then n += 1
        Next
        If n > 0 Then
            CompleteStep(n)
        ElseIf _trims > 0 Then      ' nessuna modifica: si scarta il punto di annullamento
            Document.DiscardLastUndoState()
        End If
    End Sub

    ' ── Esecuzione dell'operazione ─────────────────────────────

    ' Prepara un unico punto di annullamento per tutto il trascinamento
    Private Sub BeginUndoStep()
        If _trims > 0 Then Document.SaveUndoState()
    End Sub

    Private Sub CompleteStep(count As Integer)
        ' _trims counts steps, not entities. A fence that changes several entities adds 1.
        _trims += 1
        Document.IsModified = True
        _hoverRemoved = Nothing
        _hoverAdded = Nothing
        SetPrompt(String.Format("TRIM – {0} {1} elemento/i. ",
            If(IsExtend, "Esteso/i", "Tagliato/i"), count) &
            If(IsQuick, "Clic su un altro elemento  [Esc = fine]",
                        "Clic su un altro elemento  [clic destro = cambia elementi, Esc = fine]"))
        _canvas.InvalidateScene()
    End Sub

    ' Taglia o estende l'elemento target a seconda dell'operazione,
    ' vicino al punto indicato
    Private Function ApplyOperation(target As EntityBase, pick As PointF) As Boolean
        Return If(IsExtend, ExtendTarget(target, pick), TrimTarget(target, pick))
    End Function

    ' Prolunga l'estremità del target vicina al punto pick fino agli
    ' elementi limite, mantenendone la selezione
    Private Function ExtendTarget(target As EntityBase, pick As PointF) As Boolean
        Dim extended As EntityBase = Nothing
        Dim r = TrimGeometry.Extend(target, CuttersFor(target), pick, extended)
        If r Is Nothing Then Return False
        Dim idx = Document.Entities.IndexOf(target)
        If idx < 0 Then Return False
        ' The extended copy takes the original handle and list position, so it stands in place of
        ' the original.
        r.Handle = target.Handle
        Document.Entities(idx) = r
        ' The version is bumped because the list content changed even though its count did not.
        Document.EntityListVersion += 1
        ' se era in selezione rimane selezionato
        If _cutters.Remove(target) Then
            r.IsSelected = True
            _cutters.Add(r)
        End If
        Return True
    End Function

    ' Taglia il tratto del target sotto il punto pick; se il target
    ' era selezionato, lo restano i pezzi rimasti
    Private Function TrimTarget(target As EntityBase, pick As PointF) As Boolean
        Dim removed As EntityBase = Nothing
        Dim pieces = TrimGeometry.Trim(target, CuttersFor(target), pick, removed)
        If pieces Is Nothing Then Return False
        Dim idx = Document.Entities.IndexOf(target)
        If idx < 0 Then Return False
        Document.Entities.RemoveAt(idx)
        For i = 0 To pieces.Count - 1
            ' Il primo pezzo mantiene l'handle originale,
            ' gli altri ne prendono uno nuovo
            pieces(i).Handle = If(i = 0, target.Handle, Document.NewHandle())
            ' The pieces go in at the original index, in order, so the drawing order of the rest
            ' is unchanged.
            Document.Entities.Insert(idx + i, pieces(i))
        Next
        Document.EntityListVersion += 1
        ' Rimetti tutti i pezzi in selezione (se era selezionato)
        If _cutters.Remove(target) Then
            For Each p In pieces
                p.IsSelected = True
                _cutters.Add(p)
            Next
        End If
        Return True
    End Function

    ' ── Funzioni di appoggio ───────────────────────────
    Private Function IsLayerVisible(layerName As String) As Boolean
        Dim li As LayerInfo = Nothing
        If Document.Layers.TryGetValue(layerName, li) Then Return li.IsVisible
        ' A layer missing from Document.Layers is treated as visible.
        Return True
    End Function

    ' ── Fine comando e disegno ─────────────────────────────────

    Private Sub EndCommand()
        CloseSettings()
        ClearCutters()
        _hoverRemoved = Nothing
        _hoverAdded = Nothing
        _canvas.InvalidateScene()
        Finish()
    End Sub

    Public Overrides Sub Cancel()
        CloseSettings()
        ClearCutters()
        _hoverRemoved = Nothing
        _canvas.InvalidateScene()
        MyBase.Cancel()
    End Sub

    Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
        If _state = 1 Then
            If _dragging Then
                Using dashPen = New Pen(Color.Orange, 1) With {.DashStyle = Drawing2D.DashStyle.Dash}
                    g.DrawLine(dashPen,
                        vp.WorldToScreen(_dragStart),
                        vp.WorldToScreen(_currentPt))
                End Using
            ElseIf _hoverAdded IsNot Nothing Then
                ' Anteprima verde dell'elemento che verrebbe esteso, se clicca
                Try
                    _hoverAdded.IsSelected = False
                    _hoverAdded.EntityColor = Color.LimeGreen
                    _hoverAdded.LineType = "CONTINUOUS"
                    ' Line weight is raised to at least 0.7 so thin elements stay visible in the
                    ' preview.
                    _hoverAdded.LineWeight = Math.Max(_hoverAdded.LineWeight, 0.7)
                    _hoverAdded.Draw(g, vp)
                Catch
                End Try
            ElseIf _hoverRemoved IsNot Nothing Then
                ' Indicazione rossa del tratto che verrebbe cancellato, se clicca
                Try
                    _hoverRemoved.IsSelected = False
                    _hoverRemoved.EntityColor = Color.Red
                    _hoverRemoved.LineType = "CONTINUOUS"
                    _hoverRemoved.LineWeight = Math.Max(_hoverRemoved.LineWeight, 0.7)
                    _hoverRemoved.Draw(g, vp)
                Catch
                End Try
            End If
        End If
    End Sub

End Class

End Namespace
