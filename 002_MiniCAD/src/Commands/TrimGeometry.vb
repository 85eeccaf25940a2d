Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Commands
''' <summary>Pure geometry for trimming and extending LINE, ARC, CIRCLE and
''' LWPOLYLINE entities against cutting curves: compute the entity pieces that
''' survive after the one picked between the other curves is removed.</summary>
Module TrimGeometry
    Const ParamEps  As Double = 0.000001  ' line/polyline parameter tolerance
    Const AngleEps  As Double = 0.0001    ' arc angle tolerance (deg)
    Const MaxBlockDepth As Integer = 4    ' block explosion depth when collecting cutters
    Const ExtendReach As Double = 10000000.0  ' length of the extension rays

    ''' <summary>Is this an entity the trim can cut? LINE /
    ''' ARC / CIRCLE / LWPOLYLINE — per the design decision (no text/dim/hatch).</summary>
    Function SupportsTrim(ent As EntityBase) As Boolean
        Select Case ent.EntityType()
            Case "LINE", "ARC", "CIRCLE": Return True
            ' A polyline needs at least two vertices to have a segment to cut.
            Case "LWPOLYLINE": Return DirectCast(ent, PolylineEntity).Vertices.Count >= 2
        End Select
        Return False
    End Function

    ''' <summary>Gather the curves of <paramref name="ent"/> that can serve as
    ''' cutters for a trim. Block refs are recursively exploded
    ''' so the cutters are in world coordinates, matching
    ''' other picked entities. Entities with no cutting-curve output
    ''' (TEXT, MTEXT, DIMENSION, HATCH…) add nothing.</summary>
    Sub CollectCuttingCurves(ent As EntityBase, result As List(Of OsnapCurve), Optional depth As Integer = 0)
        Dim br = TryCast(ent, BlockReference)
        If br IsNot Nothing Then
            ' The depth limit caps recursion through nested blocks. Contents below it add no
            ' cutters.
            If br.Definition Is Nothing OrElse depth >= MaxBlockDepth Then Return
            For Each sub0 As EntityBase In br.Definition.Explode(
                    br.InsertionPoint, br.ScaleX, br.ScaleY, br.RotationDeg,
                    br.Layer, 0R, False)
                CollectCuttingCurves(sub0, result, depth + 1)
            Next
            Return
        End If
        result.AddRange(ent.GetOsnapCurves())
    End Sub

    ''' <summary>Trim <paramref name="target"/> against <paramref name="cutters"/>.
    ''' <paramref name="pick"/> is the point under the cursor (on the object).
    ''' Returns the replacement pieces; <paramref name="removed"/> receives the
    ''' segment that the pick point was on. Returns Nothing when untrimmable
    ''' (no cutter cuts the curve around the pick).</summary>
    Function Trim(target As EntityBase, cutters As List(Of OsnapCurve),
                  pick As PointF, ByRef removed As EntityBase) As List(Of EntityBase)
        removed = Nothing
        Select Case target.EntityType()
            Case "LINE"      : Return TrimLine(DirectCast(target, LineEntity), cutters, pick, removed)
            Case "ARC"       : Return TrimArc(DirectCast(target, ArcEntity), cutters, pick, removed)
            Case "CIRCLE"    : Return TrimCircle(DirectCast(target, CircleEntity), cutters, pick, removed)
            Case "LWPOLYLINE": Return TrimPolyline(DirectCast(target, PolylineEntity), cutters, pick, removed)
        End Select
        Return Nothing
    End Function

    ''' <summary>Given the cut parameters of a curve and the pick parameter
    ''' <paramref name="p"/>, return the [<paramref name="a"/>,
    ''' <paramref name="b"/>] bracket containing it. Returns False if no cut
    ''' lies strictly inside the curve's range.</summary>
    Private Function Bracket(cuts As List(Of Double), p As Double,
                             lo As Double, hi As Double, eps As Double,
                             ByRef a As Double, ByRef b As Double) As Boolean
        a = lo : b = hi
        For Each c In cuts
            ' Cuts at or next to the curve's own ends are ignored. A cutter touching an endpoint
            ' therefore does not count as a cut.
            If c <= lo + eps OrElse c >= hi - eps Then Continue For  ' end cut coincident: ignore
            If c <= p AndAlso c > a Then a = c
            If c > p AndAlso c < b Then b = c
        Next
        Return (a > lo OrElse b < hi)   ' something was actually cut
    End Function

    ''' <summary>The cyclic analogue of <see cref="Bracket"/> for closed curves —
    ''' full circles and closed polylines (period 360° / <paramref name="period"/>
    ''' segments). The cut set splits the period into arcs; returns the arc
    ''' containing <paramref name="p"/> as [<paramref name="a"/>, <paramref name="b"/>],
    ''' possibly wrapping past the period bounds (a &lt; 0 or b > period). False when the
    ''' closed curve has fewer than two distinct cut points.</summary>
    Private Function BracketCyclic(cuts As List(Of Double), p As Double,
                                   period As Double, eps As Double,
                                   ByRef a As Double, ByRef b As Double) As Boolean
        Dim u As New List(Of Double)
        For Each c In cuts
            Dim x As Double = c Mod period
            If x < 0R Then x += period
            ' Treat cuts within eps as one point, including across the 0/period seam. Otherwise a
            ' near-duplicate would count as a second cut.
            If u.Any(Function(y) Math.Abs(x - y) < eps OrElse
                                 Math.Abs(Math.Abs(x - y) - period) < eps) Then Continue For
            u.Add(x)
        Next
        ' A single cut on a closed curve opens it but separates no piece, so there is nothing to
        ' trim.
        If u.Count < 2 Then Return False
        u.Sort()
        Dim aboveP = u.Where(Function(x) x <= p).ToList()
        Dim belowP = u.Where(Function(x) x > p).ToList()
        ' With no cut at or below p, the bracket wraps back to the last cut. For example, cuts
        ' {90, 270} and p = 30 give a = 270 - 360 = -90 and b = 90.
        a = If(aboveP.Count > 0, aboveP.Max(), u.Max() - period)
        b = If(belowP.Count > 0, belowP.Min(), u.Min() + period)
        Return True
    End Function

    ''' <summary>Parameter t of where the perpendicular from
    ''' <paramref name="p"/> falls on the line p1→p2 (0 at p1, 1 at p2;
    ''' not clamped).</summary>
    Private Function ParamOnSegment(p1 As PointF, p2 As PointF, p As PointF) As Double
        Dim dx As Double = p2.X - p1.X, dy As Double = p2.Y - p1.Y
        Dim d2 As Double = dx * dx + dy * dy
        ' A degenerate segment maps every point to t = 0.
        If d2 < 1.0E-18 Then Return 0.0#
        Return ((p.X - p1.X) * dx + (p.Y - p1.Y) * dy) / d2
    End Function

    Private Function Lerp(p1 As PointF, p2 As PointF, t As Double) As PointF
        Return New PointF(CSng(p1.X + (p2.X - p1.X) * t), CSng(p1.Y + (p2.Y - p1.Y) * t))
    End Function

    '─── LINE ───────────────────────────────────────────────────────────────────

    Private Function TrimLine(ln As LineEntity, cutters As List(Of OsnapCurve),
                              pick As PointF, ByRef removed As EntityBase) As List(Of EntityBase)
        Dim seg = OsnapCurve.Segment(ln.StartPoint, ln.EndPoint)
        Dim ts As New List(Of Double)
        For Each cutter In cutters
            For Each ip In OsnapMath.IntersectCurves(seg, cutter)
                ts.Add(ParamOnSegment(ln.StartPoint, ln.EndPoint, ip))
            Next
        Next
        ' The pick is clamped to the segment, so a pick past an end brackets the end piece.
        Dim pt = Math.Max(0.0#, Math.Min(1.0#, ParamOnSegment(ln.StartPoint, ln.EndPoint, pick)))
        Dim a, b As Double
        ' Nothing is returned when no interior cut exists.
        If Not Bracket(ts, pt, 0.0#, 1.0#, ParamEps, a, b) Then Return Nothing
        removed = LinePiece(ln, a, b)
        Dim rv As New List(Of EntityBase)
        ' Zero-length pieces at the ends are not added.
        If a > ParamEps Then rv.Add(LinePiece(ln, 0.0#, a))
        If b < 1.0# - ParamEps Then rv.Add(LinePiece(ln, b, 1.0#))
        Return rv
    End Function

    Private Function LinePiece(ln As LineEntity, a As Double, b As Double) As LineEntity
        Dim r As LineEntity = DirectCast(ln.Clone(), LineEntity)
        r.StartPoint = Lerp(ln.StartPoint, ln.EndPoint, a)
        r.EndPoint = Lerp(ln.StartPoint, ln.EndPoint, b)
        r.StartZ = ln.StartZ + (ln.EndZ - ln.StartZ) * a
        r.EndZ = ln.StartZ + (ln.EndZ - ln.StartZ) * b
        ' The piece is a clone of the source, so the selection flag is cleared here.
        r.IsSelected = False
        Return r
    End Function

    '─── ARC / CIRCLE (angle-based trim — same logic, different representation) ─

    Private Function AngleOf(center As PointF, p As PointF) As Double
        ' Atan2 gives -180 to 180, which is shifted here to [0, 360).
        Dim a As Double = Math.Atan2(CDbl(p.Y - center.Y), CDbl(p.X - center.X)) * 180.0# / Math.PI
        Return If(a < 0, a + 360.0#, a)
    End Function

    Private Function Norm360(a As Double) As Double
        a = a Mod 360.0#
        Return If(a < 0R, a + 360.0#, a)
    End Function

    Private Function TrimArc(ar As ArcEntity, cutters As List(Of OsnapCurve),
                             pick As PointF, ByRef removed As EntityBase) As List(Of EntityBase)
        Dim st As Double = Norm360(ar.StartAngleDeg)
        ' The sweep is measured counterclockwise from start to end. For example, start 350 and end
        ' 20 give sw = 30.
        Dim sw As Double = Norm360(ar.EndAngleDeg - ar.StartAngleDeg)
        ' Equal start and end angles are taken as a full turn.
        If sw < AngleEps Then sw = 360.0#
        Dim curve = OsnapCurve.CircularArc(ar.Center, ar.Radius, ar.StartAngleDeg, ar.EndAngleDeg)
        Dim ps As New List(Of Double)
        For Each cutter In cutters
            For Each ip In OsnapMath.IntersectCurves(curve, cutter)
                ' Cut angles are made relative to the start, so Bracket can work on the plain
                ' range [0, sw].
                ps.Add(Norm360(AngleOf(ar.Center, ip) - st))
            Next
        Next
        Dim p As Double = Norm360(AngleOf(ar.Center, pick) - st)
        ' A pick outside the sweep snaps to the nearer end. For example, with sw = 90 and p = 100,
        ' the gap to the end is 10 and the gap to the start is 260, so p becomes 90.
        If p > sw Then p = If(p - sw < 360.0# - p, sw, 0.0#)
        Dim a, b As Double
        If Not Bracket(ps, p, 0.0#, sw, AngleEps, a, b) Then Return Nothing
        removed = ArcPiece(ar, ar.Center, ar.Radius, st + a, st + b)
        Dim rv As New List(Of EntityBase)
        If a > AngleEps Then rv.Add(ArcPiece(ar, ar.Center, ar.Radius, st, st + a))
        If b < sw - AngleEps Then rv.Add(ArcPiece(ar, ar.Center, ar.Radius, st + b, st + sw))
        Return rv
    End Function

    Private Function TrimCircle(ci As CircleEntity, cutters As List(Of OsnapCurve),
                                pick As PointF, ByRef removed As EntityBase) As List(Of EntityBase)
        Dim curve = OsnapCurve.FullCircle(ci.Center, ci.Radius)
        Dim ps As New List(Of Double)
        For Each cutter In cutters
            For Each ip In OsnapMath.IntersectCurves(curve, cutter)
                ps.Add(AngleOf(ci.Center, ip))
            Next
        Next
        Dim a, b As Double
        If Not BracketCyclic(ps, AngleOf(ci.Center, pick), 360.0#, AngleEps, a, b) Then Return Nothing
        removed = ArcPiece(ci, ci.Center, ci.Radius, a, b)
        ' The surviving piece runs from b round to a + 360. With a = -90 and b = 90 that is 90 to
        ' 270, and ArcPiece normalizes the angles.
        Return New List(Of EntityBase) From {ArcPiece(ci, ci.Center, ci.Radius, b, a + 360.0#)}
    End Function

    Private Function ArcPiece(src As EntityBase, center As PointF, radius As Double,
                              fromDeg As Double, toDeg As Double) As ArcEntity
        Dim r As New ArcEntity(center, radius, Norm360(fromDeg), Norm360(toDeg))
        CopyStyle(src, r)
        Dim sa As ArcEntity = TryCast(src, ArcEntity)
        Dim sc As CircleEntity = TryCast(src, CircleEntity)
        If sa IsNot Nothing Then r.CenterZ = sa.CenterZ
        If sc IsNot Nothing Then r.CenterZ = sc.CenterZ
        Return r
    End Function

    Private Sub CopyStyle(src As EntityBase, dst As EntityBase)
        dst.Layer = src.Layer
        dst.EntityColor = src.EntityColor : dst.LineType = src.LineType
        dst.LineWeight = src.LineWeight
        dst.MaterialColor = src.MaterialColor
        dst.MaterialSpecular = src.MaterialSpecular
        dst.MaterialShininess = src.MaterialShininess
    End Sub

    '─── LWPOLYLINE ─────────────────────────────────────────────────────────────

    Private Function TrimPolyline(pl As PolylineEntity, cutters As List(Of OsnapCurve),
                                  pick As PointF, ByRef removed As EntityBase) As List(Of EntityBase)
        Dim v = pl.Vertices : Dim c As Integer = v.Count
        ' A closed flag with only two vertices is treated as open, because the closing segment
        ' would just retrace the first one.
        Dim closed As Boolean = pl.IsClosed AndAlso c > 2
        ' A closed polyline has the extra segment from the last vertex back to the first.
        Dim segCount As Integer = If(closed, c, c - 1)
        Dim ts As New List(Of Double)
        Dim pickS As Double = 0, bestD As Double = Double.MaxValue
        For i As Integer = 0 To segCount - 1
            Dim p1 As PointF = v(i), p2 As PointF = v(CInt((i + 1) Mod c))
            Dim seg = OsnapCurve.Segment(p1, p2)
            For Each cutter In cutters
                For Each ip In OsnapMath.IntersectCurves(seg, cutter)
                    ' The parameter is the segment index plus the clamped fraction. A cut at a
                    ' shared vertex can show up once per segment, which leaves the bracket
                    ' unchanged.
                    ts.Add(i + Math.Max(0.0#, Math.Min(1.0#, ParamOnSegment(p1, p2, ip))))
                Next
            Next
            Dim sj As Double = Math.Max(0.0#, Math.Min(1.0#, ParamOnSegment(p1, p2, pick)))
            Dim q = Lerp(p1, p2, sj)
            Dim d2 As Double = (q.X - pick.X) ^ 2 + (q.Y - pick.Y) ^ 2
            ' The pick is measured on the segment closest to it, so pickS uses the same
            ' index-plus-fraction scale as the cuts.
            If d2 < bestD Then bestD = d2 : pickS = i + sj
        Next
        Dim a, b As Double
        If closed Then
            If Not BracketCyclic(ts, pickS, CDbl(segCount), ParamEps, a, b) Then Return Nothing
        Else
            If Not Bracket(ts, pickS, 0.0#, segCount, ParamEps, a, b) Then Return Nothing
        End If

        removed = PolyPiece(pl, a, b, segCount)
        Dim rv As New List(Of EntityBase)
        If closed Then
            ' The piece left on a closed polyline runs from b past the seam to a + segCount, and
            ' comes out as one open polyline.
            rv.Add(PolyPiece(pl, b, a + segCount, segCount))
        Else
            If a > ParamEps Then rv.Add(PolyPiece(pl, 0.0#, a, segCount))
            If b < segCount - ParamEps Then rv.Add(PolyPiece(pl, b, CDbl(segCount), segCount))
        End If
        Return rv
    End Function

    Private Function PolyPiece(pl As PolylineEntity, fromS As Double, toS As Double, segCount As Integer) As PolylineEntity
        Dim pts As New List(Of PointF), v = pl.Vertices
        Dim vc = v.Count
        ' Z values are carried only when there is exactly one per vertex.
        Dim hasZ = (pl.VertexZList.Count = vc)
        Dim zs As New List(Of Double)
        Dim pushPt = Sub(s As Double)
            ' Open polylines clamp s to [0, segCount], and closed ones wrap it. For example, with
            ' segCount = 4, s = 5.5 maps to 1.5.
            Dim sp As Double = If(segCount < vc, Math.Max(0.0#, Math.Min(s, CDbl(segCount))), s Mod segCount)
            If sp < 0.0# Then sp += segCount
            ' Min keeps s = segCount on the last segment with t = 1 instead of indexing one
            ' segment too far.
            Dim i As Integer = Math.Min(CInt(Math.Floor(sp)), segCount - 1)
            Dim t As Double = sp - i
            pts.Add(Lerp(v(i), v(CInt((i + 1) Mod vc)), t))
            If hasZ Then zs.Add(pl.VertexZList(i) + (pl.VertexZList(CInt((i + 1) Mod vc)) - pl.VertexZList(i)) * t)
        End Sub
        pushPt(fromS)
        For k As Integer = CInt(Math.Floor(fromS)) + 1 To CInt(Math.Ceiling(toS)) - 1
            ' Whole-number parameters inside the range become vertices. Those within ParamEps of
            ' either end are skipped so no point is pushed twice.
            If k > fromS + ParamEps AndAlso k < toS - ParamEps Then pushPt(CDbl(k))
        Next
        pushPt(toS)
        ' Pieces are always open, even when cut from a closed polyline.
        Dim r As New PolylineEntity(pts, False)
        CopyStyle(pl, r)
        If hasZ Then r.VertexZList = zs
        Return r
    End Function
#Region "Look-To-Extend"

    ''' <summary>Is this an entity the extend can stretch?
    ''' LINE: always. LWPOLYLINE: open, at least 2 vertices (and not a
    ''' circle-generated polyline). ARC: always.</summary>
    Function SupportsExtend(ent As EntityBase) As Boolean
        Select Case ent.EntityType()
            Case "LINE", "ARC" : Return True
            Case "LWPOLYLINE"
                Dim pl = DirectCast(ent, PolylineEntity)
                Return pl.Vertices.Count >= 2 AndAlso Not pl.IsClosed AndAlso Not pl.CircleCenter.HasValue
        End Select
        Return False
    End Function

    ''' <summary>Can an end of <paramref name="target"/> reach
    ''' <paramref name="bb"/>? LINE / LWPOLYLINE: the extension ray beyond
    ''' either end hits the rectangle. ARC: the bounding square of its full
    ''' circle overlaps the rectangle.</summary>
    Function ExtendReachHits(target As EntityBase, bb As RectangleF) As Boolean
        Select Case target.EntityType()
            Case "LINE"
                Dim ln = DirectCast(target, LineEntity)
                Return RayHitsRect(ln.EndPoint, ln.StartPoint, bb) OrElse
                       RayHitsRect(ln.StartPoint, ln.EndPoint, bb)
            Case "ARC"
                Dim ar = DirectCast(target, ArcEntity)
                Dim r As Single = CSng(ar.Radius)
                Dim ringBB As New RectangleF(ar.Center.X - r, ar.Center.Y - r, 2 * r, 2 * r)
                ' An arc extends along its own circle, so only the circle's bounding square is
                ' tested.
                Return ringBB.IntersectsWith(bb)
            Case "LWPOLYLINE"
                Dim v = DirectCast(target, PolylineEntity).Vertices
                ' The rays run outward past the first and the last vertex, along the end segments.
                Return RayHitsRect(v(1), v(0), bb) OrElse RayHitsRect(v(v.Count - 2), v(v.Count - 1), bb)
        End Select
        Return False
    End Function

    ''' <summary>Does the ray starting at <paramref name="tip"/>, pointing away
    ''' from <paramref name="from"/>, hit the axis-aligned rectangle? Liang-
    ''' Barsky clipping.</summary>
    Private Function RayHitsRect(from As PointF, tip As PointF, rect As RectangleF) As Boolean
        Dim dx As Double = tip.X - from.X
        Dim dy As Double = tip.Y - from.Y
        Dim d As Double = Math.Sqrt(dx * dx + dy * dy)
        If d < 1.0E-12 Then Return False
        ' The ray is scaled to length ExtendReach, so a rectangle farther out than that counts as
        ' missed.
        dx = dx / d * ExtendReach
        dy = dy / d * ExtendReach
        Dim t0 As Double = 0.0, t1 As Double = 1.0
        Dim p() As Double = {-dx, dx, -dy, dy}
        Dim q() As Double = {tip.X - rect.Left, rect.Right - tip.X,
                             tip.Y - rect.Top, rect.Bottom - tip.Y}
        For i As Integer = 0 To 3
            ' The ray runs parallel to this edge, so it misses whenever the tip lies outside that
            ' edge.
            If Math.Abs(p(i)) < 1.0E-15 Then
                If q(i) < 0.0 Then Return False
                Continue For
            End If
            Dim t As Double = q(i) / p(i)
            If p(i) < 0.0 Then
                If t > t1 Then Return False
                If t > t0 Then t0 = t
            Else
                If t < t0 Then Return False
                If t < t1 Then t1 = t
            End If
        Next
        Return True
    End Function

    ''' <summary>Extend <paramref name="target"/> to the nearest cutting
    ''' curve beyond the picked end. <paramref name="pick"/> is the
    ''' point under the cursor on the object.
    ''' Returns a copy with the picked end moved to the hit point;
    ''' <paramref name="added"/> receives the piece between the old and the
    ''' new end. LINE and LWPOLYLINE extend straight along their end segment,
    ''' ARC extends along its circle. Returns Nothing when no cutting curve
    ''' lies ahead.</summary>
    Function Extend(target As EntityBase, cutters As List(Of OsnapCurve),
                    pick As PointF, ByRef added As EntityBase) As EntityBase
        added = Nothing
        Select Case target.EntityType()
            Case "LINE"
                Dim ln = DirectCast(target, LineEntity)
                ' The pick is compared with the midpoint parameter to choose the nearer end.
                Dim nearStart As Boolean = ParamOnSegment(ln.StartPoint, ln.EndPoint, pick) < 0.5
                Dim anchor As PointF = If(nearStart, ln.StartPoint, ln.EndPoint)
                ' The ray starts at the anchor end and points away from the other end.
                Dim hit = FirstHitAlongRay(If(nearStart, ln.EndPoint, ln.StartPoint), anchor, cutters)
                If Not hit.HasValue Then Return Nothing
                Dim r As LineEntity = DirectCast(ln.Clone(), LineEntity)
                r.IsSelected = False
                If nearStart Then r.StartPoint = hit.Value Else r.EndPoint = hit.Value
                added = New LineEntity(anchor, hit.Value)
                CopyStyle(ln, added)
                Return r
            Case "LWPOLYLINE"
                Dim pl = DirectCast(target, PolylineEntity), v = pl.Vertices
                Dim vc As Integer = v.Count
                ' The end is chosen by half of the parameter range, which counts segments rather
                ' than length.
                Dim nearStart As Boolean = PolylineParam(v, pick) < (vc - 1) / 2.0
                Dim ei As Integer = If(nearStart, 0, vc - 1)
                Dim dirIdx As Integer = If(nearStart, 1, vc - 2)
                Dim hit = FirstHitAlongRay(v(dirIdx), v(ei), cutters)
                If Not hit.HasValue Then Return Nothing
                Dim r As PolylineEntity = DirectCast(pl.Clone(), PolylineEntity)
                r.IsSelected = False : r.SetVertex(ei, hit.Value)
                added = New LineEntity(v(ei), hit.Value) : CopyStyle(pl, added)
                Return r
            Case "ARC"
                Dim ar = DirectCast(target, ArcEntity)
                Dim st As Double = Norm360(ar.StartAngleDeg)
                Dim sw As Double = Norm360(ar.EndAngleDeg - ar.StartAngleDeg)
                ' A zero sweep is not extended, although the trim treats the same arc as a full
                ' turn.
                If sw < AngleEps Then Return Nothing
                ' True when the pick lies nearer the arc's end than its start
                Dim pA As Double = Norm360(AngleOf(ar.Center, pick) - st)
                ' A pick outside the sweep goes to whichever end is angularly closer.
                Dim nearEnd As Boolean = If(pA <= sw, pA > sw / 2.0, pA - sw < 360.0 - pA)
                Dim curve = OsnapCurve.FullCircle(ar.Center, ar.Radius)
                Dim best As Double = Double.MaxValue
                For Each cutter In cutters
                    For Each ip In OsnapMath.IntersectCurves(curve, cutter)
                        Dim pH As Double = AngleOf(ar.Center, ip)
                        ' d is the angular gap going outward: counterclockwise past the end angle,
                        ' or clockwise back from the start angle.
                        Dim d As Double = If(nearEnd,
                                             Norm360(pH - (st + sw)),
                                             Norm360(st - pH))
                        ' Accept only hits in the gap outside the arc, so the extension never runs
                        ' back over the existing arc. For example, with a sweep of 270 a cutter
                        ' must lie within 90 degrees beyond the picked end.
                        If d > AngleEps AndAlso d < 360.0 - sw - AngleEps AndAlso d < best Then
                            best = d
                        End If
                    Next
                Next
                If best = Double.MaxValue Then Return Nothing
                Dim stNew As Double = If(nearEnd, st, st - best)
                ' This is the new end angle, not a sweep. ArcPiece normalizes it to [0, 360).
                Dim swNew As Double = If(nearEnd, st + sw + best, st + sw)
                Dim r = ArcPiece(ar, ar.Center, ar.Radius, stNew, swNew)
                added = If(nearEnd, ArcPiece(ar, ar.Center, ar.Radius, st + sw, swNew),
                           ArcPiece(ar, ar.Center, ar.Radius, stNew, st))
                Return r
        End Select
        Return Nothing
    End Function

    ''' <summary>First intersection of the ray starting at
    ''' <paramref name="tip"/>, pointing away from <paramref name="from"/>,
    ''' with one of <paramref name="cutters"/>.</summary>
    Private Function FirstHitAlongRay(from As PointF, tip As PointF,
                                      cutters As List(Of OsnapCurve)) As PointF?
        Dim dx As Double = tip.X - from.X
        Dim dy As Double = tip.Y - from.Y
        Dim d As Double = Math.Sqrt(dx * dx + dy * dy)
        If d < 1.0E-12 Then Return Nothing
        ' The far point is rounded to single precision to fit PointF.
        Dim far As New PointF(CSng(tip.X + dx / d * ExtendReach),
                              CSng(tip.Y + dy / d * ExtendReach))
        Dim ray = OsnapCurve.Segment(tip, far)
        Dim best As PointF? = Nothing
        Dim bestT As Double = Double.MaxValue
        For Each cutter In cutters
            For Each ip In OsnapMath.IntersectCurves(ray, cutter)
                ' Dividing by d makes the direction a unit vector, so t is the distance from the
                ' tip along the ray.
                Dim t As Double = (ip.X - tip.X) * dx / d + (ip.Y - tip.Y) * dy / d
                ' The small positive threshold skips a cutter that already touches the tip, so the
                ' end moves to the next curve out.
                If t > 1.0E-3 AndAlso t < bestT Then bestT = t : best = ip
            Next
        Next
        Return best
    End Function

    ''' <summary>Parameter of <paramref name="p"/> on the open polyline v:
    ''' segment index plus the position of the nearest point on that segment.</summary>
    Private Function PolylineParam(v As List(Of PointF), p As PointF) As Double
        Dim bestS As Double = 0.0, bestD As Double = Double.MaxValue
        For i As Integer = 0 To v.Count - 2
            Dim pt = Math.Max(0.0, Math.Min(1.0, ParamOnSegment(v(i), v(i + 1), p)))
            Dim q = Lerp(v(i), v(i + 1), pt)
            Dim d2 As Double = (q.X - p.X) ^ 2 + (q.Y - p.Y) ^ 2
            If d2 < bestD Then bestD = d2 : bestS = i + pt
        Next
        Return bestS
    End Function

#End Region

End Module
End Namespace
