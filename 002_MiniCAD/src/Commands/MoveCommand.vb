' Moves drawing entities interactively, driven by canvas mouse and key events through an integer
' state: 0 collects a selection, 1 waits for a base point, and 2 follows the cursor until a
' destination click applies the move. In state 0 a short left click picks one entity (the snapped
' one first, otherwise the smallest hit), and a longer drag picks by rectangle. A right click
' confirms the selection, while a first plain click jumps straight to state 2 with the click as
' base point. DrawPreview renders the selection rectangle, or a dashed ghost and offset line from
' the shared base and current points. ApplyMove shifts the selection plus the counterpart of each
' block reference, then the command finishes.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands

    ''' <summary>
    ''' SPOSTA – Move one or more entities from a base point to a destination.
    ''' State machine: Selection → WaitingBase → WaitingDest → Done
    ''' </summary>
    Public Class MoveCommand
        Inherits CommandBase

        ''' <summary>
        ''' The values are 0 = selecting, 1 = waiting for base point and 2 = waiting for
        ''' destination; Activate resets it to 0.
        ''' </summary>
        Private _state As Integer = 0
        ''' <summary>
        ''' Holds the entities this command has marked IsSelected; Cancel and ApplyMove clear that
        ''' flag on each of them.
        ''' </summary>
        Private ReadOnly _entities As New List(Of EntityBase)
        Private _basePt As PointF
        ''' <summary>
        ''' Last cursor position in world units, updated on every mouse move and read by both the
        ''' selection rectangle and the move ghost.
        ''' </summary>
        Private _currentPt As PointF

        ' Drag selection state
        Private _dragStart As PointF
        Private _dragging As Boolean = False

        Public Sub New(canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            _entities.Clear()
            _dragging = False
            SetPrompt("SPOSTA – Clic per agganciare un oggetto, oppure CTRL+clic per selezionarne più di uno, poi tasto destro per confermare")
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            Select Case _state
                Case 0
                    If e.Button = MouseButtons.Left Then
                        _dragStart = worldPt : _currentPt = worldPt : _dragging = True
                    ElseIf e.Button = MouseButtons.Right Then
                        ' A right click confirms the selection; with nothing collected it cancels
                        ' the command instead of moving to state 1.
                        If _entities.Count = 0 Then Cancel() : Return
                        _state = 1 : SetPrompt("SPOSTA – Specificare il punto base")
                    End If
                Case 1
                    If e.Button = MouseButtons.Left Then
                        _basePt = worldPt : _currentPt = worldPt : _state = 2
                        SetPrompt("SPOSTA – Specificare il punto di arrivo")
                    End If
                Case 2
                    If e.Button = MouseButtons.Left Then
                        ApplyMove(worldPt) : Finish()
                    End If
            End Select
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            _currentPt = worldPt
            ' Repaints only while a selection drag is live or the ghost is following the cursor,
            ' so state 1 triggers no redraws.
            If _state = 0 AndAlso _dragging Then _canvas.Invalidate()
            If _state = 2 Then _canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            ' Only a left release that ends a drag begun in state 0 is handled; in the later
            ' states the press alone drives the command.
            If _state <> 0 OrElse e.Button <> MouseButtons.Left OrElse Not _dragging Then Return
            _dragging = False

            ' Five screen pixels are converted to a world length, so click detection and hit
            ' testing feel the same at any zoom. Both deltas below are world distances compared
            ' against it: under it on both axes the release counts as a click, otherwise as a
            ' window drag.
            Dim tolerance As Double = Viewport.ScreenLenToWorld(5)
            Dim dragPx = Math.Abs(worldPt.X - _dragStart.X)
            Dim dragPy = Math.Abs(worldPt.Y - _dragStart.Y)

            If dragPx < tolerance AndAlso dragPy < tolerance Then
                Dim ctrlHeld As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
                Dim countBeforeClick As Integer = _entities.Count

                Dim snappedEnt = _canvas.SnappedEntity
                If snappedEnt IsNot Nothing AndAlso snappedEnt.IsVisible Then
                    If Not snappedEnt.IsSelected Then
                        snappedEnt.IsSelected = True : _entities.Add(snappedEnt)
                    End If
                Else
                    PickNearest(worldPt, tolerance)
                End If

                ' True only if this click added an entity; clicking an entity that is already
                ' selected adds nothing.
                Dim entityChanged As Boolean = _entities.Count > countBeforeClick

                If ctrlHeld Then
                    SetPrompt($"SPOSTA – {_entities.Count} oggetti selezionati. " &
                                  "CTRL+clic per aggiungere altri, poi tasto destro per confermare")
                    _canvas.Invalidate()
                ElseIf entityChanged AndAlso countBeforeClick = 0 Then
                    _basePt = worldPt : _currentPt = worldPt : _state = 2
                    SetPrompt("SPOSTA – Muovere il mouse, clic sx = posiziona  [Esc=annulla]")
                End If
            Else
                WindowSelect(_dragStart, worldPt)
            End If

            _canvas.InvalidateScene()
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then Cancel() : Return
        End Sub

        Private Sub PickNearest(worldPt As PointF, tolerance As Double)
            Dim bestEnt As EntityBase = Nothing
            Dim bestDiagSq As Double = Double.MaxValue
            For Each ent As EntityBase In Document.Entities
                If Not ent.IsVisible OrElse Not IsLayerVisible(ent.Layer) Then Continue For
                If Not ent.HitTest(worldPt, tolerance) Then Continue For
                Dim bb = ent.GetBoundingBox()
                ' Despite its name this value is the bounding-box area, and the smallest area
                ' wins: a 2×3 box (area 6) beats a 10×10 one (100), so a small item inside a large
                ' outline gets picked. An entity without a box scores 0 and beats any boxed one;
                ' on equal scores the first in document order stays.
                Dim diagSq As Double = If(bb.HasValue, CDbl(bb.Value.Width) * bb.Value.Height, 0)
                If diagSq < bestDiagSq Then bestDiagSq = diagSq : bestEnt = ent
            Next
            ' A winner that is already selected is left as is, so repeated clicks never duplicate
            ' an entry in _entities.
            If bestEnt IsNot Nothing AndAlso Not bestEnt.IsSelected Then
                bestEnt.IsSelected = True : _entities.Add(bestEnt)
            End If
        End Sub

        Private Sub WindowSelect(p1 As PointF, p2 As PointF)
            ' A left-to-right drag in world X sets crossing, which here requires the whole
            ' bounding box to lie inside the rectangle; a right-to-left drag accepts any box that
            ' overlaps it.
            Dim crossing = (p2.X > p1.X)
            Dim rx1 As Single = Math.Min(p1.X, p2.X), ry1 As Single = Math.Min(p1.Y, p2.Y)
            Dim rx2 As Single = Math.Max(p1.X, p2.X), ry2 As Single = Math.Max(p1.Y, p2.Y)
            Dim selRect As New RectangleF(rx1, ry1, rx2 - rx1, ry2 - ry1)
            For Each ent As EntityBase In Document.Entities
                If Not ent.IsVisible OrElse Not IsLayerVisible(ent.Layer) Then Continue For
                Dim bb = ent.GetBoundingBox() : If Not bb.HasValue Then Continue For
                Dim inside As Boolean = If(crossing, selRect.Contains(bb.Value), selRect.IntersectsWith(bb.Value))
                If inside AndAlso Not ent.IsSelected Then ent.IsSelected = True : _entities.Add(ent)
            Next
        End Sub


        Private Function IsLayerVisible(layerName As String) As Boolean
            Dim li As LayerInfo = Nothing
            If Document.Layers.TryGetValue(layerName, li) Then Return li.IsVisible
            ' A layer missing from the document's table counts as visible.
            Return True
        End Function

        ''' <summary>Entities being moved in state 2 are rendered by DrawPreview ghost.</summary>
        Public Overrides Function IsHandlingPreviewFor(ent As EntityBase) As Boolean
            ' Selected entities are drawn normally in states 0 and 1; only during state 2 does
            ' this report that the ghost stands in for them.
            Return _state = 2 AndAlso _entities.Contains(ent)
        End Function

        Private Sub ApplyMove(destPt As PointF)
            ' The delta runs from base to destination: base (100, 50) and destination (130, 20)
            ' give dx 30, dy -30, applied to every entity.
            Dim dx As Double = destPt.X - _basePt.X
            Dim dy As Double = destPt.Y - _basePt.Y
            ' A copy is iterated so counterparts can be appended while walking the selection. The
            ' Contains check keeps a counterpart that is itself selected from being moved twice.
            Dim toMove As New List(Of EntityBase)(_entities)
            For Each ent As EntityBase In _entities
                Dim buddy As BlockReference = TryCast(ent, BlockReference)
                If buddy IsNot Nothing Then
                    Dim c = Populate3DBlocksCommand.FindCounterpart(Document, buddy)
                    If c IsNot Nothing AndAlso Not toMove.Contains(c) Then toMove.Add(c)
                End If
            Next
            For Each ent As EntityBase In toMove
                ent.Move(dx, dy) : ent.IsSelected = False
            Next
            ' The entities changed in place: the version bump keeps this step's undo snapshot.
            Document.IsModified = True : Document.EntityListVersion += 1 : _canvas.InvalidateScene()
        End Sub

        Public Overrides Sub Cancel()
            ' Clears the selection flag this command set and repaints, then lets CommandBase
            ' handle the rest of the cancellation.
            For Each ent As EntityBase In _entities : ent.IsSelected = False : Next
            _entities.Clear() : _canvas.InvalidateScene() : MyBase.Cancel()
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            Select Case _state
                ' State 1 has no preview because the selection is fixed and no base point exists
                ' yet.
                Case 0 : If _dragging Then DrawSelectionRect(g, vp)
                Case 2 : DrawMoveGhost(g, vp) : DrawArrow(g, vp)
            End Select
        End Sub

        Private Sub DrawSelectionRect(g As Graphics, vp As Viewport)
            Dim s1 = vp.WorldToScreen(_dragStart), s2 = vp.WorldToScreen(_currentPt)
            Dim rect As New RectangleF(Math.Min(s1.X, s2.X), Math.Min(s1.Y, s2.Y),
                                       Math.Abs(s2.X - s1.X), Math.Abs(s2.Y - s1.Y))
            ' Colour and dash style follow the horizontal drag direction on screen. The rectangle
            ' is normalised with Min and Abs because the drag can run in any direction.
            If s2.X > s1.X Then
                Using b As New SolidBrush(Color.FromArgb(30, 0, 120, 255)) : g.FillRectangle(b, rect) : End Using
                Using p As New Pen(Color.DeepSkyBlue, 1) : g.DrawRectangle(p, rect.X, rect.Y, rect.Width, rect.Height) : End Using
            Else
                Using b As New SolidBrush(Color.FromArgb(30, 0, 200, 0)) : g.FillRectangle(b, rect) : End Using
                Using p As New Pen(Color.LimeGreen, 1) With {.DashStyle = DashStyle.Dash}
                    g.DrawRectangle(p, rect.X, rect.Y, rect.Width, rect.Height)
                End Using
            End If
        End Sub

        Private Sub DrawMoveGhost(g As Graphics, vp As Viewport)
            ' This is the same offset ApplyMove would use if the user clicked at the current
            ' point.
            Dim dx As Single = CSng(_currentPt.X - _basePt.X), dy As Single = CSng(_currentPt.Y - _basePt.Y)
            Using ghostPen As New Pen(Color.FromArgb(160, Color.LightBlue), 1) With {.DashStyle = DashStyle.Dash}
                For Each ent As EntityBase In _entities : DrawEntityGhost(g, vp, ent, dx, dy, ghostPen) : Next
            End Using
        End Sub

        Private Sub DrawArrow(g As Graphics, vp As Viewport)
            Dim baseP = vp.WorldToScreen(_basePt), currP = vp.WorldToScreen(_currentPt)
            Using pen As New Pen(Color.LightGreen, 1) With {.DashStyle = DashStyle.Dash}
                g.DrawLine(pen, baseP, currP)
            End Using
        End Sub

        Private Shared Sub DrawEntityGhost(g As Graphics, vp As Viewport,
                                            ent As EntityBase, dx As Single, dy As Single, pen As Pen)
            Select Case ent.EntityType()
                Case "LINE"
                    Dim e = CType(ent, LineEntity)
                    ' Each shape is offset in world coordinates before projection, so the ghost
                    ' matches the moved geometry rather than being shifted in pixels.
                    Dim s = vp.WorldToScreen(New PointF(CSng(e.StartPoint.X + dx), CSng(e.StartPoint.Y + dy)))
                    Dim ep = vp.WorldToScreen(New PointF(CSng(e.EndPoint.X + dx), CSng(e.EndPoint.Y + dy)))
                    g.DrawLine(pen, s, ep)
                Case "CIRCLE"
                    Dim e = CType(ent, CircleEntity)
                    Dim c = vp.WorldToScreen(New PointF(CSng(e.Center.X + dx), CSng(e.Center.Y + dy)))
                    Dim r = CSng(vp.WorldLenToScreen(e.Radius))
                    g.DrawEllipse(pen, c.X - r, c.Y - r, 2 * r, 2 * r)
                Case "ARC"
                    Dim e = CType(ent, ArcEntity)
                    Dim c = vp.WorldToScreen(New PointF(CSng(e.Center.X + dx), CSng(e.Center.Y + dy)))
                    Dim r = CSng(vp.WorldLenToScreen(e.Radius))
                    Dim sw = e.EndAngleDeg - e.StartAngleDeg
                    ' The sweep wraps to a positive span: start 300° and end 30° give -270 + 360 =
                    ' 90°, and equal angles give a full 360° circle. Angles are negated because
                    ' GDI+ measures them clockwise.
                    If sw <= 0 Then sw += 360
                    g.DrawArc(pen, c.X - r, c.Y - r, 2 * r, 2 * r, CSng(-e.StartAngleDeg), CSng(-sw))
                Case "LWPOLYLINE"
                    Dim poly = CType(ent, PolylineEntity)
                    ' DrawLines needs at least two points, so shorter polylines draw no ghost.
                    If poly.Vertices.Count < 2 Then Exit Select
                    Dim pts(poly.Vertices.Count - 1) As PointF
                    For k = 0 To poly.Vertices.Count - 1
                        Dim v = poly.Vertices(k)
                        pts(k) = vp.WorldToScreen(New PointF(CSng(v.X + dx), CSng(v.Y + dy)))
                    Next
                    g.DrawLines(pen, pts)
                    If poly.IsClosed Then g.DrawLine(pen, pts(pts.Length - 1), pts(0))
                Case "INSERT"
                    Dim e = CType(ent, BlockReference)
                    If e.Definition IsNot Nothing Then
                        Dim ip = New PointF(CSng(e.InsertionPoint.X + dx), CSng(e.InsertionPoint.Y + dy))
                        ' Drawing errors from a block definition are swallowed so that one failing
                        ' block cannot break the preview; entity types not listed here draw no
                        ' ghost.
                        Try
                            e.Definition.Draw(g, vp, ip, e.ScaleX, e.ScaleY, e.RotationDeg,
                                              False, e.InsertionZ, False, False)
                        Catch
                        End Try
                    End If
            End Select
        End Sub

    End Class

End Namespace
