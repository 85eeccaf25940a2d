' Builds an arc in three left clicks: a center, then a start point whose distance from the center
' fixes the radius, then an end point that only supplies the end angle. _state drives the
' sequence. OnMouseMove keeps _currentPt current for DrawPreview, which shows a circle while the
' radius is still open and the dashed arc once the radius is fixed. After the third click the
' ArcEntity takes the document's current layer, color, line type and weight. The command then
' returns to state 0, so arcs can be drawn one after another until a non-left click cancels.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands

    ''' <summary>
    ''' Draws an arc via 3 steps:
    '''   1. Pick center
    '''   2. Pick radius/start point
    '''   3. Pick end point (arc drawn counter-clockwise from start to end)
    ''' </summary>
    Public Class DrawArcCommand
        Inherits CommandBase

        ' 0 = waiting center, 1 = waiting start point, 2 = waiting end point
        Private _state As Integer = 0
        Private _center As PointF
        Private _startPt As PointF
        Private _currentPt As PointF
        ''' <summary>
        ''' Set once from the start point and never changed by the end click, so the end point may
        ''' lie off the circle and only its direction counts.
        ''' </summary>
        Private _radius As Double

        Public Sub New(ByVal canvas As Drawing.DrawingCanvas)
            MyBase.New(canvas)
        End Sub

        Public Overrides Sub Activate()
            MyBase.Activate()
            _state = 0
            SetPrompt("ARCO: Specificare il centro")
        End Sub

        ''' <summary>
        ''' Any button other than left cancels the command, whatever step it is in.
        ''' </summary>
        Public Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
            If e.Button <> MouseButtons.Left Then
                Cancel()
                Return
            End If

            Select Case _state
                Case 0
                    _center = worldPt
                    _currentPt = worldPt
                    _state = 1
                    SetPrompt("ARCO: Specificare il punto iniziale")

                Case 1
                    ' The start point goes through ApplyAngleSnap relative to the center before
                    ' the radius is measured, so the radius matches what the preview showed.
                    _startPt = ApplyAngleSnap(_center, worldPt)
                    _radius = Math.Sqrt((_startPt.X - _center.X) ^ 2.0 + (_startPt.Y - _center.Y) ^ 2.0)
                    _currentPt = _startPt
                    _state = 2
                    SetPrompt("ARCO: Specificare il punto finale (CCW)")

                Case 2
                    _currentPt = ApplyAngleSnap(_center, worldPt)
                    ' Both angles are degrees from Atan2, in the range -180 to 180, and are passed
                    ' to ArcEntity unchanged.
                    Dim stA As Double = Math.Atan2(_startPt.Y - _center.Y, _startPt.X - _center.X) * 180 / Math.PI
                    Dim endA As Double = Math.Atan2(_currentPt.Y - _center.Y, _currentPt.X - _center.X) * 180 / Math.PI
                    Dim entity As New ArcEntity(_center, _radius, stA, endA)
                    entity.Layer = Document.CurrentLayer
                    entity.EntityColor = Document.CurrentColor
                    entity.LineType = Document.CurrentLineType
                    entity.LineWeight = Document.CurrentLineWeight
                    Document.AddEntity(entity)
                    _canvas.Invalidate()
                    _state = 0
                    SetPrompt("ARCO: Specificare il centro")
            End Select
        End Sub

        Public Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
            ' In state 0 there is no center yet, so the raw point is only stored and no repaint is
            ' requested.
            If _state = 1 OrElse _state = 2 Then
                worldPt = ApplyAngleSnap(_center, worldPt)
            End If
            _currentPt = worldPt
            If _state > 0 Then _canvas.Invalidate()
        End Sub

        Public Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal worldPt As PointF)
        End Sub

        Public Overrides Sub DrawPreview(ByVal g As System.Drawing.Graphics, ByVal vp As Drawing.Viewport)
            Using pen As New Pen(Color.Yellow, 1.0F) With {.DashStyle = DashStyle.Dash}
                If _state = 1 Then
                    ' The live radius comes from the cursor. Below 0.001 no circle is drawn, which
                    ' skips the degenerate ellipse right after the center click.
                    Dim r As Double = Math.Sqrt((_currentPt.X - _center.X) ^ 2.0 + (_currentPt.Y - _center.Y) ^ 2.0)
                    If r > 0.001 Then
                        Dim sc As PointF = vp.WorldToScreen(_center)
                        Dim sr As Single = CSng(vp.WorldLenToScreen(r))
                        g.DrawEllipse(pen, sc.X - sr, sc.Y - sr, 2 * sr, 2 * sr)
                    End If
                ElseIf _state = 2 Then
                    Dim stA As Double = Math.Atan2(_startPt.Y - _center.Y, _startPt.X - _center.X) * 180 / Math.PI
                    Dim endA As Double = Math.Atan2(_currentPt.Y - _center.Y, _currentPt.X - _center.X) * 180 / Math.PI
                    Dim sc As PointF = vp.WorldToScreen(_center)
                    Dim sr As Single = CSng(vp.WorldLenToScreen(_radius))
                    ' The sweep is kept in (0, 360]. Start 170 and end -170 give -340, and adding
                    ' 360 gives 20 degrees. Equal angles give 0, which becomes a full 360 circle.
                    Dim sweepAngle As Double = endA - stA
                    If sweepAngle <= 0 Then sweepAngle += 360
                    ' GDI+ DrawArc measures angles clockwise, so negating both the start and the
                    ' sweep draws the sweep counter-clockwise on screen.
                    g.DrawArc(pen, sc.X - sr, sc.Y - sr, 2 * sr, 2 * sr, CSng(-stA), CSng(-sweepAngle))
                End If
            End Using
        End Sub

    End Class

End Namespace
