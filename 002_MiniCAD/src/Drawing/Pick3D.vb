' Hit-tests and window-selects entities in an axonometric view by projecting world geometry to the
' screen with Viewport3D.Project and testing in 2D pixels, with no tolerance along Z. Lines and
' unfilled polylines are measured by distance to their projected segments. Every other entity
' becomes the convex hull of its bounding-box corners, projected at the bottom and top of its Z
' range. Z ranges of block references are computed through nested definitions and cached per
' definition, invalidated by EntityListVersion. PlaneToGround runs the projection backwards at a
' fixed Z by Newton iteration.
Imports System.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Drawing

    ''' <summary>
    ''' Pick/hit-test/rubber-band window/crossing in COORDINATE PROIETTATE 3D.
    ''' L'asse Z è una coordinata extra (AABB z-aware).
    ''' </summary>
    Public Module Pick3D

        ''' <summary>Vista Axo - 3D core. Pan/Zoom/Pick/Window nativi nello spazio
        ''' proiettato 2D; l'asse Z è una coordinata extra (z-aware AABB).</summary>
        Public Function IsActive(ByVal vp3D As Viewport3D) As Boolean
            ' A missing 3D viewport counts as inactive, so callers may pass Nothing.
            Return vp3D IsNot Nothing AndAlso vp3D.Is3DViewActive
        End Function

        ''' <summary>Picking nativo sullo spazio proiettato 2D, con tolleranza a schermo
        ''' e nessuna tolleranza Z.</summary>
        Public Function PickAt(ByVal entities As IEnumerable(Of EntityBase), ByVal screenPt As PointF,
                               ByVal tolPx As Double, ByVal vp As Viewport, ByVal vp3D As Viewport3D,
                               ByVal isPickable As Func(Of EntityBase, Boolean)) As EntityBase
            ' Two separate minima are kept, one for walls and one for everything else. Lines and
            ' unfilled polylines report area 0, so when they are hit they beat any hull-based
            ' entity. Ties keep the first entity met, because the comparison is strict.
            Dim best As EntityBase = Nothing, bestArea As Double = Double.MaxValue
            Dim bestW As EntityBase = Nothing, bestAreaW As Double = Double.MaxValue
            Dim area As Double
            For Each ent In entities
                If isPickable IsNot Nothing AndAlso Not isPickable(ent) Then Continue For
                ' HitTest returns the projected hull area of the hit through the ByRef argument,
                ' and PickAt ranks hits by it.
                If HitTest(ent, screenPt, tolPx, vp, vp3D, area) Then
                    ' Disambiguazione OVERLAP Entity / Wall sotto cursore: vince l'entità
                    ' non-muro con area minima; il Muro (area minima tra i muri) viene
                    ' restituito solo se nessun'altra entità è colpita.
                    If TypeOf ent Is WallEntity Then
                        If area < bestAreaW Then bestAreaW = area : bestW = ent
                    ElseIf area < bestArea Then
                        bestArea = area : best = ent
                    End If
                End If
            Next
            ' A wall is returned only when no non-wall entity was hit. The result is Nothing when
            ' nothing is hit.
            Return If(best IsNot Nothing, best, bestW)
        End Function

        ''' <summary>Hit-test esatto. Linee/polilinee non piene usano distanza-segmento 2D,
        ''' il resto usa la proiezione del z-range AABB + interno/bordo.</summary>
        Public Function HitTest(ByVal e As EntityBase, ByVal screenPt As PointF,
                                ByVal tolPx As Double, ByVal vp As Viewport, ByVal vp3D As Viewport3D,
                                ByRef area As Double) As Boolean
            ' Reset first so that segment-based hits report zero area to PickAt.
            area = 0
            Dim ln = TryCast(e, LineEntity)
            If ln IsNot Nothing Then
                ' Each endpoint is projected at its own Z, so a sloped line is tested along its
                ' true screen image.
                Dim pA = vp3D.Project(ln.StartPoint.X, ln.StartPoint.Y, ln.StartZ, vp)
                Dim pB = vp3D.Project(ln.EndPoint.X, ln.EndPoint.Y, ln.EndZ, vp)
                Return DistToSegment(screenPt, pA, pB) <= tolPx
            End If

            ' Polilinee non piene: distanza sui segmenti (incluso quello di chiusura se chiuse).
            Dim pl = TryCast(e, PolylineEntity)
            ' Filled polylines, and polylines with fewer than 2 vertices, skip this branch and
            ' fall through to the hull test below.
            If pl IsNot Nothing AndAlso pl.Vertices.Count >= 2 AndAlso Not pl.IsFilled Then
                ' Per-vertex Z is used only when the Z list matches the vertex count one for one.
                ' Otherwise every vertex is projected at Z 0.
                Dim hasZ = pl.VertexZList.Count = pl.Vertices.Count
                Dim ptsW As New List(Of PointF)(pl.Vertices.Count)
                For i As Integer = 0 To pl.Vertices.Count - 1
                    ptsW.Add(vp3D.Project(pl.Vertices(i).X, pl.Vertices(i).Y,
                                          If(hasZ, pl.VertexZList(i), 0.0), vp))
                Next
                Dim n As Integer = ptsW.Count
                For i As Integer = 0 To n - 2
                    If DistToSegment(screenPt, ptsW(i), ptsW(i + 1)) <= tolPx Then Return True
                Next
                ' The closing edge is added only for more than 2 points. With exactly 2 it would
                ' repeat the first segment.
                Return pl.IsClosed AndAlso n > 2 AndAlso
                       DistToSegment(screenPt, ptsW(n - 1), ptsW(0)) <= tolPx
            End If

            ' An entity with no bounding box yields Nothing and can never be hit.
            Dim ptsP = ProjectedHull(e, vp, vp3D)
            If ptsP Is Nothing Then Return False
            ' The area is computed before the inside test, so it is reported even when the hit
            ' comes only from edge tolerance.
            area = PolygonArea(ptsP)
            If PointInPolygon(screenPt, ptsP) Then Return True
            ' Mod wraps the last edge back to the first vertex. With a degenerate 1- or 2-point
            ' hull, PointInPolygon is always False, so only this distance test can hit.
            For i As Integer = 0 To ptsP.Count - 1
                If DistToSegment(screenPt, ptsP(i), ptsP((i + 1) Mod ptsP.Count)) <= tolPx Then Return True
            Next
            Return False
        End Function

        ''' <summary>Finestra (isWindow=True): tutta dentro il rettangolo; Crossing: intersezione.</summary>
        Public Function InWindow(ByVal e As EntityBase, ByVal rectScreen As RectangleF,
                                 ByVal isWindow As Boolean, ByVal vp As Viewport, ByVal vp3D As Viewport3D) As Boolean
            Dim ptsP = ProjectedHull(e, vp, vp3D)
            If ptsP Is Nothing Then Return False
            ' This is the hull's axis-aligned screen rectangle, not the hull itself. Width and
            ' height are floored at 0.01 so that a hull collapsed to a line or point still gives a
            ' non-empty rectangle.
            Dim brc = New RectangleF(ptsP.Min(Function(p) p.X), ptsP.Min(Function(p) p.Y),
                                     Math.Max(ptsP.Max(Function(p) p.X) - ptsP.Min(Function(p) p.X), 0.01F),
                                     Math.Max(ptsP.Max(Function(p) p.Y) - ptsP.Min(Function(p) p.Y), 0.01F))
            ' Window needs the whole rectangle inside the selection. Crossing needs any overlap.
            Return If(isWindow, rectScreen.Contains(brc), rectScreen.IntersectsWith(brc))
        End Function

        ''' <summary>Jacobiano del proietto alla quota Z; risolve (px,py) cercando l'XY
        ''' che si proietta al cursore.</summary>
        Public Function PlaneToGround(ByVal vp3D As Viewport3D, ByVal vp As Viewport,
                                      ByVal planePt As PointF, ByVal z As Double,
                                      ByRef ground As PointF) As Boolean
            ' The target is where planePt lands in the plain 2D viewport. The loop looks for the
            ' world XY at height z whose 3D projection lands there, starting from planePt itself.
            Dim target = vp.WorldToScreen(planePt)
            Dim gx As Double = planePt.X, gy As Double = planePt.Y
            For it As Integer = 0 To 5
                Dim pO = vp3D.Project(gx, gy, z, vp)
                ' A 1-unit world step in X and in Y gives finite-difference columns of the 2x2
                ' Jacobian. The estimate is exact when Project is affine in x and y.
                Dim pX = vp3D.Project(gx + 1, gy, z, vp)
                Dim pY = vp3D.Project(gx, gy + 1, z, vp)
                Dim jx1 As Double = pX.X - pO.X, jx2 As Double = pY.X - pO.X
                Dim jy1 As Double = pX.Y - pO.Y, jy2 As Double = pY.Y - pO.Y
                Dim det = jx1 * jy2 - jx2 * jy1
                ' Relative singularity test: it fails when det is tiny next to its own terms. The
                ' 1e-12 keeps the threshold above zero when everything is zero. On failure, ground
                ' is left untouched.
                If Math.Abs(det) < 0.000001 * (Math.Abs(jx1 * jy2) + Math.Abs(jx2 * jy1) + 0.000000000001) Then _
                    Return False
                Dim ex As Double = target.X - pO.X, ey As Double = target.Y - pO.Y
                ' Cramer's rule solves J·(dx,dy) = (ex,ey). Example: for a pure scale of 2 (jx1 =
                ' jy2 = 2, others 0), det = 4, and ex = 10 gives dx = 5.
                Dim dx = (jy2 * ex - jx2 * ey) / det, dy = (-jy1 * ex + jx1 * ey) / det
                gx += dx : gy += dy
                ' The error tested here was measured before this step, so the step is still
                ' applied before stopping at 0.01 px. At most 6 iterations run.
                If Math.Abs(ex) < 0.01 AndAlso Math.Abs(ey) < 0.01 Then Exit For
            Next
            If Double.IsNaN(gx) OrElse Double.IsInfinity(gx) OrElse
               Double.IsNaN(gy) OrElse Double.IsInfinity(gy) Then Return False
            ground = New PointF(CSng(gx), CSng(gy))
            Return True
        End Function

#Region "Helpers"

        ''' <summary>Convex hull del proietto degli 8 vertici AABB-local ai due piani-Z (z-aware).</summary>
        Public Function ProjectedHull(ByVal e As EntityBase, ByVal vp As Viewport, ByVal vp3D As Viewport3D) As List(Of PointF)
            Dim bb = e.GetBoundingBox()
            If bb Is Nothing Then Return Nothing
            Dim zr = ZRangeOf(e)
            ' With no Z range, both planes sit at Z 0. The duplicate corners are then removed by
            ' Distinct in ConvexHull.
            Dim z0 = If(zr IsNot Nothing, zr.Value.Item1, 0.0)
            Dim z1 = If(zr IsNot Nothing, zr.Value.Item2, 0.0)
            Dim b = bb.Value
            Dim pts As New List(Of PointF)(8)
            For Each z In {z0, z1}
                pts.Add(vp3D.Project(b.Left, b.Top, z, vp))
                pts.Add(vp3D.Project(b.Right, b.Top, z, vp))
                pts.Add(vp3D.Project(b.Right, b.Bottom, z, vp))
                pts.Add(vp3D.Project(b.Left, b.Bottom, z, vp))
            Next
            ' Projecting 8 corners at two heights makes the hull cover the box's whole vertical
            ' extent on screen.
            Return ConvexHull(pts)
        End Function

        ''' <summary>Range Z in coord. MONDO (zs-ze); gestisce ricorsivamente i blocchi.</summary>
        Private Function ZRangeOf(ByVal e As EntityBase) As (z0 As Double, z1 As Double)?
            ' A non-block entity reports its own range. A block uses its definition's local range,
            ' shifted by InsertionZ. MirrorZ negates and swaps the bounds: local 2..5 mirrored at
            ' InsertionZ 10 gives 5..8.
            Dim br = TryCast(e, BlockReference)
            If br Is Nothing Then Return e.GetZRange()
            If br.Definition Is Nothing Then Return Nothing
            Dim lr = LocalZRange(br.Definition, 0)
            If lr Is Nothing Then Return Nothing
            Dim lz0 = If(br.MirrorZ, -lr.Value.Item2, lr.Value.Item1)
            Dim lz1 = If(br.MirrorZ, -lr.Value.Item1, lr.Value.Item2)
            Return (br.InsertionZ + lz0, br.InsertionZ + lz1)
        End Function

        ''' <summary>Cache per BlockDefinition, con ConditionalWeakTable.</summary>
        Private Function LocalZRange(ByVal def As BlockDefinition, ByVal depth As Integer) As (z0 As Double, z1 As Double)?
            ' The depth cap stops recursion through cyclic or very deep nesting. Definitions past
            ' the cap contribute no range.
            If def Is Nothing OrElse depth >= StretchFence.MaxDepth Then Return Nothing
            Dim cache = _zCache.GetOrCreateValue(def)
            ' Version starts at -1, so a new entry is computed on first use. It is recomputed
            ' whenever the entity list version of the definition or of any nested definition changes.
            If cache.Version = def.EntityListVersion AndAlso
               cache.Deps.All(Function(d) d.Item1.EntityListVersion = d.Item2) Then Return cache.Range

            ' mn and mx collect the union of the child ranges. got records whether any child had a
            ' range, and Range stays Nothing if none did.
            Dim mn As Double = Double.MaxValue, mx As Double = Double.MinValue
            Dim got As Boolean = False
            Dim deps As New List(Of (BlockDefinition, Integer))()
            For Each ent In def.Entities
                Dim r As (z0 As Double, z1 As Double)?
                Dim br = TryCast(ent, BlockReference)
                If br IsNot Nothing Then
                    ' The recursive call runs before the nested entry is read below, so the
                    ' version recorded is the one just validated.
                    Dim nr = LocalZRange(br.Definition, depth + 1)
                    If br.Definition IsNot Nothing AndAlso depth + 1 < StretchFence.MaxDepth Then
                        Dim nc = _zCache.GetOrCreateValue(br.Definition)
                        ' The nested version and its own dependencies are copied flat into this
                        ' entry. A change at any depth then fails the All check and forces
                        ' recomputation.
                        deps.Add((br.Definition, nc.Version))
                        deps.AddRange(nc.Deps)
                    End If
                    ' Same offset-and-mirror transform as ZRangeOf, applied relative to the parent
                    ' definition.
                    r = If(nr Is Nothing, Nothing,
                           CType((br.InsertionZ + If(br.MirrorZ, -nr.Value.Item2, nr.Value.Item1),
                                  br.InsertionZ + If(br.MirrorZ, -nr.Value.Item1, nr.Value.Item2)),
                                 (Double, Double)?))
                Else
                    r = ent.GetZRange()
                End If
                If r Is Nothing Then Continue For
                got = True
                mn = Math.Min(mn, r.Value.Item1) : mx = Math.Max(mx, r.Value.Item2)
            Next
            cache.Range = If(got, CType((mn, mx), (Double, Double)?), Nothing)
            ' Version is stamped after the range is stored, so an entry counts as valid only once
            ' it is filled.
            cache.Version = def.EntityListVersion
            cache.Deps = deps
            Return cache.Range
        End Function

        ' Cache per blocco (chiave: definizione; chiave debole, niente perdite): range Z LOCALE
        ' + Version = EntityListVersion per l'invalidazione.
        Private ReadOnly _zCache As New Runtime.CompilerServices.ConditionalWeakTable(Of BlockDefinition, ZCacheEntry)
        ''' <summary>
        ''' One entry per definition holds its local Z range, the EntityListVersion it was computed
        ''' at, and the nested definitions with their versions.
        ''' </summary>
        Private Class ZCacheEntry
            Public Version As Integer = -1
            Public Deps As New List(Of (BlockDefinition, Integer))()
            Public Range As (z0 As Double, z1 As Double)?
        End Class

        ''' <summary>
        ''' Monotone-chain convex hull. Points are sorted by X then Y, and the lower chain is built,
        ''' then the upper. A cross product of 0 or less pops the last point, so collinear points
        ''' are dropped. Fewer than 3 distinct points are returned as they are.
        ''' </summary>
        Private Function ConvexHull(ByVal pts As List(Of PointF)) As List(Of PointF)
            ' Distinct compares PointF values exactly, so near-equal points both survive.
            Dim p = pts.Distinct().OrderBy(Function(q) q.X).ThenBy(Function(q) q.Y).ToList()
            If p.Count < 3 Then Return p
            Dim cross = Function(o As PointF, a As PointF, b As PointF) _
                CDbl(a.X - o.X) * CDbl(b.Y - o.Y) - CDbl(a.Y - o.Y) * CDbl(b.X - o.X)
            Dim h As New List(Of PointF)()
            For Each pt In p
                While h.Count >= 2 AndAlso cross(h(h.Count - 2), h(h.Count - 1), pt) <= 0
                    h.RemoveAt(h.Count - 1)
                End While
                h.Add(pt)
            Next
            ' lo marks where the upper chain begins, so its popping can never remove points of the
            ' lower chain.
            Dim lo = h.Count + 1
            For i = p.Count - 2 To 0 Step -1
                While h.Count >= lo AndAlso cross(h(h.Count - 2), h(h.Count - 1), p(i)) <= 0
                    h.RemoveAt(h.Count - 1)
                End While
                h.Add(p(i))
            Next
            ' The upper chain ends on the starting point, which is dropped to avoid a repeated
            ' vertex.
            h.RemoveAt(h.Count - 1)
            Return h
        End Function

        Private Function PolygonArea(ByVal poly As List(Of PointF)) As Double
            Dim area = 0.0
            For i = 0 To poly.Count - 1
                Dim p = poly(i), q = poly((i + 1) Mod poly.Count)
                ' Shoelace sum. The unit square (0,0),(1,0),(1,1),(0,1) gives terms 0+1+1+0 = 2,
                ' so the area is 1. Abs makes the orientation irrelevant.
                area += CDbl(p.X) * q.Y - CDbl(q.X) * p.Y
            Next
            Return Math.Abs(area) / 2
        End Function

        Private Function PointInPolygon(ByVal pt As PointF, ByVal poly As List(Of PointF)) As Boolean
            If poly.Count < 3 Then Return False
            Dim inside = False, j = poly.Count - 1
            For i = 0 To poly.Count - 1
                Dim yi = poly(i).Y, yj = poly(j).Y
                ' Even-odd ray casting toward +X. The strict > makes each edge half-open, so a
                ' vertex on the ray is counted once. The branch also guarantees yi ≠ yj, so the
                ' division is safe.
                If (yi > pt.Y) <> (yj > pt.Y) Then
                    If pt.X < (poly(j).X - poly(i).X) * (pt.Y - yi) / (yj - yi) + poly(i).X Then inside = Not inside
                End If
                j = i
            Next
            Return inside
        End Function

        ''' <summary>Distanza punto-segmento (clamp t).</summary>
        Private Function DistToSegment(ByVal p As PointF, ByVal a As PointF, ByVal b As PointF) As Double
            Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y
            Dim len2 = dx * dx + dy * dy
            ' t is the projection of p onto the segment, clamped to the range 0 to 1. A
            ' zero-length segment counts as point a. Example: a = (0,0), b = (10,0), p = (15,3)
            ' gives t = 1.5, clamped to 1, and a distance of √34 ≈ 5.83.
            Dim t = If(len2 = 0, 0.0, Math.Max(0.0, Math.Min(1.0, ((p.X - a.X) * dx + (p.Y - a.Y) * dy) / len2)))
            Dim ex = a.X + t * dx - p.X, ey = a.Y + t * dy - p.Y
            Return Math.Sqrt(ex * ex + ey * ey)
        End Function

#End Region

    End Module
End Namespace
