' Interactive two-click circle tool: the first left click fixes the centre and the second gives a
' point whose distance from it becomes the radius. The new circle takes the document's current
' layer, colour, line type and weight. _state carries the step between mouse events, and mouse
' moves feed _currentPt. DrawPreview uses both to draw a rubber-band circle while the second point
' is awaited.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Entities

Namespace MiniCAD.Commands
Public Class DrawCircleCommand
    Inherits CommandBase

    ' States:
    '  0 = waiting for center
    '  1 = center set, waiting for radius point
    Private _state As Integer = 0
    ''' <summary>
    ''' Centre in world units, meaningful only while _state is 1.
    ''' </summary>
    Private _center As PointF
    Private _currentPt As PointF

    Public Sub New(canvas As Drawing.DrawingCanvas)
        MyBase.New(canvas)
    End Sub

    Public Overrides Sub Activate()
        MyBase.Activate()
        _state = 0
        SetPrompt("CERCHIO: Specificare il centro")
    End Sub

    Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
        If e.Button = MouseButtons.Left Then
            If _state = 0 Then
                _center = worldPt
                _currentPt = worldPt
                _state = 1
                SetPrompt("CERCHIO: Specificare il raggio")
            ElseIf _state = 1 Then
                ' The radius comes from the point given (clicked or typed). Centre (0,0) and
                ' point (3,4) give r = 5.
                Dim r As Double = Math.Sqrt(Math.Pow(worldPt.X - _center.X, 2) + Math.Pow(worldPt.Y - _center.Y, 2))
                ' A radius of 0.001 or less, such as a second click on the centre, is dropped
                ' without adding an entity. Either way the tool goes back to state 0 for a new
                ' circle.
                If r > 0.001 Then
                    Dim c As New CircleEntity(_center, r)
                    c.Layer = Document.CurrentLayer
                    c.EntityColor = Document.CurrentColor
                    c.LineType = Document.CurrentLineType
                    c.LineWeight = Document.CurrentLineWeight
                    Document.AddEntity(c)
                    _canvas.Invalidate()
                End If
                _state = 0
                SetPrompt("CERCHIO: Specificare il centro")
            End If
        ElseIf e.Button = MouseButtons.Right Then
            Cancel()
        End If
    End Sub

    Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
        _currentPt = worldPt
        ' The cursor is always tracked, but the canvas is repainted only while the preview is
        ' showing.
        If _state = 1 Then _canvas.Invalidate()
    End Sub

    Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
    End Sub

    Public Overrides Sub DrawPreview(g As Graphics, vp As Drawing.Viewport)
        If _state = 1 Then
            Dim r As Double = Math.Sqrt(Math.Pow(_currentPt.X - _center.X, 2) + Math.Pow(_currentPt.Y - _center.Y, 2))
            If r > 0.001 Then
                Dim cs = vp.WorldToScreen(_center)
                ' The circle is drawn through its screen bounding box: screen centre (100,100) and
                ' screen radius 20 give a rectangle at (80,80) with width and height 40.
                Dim rs As Single = CSng(vp.WorldLenToScreen(r))
                Using pen = New Pen(Color.Yellow, 1.0F) With {.DashStyle = DashStyle.Dash}
                    g.DrawEllipse(pen, cs.X - rs, cs.Y - rs, 2.0F * rs, 2.0F * rs)
                End Using
                ' Draw the radius line from centre to cursor
                Using pen2 = New Pen(Color.DimGray, 1.0F) With {.DashStyle = DashStyle.Dot}
                    g.DrawLine(pen2, cs, vp.WorldToScreen(_currentPt))
                End Using
            End If
        End If
    End Sub
End Class
End Namespace
