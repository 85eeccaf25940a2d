' Implements an interactive offset command for lines, circles, arcs and polylines as a two-state
' mouse machine. In state 0, left clicks and drags add entities to a selection, and a right click
' confirms it. In state 1, every mouse move repaints a dashed preview built by
' ComputeOffsetEntity, and a left click feeds the same function to create the real copies.
' _entities, each entity's IsSelected flag and _currentPt are shared between the input handlers
' and the preview drawing. Cancel and a successful ApplyOffset both clear the selection flags
' before leaving the command.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands

    ''' <summary>
    ''' OFFSET: crea una copia parallela di un oggetto (Linea / Cerchio / Arco /
    ''' Polilinea) ad una distanza scelta a mezzo mouse.
    '''
    ''' Interazione:
    '''   1. clic SX su un oggetto → selezionato; ogni ulteriore clic aggiunge
    '''      un altro oggetto alla selezione;
    '''      trascinare un rettangolo → finestra/crossing (come EXTEND);
    '''   2. tasto destro → conferma la selezione (come fine contorno WALL);
    '''   3. muovere il mouse (con snap OSNAP) → ANTEPRIMA in tempo reale della
    '''      copia, posizionata alla distanza corrente del puntatore dall'originale;
    '''   4. clic SX → crea le copie;
    '''      tasto destro / Esc → annulla.
    '''
    ''' L'originale resta dove si trova e la copia viene creata senza handle
    ''' (verrà assegnato in AddEntity), come clone dell'originale.
    ''' </summary>
    Public Class OffsetCommand
        Inherits CommandBase

        ''' <summary>
        ''' Entity type codes this command accepts; the three selection paths filter on it, and
        ''' ComputeOffsetEntity has a case for each one.
        ''' </summary>
        Private Shared ReadOnly SupportedTypes As String() = {"LINE", "CIRCLE", "ARC", "LWPOLYLINE"}

        ''' <summary>
        ''' 0 = collecting the selection (click or drag), 1 = selection confirmed and the offset
        ''' distance is being chosen with the mouse.
        ''' </summary>
        Private _state As Integer = 0
        ''' <summary>
        ''' Last pointer position in world units; DrawSelectionRect uses it as the rectangle's
        ''' moving corner, and DrawOffsetGhost uses it as the offset target.
        ''' </summary>
        Private _currentPt As PointF
        ''' <summary>
        ''' Selected originals, kept in step with each entity's IsSelected flag, so an entity is
        ''' added once even if it is clicked again.
        ''' </summary>
        Private _entities As New List(Of EntityBase)
        Private _dragStart As PointF
        Private _dragging As Boolean = False

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            ' Resets the state machine so a reactivated command starts from an empty selection and
            ' never from the placing state.
            _state = 0
            _entities.Clear()
            _dragging = False
            SetPrompt(
                "OFFSET – Clic per selezionare uno o più oggetti (Linea/Cerchio/Arco/Polilinea, " &
                "CTRL+clic per aggiungerne altri), poi tasto destro per confermare")
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            Select Case _state

                Case 0
                    If e.Button = MouseButtons.Left Then
                        _dragStart = worldPt
                        _currentPt = worldPt
                        _dragging = True

                    ElseIf e.Button = MouseButtons.Right Then
                        ' A right click with nothing selected ends the command instead of entering
                        ' the placing state.
                        If _entities.Count = 0 Then Cancel() : Return
                        _state = 1
                        ' Seeds the preview position so the first repaint in state 1 already has a
                        ' point to offset toward.
                        _currentPt = worldPt
                        SetPrompt(
                            "OFFSET – Muovere il mouse per vedere l'anteprima, " &
                            "clic per creare la copia (si aggancia anche all'osnap)  [Esc=annulla]")
                    End If

                Case 1
                    If e.Button = MouseButtons.Left Then
                        ' The copies are placed at the click point, not at _currentPt; since
                        ' OnMouseMove updates _currentPt to the pointer, the result normally
                        ' matches the last preview.
                        ApplyOffset(worldPt)
                    ElseIf e.Button = MouseButtons.Right Then
                        Cancel()
                    End If
            End Select
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            _currentPt = worldPt
            ' Repaints only while a selection rectangle is being dragged or the offset ghost is
            ' shown; plain hovering in state 0 costs no redraw.
            If _state = 0 AndAlso _dragging Then _canvas.Invalidate()
            If _state = 1 Then _canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            ' Only the release of a left drag started in state 0 does anything; other releases are
            ' ignored.
            If _state <> 0 OrElse e.Button <> MouseButtons.Left OrElse Not _dragging Then Return
            _dragging = False

            ' Five screen pixels converted to world units, so the click-versus-drag decision and
            ' the pick tolerance stay constant on screen at any zoom.
            Dim thresh As Double = Viewport.ScreenLenToWorld(5)
            Dim dx As Double = Math.Abs(worldPt.X - _dragStart.X)
            Dim dy As Double = Math.Abs(worldPt.Y - _dragStart.Y)

            ' Both axes must move less than the threshold to count as a click; any larger movement
            ' on either axis turns the gesture into a rectangle selection.
            If dx < thresh AndAlso dy < thresh Then
                ' clic semplice: preferisci l'ultimo entity snappato dall'osnap;
                ' se non valido ricade sulla ricerca geometrica nelle vicinanze
                Dim snapped As EntityBase = _canvas.SnappedEntity
                ' The entity under the osnap marker is taken first, provided it is visible and of
                ' a supported type; otherwise PickNearest searches by hit test.
                If snapped IsNot Nothing AndAlso snapped.IsVisible AndAlso
                   SupportedTypes.Contains(snapped.EntityType()) Then
                    ' An already selected entity is not added again, which keeps _entities free of
                    ' duplicates.
                    If Not snapped.IsSelected Then
                        snapped.IsSelected = True
                        _entities.Add(snapped)
                    End If
                Else
                    PickNearest(worldPt, thresh)
                End If
                SetPrompt(String.Format("OFFSET – {0} oggetti selezionati. ", _entities.Count) &
                          "CTRL+clic per aggiungere altri, poi tasto destro per confermare")
            Else
                WindowSelect(_dragStart, worldPt)
            End If

            ' Repaints the whole scene because selection highlighting belongs to the entities
            ' themselves, not to the preview overlay.
            _canvas.InvalidateScene()
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then Cancel()
        End Sub

        ' ---- Selezione geometrica (stesso pattern di EXTEND / WALL) ----

        Private Sub PickNearest(worldPt As PointF, tolerance As Double)
            ' Among every hit, keeps the one whose bounding box has the smallest area, so a short
            ' line inside a large circle wins when both are under the cursor.
            Dim best As EntityBase = Nothing
            Dim bestArea As Double = Double.MaxValue
            For Each ent In Document.Entities
                If Not ent.IsVisible OrElse Not IsLayerVisible(ent.Layer) Then Continue For
                If Not SupportedTypes.Contains(ent.EntityType()) Then Continue For
                If Not ent.HitTest(worldPt, tolerance) Then Continue For
                Dim bb As RectangleF? = ent.GetBoundingBox()
                ' An entity without a bounding box gets area 0, so it beats any boxed candidate;
                ' ties keep the earlier entity because the comparison is strict.
                Dim area As Double = If(bb.HasValue, CDbl(bb.Value.Width) * CDbl(bb.Value.Height), 0.0)
                If area < bestArea Then bestArea = area : best = ent
            Next
            ' At most one entity is added per click, and only if it is not already selected.
            If best IsNot Nothing AndAlso Not best.IsSelected Then
                best.IsSelected = True
                _entities.Add(best)
            End If
        End Sub

        Private Sub WindowSelect(p1 As PointF, p2 As PointF)
            ' Dragging toward larger X selects in window mode, where the box must fully contain
            ' the entity; dragging the other way selects in crossing mode, where touching is
            ' enough. For example, dragging from (0,0) to (10,10) selects only entities lying
            ' wholly inside that square.
            Dim windowMode As Boolean = (p2.X > p1.X)
            Dim xL As Single = Math.Min(p1.X, p2.X), yT As Single = Math.Min(p1.Y, p2.Y)
            Dim xR As Single = Math.Max(p1.X, p2.X), yB As Single = Math.Max(p1.Y, p2.Y)
            Dim selRect As New RectangleF(xL, yT, xR - xL, yB - yT)
            For Each ent In Document.Entities
                If Not ent.IsVisible OrElse Not IsLayerVisible(ent.Layer) Then Continue For
                If Not SupportedTypes.Contains(ent.EntityType()) Then Continue For
                Dim bb As RectangleF? = ent.GetBoundingBox()
                ' Entities without a bounding box can never be window- or crossing-selected.
                If Not bb.HasValue Then Continue For
                Dim hit As Boolean = If(windowMode, selRect.Contains(bb.Value), selRect.IntersectsWith(bb.Value))
                If hit AndAlso Not ent.IsSelected Then ent.IsSelected = True : _entities.Add(ent)
            Next
        End Sub

        Private Function IsLayerVisible(layerName As String) As Boolean
            Dim li As LayerInfo = Nothing
            ' Layers missing from the table are treated as visible, so entities on unknown layers
            ' stay selectable.
            If Document.Layers.TryGetValue(layerName, li) Then Return li.IsVisible
            Return True
        End Function

        Public Overrides Function IsHandlingPreviewFor(ent As EntityBase) As Boolean
            Return False
        End Function

        ' ---- Creazione della copia parallela ----

        Private Sub ApplyOffset(clickPt As PointF)
            ' Counts the copies produced; each original whose ComputeOffsetEntity returns Nothing
            ' at this point is skipped silently.
            Dim created As Integer = 0
            For Each orig In _entities
                Dim newEnt As EntityBase = ComputeOffsetEntity(orig, clickPt)
                If newEnt Is Nothing Then Continue For
                newEnt.Handle = ""
                Document.AddEntity(newEnt)
                created += 1
            Next

            ' If no original produced a copy, the command stays in state 1 with its selection
            ' intact so the user can click another point.
            If created = 0 Then
                SetPrompt("OFFSET – Nessuna copia creata su questo punto (troppo vicino all'originale, " &
                          "oppure raggio risultante non valido): riprovare  [Esc=annulla]")
                Return
            End If

            Document.IsModified = True
            ' Deselects the originals before finishing, so their highlight does not outlive the
            ' command.
            For Each e In _entities : e.IsSelected = False : Next
            _entities.Clear()
            Finish()
        End Sub

        ' ---- Calcolo della copia parallela (anteprima + conferma) ----

        Private Shared Function ComputeOffsetEntity(ent As EntityBase, mousePt As PointF) As EntityBase
            ' Shared by the preview and by creation. It returns a clone carrying the offset
            ' geometry, or Nothing when the mouse is within 0.5 world units of the original or the
            ' result would be degenerate.
            Select Case ent.EntityType()
                Case "LINE"
                    Dim lin As LineEntity = DirectCast(ent, LineEntity)
                    Dim dx As Double = CDbl(lin.EndPoint.X - lin.StartPoint.X)
                    Dim dy As Double = CDbl(lin.EndPoint.Y - lin.StartPoint.Y)
                    Dim len As Double = Math.Sqrt(dx * dx + dy * dy)
                    ' A zero-length line has no direction, so no perpendicular can be formed.
                    If len < 1.0E-09 Then Return Nothing

                    ' versore perpendicolare alla direzione della linea
                    Dim uPerpX As Double = -(dy / len)
                    ' Rotating the direction (dx, dy) by 90° gives the unit normal (-dy, dx)/len.
                    Dim uPerpY As Double = dx / len

                    ' segno e distanza dalla proiezione del mouse sulla perpendicolare passante per lo start
                    Dim fx As Double = CDbl(mousePt.X - lin.StartPoint.X)
                    Dim fy As Double = CDbl(mousePt.Y - lin.StartPoint.Y)
                    ' Signed distance of the mouse from the line's infinite extension; both
                    ' endpoints move by its absolute value. For example, for a line from (0,0) to
                    ' (10,0) with the mouse at (3,-4): the normal is (0,1), sep = -4 and d = 4, so
                    ' the normal flips to (0,-1) and the copy runs from (0,-4) to (10,-4).
                    Dim sep As Double = fx * uPerpX + fy * uPerpY
                    Dim d As Double = Math.Abs(sep)
                    If d < 0.5 Then Return Nothing ' mouse sull'originale: nessuna copia definita
                    If sep < 0 Then
                        uPerpX = -uPerpX : uPerpY = -uPerpY ' orienta il versore verso il mouse
                    End If

                    Dim ret As LineEntity = DirectCast(lin.Clone(), LineEntity)
                    ret.StartPoint = New PointF(CSng(lin.StartPoint.X + uPerpX * d), CSng(lin.StartPoint.Y + uPerpY * d))
                    ret.EndPoint = New PointF(CSng(lin.EndPoint.X + uPerpX * d), CSng(lin.EndPoint.Y + uPerpY * d))
                    Return ret

                Case "CIRCLE"
                    Dim cir As CircleEntity = DirectCast(ent, CircleEntity)
                    Dim dist As Double = PointDistance(cir.Center, mousePt)
                    ' The new radius is the mouse's distance from the center, so the mouse can sit
                    ' anywhere around the circle. For center (0,0) and radius 5, the mouse at
                    ' (6,8) gives radius 10, while the mouse at (3,4) lies on the circle and gives
                    ' no copy.
                    If Math.Abs(dist - cir.Radius) < 0.5 Then Return Nothing
                    If dist <= 0.000001 Then Return Nothing ' raggio nullo non valido
                    Dim ret As CircleEntity = DirectCast(cir.Clone(), CircleEntity)
                    ret.Radius = dist
                    Return ret

                Case "ARC"
                    Dim arc As ArcEntity = DirectCast(ent, ArcEntity)
                    Dim dist As Double = PointDistance(arc.Center, mousePt)
                    ' Same rule as for circles; only the radius changes, so the clone keeps the
                    ' original arc's center and angles.
                    If Math.Abs(dist - arc.Radius) < 0.5 Then Return Nothing
                    If dist <= 0.000001 Then Return Nothing ' raggio nullo non valido
                    Dim ret As ArcEntity = DirectCast(arc.Clone(), ArcEntity)
                    ret.Radius = dist
                    Return ret

                Case "LWPOLYLINE"
                    Dim pl As PolylineEntity = DirectCast(ent, PolylineEntity)
                    If pl.Vertices.Count < 2 Then Return Nothing

                    ' distanza dell'offset dal punto più vicino del poligono
                    Dim refPt As PointF? = pl.GetNearestPoint(mousePt)
                    If Not refPt.HasValue Then Return Nothing
                    ' The offset distance is measured to the nearest point on the polyline, not to
                    ' a particular segment.
                    Dim d As Double = PointDistance(refPt.Value, mousePt)
                    If d < 0.5 Then Return Nothing ' mouse sull'originale: nessuna copia definita

                    Dim offsetA As PointF() = Nothing
                    Dim offsetB As PointF() = Nothing
                    ' A closed flag on a polyline with only two vertices is ignored, and it is
                    ' offset as an open polyline.
                    Dim closed As Boolean = (pl.IsClosed AndAlso pl.Vertices.Count > 2)
                    If closed Then
                        ' The two arrays are read after the call as the candidate offsets on
                        ' either side of the outline.
                        WallEntity.ComputeClosedOffsetPolylines(pl.Vertices, CSng(d), offsetA, offsetB)
                    Else
                        WallEntity.ComputeOffsetPolylines(pl.Vertices, CSng(d), offsetA, offsetB)
                    End If

                    Dim chosen As PointF()
                    If closed Then
                        ' un offset interno ed uno esterno: con il mouse fuori dal
                        ' poligono sceglie quello più grande, altrimenti il più piccolo
                        Dim mouseOutside As Boolean = Not PointInPolygon(mousePt, pl.Vertices)
                        Dim areaA As Double = Math.Abs(SignedArea(offsetA))
                        Dim areaB As Double = Math.Abs(SignedArea(offsetB))
                        ' For closed outlines, the two candidates differ mainly in enclosed area;
                        ' on equal areas, offsetA counts as the larger.
                        Dim larger As PointF() = If(areaA >= areaB, offsetA, offsetB)
                        Dim smaller As PointF() = If(areaA >= areaB, offsetB, offsetA)
                        chosen = If(mouseOutside, larger, smaller)
                        ' offset interno: se la distanza supera la metà dello spessore
                        ' del poligono la copia degenera (area quasi nulla o verso
                        ' opposto all'originale): in tal caso la scarta e attende
                        ' un punto più vicino.
                        If Not mouseOutside Then
                            ' The original's winding direction is the reference: a valid inner
                            ' offset keeps it, while an over-shrunk offset comes back flipped or
                            ' nearly flat.
                            Dim expectedSign As Double = Math.Sign(SignedArea(pl.Vertices))
                            Dim chosenArea As Double = SignedArea(chosen)
                            ' Inner offsets enclosing less than one square world unit are treated
                            ' as collapsed.
                            If Math.Abs(chosenArea) < 1.0 Then Return Nothing
                            If Math.Sign(chosenArea) <> expectedSign Then Return Nothing
                        End If
                    Else
                        ' For open polylines, the candidate whose vertices lie closer to the mouse
                        ' on average is taken; a null or empty candidate scores Double.MaxValue
                        ' and so always loses.
                        chosen = If(AvgDistance(offsetA, mousePt) <= AvgDistance(offsetB, mousePt),
                                       offsetA, offsetB)
                    End If

                    Dim ret As PolylineEntity = DirectCast(pl.Clone(), PolylineEntity)
                    ret.Vertices = New List(Of PointF)(chosen)
                    ' la copia non eredita i dati di cerchio della polilinea clonata:
                    ' i suoi vertici sono quelli calcolati qui.
                    ret.CircleCenter = Nothing
                    ret.CircleRadius = 0
                    Return ret

                Case Else
                    Return Nothing
            End Select
        End Function

        Private Shared Function PointDistance(a As PointF, b As PointF) As Double
            Dim dx As Double = CDbl(a.X - b.X), dy As Double = CDbl(a.Y - b.Y)
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        ''' <summary>
        ''' Mean distance from p to the vertices.
        ''' </summary>
        Private Shared Function AvgDistance(pts As PointF(), p As PointF) As Double
            If pts Is Nothing OrElse pts.Length = 0 Then Return Double.MaxValue
            Dim sum As Double = 0.0
            For Each pt As PointF In pts : sum += PointDistance(pt, p) : Next
            Return sum / pts.Length
        End Function

        Private Shared Function SignedArea(pts As IList(Of PointF)) As Double
            ' Shoelace formula, positive for counterclockwise order in a Y-up frame. For the
            ' square (0,0), (1,0), (1,1), (0,1), the terms sum to 2, giving 1.0. Index j wraps to
            ' 0, so the outline is always treated as closed.
            Dim n = pts.Count, a As Double = 0.0
            For i As Integer = 0 To n - 1
                Dim j = (i + 1) Mod n
                a += CDbl(pts(i).X) * CDbl(pts(j).Y) - CDbl(pts(j).X) * CDbl(pts(i).Y)
            Next
            Return a / 2.0
        End Function

        ''' <summary>
        ''' Even-odd ray casting: a horizontal ray from pt toward +X toggles inside at each edge
        ''' crossing.
        ''' </summary>
        Private Shared Function PointInPolygon(pt As PointF, pts As IList(Of PointF)) As Boolean
            Dim n = pts.Count, inside As Boolean = False
            Dim j = n - 1
            For i As Integer = 0 To n - 1
                Dim xi = CDbl(pts(i).X), yi = CDbl(pts(i).Y)
                Dim xj = CDbl(pts(j).X), yj = CDbl(pts(j).Y)
                ' The first test keeps only edges that straddle pt.Y, which also guarantees that
                ' yj - yi is non-zero in the division; the second checks whether the crossing lies
                ' to the right of pt.
                If (yi > pt.Y) <> (yj > pt.Y) AndAlso
                   pt.X < (xj - xi) * (pt.Y - yi) / (yj - yi) + xi Then inside = Not inside
                j = i
            Next
            Return inside
        End Function

        ' ---- Anteprima (selezione + offset in tempo reale) ----

        Public Overrides Sub Cancel()
            ' Clears the highlights before the base class ends the command, since the flags live
            ' on document entities that outlive it.
            For Each e In _entities : e.IsSelected = False : Next
            _entities.Clear()
            _canvas.InvalidateScene()
            MyBase.Cancel()
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            ' State 0 draws only the rubber band, and only while dragging; state 1 draws the
            ' offset ghosts.
            Select Case _state

                Case 0
                    If _dragging Then DrawSelectionRect(g, vp)

                Case 1
                    DrawOffsetGhost(g, vp)
            End Select
        End Sub

        Private Sub DrawSelectionRect(g As Graphics, vp As Viewport)
            Dim s1 As PointF = vp.WorldToScreen(_dragStart)
            Dim s2 As PointF = vp.WorldToScreen(_currentPt)
            Dim screenR As New RectangleF(
                Math.Min(s1.X, s2.X), Math.Min(s1.Y, s2.Y),
                Math.Abs(s2.X - s1.X), Math.Abs(s2.Y - s1.Y))

            ' Colors follow the same left-to-right rule as WindowSelect, applied in screen
            ' coordinates: solid blue for window mode, dashed green for crossing mode.
            If s2.X > s1.X Then
                Using br As New SolidBrush(Color.FromArgb(30, 0, 120, 255))
                    g.FillRectangle(br, screenR)
                End Using
                Using pen As New Pen(Color.DeepSkyBlue, 1.0F)
                    g.DrawRectangle(pen, screenR.X, screenR.Y, screenR.Width, screenR.Height)
                End Using
            Else
                Using br As New SolidBrush(Color.FromArgb(30, 0, 200, 0))
                    g.FillRectangle(br, screenR)
                End Using
                Using pen As New Pen(Color.LimeGreen, 1.0F) With {.DashStyle = DashStyle.Dash}
                    g.DrawRectangle(pen, screenR.X, screenR.Y, screenR.Width, screenR.Height)
                End Using
            End If
        End Sub

        Private Sub DrawOffsetGhost(g As Graphics, vp As Viewport)
            Using pen As New Pen(Color.FromArgb(160, Color.LightGreen), 1.0F) With {.DashStyle = DashStyle.Dash}
                For Each orig In _entities
                    ' Recomputed on every repaint from _currentPt with the same function
                    ' ApplyOffset uses, so the ghost shows what a click there would create, and
                    ' nothing where the click would be rejected.
                    Dim newEnt As EntityBase = ComputeOffsetEntity(orig, _currentPt)
                    If newEnt IsNot Nothing Then DrawGhostEntity(g, vp, newEnt, pen)
                Next
            End Using
        End Sub

        Private Shared Sub DrawGhostEntity(g As Graphics, vp As Viewport,
                                           newEnt As EntityBase, pen As Pen)
            Select Case newEnt.EntityType()
                Case "LINE"
                    Dim lin As LineEntity = DirectCast(newEnt, LineEntity)
                    g.DrawLine(pen, vp.WorldToScreen(lin.StartPoint), vp.WorldToScreen(lin.EndPoint))

                Case "CIRCLE"
                    Dim cir As CircleEntity = DirectCast(newEnt, CircleEntity)
                    Dim c As PointF = vp.WorldToScreen(cir.Center)
                    ' The radius is converted from world to screen length separately, because the
                    ' center conversion alone gives no size.
                    Dim r As Single = CSng(vp.WorldLenToScreen(cir.Radius))
                    g.DrawEllipse(pen, c.X - r, c.Y - r, 2 * r, 2 * r)

                Case "ARC"
                    Dim arc As ArcEntity = DirectCast(newEnt, ArcEntity)
                    Dim c As PointF = vp.WorldToScreen(arc.Center)
                    Dim r As Single = CSng(vp.WorldLenToScreen(arc.Radius))
                    Dim sweep As Double = arc.EndAngleDeg - arc.StartAngleDeg
                    ' Normalizes the sweep into (0, 360]. For example, start 350° and end 10° give
                    ' -340, which becomes 20.
                    If sweep <= 0 Then sweep += 360.0
                    ' Both angles are negated, so the arc is drawn in the opposite rotational
                    ' sense to GDI+'s clockwise angle convention.
                    g.DrawArc(pen, c.X - r, c.Y - r, 2 * r, 2 * r,
                              CSng(-arc.StartAngleDeg), CSng(-sweep))

                Case "LWPOLYLINE"
                    Dim pl As PolylineEntity = DirectCast(newEnt, PolylineEntity)
                    If pl.Vertices.Count < 2 Then Return
                    Dim pts As PointF() = New PointF(pl.Vertices.Count - 1) {}
                    For i As Integer = 0 To pl.Vertices.Count - 1
                        pts(i) = vp.WorldToScreen(pl.Vertices(i))
                    Next
                    g.DrawLines(pen, pts)
                    ' DrawLines leaves the figure open, so closed polylines need the last-to-first
                    ' segment drawn explicitly; the clone keeps IsClosed from the original.
                    If pl.IsClosed Then g.DrawLine(pen, pts(pts.Length - 1), pts(0))
            End Select
        End Sub

    End Class


End Namespace
