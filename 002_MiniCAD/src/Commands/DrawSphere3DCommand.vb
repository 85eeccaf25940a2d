' Lets the user draw a sphere from a centre click and a click on its radius. Between the two
' clicks the radius point follows the mouse, and DrawPreview draws a dashed circle and radius line
' in screen space. The second click calls CreateSphere, which adds a SphereEntity3D with the
' current colour and layer without asking for any further value.
Imports System.Drawing
Imports System.Windows.Forms
Imports MiniCAD.Entities
Imports MiniCAD.Drawing

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando per disegnare una sfera 3D.
    ''' Click 1 = centro, Click 2 = punto sul raggio.
    ''' </summary>
    Public Class DrawSphere3DCommand
        Inherits CommandBase

        ''' <summary>
        ''' 0 waits for the centre; 1 means the centre is fixed and the radius point tracks the
        ''' cursor.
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
            SetPrompt("SFERA 3D: Punto centro")
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                Select Case _state
                    Case 0
                        _center = worldPt
                        _radiusPt = worldPt
                        _state = 1
                        SetPrompt("SFERA 3D: Punto sul raggio")
                    Case 1
                        _radiusPt = worldPt
                        CreateSphere()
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

        Private Sub CreateSphere()
            Dim dx As Double = _radiusPt.X - _center.X
            Dim dy As Double = _radiusPt.Y - _center.Y
            ' The radius is the planar distance between the clicks: centre (2,2) and (5,6) give 5.
            Dim r = Math.Sqrt(dx * dx + dy * dy)
            ' Below 0.001 the command restarts at the centre prompt and stays active.
            If r < 0.001 Then
                _state = 0 : SetPrompt("SFERA 3D: Punto centro") : Return
            End If

            ' Centro a quota Z=0 nel piano XY
            Dim sphere As New SphereEntity3D(_center.X, _center.Y, 0, r)
            sphere.EntityColor = Document.CurrentColor
            sphere.Layer = Document.CurrentLayer
            Document.AddEntity(sphere)
            _canvas.Invalidate()
            ' Unlike the other solids there is no dialog, so the command ends right after the
            ' entity is added.
            Finish()
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Viewport)
            If _state = 1 Then
                Dim sc = vp.WorldToScreen(CDbl(_center.X), CDbl(_center.Y))
                Dim sr = vp.WorldToScreen(CDbl(_radiusPt.X), CDbl(_radiusPt.Y))
                ' The radius is measured in pixels after conversion, so the circle matches the
                ' zoom.
                Dim pr = CSng(Math.Sqrt((sr.X - sc.X) ^ 2 + (sr.Y - sc.Y) ^ 2))
                Using pen As New Pen(Color.Yellow, 1) With {.DashStyle = Drawing2D.DashStyle.Dash}
                    g.DrawEllipse(pen, sc.X - pr, sc.Y - pr, pr * 2, pr * 2)
                    g.DrawLine(pen, sc, sr)
                End Using
            End If
        End Sub
    End Class

End Namespace
