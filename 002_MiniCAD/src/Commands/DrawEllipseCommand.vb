Option Strict On
Option Explicit On

Imports MiniCAD.Entities

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando ELLISSE — limitato alle ellissi standard AutoCAD/DXF (dotate di
    ''' asse maggiore, origine, rapporto e angoli di inizio/fine), non a forme libere.
    ''' Flusso: centro, estremo del primo asse (definisce asse maggiore e angolo di rotazione),
    ''' poi distanza dell'altro semiasse dal centro (definisce l'asse minore).
    ''' </summary>
    Public Class DrawEllipseCommand
        Inherits CommandBase

        ''' <summary>
        ''' 0 waits for the centre, 1 for the axis end, 2 for the other half-axis.
        ''' </summary>
        Private _state As Integer = 0
        Private _center As PointF
        Private _axisEnd As PointF
        Private _currentPt As PointF

        Public Sub New(ByVal canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            SetPrompt("ELLISSE: Specificare il centro")
        End Sub

        Public Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
            ' A right click cancels at any step.
            If e.Button = System.Windows.Forms.MouseButtons.Right Then Cancel() : Return
            If e.Button = System.Windows.Forms.MouseButtons.Left Then

                Select Case _state

                    Case 0     ' ── primo punto: centro ─────────────────────────────────
                        _center = worldPt
                        _currentPt = worldPt
                        _state = 1
                        SetPrompt("ELLISSE: Specificare l'estremo del primo asse  [SHIFT = blocco 45°]")

                    Case 1     ' ── estremo del primo asse (rotazione + asse maggiore) ──
                        ' Snap is relative to the centre. A pick within 0.001 of the centre is
                        ' ignored and the step repeats.
                        Dim p2 As PointF = CommandBase.ApplyAngleSnap(_center, worldPt)
                        If Dist(_center, p2) > 0.001 Then
                            _axisEnd = p2
                            _currentPt = worldPt
                            _state = 2
                            SetPrompt("ELLISSE: Specificare la lunghezza dell'altro semiasse")
                        End If

                    Case 2     ' ── lunghezza dell'altro semiasse (asse minore) ───────────
                        ' Nothing means the point lies on the axis line; the click is ignored and
                        ' the step repeats.
                        Dim ell = BuildEllipse(worldPt)
                        If ell IsNot Nothing Then
                            ell.Layer = Document.CurrentLayer
                            ell.EntityColor = Document.CurrentColor
                            ell.LineType = Document.CurrentLineType
                            ell.LineWeight = Document.CurrentLineWeight
                            Document.AddEntity(ell)
                            _canvas.Invalidate()
                            _state = 0
                            Finish()
                        End If

                End Select

            End If
        End Sub

        Public Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
            ' Snap applies only while choosing the axis end, so the guide line matches what the
            ' click will store; the half-axis point stays free.
            _currentPt = If(_state = 1, CommandBase.ApplyAngleSnap(_center, worldPt), worldPt)
            If _state > 0 Then _canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
        End Sub

        ''' <summary>Costruisce l'ellisse standard a partire dalle fasi acquisite: la distanza del punto minorPt dalla retta d'asse diventa il semiasse minore.</summary>
        Private Function BuildEllipse(ByVal minorPt As PointF) As EllipseEntity
            ' (dx, dy) is the major-axis vector from the centre, as the entity receives it; a is
            ' its length.
            Dim dx As Double = _axisEnd.X - _center.X
            Dim dy As Double = _axisEnd.Y - _center.Y
            Dim a As Double = Math.Sqrt(dx * dx + dy * dy)
            If a <= 0.001 Then Return Nothing

            Dim ex As Double = minorPt.X - _center.X
            Dim ey As Double = minorPt.Y - _center.Y
            ' Distanza del punto minorPt dalla retta passante per centro e _axisEnd:
            ' è automaticamente perpendicolare alla retta, quindi funge da semiasse minore.
            Dim b As Double = Math.Abs(ex * dy - ey * dx) / a

            ' Example: centre (0,0), axis end (4,0), pick (1,2): a = 4, b = |1·0 − 2·4| / 4 = 2,
            ' ratio 0.5.
            If b <= 0.001 Then Return Nothing
            ' b equal to a gives ratio 1 with no swap. Example of a swap: axis end (2,0), pick
            ' (0,5): a = 2, b = 5, major vector (0,5), ratio 0.4.
            If b <= a Then
                ' Start 0 and end 2π make the ellipse closed.
                Return New EllipseEntity(_center, dx, dy, b / a, 0.0, 2.0 * Math.PI)
            Else
                ' Asse minore piu' lungo del maggiore: il DXF richiede ratio <= 1, quindi i
                ' ruoli degli assi vengono scambiati (nuovo maggiore = b, ruotato di 90°).
                Dim nx As Double = -dy / a * b
                Dim ny As Double = dx / a * b
                Return New EllipseEntity(_center, nx, ny, a / b, 0.0, 2.0 * Math.PI)
            End If
        End Function

        Private Shared Function Dist(ByVal p As PointF, ByVal q As PointF) As Double
            Return Math.Sqrt((q.X - p.X) ^ 2 + (q.Y - p.Y) ^ 2)
        End Function

        Public Overrides Sub DrawPreview(ByVal g As System.Drawing.Graphics, ByVal vp As Drawing.Viewport)
            If _state = 0 Then Return
            Dim center = vp.WorldToScreen(_center)
            Using ghost As New Pen(Color.DimGray, 1.0F)
                ghost.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
                ' Returning inside Using still disposes the pen.
                If _state = 1 Then
                    g.DrawLine(ghost, center, vp.WorldToScreen(_currentPt))
                    Return
                End If
                g.DrawLine(ghost, center, vp.WorldToScreen(_axisEnd))
                g.DrawLine(ghost, center, vp.WorldToScreen(_currentPt))
            End Using
            ' This is the same construction as the final click, so the preview shows exactly what
            ' will be added. It gets no layer and is never added to the document.
            Dim ell = BuildEllipse(_currentPt)
            If ell IsNot Nothing Then
                ell.EntityColor = Color.Yellow
                ell.LineType = Document.CurrentLineType
                ell.LineWeight = Document.CurrentLineWeight
                ell.Draw(g, vp)
            End If
        End Sub

    End Class

End Namespace
