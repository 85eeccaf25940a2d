' MiniCAD — Misura: distanza tra 2 punti generici o larghezza angolare tra due bracci
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Drawing
Imports MiniCAD.Drawing

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Measures without changing the drawing. Clicks collect points for the current mode, and a
    ''' completed measurement is copied into the result fields. DrawPreview keeps showing that
    ''' result until the next measurement begins.
    ''' </summary>
    Public Class MeasureCommand
        Inherits CommandBase

        Private Enum MeasureMode
            Distanza = 0
            Angolo = 1
        End Enum

        ' Stato:
        '   Distanza  → 0: primo punto, 1: secondo punto
        '   Angolo    → 0: vertice, 1: fine primo braccio, 2: fine secondo braccio
        Private _state As Integer = 0
        Private _mode As MeasureMode = MeasureMode.Distanza

        Private _p1 As PointF, _p2 As PointF, _p3 As PointF
        Private _currentPt As PointF

        ''' <summary>
        ''' Result fields are kept apart from the points being picked, so the last measurement stays
        ''' visible after the state resets to 0. It also stays through a mode switch and back, and
        ''' _resultMode ties it to the mode it was taken in.
        ''' </summary>
        Private _hasResult As Boolean = False
        Private _resultMode As MeasureMode
        Private _resultP1 As PointF, _resultP2 As PointF, _resultP3 As PointF
        Private _resultText As String = ""

        Public Sub New(canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            _mode = MeasureMode.Distanza
            _hasResult = False
            ShowStatePrompt()
        End Sub

        ' ── Mouse ─────────────────────────────────────────────────────────────
        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button = MouseButtons.Right Then
                Cancel()
                Return
            End If
            If e.Button <> MouseButtons.Left Then Return

            Select Case _mode
                Case MeasureMode.Distanza
                    Select Case _state
                        Case 0
                            ' Starting a new measurement drops the previous result, so its ghost
                            ' disappears and the prompt loses the last-measure hint.
                            _hasResult = False
                            _p1 = worldPt
                            _state = 1
                        Case 1
                            _p2 = worldPt
                            ComputeDistanceResult()
                            ' Returns to state 0 so the next click begins a new measurement
                            ' without restarting the command.
                            _state = 0
                    End Select

                Case MeasureMode.Angolo
                    Select Case _state
                        Case 0
                            _hasResult = False
                            _p1 = worldPt
                            _state = 1
                        Case 1
                            _p2 = worldPt
                            _state = 2
                        Case 2
                            _p3 = worldPt
                            ComputeAngleResult()
                            _state = 0
                    End Select
            End Select
            ShowStatePrompt()
            ' Repaints at once so the new live segment or the finished result appears without
            ' waiting for a mouse move.
            _Canvas.InvalidateScene()
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            _currentPt = worldPt
            ' Only states that already have a picked point draw something that follows the cursor,
            ' so state 0 skips the repaint.
            If _state > 0 Then _Canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        ' ── Tastiera ──────────────────────────────────────────────────────────
        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then Cancel() : Return
            ' Switching mode discards the points picked so far but keeps the last result, which is
            ' drawn again only when its own mode is active.
            If e.KeyCode = Keys.D Then
                _mode = MeasureMode.Distanza : _state = 0 : ShowStatePrompt() : _Canvas.Invalidate() : Return
            End If
            If e.KeyCode = Keys.A Then
                _mode = MeasureMode.Angolo : _state = 0 : ShowStatePrompt() : _Canvas.Invalidate() : Return
            End If
        End Sub

        ' ── Prompt per stato ──────────────────────────────────────────────────
        Private Sub ShowStatePrompt()
            Dim modeName = If(_mode = MeasureMode.Distanza, "Distanza", "Angolo")
            Dim [step] As String
            Select Case _mode
                Case MeasureMode.Distanza
                    [step] = If(_state = 0, "Specificare il primo punto", "Specificare il secondo punto")
                Case Else
                    Select Case _state
                        Case 0 : [step] = "Specificare il vertice dell'angolo"
                        Case 1 : [step] = "Specificare la fine del primo braccio"
                        Case Else : [step] = "Specificare la fine del secondo braccio"
                    End Select
            End Select
            ' The last result is appended only while waiting for a first point, that is, between
            ' measurements.
            Dim hint = If(_hasResult AndAlso _state = 0, "  —  Ultima misura: " & _resultText, "")
            SetPrompt($"MISURA – Modalità: {modeName}  [D=distanza, A=angolo]. {[step]}{hint}  [Esc=annulla]")
        End Sub

        ' ── Calcolo risultato ──────────────────────────────────────────────────
        Private Sub ComputeDistanceResult()
            Dim d = Dist(_p1, _p2)
            _resultMode = MeasureMode.Distanza
            _resultP1 = _p1 : _resultP2 = _p2
            _resultText = FormatLenMisura(d)
            _hasResult = True
        End Sub

        Private Sub ComputeAngleResult()
            Dim a = AngleBetween(_p1, _p2, _p3)
            _resultMode = MeasureMode.Angolo
            _resultP1 = _p1 : _resultP2 = _p2 : _resultP3 = _p3
            ' NaN from AngleBetween means an arm has no length, so a text is shown in place of a
            ' number.
            _resultText = If(Double.IsNaN(a),
                         "n/d (punti coincidenti col vertice)",
                         String.Format("{0:F2}°", a))
            _hasResult = True
        End Sub

        ' Angolo tra il vettore v→a e il vettore v→b, in gradi (0–180).
        Private Shared Function AngleBetween(v As PointF, a As PointF, b As PointF) As Double
            Dim ax As Double = a.X - v.X
            Dim ay As Double = a.Y - v.Y
            Dim bx As Double = b.X - v.X
            Dim by As Double = b.Y - v.Y
            Dim lenA = Math.Sqrt(ax * ax + ay * ay)
            Dim lenB = Math.Sqrt(bx * bx + by * by)
            ' A point on the vertex gives no direction, so NaN is returned instead of dividing by
            ' zero.
            If lenA < 0.000000001 OrElse lenB < 0.000000001 Then Return Double.NaN
            Dim cosv = (ax * bx + ay * by) / (lenA * lenB)
            ' Rounding can push the ratio just past ±1, where Acos returns NaN; clamping keeps
            ' collinear arms at 0° or 180°. Arms (1,0) and (0,1) give cos 0, so the result is 90°.
            cosv = Math.Max(-1.0, Math.Min(1.0, cosv))
            Return Math.Acos(cosv) * 180.0 / Math.PI
        End Function

        ' ── Preview ───────────────────────────────────────────────────────────
        ' Formatta una misura in mm (valore interno) nell'unita' corrente.
        Private Function FormatLenMisura(mmValue As Double) As String
            ' Distances are computed in internal millimetres and converted only for display, into
            ' the document's current unit with two decimals.
            Dim u = MiniCAD.Drawing.UnitsSystem.FromInternalMm(mmValue, Document.Units)
            Return $"{u:F2} {MiniCAD.Drawing.UnitsSystem.UnitSymbol(Document.Units)}"
        End Function

        ' Distanza euclidea in coordinate world.
        Private Shared Function Dist(a As PointF, b As PointF) As Double
            Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        Public Overrides Sub Cancel()
            _Canvas.InvalidateScene()
            MyBase.Cancel()
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            Select Case _mode
                Case MeasureMode.Distanza
                    ' While the second point is pending, the segment runs to the cursor and its
                    ' length is recomputed on every repaint.
                    If _state = 1 Then
                        ' Live: segmento dal primo punto al cursore
                        DrawDistanceGhost(g, vp, _p1, _currentPt, FormatLenMisura(Dist(_p1, _currentPt)), True)
                    ElseIf _hasResult AndAlso _resultMode = MeasureMode.Distanza Then
                        ' Between measurements, the last distance is redrawn in the static colour,
                        ' but only while distance mode is active.
                        DrawDistanceGhost(g, vp, _resultP1, _resultP2, _resultText, False)
                    End If

                Case MeasureMode.Angolo
                    If _state = 1 Then
                        ' Solo il primo braccio, live (tratteggiato giallo)
                        DrawArm(g, vp, _p1, _currentPt, True)
                    ElseIf _state = 2 Then
                        ' Primo braccio FISSO + secondo braccio LIVE + label aggiornata
                        DrawArm(g, vp, _p1, _p2, False) ' braccio già confermato
                        DrawArm(g, vp, _p1, _currentPt, True) ' braccio live
                        Dim liveAngle = AngleBetween(_p1, _p2, _currentPt)
                        If Not Double.IsNaN(liveAngle) Then
                            ' The live angle label is skipped while the cursor sits on the vertex,
                            ' where no angle exists.
                            DrawAngleLabel(g, vp, _p1, _p2, _currentPt, String.Format("{0:F2}°", liveAngle))
                        End If
                    ElseIf _hasResult AndAlso _resultMode = MeasureMode.Angolo Then
                        ' Misura completata: entrambi i bracci ghost
                        DrawArm(g, vp, _resultP1, _resultP2, False)
                        ' Both arms start at the stored vertex, so a finished measurement is drawn
                        ' from the result fields without touching the points being picked.
                        DrawArm(g, vp, _resultP1, _resultP3, False)
                        DrawAngleLabel(g, vp, _resultP1, _resultP2, _resultP3, _resultText)
                    End If
            End Select
        End Sub

        ' Segmento tratteggiato tra due punti + etichetta al centro
        Private Shared Sub DrawDistanceGhost(g As Graphics, vp As Viewport,
                                             a As PointF, b As PointF,
                                             text As String, live As Boolean)
            Dim col = If(live, Color.Yellow, Color.LightGreen)
            Using pen As New Pen(col, 1.3F) With {.DashStyle = DashStyle.Dash}
                g.DrawLine(pen, vp.WorldToScreen(a), vp.WorldToScreen(b))
            End Using
            ' The label is centred at the world midpoint of the segment.
            Dim mid = New PointF((a.X + b.X) / 2, (a.Y + b.Y) / 2)
            DrawLabel(g, vp, mid, text, col)
        End Sub

        ' Braccio dell'angolo: segmento tratteggiato dal vertice a un estremo
        Private Shared Sub DrawArm(g As Graphics, vp As Viewport,
                                       from As PointF, to_ As PointF, live As Boolean)
            Dim col = If(live, Color.Yellow, Color.LightGreen)
            Using pen As New Pen(col, 1.3F) With {.DashStyle = DashStyle.Dash}
                g.DrawLine(pen, vp.WorldToScreen(from), vp.WorldToScreen(to_))
            End Using
        End Sub

        ' Etichetta angolare vicino al vertice, dentro la bisettrice dei due bracci
        Private Shared Sub DrawAngleLabel(g As Graphics, vp As Viewport,
                                              vertex As PointF, a As PointF, b As PointF,
                                              text As String)
            Dim avx As Double = a.X - vertex.X, avy As Double = a.Y - vertex.Y
            Dim bvx As Double = b.X - vertex.X, bvy As Double = b.Y - vertex.Y
            Dim lenA = Math.Sqrt(avx * avx + avy * avy)
            Dim lenB = Math.Sqrt(bvx * bvx + bvy * bvy)
            If lenA < 0.000000001 OrElse lenB < 0.000000001 Then Return

            ' Adding the two unit vectors gives the bisector direction: arms along (1,0) and (0,1)
            ' give (1,1), at 45°.
            Dim biX = avx / lenA + bvx / lenB
            Dim biY = avy / lenA + bvy / lenB
            Dim biLen = Math.Sqrt(biX * biX + biY * biY)
            Dim labelWorld As PointF
            ' Opposite arms at 180° cancel to a zero bisector, so the label is placed along the
            ' first arm.
            If biLen < 0.000000001 Then
                labelWorld = New PointF(CSng(vertex.X + avx / lenA * Math.Min(lenA, lenB) * 0.5),
                                    CSng(vertex.Y + avy / lenA * Math.Min(lenA, lenB) * 0.5))
            Else
                ' Placing the label at half the shorter arm's length keeps it inside the angle and
                ' within both arms.
                Dim r = Math.Min(lenA, lenB) * 0.5
                labelWorld = New PointF(CSng(vertex.X + biX / biLen * r),
                                    CSng(vertex.Y + biY / biLen * r))
            End If
            DrawLabel(g, vp, labelWorld, text, Color.Yellow)
        End Sub

        Private Shared Sub DrawLabel(g As Graphics, vp As Viewport,
                                     worldPos As PointF, text As String, col As Color)
            Dim sp = vp.WorldToScreen(worldPos)
            Using f As New Font("Segoe UI", 9.0F, FontStyle.Bold)
                Dim sz = g.MeasureString(text, f)
                Using bk As New SolidBrush(Color.FromArgb(190, 30, 30, 40))
                    ' A dark, semi-transparent box is centred on the point, 6 pixels wider and 4
                    ' pixels taller than the text, so the label stays readable over the drawing.
                    g.FillRectangle(bk, sp.X - sz.Width / 2 - 3, sp.Y - sz.Height / 2 - 2,
                                    sz.Width + 6, sz.Height + 4)
                End Using
                Using br As New SolidBrush(col)
                    g.DrawString(text, f, br, sp.X - sz.Width / 2, sp.Y - sz.Height / 2)
                End Using
            End Using
        End Sub

    End Class

End Namespace
