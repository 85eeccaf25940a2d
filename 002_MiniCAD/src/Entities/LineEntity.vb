' Models a straight segment between two XY points, with a separate Z at each end, and fills in the
' EntityBase contract for drawing, picking, snapping, grip editing and transforms. Drawing goes
' through the shared 3D viewport context only when its 3D view is active, and otherwise through
' the plain 2D viewport. Move, Rotate, Scale, Mirror and grip edits change only the XY points, so
' StartZ and EndZ keep their values. GetGripPoints produces the kind and index pairs that
' ApplyGripEdit later reads back.
Imports System.Drawing
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities

    Public Class LineEntity
        Inherits EntityBase

        Public Property StartPoint As PointF
        Public Property EndPoint As PointF
        ''' <summary>
        ''' Read only by the 3D projection in Draw and carried over by Clone; hit testing, bounds
        ''' and snaps all ignore Z.
        ''' </summary>
        Public Property StartZ As Double = 0.0
        Public Property EndZ As Double = 0.0

        Public Sub New(start As PointF, endPt As PointF)
            StartPoint = start
            EndPoint = endPt
        End Sub

        Public Overrides Function EntityType() As String
            Return "LINE"
        End Function

        Public Overrides Sub Draw(g As Graphics, vp As Viewport)
            If Not IsVisible Then Return

            Dim p1 As PointF, p2 As PointF
            Dim vp3D = Viewport3DContext.Current
            ' Both checks are needed: a context can be present while its 3D view is off, and then
            ' the line falls back to 2D screen mapping.
            If vp3D IsNot Nothing AndAlso vp3D.Is3DViewActive Then
                p1 = vp3D.Project(StartPoint.X, StartPoint.Y, StartZ, vp)
                p2 = vp3D.Project(EndPoint.X, EndPoint.Y, EndZ, vp)
            Else
                p1 = vp.WorldToScreen(StartPoint)
                p2 = vp.WorldToScreen(EndPoint)
            End If

            ' The base MakePen picks cyan when selected, yellow at 2 px when hovered, and
            ' otherwise EntityColor; all three turn black in print mode.
            Using pen = MakePen()
                g.DrawLine(pen, p1, p2)
            End Using

            If IsSelected Then
                DrawGrips(g, vp)
            End If
        End Sub

        Private Sub DrawGrips(g As Graphics, vp As Viewport)
            ' Grips always use the 2D mapping of the XY points, even in the 3D branch above.
            DrawGrip(g, vp.WorldToScreen(StartPoint))
            DrawGrip(g, vp.WorldToScreen(EndPoint))
        End Sub

        Private Shared Sub DrawGrip(g As Graphics, screenPt As PointF)
            Dim size As Single = 6
            g.FillRectangle(Brushes.Blue, screenPt.X - size / 2, screenPt.Y - size / 2, size, size)
        End Sub

        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            ' The distance is measured to the clamped segment, not the infinite line, so picks
            ' past either end miss; a zero-length line is measured as a point.
            Return DistanceToSegment(worldPt, StartPoint, EndPoint) <= tolerance
        End Function

        Public Overrides Function GetBoundingBox() As RectangleF?
            Dim x1 = Math.Min(StartPoint.X, EndPoint.X)
            Dim y1 = Math.Min(StartPoint.Y, EndPoint.Y)
            Dim x2 = Math.Max(StartPoint.X, EndPoint.X)
            Dim y2 = Math.Max(StartPoint.Y, EndPoint.Y)
            ' A horizontal or vertical line yields a zero-height or zero-width rectangle rather
            ' than Nothing.
            Return New RectangleF(x1, y1, x2 - x1, y2 - y1)
        End Function

        Public Overrides Function GetOsnapPoints() As List(Of OsnapPoint)
            Dim pts = New List(Of OsnapPoint) From {
                New OsnapPoint(OsnapType.EndPoint, StartPoint, Nothing),
                New OsnapPoint(OsnapType.EndPoint, EndPoint, Nothing)
            }
            ' For (0,0) to (4,2) this gives a MidPoint snap at (2,1), next to the two EndPoint
            ' snaps.
            Dim mid As New PointF((StartPoint.X + EndPoint.X) / 2, (StartPoint.Y + EndPoint.Y) / 2)
            pts.Add(New OsnapPoint(OsnapType.MidPoint, mid, Nothing))
            Return pts
        End Function

        Public Overrides Function GetNearestPoint(worldPt As PointF) As PointF?
            Return NearestPointOnSegment(worldPt, StartPoint, EndPoint)
        End Function

        Public Overrides Function GetOsnapCurves() As List(Of OsnapCurve)
            Return New List(Of OsnapCurve) From {OsnapCurve.Segment(StartPoint, EndPoint)}
        End Function

        Public Overrides Sub Move(dx As Double, dy As Double)
            StartPoint = New PointF(CSng(StartPoint.X + dx), CSng(StartPoint.Y + dy))
            EndPoint = New PointF(CSng(EndPoint.X + dx), CSng(EndPoint.Y + dy))
        End Sub
        Public Overrides Sub Rotate(pivot As PointF, angleDeg As Double)
            StartPoint = RotatePoint(StartPoint, pivot, angleDeg)
            EndPoint = RotatePoint(EndPoint, pivot, angleDeg)
        End Sub
        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            StartPoint = ScalePoint(StartPoint, pivot, factor)
            EndPoint = ScalePoint(EndPoint, pivot, factor)
        End Sub
        Public Overrides Sub Mirror(lineA As PointF, lineB As PointF)
            StartPoint = MirrorPoint(StartPoint, lineA, lineB)
            EndPoint = MirrorPoint(EndPoint, lineA, lineB)
        End Sub

        Public Overrides Function GetGripPoints() As List(Of GripPoint)
            Dim midPt As New PointF((StartPoint.X + EndPoint.X) / 2, (StartPoint.Y + EndPoint.Y) / 2)
            Return New List(Of GripPoint) From {
                New GripPoint(StartPoint, GripKind.Vertex, 0),
                New GripPoint(EndPoint, GripKind.Vertex, 1),
                New GripPoint(midPt, GripKind.EdgeMidpoint, 0)
            }
        End Function

        Public Overrides Sub ApplyGripEdit(grip As GripPoint, newPt As PointF)
            Select Case grip.Kind
                Case GripKind.Vertex
                    ' Index 0 moves StartPoint; any other index moves EndPoint.
                    If grip.Index = 0 Then StartPoint = newPt Else EndPoint = newPt
                Case GripKind.EdgeMidpoint
                    ' The midpoint grip translates the whole line: for (0,0) to (4,2), dragging
                    ' the midpoint (2,1) to (3,3) gives an offset of (1,2), so the line becomes
                    ' (1,2) to (5,4).
                    Dim midPt As New PointF((StartPoint.X + EndPoint.X) / 2, (StartPoint.Y + EndPoint.Y) / 2)
                    Dim dx = newPt.X - midPt.X
                    Dim dy = newPt.Y - midPt.Y
                    StartPoint = New PointF(StartPoint.X + dx, StartPoint.Y + dy)
                    EndPoint = New PointF(EndPoint.X + dx, EndPoint.Y + dy)
            End Select
        End Sub

        ''' <summary>
        ''' Geometry, Z, style and material values are copied; selection, hover, visibility and lock
        ''' flags start at their defaults.
        ''' </summary>
        Public Overrides Function Clone() As EntityBase
            Return New LineEntity(StartPoint, EndPoint) With {
                .Handle = Handle, .Layer = Layer, .EntityColor = EntityColor,
                .LineType = LineType, .LineWeight = LineWeight,
                .StartZ = StartZ, .EndZ = EndZ,
                .MaterialColor = MaterialColor, .MaterialSpecular = MaterialSpecular, .MaterialShininess = MaterialShininess
            }
        End Function

    End Class

End Namespace
