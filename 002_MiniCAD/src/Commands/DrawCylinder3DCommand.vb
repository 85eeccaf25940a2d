' Lets the user draw a vertical cylinder from a base centre, a rim point and a typed height. It
' uses the same two-click state machine and dashed circle preview as the cone command. The height
' comes from DimensionDialog3D in millimetres, and a CylinderEntity3D is then added on the current
' colour and layer.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Entities
Imports MiniCAD.Drawing

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando per disegnare un cilindro 3D.
    ''' Click 1 = centro base, Click 2 = punto sul raggio → chiede H.
    ''' La Z base è 0, il disco superiore è a Z=H.
    ''' </summary>
    Public Class DrawCylinder3DCommand
        Inherits CommandBase

        ''' <summary>
        ''' 0 waits for the base centre; 1 means the centre is fixed and the rim point tracks the
        ''' mouse.
        ''' </summary>
        Private _state As Integer = 0
        Private _center As PointF
        Private _radiusPt As PointF

        Public Sub New(canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            SetPrompt("CILINDRO 3D: Punto centro base")
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                Select Case _state
                    Case 0
                        _center = worldPt
                        _radiusPt = worldPt
                        _state = 1
                        SetPrompt("CILINDRO 3D: Punto sul raggio")
                    Case 1
                        _radiusPt = worldPt
                        AskHeightAndCreate()
                End Select
            End If
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            If _state = 1 Then
                _radiusPt = worldPt
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Private Sub AskHeightAndCreate()
            Dim dx As Double = _radiusPt.X - _center.X
            Dim dy As Double = _radiusPt.Y - _center.Y
            ' The radius is the planar distance between the clicks: centre (1,1) and rim (1,6)
            ' give 5.
            Dim r = Math.Sqrt(dx * dx + dy * dy)
            ' A near-zero radius restarts from the centre prompt instead of creating a degenerate
            ' solid.
            If r < 0.001 Then
                _state = 0 : SetPrompt("CILINDRO 3D: Punto centro base") : Return
            End If

            ' Twice the radius is proposed as the height, so a radius of 5 offers 10 millimetres,
            ' shown converted to the display units.
            Using dlg As New DimensionDialog3D("Altezza cilindro (H)", r * 2, Document.Units)
                If dlg.ShowDialog(_canvas) <> DialogResult.OK Then
                    ' Cancelling the dialog ends the command without adding anything.
                    Finish() : Return
                End If
                Dim h = dlg.Value
                ' A non-positive result falls back to the diameter.
                If h <= 0 Then h = r * 2

                ' Cilindro: punto base a Z=0, altezza h
                Dim cyl As New CylinderEntity3D(_center.X, _center.Y, 0, r, h)
                cyl.EntityColor = Document.CurrentColor
                cyl.Layer = Document.CurrentLayer
                Document.AddEntity(cyl)
                _canvas.Invalidate()
            End Using
            Finish()
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            If _state = 1 Then
                Dim sc = vp.WorldToScreen(CDbl(_center.X), CDbl(_center.Y))
                Dim sr = vp.WorldToScreen(CDbl(_radiusPt.X), CDbl(_radiusPt.Y))
                ' The radius is measured in screen space, so the preview circle follows the
                ' current zoom.
                Dim pr = CSng(Math.Sqrt((sr.X - sc.X) ^ 2 + (sr.Y - sc.Y) ^ 2))
                Using pen As New Pen(Color.Yellow, 1) With {.DashStyle = Drawing2D.DashStyle.Dash}
                    g.DrawEllipse(pen, sc.X - pr, sc.Y - pr, pr * 2, pr * 2)
                    g.DrawLine(pen, sc, sr)
                End Using
            End If
        End Sub
    End Class

End Namespace
