Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Globalization
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands
    ''' <summary>
    ''' Comando RACCORDO (Fillet/Chamfer). Unisce in un unico comando le modalità
    ''' ''Arco'' (raccordo ad arco) e ''Smusso'' (linea di smusso).
    '''
    ''' Flusso operativo:
    ''' 1. Selezionare la prima linea.
    ''' 2. Selezionare la seconda linea (le due non devono essere parallele).
    ''' 3. Si vedono in anteprima i segmenti di raccordo (arco o smusso a seconda
    '''    della modalità). A comando attivo si possono:
    '''      - muovere il mouse per modificare dinamicamente la misura del raccordo;
    '''      - cliccare con il mouse per confermare il valore attuale;
    '''      - oppure digitare il valore sulla tastiera e premere Invio per confermare.
    '''    Durante questo stato è sempre possibile premere F (arco) o C (smusso); il
    '''    testo e l'anteprima del prompt si aggiornano per descrivere la modalità
    '''    attiva. Il valore digitato viene anch'esso mostrato nella stringa del
    '''    prompt, così l'utente sa cosa ha digitato.
    ''' </summary>
    Public Class FilletCommand
        Inherits CommandBase

        Private _state As Integer = 0          ' 0=pick line1, 1=pick line2, 2=drawing
        Private _mode As RaccordoMode = RaccordoMode.Arco
        Private _typedText As String = ""      ' testo digitato dall'utente (modifica la misura)

        Private _currentPt As PointF

        ' Geometria raccolta durante lo stato 2
        Private _line1 As LineEntity
        Private _line2 As LineEntity
        Private _near1IsStart As Boolean
        Private _near2IsStart As Boolean
        Private _far1 As PointF         ' estremo lontano di line1
        Private _far2 As PointF         ' estremo lontano di line2
        Private _intersection As PointF ' punto di intersezione teorico delle
                                        ' rette che contengono le due linee
        Private _u1x, _u1y, _u2x, _u2y As Double ' versori (da _intersection verso _far)
        Private _theta As Double        ' angolo fra le due linee (radianti)

        Private Enum RaccordoMode
            Arco
            Smusso
        End Enum

        Public Sub New(ByVal canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            _mode = RaccordoMode.Arco
            _typedText = ""
            _line1 = Nothing
            _line2 = Nothing
            SetPrompt("RACCORDO – Selezionare la prima linea")
        End Sub

        ''' <summary>In modalità RACCORDO, mentre si scrive il valore del raccordo
        ''' (stato 2) chiediamo alla canvas di inoltrarci anche le lettere che normalmente
        ''' vengono catturate dalla finestra di input della Barra dei Comandi (F / C).</summary>
        Public Overrides Function WantsRawKeyPress() As Boolean
            ' Only while a value is being entered does the canvas forward F, C and digits here
            ' instead of to the command bar.
            Return _state = 2
        End Function

        Public Overrides Sub OnMouseDown(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
            Select Case _state
                Case 0
                    If e.Button = MouseButtons.Left Then
                        ' The pick tolerance is 6 screen pixels converted to world units, so it
                        ' stays the same on screen at any zoom.
                        Dim ln As LineEntity = PickLine(worldPt, Viewport.ScreenLenToWorld(6), Nothing)
                        If ln IsNot Nothing Then
                            _line1 = ln
                            _line1.IsSelected = True
                            _canvas.InvalidateScene()
                            _state = 1
                            SetPrompt("RACCORDO – Selezionare la seconda linea  [Esc=annulla]")
                        End If
                    ElseIf e.Button = MouseButtons.Right Then
                        Cancel()
                    End If

                Case 1
                    If e.Button = MouseButtons.Left Then
                        ' _line1 is excluded so the same line can't be picked as both first and
                        ' second.
                        Dim ln As LineEntity = PickLine(worldPt, Viewport.ScreenLenToWorld(6), _line1)
                        If ln IsNot Nothing Then
                            _line2 = ln
                            If Not PrepareGeometry() Then
                                ' The second pick is dropped but _line1 stays selected, so the
                                ' user can retry without starting over.
                                _line2 = Nothing
                                SetPrompt("RACCORDO – Le due linee sono parallele o non formano un angolo valido: selezionare un'altra seconda linea  [Esc=annulla]")
                                Return
                            End If
                            _line2.IsSelected = True
                            ' Seeds the cursor position so the first preview is based on the click
                            ' point before any mouse move.
                            _currentPt = worldPt
                            _typedText = ""
                            ' Inizialmente la modalità è "Raccordo ad arco": il
                            ' valore predefinito è il raggio. Il testo digitato
                            ' viene comunque mostrato nel prompt.
                            _state = 2
                            _canvas.InvalidateScene()
                            ShowStatePrompt()
                        End If
                    ElseIf e.Button = MouseButtons.Right Then
                        Cancel()
                    End If

                Case 2
                    If e.Button = MouseButtons.Left Then
                        ' Conferma al mouse del valore attuale
                        ApplyAtValue(PreviewValue())
                    ElseIf e.Button = MouseButtons.Right Then
                        Cancel()
                    End If
            End Select
        End Sub

        Public Overrides Sub OnMouseMove(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
            _currentPt = worldPt
            If _state = 2 Then
                ' L'anteprima (raggio o distanza dal vertice) cambia con il cursore
                If _typedText.Length = 0 Then ShowStatePrompt()
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseUp(ByVal e As MouseEventArgs, ByVal worldPt As PointF)
        End Sub

        Public Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                Cancel()
                Return
            End If

            If _state = 2 Then
                ' Le opzioni possono essere cambiate anche mentre il comando è in
                ' attesa del valore. A seconda della scelta vengono mostrate in
                ' anteprima la costruzione del raccordo (raggio oppure misure
                ' lungo le linee, collegate da un segmento smusso: i segmenti
                ' creati collegano le due linee lavorando comunque sul punto di
                ' intersezione delle rette, anche se discosto) ed il prompt
                ' descrive la modalità scelta ed accetta il valore digitato.
                If e.KeyCode = Keys.F Then
                    ' The value means different things in each mode, so any typed text is
                    ' discarded when the mode changes.
                    _mode = RaccordoMode.Arco
                    _typedText = ""
                    ShowStatePrompt()
                    _canvas.Invalidate()
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Return
                ElseIf e.KeyCode = Keys.C Then
                    _mode = RaccordoMode.Smusso
                    _typedText = ""
                    ShowStatePrompt()
                    _canvas.Invalidate()
                    e.Handled = True
                    e.SuppressKeyPress = True
                    Return
                End If

                ' Gestione del cambio di valore: backspace per cancellarlo,
                ' invio per confermarlo. Il testo digitato viene mostrato nel
                ' prompt così l'utente sa cosa sta cambiando.
                If e.KeyCode = Keys.Back Then
                    If _typedText.Length > 0 Then
                        _typedText = _typedText.Substring(0, _typedText.Length - 1)
                        ShowStatePrompt()
                    End If
                    e.Handled = True
                    e.SuppressKeyPress = True

                ElseIf e.KeyCode = Keys.Return Then
                    ' Conferma del valore digitato.
                    If _typedText.Length > 0 Then
                        Dim v As Double
                        ' Parsing uses the invariant culture, because OnKeyPress has already
                        ' turned a comma into a dot.
                        If Double.TryParse(_typedText, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, v) AndAlso v > 0 Then
                            ApplyAtValue(v)
                        Else
                            ' Clearing the buffer puts the preview and prompt back on the cursor
                            ' distance.
                            _typedText = ""
                            SetPrompt("RACCORDO – Valore non valido: digitare un numero maggiore di zero")
                        End If
                    End If
                    e.Handled = True
                    e.SuppressKeyPress = True
                End If
            End If
        End Sub

        Public Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            ' Nello stato di scrittura del valore aggiungiamo le cifre ed il
            ' separatore decimale al buffer di testo.
            If _state = 2 Then
                Dim c As Char = e.KeyChar
                If Char.IsDigit(c) OrElse c = "."c OrElse c = ","c Then
                    ' Comma is stored as a dot, so either key can be used as the decimal
                    ' separator. A buffer with two separators fails TryParse and is reported on
                    ' Enter.
                    _typedText &= If(c = ","c, "."c, c)
                    ShowStatePrompt()
                    e.Handled = True
                End If
            End If
        End Sub

        ''' <summary>Aggiorna il prompt descrivendo la modalità corrente del
        ''' raccordo, il valore "in corso di modifica" (digitato oppure la misura
        ''' predefinita agganciata al cursore) e la possibilità di passare da una
        ''' modalità all'altra premendo F (arco) oppure C (smusso).</summary>
        Private Sub ShowStatePrompt()
            Dim modeName As String = If(_mode = RaccordoMode.Arco, "Arco (raggio)", "Smusso (misura)")
            ' The trailing underscore marks typing in progress. Without typed text, the live
            ' cursor distance is shown.
            Dim progress As String = If(_typedText.Length > 0, _typedText & "_", CurrentValue().ToString("0.00", CultureInfo.InvariantCulture))
            SetPrompt($"RACCORDO – Modalità: {modeName}  [F=arco, C=smusso]. " &
                      $"Muovere il mouse oppure digitare un valore ({progress}) e premere Invio. " &
                      $"Clic per confermare  [Esc=annulla]")
        End Sub

        ' ─────────────────────────── Selezione linee ───────────────────────────
        Private Function PickLine(ByVal worldPt As PointF, ByVal tolerance As Double, ByVal exclude As LineEntity) As LineEntity
            Dim best As LineEntity = Nothing
            Dim bestDist As Double = Double.MaxValue

            For Each ent As EntityBase In Document.Entities
                If ent.IsVisible AndAlso IsLayerVisible(ent.Layer) AndAlso ent.EntityType() = "LINE" Then
                    Dim ln = CType(ent, LineEntity)
                    If ln Is exclude Then Continue For
                    Dim d = DistanceToSegmentLocal(worldPt, ln.StartPoint, ln.EndPoint)
                    ' The nearest line within tolerance wins. On an exact tie, the first one in
                    ' document order is kept.
                    If d <= tolerance AndAlso d < bestDist Then
                        bestDist = d
                        best = ln
                    End If
                End If
            Next
            Return best
        End Function

        Private Function IsLayerVisible(ByVal layerName As String) As Boolean
            Dim li As LayerInfo = Nothing
            ' A layer name missing from the table counts as visible.
            If Document.Layers.TryGetValue(layerName, li) Then Return li.IsVisible
            Return True
        End Function

        ' ───────────────────────── Anteprima dinamica ──────────────────────────

        Public Overrides Function IsHandlingPreviewFor(ByVal ent As EntityBase) As Boolean
            ' Durante lo stato di attesa del tasto/clic (stato 2) la canvas non
            ' deve disegnare le due linee in modo normale: sono anche le linee
            ' che collegano il raccordo, quindi vengono rappresentate solo nella
            ' preview come parte della costruzione.
            Return _state = 2 AndAlso (ent Is _line1 OrElse ent Is _line2)
        End Function

        ''' <summary>
        ''' Finds the corner of the two infinite lines and, for each line, which end is trimmed and
        ''' which is kept. Returns False when the lines are parallel, when a line has no length
        ''' beyond the corner, or when the angle is within 1 degree of 0 or 180. On False, the
        ''' caller stays in state 1.
        ''' </summary>
        Private Function PrepareGeometry() As Boolean
            Dim t As PointF
            If Not LineIntersect(_line1.StartPoint, _line1.EndPoint, _line2.StartPoint, _line2.EndPoint, t) Then
                Return False
            End If
            _intersection = t

            Dim d1Start As Double = Dist(_line1.StartPoint, _intersection)
            Dim d1End As Double = Dist(_line1.EndPoint, _intersection)
            ' The end closer to the corner is the one that gets trimmed. If both ends are equally
            ' far, the start point is trimmed.
            If d1Start <= d1End Then
                _near1IsStart = True
                _far1 = _line1.EndPoint
            Else
                _near1IsStart = False
                _far1 = _line1.StartPoint
            End If

            Dim d2Start As Double = Dist(_line2.StartPoint, _intersection)
            Dim d2End As Double = Dist(_line2.EndPoint, _intersection)
            If d2Start <= d2End Then
                _near2IsStart = True
                _far2 = _line2.EndPoint
            Else
                _near2IsStart = False
                _far2 = _line2.StartPoint
            End If

            Dim L1 As Double = Dist(_far1, _intersection)
            Dim L2 As Double = Dist(_far2, _intersection)
            ' A far end lying on the corner leaves no direction to build along, so the pick is
            ' rejected instead of dividing by zero.
            If L1 < 0.000001 OrElse L2 < 0.000001 Then Return False

            ' Unit vectors point from the corner toward the kept ends. Every later point is the
            ' corner plus a distance times one of these vectors.
            _u1x = (_far1.X - _intersection.X) / L1
            _u1y = (_far1.Y - _intersection.Y) / L1
            _u2x = (_far2.X - _intersection.X) / L2
            _u2y = (_far2.Y - _intersection.Y) / L2

            Dim dot As Double = _u1x * _u2x + _u1y * _u2y
            ' Rounding can push the dot product slightly past ±1, where Acos returns NaN. Clamping
            ' keeps _theta within 0 to π.
            dot = Math.Max(-1.0, Math.Min(1.0, dot))
            _theta = Math.Acos(dot)
            Dim thetaDeg = _theta * 180.0 / Math.PI
            ' This limit keeps tan(θ/2) and sin(θ/2) far from zero in TryComputeFillet.
            If thetaDeg < 1 OrElse thetaDeg > 179 Then Return False

            Return True
        End Function

        Private Function CurrentValue() As Double
            ' In both modes, the value that follows the mouse is the cursor's distance from the
            ' corner. It is used as the radius or as the chamfer distance.
            Return Dist(_currentPt, _intersection)
        End Function

        Private Function PreviewValue() As Double
            Dim v As Double
            ' A typed value overrides the cursor only when it parses as a positive number.
            ' Otherwise the preview keeps following the mouse.
            If _typedText.Length > 0 AndAlso Double.TryParse(_typedText, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, v) AndAlso v > 0 Then
                Return v
            Else
                Return CurrentValue()
            End If
        End Function

        ''' <summary>Calcola i punti di bordo (t1, t2), il centro e gli angoli
        ''' dell'arco di raccordo di raggio r fra le due linee precalcolate.</summary>
        Private Function TryComputeFillet(ByVal radius As Double, _
                                          ByRef t1 As PointF, ByRef t2 As PointF, _
                                          ByRef center As PointF, _
                                          ByRef startDeg As Double, ByRef endDeg As Double) As Boolean
            ' The tangent points lie at d = r / tan(θ/2) from the corner along each line. The
            ' centre lies on the bisector at r / sin(θ/2). Example: θ = 90°, r = 10 gives d = 10
            ' and a centre 14.14 from the corner.
            If radius <= 0.000001 Then Return False
            Dim halfTheta = _theta / 2.0
            Dim tanH = Math.Tan(halfTheta)
            If Math.Abs(tanH) < 0.000000001 Then Return False
            Dim d = radius / tanH
            If d <= 0 Then Return False

            t1 = New PointF(CSng(_intersection.X + _u1x * d), CSng(_intersection.Y + _u1y * d))
            t2 = New PointF(CSng(_intersection.X + _u2x * d), CSng(_intersection.Y + _u2y * d))

            ' The sum of the two unit vectors points along the angle bisector. It is zero only for
            ' opposite directions (θ = 180°), which PrepareGeometry already rejects.
            Dim bx = _u1x + _u2x
            Dim by = _u1y + _u2y
            Dim bmag = Math.Sqrt(bx * bx + by * by)
            If bmag < 0.000000001 Then Return False
            bx /= bmag : by /= bmag

            Dim sinH = Math.Sin(halfTheta)
            If Math.Abs(sinH) < 0.000000001 Then Return False
            Dim cd = radius / sinH
            center = New PointF(CSng(_intersection.X + bx * cd), CSng(_intersection.Y + by * cd))

            Dim a1 As Double = NormalizeDeg(Math.Atan2(t1.Y - center.Y, t1.X - center.X) * 180.0 / Math.PI)
            Dim a2 As Double = NormalizeDeg(Math.Atan2(t2.Y - center.Y, t2.X - center.X) * 180.0 / Math.PI)

            ' The arc runs counterclockwise from startDeg to endDeg. The pair is ordered so that
            ' this sweep is the shorter one, at most 180°. Example: a1 = 350, a2 = 80 gives a
            ' sweep of 90, so the arc starts at 350.
            Dim sweep As Double = a2 - a1
            If sweep <= 0 Then sweep += 360.0
            If sweep <= 180.0 Then
                startDeg = a1
                endDeg = a2
            Else
                startDeg = a2
                endDeg = a1
            End If
            Return True
        End Function

        ''' <summary>Calcola i punti di bordo (t1, t2) per uno smusso alla
        ''' distanza dist dal punto di intersezione lungo ciascuna linea.</summary>
        Private Function TryComputeChamfer(ByVal dist As Double, ByRef t1 As PointF, ByRef t2 As PointF) As Boolean
            ' Both tangent points sit at the same distance from the corner, measured from the
            ' corner and not from the picked ends. Example: dist 5 puts t1 at the corner + 5·u1.
            If dist <= 0.000001 Then Return False
            t1 = New PointF(CSng(_intersection.X + _u1x * dist), CSng(_intersection.Y + _u1y * dist))
            t2 = New PointF(CSng(_intersection.X + _u2x * dist), CSng(_intersection.Y + _u2y * dist))
            Return True
        End Function

        ' ─────────────────────────── Esecuzione ────────────────────────────────
        Private Sub ApplyAtValue(ByVal value As Double)
            Select Case _mode
                Case RaccordoMode.Arco
                    Dim t1, t2, center As PointF
                    Dim startDeg, endDeg As Double
                    ' If the geometry fails, the command stays in state 2 so another value can be
                    ' tried.
                    If Not TryComputeFillet(value, t1, t2, center, startDeg, endDeg) Then
                        SetPrompt("RACCORDO – Raggio non valido per l'angolo fra le due linee: provare un altro valore  [Esc=annulla]")
                        Return
                    End If
                    CommitFillet(t1, t2, center, value, startDeg, endDeg)

                Case RaccordoMode.Smusso
                    Dim t1, t2 As PointF
                    If Not TryComputeChamfer(value, t1, t2) Then
                        SetPrompt("RACCORDO – Misura non valida per l'angolo fra le due linee: provare un altro valore  [Esc=annulla]")
                        Return
                    End If
                    CommitChamfer(t1, t2)
            End Select
        End Sub

        Private Sub CommitFillet(ByVal t1 As PointF, ByVal t2 As PointF, ByVal center As PointF, ByVal radius As Double, ByVal startDeg As Double, ByVal endDeg As Double)
            ' Only the near ends move, onto the tangent points. The far ends keep their positions.
            If _near1IsStart Then
                _line1.StartPoint = t1
            Else
                _line1.EndPoint = t1
            End If
            If _near2IsStart Then
                _line2.StartPoint = t2
            Else
                _line2.EndPoint = t2
            End If

            _line1.IsSelected = False
            _line2.IsSelected = False

            Dim arc As New ArcEntity(center, radius, startDeg, endDeg)
            ' The new piece always takes the style of the first picked line.
            CopyStyle(arc, _line1)
            Document.AddEntity(arc)
            Document.IsModified = True

            _canvas.InvalidateScene()
            Finish()
        End Sub

        Private Sub CommitChamfer(ByVal t1 As PointF, ByVal t2 As PointF)
            If _near1IsStart Then
                _line1.StartPoint = t1
            Else
                _line1.EndPoint = t1
            End If
            If _near2IsStart Then
                _line2.StartPoint = t2
            Else
                _line2.EndPoint = t2
            End If

            _line1.IsSelected = False
            _line2.IsSelected = False

            Dim ch As New LineEntity(t1, t2)
            CopyStyle(ch, _line1)
            Document.AddEntity(ch)
            Document.IsModified = True

            _canvas.InvalidateScene()
            Finish()
        End Sub

        Private Shared Sub CopyStyle(ByVal dest As EntityBase, ByVal src As EntityBase)
            dest.Layer = src.Layer
            dest.EntityColor = src.EntityColor
            dest.LineType = src.LineType
            dest.LineWeight = src.LineWeight
        End Sub

        Public Overrides Sub Cancel()
            ' Either line may still be unset, depending on how far the command got before
            ' cancelling.
            If _line1 IsNot Nothing Then _line1.IsSelected = False
            If _line2 IsNot Nothing Then _line2.IsSelected = False
            _canvas.InvalidateScene()
            MyBase.Cancel()
        End Sub

        ' ──────────────────────────── Utilities ────────────────────────────────

        Private Shared Function Dist(ByVal a As PointF, ByVal b As PointF) As Double
            Dim dx As Double = a.X - b.X
            Dim dy As Double = a.Y - b.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        Private Shared Function DistanceToSegmentLocal(ByVal p As PointF, ByVal p1 As PointF, ByVal p2 As PointF) As Double
            Dim dx As Double = p2.X - p1.X
            Dim dy As Double = p2.Y - p1.Y
            Dim len2 As Double = dx * dx + dy * dy
            ' A zero-length segment is treated as a single point.
            If len2 < 0.000000000001 Then
                Return Math.Sqrt(Math.Pow(p.X - p1.X, 2) + Math.Pow(p.Y - p1.Y, 2))
            End If
            Dim t As Double = ((p.X - p1.X) * dx + (p.Y - p1.Y) * dy) / len2
            ' Clamping t measures distance to the segment itself, not to its infinite extension.
            t = Math.Max(0.0, Math.Min(1.0, t))
            Dim px As Double = p1.X + t * dx, py As Double = p1.Y + t * dy
            Return Math.Sqrt(Math.Pow(p.X - px, 2) + Math.Pow(p.Y - py, 2))
        End Function

        Private Shared Function NormalizeDeg(ByVal a As Double) As Double
            ' Brings any angle into the range 0 (inclusive) to 360 (exclusive).
            While a < 0
                a += 360.0
            End While
            While a >= 360
                a -= 360.0
            End While
            Return a
        End Function

        Private Shared Function LineIntersect(ByVal p1 As PointF, ByVal p2 As PointF, ByVal p3 As PointF, ByVal p4 As PointF, ByRef result As PointF) As Boolean
            Dim d1x As Double = p2.X - p1.X, d1y As Double = p2.Y - p1.Y
            Dim d2x As Double = p4.X - p3.X, d2y As Double = p4.Y - p3.Y
            Dim len1 As Double = Math.Sqrt(d1x * d1x + d1y * d1y)
            Dim len2 As Double = Math.Sqrt(d2x * d2x + d2y * d2y)
            If len1 < 0.000000001 OrElse len2 < 0.000000001 Then
                result = Nothing : Return False
            End If
            Dim cross = d1x * d2y - d1y * d2x
            ' The cross product divided by both lengths is |sin| of the angle between the lines.
            ' Below 0.001 (about 0.06°), the lines are treated as parallel.
            If Math.Abs(cross) / (len1 * len2) < 0.001 Then
                result = Nothing : Return False
            End If
            Dim dpx = p3.X - p1.X, dpy = p3.Y - p1.Y
            ' t is the parameter along the first line and may fall outside 0 to 1, so the corner
            ' can lie on an extension. Example: (0,0)-(10,0) with (5,5)-(5,-5) gives cross = -100,
            ' t = 0.5, and the corner (5,0).
            Dim t = (dpx * d2y - dpy * d2x) / cross
            result = New PointF(CSng(p1.X + t * d1x), CSng(p1.Y + t * d1y))
            Return True
        End Function

        ' ──────────────────────────── Rendering ────────────────────────────────

        Public Overrides Sub DrawPreview(ByVal g As Graphics, ByVal vp As Viewport)
            If _state <> 2 Then Return

            Dim value As Double = PreviewValue()

            Select Case _mode
                Case RaccordoMode.Arco
                    Dim t1, t2, center As PointF
                    Dim startDeg, endDeg As Double
                    If TryComputeFillet(value, t1, t2, center, startDeg, endDeg) Then
                        ' Each line is drawn from its kept far end to its new end, matching what
                        ' the commit will leave.
                        DrawGhostLine(g, vp, _far1, t1)
                        DrawGhostLine(g, vp, _far2, t2)
                        DrawGhostArc(g, vp, center, value, startDeg, endDeg)
                    End If

                Case RaccordoMode.Smusso
                    Dim t1, t2 As PointF
                    If TryComputeChamfer(value, t1, t2) Then
                        DrawGhostLine(g, vp, _far1, t1)
                        DrawGhostLine(g, vp, _far2, t2)
                        DrawGhostLine(g, vp, t1, t2)
                    End If
            End Select

            DrawIntersectionMarker(g, vp)
            DrawValueLabel(g, vp, value)
        End Sub

        Private Shared Sub DrawGhostLine(ByVal g As Graphics, ByVal vp As Viewport, ByVal a As PointF, ByVal b As PointF)
            Using ghostPen As New Pen(Color.FromArgb(200, Color.LightGreen), 1.5F)
                g.DrawLine(ghostPen, vp.WorldToScreen(a), vp.WorldToScreen(b))
            End Using
        End Sub

        Private Shared Sub DrawGhostArc(ByVal g As Graphics, ByVal vp As Viewport, ByVal center As PointF, ByVal radius As Double, ByVal startDeg As Double, ByVal endDeg As Double)
            Dim c = vp.WorldToScreen(center)
            Dim r = CSng(vp.WorldLenToScreen(radius))
            If r <= 0 Then Return
            Dim sweep = endDeg - startDeg
            ' endDeg can be numerically smaller than startDeg when the arc crosses 0°. Adding 360
            ' restores the positive sweep.
            If sweep <= 0 Then sweep += 360.0
            Using arcPen As New Pen(Color.FromArgb(220, Color.Yellow), 1.5F)
                ' Start and sweep are passed negated. GDI+ DrawArc measures angles clockwise from
                ' the x axis in screen space.
                g.DrawArc(arcPen, c.X - r, c.Y - r, 2 * r, 2 * r, CSng(-startDeg), CSng(-sweep))
            End Using
        End Sub

        ''' <summary>Marker a croce sul punto di intersezione fra le due rette.</summary>
        Private Sub DrawIntersectionMarker(ByVal g As Graphics, ByVal vp As Viewport)
            Dim ip As PointF = vp.WorldToScreen(_intersection)
            Using markerPen As New Pen(Color.Yellow, 1.0F)
                g.DrawLine(markerPen, ip.X - 4, ip.Y, ip.X + 4, ip.Y)
                g.DrawLine(markerPen, ip.X, ip.Y - 4, ip.X, ip.Y + 4)
            End Using
        End Sub

        ''' <summary>Etichetta accanto al cursore con il valore corrente (raggio o
        ''' distanza dal vertice) e, se è in corso la digitazione, il testo che
        ''' l'utente sta inserendo.</summary>
        Private Sub DrawValueLabel(ByVal g As Graphics, ByVal vp As Viewport, ByVal value As Double)
            Dim pw = vp.WorldToScreen(_currentPt)
            Dim labelPrefix As String = If(_mode = RaccordoMode.Arco, "R", "D")
            ' While typing, the label shows the raw text instead of the value, matching the
            ' prompt.
            Dim label As String = If(_typedText.Length > 0, _typedText & "_", labelPrefix & "=" & value.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
            Using labelFont As New Font("Segoe UI", 9.0F, FontStyle.Bold)
                Using labelBrush As New SolidBrush(Color.LightGreen)
                    g.DrawString(label, labelFont, labelBrush, pw.X + 8, pw.Y + 8)
                End Using
            End Using
        End Sub
    End Class
End Namespace
