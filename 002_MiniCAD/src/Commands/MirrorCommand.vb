' Runs an interactive mirror command as a small state machine kept in _state: 0 collects entities
' by click or window drag, 1 waits for the first point of the mirror line, 2 waits for the second.
' OnMouseDown drives the state changes, OnMouseMove stores the cursor in _currentPt and repaints,
' and OnMouseUp turns a left-button press in state 0 into a pick or a window selection.
' DrawPreview reads the same shared fields to draw the rubber-band rectangle in state 0, or the
' mirrored ghosts and mirror line in state 2. The second valid click calls ApplyMirror, which
' either mirrors the entities in place or adds mirrored clones, counterparts of selected block
' references included, and then Finish ends the command.
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports System.Drawing.Drawing2D

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Specchia
    ''' 1. L'utente seleziona gli oggetti da specchiare. Può usare:
    '''    singolo clic per selezionare; CTRL+clic per aggiungere
    '''    senza deselezionare gli altri; selezione a finestra (drag) che
    '''    seleziona gli oggetti completamente contenuti (da sinistra a
    '''    destra) o intersecati (da destra a sinistra); tasto destro del
    '''    mouse come "fatto".
    ''' 2. Chiede la prima e la seconda estremità della retta di specchiatura
    '''    (entrambi i punti possono essere disegnati col mouse o agganciati
    '''    all'oggetto con l'Osnap).
    ''' 3. Mostra anteprima dinamica fantasma dell'immagine specchiata.
    ''' 4. Alla conferma: chiede all'utente se vuole cancellare l'immagine
    '''    di origine oppure tenerla (aggiungendo la copia specchiata).
    ''' </summary>
    Public Class MirrorCommand
        Inherits CommandBase

        ' ── State machine ──────────────────────────────────────────────────
        ' 0 = raccolta entità
        ' 1 = attesa primo punto retta
        ' 2 = attesa secondo punto retta
        Private _state As Integer = 0

        ' ── Retta di specchiatura ──────────────────────────────────────────
        Private _lineA As PointF
        ''' <summary>
        ''' Last cursor position in world units: the moving corner of the drag rectangle in state 0,
        ''' and the provisional second mirror point that the ghost follows in state 2.
        ''' </summary>
        Private _currentPt As PointF

        ' ── Entità da specchiare ──────────────────────────────────────────
        Private ReadOnly _entities As New List(Of EntityBase)

        ' ── Selection drag state ──────────────────────────────────────────
        Private _dragStart As PointF
        ''' <summary>
        ''' True only between a left press and its release in state 0; it decides whether the drag
        ''' rectangle is drawn and whether OnMouseUp does anything.
        ''' </summary>
        Private _dragging As Boolean = False

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            ' Every activation starts at state 0 with an empty selection list and no drag in
            ' progress.
            _state = 0
            _entities.Clear()
            _dragging = False
            SetPrompt("SPECCHIA – Clic per selezionare uno o più oggetti " &
                      "(CTRL+clic per aggiungerne altri), " &
                      "poi tasto destro per confermare")
        End Sub

        ' ── Mouse click ────────────────────────────────────────────────────────

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            Select Case _state
                Case 0
                    ' A left press only records the start; OnMouseUp decides later, by how far the
                    ' cursor moved, whether it was a click or a window drag.
                    If e.Button = MouseButtons.Left Then
                        _dragStart = worldPt
                        _currentPt = worldPt
                        _dragging = True

                    ElseIf e.Button = MouseButtons.Right Then
                        ' Confirming with nothing selected cancels the command instead of asking
                        ' for a mirror line.
                        If _entities.Count = 0 Then
                            Cancel()
                            Return
                        End If
                        _state = 1
                        SetPrompt(
                            "SPECCHIA – Specificare il primo punto della " &
                            "retta di specchiatura " &
                            "(può essere disegnata col mouse o agganciata " &
                            "con l'osnap alla geometria esistente)")
                    End If

                Case 1
                    If e.Button = MouseButtons.Left Then
                        _lineA = worldPt
                        ' Setting _currentPt equal to _lineA makes the mirror line zero-length at
                        ' first, so MirrorWorldPoint returns points unchanged and the ghost
                        ' overlaps the originals until the cursor moves.
                        Me._currentPt = worldPt
                        _state = 2
                        SetPrompt("SPECCHIA – Specificare il secondo punto " &
                                  "della retta di specchiatura  [Esc=annulla]")
                    End If

                Case 2
                    If e.Button = MouseButtons.Left Then
                        ' Two screen pixels in world units: if they convert to 0.5 units, a click
                        ' 0.3 units from the first point is ignored and the command stays in state
                        ' 2, so the line always has a usable length.
                        Dim tol = Viewport.ScreenLenToWorld(2.0)
                        Dim dx As Double = worldPt.X - _lineA.X
                        Dim dy As Double = worldPt.Y - _lineA.Y
                        If Not (Math.Sqrt(dx * dx + dy * dy) < tol) Then
                            ApplyMirror(worldPt)
                            Me.Finish()
                        End If
                    End If
            End Select
        End Sub

        ' ── Mouse move ──────────────────────────────────────────────────────────

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            ' The cursor is stored in every state, but only a drag in state 0 or state 2 triggers
            ' a repaint, since state 1 draws no preview.
            Me._currentPt = worldPt
            If _state = 0 AndAlso _dragging Then _canvas.Invalidate()
            If _state = 2 Then _canvas.Invalidate()
        End Sub

        ' ── Mouse up ────────────────────────────────────────────────────────

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            ' Only the release of a left-button drag started in state 0 is handled; any other
            ' release is ignored.
            If Not (_state = 0 AndAlso e.Button = MouseButtons.Left AndAlso _dragging) Then Return
            _dragging = False

            ' A release within 5 screen pixels on both axes counts as a click, e.g. moving 3
            ' pixels right and 2 down is a click, while 6 pixels on either axis is a window drag.
            Dim tol = Viewport.ScreenLenToWorld(5.0)
            Dim dw = Math.Abs(worldPt.X - _dragStart.X)
            Dim dh = Math.Abs(worldPt.Y - _dragStart.Y)
            If dw < tol AndAlso dh < tol Then
                ' The canvas's snapped entity is preferred to our own hit test; already-selected
                ' entities are skipped, so clicking the same object twice does not add it twice.
                Dim snap = _canvas.SnappedEntity
                If snap IsNot Nothing AndAlso snap.IsVisible Then
                    If Not snap.IsSelected Then
                        snap.IsSelected = True
                        _entities.Add(snap)
                    End If
                Else
                    ' With no usable snapped entity, the smallest entity under the cursor within
                    ' the same 5-pixel tolerance is picked.
                    PickNearest(worldPt, tol)
                End If

                SetPrompt($"SPECCHIA – {_entities.Count} oggetti selezionati. " &
                          "CTRL+clic per aggiungere altri, poi tasto destro per confermare")
            Else
                WindowSelect(_dragStart, worldPt)
            End If
            ' The whole scene is repainted so the selection highlight updates and the rubber-band
            ' rectangle disappears.
            _canvas.InvalidateScene()
        End Sub

        ' ── Key down ────────────────────────────────────────────────────────

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            ' Escape cancels in any state, clearing the selection through Cancel.
            If e.KeyCode = Keys.Escape Then Cancel()
        End Sub

        ' ── Helpers: picking and window selection ─────────────────────────────

        ''' <summary>
        ''' Seleziona l'entità visibile più piccola che contenga worldPt entro
        ''' la tolleranza specificata, la aggiunge a _entities.
        ''' </summary>
        Private Sub PickNearest(worldPt As PointF, tolerance As Double)
            ' The hit entity with the smallest bounding-box area wins, so a small object inside a
            ' large one can still be picked.
            Dim best As EntityBase = Nothing
            Dim bestArea As Double = Double.MaxValue

            For Each ent In Document.Entities
                If Not ent.IsVisible Then Continue For
                If Not IsLayerVisible(ent.Layer) Then Continue For
                If Not ent.HitTest(worldPt, tolerance) Then Continue For
                Dim bbox = ent.GetBoundingBox()
                ' Entities without a bounding box get area 0; a horizontal line whose box is 10 by
                ' 0 also gets 0 and beats a circle whose box is 4 by 4 with area 16.
                Dim area As Double = If(bbox.HasValue, CDbl(bbox.Value.Width) * CDbl(bbox.Value.Height), 0.0)
                ' The strict comparison keeps the earliest entity in document order when two areas
                ' are equal.
                If area < bestArea Then
                    bestArea = area
                    best = ent
                End If
            Next

            If best IsNot Nothing AndAlso Not best.IsSelected Then
                best.IsSelected = True
                _entities.Add(best)
            End If
        End Sub


        ''' <summary>
        ''' Seleziona tutti gli oggetti visibili completamente contenuti
        ''' (drag da sinistra a destra) o intersecati (drag da destra a sinistra)
        ''' dal rettangolo definito da p1 e p2.
        ''' </summary>
        Private Sub WindowSelect(p1 As PointF, p2 As PointF)
            ' Direction depends only on X: a drag ending to the right selects contained objects,
            ' and anything else, equal X included, selects crossing ones.
            Dim leftToRight As Boolean = p2.X > p1.X
            Dim rx = CSng(Math.Min(p1.X, p2.X))
            Dim ry = CSng(Math.Min(p1.Y, p2.Y))
            Dim rx2 = CSng(Math.Max(p1.X, p2.X))
            Dim ry2 = CSng(Math.Max(p1.Y, p2.Y))
            ' The corners are sorted so the rectangle has non-negative width and height whichever
            ' way the user dragged.
            Dim selRect As New RectangleF(rx, ry, rx2 - rx, ry2 - ry)

            For Each ent In Document.Entities
                If Not ent.IsVisible Then Continue For
                If Not IsLayerVisible(ent.Layer) Then Continue For
                Dim bbox = ent.GetBoundingBox()
                ' Entities that report no bounding box can never be window-selected.
                If Not bbox.HasValue Then Continue For
                Dim bb = bbox.Value
                ' Contains needs the whole bounding box inside the rectangle; IntersectsWith
                ' accepts any overlap.
                Dim match As Boolean = If(leftToRight, selRect.Contains(bb), selRect.IntersectsWith(bb))
                If match AndAlso Not ent.IsSelected Then
                    ent.IsSelected = True
                    _entities.Add(ent)
                End If
            Next
        End Sub

        ''' <summary>
        ''' A layer name not found in the document's layer table counts as visible.
        ''' </summary>
        Private Function IsLayerVisible(layerName As String) As Boolean
            Dim layer As LayerInfo = Nothing
            If Document.Layers.TryGetValue(layerName, layer) Then Return layer.IsVisible
            Return True
        End Function

        ' ── Preview – always live (fantasma + geometria retta) ────────────────

        Public Overrides Function IsHandlingPreviewFor(ent As EntityBase) As Boolean
            ' Returns False for every entity; ghosts are drawn separately by DrawPreview.
            Return False
        End Function


        ' ── Esegui la specchiatura ──────────────────────────────────────────

        ''' <summary>
        ''' Esegue il commit della specchiatura su tutte le entità selezionate
        ''' e sui blocchi referenziati appaiati: se una delle entità selezionate
        ''' è un blocco appaiato, anche il suo blocco controparte viene
        ''' specchiato insieme, così le due versioni del blocco restano
        ''' consistenti.
        ''' </summary>
        Private Sub ApplyMirror(lineB As PointF)
            ' The second button, No, is the default, so pressing Enter keeps the originals and
            ' adds mirrored copies.
            Dim eraseSource As Boolean =
                MessageBox.Show(Localization.Loc.T("MirrorCommand_Msg_EraseSource"),
                                Localization.Loc.T("MirrorCommand_Caption_Mirror"),
                                MessageBoxButtons.YesNo,
                                MessageBoxIcon.Question,
                                MessageBoxDefaultButton.Button2) = DialogResult.Yes

            ' Coda di lavoro: entità selezionate + eventuale blocco controparte
            ' dei blocchi selezionati (deduplicata per riferimento di oggetto).
            Dim targets As New List(Of EntityBase)(_entities)

            ' Each selected block reference brings along its counterpart, so both versions of a
            ' paired block are mirrored together.
            For Each ent In _entities
                Dim br = TryCast(ent, BlockReference)
                If br Is Nothing Then Continue For
                Dim counter = Populate3DBlocksCommand.FindCounterpart(Document, br)
                ' The Contains check prevents mirroring an entity twice, e.g. when both blocks of
                ' a pair were selected or two selected blocks share a counterpart.
                If counter IsNot Nothing AndAlso Not targets.Contains(counter) Then
                    targets.Add(counter)
                End If
            Next

            For Each ent In targets
                ' Every target is deselected, including counterparts that were never selected by
                ' the user.
                ent.IsSelected = False
                If eraseSource Then
                    ' Erasing the source is done by mirroring the existing entity in place rather
                    ' than by deleting it and adding a copy.
                    ent.Mirror(_lineA, lineB)
                Else
                    Dim copy = ent.Clone()
                    ' The copy starts with an empty Handle instead of keeping the source's handle
                    ' before it is added to the document.
                    copy.Handle = ""
                    copy.Mirror(_lineA, lineB)
                    Document.AddEntity(copy)
                End If
            Next

            Document.IsModified = True
            ' Mirrored in place: the version bump keeps this step's undo snapshot.
            Document.EntityListVersion += 1
            ' A full scene repaint shows the mirrored geometry and removes the selection
            ' highlight.
            _canvas.InvalidateScene()
        End Sub

        ' ── Cancel ──────────────────────────────────────────────────────────

        Public Overrides Sub Cancel()
            ' Every collected entity is deselected before the list is cleared, so nothing stays
            ' highlighted after Escape or an empty confirm.
            For Each ent In _entities
                ent.IsSelected = False
            Next
            _entities.Clear()
            _canvas.InvalidateScene()
            MyBase.Cancel()
        End Sub

        ' ── Preview – always live (fantasma + geometria retta) ────────────────

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            Select Case _state
                ' State 1 draws nothing; state 2 draws the ghosts first and then the mirror line
                ' on top.
                Case 0 : If _dragging Then DrawSelectionRect(g, vp)
                Case 2 : DrawMirrorGhost(g, vp) : DrawMirrorLine(g, vp)
            End Select
        End Sub

        Private Sub DrawSelectionRect(g As Graphics, vp As Viewport)
            Dim s1 = vp.WorldToScreen(_dragStart)
            Dim s2 = vp.WorldToScreen(_currentPt)
            Dim r As New RectangleF(Math.Min(s1.X, s2.X), Math.Min(s1.Y, s2.Y),
                                    Math.Abs(s2.X - s1.X), Math.Abs(s2.Y - s1.Y))
            ' Direction is judged in screen coordinates: solid blue marks a contained-window drag,
            ' dashed green a crossing drag.
            Dim leftToRight = (s2.X > s1.X)

            If leftToRight Then
                ' Alpha 30 keeps the fill translucent so the geometry under the rectangle stays
                ' visible.
                Using fill As New SolidBrush(Color.FromArgb(30, 0, 120, 255))
                    g.FillRectangle(fill, r)
                End Using
                Using pen As New Pen(Color.DeepSkyBlue, 1)
                    g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height)
                End Using
            Else
                Using fill As New SolidBrush(Color.FromArgb(30, 0, 200, 0))
                    g.FillRectangle(fill, r)
                End Using
                Using pen As New Pen(Color.LimeGreen, 1) With {.DashStyle = DashStyle.Dash}
                    g.DrawRectangle(pen, r.X, r.Y, r.Width, r.Height)
                End Using
            End If
        End Sub

        Private Sub DrawMirrorLine(g As Graphics, vp As Viewport)
            Dim aX As Double, aY As Double, aLen As Double
            aX = _currentPt.X - _lineA.X
            aY = _currentPt.Y - _lineA.Y
            ' The world-space length is used only to detect a zero-length line while the cursor
            ' still sits on the first point.
            aLen = Math.Sqrt(aX * aX + aY * aY)

            Dim sScreenA = vp.WorldToScreen(_lineA)
            Dim sScreenB = vp.WorldToScreen(_currentPt)
            ' Retta tratteggiata giallo (specchio)
            Using p As New Pen(Color.Yellow, 1) With {.DashStyle = DashStyle.Dash}
                ' The dashed line is extended 2000 pixels beyond both points along its screen
                ' direction, so it reads as an infinite mirror line.
                If aLen > 0.000001 Then
                    Dim sdx As Double = sScreenB.X - sScreenA.X, sdy As Double = sScreenB.Y - sScreenA.Y
                    Dim sLen As Double = Math.Sqrt(sdx * sdx + sdy * sdy)
                    Dim ux As Double = If(sLen > 0, sdx / sLen, 0.0), uy As Double = If(sLen > 0, sdy / sLen, 0.0)
                    Dim far = 2000.0
                    Dim ea As New PointF(CSng(sScreenA.X - ux * far),
                                         CSng(sScreenA.Y - uy * far))
                    Dim eb As New PointF(CSng(sScreenB.X + ux * far),
                                         CSng(sScreenB.Y + uy * far))
                    g.DrawLine(p, ea, eb)
                Else
                    ' A zero-length line is drawn between its two coincident points, leaving only
                    ' the cross below visible.
                    g.DrawLine(p, sScreenA, sScreenB)
                End If
            End Using
            ' Croce gialla al primo punto
            Using p As New Pen(Color.Yellow, 1)
                ' An 8-pixel yellow cross marks the fixed first point of the mirror line.
                g.DrawLine(p, sScreenA.X - 4, sScreenA.Y,
                           sScreenA.X + 4, sScreenA.Y)
                g.DrawLine(p, sScreenA.X, sScreenA.Y - 4,
                           sScreenA.X, sScreenA.Y + 4)
            End Using
        End Sub

        Private Sub DrawMirrorGhost(g As Graphics, vp As Viewport)
            Dim lineA As PointF = Me._lineA
            ' The cursor stands in for the second point, so the ghost follows the mouse until the
            ' second click.
            Dim lineB As PointF = Me._currentPt
            Using ghostPen As New Pen(Color.FromArgb(160, Color.LightBlue), 1) With {.DashStyle = DashStyle.Dash}
                For Each ent In _entities
                    DrawEntityGhost(g, vp, ent, lineA, lineB, ghostPen)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Reflects p across the line through lineA and lineB: t locates the foot f of the
        ''' perpendicular and the result is 2f − p. For the line (0,0)–(1,1) and p=(2,0): len2=2,
        ''' t=1, f=(1,1), result (0,2).
        ''' </summary>
        Private Shared Function MirrorWorldPoint(p As PointF, lineA As PointF, lineB As PointF) As PointF
            Dim dx As Double = lineB.X - lineA.X
            Dim dy As Double = lineB.Y - lineA.Y
            Dim len2 As Double = dx * dx + dy * dy
            ' A line shorter than about 1e-6 units has no direction, so the point is returned
            ' unchanged.
            If len2 < 0.000000000001 Then Return p
            Dim t As Double = ((p.X - lineA.X) * dx + (p.Y - lineA.Y) * dy) / len2
            Dim fx As Double = lineA.X + t * dx
            Dim fy As Double = lineA.Y + t * dy
            Return New PointF(CSng(2 * fx - p.X), CSng(2 * fy - p.Y))
        End Function

        Private Shared Sub DrawEntityGhost(
            g As Graphics, vp As Viewport,
            ent As EntityBase,
            lineA As PointF, lineB As PointF,
            pen As Pen)

            ' Only lines, circles, arcs, lightweight polylines and block inserts get a ghost;
            ' other entity types are skipped.
            Select Case ent.EntityType()
                Case "LINE"
                    Dim ln = CType(ent, LineEntity)
                    Dim s = vp.WorldToScreen(MirrorWorldPoint(ln.StartPoint, lineA, lineB))
                    Dim e = vp.WorldToScreen(MirrorWorldPoint(ln.EndPoint, lineA, lineB))
                    g.DrawLine(pen, s, e)

                Case "CIRCLE"
                    Dim c = CType(ent, CircleEntity)
                    Dim mc = vp.WorldToScreen(MirrorWorldPoint(c.Center, lineA, lineB))
                    ' Reflection keeps distances, so only the centre moves and the radius is
                    ' reused.
                    Dim r = CSng(vp.WorldLenToScreen(c.Radius))
                    g.DrawEllipse(pen, mc.X - r, mc.Y - r, 2 * r, 2 * r)

                Case "ARC"
                    Dim ar = CType(ent, ArcEntity)
                    Dim ctr = vp.WorldToScreen(MirrorWorldPoint(ar.Center, lineA, lineB))
                    Dim r = CSng(vp.WorldLenToScreen(ar.Radius))
                    Dim mirA = Math.Atan2(lineB.Y - lineA.Y, lineB.X - lineA.X) * 180.0 / Math.PI
                    ' Reflecting angle θ across a line at angle m gives 2m − θ, and the reflection
                    ' reverses direction, so the mirrored end becomes the start. With m=90 and an
                    ' arc from 0 to 90: start 90, sweep 90, giving 90 to 180.
                    Dim newStart = 2 * mirA - ar.EndAngleDeg
                    Dim newSweep = 2 * mirA - ar.StartAngleDeg - newStart
                    ' A negative sweep wraps once: with m=0 and an arc from 300 to 30, start −30
                    ' and sweep −270 become a 90-degree sweep.
                    If newSweep <= 0 Then newSweep += 360.0
                    ' Both angles are negated because GDI+ DrawArc measures angles clockwise.
                    g.DrawArc(pen, ctr.X - r, ctr.Y - r, 2 * r, 2 * r,
                              CSng(-newStart), CSng(-newSweep))

                Case "LWPOLYLINE"
                    Dim pl = CType(ent, PolylineEntity)
                    ' Polylines with fewer than two vertices draw no ghost.
                    If pl.Vertices.Count < 2 Then Return
                    ' Only vertex positions are mirrored, and consecutive vertices are joined by
                    ' straight segments.
                    Dim pts(pl.Vertices.Count - 1) As PointF
                    For i = 0 To pl.Vertices.Count - 1
                        pts(i) = vp.WorldToScreen(
                        MirrorWorldPoint(pl.Vertices(i), lineA, lineB))
                    Next
                    g.DrawLines(pen, pts)
                    ' A closed polyline also gets the segment from its last vertex back to the
                    ' first.
                    If pl.IsClosed Then g.DrawLine(pen, pts(pts.Length - 1), pts(0))

                Case "INSERT"
                    ' Fantasma del blocco specchiato: invertisce la scala X
                    ' e ruota l'angolo di rotazione rispetto alla retta speculare.
                    Dim br = CType(ent, BlockReference)
                    ' A block reference without a definition has nothing to draw.
                    If br.Definition Is Nothing Then Return
                    Dim mirA = Math.Atan2(lineB.Y - lineA.Y, lineB.X - lineA.X) * 180.0 / Math.PI
                    Dim mirInsPt = MirrorWorldPoint(br.InsertionPoint, lineA, lineB)
                    Dim mirScaleX = -br.ScaleX
                    ' Negating ScaleX flips the block, and the rotation becomes 2m − r + 180. With
                    ' a horizontal mirror line (m=0) and rotation 0, this is an X flip turned 180
                    ' degrees, which is a flip across the horizontal line.
                    Dim secRot = 2 * mirA - br.RotationDeg + 180.0
                    ' Any exception from drawing the definition is caught and ignored, so that
                    ' block's ghost is just left out of this frame.
                    Try
                        br.Definition.Draw(g, vp, mirInsPt,
                                           mirScaleX, br.ScaleY, secRot, False,
                                           br.InsertionZ, False, False)
                    Catch
                    End Try

            End Select
        End Sub

    End Class

End Namespace
