' Draws a rectangle as a closed four-vertex PolylineEntity in three left clicks. The first click
' sets a corner used as the pivot, the second sets the opposite corner and so the signed width and
' height, and the third sets the rotation from its direction relative to the pivot. DrawPreview
' shows an axis-aligned rubber band during sizing, then the rotated outline with a guide line and
' a pivot marker. CurrentAngleDeg feeds both that preview and CreateRect, so the committed shape
' matches the preview for the same pointer and Shift state. After a commit the command returns to
' state 0 for another rectangle; right click cancels.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Rectangular shape tool.
    ''' Step 1: click the first corner.
    ''' Step 2: click the opposite corner to set width/height.
    ''' Step 3: move the mouse freely to rotate the rectangle, click once to confirm.
    ''' </summary>
    Public Class DrawRectangleCommand
        Inherits CommandBase

        ' 0 = waiting for origin, 1 = waiting for size, 2 = waiting for rotation
        Private _state As Integer = 0

        Private _origin As PointF
        ''' <summary>
        ''' Width and height are signed offsets from _origin, so the rectangle may extend left or up
        ''' from the first click. For example, origin (10,10) and a click at (4,13) give width -6
        ''' and height 3.
        ''' </summary>
        Private _width As Double
        Private _height As Double
        Private _currentPt As PointF

        ''' <summary>
        ''' Angle step in degrees applied while Shift is held during rotation.
        ''' </summary>
        Private Const SnapAngleStep As Double = 45.0


        Public Sub New(ByVal canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub


        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            SetPrompt("RETTANGOLO: Specificare l'angolo superiore sinistro")
        End Sub


        Public Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                Select Case _state
                    Case 0
                        _origin = worldPt
                        _currentPt = worldPt
                        _state = 1
                        SetPrompt("RETTANGOLO: Specificare la dimensione")

                    Case 1
                        Dim w As Double = worldPt.X - _origin.X
                        Dim h As Double = worldPt.Y - _origin.Y
                        ' A click on the first corner itself is ignored. Only one of the two sizes
                        ' has to be non-zero, so a zero-height rectangle is still accepted.
                        If Math.Abs(w) < 0.000001 AndAlso Math.Abs(h) < 0.000001 Then Return
                        _width = w
                        _height = h
                        _currentPt = worldPt
                        _state = 2
                        SetPrompt("RETTANGOLO: Muovere il mouse per ruotare (SHIFT=blocca a 45°), clic per confermare")

                    Case 2
                        ' The angle comes from the point given (clicked or typed).
                        _currentPt = worldPt
                        CreateRect(CurrentAngleDeg())
                        _state = 0
                        SetPrompt("RETTANGOLO: Specificare l'angolo superiore sinistro")
                End Select

            ElseIf e.Button = MouseButtons.Right Then
                Cancel()
            End If
        End Sub


        Public Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
            ' No angle snap is applied in this command; in state 0 the point is only stored.
            _currentPt = worldPt
            If _state > 0 Then _canvas.Invalidate()
        End Sub


        Public Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
        End Sub


        Private Function CurrentAngleDeg() As Double
            Dim dx As Double = _currentPt.X - _origin.X
            Dim dy As Double = _currentPt.Y - _origin.Y
            ' A pointer on the pivot gives 0 degrees instead of a meaningless Atan2 direction.
            If Math.Abs(dx) < 0.000000001 AndAlso Math.Abs(dy) < 0.000000001 Then Return 0.0
            ' The angle is absolute from the +X axis, not relative to the size click. With origin
            ' (0,0) and pointer (10,5) it is about 26.57 degrees, so the outline turns as soon as
            ' the pointer leaves the +X direction.
            Dim a As Double = Math.Atan2(dy, dx) * 180.0 / Math.PI
            If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                ' Shift rounds to the nearest multiple of 45: 50 becomes 45 and 70 becomes 90.
                ' Math.Round rounds halves to even, so 22.5 becomes 0. The live modifier state is
                ' read, so Shift at click time decides the committed angle.
                a = Math.Round(a / SnapAngleStep) * SnapAngleStep
            End If
            Return a
        End Function

        Private Shared Function RotatePointLocal(ByVal p As PointF, ByVal pivot As PointF, ByVal angleDeg As Double) As PointF
            Dim rad As Double = angleDeg * Math.PI / 180.0
            Dim cosA As Double = Math.Cos(rad)
            Dim sinA As Double = Math.Sin(rad)
            Dim dx As Double = p.X - pivot.X
            Dim dy As Double = p.Y - pivot.Y
            ' Standard 2D rotation about the pivot: x' = dx cos − dy sin and y' = dx sin + dy cos.
            ' Rotating (1,0) by 90 about (0,0) gives (0,1).
            Return New PointF(CSng(pivot.X + dx * cosA - dy * sinA), CSng(pivot.Y + dx * sinA + dy * cosA))
        End Function


        Private Function ComputeRectVertices(ByVal angleDeg As Double) As List(Of PointF)
            ' Corners run origin, +width, +width+height, +height, so the polyline edges follow the
            ' perimeter. Rotating about _origin keeps the first corner fixed.
            Dim corners() As PointF = {
                New PointF(_origin.X, _origin.Y),
                New PointF(_origin.X + _width, _origin.Y),
                New PointF(_origin.X + _width, _origin.Y + _height),
                New PointF(_origin.X, _origin.Y + _height)
            }
            Dim result As New List(Of PointF)
            For Each c As PointF In corners
                result.Add(RotatePointLocal(c, _origin, angleDeg))
            Next
            Return result
        End Function


        Private Sub CreateRect(ByVal angleDeg As Double)
            Dim entity As New PolylineEntity(ComputeRectVertices(angleDeg), True)
            entity.Layer = Document.CurrentLayer
            entity.EntityColor = Document.CurrentColor
            entity.LineType = Document.CurrentLineType
            entity.LineWeight = Document.CurrentLineWeight
            Document.AddEntity(entity)
            _canvas.InvalidateScene()
        End Sub


        Public Overrides Sub DrawPreview(ByVal g As System.Drawing.Graphics, ByVal vp As Drawing.Viewport)
            Select Case _state
                Case 1
                    ' rubber-band rect while waiting for opposite corner
                    Dim sp1 As PointF = vp.WorldToScreen(_origin)
                    Dim sp2 As PointF = vp.WorldToScreen(_currentPt)
                    Using pen As New Pen(Color.Yellow, 1.0F) With {.DashStyle = DashStyle.Dash}
                        ' Screen corners are normalized with Min and Abs because the size may have
                        ' been picked in any direction, while DrawRectangle takes a top-left
                        ' corner with a positive size.
                        g.DrawRectangle(pen, Math.Min(sp1.X, sp2.X), Math.Min(sp1.Y, sp2.Y), Math.Abs(sp2.X - sp1.X), Math.Abs(sp2.Y - sp1.Y))
                    End Using

                Case 2
                    ' live rotated preview with a snap guide line and a pivot marker
                    Dim angleDeg As Double = CurrentAngleDeg()
                    Dim verts As List(Of PointF) = ComputeRectVertices(angleDeg)
                    Dim screenVerts(verts.Count - 1) As PointF
                    For i As Integer = 0 To verts.Count - 1
                        screenVerts(i) = vp.WorldToScreen(verts(i))
                    Next

                    ' rectangle outline
                    Using pen As New Pen(Color.Yellow, 1.0F) With {.DashStyle = DashStyle.Dash}
                        g.DrawPolygon(pen, screenVerts)
                    End Using

                    Dim sp As PointF = vp.WorldToScreen(_origin)
                    Dim sc As PointF = vp.WorldToScreen(_currentPt)

                    ' snap guide line from pivot to current pointer
                    Using pen As New Pen(Color.LightGreen, 1.0F) With {.DashStyle = DashStyle.Dash}
                        g.DrawLine(pen, sp, sc)
                    End Using

                    ' pivot marker
                    Using pen As New Pen(Color.LightGreen, 1.0F)
                        g.DrawLine(pen, sp.X - 4.0F, sp.Y, sp.X + 4.0F, sp.Y)
                        g.DrawLine(pen, sp.X, sp.Y - 4.0F, sp.X, sp.Y + 4.0F)
                    End Using
            End Select
        End Sub


    End Class

End Namespace
