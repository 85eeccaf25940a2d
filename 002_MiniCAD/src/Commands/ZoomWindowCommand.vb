' Zooms the view to a rectangle picked with two left clicks in world coordinates. _state 0 waits
' for the first corner. _state 1 draws a dashed preview from that corner to the cursor until the
' second click zooms and finishes the command. A right click cancels at either step.
Imports System.Drawing
Imports MiniCAD.Drawing

Namespace MiniCAD.Commands

    ''' <summary>
    ''' ZOOM FINESTRA: seleziona prima i due angoli nel mondo, poi zooma su quel rettangolo.
    ''' </summary>
    Public Class ZoomWindowCommand
        Inherits CommandBase

        Private _state As Integer = 0            ' 0=primo angolo, 1=secondo angolo
        Private _corner1 As PointF
        Private _currentPt As PointF

        Public Sub New(canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            SetPrompt("ZOOM FINESTRA: Specificare il primo angolo")
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                If _state = 0 Then
                    _corner1 = worldPt
                    _currentPt = worldPt
                    _state = 1
                    SetPrompt("ZOOM FINESTRA: Specificare l'angolo opposto")
                ElseIf _state = 1 Then
                    ' The corners are normalised so the rectangle is valid whichever order the
                    ' user clicked them in.
                    Dim x1 As Double = Math.Min(_corner1.X, worldPt.X)
                    Dim y1 As Double = Math.Min(_corner1.Y, worldPt.Y)
                    Dim x2 As Double = Math.Max(_corner1.X, worldPt.X)
                    Dim y2 As Double = Math.Max(_corner1.Y, worldPt.Y)
                    ' Degenerate rectangles are skipped, but the command still finishes. For
                    ' example, corners (5,5) and (5.0005,20) give a width of 0.0005, so the view
                    ' stays as it was.
                    If (x2 - x1) > 0.001 AndAlso (y2 - y1) > 0.001 Then
                        Viewport.ZoomToRect(x1, y1, x2, y2)
                    End If
                    _canvas.Invalidate()
                    Me.Finish()
                End If
            ElseIf e.Button = MouseButtons.Right Then
                Me.Cancel()
            End If
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            _currentPt = worldPt
            If _state = 1 Then _canvas.Invalidate()
        End Sub

        ''' <summary>
        ''' Corners are taken on button press, so releasing the button does nothing.
        ''' </summary>
        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
        End Sub

        Public Overrides Sub DrawPreview(g As Graphics, vp As Drawing.Viewport)
            If _state = 1 Then
                Dim sp1 = vp.WorldToScreen(_corner1)
                Dim sp2 = vp.WorldToScreen(_currentPt)
                ' Built in screen coordinates from min and absolute values so the outline draws in
                ' any drag direction.
                Dim rect = New RectangleF(Math.Min(sp1.X, sp2.X), Math.Min(sp1.Y, sp2.Y),
                                          Math.Abs(sp2.X - sp1.X), Math.Abs(sp2.Y - sp1.Y))
                Using pen As New Pen(Color.Orange, 1) With {.DashStyle = Drawing2D.DashStyle.Dash}
                    g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height)
                End Using
            End If
        End Sub

    End Class

End Namespace
