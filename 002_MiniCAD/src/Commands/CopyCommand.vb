Option Strict On
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace MiniCAD.Commands
' =============================================================================
'  CopyCommand — Replica oggetti con selezione preventiva, drag finestra e
'                 step interattivi.
'  • Clic su oggetto  = aggancia col mouse  |  CTRL+clic = più oggetti
'  • Drag finestra = seleziona le entità contenute (L→R) o toccate (R→L)
'  • Stato "_dragging": distingue click da drag con soglia in pixel schermo
'  • Stato 1         = selezione completata   → clic per punto base
'  • Stato 2         = ha punto base           → clic per punto di destinazione
'  • ESC in qualsiasi momento                  → annulla
' =============================================================================
Public Class CopyCommand
    Inherits CommandBase

    ' ── Macchina a stati (0=selezione, 1=base, 2=destinazione)
    Private _state As Integer = 0
    Private _basePt As PointF
    Private _currentPt As PointF
    Private _entities As New List(Of EntityBase)

    ' ── Stato per drag-selection (renderizzato SOLO in stato 0)
    Private _dragStart As PointF
    Private _dragging As Boolean = False

    Public Sub New(ByVal canvas As DrawingCanvas)
        MyBase.New(canvas)
    End Sub

    Public Overrides Sub Activate()
        MyBase.Activate()
        ' Reset on every activation, so a reused instance starts with no leftover selection or
        ' pending drag.
        _state = 0
        _entities.Clear()
        _dragging = False
        SetPrompt("COPIA – Clic per agganciare un oggetto, oppure CTRL+clic per selezionarne più di uno, poi tasto destro per confermare")
    End Sub

    ' ── Input ────────────────────────────────────────────────
    Public Overrides Sub OnMouseDown(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
        Select Case _state
            Case 0   ' ATTESA selezione
                If e.Button = MouseButtons.Left Then
                    ' Inizio potenziale drag — la selezione viene decisa al MouseUp
                    ' (distanza < soglia pixel = click, altrimenti drag-box)
                    _dragStart = worldPt
                    _currentPt = worldPt
                    _dragging = True

                ElseIf e.Button = MouseButtons.Right Then
                    ' Right-click with an empty selection ends the command instead of asking for a
                    ' base point.
                    If _entities.Count = 0 Then
                        Cancel()
                    Else
                        _state = 1
                        SetPrompt("COPIA – Specificare il punto base")
                    End If
                End If
            Case 1
                If e.Button = MouseButtons.Left Then
                    ' Secondo clic = punto BASE. Le entità restano selezionate e
                    ' l'anteprima parte subito (stato 2 + OnMouseMove fa Invalidate).
                    _basePt = worldPt
                    _currentPt = worldPt
                    _state = 2
                    SetPrompt("COPIA – Specificare il punto di arrivo")
                End If
            Case 2
                If e.Button = MouseButtons.Left Then
                    ' Terzo clic = punto DESTINAZIONE. Esegue SUBITO la copia e
                    ' termina il comando.
                    ApplyCopy(worldPt)
                    ' The copy is applied before the command finishes, so the new entities exist
                    ' once it ends.
                    Finish()
                End If
        End Select
    End Sub

    Public Overrides Sub OnMouseMove(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
        _currentPt = worldPt
        ' Aggiorna anteprima solo nei casi in cui il disegno reagisce al mouse:
        '  - stato 0 con drag in corso (rettangolo selezione)
        '  - stato 2 (anteprima copia spostandosi verso la destinazione)
        ' Negli altri stati il preview è statico, niente Invalidate per evitare repaint inutili.
        If _state = 0 AndAlso _dragging Then
            _canvas.Invalidate()
        End If
        If _state = 2 Then _canvas.Invalidate()
    End Sub

    Public Overrides Sub OnMouseUp(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
        ' Fine drag — click veloce vs drag finestra
        If _state = 0 AndAlso e.Button = MouseButtons.Left AndAlso _dragging Then
            _dragging = False
            ' The 5-pixel click threshold is converted to world units, so it stays 5 pixels at any
            ' zoom. Both axes must stay under it to count as a click; 4 px in X and 6 px in Y is a
            ' drag.
            Dim tol = Viewport.ScreenLenToWorld(5.0)

            Dim dx = Math.Abs(worldPt.X - _dragStart.X)
            Dim dy = Math.Abs(worldPt.Y - _dragStart.Y)

            If dx < tol AndAlso dy < tol Then
                ' Soglia pixel non superata → CLICK singolo su entità
                Dim ctrlHeld = (Control.ModifierKeys And Keys.Control) = Keys.Control
                Dim countBefore = _entities.Count

                ' Prima verifica snap (entità catturata dall'engine)
                Dim snapEnt = _canvas.SnappedEntity
                ' A visible snapped entity takes priority; the nearest-hit search runs only when
                ' there is none.
                If snapEnt IsNot Nothing AndAlso snapEnt.IsVisible Then
                    ' Checking IsSelected keeps an entity from being added twice to _entities,
                    ' which would make a second copy of it.
                    If Not snapEnt.IsSelected Then
                        snapEnt.IsSelected = True
                        _entities.Add(snapEnt)
                    End If
                Else
                    PickNearest(worldPt, tol)
                End If

                ' Check se è stata aggiunta almeno un'entità alla selezione
                Dim anySelected = _entities.Count > countBefore

                ' Ctrl always keeps state 0, even when nothing was hit, so the user can keep
                ' adding until right-click.
                If ctrlHeld Then
                    ' Ctrl: SEMPRE rimani in attesa (anche se niente toccato)
                    SetPrompt($"COPIA – {_entities.Count} oggetti selezionati. " &
                              "CTRL+clic per aggiungere altri, poi tasto destro per confermare")
                    _canvas.Invalidate()
                ElseIf anySelected AndAlso countBefore = 0 Then
                    ' Senza Ctrl + niente selezionato in precedenza:
                    ' 1° clic = entrambe le cose (selezione + punto base)
                    ' Le entità restano selezionate e il preview parte
                    ' dalla posizione corrente del mouse.
                    _basePt = worldPt
                    _currentPt = worldPt
                    _state = 2
                    SetPrompt("COPIA – Muovere il mouse, clic sx = duplica  [Esc=annulla]")
                End If
            Else
                ' Soglia superata → DRAG FINESTRA
                WindowSelect(_dragStart, worldPt)
            End If

            _canvas.InvalidateScene()  ' Forza ri-render così le entità selezionate
        End If
    End Sub

    Public Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then Cancel()
    End Sub

    ' ── Selezione ────────────────────────────────────────────
    Private Sub PickNearest(ByVal worldPt As PointF, ByVal tolerance As Double)
        Dim best As EntityBase = Nothing
        Dim bestArea As Double = Double.MaxValue

        For Each ent In Document.Entities
            If ent.IsVisible AndAlso IsLayerVisible(ent.Layer) AndAlso ent.HitTest(worldPt, tolerance) Then
                Dim bb = ent.GetBoundingBox()
                ' Smallest bounding-box area wins, so a small entity lying over a large one is
                ' picked first. An entity with no bounding box counts as area 0 and beats any box.
                ' The test is strict, so on a tie the first entity in document order stays.
                Dim area As Double = If(bb.HasValue, CDbl(bb.Value.Width) * bb.Value.Height, 0)
                If area < bestArea Then
                    bestArea = area
                    best = ent
                End If
            End If
        Next

        If best IsNot Nothing AndAlso Not best.IsSelected Then
            best.IsSelected = True
            _entities.Add(best)
        End If
    End Sub

    Private Sub WindowSelect(ByVal p1 As PointF, ByVal p2 As PointF)
        ' Equal X counts as right-to-left, so a purely vertical drag uses crossing mode.
        ' Left-to-right needs the whole box inside the window; right-to-left needs it only to
        ' touch.
        Dim leftToRight = (p2.X > p1.X)
        Dim xMin As Single = Math.Min(p1.X, p2.X)
        Dim yMin As Single = Math.Min(p1.Y, p2.Y)
        Dim xMax As Single = Math.Max(p1.X, p2.X)
        Dim yMax As Single = Math.Max(p1.Y, p2.Y)
        Dim wRect As New RectangleF(xMin, yMin, xMax - xMin, yMax - yMin)

        For Each ent In Document.Entities
            If ent.IsVisible AndAlso IsLayerVisible(ent.Layer) Then
                Dim bb = ent.GetBoundingBox()
                If bb.HasValue Then
                    Dim selected As Boolean
                    If leftToRight Then
                        selected = wRect.Contains(bb.Value)
                    Else
                        selected = wRect.IntersectsWith(bb.Value)
                    End If
                    If selected AndAlso Not ent.IsSelected Then
                        ent.IsSelected = True
                        _entities.Add(ent)
                    End If
                End If
            End If
        Next
    End Sub

    Private Function IsLayerVisible(ByVal layerName As String) As Boolean
        Dim li As LayerInfo = Nothing
        ' A layer that is not in the table counts as visible.
        If Document.Layers.TryGetValue(layerName, li) Then Return li.IsVisible
        Return True
    End Function

    ' ── Nessuna anteprima interna — il canvas disegna le entità normalmente ──
    ' COPY gestisce tutto via selezione (chiaro) + drag rettangolo + step.
    Public Overrides Function IsHandlingPreviewFor(ByVal ent As EntityBase) As Boolean
        ' False means the canvas draws the selected originals itself; this command adds only the
        ' ghosts and the arrow.
        Return False
    End Function

    ' ── Deposita le copie alla destinazione ─────────────────
    Private Sub ApplyCopy(ByVal destPt As PointF)
        ' Offset from base to destination, e.g. base (10,5) and destination (15,2) give dx=5,
        ' dy=-3.
        Dim dx As Double = destPt.X - _basePt.X
        Dim dy As Double = destPt.Y - _basePt.Y

        For Each ent In _entities
            ' Each original is deselected as it is copied; _entities itself is not cleared here.
            ent.IsSelected = False
            Dim copy = ent.Clone()
            copy.Handle = ""
            copy.Move(dx, dy)
            Document.AddEntity(copy)
        Next
        _canvas.InvalidateScene()
    End Sub

    Public Overrides Sub Cancel()
        ' Selection flags are cleared before the base Cancel runs, so no entity stays highlighted
        ' after Esc.
        For Each ent In _entities
            ent.IsSelected = False
        Next
        _entities.Clear()
        _canvas.InvalidateScene()
        MyBase.Cancel()
    End Sub

    ' ── Anteprima ────────────────────────────────────────────
    Public Overrides Sub DrawPreview(ByVal g As Graphics, ByVal vp As Viewport)
        Select Case _state
            Case 0  ' Attesa: mostra rettangolo di selezione durante il drag
                If _dragging Then DrawSelectionRect(g, vp)
            Case 2  ' Anteprima copia + freccia
                DrawCopyGhost(g, vp)
                DrawArrow(g, vp)
        End Select
    End Sub

    Private Sub DrawSelectionRect(ByVal g As Graphics, ByVal vp As Viewport)
        Dim s1 As PointF = vp.WorldToScreen(_dragStart)
        Dim s2 As PointF = vp.WorldToScreen(_currentPt)

        Dim rect As New RectangleF(Math.Min(s1.X, s2.X), Math.Min(s1.Y, s2.Y),
                                   Math.Abs(s2.X - s1.X), Math.Abs(s2.Y - s1.Y))

        ' Colors follow the same direction rule as WindowSelect: blue solid for containment, green
        ' dashed for crossing.
        Dim leftToRight = (s2.X > s1.X)
        If leftToRight Then
            Using b As New SolidBrush(Color.FromArgb(30, 0, 120, 255))
                g.FillRectangle(b, rect)
            End Using
            Using p As New Pen(Color.DeepSkyBlue, 1.0F)
                g.DrawRectangle(p, rect.X, rect.Y, rect.Width, rect.Height)
            End Using
        Else
            Using b As New SolidBrush(Color.FromArgb(30, 0, 200, 0))
                g.FillRectangle(b, rect)
            End Using
            Using p As New Pen(Color.LimeGreen, 1.0F)
                p.DashStyle = DashStyle.Dash
                g.DrawRectangle(p, rect.X, rect.Y, rect.Width, rect.Height)
            End Using
        End If
    End Sub

    Private Sub DrawCopyGhost(ByVal g As Graphics, ByVal vp As Viewport)
        ' Same offset as ApplyCopy but in Single, so the ghost lines up with where the copies
        ' land.
        Dim dx As Single = CSng(_currentPt.X - _basePt.X)
        Dim dy As Single = CSng(_currentPt.Y - _basePt.Y)

        Using pen As New Pen(Color.FromArgb(160, Color.LightGreen), 1.0F)
            pen.DashStyle = DashStyle.Dash
            For Each ent In _entities
                DrawEntityGhost(g, vp, ent, dx, dy, pen)
            Next
        End Using
    End Sub

    Private Sub DrawArrow(ByVal g As Graphics, ByVal vp As Viewport)
        Dim s1 As PointF = vp.WorldToScreen(_basePt)
        Dim s2 As PointF = vp.WorldToScreen(_currentPt)
        Using p As New Pen(Color.LightGreen, 1.0F)
            p.DashStyle = DashStyle.Dash
            g.DrawLine(p, s1, s2)
        End Using
    End Sub

    Private Shared Sub DrawEntityGhost(ByVal g As Graphics, ByVal vp As Viewport, ByVal ent As EntityBase, ByVal dx As Single, ByVal dy As Single, ByVal pen As Pen)
        Select Case ent.EntityType()
            Case "LINE"
                Dim ln As LineEntity = DirectCast(ent, LineEntity)
                Dim s1 As PointF = vp.WorldToScreen(New PointF(ln.StartPoint.X + dx, ln.StartPoint.Y + dy))
                Dim s2 As PointF = vp.WorldToScreen(New PointF(ln.EndPoint.X + dx, ln.EndPoint.Y + dy))
                g.DrawLine(pen, s1, s2)

            Case "CIRCLE"
                Dim circ As CircleEntity = DirectCast(ent, CircleEntity)
                Dim sc As PointF = vp.WorldToScreen(New PointF(circ.Center.X + dx, circ.Center.Y + dy))
                Dim sr As Single = CSng(vp.WorldLenToScreen(circ.Radius))
                ' DrawEllipse takes a bounding box, so its top-left corner is the center minus the
                ' radius.
                g.DrawEllipse(pen, sc.X - sr, sc.Y - sr, 2 * sr, 2 * sr)

            Case "ARC"
                Dim arc As ArcEntity = DirectCast(ent, ArcEntity)
                Dim sc As PointF = vp.WorldToScreen(New PointF(arc.Center.X + dx, arc.Center.Y + dy))
                Dim sr As Single = CSng(vp.WorldLenToScreen(arc.Radius))
                ' Sweep wraps across 0°: start 350 and end 10 gives -340, then 20. Equal angles
                ' give 360, a full circle.
                Dim sweep As Double = arc.EndAngleDeg - arc.StartAngleDeg
                If sweep <= 0 Then sweep += 360
                ' GDI+ measures arc angles clockwise, so both angles are negated to draw the
                ' stored counterclockwise arc.
                g.DrawArc(pen, sc.X - sr, sc.Y - sr, 2 * sr, 2 * sr,
                          CSng(-arc.StartAngleDeg), CSng(-sweep))

            Case "LWPOLYLINE"
                Dim pl As PolylineEntity = DirectCast(ent, PolylineEntity)
                ' DrawLines needs at least two points, so shorter polylines draw no ghost.
                If pl.Vertices.Count < 2 Then Exit Sub
                Dim pts(pl.Vertices.Count - 1) As PointF
                For i As Integer = 0 To pl.Vertices.Count - 1
                    pts(i) = vp.WorldToScreen(New PointF(pl.Vertices(i).X + dx, pl.Vertices(i).Y + dy))
                Next
                g.DrawLines(pen, pts)
                ' The closing segment from the last vertex back to the first is not in the vertex
                ' list.
                If pl.IsClosed Then g.DrawLine(pen, pts(pts.Length - 1), pts(0))

            Case "INSERT"
                Dim br As BlockReference = DirectCast(ent, BlockReference)
                If br.Definition Is Nothing Then Exit Sub
                Dim pos As New PointF(CSng(br.InsertionPoint.X + dx), CSng(br.InsertionPoint.Y + dy))
                ' If a block fails to draw, only its ghost is left out and the rest of the preview
                ' still renders.
                Try
                    br.Definition.Draw(g, vp, pos, br.ScaleX, br.ScaleY, br.RotationDeg,
                                       False, br.InsertionZ, False, False)
                Catch
                End Try
        End Select
    End Sub
End Class
End Namespace
