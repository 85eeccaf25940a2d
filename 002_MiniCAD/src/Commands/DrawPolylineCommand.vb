' Collects clicked points into a polyline. Each left click appends a vertex snapped relative to
' the previous one, and DrawPreview shows the placed segments plus a rubber band to the cursor.
' Right click, Enter or Space commit the polyline open, the C key commits it closed, and Escape
' cancels. After a commit the vertex list is emptied and the command keeps running, so further
' polylines can be drawn without reactivating it.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Draws a polyline entity (sequential segments, optionally closed).
    ''' Left-click to add points, Right-click, Enter or Space to finish, Escape to cancel.
    ''' Press C to close the polygon.
    ''' </summary>
    Public Class DrawPolylineCommand
        Inherits CommandBase

        ''' <summary>
        ''' Vertices of the polyline under construction. An empty list means no point has been
        ''' picked yet and nothing is previewed.
        ''' </summary>
        Private _vertices As New List(Of PointF)
        Private _currentPt As PointF

        Public Sub New(ByVal canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _vertices.Clear()
            SetPrompt("POLINEA: Specificare il primo punto")
        End Sub

        Public Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
            If e.Button = MouseButtons.Left Then
                If _vertices.Count > 0 Then
                    ' The first vertex is taken raw. Later ones are snapped around the last placed
                    ' vertex, the same reference OnMouseMove uses, so the click lands where the
                    ' preview pointed.
                    worldPt = ApplyAngleSnap(_vertices(_vertices.Count - 1), worldPt)
                End If
                _vertices.Add(worldPt)
                _currentPt = worldPt
                ' The prompt changes only on the first vertex; later clicks keep it.
                If _vertices.Count = 1 Then
                    SetPrompt("POLINEA: Specificare il punto successivo  [C=chiudi  Invio=fine]")
                End If
                _canvas.Invalidate()

            ElseIf e.Button = MouseButtons.Right Then
                ' Right click commits the polyline here rather than cancelling.
                CommitPolyline(False)
            End If
        End Sub

        Public Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
            If _vertices.Count > 0 Then
                worldPt = ApplyAngleSnap(_vertices(_vertices.Count - 1), worldPt)
            End If
            _currentPt = worldPt
            If _vertices.Count > 0 Then _canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
        End Sub

        Public Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                Cancel()
                Return
            End If
            If e.KeyCode = Keys.Return OrElse e.KeyCode = Keys.Space Then
                CommitPolyline(False)
            End If
        End Sub

        Public Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
            ' Either letter case closes the polyline. No vertex is added at the cursor, so the
            ' closing edge runs from the last clicked vertex back to the first.
            If e.KeyChar = "C"c OrElse e.KeyChar = "c"c Then
                CommitPolyline(True)
            End If
        End Sub

        Private Sub CommitPolyline(ByVal close As Boolean)
            ' Fewer than two vertices produce no entity, but the list is still cleared, so an
            ' early Enter or C simply restarts the picking.
            If _vertices.Count >= 2 Then
                Dim entity As New PolylineEntity(_vertices, close)
                entity.Layer = Document.CurrentLayer
                entity.EntityColor = Document.CurrentColor
                entity.LineType = Document.CurrentLineType
                entity.LineWeight = Document.CurrentLineWeight
                Document.AddEntity(entity)
                _canvas.Invalidate()
            End If
            _vertices.Clear()
            If IsActive Then SetPrompt("POLINEA: Specificare il primo punto")
        End Sub

        Public Overrides Sub DrawPreview(ByVal g As System.Drawing.Graphics, ByVal vp As Drawing.Viewport)
            If _vertices.Count = 0 Then Return
            Using pen As New Pen(Color.Yellow, 1.0F) With {.DashStyle = DashStyle.Dash}
                For i As Integer = 0 To _vertices.Count - 2
                    g.DrawLine(pen, vp.WorldToScreen(_vertices(i)), vp.WorldToScreen(_vertices(i + 1)))
                Next
                ' Rubber band from the last placed vertex to the snapped cursor point.
                g.DrawLine(pen, vp.WorldToScreen(_vertices(_vertices.Count - 1)), vp.WorldToScreen(_currentPt))
            End Using
        End Sub

    End Class

End Namespace
