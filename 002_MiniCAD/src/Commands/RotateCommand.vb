' Rotates a user-chosen set of drawing entities about a pivot, in three steps driven by _state.
' Step 0 collects a selection by single clicks or by a dragged window. A right click moves to step
' 1, where a left click fixes the pivot. Step 2 previews dashed ghosts at the angle from the pivot
' to the cursor, and a left click commits that angle. The mouse handlers record _currentPt and set
' the state, and DrawPreview reads the same fields to paint. ApplyRotate also rotates each
' selected block's 3D counterpart, and Cancel or Escape clears the selection flags at any step.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Each input step moves _state forward only; nothing returns from 1 or 2 to 0 except a new
    ''' Activate.
    ''' </summary>
    Public Class RotateCommand
        Inherits CommandBase

        ' stato: 0=selezione multipla → 1=pivot → 2=angolo
        Private _state As Integer = 0

        ''' <summary>
        ''' Set by the left click in step 1, so it is only read once _state has reached 2.
        ''' </summary>
        Private _pivot As PointF
        ''' <summary>
        ''' Shared by both uses: the live corner of the selection rectangle in step 0 and the angle
        ''' target in step 2.
        ''' </summary>
        Private _currentPt As PointF
        ''' <summary>
        ''' Holds the selection in pick order. An entity is added only while its IsSelected flag is
        ''' false, and the flag is set in the same step, so it is not added twice.
        ''' </summary>
        Private _entities As New List(Of MiniCAD.Entities.EntityBase)

        ' mini-drag per selezione
        Private _dragStart As PointF
        ''' <summary>
        ''' True from a left press to its release in step 0; DrawPreview draws the rectangle only
        ''' while it is set.
        ''' </summary>
        Private _dragging As Boolean = False

        ''' <summary>
        ''' With Shift held, CurrentAngleDeg rounds to multiples of this value.
        ''' </summary>
        Private Const SnapAngleStep As Double = 45.0

        Public Sub New(canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        ''' <summary>
        ''' Resets the step and the selection list so a reused command instance starts from an empty
        ''' pick.
        ''' </summary>
        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            _entities.Clear()
            _dragging = False
            SetPrompt("RUOTA – Clic per selezionare uno o più oggetti (CTRL+clic per aggiungerne altri), poi tasto destro per confermare")
        End Sub

        ' ─────────────────────────────────────────────────────────────────
        '   MOUSE
        ' ─────────────────────────────────────────────────────────────────

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            ' Each button press advances at most one step; the steps follow the order 0, 1, 2.
            Select Case _state
                Case 0
                    If e.Button = MouseButtons.Left Then
                        ' Inizio potenziale mini-drag per selezione
                        _dragStart = worldPt
                        _currentPt = worldPt
                        _dragging = True
                    ElseIf e.Button = MouseButtons.Right Then
                        ' A right click with nothing selected ends the command instead of asking
                        ' for a pivot.
                        If _entities.Count = 0 Then
                            Cancel()
                            Return
                        End If
                        ' Passa allo stato successivo: specifica pivot
                        _state = 1
                        SetPrompt("RUOTA – Specificare il punto pivot (centro di rotazione)")
                    End If

                Case 1
                    If e.Button = MouseButtons.Left Then
                        _pivot = worldPt
                        _currentPt = worldPt
                        _state = 2
                        SetPrompt("RUOTA – Muovere il mouse per l'angolo (SHIFT=aggancia a 45°), clic sx = conferma  [Esc=annulla]")
                    End If

                ' ApplyRotate reads the final cursor position before Finish ends the command.
                Case 2
                    If e.Button = MouseButtons.Left Then
                        ApplyRotate(worldPt)
                        Finish()
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' _currentPt is updated on every move, but repaints happen only while dragging in step 0
        ''' or previewing in step 2. In step 1 the cursor is tracked without a redraw.
        ''' </summary>
        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            _currentPt = worldPt
            If _state = 0 AndAlso _dragging Then
                ' Aggiorna rettangolo tratteggio
                _canvas.Invalidate()
            End If
            If _state = 2 Then
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            ' Decides between a click and a drag on release. A move under 5 screen pixels on both
            ' axes counts as a click. The pixel tolerance is converted to world units, so it stays
            ' constant on screen at any zoom.
            If _state = 0 AndAlso e.Button = MouseButtons.Left AndAlso _dragging Then
                _dragging = False
                Dim tol = Viewport.ScreenLenToWorld(5.0)
                Dim dx = Math.Abs(worldPt.X - _dragStart.X)
                Dim dy = Math.Abs(worldPt.Y - _dragStart.Y)
                If dx < tol AndAlso dy < tol Then
                    ' Selezione a click singolo (con HitTest)
                    Dim snappedEnt = _canvas.SnappedEntity
                    If snappedEnt IsNot Nothing AndAlso snappedEnt.IsVisible Then
                        If Not snappedEnt.IsSelected Then
                            snappedEnt.IsSelected = True
                            _entities.Add(snappedEnt)
                        End If
                    Else
                        PickNearest(worldPt, tol)
                    End If
                    ' The prompt is refreshed with the running count only on clicks; window
                    ' selection leaves the prompt as it was.
                    SetPrompt($"RUOTA – {_entities.Count} oggetti selezionati. CTRL+clic per aggiungere altri, poi tasto destro per confermare")
                Else
                    ' Selezione per finestra/intersezione
                    WindowSelect(_dragStart, worldPt)
                End If
                ' Redraws the whole scene so the new selection highlights show.
                _canvas.InvalidateScene()
            End If
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                Cancel()
            End If
        End Sub

        ' ─────────────────────────────────────────────────────────────────
        '   HELPER SELEZIONE E HIT TEST
        ' ─────────────────────────────────────────────────────────────────

        Private Sub PickNearest(worldPt As PointF, tolerance As Double)
            Dim nearest As MiniCAD.Entities.EntityBase = Nothing
            Dim nearestArea As Double = Double.MaxValue

            For Each ent In Document.Entities
                If ent.IsVisible AndAlso IsLayerVisible(ent.Layer) Then
                    If ent.HitTest(worldPt, tolerance) Then
                        Dim bb = ent.GetBoundingBox()
                        Dim area = If(bb.HasValue, CDbl(bb.Value.Width) * bb.Value.Height, 0.0)
                        If area < nearestArea Then
                            nearestArea = area
                            nearest = ent
                        End If
                    End If
                End If
            Next

            ' If the winner is already selected, nothing is added.
            If nearest IsNot Nothing AndAlso Not nearest.IsSelected Then
                nearest.IsSelected = True
                _entities.Add(nearest)
            End If
        End Sub

        Private Sub WindowSelect(p1 As PointF, p2 As PointF)
            ' Dragging left to right gives a window: the whole bounding box must lie inside.
            ' Dragging right to left gives a crossing: any overlap is enough. For example, a drag
            ' from (10,0) to (0,5) is a crossing over x 0..10 and y 0..5.
            Dim isWindow = p2.X > p1.X
            Dim x1 = Math.Min(p1.X, p2.X)
            Dim y1 = Math.Min(p1.Y, p2.Y)
            Dim x2 = Math.Max(p1.X, p2.X)
            Dim y2 = Math.Max(p1.Y, p2.Y)
            Dim rectF As New RectangleF(x1, y1, x2 - x1, y2 - y1)

            For Each ent In Document.Entities
                If ent.IsVisible AndAlso IsLayerVisible(ent.Layer) Then
                    Dim bbNullable = ent.GetBoundingBox()
                    ' Entities without a bounding box are never window-selected.
                    If bbNullable.HasValue Then
                        Dim bb = bbNullable.Value
                        If (isWindow AndAlso rectF.Contains(bb)) OrElse (Not isWindow AndAlso rectF.IntersectsWith(bb)) Then
                            If Not ent.IsSelected Then
                                ent.IsSelected = True
                                _entities.Add(ent)
                            End If
                        End If
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' A layer name missing from the document's layer table is treated as visible.
        ''' </summary>
        Private Function IsLayerVisible(layerName As String) As Boolean
            Dim layer As MiniCAD.Drawing.LayerInfo = Nothing
            If Document.Layers.TryGetValue(layerName, layer) Then
                Return layer.IsVisible
            End If
            Return True
        End Function

        ' ─────────────────────────────────────────────────────────────────
        '   ANTEPRIMA INCROCIATA: l'entità è "sostituita" dal ghost unico
        ' ─────────────────────────────────────────────────────────────────

        Public Overrides Function IsHandlingPreviewFor(ent As MiniCAD.Entities.EntityBase) As Boolean
            ' True only during the angle step and only for the picked entities. Block counterparts
            ' added in ApplyRotate are not covered here.
            Return _state = 2 AndAlso _entities.Contains(ent)
        End Function

        ' ─────────────────────────────────────────────────────────────────
        '   ROTATE LOGIC
        ' ─────────────────────────────────────────────────────────────────

        Private Function CurrentAngleDeg() As Double
            ' The angle is that of the pivot-to-cursor vector from the world +X axis. With the
            ' pivot at (0,0) and the cursor at (1,1) it is 45°.
            Dim dx = _currentPt.X - _pivot.X
            Dim dy = _currentPt.Y - _pivot.Y
            ' A cursor on the pivot gives no direction, so 0 is returned and the ghosts match the
            ' originals.
            If Math.Abs(dx) < 1e-9 AndAlso Math.Abs(dy) < 1e-9 Then Return 0.0
            Dim ang = Math.Atan2(dy, dx) * 180.0 / Math.PI
            If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                ' Snap example: 52° gives 52/45 = 1.16, which rounds to 1, so the result is 45°.
                ' Math.Round rounds halves to even, so 67.5° gives 1.5, which rounds to 2, so the
                ' result is 90°.
                ang = Math.Round(ang / SnapAngleStep) * SnapAngleStep
            End If
            Return ang
        End Function

        Private Sub ApplyRotate(destPt As PointF)
            ' Uses the click point itself, so the committed angle is the one under the final
            ' click, including any Shift snap held at that moment.
            _currentPt = destPt
            Dim angleDeg = CurrentAngleDeg()

            ' A copy is made so that counterparts can be appended without touching the selection
            ' list.
            Dim allEntitiesToTransform As New List(Of MiniCAD.Entities.EntityBase)(_entities)

            ' 1. Aggiungi i blocchi 3D corrispondenti
            For Each ent In _entities
                Dim br = TryCast(ent, BlockReference)
                If br IsNot Nothing Then
                    ' For each selected block reference, any matching 3D block found by
                    ' Populate3DBlocksCommand is rotated too. The Contains check stops a
                    ' counterpart from being rotated twice when it is reached from several blocks
                    ' or was also picked directly.
                    Dim counterpart = Populate3DBlocksCommand.FindCounterpart(Document, br)
                    If counterpart IsNot Nothing AndAlso Not allEntitiesToTransform.Contains(counterpart) Then
                        allEntitiesToTransform.Add(counterpart)
                    End If
                End If
            Next

            ' 2. Trasforma tutte le entità accodate
            For Each ent In allEntitiesToTransform
                ent.Rotate(_pivot, angleDeg)
                ' Each transformed entity is deselected here, so Cancel finds nothing left to
                ' clear if called afterwards.
                ent.IsSelected = False
            Next
            Document.IsModified = True
            ' The entities changed in place: the version bump keeps this step's undo snapshot.
            Document.EntityListVersion += 1
            _canvas.InvalidateScene()
        End Sub

        ''' <summary>
        ''' Clears the selection flags before the base cancel, so no entity stays highlighted after
        ''' Escape or an empty right click.
        ''' </summary>
        Public Overrides Sub Cancel()
            For Each ent In _entities
                ent.IsSelected = False
            Next
            _entities.Clear()
            _canvas.InvalidateScene()
            MyBase.Cancel()
        End Sub

        ' ─────────────────────────────────────────────────────────────────
        '   PREVIEW
        ' ─────────────────────────────────────────────────────────────────

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            ' Step 1 draws no preview; only the drag rectangle in step 0 and the ghost with its
            ' guide in step 2 are painted.
            Select Case _state
                Case 0
                    ' Disegna mini-rettangolo di selezione in fase di drag
                    If _dragging Then
                        DrawSelectionRect(g, vp)
                    End If

                Case 2
                    DrawRotateGhost(g, vp)
                    DrawGuide(g, vp)
            End Select
        End Sub

        Private Sub DrawSelectionRect(g As Graphics, vp As Viewport)
            Dim sp1 = vp.WorldToScreen(_dragStart)
            Dim sp2 = vp.WorldToScreen(_currentPt)

            ' The rectangle is built from the screen-space min corner and absolute sizes, so it is
            ' valid for a drag in any direction.
            Dim rCoords As New RectangleF(
                Math.Min(sp1.X, sp2.X),
                Math.Min(sp1.Y, sp2.Y),
                Math.Abs(sp2.X - sp1.X),
                Math.Abs(sp2.Y - sp1.Y))

            ' Same left-to-right test as WindowSelect, but on screen X, so the fill colour shows
            ' which rule the release will apply.
            If sp2.X > sp1.X Then
                ' Finestra Blu (contained selection)
                Using fillB As New SolidBrush(Color.FromArgb(30, 0, 120, 255))
                    g.FillRectangle(fillB, rCoords)
                End Using
                Using borderPen As New Pen(Color.DeepSkyBlue, 1.0F)
                    g.DrawRectangle(borderPen, rCoords.X, rCoords.Y, rCoords.Width, rCoords.Height)
                End Using
            Else
                ' Finestra Verde (crossing selection)
                Using fillG As New SolidBrush(Color.FromArgb(30, 0, 200, 0))
                    g.FillRectangle(fillG, rCoords)
                End Using
                Using borderPen As New Pen(Color.LimeGreen, 1.0F) With {.DashStyle = DashStyle.Dash}
                    g.DrawRectangle(borderPen, rCoords.X, rCoords.Y, rCoords.Width, rCoords.Height)
                End Using
            End If
        End Sub

        Private Sub DrawRotateGhost(g As Graphics, vp As Viewport)
            ' Computed once per paint, so every ghost in the set uses the same angle.
            Dim angleDeg = CurrentAngleDeg()
            Using ghostPen As New Pen(Color.FromArgb(160, Color.LightBlue), 1.0F) With {
                .DashStyle = DashStyle.Dash}
                ' Only the picked entities get ghosts; block counterparts are rotated on commit
                ' but not previewed.
                For Each ent In _entities
                    DrawEntityGhost(g, vp, ent, _pivot, angleDeg, ghostPen)
                Next
            End Using
        End Sub

        Private Sub DrawGuide(g As Graphics, vp As Viewport)
            Dim sPivot = vp.WorldToScreen(_pivot)
            Dim sCur = vp.WorldToScreen(_currentPt)
            Using guidePen As New Pen(Color.LightGreen, 1.0F) With {.DashStyle = DashStyle.Dash}
                g.DrawLine(guidePen, sPivot, sCur)
            End Using
            Using cross As New Pen(Color.LightGreen, 1.0F)
                g.DrawLine(cross, sPivot.X - 4, sPivot.Y, sPivot.X + 4, sPivot.Y)
                g.DrawLine(cross, sPivot.X, sPivot.Y - 4, sPivot.X, sPivot.Y + 4)
            End Using
        End Sub

        ''' <summary>
        ''' Counter-clockwise rotation in world coordinates about the pivot. Rotating (2,0) by 90°
        ''' about (0,0) gives (0,2), up to floating-point error in cos 90°.
        ''' </summary>
        Private Shared Function RotateWorldPoint(p As PointF, pivot As PointF, angleDeg As Double) As PointF
            Dim rad = angleDeg * Math.PI / 180.0
            Dim ca = Math.Cos(rad)
            Dim sa = Math.Sin(rad)
            Dim lx = p.X - pivot.X
            Dim ly = p.Y - pivot.Y
            Return New PointF(
                CSng(pivot.X + lx * ca - ly * sa),
                CSng(pivot.Y + lx * sa + ly * ca))
        End Function

        ''' <summary>
        ''' Draws each entity by its type code with the ghost pen. Any type not listed draws
        ''' nothing.
        ''' </summary>
        Private Shared Sub DrawEntityGhost(g As Graphics, vp As Viewport, ent As MiniCAD.Entities.EntityBase,
                                pivot As PointF, angleDeg As Double, ghostPen As Pen)
            Select Case ent.EntityType()
                Case "LINE"
                    Dim le = CType(ent, LineEntity)
                    Dim s = vp.WorldToScreen(RotateWorldPoint(le.StartPoint, pivot, angleDeg))
                    Dim e2 = vp.WorldToScreen(RotateWorldPoint(le.EndPoint, pivot, angleDeg))
                    g.DrawLine(ghostPen, s, e2)

                Case "CIRCLE"
                    Dim ce = CType(ent, CircleEntity)
                    Dim c = vp.WorldToScreen(RotateWorldPoint(ce.Center, pivot, angleDeg))
                    ' A circle keeps its radius under rotation, so only the centre is moved.
                    Dim r = CSng(vp.WorldLenToScreen(ce.Radius))
                    g.DrawEllipse(ghostPen, c.X - r, c.Y - r, 2 * r, 2 * r)

                Case "ARC"
                    Dim ae = CType(ent, ArcEntity)
                    Dim c = vp.WorldToScreen(RotateWorldPoint(ae.Center, pivot, angleDeg))
                    Dim r = CSng(vp.WorldLenToScreen(ae.Radius))
                    ' The arc's start angle is shifted by the rotation, and its sweep is taken
                    ' modulo 360. Start 300° and end 30° give -270, which becomes 90°. Both angles
                    ' are negated before being passed to DrawArc.
                    Dim sa = ae.StartAngleDeg + angleDeg
                    Dim sw = ae.EndAngleDeg - ae.StartAngleDeg
                    If sw <= 0 Then sw += 360.0
                    g.DrawArc(ghostPen, c.X - r, c.Y - r, 2 * r, 2 * r, CSng(-sa), CSng(-sw))

                Case "LWPOLYLINE"
                    Dim pe = CType(ent, PolylineEntity)
                    ' A polyline with fewer than two vertices is skipped, since DrawLines needs at
                    ' least two points.
                    If pe.Vertices.Count < 2 Then Return
                    Dim pts(pe.Vertices.Count - 1) As PointF
                    For i = 0 To pe.Vertices.Count - 1
                        pts(i) = vp.WorldToScreen(RotateWorldPoint(pe.Vertices(i), pivot, angleDeg))
                    Next
                    g.DrawLines(ghostPen, pts)
                    ' A closed polyline gets its last-to-first segment drawn separately.
                    If pe.IsClosed Then g.DrawLine(ghostPen, pts(pts.Length - 1), pts(0))

                Case "INSERT"
                    Dim br = CType(ent, BlockReference)
                    ' A block is previewed by redrawing its definition at the rotated insertion
                    ' point, with its own rotation plus the preview angle. Any exception from that
                    ' draw is dropped, so the rest of the preview still paints.
                    If br.Definition IsNot Nothing Then
                        Dim newPos = RotateWorldPoint(br.InsertionPoint, pivot, angleDeg)
                        Dim newRot = br.RotationDeg + angleDeg
                        Try
                            br.Definition.Draw(g, vp, newPos, br.ScaleX, br.ScaleY, newRot, False, br.InsertionZ, False, False)
                        Catch
                        End Try
                    End If
            End Select
        End Sub

    End Class

End Namespace
