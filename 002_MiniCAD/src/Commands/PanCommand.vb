' Pans the view while the left or middle mouse button is dragged, passing each move's pixel offset
' to the viewport and repainting. The cursor shows the mode: SizeAll while waiting, Hand while
' dragging, and Cross again once the command is deactivated or cancelled.
Imports System.Drawing

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Comando PAN: sposta la vista trascinando il mouse.
    ''' Utilizzabile sia trascinando con il tasto centrale,
    ''' sia come comando con tasto sinistro ("PAN" nella command bar).
    ''' </summary>
    Public Class PanCommand
        Inherits CommandBase

        Private _isDragging As Boolean = False
        Private _lastScreen As Point

        Public Sub New(canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _isDragging = False
            _canvas.Cursor = Cursors.SizeAll
            SetPrompt("PAN: Tenere premuto e trascinare  [Esc=fine]")
        End Sub

        Public Overrides Sub Deactivate()
            _canvas.Cursor = Cursors.Cross
            MyBase.Deactivate()
        End Sub

        Public Overrides Sub Cancel()
            _canvas.Cursor = Cursors.Cross
            MyBase.Cancel()
        End Sub

        Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
            If e.Button = MouseButtons.Left OrElse e.Button = MouseButtons.Middle Then
                _isDragging = True
                ' Screen coordinates are stored because panning shifts the world point under the
                ' cursor, which would skew world-based deltas.
                _lastScreen = e.Location
                _canvas.Cursor = Cursors.Hand
            End If
        End Sub

        Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
            If _isDragging Then
                Dim dx = e.X - _lastScreen.X
                Dim dy = e.Y - _lastScreen.Y
                ' The delta is measured from the previous move, not from the press, so each event
                ' pans only the new movement. Moving from (100,50) to (110,45) pans by (10,-5).
                Viewport.PanByPixels(dx, dy)
                _lastScreen = e.Location
                _canvas.Invalidate()
            End If
        End Sub

        Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
            If _isDragging Then
                _isDragging = False
                _canvas.Cursor = Cursors.SizeAll
            End If
        End Sub

    End Class

End Namespace
