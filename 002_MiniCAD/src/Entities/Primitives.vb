' Defines circle, ellipse and point entities on top of EntityBase, each supplying drawing, hit
' testing, bounds, object-snap data, in-place transforms and cloning. Geometry is kept as 2D world
' coordinates in PointF, with a separate Z value used when drawing in 3D. Drawing checks the
' shared Viewport3DContext.Current: circles and ellipses are projected through it when a 3D view
' is active, and otherwise go through the Viewport's world-to-screen mapping. Transforms rely on
' the base helpers RotatePoint, ScalePoint and MirrorPoint. Clone copies style, layer, handle and
' material fields onto a fresh instance.
Imports System.Drawing.Drawing2D
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities

    ' ══════════════════════════════════════════════════════════════════
    '  CircleEntity - دعم 3D
    ' ══════════════════════════════════════════════════════════════════
    Public Class CircleEntity
        Inherits EntityBase

        ''' <summary>
        ''' Circle centre in world XY; the 2D drawing, hit test and snap code all measure from here.
        ''' </summary>
        Public Property Center As PointF
        Public Property Radius As Double
        ''' <summary>
        ''' Height of the circle's plane, consulted only when drawing through the 3D context.
        ''' </summary>
        Public Property CenterZ As Double = 0.0
        ''' <summary>
        ''' Honoured by the 2D drawing branch alone; the 3D branch always draws an outline.
        ''' </summary>
        Public Property IsFilled As Boolean = False

        Public Sub New(ByVal center As PointF, ByVal radius As Double)
            Me.Center = center : Me.Radius = radius
        End Sub

        Public Overrides Function EntityType() As String
            Return "CIRCLE"
        End Function

        Public Overrides Sub Draw(ByVal g As Graphics, ByVal vp As Viewport)
            If Not IsVisible Then Exit Sub
            Dim vp3 = Viewport3DContext.Current
            If vp3 IsNot Nothing AndAlso vp3.Is3DViewActive Then
                ' The 3D path returns early, so fill and selection grips are not drawn in a 3D
                ' view.
                Using pen = MakePen()
                    vp3.DrawCircle3D(g, vp, pen, Center.X, Center.Y, CenterZ, Radius, "Z"c, 32)
                End Using
                Return
            End If
            Dim sp = vp.WorldToScreen(Center)
            ' The radius is converted to pixels so the ellipse rectangle is built in screen space
            ' around the projected centre.
            Dim r = CSng(vp.WorldLenToScreen(Radius))
            If IsFilled Then
                Using b As New SolidBrush(EntityColor)
                    g.FillEllipse(b, sp.X - r, sp.Y - r, 2 * r, 2 * r)
                End Using
            Else
                Using pen = MakePen()
                    g.DrawEllipse(pen, sp.X - r, sp.Y - r, 2 * r, 2 * r)
                End Using
            End If
            If IsSelected Then
                ' Grips are drawn at the centre and the right-hand quadrant in screen pixels,
                ' independent of zoom.
                DrawGrip(g, sp) : DrawGrip(g, New PointF(sp.X + r, sp.Y))
            End If
        End Sub

        Private Shared Sub DrawGrip(ByVal g As Graphics, ByVal screenPt As PointF)
            Const sz As Single = 6.0F
            g.FillRectangle(Brushes.Blue, screenPt.X - sz / 2, screenPt.Y - sz / 2, sz, sz)
        End Sub

        Public Overrides Function HitTest(ByVal worldPt As PointF, ByVal tolerance As Double) As Boolean
            Dim dist = Math.Sqrt((worldPt.X - Center.X) ^ 2 + (worldPt.Y - Center.Y) ^ 2)
            ' Hits form a ring of width 2 × tolerance around the outline: with radius 10 and
            ' tolerance 0.5, a point 10.3 from the centre hits, while the centre itself does not.
            Return Math.Abs(dist - Radius) <= tolerance
        End Function

        Public Overrides Function GetBoundingBox() As RectangleF?
            Dim r = CSng(Radius)
            Return New RectangleF(Center.X - r, Center.Y - r, 2 * r, 2 * r)
        End Function

        ''' <summary>
        ''' Returns the centre, then the quadrants in the order right, +Y, left, -Y.
        ''' </summary>
        Public Overrides Function GetOsnapPoints() As List(Of OsnapPoint)
            Dim pts As New List(Of OsnapPoint) From {
                New OsnapPoint(OsnapType.Center, Center, Nothing)}
            Dim r = CSng(Radius)
            pts.Add(New OsnapPoint(OsnapType.Quadrant, New PointF(Center.X + r, Center.Y), Nothing))
            pts.Add(New OsnapPoint(OsnapType.Quadrant, New PointF(Center.X, Center.Y + r), Nothing))
            pts.Add(New OsnapPoint(OsnapType.Quadrant, New PointF(Center.X - r, Center.Y), Nothing))
            pts.Add(New OsnapPoint(OsnapType.Quadrant, New PointF(Center.X, Center.Y - r), Nothing))
            Return pts
        End Function

        Public Overrides Function GetNearestPoint(ByVal worldPt As PointF) As PointF?
            Dim dx As Double = worldPt.X - Center.X, dy As Double = worldPt.Y - Center.Y
            Dim dist = Math.Sqrt(dx * dx + dy * dy)
            ' A point at the centre has no direction, so the +X quadrant is returned instead of
            ' dividing by zero.
            If dist < 1.0E-9 Then Return New PointF(CSng(Center.X + Radius), Center.Y)
            ' Projects along the ray from the centre: with centre (0,0), radius 5 and input (6,8),
            ' dist is 10 and the result is (3,4).
            Return New PointF(CSng(Center.X + Radius * dx / dist),
                              CSng(Center.Y + Radius * dy / dist))
        End Function

        Public Overrides Function GetOsnapCurves() As List(Of OsnapCurve)
            Return New List(Of OsnapCurve) From {OsnapCurve.FullCircle(Center, Radius)}
        End Function

        Public Overrides Sub Move(ByVal dx As Double, ByVal dy As Double)
            Center = New PointF(CSng(Center.X + dx), CSng(Center.Y + dy))
        End Sub
        Public Overrides Sub Rotate(ByVal pivot As PointF, ByVal angleDeg As Double)
            Center = RotatePoint(Center, pivot, angleDeg)
        End Sub
        Public Overrides Sub Scale(ByVal pivot As PointF, ByVal factor As Double)
            ' The absolute value keeps Radius non-negative when a negative factor mirrors the
            ' centre through the pivot.
            Center = ScalePoint(Center, pivot, factor) : Radius *= Math.Abs(factor)
        End Sub
        Public Overrides Sub Mirror(ByVal lineA As PointF, ByVal lineB As PointF)
            Center = MirrorPoint(Center, lineA, lineB)
        End Sub

        ''' <summary>
        ''' The four quadrant grips carry indices 0 to 3, matching the quadrant snap order.
        ''' </summary>
        Public Overrides Function GetGripPoints() As List(Of GripPoint)
            Dim r = CSng(Radius)
            Return New List(Of GripPoint) From {
                New GripPoint(New PointF(Center.X + r, Center.Y), GripKind.Vertex, 0),
                New GripPoint(New PointF(Center.X, Center.Y + r), GripKind.Vertex, 1),
                New GripPoint(New PointF(Center.X - r, Center.Y), GripKind.Vertex, 2),
                New GripPoint(New PointF(Center.X, Center.Y - r), GripKind.Vertex, 3)
            }
        End Function

        ''' <summary>
        ''' Every grip resizes the same way: the new radius is the distance from the centre to the
        ''' dragged point, and the centre does not move.
        ''' </summary>
        Public Overrides Sub ApplyGripEdit(ByVal grip As GripPoint, ByVal newPt As PointF)
            Dim dx As Double = newPt.X - Center.X, dy As Double = newPt.Y - Center.Y
            Radius = Math.Sqrt(dx * dx + dy * dy)
        End Sub

        Public Overrides Function Clone() As EntityBase
            ' The copy keeps the same Handle value as the source.
            Return New CircleEntity(Center, Radius) With {
                .Handle = Handle, .Layer = Layer, .EntityColor = EntityColor,
                .LineType = LineType, .LineWeight = LineWeight,
                .IsFilled = IsFilled, .CenterZ = CenterZ,
                .MaterialColor = MaterialColor,
                .MaterialSpecular = MaterialSpecular,
                .MaterialShininess = MaterialShininess
            }
        End Function
    End Class

    ' ══════════════════════════════════════════════════════════════════
    '  EllipseEntity - دعم 3D
    ' ══════════════════════════════════════════════════════════════════
    Public Class EllipseEntity
        Inherits EntityBase

        Public Property Center As PointF
        Public Property CenterZ As Double = 0.0
        ''' <summary>
        ''' MajorAxisX/MajorAxisY form the vector from the centre to one end of the major axis; its
        ''' length is the major radius and its direction is the rotation.
        ''' </summary>
        Public Property MajorAxisX As Double = 1.0
        Public Property MajorAxisY As Double = 0.0
        ''' <summary>
        ''' Minor radius divided by major radius.
        ''' </summary>
        Public Property Ratio As Double = 1.0
        ''' <summary>
        ''' StartParam and EndParam are parametric angles in radians measured in the ellipse's own
        ''' frame; the defaults give a full ellipse.
        ''' </summary>
        Public Property StartParam As Double = 0.0
        Public Property EndParam As Double = 2.0 * Math.PI

        Public ReadOnly Property MajorRadius As Double
            Get
                Return Math.Sqrt(MajorAxisX * MajorAxisX + MajorAxisY * MajorAxisY)
            End Get
        End Property
        Public ReadOnly Property MinorRadius As Double
            Get
                Return MajorRadius * Ratio
            End Get
        End Property
        Public ReadOnly Property RotationAngle As Double
            Get
                ' Atan2 gives radians in (-π, π]; for the axis (0, 3) it returns π/2.
                Return Math.Atan2(MajorAxisY, MajorAxisX)
            End Get
        End Property
        Public ReadOnly Property IsFullEllipse As Boolean
            Get
                ' Treats a span within 0.001 of 2π as closed; this decides whether Draw uses a
                ' closed or an open curve.
                Return Math.Abs(EndParam - StartParam - 2.0 * Math.PI) < 0.001
            End Get
        End Property

        Public Sub New(ByVal center As PointF, ByVal majorX As Double, ByVal majorY As Double,
                       ByVal ratio As Double, ByVal startParam As Double, ByVal endParam As Double)
            Me.Center = center : Me.MajorAxisX = majorX : Me.MajorAxisY = majorY
            Me.Ratio = ratio : Me.StartParam = startParam : Me.EndParam = endParam
        End Sub

        Public Overrides Function EntityType() As String
            Return "ELLIPSE"
        End Function

        Public Overrides Sub Draw(ByVal g As Graphics, ByVal vp As Viewport)
            If Not IsVisible Then Exit Sub
            Dim pts = TessellateToScreen(vp)
            If pts.Length < 2 Then Exit Sub
            Using pen = MakePen()
                If IsFullEllipse Then
                    ' A tension of 0 joins the tessellated points with straight segments rather
                    ' than smoothing them.
                    g.DrawClosedCurve(pen, pts, 0F, FillMode.Alternate)
                Else
                    g.DrawCurve(pen, pts, 0F)
                End If
            End Using
        End Sub

        ''' <summary>تقسيم الإهليج إلى نقاط شاشية — تدعم 3D.</summary>
        Private Function TessellateToScreen(ByVal vp As Viewport) As PointF()
            Dim vp3 = Viewport3DContext.Current
            Dim sp = EndParam - StartParam
            ' A non-positive span wraps forward: start 5 and end 1 give -4 + 2π ≈ 2.283 radians.
            If sp <= 0 Then sp += 2.0 * Math.PI
            ' Roughly 72 segments per full turn, with a floor of 4: a full ellipse gets 72, a half
            ' ellipse gets 36, and a tiny arc gets 4.
            Dim segs = Math.Max(4, CInt(sp * 72.0 / (2.0 * Math.PI)))
            ' The array has segs + 1 elements, so both ends of the span are included.
            Dim pts(segs) As PointF
            Dim cosR = Math.Cos(RotationAngle)
            Dim sinR = Math.Sin(RotationAngle)
            Dim rMajor = MajorRadius
            Dim rMinor = MinorRadius

            For i = 0 To segs
                Dim t = StartParam + sp * i / segs
                Dim lx = rMajor * Math.Cos(t)
                Dim ly = rMinor * Math.Sin(t)
                ' Local point (major·cos t, minor·sin t) is rotated by RotationAngle and offset by
                ' the centre to get world XY.
                Dim wx = Center.X + lx * cosR - ly * sinR
                Dim wy = Center.Y + lx * sinR + ly * cosR
                If vp3 IsNot Nothing AndAlso vp3.Is3DViewActive Then
                    ' In 3D the point is projected at height CenterZ, so the ellipse lies in a
                    ' horizontal plane.
                    pts(i) = vp3.Project(wx, wy, CenterZ, vp)
                Else
                    pts(i) = vp.WorldToScreen(New PointF(CSng(wx), CSng(wy)))
                End If
            Next
            Return pts
        End Function

        Public Overrides Function HitTest(ByVal worldPt As PointF, ByVal tolerance As Double) As Boolean
            Dim dx As Double = worldPt.X - Center.X, dy As Double = worldPt.Y - Center.Y
            ' Rotating by the negative angle brings the point into the frame where the major axis
            ' lies along +X.
            Dim cosR = Math.Cos(-RotationAngle)
            Dim sinR = Math.Sin(-RotationAngle)
            Dim lx = dx * cosR - dy * sinR
            Dim ly = dx * sinR + dy * cosR
            Dim a = MajorRadius, b = MinorRadius
            ' A degenerate ellipse would divide by zero below, so it never reports a hit.
            If a < 1.0E-10 OrElse b < 1.0E-10 Then Return False
            ' val is 1 on the outline, below 1 inside and above 1 outside.
            Dim val = Math.Sqrt((lx / a) ^ 2 + (ly / b) ^ 2)
            Dim avgR = (a + b) / 2.0
            ' The normalised error is scaled by the mean radius to approximate a world distance:
            ' with a=10, b=5 and local point (12,0), val is 1.2 and the error is 0.2 × 7.5 = 1.5.
            Return Math.Abs(val - 1.0) * avgR <= tolerance
        End Function

        Public Overrides Function GetBoundingBox() As RectangleF?
            ' A square of half-side MajorRadius encloses the outline at any rotation whenever
            ' Ratio is at most 1.
            Dim r = CSng(MajorRadius)
            Return New RectangleF(Center.X - r, Center.Y - r, 2 * r, 2 * r)
        End Function

        Public Overrides Function GetOsnapPoints() As List(Of OsnapPoint)
            Dim pts As New List(Of OsnapPoint) From {
                New OsnapPoint(OsnapType.Center, Center, Nothing)}
            Dim cosR = Math.Cos(RotationAngle)
            Dim sinR = Math.Sin(RotationAngle)
            Dim a = MajorRadius, b = MinorRadius
            ' The first two quadrants are the ends of the major axis.
            pts.Add(New OsnapPoint(OsnapType.Quadrant,
                New PointF(CSng(Center.X + a * cosR), CSng(Center.Y + a * sinR)), Nothing))
            pts.Add(New OsnapPoint(OsnapType.Quadrant,
                New PointF(CSng(Center.X - a * cosR), CSng(Center.Y - a * sinR)), Nothing))
            ' The last two are the minor-axis ends, along the major direction turned 90° and
            ' scaled by the minor radius.
            pts.Add(New OsnapPoint(OsnapType.Quadrant,
                New PointF(CSng(Center.X - b * sinR), CSng(Center.Y + b * cosR)), Nothing))
            pts.Add(New OsnapPoint(OsnapType.Quadrant,
                New PointF(CSng(Center.X + b * sinR), CSng(Center.Y - b * cosR)), Nothing))
            Return pts
        End Function

        Public Overrides Sub Move(ByVal dx As Double, ByVal dy As Double)
            Center = New PointF(CSng(Center.X + dx), CSng(Center.Y + dy))
        End Sub
        Public Overrides Sub Rotate(ByVal pivot As PointF, ByVal angleDeg As Double)
            Center = RotatePoint(Center, pivot, angleDeg)
            ' Rotating the axis vector by the same angle as the centre keeps the orientation in
            ' step; Ratio and the parameters are relative to that axis and need no change.
            Dim nV As Object = RotateVector(CSng(MajorAxisX), CSng(MajorAxisY), angleDeg)
            MajorAxisX = nV.X : MajorAxisY = nV.Y
        End Sub
        Public Overrides Sub Scale(ByVal pivot As PointF, ByVal factor As Double)
            Center = ScalePoint(Center, pivot, factor)
            ' A negative factor reverses the axis vector, which turns the ellipse 180° about its
            ' centre; the minor radius follows through Ratio.
            MajorAxisX *= factor : MajorAxisY *= factor
        End Sub

        Public Overrides Function Clone() As EntityBase
            Return New EllipseEntity(Center, MajorAxisX, MajorAxisY, Ratio, StartParam, EndParam) With {
                .Handle = Handle, .Layer = Layer, .EntityColor = EntityColor,
                .LineType = LineType, .LineWeight = LineWeight,
                .CenterZ = CenterZ,
                .MaterialColor = MaterialColor,
                .MaterialSpecular = MaterialSpecular,
                .MaterialShininess = MaterialShininess
            }
        End Function
    End Class

    ' ══════════════════════════════════════════════════════════════════
    '  PointEntity - دعم 3D
    ' ══════════════════════════════════════════════════════════════════
    Public Class PointEntity
        Inherits EntityBase

        Public Property Location As PointF
        ''' <summary>
        ''' Copied by Clone but not used when drawing, hit testing or snapping here.
        ''' </summary>
        Public Property LocationZ As Double = 0.0

        Public Sub New(ByVal location As PointF)
            Me.Location = location
        End Sub

        Public Overrides Function EntityType() As String
            Return "POINT"
        End Function

        Public Overrides Sub Draw(ByVal g As Graphics, ByVal vp As Viewport)
            If Not IsVisible Then Exit Sub
            ' Point drawing does not consult the 3D context and always uses the 2D mapping.
            Dim sp = vp.WorldToScreen(Location)
            Using pen = MakePen()
                ' The cross arms are 5 pixels each way, so the marker keeps the same size at every
                ' zoom.
                g.DrawLine(pen, sp.X - 5, sp.Y, sp.X + 5, sp.Y)
                g.DrawLine(pen, sp.X, sp.Y - 5, sp.X, sp.Y + 5)
            End Using
            If IsSelected Then g.FillRectangle(Brushes.Blue, sp.X - 3, sp.Y - 3, 6, 6)
        End Sub

        Public Overrides Function HitTest(ByVal worldPt As PointF, ByVal tolerance As Double) As Boolean
            ' A hit is anything within a circle of radius tolerance around the location.
            Return Math.Sqrt((worldPt.X - Location.X) ^ 2 + (worldPt.Y - Location.Y) ^ 2) <= tolerance
        End Function

        Public Overrides Function GetBoundingBox() As RectangleF?
            ' A fixed 2 × 2 world-unit box, independent of zoom, so the point still has non-zero
            ' bounds.
            Return New RectangleF(Location.X - 1, Location.Y - 1, 2, 2)
        End Function

        Public Overrides Function GetOsnapPoints() As List(Of OsnapPoint)
            ' The location is offered as an EndPoint snap, because a point has no other snap
            ' features.
            Return New List(Of OsnapPoint) From {
                New OsnapPoint(OsnapType.EndPoint, Location, Nothing)}
        End Function

        Public Overrides Sub Move(ByVal dx As Double, ByVal dy As Double)
            Location = New PointF(CSng(Location.X + dx), CSng(Location.Y + dy))
        End Sub
        Public Overrides Sub Rotate(ByVal pivot As PointF, ByVal angleDeg As Double)
            Location = RotatePoint(Location, pivot, angleDeg)
        End Sub
        Public Overrides Sub Scale(ByVal pivot As PointF, ByVal factor As Double)
            Location = ScalePoint(Location, pivot, factor)
        End Sub

        Public Overrides Function Clone() As EntityBase
            Return New PointEntity(Location) With {
                .Handle = Handle, .Layer = Layer, .EntityColor = EntityColor,
                .LineType = LineType, .LineWeight = LineWeight,
                .LocationZ = LocationZ,
                .MaterialColor = MaterialColor,
                .MaterialSpecular = MaterialSpecular,
                .MaterialShininess = MaterialShininess
            }
        End Function
    End Class

End Namespace
