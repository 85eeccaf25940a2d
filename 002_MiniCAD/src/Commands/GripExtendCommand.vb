' Lets the user lengthen or shorten a line, or change the sweep of an arc, by dragging one of its
' grips along a fixed path. Activate records the end that stays put: the opposite line endpoint
' with a unit direction, or the opposite arc angle with the center and radius. From then on every
' value is a single length measured from that fixed end. Mouse moves update the cursor point, and
' typed digits fill a text buffer; PreviewValue uses the buffer when it holds a valid positive
' number and the cursor otherwise. DrawPreview renders that value on each repaint, and a left
' click or Enter passes it to Apply, which writes the entity and finishes.
Imports MiniCAD.Entities
Imports MiniCAD.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Globalization

Namespace MiniCAD.Commands
    Public Class GripExtendCommand
        Inherits CommandBase

        Private _entity As EntityBase
        Private _gripIndex As Integer
        Private _currentPt As PointF
        ''' <summary>
        ''' Characters typed so far, always with a dot as the decimal separator; while it is
        ''' non-empty it overrides the mouse in the prompt, the preview and on click.
        ''' </summary>
        Private _typedText As String = ""

        ' Retta
        Private _fixedPoint As PointF
        ''' <summary>
        ''' Unit vector from the fixed endpoint toward the dragged grip, set once in Activate;
        ''' lengths are measured along it, so the line never changes direction.
        ''' </summary>
        Private _dirX As Double, _dirY As Double

        ' Arco
        Private _center As PointF
        Private _radius As Double
        ''' <summary>
        ''' Angle in degrees of the arc end that stays put; the sweep is counted from it, backwards
        ''' when the start grip is dragged and forwards otherwise.
        ''' </summary>
        Private _fixedAngleDeg As Double
        Private _draggingStart As Boolean

        Public Sub New(canvas As Drawing.DrawingCanvas, entity As EntityBase, gripIndex As Integer)
            MyBase.New(canvas)
            _entity = entity
            _gripIndex = gripIndex
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _typedText = ""
            If TypeOf _entity Is LineEntity Then
                Dim le = CType(_entity, LineEntity)
                ' Grip index 0 drags the start point and keeps the end fixed; any other index is
                ' treated as the end point.
                Dim dragPt = If(_gripIndex = 0, le.StartPoint, le.EndPoint)
                _fixedPoint = If(_gripIndex = 0, le.EndPoint, le.StartPoint)
                Dim ddx As Double = dragPt.X - _fixedPoint.X, ddy As Double = dragPt.Y - _fixedPoint.Y
                Dim len = Math.Sqrt(ddx * ddx + ddy * ddy)
                ' A zero-length line has no direction to extend along, so the command is cancelled
                ' before dividing by the length.
                If len < 0.000001 Then Cancel() : Return
                _dirX = ddx / len : _dirY = ddy / len : _currentPt = dragPt
            ElseIf TypeOf _entity Is ArcEntity Then
                Dim ae = CType(_entity, ArcEntity)
                _center = ae.Center : _radius = ae.Radius
                _draggingStart = (_gripIndex = 0)
                _fixedAngleDeg = If(_draggingStart, ae.EndAngleDeg, ae.StartAngleDeg)
                Dim dAngleDeg = If(_draggingStart, ae.StartAngleDeg, ae.EndAngleDeg)
                Dim rad = dAngleDeg * Math.PI / 180.0
                ' The cursor starts on the dragged arc end, so the first prompt and preview show
                ' the arc's current length before the mouse moves.
                _currentPt = New PointF(CSng(_center.X + _radius * Math.Cos(rad)), CSng(_center.Y + _radius * Math.Sin(rad)))
            Else
                ' Only lines and arcs can be extended; any other entity type ends the command at
                ' once.
                Cancel() : Return
            End If
            ShowStatePrompt()
        End Sub

        ''' <summary>
        ''' Requests raw key presses so that OnKeyPress receives the digit characters of a typed
        ''' measure.
        ''' </summary>
        Public Overrides Function WantsRawKeyPress() As Boolean
            Return True
        End Function

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                ' A click confirms exactly what the preview shows: the typed value if it parses as
                ' positive, otherwise the length under the cursor.
                Apply(PreviewValue())
            ElseIf e.Button = MouseButtons.Right Then
                Cancel()
            End If
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            _currentPt = worldPt : _Canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then Cancel() : Return
            If e.KeyCode = Keys.Back Then
                If _typedText.Length > 0 Then _typedText = _typedText.Substring(0, _typedText.Length - 1) : ShowStatePrompt()
                e.Handled = True : e.SuppressKeyPress = True : Return
            End If
            If e.KeyCode = Keys.Return Then
                If _typedText.Length > 0 Then
                    Dim v As Double
                    ' Enter with an empty buffer does nothing; a zero, negative or unparsable
                    ' value clears the buffer and keeps the command running.
                    If Double.TryParse(_typedText, NumberStyles.Float, CultureInfo.InvariantCulture, v) AndAlso v > 0 Then
                        Apply(v)
                    Else
                        _typedText = "" : SetPrompt("Valore non valido: digitare una misura maggiore di zero")
                    End If
                End If
                e.Handled = True : e.SuppressKeyPress = True
            End If
        End Sub

        Public Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            Dim c = e.KeyChar
            If Char.IsDigit(c) OrElse c = "."c OrElse c = ","c Then
                ' A comma is stored as a dot so the invariant-culture parse accepts either
                ' separator; a buffer with two separators fails to parse and is rejected on Enter.
                _typedText &= If(c = ","c, "."c, c) : ShowStatePrompt() : e.Handled = True
            End If
        End Sub

        Private Sub ShowStatePrompt()
            Dim label = If(TypeOf _entity Is LineEntity, "LINEA – lunghezza", "ARCO – lunghezza arco")
            Dim val = If(_typedText.Length > 0, _typedText & "_", CurrentValue().ToString("0.00", CultureInfo.InvariantCulture))
            SetPrompt($"{label} ({val} mm) – Muovere il mouse oppure digitare una misura e premere Invio. Clic per confermare  [Esc=annulla]")
        End Sub

        Public Overrides Function IsHandlingPreviewFor(ent As EntityBase) As Boolean
            Return ent Is _entity
        End Function

        ' ── CurrentValue: sempre dal mouse ───────────────────────────────────
        Private Function CurrentValue() As Double
            If TypeOf _entity Is LineEntity Then
                Dim vx = _currentPt.X - _fixedPoint.X
                Dim vy = _currentPt.Y - _fixedPoint.Y
                ' Projects the cursor offset onto the drag direction, so sideways movement is
                ' ignored: fixed point (0,0), direction (1,0) and cursor (30,40) give 30.
                ' Positions behind the fixed point are held at 0.1 so the line keeps a length.
                Return Math.Max(0.1, vx * _dirX + vy * _dirY)
            Else
                Dim sweepDeg = SweepDegFromPoint(_currentPt)
                ' Arc length is the radius times the sweep in radians: radius 10 with a 90° sweep
                ' gives about 15.71.
                Return _radius * (sweepDeg * Math.PI / 180.0)
            End If
        End Function

        ' ── PreviewValue: misura digitata o corrente ───────────────────────────
        Private Function PreviewValue() As Double
            Dim v As Double
            ' A typed value that fails to parse or is not positive falls back to the mouse value.
            If _typedText.Length > 0 AndAlso Double.TryParse(_typedText, NumberStyles.Float, CultureInfo.InvariantCulture, v) AndAlso v > 0 Then Return v
            Return CurrentValue()
        End Function

        ' ── Angolo di sweep in gradi dal centro al punto ─────────────────────
        Private Function SweepDegFromPoint(pt As PointF) As Double
            Dim rawAngle = NormalizeDeg(Math.Atan2(CDbl(pt.Y - _center.Y), CDbl(pt.X - _center.X)) * 180.0 / Math.PI)
            Dim sweepDeg As Double
            If _draggingStart Then
                ' Dragging the start leaves the end fixed, so the sweep runs from the cursor angle
                ' up to the fixed angle: fixed end 90° with the cursor at 30° gives 60°.
                sweepDeg = NormalizeDeg(_fixedAngleDeg - rawAngle)
            Else
                sweepDeg = NormalizeDeg(rawAngle - _fixedAngleDeg)
            End If
            Return ClampSweepDeg(sweepDeg)
        End Function

        ' Limita lo sweep a (0.5°, 359.5°) – impedisce l'arco degenere
        Private Shared Function ClampSweepDeg(sweepDeg As Double) As Double
            Return Math.Max(0.5, Math.Min(359.5, sweepDeg))
        End Function

        ' ── ComputeLinePoint ──────────────────────────────────────────────────
        Private Function ComputeLinePoint(value As Double) As PointF
            Dim d = Math.Max(0.1, value)
            Return New PointF(CSng(_fixedPoint.X + _dirX * d), CSng(_fixedPoint.Y + _dirY * d))
        End Function

        ' ── ComputeArcAngles: ricostruisce gli angoli su raggio fisso ────────
        Private Sub ComputeArcAngles(value As Double, ByRef newStartDeg As Double, ByRef newEndDeg As Double)
            ' Turns the arc length back into degrees (length / radius in radians) and clamps it
            ' like the mouse sweep: length 15.71 on radius 10 gives about 90°.
            Dim sweepDeg = ClampSweepDeg(Math.Max(0.1, value) / _radius * 180.0 / Math.PI)
            If _draggingStart Then
                ' Dragging the start keeps the end angle and moves the start back by the sweep;
                ' dragging the end keeps the start and moves the end forward.
                newStartDeg = NormalizeDeg(_fixedAngleDeg - sweepDeg)
                newEndDeg = _fixedAngleDeg
            Else
                newStartDeg = _fixedAngleDeg
                newEndDeg = NormalizeDeg(_fixedAngleDeg + sweepDeg)
            End If
        End Sub

        ' ── Apply ─────────────────────────────────────────────────────────────
        Private Sub Apply(value As Double)
            If TypeOf _entity Is LineEntity Then
                Dim le = CType(_entity, LineEntity)
                Dim np = ComputeLinePoint(value)
                If _gripIndex = 0 Then le.StartPoint = np Else le.EndPoint = np
            Else
                Dim ae = CType(_entity, ArcEntity)
                Dim ns As Double, ne As Double
                ComputeArcAngles(value, ns, ne)
                ae.StartAngleDeg = ns : ae.EndAngleDeg = ne
            End If
            ' The entity stays selected after the edit, and the document is flagged as changed.
            ' The version bump keeps this step's undo snapshot, since the entity changed in place.
            _entity.IsSelected = True : Document.IsModified = True : Document.EntityListVersion += 1
            _Canvas.InvalidateScene() : Finish()
        End Sub

        Public Overrides Sub Cancel()
            _Canvas.InvalidateScene() : MyBase.Cancel()
        End Sub

        ''' <summary>
        ''' Brings any angle into [0, 360) by whole turns: -30 becomes 330 and 725 becomes 5.
        ''' </summary>
        Private Shared Function NormalizeDeg(a As Double) As Double
            While a < 0 : a += 360 : End While
            While a >= 360 : a -= 360 : End While
            Return a
        End Function

        ' ─────────────────────────────────────────────────────────────────────
        '  DrawPreview – indicatore quadrato sul grip + linea di direzione
        ' ─────────────────────────────────────────────────────────────────────
        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            Dim val = PreviewValue()
            If TypeOf _entity Is LineEntity Then
                Dim le = CType(_entity, LineEntity)
                Dim newPt = ComputeLinePoint(val)
                ' La linea va dal punto opposto al grip fino al punto calcolato
                Dim fixedPt = If(_gripIndex = 0, le.EndPoint, le.StartPoint)
                Using pen As New Pen(Color.FromArgb(210, 130, 200, 255), 1.6F)
                    g.DrawLine(pen, vp.WorldToScreen(fixedPt), vp.WorldToScreen(newPt))
                End Using
                DrawGripSquare(g, vp.WorldToScreen(newPt), Color.Orange)
            Else
                Dim ns As Double, ne As Double
                ComputeArcAngles(val, ns, ne)
                Dim sc = vp.WorldToScreen(_center)
                Dim sr = CSng(vp.WorldLenToScreen(_radius))
                ' End minus start, wrapped into (0, 360], gives the forward sweep; a wrapping arc
                ' from 300° to 30° gives 90°.
                Dim sweepPrev = ne - ns : If sweepPrev <= 0 Then sweepPrev += 360
                Using pen As New Pen(Color.FromArgb(210, 130, 200, 255), 1.6F)
                    ' GDI+ DrawArc measures angles clockwise, so the start angle and sweep are
                    ' passed negated; the arc is drawn in the square that bounds the circle around
                    ' the projected center.
                    g.DrawArc(pen, sc.X - sr, sc.Y - sr, 2.0F * sr, 2.0F * sr, CSng(-ns), CSng(-sweepPrev))
                End Using
                Dim gripDeg = If(_draggingStart, ns, ne)
                Dim gripRad = gripDeg * Math.PI / 180.0
                Dim gripPt = New PointF(CSng(_center.X + _radius * Math.Cos(gripRad)), CSng(_center.Y + _radius * Math.Sin(gripRad)))
                DrawGripSquare(g, vp.WorldToScreen(gripPt), Color.Orange)
            End If
            DrawValueLabel(g, vp, val)
        End Sub

        ' Disegna un quadrato 7×7 pixel centrato su screenPt (stile AutoCAD grip caldo)
        Private Shared Sub DrawGripSquare(g As Graphics, screenPt As PointF, fillColor As Color)
            Const half As Single = 3.5F
            Using b As New SolidBrush(fillColor)
                g.FillRectangle(b, screenPt.X - half, screenPt.Y - half, 7.0F, 7.0F)
            End Using
            Using p As New Pen(Color.White, 1.0F)
                g.DrawRectangle(p, screenPt.X - half, screenPt.Y - half, 7.0F, 7.0F)
            End Using
        End Sub

        Private Sub DrawValueLabel(g As Graphics, vp As Viewport, value As Double)
            ' The label follows the cursor, offset by 8 pixels, rather than the computed grip
            ' point.
            Dim wp = vp.WorldToScreen(_currentPt)
            Dim txt = If(_typedText.Length > 0, _typedText & "_", "L=" & value.ToString("0.00", CultureInfo.InvariantCulture))
            Using f As New Font("Segoe UI", 9.0F, FontStyle.Bold)
                Using b As New SolidBrush(Color.LightGreen)
                    g.DrawString(txt, f, b, wp.X + 8, wp.Y + 8)
                End Using
            End Using
        End Sub

    End Class
End Namespace
