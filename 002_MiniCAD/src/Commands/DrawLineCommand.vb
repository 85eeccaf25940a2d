' Interactive chained line tool: the first left click sets a start point, and each further left
' click commits an angle-snapped line from the previous point, which then becomes the next start.
' Enter, Space or a right click ends the chain and returns to waiting for a first point. Escape,
' or a right click with no chain pending, calls Cancel. While a start point is held, mouse moves
' store a snapped cursor point that DrawPreview draws as a dashed rubber band.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Entities

Namespace MiniCAD.Commands
Public Class DrawLineCommand
    Inherits CommandBase

    Private _state As Integer = 0 ' 0=waiting start, 1=waiting end
    Private _startPt As PointF    ' first point (world)
    Private _currentPt As PointF  ' cursor position (world) — for preview

    Public Sub New(canvas As Drawing.DrawingCanvas)
        MyBase.New(canvas)
    End Sub

    Public Overrides Sub Activate()
        MyBase.Activate()
        _state = 0
        SetPrompt("LINEA: Specificare il primo punto")
    End Sub

    Public Overrides Sub OnMouseDown(e As MouseEventArgs, worldPt As PointF)
        If e.Button = MouseButtons.Left Then
            If _state = 0 Then
                ' First click: set start point
                _startPt = worldPt
                _currentPt = worldPt
                _state = 1
                SetPrompt("LINEA: Specificare il punto successivo  [Invio=fine]")
            ElseIf _state = 1 Then
                ' Second click: commit line and prepare the next segment.
                worldPt = ApplyAngleSnap(_startPt, worldPt)
                Dim ln As New LineEntity(_startPt, worldPt)
                ln.Layer = Document.CurrentLayer
                ln.EntityColor = Document.CurrentColor
                ln.LineType = Document.CurrentLineType
                ln.LineWeight = Document.CurrentLineWeight
                Document.AddEntity(ln)
                _canvas.Invalidate()
                ' Chain: next segment starts from this endpoint.
                _startPt = worldPt
                SetPrompt("LINEA: Specificare il punto successivo  [Invio=fine]")
            End If
        ElseIf e.Button = MouseButtons.Right Then
            If _state = 1 Then
                ' Right-click while in second-point state: cancel the current segment only.
                _state = 0
                SetPrompt("LINEA: Specificare il primo punto")
            Else
                Cancel()
            End If
        End If
    End Sub

    Public Overrides Sub OnMouseMove(e As MouseEventArgs, worldPt As PointF)
        ' Only the second point of each segment is snapped; the first point of a chain is used
        ' exactly as clicked.
        If _state = 1 Then worldPt = ApplyAngleSnap(_startPt, worldPt)
        _currentPt = worldPt
        If _state = 1 Then _canvas.Invalidate()
    End Sub

    Public Overrides Sub OnMouseUp(e As MouseEventArgs, worldPt As PointF)
    End Sub

    Public Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            Cancel()
        ElseIf e.KeyCode = Keys.Return OrElse e.KeyCode = Keys.Space Then
            ' Finish the current chain and return to waiting state.
            If _state = 1 Then
                _state = 0
                SetPrompt("LINEA: Specificare il primo punto")
                ' Repaint so the dashed preview of the abandoned segment disappears.
                _canvas.Invalidate()
            End If
        End If
    End Sub

    Public Overrides Sub DrawPreview(g As Graphics, vp As Drawing.Viewport)
        If _state = 1 Then
            Dim p1 = vp.WorldToScreen(_startPt)
            Dim p2 = vp.WorldToScreen(_currentPt)
            Using pen = New Pen(Color.Yellow, 1.0F) With {.DashStyle = DashStyle.Dash}
                g.DrawLine(pen, p1, p2)
            End Using
        End If
    End Sub

End Class
End Namespace
