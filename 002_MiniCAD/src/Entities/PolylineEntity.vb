' Stores a polyline as an ordered list of world XY points, with an optional parallel list of Z
' values for the 3D view, a closed flag that adds an edge from the last vertex back to the first,
' and a fill flag. Drawing, hit testing, nearest-point, snap-curve and snap-point queries walk the
' same edge sequence: consecutive vertex pairs, plus the closing edge when the polyline is closed
' with more than two vertices. An optional circle center and radius mark the points as a circle
' approximation and add center and quadrant snaps. The transforms carry them along, and any grip
' edit drops them. The bounding box is computed lazily and cached, and each mutator in the class
' clears the cache after it changes the vertices.
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities
    ''' <summary>
    ''' Represents an LWPolyline entity with optional closed flag and optional
    ''' filled mode for closed polylines.  Vertices are stored in world coordinates.
    ''' </summary>
    Public Class PolylineEntity
        Inherits EntityBase

        ''' <summary>
        ''' Only the methods of this class clear the bounds cache; changes made from outside through
        ''' this list are not seen by GetBoundingBox until one of those methods runs.
        ''' </summary>
        Public Property Vertices As New List(Of PointF)
        ''' <summary>
        ''' Per-vertex Z coordinates, used in the 3D view when its Count
        ''' matches Vertices.Count.
        ''' </summary>
        Public Property VertexZList As New List(Of Double)
        Public Property IsClosed As Boolean = False
        Public Property IsFilled As Boolean = False

        ''' <summary>
        ''' When set, this polyline was originally created as a true arc/circle
        ''' (CIRCLE, ARC, COMPLETE CIRCLE etc.).  The value holds the centre of
        ''' that arc so that osnap can expose a Centre snap point on a PointF side
        ''' in world coordinates.
        ''' </summary>
        Public Property CircleCenter As PointF? = Nothing

        ''' <summary>
        ''' Radius of the original arc/circle entity (only valid when CircleCenter is set).
        ''' Used to compute quadrant snap points when the closed polyline is actually
        ''' a circle rather than an N-gon approximation of a circle.
        ''' </summary>
        Public Property CircleRadius As Double = 0

        ''' <summary>
        ''' The cache flag is false at construction and after every in-class mutation;
        ''' GetBoundingBox sets it once it has rebuilt _bbCache.
        ''' </summary>
        Private _bbCacheValid As Boolean = False
        Private _bbCache As RectangleF?

        ''' <summary>Invalidates the cached bounding box (call after any in-place mutation).</summary>
        Private Sub InvalidateBoundsCache()
            _bbCacheValid = False
        End Sub

        ''' <summary>Moves vertex <paramref name="index"/> to <paramref name="pt"/>.</summary>
        Public Sub SetVertex(index As Integer, pt As PointF)
            ' The list indexer throws for an index outside 0 to Count − 1, so an invalid index
            ' leaves the cache untouched.
            Vertices(index) = pt
            InvalidateBoundsCache()
        End Sub

        Public Sub New()
        End Sub

        Public Sub New(pts As IEnumerable(Of PointF), closed As Boolean)
            ' The points are copied into this entity's own list, which is what gives Clone an
            ' independent vertex list.
            Vertices.AddRange(pts)
            IsClosed = closed
        End Sub

        Public Overrides Function EntityType() As String
            Return "LWPOLYLINE"
        End Function

        Public Overrides Sub Draw(g As Graphics, vp As Viewport)
            If Not IsVisible OrElse Vertices.Count < 2 Then Return

            Dim screenPts(Vertices.Count - 1) As PointF
            Dim ctx3d = Viewport3DContext.Current
            Dim is3d As Boolean = ctx3d IsNot Nothing AndAlso ctx3d.Is3DViewActive
            ' Z values are used only when there is exactly one per vertex; otherwise every vertex
            ' projects at Z = 0.
            Dim hasVZ As Boolean = (VertexZList.Count = Vertices.Count)
            For i As Integer = 0 To Vertices.Count - 1
                If is3d Then
                    Dim vz As Double = If(hasVZ, VertexZList(i), 0.0)
                    screenPts(i) = ctx3d.Project(Vertices(i).X, Vertices(i).Y, vz, vp)
                Else
                    screenPts(i) = vp.WorldToScreen(Vertices(i))
                End If
            Next

            ' The fill is painted before the outline so the outline stays visible on top; a fill
            ' needs at least three vertices.
            If IsFilled AndAlso IsClosed AndAlso Vertices.Count > 2 Then
                Using sb As New SolidBrush(EntityColor)
                    g.FillPolygon(sb, screenPts)
                End Using
            End If

            Using pen As Pen = MakePen()
                ' DrawLines draws only the open path, so the closing edge is added separately.
                g.DrawLines(pen, screenPts)
                If IsClosed AndAlso Vertices.Count > 2 Then
                    g.DrawLine(pen, screenPts(screenPts.Length - 1), screenPts(0))
                End If
            End Using

            ' Vertex grips are drawn at the projected points, so unlike arcs they also appear in
            ' the 3D view.
            If IsSelected Then
                For Each sp In screenPts
                    Dim sz As Single = 6
                    g.FillRectangle(Brushes.Blue, sp.X - sz / 2, sp.Y - sz / 2, sz, sz)
                Next
            End If
        End Sub

        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            If Vertices.Count < 2 Then Return False
            For i As Integer = 0 To Vertices.Count - 2
                ' Segments are tested in order, and the first one within tolerance ends the
                ' search.
                If DistanceToSegment(worldPt, Vertices(i), Vertices(i + 1)) <= tolerance Then Return True
            Next
            If IsClosed AndAlso Vertices.Count > 2 Then
                If DistanceToSegment(worldPt, Vertices(Vertices.Count - 1), Vertices(0)) <= tolerance Then Return True
                ' A closed polyline is also hit anywhere inside its area, whether or not it is
                ' filled; a closed polyline with only two vertices is tested like an open one.
                Return PointInPolygon(worldPt)
            End If
            Return False
        End Function

        ''' <summary>
        ''' Casts a ray toward +X and toggles on each edge it crosses, the even-odd rule. For
        ''' example, with the square (0,0),(10,0),(10,10),(0,10) and point (5,5), only the edge at x
        ''' = 10 lies to the right, giving one toggle, so the point is inside.
        ''' </summary>
        Private Function PointInPolygon(pt As PointF) As Boolean
            Dim n As Integer = Vertices.Count
            Dim inside As Boolean = False
            Dim j As Integer = n - 1
            For i As Integer = 0 To n - 1
                Dim xi As Double = Vertices(i).X
                Dim yi As Double = Vertices(i).Y
                Dim xj As Double = Vertices(j).X
                Dim yj As Double = Vertices(j).Y
                ' The crossing test passes only when yi and yj lie on opposite sides of pt.Y, so
                ' yj − yi is nonzero whenever AndAlso reaches the division.
                If ((yi > pt.Y) <> (yj > pt.Y)) AndAlso
                   (pt.X < (xj - xi) * (pt.Y - yi) / (yj - yi) + xi) Then
                    inside = Not inside
                End If
                j = i
            Next
            Return inside
        End Function

        Public Overrides Function GetBoundingBox() As RectangleF?
            ' A cached empty result counts as valid too, so an empty polyline returns Nothing
            ' without rescanning.
            If _bbCacheValid Then Return _bbCache
            If Vertices.Count = 0 Then
                _bbCache = Nothing
            Else
                Dim minX As Single = Single.MaxValue, minY As Single = Single.MaxValue
                Dim maxX As Single = Single.MinValue, maxY As Single = Single.MinValue
                For Each pt In Vertices
                    If pt.X < minX Then minX = pt.X
                    If pt.Y < minY Then minY = pt.Y
                    If pt.X > maxX Then maxX = pt.X
                    If pt.Y > maxY Then maxY = pt.Y
                Next
                ' A single vertex yields a zero-size rectangle at that point.
                _bbCache = New RectangleF(minX, minY, maxX - minX, maxY - minY)
            End If
            _bbCacheValid = True
            Return _bbCache
        End Function

        Public Overrides Function GetOsnapPoints() As List(Of OsnapPoint)
            Dim pts As New List(Of OsnapPoint)

            ' Centre snap: only when this polyline was converted from an actual arc/circle.
            If CircleCenter.HasValue Then
                Dim c = CircleCenter.Value
                pts.Add(New OsnapPoint(OsnapType.Center, c, Nothing))

                ' Quadrant snaps: provide 4 axis-aligned points on the circle.
                If IsClosed Then
                    ' Quadrant points come from the stored radius, not from the vertices, so they
                    ' sit exactly on the circle even when the vertices are a coarse approximation.
                    Dim r As Single = CSng(CircleRadius)
                    pts.Add(New OsnapPoint(OsnapType.Quadrant, New PointF(c.X + r, c.Y), Nothing))
                    pts.Add(New OsnapPoint(OsnapType.Quadrant, New PointF(c.X - r, c.Y), Nothing))
                    pts.Add(New OsnapPoint(OsnapType.Quadrant, New PointF(c.X, c.Y + r), Nothing))
                    pts.Add(New OsnapPoint(OsnapType.Quadrant, New PointF(c.X, c.Y - r), Nothing))
                End If
            End If

            For Each v In Vertices
                pts.Add(New OsnapPoint(OsnapType.EndPoint, v, Nothing))
            Next
            ' Each open edge contributes one midpoint snap, added after the vertex endpoints.
            For i As Integer = 0 To Vertices.Count - 2
                Dim mx As New PointF((Vertices(i).X + Vertices(i + 1).X) / 2,
                                     (Vertices(i).Y + Vertices(i + 1).Y) / 2)
                pts.Add(New OsnapPoint(OsnapType.MidPoint, mx, Nothing))
            Next
            If IsClosed AndAlso Vertices.Count > 2 Then
                Dim a = Vertices(Vertices.Count - 1)
                Dim b = Vertices(0)
                Dim mx As New PointF((a.X + b.X) / 2, (a.Y + b.Y) / 2)
                pts.Add(New OsnapPoint(OsnapType.MidPoint, mx, Nothing))
            End If
            Return pts
        End Function

        Public Overrides Function GetNearestPoint(worldPt As PointF) As PointF?
            If Vertices.Count < 2 Then Return Nothing
            Dim best As PointF? = Nothing
            Dim minD2 As Double = Double.MaxValue
            For i As Integer = 0 To Vertices.Count - 2
                Dim pt = NearestPointOnSegment(worldPt, Vertices(i), Vertices(i + 1))
                Dim d2 = (worldPt.X - pt.X) ^ 2 + (worldPt.Y - pt.Y) ^ 2
                ' The strict less-than keeps the earlier segment when two are equally close.
                If d2 < minD2 Then minD2 = d2 : best = pt
            Next
            If IsClosed AndAlso Vertices.Count > 2 Then
                Dim pt = NearestPointOnSegment(worldPt, Vertices(Vertices.Count - 1), Vertices(0))
                Dim d2 = (worldPt.X - pt.X) ^ 2 + (worldPt.Y - pt.Y) ^ 2
                ' The closing edge is checked last, so it wins only when strictly closer than
                ' every other edge.
                If d2 < minD2 Then best = pt
            End If
            Return best
        End Function

        Public Overrides Function GetOsnapCurves() As List(Of OsnapCurve)
            Dim curves As New List(Of OsnapCurve)
            For i As Integer = 0 To Vertices.Count - 2
                curves.Add(OsnapCurve.Segment(Vertices(i), Vertices(i + 1)))
            Next
            If IsClosed AndAlso Vertices.Count > 2 Then
                curves.Add(OsnapCurve.Segment(Vertices(Vertices.Count - 1), Vertices(0)))
            End If
            Return curves
        End Function

        Public Overrides Sub Move(dx As Double, dy As Double)
            For i As Integer = 0 To Vertices.Count - 1
                Vertices(i) = New PointF(CSng(Vertices(i).X + dx), CSng(Vertices(i).Y + dy))
            Next
            ' The circle center moves with the vertices so the center and quadrant snaps stay on
            ' the shape. Z values are untouched by this and the other XY transforms.
            If CircleCenter.HasValue Then
                CircleCenter = New PointF(CSng(CircleCenter.Value.X + dx),
                                          CSng(CircleCenter.Value.Y + dy))
            End If
            InvalidateBoundsCache()
        End Sub

        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            For i As Integer = 0 To Vertices.Count - 1
                Vertices(i) = ScalePoint(Vertices(i), pivot, factor)
            Next
            If CircleCenter.HasValue Then
                CircleCenter = ScalePoint(CircleCenter.Value, pivot, factor)
                ' The radius takes the absolute factor; a negative factor flips the center through
                ' the pivot but keeps the size positive.
                CircleRadius *= Math.Abs(factor)
            End If
            InvalidateBoundsCache()
        End Sub

        Public Overrides Sub Rotate(pivot As PointF, angleDeg As Double)
            For i As Integer = 0 To Vertices.Count - 1
                Vertices(i) = RotatePoint(Vertices(i), pivot, angleDeg)
            Next
            If CircleCenter.HasValue Then
                ' Rotation moves the center but leaves the radius alone, since distances are
                ' preserved.
                CircleCenter = RotatePoint(CircleCenter.Value, pivot, angleDeg)
            End If
            InvalidateBoundsCache()
        End Sub

        Public Overrides Sub Mirror(lineA As PointF, lineB As PointF)
            For i As Integer = 0 To Vertices.Count - 1
                Vertices(i) = MirrorPoint(Vertices(i), lineA, lineB)
            Next
            If CircleCenter.HasValue Then
                CircleCenter = MirrorPoint(CircleCenter.Value, lineA, lineB)
            End If
            InvalidateBoundsCache()
        End Sub

        ''' <summary>
        ''' Vertex grips come first with index i. Edge-midpoint grips follow, and index i names the
        ''' edge from vertex i to vertex (i + 1) Mod n. For example, a closed polyline with four
        ''' vertices has edges 0 to 3, and edge 3 joins vertex 3 back to vertex 0.
        ''' </summary>
        Public Overrides Function GetGripPoints() As List(Of GripPoint)
            Dim pts As New List(Of GripPoint)
            Dim n As Integer = Vertices.Count
            If n = 0 Then Return pts
            For i As Integer = 0 To n - 1
                pts.Add(New GripPoint(Vertices(i), GripKind.Vertex, i))
            Next
            ' An open polyline has one fewer edge than it has vertices; a closed one has as many
            ' edges as vertices.
            Dim segCount As Integer = If(IsClosed, n, n - 1)
            For i As Integer = 0 To segCount - 1
                Dim a = Vertices(i)
                Dim b = Vertices(CInt((i + 1) Mod n))
                pts.Add(New GripPoint(New PointF(CSng((a.X + b.X) / 2),
                                                 CSng((a.Y + b.Y) / 2)),
                                      GripKind.EdgeMidpoint, i))
            Next
            Return pts
        End Function

        Public Overrides Sub ApplyGripEdit(grip As GripPoint, newPt As PointF)
            Dim n As Integer = Vertices.Count
            Select Case grip.Kind
                Case GripKind.Vertex
                    Vertices(grip.Index) = newPt

                ' The whole edge is translated by the offset from its current midpoint to the new
                ' point, so it moves parallel to itself. For example, a(0,0) and b(10,0) dragged
                ' from (5,0) to (5,3) become (0,3) and (10,3).
                Case GripKind.EdgeMidpoint
                    Dim i As Integer = grip.Index
                    Dim j As Integer = CInt((i + 1) Mod n)
                    Dim a = Vertices(i)
                    Dim b = Vertices(j)
                    Dim midNow As PointF = New PointF(CSng((a.X + b.X) / 2),
                                                      CSng((a.Y + b.Y) / 2))
                    Dim deltaX As Single = newPt.X - midNow.X
                    Dim deltaY As Single = newPt.Y - midNow.Y
                    Vertices(i) = New PointF(CSng(a.X + deltaX), CSng(a.Y + deltaY))
                    Vertices(j) = New PointF(CSng(b.X + deltaX), CSng(b.Y + deltaY))
            End Select

            ' After any grip edit the points no longer form the original circle, so the circle
            ' data is cleared, and the center and quadrant snaps go with it.
            If CircleCenter IsNot Nothing Then
                CircleCenter = Nothing
                CircleRadius = 0
            End If

            InvalidateBoundsCache()
        End Sub

        Public Overrides Function Clone() As EntityBase
            ' The constructor copies the vertices into a new list, and the Z values are appended
            ' to the clone's own list, so the clone shares neither list. Its bounds cache starts
            ' invalid and is rebuilt on first use.
            Dim e As New PolylineEntity(Vertices, IsClosed)
            e.CircleCenter = CircleCenter
            e.CircleRadius = CircleRadius
            e.Handle = Handle
            e.Layer = Layer
            e.EntityColor = EntityColor
            e.LineType = LineType
            e.LineWeight = LineWeight
            e.IsFilled = IsFilled
            e.VertexZList.AddRange(VertexZList)
            e.MaterialColor = MaterialColor
            e.MaterialSpecular = MaterialSpecular
            e.MaterialShininess = MaterialShininess
            Return e
        End Function
    End Class
End Namespace
