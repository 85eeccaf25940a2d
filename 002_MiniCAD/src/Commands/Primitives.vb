' Implements two interactive editing commands as mouse-and-keyboard state machines on top of
' CommandBase. StretchCommand picks the smallest entity under the cursor and shows its grip
' points. It lets the user drag one grip at a time, drawing a changed clone until a click commits
' the edit through ApplyGripEdit. ScaleCommand collects entities by click or rubber-band window
' and takes a base point, then scales the selection and any block counterparts. Its factor comes
' from the cursor's distance compared with the farthest corner of the selection bounds, or from a
' typed number. Both commands commit by setting IsModified and incrementing EntityListVersion, and
' both keep IsSelected on entities in step with their own selection, clearing it on Cancel.
Imports System.Drawing.Drawing2D
Imports MiniCAD.Entities
Imports MiniCAD.Drawing

Namespace MiniCAD.Commands

    ''' <summary>
    ''' STIRA - Stretch entity vertices/control points like AutoCAD.
    ''' Step 1: user clicks on an entity to show its grips.
    ''' Step 2: user clicks on a grip, moves the mouse and clicks again
    '''         to specify the new position.
    ''' Step 3: the user can select another grip and drag it again, click on
    '''         another entity to switch to it, or press right-click / ESC to finish.
    ''' </summary>
    Public Class StretchCommand
        Inherits CommandBase

        ''' <summary>
        ''' State moves from 0 to 1 on a successful entity pick, from 1 to 2 on a grip hit, and from
        ''' 2 back to 1 on commit or right-click; Cancel and a click on empty space return it to 0.
        ''' </summary>
        Private _state As Integer = 0                 ' 0=waiting for entity, 1=entity selected, 2=dragging grip
        Private _entity As EntityBase = Nothing
        ''' <summary>
        ''' Grips of _entity as last read from GetGripPoints; replaced after each committed edit so
        ''' hit tests use the moved positions.
        ''' </summary>
        Private _grips As List(Of GripPoint)
        ''' <summary>
        ''' Grip chosen in state 1; it is the edit target for ApplyGripEdit and is matched by Kind
        ''' and Index when drawing.
        ''' </summary>
        Private _activeGrip As GripPoint
        ''' <summary>
        ''' Last cursor position in world coordinates, updated on every mouse move; used as the
        ''' ghost target and as the location of the orange grip.
        ''' </summary>
        Private _currentPt As PointF

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
            _grips = New List(Of GripPoint)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            _entity = Nothing
            _grips.Clear()
            SetPrompt("STIRA – Clic su un oggetto per mostrarne i punti modificabili")
        End Sub

        ''' <summary>
        ''' True only while a grip is being dragged and only for the entity being stretched; in
        ''' states 0 and 1 it reports false even for the selected entity.
        ''' </summary>
        Public Overrides Function IsHandlingPreviewFor(ent As EntityBase) As Boolean
            Return _state = 2 AndAlso ent Is _entity
        End Function

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            Select Case _state
                Case 0 ' Selecting an entity
                    If e.Button = MouseButtons.Left Then
                        TrySelectEntityAt(worldPt)
                    ElseIf e.Button = MouseButtons.Right Then
                        Cancel()
                    End If

                Case 1 ' Entity selected -> wait for a grip click (always by hit test)
                    If e.Button = MouseButtons.Left Then
                        ' Grip pick tolerance is 7 screen units, wider than the 3.5-unit half-size
                        ' of the squares drawn by DrawGripSquare, so a click near a square still
                        ' hits it.
                        Dim tolerance As Double = Viewport.ScreenLenToWorld(7)
                        Dim g As GripPoint = Nothing
                        ' The nearest grip wins when several lie inside the tolerance; a miss
                        ' falls through to a fresh entity pick, which may switch entities or clear
                        ' the selection.
                        If TryFindNearestGrip(worldPt, tolerance, g) Then
                            _activeGrip = g
                            _currentPt = worldPt
                            _state = 2
                            SetPrompt("STIRA – Muovere il mouse, clic sx = conferma  [clic destro/Esc=annulla]")
                        Else
                            ' No grip under click: deselect current entity and attempt
                            ' to select the entity under the click instead
                            TrySelectEntityAt(worldPt)
                        End If
                    ElseIf e.Button = MouseButtons.Right Then
                        ' End of command
                        Finish()
                    End If

                Case 2 ' Stretching a grip
                    If e.Button = MouseButtons.Left Then
                        ' The document entity is edited only here; during the drag only a clone
                        ' was changed, in DrawGhost.
                        _entity.ApplyGripEdit(_activeGrip, worldPt)
                        Document.IsModified = True
                        ' Changed in place: the version bump keeps this step's undo snapshot.
                        Document.EntityListVersion += 1
                        ' Grip positions come from the edited geometry, so keeping the old list
                        ' would leave hit tests on stale locations.
                        _grips = _entity.GetGripPoints()   ' refresh grip list
                        _state = 1
                        SetPrompt("STIRA – Clic su un altro quadratino per continuare, clic destro/Esc per terminare, clic su un altro oggetto per cambiarlo")
                        ' InvalidateScene follows every change to entities or their selection in
                        ' this file, while cursor-only updates use Invalidate.
                        _canvas.InvalidateScene()
                    ElseIf e.Button = MouseButtons.Right Then
                        ' Cancel current grip drag; entity stays selected
                        _state = 1
                        SetPrompt("STIRA – Clic su un quadratino per stirare, clic destro/Esc per terminare")
                        ' No entity changed, so the lighter Invalidate used for preview redraws is
                        ' enough to drop the ghost.
                        _canvas.Invalidate()
                    End If
            End Select
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            ' The cursor is tracked in every state, but a repaint is requested only while
            ' dragging, the only state whose preview follows the cursor.
            _currentPt = worldPt
            If _state = 2 Then _canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            ' Grip confirmation is handled on MouseDown.
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            ' Escape cancels from any state; mid-drag this discards both the drag and the
            ' selection.
            If e.KeyCode = Keys.Escape Then Cancel()
        End Sub

        ' ── Helpers ───────────────────────────────────────────────

        Private Sub TrySelectEntityAt(worldPt As PointF)
            ' Picks the entity to stretch. It looks at visible entities on visible layers that
            ' pass HitTest within 5 screen units, and the smallest bounding-box area wins, so a
            ' small entity inside a large one stays pickable. An entity with no bounding box
            ' counts as area 0 and beats any boxed one; on equal areas the first in document order
            ' is kept.
            Dim tolerance As Double = Viewport.ScreenLenToWorld(5)
            Dim found As EntityBase = Nothing
            Dim smallestArea As Double = Double.MaxValue

            For Each ent As EntityBase In Document.Entities
                If ent.IsVisible AndAlso IsLayerVisible(ent.Layer) AndAlso ent.HitTest(worldPt, tolerance) Then
                    Dim rc = ent.GetBoundingBox()
                    Dim area As Double = If(rc.HasValue, CDbl(rc.Value.Width) * CDbl(rc.Value.Height), 0.0)
                    If area < smallestArea Then
                        smallestArea = area
                        found = ent
                    End If
                End If
            Next

            ' Clicking empty space clears any current selection and returns to picking.
            If found Is Nothing Then
                DeselectEntity()
                _state = 0
                SetPrompt("STIRA – Clic su un oggetto per mostrarne i punti modificabili")
                Return
            End If

            Dim grips = found.GetGripPoints()
            ' An entity with no grips leaves the current selection, grips and state as they were;
            ' only the prompt changes.
            If grips.Count = 0 Then
                SetPrompt("STIRA – Questo tipo di oggetto non supporta lo stiramento, scegliere un altro oggetto (linea, polilinea, rettangolo, muro, cerchio o arco)")
                Return
            End If

            ' The previous entity is deselected before the new one is flagged, so this command
            ' keeps IsSelected on at most one entity.
            DeselectEntity()
            _entity = found
            _entity.IsSelected = True
            _grips = grips
            _state = 1
            SetPrompt("STIRA – Clic su un quadratino per stirare, clic destro/Esc per terminare")
            _canvas.InvalidateScene()
        End Sub

        ''' <summary>
        ''' Returns True and sets found to the closest grip within tolerance; on a miss, found keeps
        ''' the value the caller passed in. Distances are Euclidean in world units, and strict
        ''' less-than keeps the first grip on ties.
        ''' </summary>
        Private Function TryFindNearestGrip(worldPt As PointF, tolerance As Double, ByRef found As GripPoint) As Boolean
            Dim bestDist As Double = Double.MaxValue
            Dim result = False
            For Each g As GripPoint In _grips
                Dim d As Double = Math.Sqrt((worldPt.X - g.Position.X) ^ 2 + (worldPt.Y - g.Position.Y) ^ 2)
                If d <= tolerance AndAlso d < bestDist Then
                    bestDist = d
                    found = g
                    result = True
                End If
            Next
            Return result
        End Function

        Private Sub DeselectEntity()
            If _entity IsNot Nothing Then _entity.IsSelected = False
            _entity = Nothing
            _grips.Clear()
        End Sub

        ''' <summary>
        ''' A layer name missing from Document.Layers is treated as visible, so entities on unknown
        ''' layers stay selectable.
        ''' </summary>
        Private Function IsLayerVisible(layerName As String) As Boolean
            Dim layer As LayerInfo = Nothing
            If Document.Layers.TryGetValue(layerName, layer) Then Return layer.IsVisible
            Return True
        End Function

        Public Overrides Sub Cancel()
            DeselectEntity()
            _state = 0
            _canvas.InvalidateScene()
            MyBase.Cancel()
        End Sub

        ''' <summary>
        ''' Draw order matters: the ghost goes first, the blue grips on top of it, and the active
        ''' grip last, in orange at the cursor, so nothing covers it.
        ''' </summary>
        Public Overrides Sub DrawPreview(g As System.Drawing.Graphics, vp As Viewport)
            If _entity Is Nothing Then Return
            If _state = 2 Then DrawGhost(g, vp)
            ' Draw square grips on top of the entity rubber band
            For Each gp As GripPoint In _grips
                ' The active grip is recognised by Kind and Index rather than by reference, so it
                ' is skipped at its old position and redrawn at the cursor instead.
                If _state = 2 AndAlso gp.Kind = _activeGrip.Kind AndAlso gp.Index = _activeGrip.Index Then Continue For
                DrawGripSquare(g, vp.WorldToScreen(gp.Position), System.Drawing.Color.Blue)
            Next
            If _state = 2 Then DrawGripSquare(g, vp.WorldToScreen(_currentPt), System.Drawing.Color.Orange)
        End Sub

        ''' <summary>
        ''' Draws a 7x7 filled square centred on the screen point (offset 3.5 each way), with a
        ''' white 1-pixel outline.
        ''' </summary>
        Private Shared Sub DrawGripSquare(g As System.Drawing.Graphics, screenPt As PointF, fillColor As System.Drawing.Color)
            Using brush As New SolidBrush(fillColor)
                g.FillRectangle(brush, screenPt.X - 3.5F, screenPt.Y - 3.5F, 7.0F, 7.0F)
            End Using
            Using pen As New Pen(System.Drawing.Color.White, 1)
                g.DrawRectangle(pen, screenPt.X - 3.5F, screenPt.Y - 3.5F, 7.0F, 7.0F)
            End Using
        End Sub

        Private Sub DrawGhost(g As System.Drawing.Graphics, vp As Viewport)
            ' A clone takes the trial edit so the document entity stays unchanged until the
            ' confirming click; a new clone is made on every repaint.
            Dim ghost = _entity.Clone()
            ghost.ApplyGripEdit(_activeGrip, _currentPt)
            ghost.IsSelected = False
            ' The selection flag is cleared and a semi-transparent light-blue colour is set, so
            ' the ghost is drawn differently from the original.
            ghost.EntityColor = System.Drawing.Color.FromArgb(210, 130, 200, 255)
            ghost.Draw(g, vp)
        End Sub

    End Class

    ''' <summary>
    ''' SCALA - Scale one or more entities like AutoCAD.
    ''' Step 1: user clicks (and drags) to select entities:
    '''         - single click = pick nearest entity under cursor
    '''         - click + drag = rubber-band window selection
    '''         - CTRL + click = add another entity
    '''         - Right-click when done.
    ''' Step 2: user clicks to set the base point (scale pivot).
    ''' Step 3: move mouse -> live scale preview. The factor is proportional
    '''         to the distance from the base point: being positioned exactly
    '''         on the original boundary gives factor 1, twice as far = 2x.
    ''' Step 4: user may type a scale factor (e.g. 0.5) and press Enter or click
    '''         to confirm, or just click to apply at the preview scale.
    ''' </summary>
    Public Class ScaleCommand
        Inherits CommandBase

        ''' <summary>
        ''' Moves from 0 to 1 on a right-click with a non-empty selection and from 1 to 2 on the
        ''' base-point click, then ends through Finish or Cancel; a right-click with nothing
        ''' selected cancels.
        ''' </summary>
        Private _state As Integer = 0            ' 0=selecting, 1=waiting for base point, 2=scale factor
        Private _basePt As PointF
        Private _currentPt As PointF
        ''' <summary>
        ''' Divisor used by CurrentFactor, set by ComputeReferenceDistance when the base point is
        ''' chosen; the default of 1.0 applies only before that.
        ''' </summary>
        Private _refDistance As Double = 1.0     ' base->cursor distance when entity bounds == original size
        ''' <summary>
        ''' Holds only digits and dots, because commas are converted as they are typed; parsed with
        ''' the invariant culture on Enter.
        ''' </summary>
        Private _typedText As String = ""        ' Scale factor typed by the user
        ''' <summary>
        ''' Entities this command has flagged IsSelected; each is added only if it was not already
        ''' selected, which keeps duplicates out.
        ''' </summary>
        Private _entities As List(Of EntityBase) = New List(Of EntityBase)()

        ' Drag support for rubber-band rectangle selection
        Private _dragStart As PointF
        ''' <summary>
        ''' True between a left press and its release in state 0; drives both the
        ''' selection-rectangle preview and the click-versus-drag decision in OnMouseUp.
        ''' </summary>
        Private _dragging As Boolean = False

        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            _entities.Clear()
            _dragging = False
            SetPrompt("SCALA – Clic per selezionare uno o più oggetti (CTRL+clic per aggiungerne altri), poi tasto destro per confermare")
        End Sub

        ''' <summary>
        ''' True only in state 2, the only state in which OnKeyPress accepts characters.
        ''' </summary>
        Public Overrides Function WantsRawKeyPress() As Boolean
            Return _state = 2
        End Function

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            Select Case _state
                Case 0 ' Selecting entities
                    If e.Button = MouseButtons.Left Then
                        ' Selection happens on release, not here: the press only records the drag
                        ' start so OnMouseUp can tell a click from a window drag.
                        _dragStart = worldPt
                        _currentPt = worldPt
                        _dragging = True
                    ElseIf e.Button = MouseButtons.Right Then
                        ' Right-click confirms the selection; with nothing selected it abandons
                        ' the command instead.
                        If _entities.Count = 0 Then
                            Cancel()
                        Else
                            _state = 1
                            SetPrompt("SCALA – Specificare il punto base")
                        End If
                    End If

                Case 1 ' Waiting for base point
                    If e.Button = MouseButtons.Left Then
                        _basePt = worldPt
                        _currentPt = worldPt
                        ' The reference distance is fixed once per base point, so later cursor
                        ' moves change only the numerator of CurrentFactor.
                        _refDistance = ComputeReferenceDistance()
                        _typedText = ""
                        _state = 2
                        SetPrompt("SCALA – Muovere il mouse per scalare (portare il cursore sul bordo originale = fattore 1), oppure digitare un fattore (es. 0,5 = 50%) e premere Invio  [Esc=annulla]")
                    End If

                Case 2 ' Waiting for scale factor
                    If e.Button = MouseButtons.Left Then
                        ' A click uses the cursor-derived factor, while typed text is applied only
                        ' through Enter. A zero factor (cursor exactly on the base point) is
                        ' rejected and the command stays in state 2.
                        Dim factor As Double = CurrentFactor()
                        If factor > 0 Then
                            ApplyScale(factor)
                            Finish()
                        Else
                            SetPrompt("SCALA – Fattore non valido: digitare un numero maggiore di zero")
                        End If
                    End If
            End Select
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            _currentPt = worldPt
            ' Repaints only while a selection rectangle is being dragged or while the scale
            ' preview follows the cursor.
            If _state = 0 AndAlso _dragging Then _canvas.Invalidate()
            If _state = 2 Then _canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            ' Only a left release that ends a drag begun in state 0 is processed; other releases
            ' are ignored.
            If _state <> 0 Then Return
            If e.Button <> MouseButtons.Left OrElse Not _dragging Then Return

            _dragging = False
            Dim tol As Double = Viewport.ScreenLenToWorld(5)
            Dim dx = Math.Abs(worldPt.X - _dragStart.X)
            Dim dy = Math.Abs(worldPt.Y - _dragStart.Y)

            ' Movement below 5 screen units on both axes counts as a click. Example: with tol
            ' equal to 0.5 world units, a release 0.3 right and 0.4 down of the press is a click,
            ' but 0.6 right is a drag.
            If dx < tol AndAlso dy < tol Then
                ' Small movement -> treat as click: use snapped entity if available,
                ' otherwise fall back to nearest entity under cursor
                Dim snapped = _canvas.SnappedEntity
                ' The canvas's snapped entity takes priority over hit testing; when it is absent
                ' or hidden, PickNearest applies the same smallest-area rule as StretchCommand.
                If snapped IsNot Nothing AndAlso snapped.IsVisible Then
                    ' Clicks only add: an entity that is already selected is neither removed nor
                    ' added twice.
                    If Not snapped.IsSelected Then
                        snapped.IsSelected = True
                        _entities.Add(snapped)
                    End If
                Else
                    PickNearest(worldPt, tol)
                End If
                SetPrompt($"SCALA – {_entities.Count} oggetti selezionati. CTRL+clic per aggiungere altri, poi tasto destro per confermare")
            Else
                ' Drag -> rubber-band window selection
                WindowSelect(_dragStart, worldPt)
            End If
            _canvas.InvalidateScene()
        End Sub

        ''' <summary>
        ''' Escape cancels in any state. In state 2, Backspace and Enter are marked Handled and
        ''' SuppressKeyPress, so they raise no key-press character.
        ''' </summary>
        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                Cancel()
                Return
            End If

            If _state = 2 Then
                If e.KeyCode = Keys.Back Then
                    ' Backspace on empty text is still consumed but changes nothing.
                    If _typedText.Length > 0 Then
                        _typedText = _typedText.Substring(0, _typedText.Length - 1)
                        ShowTypedPrompt()
                    End If
                    e.Handled = True
                    e.SuppressKeyPress = True
                ElseIf e.KeyCode = Keys.Return Then
                    ' Enter with no text is swallowed without effect. Example: typing 0,5 stores
                    ' 0.5, which parses to factor 0.5 and halves the selection about the base
                    ' point. Text such as 1.2.3, or a zero, fails the check, is cleared, and the
                    ' command stays in state 2.
                    If _typedText.Length > 0 Then
                        Dim factor As Double
                        If Double.TryParse(_typedText, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, factor) AndAlso factor > 0 Then
                            ApplyScale(factor)
                            Finish()
                        Else
                            _typedText = ""
                            SetPrompt("SCALA – Fattore non valido: digitare un numero maggiore di zero")
                        End If
                    End If
                    e.Handled = True
                    e.SuppressKeyPress = True
                End If
            End If
        End Sub

        Public Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            If _state <> 2 Then Return
            Dim c As Char = e.KeyChar
            ' Only digits, dots and commas are accepted; commas become dots so either decimal
            ' separator parses under the invariant culture. Other characters are left unhandled.
            If Char.IsDigit(c) OrElse c = "."c OrElse c = ","c Then
                _typedText &= If(c = ","c, "."c, c)
                ShowTypedPrompt()
                e.Handled = True
            End If
        End Sub

        Private Sub ShowTypedPrompt()
            SetPrompt($"SCALA – Fattore: {_typedText}_  [Invio=conferma, Backspace=correggi, Esc=annulla]")
        End Sub

        ''' <summary>
        ''' Uses the same smallest-bounding-box rule as StretchCommand's picker; the winner is added
        ''' only if not already selected, so a click on a selected entity changes nothing.
        ''' </summary>
        Private Sub PickNearest(worldPt As PointF, tolerance As Double)
            Dim found As EntityBase = Nothing
            Dim smallest As Double = Double.MaxValue
            For Each ent As EntityBase In Document.Entities
                If ent.IsVisible AndAlso IsLayerVisible(ent.Layer) AndAlso ent.HitTest(worldPt, tolerance) Then
                    Dim rc = ent.GetBoundingBox()
                    Dim area As Double = If(rc.HasValue, CDbl(rc.Value.Width) * CDbl(rc.Value.Height), 0.0)
                    If area < smallest Then smallest = area : found = ent
                End If
            Next
            If found IsNot Nothing AndAlso Not found.IsSelected Then
                found.IsSelected = True
                _entities.Add(found)
            End If
        End Sub

        Private Sub WindowSelect(p1 As PointF, p2 As PointF)
            ' Drag direction picks the mode. Left-to-right is a window that needs the whole
            ' bounding box inside; right-to-left, or straight vertical, is crossing and needs only
            ' overlap. Example: dragging from (10,0) to (0,5) is crossing, so an entity whose box
            ' spans (8,2)-(20,3) is selected even though most of it lies outside.
            Dim crossing As Boolean = Not (p2.X > p1.X)
            Dim minX As Single = Math.Min(p1.X, p2.X)
            Dim minY As Single = Math.Min(p1.Y, p2.Y)
            Dim maxX As Single = Math.Max(p1.X, p2.X)
            Dim maxY As Single = Math.Max(p1.Y, p2.Y)
            Dim rect As New RectangleF(minX, minY, maxX - minX, maxY - minY)

            For Each ent As EntityBase In Document.Entities
                If ent.IsVisible AndAlso IsLayerVisible(ent.Layer) Then
                    Dim bb = ent.GetBoundingBox()
                    ' Entities without a bounding box can never be window-selected.
                    If bb.HasValue Then
                        Dim inside As Boolean
                        If crossing Then
                            inside = rect.IntersectsWith(bb.Value)
                        Else
                            inside = rect.Contains(bb.Value)
                        End If
                        If inside AndAlso Not ent.IsSelected Then
                            ent.IsSelected = True
                            _entities.Add(ent)
                        End If
                    End If
                End If
            Next
        End Sub

        Private Function IsLayerVisible(layerName As String) As Boolean
            Dim layer As LayerInfo = Nothing
            If Document.Layers.TryGetValue(layerName, layer) Then Return layer.IsVisible
            Return True
        End Function

        Public Overrides Function IsHandlingPreviewFor(ent As EntityBase) As Boolean
            ' True in state 2 for every entity in the selection; these are the entities whose
            ' ghosts DrawScaleGhost draws.
            Return _state = 2 AndAlso _entities.Contains(ent)
        End Function

        ''' <summary>
        ''' The "original size" against which the scale factor is computed:
        ''' is the distance from the base point to the farthest corner of the combined bounds,
        ''' expressed in world units. Clicking exactly on that corner gives factor = 1.
        ''' </summary>
        Private Function ComputeReferenceDistance() As Double
            ' Bounds are the union of all selected boxes. Example: combined bounds (0,0)-(10,10)
            ' and base point (0,0) give corner distances 0, 10, 10 and about 14.14, so the
            ' reference is 14.14 and a cursor 28.28 from the base yields factor 2.
            Dim bounds As RectangleF? = Nothing
            For Each ent In _entities
                bounds = EntityBase.UnionBounds(bounds, ent.GetBoundingBox())
            Next

            ' Falls back to 50 screen units when no selected entity yields bounds.
            If Not bounds.HasValue Then Return Viewport.ScreenLenToWorld(50)

            Dim rc = bounds.Value
            Dim corners() As PointF = {
                New PointF(rc.Left, rc.Top),
                New PointF(rc.Right, rc.Top),
                New PointF(rc.Left, rc.Bottom),
                New PointF(rc.Right, rc.Bottom)}

            Dim maxD As Double = 0
            For Each c In corners
                Dim dist As Double = Math.Sqrt((c.X - _basePt.X) ^ 2 + (c.Y - _basePt.Y) ^ 2)
                If dist > maxD Then maxD = dist
            Next

            ' A near-zero maximum means every corner sits on the base point, which would make
            ' CurrentFactor divide by zero, so the same 50-unit fallback is used.
            If maxD < 0.000001 Then Return Viewport.ScreenLenToWorld(50)
            Return maxD
        End Function

        ''' <summary>
        ''' Cursor distance from the base point divided by the reference distance; never negative,
        ''' and 0 when the cursor is on the base point.
        ''' </summary>
        Private Function CurrentFactor() As Double
            Dim dx As Double = _currentPt.X - _basePt.X
            Dim dy As Double = _currentPt.Y - _basePt.Y
            Return Math.Sqrt(dx * dx + dy * dy) / _refDistance
        End Function

        Private Sub ApplyScale(factor As Double)
            ' Works on a copy so counterparts can be added without touching _entities. Each
            ' BlockReference's counterpart from Populate3DBlocksCommand.FindCounterpart is scaled
            ' with it. The Contains check stops an entity that is already listed, or found twice,
            ' from being scaled twice, which would apply the factor squared.
            Dim primaryEntities As New List(Of EntityBase)(_entities)
            For Each ent In _entities
                Dim insert = TryCast(ent, BlockReference)
                If insert Is Nothing Then Continue For
                Dim counterpart = Populate3DBlocksCommand.FindCounterpart(Document, insert)
                If counterpart IsNot Nothing AndAlso Not primaryEntities.Contains(counterpart) Then
                    primaryEntities.Add(counterpart)
                End If
            Next

            ' Each entity scales about the base point and is deselected; _entities itself is not
            ' cleared here.
            For Each ent In primaryEntities
                ent.Scale(_basePt, factor)
                ent.IsSelected = False
            Next
            Document.IsModified = True
            ' The entities changed in place: the version bump keeps this step's undo snapshot.
            Document.EntityListVersion += 1
            _canvas.InvalidateScene()
        End Sub

        Public Overrides Sub Cancel()
            For Each ent In _entities
                ent.IsSelected = False
            Next
            _entities.Clear()
            _canvas.InvalidateScene()
            MyBase.Cancel()
        End Sub

        ''' <summary>
        ''' State 1 draws nothing here.
        ''' </summary>
        Public Overrides Sub DrawPreview(g As System.Drawing.Graphics, vp As Viewport)
            Select Case _state
                Case 0
                    If _dragging Then DrawSelectionRect(g, vp)
                Case 2
                    DrawScaleGhost(g, vp)
                    DrawGuide(g, vp)
            End Select
        End Sub

        Private Sub DrawSelectionRect(g As System.Drawing.Graphics, vp As Viewport)
            Dim p1 = vp.WorldToScreen(_dragStart)
            Dim p2 = vp.WorldToScreen(_currentPt)
            Dim rc As New RectangleF(
                Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y),
                Math.Abs(p2.X - p1.X), Math.Abs(p2.Y - p1.Y))

            ' The colour rule matches WindowSelect's mode test, here done in screen X: solid blue
            ' for a left-to-right window, dashed green for a crossing selection.
            If p2.X > p1.X Then
                Using br As New SolidBrush(System.Drawing.Color.FromArgb(30, 0, 120, 255))
                    g.FillRectangle(br, rc)
                End Using
                Using pen As New Pen(System.Drawing.Color.DeepSkyBlue, 1)
                    g.DrawRectangle(pen, rc.X, rc.Y, rc.Width, rc.Height)
                End Using
            Else
                Using br As New SolidBrush(System.Drawing.Color.FromArgb(30, 0, 200, 0))
                    g.FillRectangle(br, rc)
                End Using
                Using pen As New Pen(System.Drawing.Color.LimeGreen, 1) With {.DashStyle = DashStyle.Dash}
                    g.DrawRectangle(pen, rc.X, rc.Y, rc.Width, rc.Height)
                End Using
            End If
        End Sub

        Private Sub DrawScaleGhost(g As System.Drawing.Graphics, vp As Viewport)
            ' One factor is computed per repaint and shared by every ghost, and one dashed
            ' translucent pen is used for all of them.
            Dim factor = CurrentFactor()
            Using pen As New Pen(System.Drawing.Color.FromArgb(160, System.Drawing.Color.LightBlue), 1) With {.DashStyle = DashStyle.Dash}
                For Each ent In _entities
                    DrawEntityGhost(g, vp, ent, _basePt, factor, pen)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Draws a dashed line from base to cursor, a cross reaching 4 units each way at the base
        ''' point, and a label offset 8 units down and right of the cursor.
        ''' </summary>
        Private Sub DrawGuide(g As System.Drawing.Graphics, vp As Viewport)
            Dim s0 = vp.WorldToScreen(_basePt)
            Dim sc = vp.WorldToScreen(_currentPt)

            Using pen As New Pen(System.Drawing.Color.LightGreen, 1) With {.DashStyle = DashStyle.Dash}
                g.DrawLine(pen, s0, sc)
            End Using

            Using cross As New Pen(System.Drawing.Color.LightGreen, 1)
                g.DrawLine(cross, s0.X - 4, s0.Y, s0.X + 4, s0.Y)
                g.DrawLine(cross, s0.X, s0.Y - 4, s0.X, s0.Y + 4)
            End Using

            ' While something is typed, the label shows the typed text with a trailing underscore;
            ' otherwise it shows the live factor to two decimals, such as 1.50.
            Dim label As String = If(_typedText.Length > 0,
                _typedText & "_",
                CurrentFactor().ToString("0.00", Globalization.CultureInfo.InvariantCulture))
            Using font As New System.Drawing.Font("Segoe UI", 9, FontStyle.Bold)
                Using br As New SolidBrush(System.Drawing.Color.LightGreen)
                    g.DrawString(label, font, br, sc.X + 8, sc.Y + 8)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Maps p about the pivot as pivot + (p - pivot) * factor. Example: pivot (2,2), p (6,4)
        ''' and factor 0.5 give (4,3).
        ''' </summary>
        Private Shared Function ScalePt(p As PointF, pivot As PointF, factor As Double) As PointF
            Return New PointF(
                CSng(pivot.X + (p.X - pivot.X) * factor),
                CSng(pivot.Y + (p.Y - pivot.Y) * factor))
        End Function

        ''' <summary>
        ''' Draws a lightweight preview chosen by type name; types not listed draw no ghost. Only
        ''' drawn positions are transformed, so the entities stay unchanged until ApplyScale.
        ''' </summary>
        Private Shared Sub DrawEntityGhost(g As System.Drawing.Graphics, vp As Viewport, ent As EntityBase, pivot As PointF, factor As Double, pen As Pen)
            Select Case ent.EntityType()
                Case "LINE"
                    Dim ln = DirectCast(ent, LineEntity)
                    Dim s = vp.WorldToScreen(ScalePt(ln.StartPoint, pivot, factor))
                    Dim e = vp.WorldToScreen(ScalePt(ln.EndPoint, pivot, factor))
                    g.DrawLine(pen, s, e)

                Case "CIRCLE"
                    Dim ci = DirectCast(ent, CircleEntity)
                    Dim c = vp.WorldToScreen(ScalePt(ci.Center, pivot, factor))
                    ' The radius scales by the absolute factor, so the ellipse size is never
                    ' negative.
                    Dim r = CSng(vp.WorldLenToScreen(ci.Radius * Math.Abs(factor)))
                    g.DrawEllipse(pen, c.X - r, c.Y - r, 2 * r, 2 * r)

                Case "ARC"
                    Dim ar = DirectCast(ent, ArcEntity)
                    Dim c = vp.WorldToScreen(ScalePt(ar.Center, pivot, factor))
                    Dim r = CSng(vp.WorldLenToScreen(ar.Radius * Math.Abs(factor)))
                    ' Sweep is normalised into (0, 360]. Example: start 350 and end 10 give -340,
                    ' corrected to 20. Both angles are negated because GDI+ measures DrawArc
                    ' angles clockwise.
                    Dim sweep As Double = ar.EndAngleDeg - ar.StartAngleDeg
                    If sweep <= 0 Then sweep += 360
                    g.DrawArc(pen, c.X - r, c.Y - r, 2 * r, 2 * r, CSng(-ar.StartAngleDeg), CSng(-sweep))

                Case "LWPOLYLINE"
                    Dim pl = DirectCast(ent, PolylineEntity)
                    ' DrawLines needs at least two points, so shorter polylines draw nothing.
                    If pl.Vertices.Count < 2 Then Return
                    Dim pts(pl.Vertices.Count - 1) As PointF
                    For i As Integer = 0 To pl.Vertices.Count - 1
                        pts(i) = vp.WorldToScreen(ScalePt(pl.Vertices(i), pivot, factor))
                    Next
                    g.DrawLines(pen, pts)
                    ' Closed polylines get the segment from the last vertex back to the first.
                    If pl.IsClosed Then g.DrawLine(pen, pts(pts.Length - 1), pts(0))

                Case "INSERT"
                    Dim br = DirectCast(ent, BlockReference)
                    If br.Definition Is Nothing Then Return
                    ' Block ghosts reuse the definition's own Draw with the insertion point moved
                    ' and both scale factors multiplied by the factor; rotation is unchanged.
                    Dim insertPt = ScalePt(br.InsertionPoint, pivot, factor)
                    ' Any exception from drawing the definition is swallowed, so one failing block
                    ' does not stop the rest of the preview.
                    Try
                        br.Definition.Draw(g, vp, insertPt, br.ScaleX * factor, br.ScaleY * factor, br.RotationDeg, False, br.InsertionZ, False, False)
                    Catch
                    End Try
            End Select
        End Sub

    End Class
End Namespace
