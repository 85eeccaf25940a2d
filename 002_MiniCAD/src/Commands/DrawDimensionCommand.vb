Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities
Imports MiniCAD.Forms

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando per disegnare una quota.
    ''' Supporta tre tipi: Lineare (H/V auto), Allineata AutoCAD, Angolare 3-punti (DIMANGULAR).
    '''
    ''' FLUSSO LINEARE/ALLINEATA:
    ''' state 0 → specifica P1
    ''' state 1 → specifica P2
    ''' state 2 → sposta mouse per scegliere H/V (Lineare) o offset (Allineata), conferma con click
    '''
    ''' FLUSSO ANGOLARE (AutoCAD DIMANGULAR):
    ''' state 0 → specifica vertice
    ''' state 1 → specifica primo braccio
    ''' state 2 → specifica secondo braccio
    ''' state 3 → sposta mouse per scegliere raggio arco, conferma con click
    '''
    ''' FLUSSO DIAMETRO:
    ''' state 0 → specifica centro
    ''' state 1 → specifica punto bordo, quota creata
    ''' </summary>
    Public Class DrawDimensionCommand
        Inherits CommandBase

        ' ── Stato quota corrente ─────────────────────────────────────────────
        Private _style As DimensionStyle
        ''' <summary>
        ''' Counts the points taken so far. Its meaning depends on DimType: up to 2 for linear and
        ''' aligned, 3 for angular, 1 for diameter.
        ''' </summary>
        Private _state As Integer = 0

        ''' <summary>
        ''' P1 is the first measured point, the angle vertex or the circle centre. P2 is the second
        ''' point, the end of the first arm or a point on the circle. P3 is used only by the angular
        ''' flow, as the end of the second arm.
        ''' </summary>
        Private _p1 As PointF
        Private _p2 As PointF
        Private _p3 As PointF

        ' ── Preview cursor point (world coords) ─────────────────────────────
        Private _currentPt As PointF

        '─────────────────────────────────────────────────────────────────────
        Public Sub New(canvas As DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        '─────────────────────────────────────────────────────────────────────
        ' Activate
        '─────────────────────────────────────────────────────────────────────
        Private _presetStyle As DimensionStyle

        ''' <summary>
        ''' Used by RestartDimensioning so that each dimension after the first reuses the style
        ''' without showing the dialog again.
        ''' </summary>
        Public Sub New(canvas As DrawingCanvas, presetStyle As DimensionStyle)
            MyBase.New(canvas)
            _presetStyle = presetStyle
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()

            ' Se c'è uno stile preimpostato (da menu "Crea Quota Lineare"), usalo senza dialog
            If _presetStyle IsNot Nothing Then
                _style = _presetStyle
            Else
                ' If the dialog is cancelled, Activate returns before _state is reset and _style
                ' stays Nothing. DrawPreview checks for that case.
                Using dlg As New DimensionStyleDialog(Document.Units, Document.Layers)
                    Dim result = dlg.ShowDialog(_canvas.FindForm())
                    If result <> DialogResult.OK Then
                        Cancel()
                        Return
                    End If
                    _style = dlg.ChosenStyle
                End Using
            End If

            _state = 0
            SetFirstPrompt()
        End Sub

        Private Sub RestartDimensioning()
            ' Replaces this command with a fresh one holding the same style. The next dimension
            ' therefore starts at state 0 with no dialog.
            _canvas.ActivateCommand(New DrawDimensionCommand(_canvas, _style))
        End Sub

        '─────────────────────────────────────────────────────────────────────
        ' OnMouseDown
        '─────────────────────────────────────────────────────────────────────
        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            ' A right click goes back to state 0, and cancels the command at state 0.
            If e.Button = MouseButtons.Right Then
                OnRightClick()
                Return
            End If
            If e.Button <> MouseButtons.Left Then Return

            Select Case _style.DimType
                Case DimensionType.Allineata, DimensionType.Lineare
                    HandleClickAlignedLinear(worldPt)
                Case DimensionType.Angolare
                    HandleClickAngular(worldPt)
                Case DimensionType.Diametro
                    HandleClickDiameter(worldPt)
            End Select
        End Sub

        '─────────────────────────────────────────────────────────────────────
        ' QUOTA LINEARE / ALLINEATA:
        ' state 0 → P1,  state 1 → P2,  state 2 → conferma offset
        '─────────────────────────────────────────────────────────────────────
        Private Sub HandleClickAlignedLinear(worldPt As PointF)
            Select Case _state
                Case 0
                    _p1 = worldPt
                    _state = 1
                    SetPrompt("QUOTA: Specificare il secondo punto di misura")
                Case 1
                    _p2 = worldPt
                    _state = 2
                    If _style.DimType = DimensionType.Lineare Then
                        SetPrompt("QUOTA LINEARE: Spostare il cursore sopra/sotto per orizzontale, sinistra/destra per verticale")
                    Else
                        SetPrompt("QUOTA: Specificare la posizione della linea di quota")
                    End If
                Case 2
                    ' Conferma al click nella posizione indicata
                    Dim linearIsH As Boolean = ComputeLinearIsH(worldPt)
                    Dim offs As Double = ComputeOffset(worldPt, linearIsH)
                    CreateAndFinish(offs, linearIsH)
            End Select
        End Sub

        '─────────────────────────────────────────────────────────────────────
        ' QUOTA ANGOLARE (AutoCAD DIMANGULAR):
        ' state 0 → vertice,  state 1 → primo braccio,  state 2 → secondo braccio
        ' state 3 → conferma posizione arco
        '─────────────────────────────────────────────────────────────────────
        Private Sub HandleClickAngular(worldPt As PointF)
            Select Case _state
                Case 0
                    _p1 = worldPt   ' vertice
                    _state = 1
                    SetPrompt("QUOTA ANGOLARE: Specificare fine del primo braccio")
                Case 1
                    _p2 = worldPt   ' fine braccio 1
                    _state = 2
                    SetPrompt("QUOTA ANGOLARE: Specificare fine del secondo braccio")
                Case 2
                    _p3 = worldPt   ' fine braccio 2
                    _state = 3
                    SetPrompt("QUOTA ANGOLARE: Specificare la posizione dell'arco di quota")
                Case 3
                    ' Conferma al click — preview già aggiornato in OnMouseMove
                    CreateAngularAndFinish(worldPt)
            End Select
        End Sub

        '─────────────────────────────────────────────────────────────────────
        ' QUOTA DIAMETRO
        ' state 0 → centro,  state 1 → punto bordo → crea
        '─────────────────────────────────────────────────────────────────────
        Private Sub HandleClickDiameter(worldPt As PointF)
            Select Case _state
                Case 0
                    _p1 = worldPt
                    _state = 1
                    SetPrompt("DIAMETRO: Specificare un punto sul cerchio")
                Case 1
                    _p2 = worldPt
                    CreateDiameterAndFinish()
            End Select
        End Sub

        ''' <summary>
        ''' Stepping back keeps the points already stored. They are overwritten when the user clicks
        ''' again.
        ''' </summary>
        Private Sub OnRightClick()
            If _state > 0 Then
                _state = 0
                SetFirstPrompt()
            Else
                Cancel()
            End If
        End Sub

        '─────────────────────────────────────────────────────────────────────
        ' OnMouseMove — aggiorna preview
        '─────────────────────────────────────────────────────────────────────
        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            _currentPt = worldPt
            ' State 0 has no preview, so there is nothing to repaint yet.
            If _state >= 1 Then _canvas.Invalidate()
        End Sub

        '─────────────────────────────────────────────────────────────────────
        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            ' Non usato
        End Sub

        '─────────────────────────────────────────────────────────────────────
        Public Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then Cancel()
        End Sub

        ' ── Crea l'entità quota LINEARE o ALLINEATA ─────────────────────────
        Private Sub CreateAndFinish(offs As Double, linearIsH As Boolean)
            Dim ent As New DimensionEntity(_p1, _p2, offs)
            ApplyStyle(ent)
            ent.LinearIsHorizontal = linearIsH
            ' The entity is added and the document marked modified before RestartDimensioning,
            ' which replaces this command.
            Document.AddEntity(ent)
            Document.IsModified = True
            _canvas.Invalidate()
            RestartDimensioning()
        End Sub

        ' ── Crea l'entità quota ANGOLARE (AutoCAD 3-punti) ─────────────────
        Private Sub CreateAngularAndFinish(posPt As PointF)
            ' This overload takes three points: the vertex, then the end of each arm.
            Dim ent As New DimensionEntity(_p1, _p2, _p3)
            ' La posizione del cursore determina il raggio dell'arco di quota
            ent.Offset = ComputeAngularOffset(posPt)
            ' Calcola quale dei due angoli (acuto/ottuso) intercetta la posizione del cursore
            ent.AngularReflex = DimensionEntity.IsAngularReflexSide(_p1, _p2, _p3, posPt)
            ApplyStyle(ent)
            Document.AddEntity(ent)
            Document.IsModified = True
            _canvas.Invalidate()
            RestartDimensioning()
        End Sub

        Private Function ComputeAngularOffset(posPt As PointF) As Double
            ' The arc radius is the distance from the vertex to the cursor, never less than 3
            ' world units. A cursor 1.5 units from the vertex gives 3; at 12 units it gives 12.
            Dim effectiveR As Double = Math.Max(3.0, Dist(_p1, posPt))
            Return effectiveR
        End Function

        ' ── Crea la quota DIAMETRO (offset = 0) ────────────────────────────
        Private Sub CreateDiameterAndFinish()
            ' A diameter dimension has no offset. P1 is the centre and P2 is the clicked point on
            ' the circle.
            Dim ent As New DimensionEntity(_p1, _p2, 0.0)
            ent.DimType = DimensionType.Diametro
            ' ApplyStyle sets DimType again from the style, which is Diametro on this path.
            ApplyStyle(ent)
            Document.AddEntity(ent)
            Document.IsModified = True
            _canvas.Invalidate()
            RestartDimensioning()
        End Sub

        '─────────────────────────────────────────────────────────────────────
        ' Copia le proprietà dello stile selezionato sull'entità.
        '─────────────────────────────────────────────────────────────────────
        Private Sub ApplyStyle(ent As DimensionEntity)
            ent.DimType = _style.DimType
            ent.FontFamily = _style.FontFamily
            ent.FontBold = _style.FontBold
            ent.FontItalic = _style.FontItalic
            ent.TextColorArgb = _style.TextColorArgb
            ent.LineColorArgb = _style.LineColorArgb
            ent.TextHeight = _style.TextHeight
            ent.ArrowSize = _style.ArrowSize
            ent.ExtLineGap = _style.ExtLineGap
            ent.ExtLineOvershoot = _style.ExtLineOvershoot
            ent.Layer = _style.Layer
            ent.EntityColor = Document.CurrentColor
        End Sub

        '─────────────────────────────────────────────────────────────────────
        ' Preview
        '─────────────────────────────────────────────────────────────────────
        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            ' _style is Nothing when the style dialog was cancelled.
            If _style Is Nothing Then Return

            Select Case _style.DimType
                Case DimensionType.Allineata, DimensionType.Lineare
                    DrawPreviewAlignedLinear(g, vp)
                Case DimensionType.Angolare
                    DrawPreviewAngular(g, vp)
                Case DimensionType.Diametro
                    DrawPreviewDiameter(g, vp)
            End Select
        End Sub

        '─────────────────────────────────────────────────────────────────────
        ' Preview QUOTA LINEARE / ALLINEATA
        '─────────────────────────────────────────────────────────────────────
        Private Sub DrawPreviewAlignedLinear(g As Graphics, vp As Viewport)
            Using penDash As New Pen(Color.Yellow, 1.0F) With {
                .DashStyle = DashStyle.Dash
            }
                If _state = 1 Then
                    ' Linea dal punto 1 al cursore
                    g.DrawLine(penDash, vp.WorldToScreen(_p1), vp.WorldToScreen(_currentPt))

                ElseIf _state = 2 Then
                    ' Preview della quota in base al cursore
                    Dim linearIsH As Boolean = ComputeLinearIsH(_currentPt)
                    Dim offs As Double = ComputeOffset(_currentPt, linearIsH)
                    ' This is a throwaway entity, drawn only and never added to the document.
                    Dim prev = New DimensionEntity(_p1, _p2, offs)
                    prev.DimType = _style.DimType
                    prev.LinearIsHorizontal = linearIsH
                    ApplyPreviewStyle(prev)
                    prev.Draw(g, vp)

                    ' For a linear dimension the prompt is refreshed on every repaint in state 2,
                    ' so it always names the current orientation.
                    Dim orient As String = If(linearIsH, "ORIZZONTALE", "VERTICALE")
                    If _style.DimType = DimensionType.Lineare Then SetPrompt("QUOTA LINEARE: " & orient & " — click per confermare")

                    ' Mostra distanza tra i punti
                    ShowDistanceHint(g, vp, _p1, _p2)
                End If
            End Using
        End Sub

        '─────────────────────────────────────────────────────────────────────
        ' Preview QUOTA ANGOLARE (AutoCAD DIMANGULAR)
        ' state 0: nessun preview
        ' state 1: linea da vertice a P1
        ' state 2: linee vertice→P1 e vertice→P2
        ' state 3: arco completo con preview in base al cursore
        '─────────────────────────────────────────────────────────────────────
        Private Sub DrawPreviewAngular(g As Graphics, vp As Viewport)
            If _state = 3 Then
                ' Ora sposta il raggio: la posizione del cursore determina il raggio
                Dim prev = New DimensionEntity(_p1, _p2, _p3)
                prev.Offset = ComputeAngularOffset(_currentPt)
                ' Verifica se il cursore è sul lato "riflesso" dell'angolo
                prev.AngularReflex = DimensionEntity.IsAngularReflexSide(_p1, _p2, _p3, _currentPt)
                ApplyPreviewStyle(prev)
                prev.Draw(g, vp)
                SetPrompt("QUOTA ANGOLARE: Muovere il mouse per scegliere il raggio dell'arco, click per confermare")
            Else
                Using penDash As New Pen(Color.Yellow, 1.0F) With {
                    .DashStyle = DashStyle.Dash
                }
                    If _state = 1 Then
                        g.DrawLine(penDash, vp.WorldToScreen(_p1), vp.WorldToScreen(_currentPt))
                    ElseIf _state = 2 Then
                        g.DrawLine(penDash, vp.WorldToScreen(_p1), vp.WorldToScreen(_p2))
                        g.DrawLine(penDash, vp.WorldToScreen(_p1), vp.WorldToScreen(_currentPt))
                    End If
                End Using
            End If
        End Sub

        '─────────────────────────────────────────────────────────────────────
        ' Preview QUOTA DIAMETRO
        '─────────────────────────────────────────────────────────────────────
        Private Sub DrawPreviewDiameter(g As Graphics, vp As Viewport)
            If _state = 1 Then
                ' The cursor stands in for the edge point until the click fixes P2.
                Dim prev As New DimensionEntity(_p1, _currentPt, 0.0)
                prev.DimType = DimensionType.Diametro
                ApplyPreviewStyle(prev)
                prev.Draw(g, vp)
            End If
        End Sub

        '─────────────────────────────────────────────────────────────────────
        ' Stile preview (sempre giallo)
        '─────────────────────────────────────────────────────────────────────
        Private Sub ApplyPreviewStyle(ent As DimensionEntity)
            ' Line and text are forced to yellow. Layer and entity colour are not set because the
            ' preview is never stored.
            ent.LineColorArgb = Color.Yellow.ToArgb()
            ent.FontFamily = _style.FontFamily
            ent.FontBold = _style.FontBold
            ent.FontItalic = _style.FontItalic
            ent.TextColorArgb = Color.Yellow.ToArgb()
            ent.TextHeight = _style.TextHeight
            ent.ArrowSize = _style.ArrowSize
            ent.ExtLineGap = _style.ExtLineGap
            ent.ExtLineOvershoot = _style.ExtLineOvershoot
        End Sub

        ' ── Indicatore distanza durante il disegno ─────────────────────────
        Private Sub ShowDistanceHint(g As Graphics, vp As Viewport, a As PointF, b As PointF)
            ' The label goes at the screen midpoint of P1–P2, shifted 10 px right and 20 px up.
            Dim midW As New PointF((a.X + b.X) / 2.0F, (a.Y + b.Y) / 2.0F)
            Dim midS = vp.WorldToScreen(midW)
            Using fnt = New Font("Segoe UI", 8.0F)
                g.DrawString(String.Format("Distanza: {0:F2}", Dist(a, b)), fnt, Brushes.LightYellow, midS.X + 10.0F, midS.Y - 20.0F)
            End Using
        End Sub

        ' ── Calcola se la quota LINEARE è orizzontale ──────────────────────
        Private Function ComputeLinearIsH(mousePt As PointF) As Boolean
            ' The dimension is horizontal when the cursor is at least as far from the midpoint
            ' vertically as horizontally; a tie counts as horizontal. Example: P1(0,0), P2(10,0),
            ' cursor (7,4) gives |4| ≥ |2|, so horizontal.
            Dim midX As Single = (_p1.X + _p2.X) / 2.0F
            Dim midY As Single = (_p1.Y + _p2.Y) / 2.0F
            Return Math.Abs(mousePt.Y - midY) >= Math.Abs(mousePt.X - midX)
        End Function

        ' ── Calcola l'offset in base al movimento del mouse ────────────────
        Private Function ComputeOffset(mousePt As PointF, linearIsH As Boolean) As Double
            If _style.DimType = DimensionType.Lineare Then
                If linearIsH Then
                    ' Horizontal: the offset is the lower Y of the two points minus the cursor Y.
                    ' With Y values 10 and 30 and the cursor at Y=2, the offset is 8. Vertical:
                    ' the offset is the smaller X minus the cursor X.
                    Return CDbl(Math.Min(_p1.Y, _p2.Y)) - CDbl(mousePt.Y)
                Else
                    Return CDbl(Math.Min(_p1.X, _p2.X)) - CDbl(mousePt.X)
                End If
            Else
                ' Aligned: the offset is the signed distance of the cursor from the line P1→P2,
                ' measured along the unit normal (-dy, dx)/len. With P1(0,0) and P2(10,0) the
                ' normal is (0,1), so cursor (5,4) gives 4 and (5,-4) gives -4.
                Dim dx As Double = _p2.X - _p1.X
                Dim dy As Double = _p2.Y - _p1.Y
                Dim len As Double = Math.Sqrt(dx * dx + dy * dy)
                ' Coincident points give no direction, so a fixed offset of 10 is returned.
                If len < 0.0000000001 Then Return 10.0
                Dim perpX As Double = -dy / len
                Dim perpY As Double = dx / len
                Return (mousePt.X - _p1.X) * perpX + (mousePt.Y - _p1.Y) * perpY
            End If
        End Function

        Private Shared Function Dist(a As PointF, b As PointF) As Double
            Dim dx As Double = b.X - a.X : Dim dy As Double = b.Y - a.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        '─────────────────────────────────────────────────────────────────────
        Private Sub SetFirstPrompt()
            ' With no style, the Select runs on the enum's zero value.
            Select Case If(_style IsNot Nothing, _style.DimType, CType(Nothing, DimensionType))
                Case DimensionType.Allineata
                    SetPrompt("QUOTA ALLINEATA: Specificare il primo punto di misura")
                Case DimensionType.Lineare
                    SetPrompt("QUOTA LINEARE: Specificare il primo punto di misura")
                Case DimensionType.Angolare
                    SetPrompt("QUOTA ANGOLARE: Specificare il vertice dell'angolo")
                Case DimensionType.Diametro
                    SetPrompt("DIAMETRO: Specificare il centro del cerchio")
            End Select
        End Sub

    End Class
End Namespace
