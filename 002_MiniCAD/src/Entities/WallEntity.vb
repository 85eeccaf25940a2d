' Models a wall as a plan-view centerline polyline that is offset by half its thickness on each
' side, and derives from it a 2D outline, a 3D wireframe, 3D faces, hit tests, bounds, snap points
' and grips. ComputeOffsetPolylines or ComputeClosedOffsetPolylines (built on SegmentLeftNormal
' and ComputeMiterNormal) is rerun on every call to Draw, GetBoundingBox, GetOsnapPoints and
' CollectFacesWithOpenings, so nothing is cached and changes to Centerline, Width or IsClosed show
' up on the next call. Face generation works one segment at a time in a (t, z) space, where t runs
' from 0 to 1 along the segment. Openings are clamped and sorted into bottom or top boundary
' features, and BuildFacePolygon traces a single outline that is mapped onto both side faces.
' Reveal faces and bottom and top cap strips are then emitted around the openings.
Option Infer On
Option Explicit On
Option Strict On

Imports System.Drawing.Drawing2D
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities
    ''' <summary>
    ''' Represents a building wall defined by a centerline in plan view (XY),
    ''' a thickness and a height. CollectFaces emits its 3D faces, including
    ''' the reveals around openings.
    ''' </summary>
    Public Class WallEntity
        Inherits Entity3DBase

        ''' <summary>
        ''' Leaves all defaults: an empty centerline, width 300 and height 0. With these,
        ''' CollectFacesWithOpenings emits nothing and GetZRange returns Nothing.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(centerline As IEnumerable(Of PointF),
                       width As Double,
                       zHeight As Double,
                       Optional isClosed As Boolean = False)
            ' AddRange copies the PointF values into this wall's own list, so Clone, which passes
            ' Centerline here, gets a centerline independent of the source.
            Me.Centerline.AddRange(centerline)
            Me.Width = width
            Me.ZHeight = zHeight
            Me.IsClosed = isClosed
        End Sub

        ''' <summary>Ordered XY vertices defining the wall axis (plan view).</summary>
        Public Property Centerline As List(Of PointF) = New List(Of PointF)()
        ''' <summary>Full wall thickness (not half-width); default 300.</summary>
        Public Property Width As Double = 300.0
        ''' <summary>Wall height in model units.</summary>
        Public Property ZHeight As Double = 0.0
        ''' <summary>When True the polyline wraps back to the first point.</summary>
        Public Property IsClosed As Boolean = False

        Public Overrides Function EntityType() As String
            Return "MURO"
        End Function

        ''' <summary>
        ''' A height of zero or less yields Nothing. Otherwise the range always starts at z 0
        ''' because walls are built upward from their base.
        ''' </summary>
        Public Overrides Function GetZRange() As (Double, Double)?
            Return If(ZHeight <= 0.0, Nothing, CType((0.0, ZHeight), (Double, Double)?))
        End Function

        ''' <summary>
        ''' Passing an empty opening list makes each side face a plain rectangle over the full
        ''' segment and height.
        ''' </summary>
        Friend Overrides Sub CollectFaces(faces As List(Of FaceInfo), vp As Viewport, vp3D As Viewport3D)
            CollectFacesWithOpenings(faces, vp, vp3D, New List(Of WallOpening)())
        End Sub

        ''' <summary>
        ''' For each segment this emits two side faces, reveal faces for each matching opening, and
        ''' bottom and top cap strips with gaps where openings reach the floor or ceiling. Open
        ''' walls also get two end caps. Each opening is matched to a segment by SegIndex; its T0/T1
        ''' are fractions along that segment and its Z0/Z1 are heights above the wall base.
        ''' </summary>
        Friend Sub CollectFacesWithOpenings(faces As List(Of FaceInfo), vp As Viewport, vp3D As Viewport3D,
                                            openings As List(Of WallOpening))
            ' Fewer than two vertices gives no segment, and a height of exactly zero gives no
            ' faces.
            If Centerline.Count < 2 Then Exit Sub
            If ZHeight = 0.0 Then Exit Sub

            ' The material color wins unless it is empty; edges always use the entity color.
            Dim primaryColor = If(MaterialColor <> Color.Empty, MaterialColor, EntityColor)
            Dim edgeColor = EntityColor

            Dim halfWidth As Single = CSng(Me.Width / 2.0)
            Dim leftPts As PointF() = Nothing
            Dim rightPts As PointF() = Nothing
            ' Closed walls need mitered offsets at the first and last vertex too, because those
            ' vertices join through the wrap-around segment.
            If IsClosed Then
                ComputeClosedOffsetPolylines(Centerline, halfWidth, leftPts, rightPts)
            Else
                ComputeOffsetPolylines(Centerline, halfWidth, leftPts, rightPts)
            End If

            ' Both offset arrays have one point per centerline vertex.
            Dim count = leftPts.Length

            ' A closed wall of 4 vertices loops over segments 0 to 3, and Mod makes segment 3 run
            ' from vertex 3 back to vertex 0. An open wall stops at segment count - 2.
            For i As Integer = 0 To (If(IsClosed, count, count - 1)) - 1
                Dim nextI As Integer = (i + 1) Mod count
                Dim lA = leftPts(i), lB = leftPts(nextI)
                Dim rA = rightPts(i), rB = rightPts(nextI)

                ' An opening whose SegIndex matches no segment of this loop is never drawn.
                Dim segOpenings As New List(Of WallOpening)()
                For Each op In openings
                    If op.SegIndex = i Then segOpenings.Add(op)
                Next

                Dim bottomFeatures As New List(Of BoundaryFeature)()
                Dim topFeatures As New List(Of BoundaryFeature)()
                For Each op In segOpenings
                    ' Example: T0 -0.1, T1 0.4, Z0 0, Z1 2100 on a 2500-high wall clamps to t
                    ' 0..0.4 and z 0..2100. An opening that is empty after clamping is skipped
                    ' here and in the reveal loop alike.
                    Dim clampT0 = Math.Max(0.0, op.T0)
                    Dim clampT1 = Math.Min(1.0, op.T1)
                    Dim clampZ0 = Math.Max(0.0, op.Z0)
                    Dim clampZ1 = Math.Min(Me.ZHeight, op.Z1)
                    If clampT1 <= clampT0 OrElse clampZ1 <= clampZ0 Then Continue For

                    ' With a 0.5-unit tolerance, an opening that touches the base becomes a bottom
                    ' notch rising to its top (a door). One that touches the top becomes a top
                    ' notch hanging down to its bottom.
                    If clampZ0 <= 0.5 Then
                        bottomFeatures.Add(New BoundaryFeature() With {
                            .T0 = clampT0, .T1 = clampT1, .NotchZ = clampZ1, .IsBridge = False
                        })
                    ElseIf clampZ1 >= Me.ZHeight - 0.5 Then
                        topFeatures.Add(New BoundaryFeature() With {
                            .T0 = clampT0, .T1 = clampT1, .NotchZ = clampZ0, .IsBridge = False
                        })
                    ElseIf clampZ0 <= Me.ZHeight - clampZ1 Then
                        bottomFeatures.Add(New BoundaryFeature() With {
                            .T0 = clampT0, .T1 = clampT1, .BridgeZ0 = clampZ0, .BridgeZ1 = clampZ1, .IsBridge = True
                        })
                    Else
                        topFeatures.Add(New BoundaryFeature() With {
                            .T0 = clampT0, .T1 = clampT1, .BridgeZ0 = clampZ0, .BridgeZ1 = clampZ1, .IsBridge = True
                        })
                    End If
                Next

                ' Filled ByRef by BuildFacePolygon with one flag per outline vertex. A flag marks
                ' a vertex that starts one of the zero-width slit edges leading into or out of a
                ' bridge hole.
                Dim skipEdge As List(Of Boolean) = Nothing
                ' The outline is in (t, z) with absolute z from 0 to ZHeight.
                Dim facePoly = BuildFacePolygon(0.0, Me.ZHeight, bottomFeatures, topFeatures, skipEdge)
                Dim nV = facePoly.Count
                Dim wx0(nV - 1) As Double, wy0(nV - 1) As Double, wz0(nV - 1) As Double
                Dim wx1(nV - 1) As Double, wy1(nV - 1) As Double, wz1(nV - 1) As Double
                ' Each (t, z) vertex is placed at the same fraction t along the left edge lA→lB
                ' and the right edge rA→rB. Mitered corners make the two edges differ in length,
                ' so each side scales independently while sharing one outline.
                For vi As Integer = 0 To nV - 1
                    Dim p0 = Lerp(lA, lB, facePoly(vi).Item1)
                    Dim p1 = Lerp(rA, rB, facePoly(vi).Item1)
                    wx0(vi) = p0.X : wy0(vi) = p0.Y : wz0(vi) = facePoly(vi).Item2
                    wx1(vi) = p1.X : wy1(vi) = p1.Y : wz1(vi) = facePoly(vi).Item2
                Next

                ' Both side faces get the same vertex order and the same skip flags.
                Renderer3D.AddFaceFromWorld(faces, wx0, wy0, wz0,
                                            primaryColor, edgeColor, vp, vp3D, skipEdge, MaterialSpecular, MaterialShininess)
                Renderer3D.AddFaceFromWorld(faces, wx1, wy1, wz1,
                                            primaryColor, edgeColor, vp, vp3D, skipEdge, MaterialSpecular, MaterialShininess)

                ' The clamping and skip test repeat the first loop exactly, so every opening that
                ' shaped the outline also gets its reveals.
                For Each op In segOpenings
                    Dim clampT0 = Math.Max(0.0, op.T0)
                    Dim clampT1 = Math.Min(1.0, op.T1)
                    Dim clampZ0 = Math.Max(0.0, op.Z0)
                    Dim clampZ1 = Math.Min(Me.ZHeight, op.Z1)
                    If clampT1 <= clampT0 OrElse clampZ1 <= clampZ0 Then Continue For

                    Dim clL0 = Lerp(lA, lB, clampT0), clR0 = Lerp(rA, rB, clampT0)
                    Dim clL1 = Lerp(lA, lB, clampT1), clR1 = Lerp(rA, rB, clampT1)

                    ' The head face at Z1 is emitted only when the opening stops below the top,
                    ' using the same 0.5 tolerance as the classification, so a window reaching the
                    ' ceiling gets none.
                    If clampZ1 < Me.ZHeight - 0.5 Then
                        Renderer3D.AddFaceFromWorld(faces,
                            {clL0.X, clL1.X, clR1.X, clR0.X},
                            {clL0.Y, clL1.Y, clR1.Y, clR0.Y},
                            {clampZ1, clampZ1, clampZ1, clampZ1},
                            primaryColor, edgeColor, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
                    End If
                    ' The sill face lists its corners in the opposite winding to the head face. It
                    ' is skipped when the opening starts at the base, so a door has no sill.
                    If clampZ0 > 0.5 Then
                        Renderer3D.AddFaceFromWorld(faces,
                            {clL0.X, clR0.X, clR1.X, clL1.X},
                            {clL0.Y, clR0.Y, clR1.Y, clL1.Y},
                            {clampZ0, clampZ0, clampZ0, clampZ0},
                            primaryColor, edgeColor, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
                    End If

                    ' The two jamb faces at t0 and t1 span the full thickness, from the left edge
                    ' to the right edge, between Z0 and Z1.
                    Renderer3D.AddFaceFromWorld(faces,
                        {clL0.X, clR0.X, clR0.X, clL0.X},
                        {clL0.Y, clR0.Y, clR0.Y, clL0.Y},
                        {clampZ0, clampZ0, clampZ1, clampZ1},
                        primaryColor, edgeColor, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
                    Renderer3D.AddFaceFromWorld(faces,
                        {clL1.X, clR1.X, clR1.X, clL1.X},
                        {clL1.Y, clR1.Y, clR1.Y, clL1.Y},
                        {clampZ0, clampZ0, clampZ1, clampZ1},
                        primaryColor, edgeColor, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
                Next

                ' The bottom and top caps start as the whole segment (0..1), and each opening that
                ' reaches that boundary is cut out of them. For example, a floor-level door at t
                ' 0.3..0.5 leaves bottom strips (0, 0.3) and (0.5, 1). These tests use the
                ' unclamped Z0/Z1.
                Dim bottomPanels As New List(Of (Double, Double))()
                Dim topPanels As New List(Of (Double, Double))()
                bottomPanels.Add((0.0, 1.0))
                topPanels.Add((0.0, 1.0))
                For Each op In segOpenings
                    Dim clampT0 = Math.Max(0.0, op.T0)
                    Dim clampT1 = Math.Min(1.0, op.T1)
                    If clampT1 <= clampT0 Then Continue For
                    If op.Z0 <= 0.5 Then bottomPanels = SubtractTPanels(bottomPanels, clampT0, clampT1)
                    If op.Z1 >= Me.ZHeight - 0.5 Then topPanels = SubtractTPanels(topPanels, clampT0, clampT1)
                Next
                For Each panel In bottomPanels
                    Dim slL0 = Lerp(lA, lB, panel.Item1), slL1 = Lerp(lA, lB, panel.Item2)
                    Dim slR0 = Lerp(rA, rB, panel.Item1), slR1 = Lerp(rA, rB, panel.Item2)
                    ' New Double(3) {} is four zeros, which puts the bottom cap at z 0.
                    Renderer3D.AddFaceFromWorld(faces,
                        {slL0.X, slR0.X, slR1.X, slL1.X},
                        {slL0.Y, slR0.Y, slR1.Y, slL1.Y},
                        New Double(3) {}, primaryColor, edgeColor, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
                Next
                For Each panel In topPanels
                    Dim stL0 = Lerp(lA, lB, panel.Item1), stL1 = Lerp(lA, lB, panel.Item2)
                    Dim stR0 = Lerp(rA, rB, panel.Item1), stR1 = Lerp(rA, rB, panel.Item2)
                    ' The top cap sits at ZHeight, with its corners in the opposite winding to the
                    ' bottom cap.
                    Renderer3D.AddFaceFromWorld(faces,
                        {stL0.X, stL1.X, stR1.X, stR0.X},
                        {stL0.Y, stL1.Y, stR1.Y, stR0.Y},
                        {Me.ZHeight, Me.ZHeight, Me.ZHeight, Me.ZHeight},
                        primaryColor, edgeColor, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
                Next
            Next

            ' Only open walls have exposed ends. Each cap spans the full thickness and full height
            ' at the first or last vertex, and openings are not considered.
            If Not IsClosed Then
                Renderer3D.AddFaceFromWorld(faces,
                    {leftPts(0).X, rightPts(0).X, rightPts(0).X, leftPts(0).X},
                    {leftPts(0).Y, rightPts(0).Y, rightPts(0).Y, leftPts(0).Y},
                    {0.0, 0.0, CDbl(Me.ZHeight), CDbl(Me.ZHeight)},
                    primaryColor, edgeColor, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
                Renderer3D.AddFaceFromWorld(faces,
                    {leftPts(count - 1).X, rightPts(count - 1).X, rightPts(count - 1).X, leftPts(count - 1).X},
                    {leftPts(count - 1).Y, rightPts(count - 1).Y, rightPts(count - 1).Y, leftPts(count - 1).Y},
                    {0.0, 0.0, CDbl(Me.ZHeight), CDbl(Me.ZHeight)},
                    primaryColor, edgeColor, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
            End If
        End Sub

        ''' <summary>
        ''' Interpolates in double and rounds back to Single: t 0 gives a, t 1 gives b, and t 0.5
        ''' gives the midpoint.
        ''' </summary>
        Private Shared Function Lerp(a As PointF, b As PointF, t As Double) As PointF
            Return New PointF(CSng(a.X + (b.X - a.X) * t),
                              CSng(a.Y + (b.Y - a.Y) * t))
        End Function

        ''' <summary>
        ''' Builds the outline of one wall face in (t, z) coordinates, notched or
        ''' bridged around the given openings.
        ''' </summary>
        Private Shared Function BuildFacePolygon(z0 As Double, z1 As Double,
                                                 bottomFeatures As List(Of BoundaryFeature),
                                                 topFeatures As List(Of BoundaryFeature),
                                                 ByRef skipEdge As List(Of Boolean)) As List(Of (Double, Double))
            ' The outline walks the bottom edge from t 0 to 1, so bottom features are sorted
            ' ascending by T0. It walks the top edge back from 1 to 0, so top features are sorted
            ' descending. Overlapping features are not merged.
            bottomFeatures.Sort(Function(x, y) x.T0.CompareTo(y.T0))
            topFeatures.Sort(Function(x, y) y.T0.CompareTo(x.T0))

            Dim pts As New List(Of (Double, Double))()
            Dim bridgeBoundary As New List(Of Integer)()
            ' The outline starts at bottom-left (0, z0), runs along the bottom, climbs the t = 1
            ' side, returns along the top and ends at (0, z1). The closing edge back to the start
            ' is left implicit.
            pts.Add((0.0, z0))

            For Each fe In bottomFeatures
                ' A bottom bridge goes to T0 on the base, up a zero-width slit to the hole, around
                ' the ring (T0,Z0)→(T0,Z1)→(T1,Z1)→(T1,Z0)→(T0,Z0), and back down the slit. The
                ' vertex that starts each slit edge is recorded.
                If fe.IsBridge Then
                    pts.Add((fe.T0, z0))
                    bridgeBoundary.Add(pts.Count - 1)
                    pts.Add((fe.T0, fe.BridgeZ0))
                    pts.Add((fe.T0, fe.BridgeZ1))
                    pts.Add((fe.T1, fe.BridgeZ1))
                    pts.Add((fe.T1, fe.BridgeZ0))
                    pts.Add((fe.T0, fe.BridgeZ0))
                    bridgeBoundary.Add(pts.Count - 1)
                    pts.Add((fe.T0, z0))
                Else
                    pts.Add((fe.T0, z0))
                    pts.Add((fe.T0, fe.NotchZ))
                    pts.Add((fe.T1, fe.NotchZ))
                    pts.Add((fe.T1, z0))
                End If
            Next

            pts.Add((1.0, z0))
            pts.Add((1.0, z1))

            For Each fe In topFeatures
                ' This mirrors the bottom bridge. Because the top is walked right to left, it
                ' enters at T1 and traces the ring (T1,Z1)→(T1,Z0)→(T0,Z0)→(T0,Z1)→(T1,Z1).
                If fe.IsBridge Then
                    pts.Add((fe.T1, z1))
                    bridgeBoundary.Add(pts.Count - 1)
                    pts.Add((fe.T1, fe.BridgeZ1))
                    pts.Add((fe.T1, fe.BridgeZ0))
                    pts.Add((fe.T0, fe.BridgeZ0))
                    pts.Add((fe.T0, fe.BridgeZ1))
                    pts.Add((fe.T1, fe.BridgeZ1))
                    bridgeBoundary.Add(pts.Count - 1)
                    pts.Add((fe.T1, z1))
                Else
                    ' A top notch drops from the top edge at T1 to NotchZ, crosses to T0 and rises
                    ' again.
                    pts.Add((fe.T1, z1))
                    pts.Add((fe.T1, fe.NotchZ))
                    pts.Add((fe.T0, fe.NotchZ))
                    pts.Add((fe.T0, z1))
                End If
            Next

            pts.Add((0.0, z1))

            ' Flag j is True when the edge from vertex j to vertex j+1 is a bridge slit.
            skipEdge = New List(Of Boolean)()
            For j As Integer = 0 To pts.Count - 1
                skipEdge.Add(bridgeBoundary.Contains(j))
            Next
            Return pts
        End Function

        ''' <summary>
        ''' Removes the interval cutT0..cutT1 from each panel and splits a panel when the cut falls
        ''' inside it. For example, (0,1) cut by 0.3..0.5 gives (0,0.3) and (0.5,1). A cut that
        ''' covers a panel removes it, and one that only touches an endpoint leaves it whole.
        ''' </summary>
        Private Shared Function SubtractTPanels(panels As List(Of (Double, Double)),
                                                cutT0 As Double, cutT1 As Double) _
                                                As List(Of (Double, Double))
            Dim result As New List(Of (Double, Double))()
            For Each panel In panels
                If cutT1 <= panel.Item1 OrElse cutT0 >= panel.Item2 Then
                    result.Add(panel)
                Else
                    If cutT0 > panel.Item1 Then result.Add((panel.Item1, cutT0))
                    If cutT1 < panel.Item2 Then result.Add((cutT1, panel.Item2))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Finds the centerline segment nearest to <paramref name="pt"/>, the
        ''' normalised parameter (0..1) of the point projected onto that segment
        ''' and the squared distance to it.
        ''' </summary>
        Friend Sub NearestSegmentAndT(pt As PointF, ByRef segIndex As Integer, ByRef t As Double, ByRef distSq As Double)
            ' If there are fewer than two vertices, the outputs stay at segIndex -1 and distSq
            ' Double.MaxValue, so callers must check segIndex.
            segIndex = -1
            t = 0.0
            distSq = Double.MaxValue
            Dim n = Me.Centerline.Count
            If n < 2 Then Exit Sub
            ' Segments are numbered the same way as in CollectFacesWithOpenings, including the
            ' closing segment n-1 → 0 for closed walls.
            For i As Integer = 0 To (If(Me.IsClosed, n, n - 1)) - 1
                Dim j As Integer = (i + 1) Mod n
                Dim wa = Me.Centerline(i), wb = Me.Centerline(j)
                Dim dx As Double = wb.X - wa.X, dy As Double = wb.Y - wa.Y
                Dim lenSq = dx * dx + dy * dy
                Dim tVal As Double, px As Double, py As Double
                ' A segment shorter than about 3e-5 is treated as the single point wa.
                If lenSq < 1.0E-09 Then
                    tVal = 0.0 : px = wa.X : py = wa.Y
                Else
                    ' The projection parameter is dot(pt − wa, d) / |d|². For segment (0,0)-(10,0)
                    ' and pt (4,3), rawT is 0.4, the foot is (4,0) and distSq is 9. For pt (−5,1),
                    ' rawT is −0.5, which clamps to 0 and gives distSq 26.
                    Dim rawT = ((CDbl(pt.X) - wa.X) * dx + (CDbl(pt.Y) - wa.Y) * dy) / lenSq
                    tVal = Math.Max(0.0, Math.Min(1.0, rawT))
                    px = wa.X + tVal * dx : py = wa.Y + tVal * dy
                End If
                Dim ex = CDbl(pt.X) - px, ey = CDbl(pt.Y) - py
                Dim d2 = ex * ex + ey * ey
                ' The strict comparison means that on a tie the earlier segment wins.
                If d2 < distSq Then
                    distSq = d2 : segIndex = i : t = tVal
                End If
            Next
        End Sub

        ''' <summary>Returns the world-space length of segment <paramref name="segIndex"/>.</summary>
        Friend Function SegmentLength(segIndex As Integer) As Double
            ' The index wraps with Mod, so index n-1 returns the distance from the last vertex to
            ' the first even when the wall is open. Out-of-range indices return 0.
            Dim n = Me.Centerline.Count
            If segIndex < 0 OrElse segIndex >= n Then Return 0.0
            Dim j = (segIndex + 1) Mod n
            Dim dx = Me.Centerline(j).X - Me.Centerline(segIndex).X
            Dim dy = Me.Centerline(j).Y - Me.Centerline(segIndex).Y
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        Public Shared Sub ComputeOffsetPolylines(pts As List(Of PointF), halfWidth As Single,
                                                 ByRef leftPts As PointF(), ByRef rightPts As PointF())
            Dim n = pts.Count
            ' With n = 0, ReDim to -1 produces empty arrays.
            ReDim leftPts(n - 1)
            ReDim rightPts(n - 1)

            For i As Integer = 0 To n - 1
                Dim mnx As Single, mny As Single
                ' A lone point uses the fixed normal (0,1), so its left point is above it and its
                ' right point below it in Y.
                If n = 1 Then
                    mnx = 0.0F
                    mny = 1.0F
                ElseIf i = 0 Then
                    SegmentLeftNormal(pts(0), pts(1), mnx, mny)
                ElseIf i = n - 1 Then
                    SegmentLeftNormal(pts(n - 2), pts(n - 1), mnx, mny)
                Else
                    ' At an interior vertex, the miter normal makes the offset lines of the two
                    ' neighbouring segments meet at one corner point.
                    Dim s1nx As Single, s1ny As Single
                    Dim s2nx As Single, s2ny As Single
                    SegmentLeftNormal(pts(i - 1), pts(i), s1nx, s1ny)
                    SegmentLeftNormal(pts(i), pts(i + 1), s2nx, s2ny)
                    ComputeMiterNormal(s1nx, s1ny, s2nx, s2ny, mnx, mny)
                End If
                ' The left point lies along +normal, which is the segment direction turned a
                ' quarter turn counter-clockwise in XY; the right point mirrors it.
                leftPts(i) = New PointF(pts(i).X + mnx * halfWidth, pts(i).Y + mny * halfWidth)
                rightPts(i) = New PointF(pts(i).X - mnx * halfWidth, pts(i).Y - mny * halfWidth)
            Next
        End Sub

        Public Shared Sub ComputeClosedOffsetPolylines(pts As List(Of PointF), halfWidth As Single,
                                                       ByRef leftPts As PointF(), ByRef rightPts As PointF())
            Dim n = pts.Count
            ReDim leftPts(n - 1)
            ReDim rightPts(n - 1)
            For i As Integer = 0 To n - 1
                ' Indices wrap, so vertex 0 takes its incoming segment from vertex n-1. With two
                ' vertices both segments are opposite, their normals cancel, and
                ' ComputeMiterNormal falls back to the first normal.
                Dim prev = (i + n - 1) Mod n
                Dim nextI = (i + 1) Mod n
                Dim s1nx As Single, s1ny As Single
                Dim s2nx As Single, s2ny As Single
                SegmentLeftNormal(pts(prev), pts(i), s1nx, s1ny)
                SegmentLeftNormal(pts(i), pts(nextI), s2nx, s2ny)
                Dim mnx As Single, mny As Single
                ComputeMiterNormal(s1nx, s1ny, s2nx, s2ny, mnx, mny)
                leftPts(i) = New PointF(pts(i).X + mnx * halfWidth, pts(i).Y + mny * halfWidth)
                rightPts(i) = New PointF(pts(i).X - mnx * halfWidth, pts(i).Y - mny * halfWidth)
            Next
        End Sub

        Private Shared Sub ComputeMiterNormal(n1x As Single, n1y As Single, n2x As Single, n2y As Single,
                                              ByRef nx As Single, ByRef ny As Single)
            ' Returns the bisector of two unit normals scaled by 1/cos of half the turn angle, so
            ' the offset stays halfWidth from both segment lines. For example, n1 (0,1) and n2
            ' (1,0) give bisector (0.707,0.707), cos2 0.707, and result (1,1), which is √2 times
            ' as long.
            Dim sx = n1x + n2x
            Dim sy = n1y + n2y
            Dim sl = CSng(Math.Sqrt(sx * sx + sy * sy))
            ' Nearly opposite normals (a U-turn) sum to almost zero and would divide by zero, so
            ' the first normal is used instead.
            If sl < 0.001F Then nx = n1x : ny = n1y : Exit Sub
            sx /= sl : sy /= sl
            Dim cos2 = n1x * sx + n1y * sy
            ' Flooring the cosine at 0.2 caps the miter at 5 times halfWidth for very sharp
            ' angles. Beyond that cap, the corner no longer lies on both offset lines.
            If cos2 < 0.2F Then cos2 = 0.2F
            Dim scale = 1.0F / cos2
            nx = sx * scale : ny = sy * scale
        End Sub

        Private Shared Sub SegmentLeftNormal(a As PointF, b As PointF, ByRef nx As Single, ByRef ny As Single)
            ' Returns the unit normal (−dy, dx)/len, so a→b along +X gives (0,1). A segment
            ' shorter than 0.0001 falls back to (0,1).
            Dim dx = b.X - a.X, dy = b.Y - a.Y
            Dim len = CSng(Math.Sqrt(dx * dx + dy * dy))
            If len < 0.0001F Then nx = 0.0F : ny = 1.0F : Exit Sub
            nx = -dy / len : ny = dx / len
        End Sub

        Public Overrides Sub Draw(g As Graphics, vp As Viewport)
            If Not IsVisible Then Exit Sub
            If Centerline.Count >= 2 Then
                Dim halfWidth As Single = CSng(Me.Width / 2.0)
                Dim leftPts As PointF() = Nothing
                Dim rightPts As PointF() = Nothing
                If IsClosed Then
                    ComputeClosedOffsetPolylines(Centerline, halfWidth, leftPts, rightPts)
                Else
                    ComputeOffsetPolylines(Centerline, halfWidth, leftPts, rightPts)
                End If
                Dim n = leftPts.Length

                ' When a 3D view is active and the height is nonzero, a wireframe box is drawn
                ' through vp3D.Project. Otherwise only the plan outline is drawn.
                Dim vp3D = Viewport3DContext.Current
                Using pen As Pen = MakePen()
                    If vp3D IsNot Nothing AndAlso vp3D.Is3DViewActive AndAlso Me.ZHeight <> 0 Then
                        Dim leftTop As PointF(), leftBot As PointF()
                        Dim rightTop As PointF(), rightBot As PointF()
                        ReDim leftTop(n - 1), leftBot(n - 1)
                        ReDim rightTop(n - 1), rightBot(n - 1)

                        ' leftTop and rightTop are projected at z 0 and leftBot and rightBot at
                        ' ZHeight; each pair forms the horizontal outline of one level.
                        For i As Integer = 0 To n - 1
                            leftTop(i) = vp3D.Project(leftPts(i).X, leftPts(i).Y, 0, vp)
                            leftBot(i) = vp3D.Project(leftPts(i).X, leftPts(i).Y, Me.ZHeight, vp)
                            rightTop(i) = vp3D.Project(rightPts(i).X, rightPts(i).Y, 0, vp)
                            rightBot(i) = vp3D.Project(rightPts(i).X, rightPts(i).Y, Me.ZHeight, vp)
                        Next

                        ' Closed walls draw four loops. Open walls draw four polylines, plus a
                        ' cross line at each end on both levels.
                        If IsClosed Then
                            DrawClosedLines(g, pen, leftTop)
                            DrawClosedLines(g, pen, rightTop)
                            DrawClosedLines(g, pen, leftBot)
                            DrawClosedLines(g, pen, rightBot)
                        Else
                            If n >= 2 Then
                                g.DrawLines(pen, leftTop)
                                g.DrawLines(pen, rightTop)
                                g.DrawLines(pen, leftBot)
                                g.DrawLines(pen, rightBot)
                            End If
                            g.DrawLine(pen, leftTop(0), rightTop(0))
                            g.DrawLine(pen, leftTop(n - 1), rightTop(n - 1))
                            g.DrawLine(pen, leftBot(0), rightBot(0))
                            g.DrawLine(pen, leftBot(n - 1), rightBot(n - 1))
                        End If

                        ' These are the vertical edges joining the two levels at every offset
                        ' vertex on both sides.
                        For i As Integer = 0 To n - 1
                            g.DrawLine(pen, leftTop(i), leftBot(i))
                            g.DrawLine(pen, rightTop(i), rightBot(i))
                        Next
                    Else
                        ' Plan view ignores ZHeight and maps only the two offset outlines through
                        ' WorldToScreen.
                        Dim leftScr As PointF() = New PointF(n - 1) {}
                        Dim rightScr As PointF() = New PointF(n - 1) {}
                        For i As Integer = 0 To n - 1
                            leftScr(i) = vp.WorldToScreen(leftPts(i))
                            rightScr(i) = vp.WorldToScreen(rightPts(i))
                        Next
                        If IsClosed Then
                            DrawClosedLines(g, pen, leftScr)
                            DrawClosedLines(g, pen, rightScr)
                        Else
                            If n >= 2 Then
                                g.DrawLines(pen, leftScr)
                                g.DrawLines(pen, rightScr)
                            End If
                            g.DrawLine(pen, leftScr(0), rightScr(0))
                            g.DrawLine(pen, leftScr(n - 1), rightScr(n - 1))
                        End If
                    End If
                End Using

                ' When selected, each centerline vertex gets a 6-pixel blue square. It is
                ' projected at z 0 whenever the 3D view is active, regardless of height.
                If IsSelected Then
                    For Each v In Centerline
                        Dim sv = If(vp3D IsNot Nothing AndAlso vp3D.Is3DViewActive,
                                    vp3D.Project(v.X, v.Y, 0, vp),
                                    vp.WorldToScreen(v))
                        g.FillRectangle(Brushes.Blue, sv.X - 3.0F, sv.Y - 3.0F, 6.0F, 6.0F)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Draws each edge and then the closing edge from the last point to the first. Fewer than
        ''' two points draws nothing.
        ''' </summary>
        Private Shared Sub DrawClosedLines(g As Graphics, pen As Pen, pts As PointF())
            Dim n = pts.Length
            If n < 2 Then Exit Sub
            For i As Integer = 0 To n - 2
                g.DrawLine(pen, pts(i), pts(i + 1))
            Next
            g.DrawLine(pen, pts(n - 1), pts(0))
        End Sub

        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            If Centerline.Count < 2 Then Return False
            ' The test uses distance from the centerline, not the mitered outline. For width 300
            ' and tolerance 5, a point within 155 of any segment, including the closing segment of
            ' a closed wall, counts as a hit.
            Dim threshold As Double = Me.Width / 2.0 + tolerance
            For i As Integer = 0 To Centerline.Count - 2
                If DistanceToSegment(worldPt, Centerline(i), Centerline(i + 1)) <= threshold Then
                    Return True
                End If
            Next
            If IsClosed AndAlso DistanceToSegment(worldPt, Centerline.Last(), Centerline.First()) <= threshold Then
                Return True
            End If
            Return False
        End Function

        Public Overrides Function GetBoundingBox() As RectangleF?
            ' The bounds come from the offset vertices, so they include the thickness and any
            ' miter tips. A single vertex gives a box of zero width and height equal to Width.
            If Centerline.Count = 0 Then Return Nothing

            Dim halfW = CSng(Me.Width / 2.0)
            Dim leftPts As PointF() = Nothing
            Dim rightPts As PointF() = Nothing
            If IsClosed Then
                ComputeClosedOffsetPolylines(Centerline, halfW, leftPts, rightPts)
            Else
                ComputeOffsetPolylines(Centerline, halfW, leftPts, rightPts)
            End If

            Dim minX As Single = Single.MaxValue, minY As Single = Single.MaxValue
            Dim maxX As Single = Single.MinValue, maxY As Single = Single.MinValue

            For Each p In leftPts
                If p.X < minX Then minX = p.X
                If p.Y < minY Then minY = p.Y
                If p.X > maxX Then maxX = p.X
                If p.Y > maxY Then maxY = p.Y
            Next
            For Each p In rightPts
                If p.X < minX Then minX = p.X
                If p.Y < minY Then minY = p.Y
                If p.X > maxX Then maxX = p.X
                If p.Y > maxY Then maxY = p.Y
            Next

            Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
        End Function

        Public Overrides Function GetOsnapPoints() As List(Of OsnapPoint)
            Dim pts As New List(Of OsnapPoint)()
            If Centerline.Count = 0 Then Return pts

            ' Open walls offer the centerline ends as endpoints. Every segment midpoint is
            ' offered, plus the closing segment's midpoint when the wall is closed.
            If Not IsClosed Then
                pts.Add(New OsnapPoint(OsnapType.EndPoint, Centerline.First(), Nothing))
                pts.Add(New OsnapPoint(OsnapType.EndPoint, Centerline.Last(), Nothing))
            End If

            For i As Integer = 0 To Centerline.Count - 2
                Dim mid As New PointF((Centerline(i).X + Centerline(i + 1).X) / 2.0F,
                                      (Centerline(i).Y + Centerline(i + 1).Y) / 2.0F)
                pts.Add(New OsnapPoint(OsnapType.MidPoint, mid, Nothing))
            Next

            If IsClosed Then
                Dim mid As New PointF((Centerline.Last().X + Centerline.First().X) / 2.0F,
                                      (Centerline.Last().Y + Centerline.First().Y) / 2.0F)
                pts.Add(New OsnapPoint(OsnapType.MidPoint, mid, Nothing))
            End If

            Dim halfW = CSng(Me.Width / 2.0)
            Dim leftPts As PointF() = Nothing
            Dim rightPts As PointF() = Nothing
            If IsClosed Then
                ComputeClosedOffsetPolylines(Centerline, halfW, leftPts, rightPts)
            Else
                ComputeOffsetPolylines(Centerline, halfW, leftPts, rightPts)
                ' For open walls, the four outer corners at the ends of the offset outlines are
                ' also offered as endpoints.
                pts.Add(New OsnapPoint(OsnapType.EndPoint, leftPts.First(), Nothing))
                pts.Add(New OsnapPoint(OsnapType.EndPoint, leftPts.Last(), Nothing))
                pts.Add(New OsnapPoint(OsnapType.EndPoint, rightPts.First(), Nothing))
                pts.Add(New OsnapPoint(OsnapType.EndPoint, rightPts.Last(), Nothing))
            End If

            Return pts
        End Function

        Public Overrides Sub Move(dx As Double, dy As Double)
            For i As Integer = 0 To Centerline.Count - 1
                Centerline(i) = New PointF(CSng(Centerline(i).X + dx), CSng(Centerline(i).Y + dy))
            Next
        End Sub

        Public Overrides Sub Rotate(pivot As PointF, angleDeg As Double)
            For i As Integer = 0 To Centerline.Count - 1
                Centerline(i) = EntityBase.RotatePoint(Centerline(i), pivot, angleDeg)
            Next
        End Sub

        ''' <summary>
        ''' The vertices scale about the pivot, and Width is multiplied by the absolute factor so a
        ''' negative factor keeps the thickness positive. ZHeight is unchanged.
        ''' </summary>
        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            For i As Integer = 0 To Centerline.Count - 1
                Centerline(i) = EntityBase.ScalePoint(Centerline(i), pivot, factor)
            Next
            Me.Width *= Math.Abs(factor)
        End Sub

        ''' <summary>
        ''' Only the vertices are reflected. The outline is symmetric about the centerline, so the
        ''' wall keeps its shape even though left and right swap sides.
        ''' </summary>
        Public Overrides Sub Mirror(lineA As PointF, lineB As PointF)
            For i As Integer = 0 To Centerline.Count - 1
                Centerline(i) = EntityBase.MirrorPoint(Centerline(i), lineA, lineB)
            Next
        End Sub

        ''' <summary>
        ''' Vertex grips carry their vertex index. Edge-midpoint grips carry the index of the
        ''' segment's start vertex and include the closing segment when the wall is closed.
        ''' </summary>
        Public Overrides Function GetGripPoints() As List(Of GripPoint)
            Dim grips As New List(Of GripPoint)()
            Dim n = Centerline.Count
            If n = 0 Then Return grips
            For i As Integer = 0 To n - 1
                grips.Add(New GripPoint(Centerline(i), GripKind.Vertex, i))
            Next
            For i As Integer = 0 To (If(IsClosed, n, n - 1)) - 1
                Dim pA = Centerline(i), pB = Centerline((i + 1) Mod n)
                grips.Add(New GripPoint(New PointF((pA.X + pB.X) / 2.0F, (pA.Y + pB.Y) / 2.0F),
                                        GripKind.EdgeMidpoint, i))
            Next
            Return grips
        End Function

        Public Overrides Sub ApplyGripEdit(grip As GripPoint, newPt As PointF)
            Dim n = Centerline.Count
            Select Case grip.Kind
                Case GripKind.Vertex
                    Centerline(grip.Index) = newPt
                ' Both endpoints move by the offset from the current midpoint to newPt, which
                ' keeps the segment's length and direction. Segment (0,0)-(10,0) dragged from
                ' (5,0) to (5,3) becomes (0,3)-(10,3).
                Case GripKind.EdgeMidpoint
                    Dim j = (grip.Index + 1) Mod n
                    Dim pA = Centerline(grip.Index), pB = Centerline(j)
                    Dim mx = (pA.X + pB.X) / 2.0F, my = (pA.Y + pB.Y) / 2.0F
                    Dim dx = newPt.X - mx, dy = newPt.Y - my
                    Centerline(grip.Index) = New PointF(pA.X + dx, pA.Y + dy)
                    Centerline(j) = New PointF(pB.X + dx, pB.Y + dy)
            End Select
        End Sub

        ''' <summary>
        ''' Copies the geometry and the listed display and material properties; any other state
        ''' keeps the defaults of a new instance.
        ''' </summary>
        Public Overrides Function Clone() As EntityBase
            Return New WallEntity(Centerline, Width, ZHeight, IsClosed) With {
                .Handle = Handle,
                .Layer = Layer,
                .EntityColor = EntityColor,
                .LineType = LineType,
                .LineWeight = LineWeight,
                .MaterialColor = MaterialColor,
                .MaterialSpecular = MaterialSpecular,
                .MaterialShininess = MaterialShininess
            }
        End Function

        ''' <summary>
        ''' Holds one opening's footprint on a face boundary over t T0..T1. A notch reaches from its
        ''' edge to NotchZ, while a bridge is a hole from BridgeZ0 to BridgeZ1 reached through a
        ''' slit.
        ''' </summary>
        Private Structure BoundaryFeature
            Public T0 As Double
            Public T1 As Double
            Public NotchZ As Double
            Public BridgeZ0 As Double
            Public BridgeZ1 As Double
            Public IsBridge As Boolean
        End Structure

        ''' <summary>
        ''' Describes an opening on segment SegIndex: T0/T1 are fractions from the segment's start
        ''' vertex (0) to its next vertex (1), and Z0/Z1 are heights above the wall base, clamped
        ''' when used.
        ''' </summary>
        Friend Structure WallOpening
            Public SegIndex As Integer
            Public T0 As Double
            Public T1 As Double
            Public Z0 As Double
            Public Z1 As Double
        End Structure
    End Class
End Namespace
