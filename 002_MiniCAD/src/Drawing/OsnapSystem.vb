' Finds the object snap closest to the cursor and draws its marker. FindSnapPoint works in screen
' space. It keeps each visible entity whose bounding box touches a square of SnapRadius pixels
' around the cursor, then gathers that entity's fixed snap points and nearest point. When a
' reference point is given, it also gathers perpendicular and tangent points. Afterward it
' intersects the curves of the kept entities in pairs. Every candidate goes through one closure,
' which keeps the closest enabled point within SnapRadius. OsnapCurve describes segments and
' circular arcs for the OsnapMath helpers, which return world points.
Namespace MiniCAD.Drawing
''' <summary>
''' Owner is Nothing for intersection snaps, because FindSnapPoint passes no owner for them.
''' </summary>
Public Structure OsnapPoint : Public ReadOnly SnapType As OsnapType : Public ReadOnly Point As PointF : Public ReadOnly Owner As Entities.EntityBase
    Public Sub New(t As OsnapType, p As PointF, Optional owner As Entities.EntityBase = Nothing)
        SnapType = t : Point = p : Me.Owner = owner : End Sub
End Structure

''' <summary>
''' Holds either a segment (P1, P2) or a circle or arc (Center, Radius, angles in degrees); the
''' factories fill the unused fields with empty or zero values.
''' </summary>
Public Structure OsnapCurve
    Public ReadOnly IsArc     As Boolean
    Public ReadOnly P1, P2    As PointF : Public ReadOnly Center As PointF : Public ReadOnly Radius  As Double
    Public ReadOnly StartAngleDeg, EndAngleDeg As Double
    Private Sub New(isArc As Boolean, p1 As PointF, p2 As PointF, center As PointF, radius As Double, startDeg As Double, endDeg As Double)
        Me.IsArc = isArc : Me.P1 = p1 : Me.P2 = p2 : Me.Center = center : Me.Radius = radius : Me.StartAngleDeg = startDeg : Me.EndAngleDeg = endDeg
    End Sub
    Public Shared Function Segment(p1 As PointF, p2 As PointF) As OsnapCurve
        Return New OsnapCurve(False, p1, p2, PointF.Empty, 0, 0, 0) : End Function
    Public Shared Function FullCircle(center As PointF, radius As Double) As OsnapCurve
        Return New OsnapCurve(True, PointF.Empty, PointF.Empty, center, radius, 0, 360) : End Function
    Public Shared Function CircularArc(center As PointF, radius As Double, startDeg As Double, endDeg As Double) As OsnapCurve
        ' The end is pushed past the start so the sweep always runs upward. For example, start 300
        ' and end 30 give an end of 390, an arc that crosses 0°. Equal start and end give a 360°
        ' sweep, which AngleInRange treats as a full circle.
        Dim ea = endDeg : If ea <= startDeg Then ea += 360
        Return New OsnapCurve(True, PointF.Empty, PointF.Empty, center, radius, startDeg, ea)
    End Function
    ''' <summary>
    ''' Segments accept every angle. For an arc, the angle is wrapped into [Start, Start+360) and
    ''' compared with the end. With start 300 and end 390, the angle 10 becomes 370 and passes,
    ''' while 200 becomes 560 and fails.
    ''' </summary>
    Public Function AngleInRange(angleDeg As Double) As Boolean
        If Not IsArc Then Return True
        If EndAngleDeg - StartAngleDeg >= 360 Then Return True
        Dim a = angleDeg : While a < StartAngleDeg : a += 360 : End While : While a >= StartAngleDeg + 360 : a -= 360 : End While : Return a <= EndAngleDeg
    End Function
End Structure

Public Class OsnapSystem : Implements IDisposable
    Public Sub New() : End Sub
    ''' <summary>
    ''' Both GDI objects belong to this instance and are released in Dispose.
    ''' </summary>
    Private _markerPen As New Pen(Color.Yellow, 1.5F) : Private _labelFont As New Font("Segoe UI", 7.0F)

    Public Property OsnapEnabled As Boolean = True
    ''' <summary>
    ''' Measured in screen pixels; FindSnapPoint squares it so it can compare squared distances.
    ''' </summary>
    Public Property SnapRadius As Double = 15.0
    Public Property EnabledTypes As HashSet(Of OsnapType) = New HashSet(Of OsnapType) From {OsnapType.EndPoint, OsnapType.MidPoint, OsnapType.Center, OsnapType.Quadrant, OsnapType.NodePoint, OsnapType.Intersection}

    Public Function FindSnapPoint(rawWorld As PointF, vp As Viewport, entities As IEnumerable(Of Entities.EntityBase),
                                   Optional refPoint As PointF? = Nothing) As OsnapPoint?
        If Not OsnapEnabled Then Return Nothing
        ' best and thr are squared screen distances, so the comparisons need no square root.
        Dim sp = vp.WorldToScreen(rawWorld) : Dim thr = SnapRadius * SnapRadius : Dim best As Double = Double.MaxValue : Dim bestSnap As OsnapPoint? = Nothing
        Dim consider = Sub(t As OsnapType, p As PointF, owner As Entities.EntityBase)
                           If Not EnabledTypes.Contains(t) Then Return
                           Dim sc = vp.WorldToScreen(p) : Dim dX As Double = sc.X - sp.X, dY As Double = sc.Y - sp.Y : Dim dS = dX * dX + dY * dY
                           ' The strict less-than means the first candidate at an equal distance
                           ' wins, so fixed snap points beat later Nearest, Perpendicular, Tangent
                           ' and Intersection candidates at the same spot.
                           If dS <= thr AndAlso dS < best Then best = dS : bestSnap = New OsnapPoint(t, p, owner)
                       End Sub
        ' wR is the snap radius converted to world units, and cBnd is the world-space square used
        ' to cull entities. An entity with no bounding box is never culled.
        Dim wR = CSng(vp.ScreenLenToWorld(SnapRadius)) : Dim cBnd = New RectangleF(rawWorld.X - wR, rawWorld.Y - wR, wR * 2, wR * 2)
        Dim vis As New List(Of Entities.EntityBase)
        For Each en In entities
            If Not en.IsVisible Then Continue For
            Dim b = en.GetBoundingBox() : If b.HasValue AndAlso Not b.Value.IntersectsWith(cBnd) Then Continue For
            vis.Add(en)
            ' vis keeps the entities that pass the cull, so the intersection pass below only looks
            ' at entities near the cursor.
            For Each pt In en.GetOsnapPoints() : consider(pt.SnapType, pt.Point, en) : Next
            If EnabledTypes.Contains(OsnapType.Nearest) Then
                Dim np = en.GetNearestPoint(rawWorld) : If np.HasValue Then consider(OsnapType.Nearest, np.Value, en)
            End If
            ' Perpendicular and tangent points depend on the reference point, so both are skipped
            ' when the caller gives none.
            If refPoint.HasValue Then
                If EnabledTypes.Contains(OsnapType.Perpendicular) Then
                    For Each crv In en.GetOsnapCurves() : For Each pp In OsnapMath.PerpendicularPoints(crv, refPoint.Value) : consider(OsnapType.Perpendicular, pp, en) : Next : Next
                End If
                If EnabledTypes.Contains(OsnapType.Tangent) Then
                    For Each crv In en.GetOsnapCurves() : For Each tp In OsnapMath.TangentPoints(crv, refPoint.Value) : consider(OsnapType.Tangent, tp, en) : Next : Next
                End If
            End If
        Next
        If EnabledTypes.Contains(OsnapType.Intersection) Then
            ' Each entry pairs one entity's curves with their precomputed bounds, so the pair loop
            ' does not recompute the bounds for every comparison.
            Dim sets As New List(Of (List(Of OsnapCurve), List(Of RectangleF)))()
            For Each en In vis
                Dim curves = en.GetOsnapCurves() : If curves.Count = 0 Then Continue For
                Dim bboxes As New List(Of RectangleF)(curves.Count) : For Each c In curves : bboxes.Add(OsnapMath.CurveBounds(c)) : Next : sets.Add((curves, bboxes))
            Next
            ' j starts at i + 1, so only curves of different entities are intersected; crossings
            ' within one entity are never offered.
            For i = 0 To sets.Count - 2
                Dim c1 = sets(i).Item1, b1 = sets(i).Item2
                For j = i + 1 To sets.Count - 1
                    Dim c2 = sets(j).Item1, b2 = sets(j).Item2
                    For a = 0 To c1.Count - 1
                        For b = 0 To c2.Count - 1
                            ' Rejects pairs whose bounds are apart. Arc bounds cover the whole
                            ' circle, so this test only prunes and never drops a real hit. Boxes
                            ' that just touch still go on to the exact test.
                            If b1(a).Left > b2(b).Right OrElse b2(b).Left > b1(a).Right OrElse b1(a).Top > b2(b).Bottom OrElse b2(b).Top > b1(a).Bottom Then Continue For
                            ' Results are world points and still have to pass the screen-radius
                            ' test in consider.
                            For Each ix In OsnapMath.IntersectCurves(c1(a), c2(b)) : consider(OsnapType.Intersection, ix, Nothing) : Next
                        Next
                    Next
                Next
            Next
        End If
        Return bestSnap
    End Function

    Public Sub DrawSnapMarker(g As Graphics, snapPt As OsnapPoint, vp As Viewport)
        ' Markers are drawn in screen pixels around the converted point. r sets their size, so the
        ' marker size does not depend on zoom.
        Dim s = vp.WorldToScreen(snapPt.Point) : Dim r As Single = 9.0F
        Select Case snapPt.SnapType
            Case OsnapType.EndPoint : g.DrawRectangle(_markerPen, s.X - r / 2, s.Y - r / 2, r, r)
            Case OsnapType.MidPoint : Dim tri = {New PointF(s.X, s.Y - r), New PointF(s.X + r, s.Y + r * 0.6F), New PointF(s.X - r, s.Y + r * 0.6F)} : g.DrawPolygon(_markerPen, tri)
            Case OsnapType.Center : g.DrawEllipse(_markerPen, s.X - r / 2, s.Y - r / 2, r, r) : g.DrawLine(_markerPen, s.X - r, s.Y, s.X + r, s.Y) : g.DrawLine(_markerPen, s.X, s.Y - r, s.X, s.Y + r)
            Case OsnapType.Quadrant : Dim dia = {New PointF(s.X, s.Y - r), New PointF(s.X + r, s.Y), New PointF(s.X, s.Y + r), New PointF(s.X - r, s.Y)} : g.DrawPolygon(_markerPen, dia)
            Case OsnapType.NodePoint : g.DrawEllipse(_markerPen, s.X - r / 2, s.Y - r / 2, r, r) : g.DrawLine(_markerPen, s.X - r / 2, s.Y, s.X + r / 2, s.Y) : g.DrawLine(_markerPen, s.X, s.Y - r / 2, s.X, s.Y + r / 2)
            Case OsnapType.Nearest : g.DrawLine(_markerPen, s.X - r, s.Y - r, s.X + r, s.Y + r) : g.DrawLine(_markerPen, s.X + r, s.Y - r, s.X - r, s.Y + r) : g.DrawLine(_markerPen, s.X - r, s.Y - r, s.X + r, s.Y - r) : g.DrawLine(_markerPen, s.X - r, s.Y + r, s.X + r, s.Y + r)
            Case OsnapType.Intersection : g.DrawLine(_markerPen, s.X - r, s.Y - r, s.X + r, s.Y + r) : g.DrawLine(_markerPen, s.X + r, s.Y - r, s.X - r, s.Y + r)
            Case OsnapType.Perpendicular : g.DrawLine(_markerPen, s.X - r, s.Y, s.X, s.Y) : g.DrawLine(_markerPen, s.X, s.Y, s.X, s.Y - r) : g.DrawLine(_markerPen, s.X - r * 0.4F, s.Y, s.X - r * 0.4F, s.Y - r * 0.4F) : g.DrawLine(_markerPen, s.X - r * 0.4F, s.Y - r * 0.4F, s.X, s.Y - r * 0.4F)
            Case OsnapType.Tangent : g.DrawEllipse(_markerPen, s.X - r / 2, s.Y - r / 2, r, r) : g.DrawLine(_markerPen, s.X - r, s.Y + r / 2, s.X + r, s.Y + r / 2)
            ' Any snap type without its own shape gets a small X.
            Case Else : g.DrawLine(_markerPen, s.X - r / 2, s.Y - r / 2, s.X + r / 2, s.Y + r / 2) : g.DrawLine(_markerPen, s.X + r / 2, s.Y - r / 2, s.X - r / 2, s.Y + r / 2)
        End Select
        ' The label is the enum member name, placed just right of the marker.
        Dim lbl = snapPt.SnapType.ToString() : g.DrawString(lbl, _labelFont, Brushes.Yellow, s.X + r + 2, s.Y - 7)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' After this call the instance can no longer draw markers.
        _markerPen.Dispose() : _labelFont.Dispose()
    End Sub
End Class

Module OsnapMath
    ''' <summary>
    ''' Dispatches by curve kind. Mixed pairs always pass the segment first to
    ''' LineCircleIntersection, whatever the argument order.
    ''' </summary>
    Public Function IntersectCurves(a As OsnapCurve, b As OsnapCurve) As List(Of PointF)
        If Not a.IsArc AndAlso Not b.IsArc Then
            Dim inter = New List(Of PointF)() : Dim ip = LineLineIntersection(a.P1, a.P2, b.P1, b.P2) : If ip.HasValue Then inter.Add(ip.Value)
            Return inter
        End If
        If a.IsArc AndAlso Not b.IsArc Then Return LineCircleIntersection(b.P1, b.P2, a)
        If Not a.IsArc AndAlso b.IsArc Then Return LineCircleIntersection(a.P1, a.P2, b)
        Return CircleCircleIntersection(a, b)
    End Function
    Private Function LineLineIntersection(p1 As PointF, p2 As PointF, p3 As PointF, p4 As PointF) As PointF?
        ' d is the cross product of the two directions. Parallel or collinear segments give no
        ' point, even when they overlap.
        Dim dx1 As Double = p2.X - p1.X : Dim dy1 As Double = p2.Y - p1.Y : Dim dx2 As Double = p4.X - p3.X : Dim dy2 As Double = p4.Y - p3.Y : Dim d = dx1 * dy2 - dy1 * dx2 : If Math.Abs(d) < 1.0E-09 Then Return Nothing
        Dim dx3 = p3.X - p1.X, dy3 = p3.Y - p1.Y : Dim t1 = (dx3 * dy2 - dy3 * dx2) / d : Dim t2 = (dx3 * dy1 - dy3 * dx1) / d
        ' t1 and t2 are parameters along each segment, and the small tolerance lets touching
        ' endpoints count. Example: (0,0)-(2,0) against (1,-1)-(1,1) gives d = 4, t1 = t2 = 0.5,
        ' and the point (1,0).
        If t1 < -0.000001 OrElse t1 > 1.000001 OrElse t2 < -0.000001 OrElse t2 > 1.000001 Then Return Nothing
        Return New PointF(CSng(p1.X + t1 * dx1), CSng(p1.Y + t1 * dy1))
    End Function
    Private Function LineCircleIntersection(p1 As PointF, p2 As PointF, arc As OsnapCurve) As List(Of PointF)
        Dim result As New List(Of PointF)()
        ' Solves |p1 + t·(p2−p1) − Center|² = Radius² as the quadratic a·t² + b·t + c. A
        ' zero-length segment returns no points.
        Dim dX As Double = p2.X - p1.X : Dim dY As Double = p2.Y - p1.Y : Dim fX As Double = p1.X - arc.Center.X : Dim fY As Double = p1.Y - arc.Center.Y : Dim a = dX * dX + dY * dY : If a < 1.0E-12 Then Return result
        Dim b = 2 * (fX * dX + fY * dY) : Dim c = fX * fX + fY * fY - arc.Radius * arc.Radius : Dim disc = b * b - 4 * a * c : If disc < 0 Then Return result
        Dim sqD = Math.Sqrt(disc)
        ' Only roots in [0,1], within tolerance, lie on the segment itself.
        For Each t In {(-b - sqD) / (2 * a), (-b + sqD) / (2 * a)} : If t < -0.000001 OrElse t > 1.000001 Then Continue For
            ' Atan2 gives an angle between −180 and 180; AngleInRange wraps it into the arc's
            ' sweep.
            Dim xI = p1.X + t * dX : Dim yI = p1.Y + t * dY : Dim ang = Math.Atan2(yI - arc.Center.Y, xI - arc.Center.X) * 180 / Math.PI
            If arc.AngleInRange(ang) Then result.Add(New PointF(CSng(xI), CSng(yI)))
        Next : Return result
    End Function
    Private Function CircleCircleIntersection(a As OsnapCurve, b As OsnapCurve) As List(Of PointF)
        Dim result As New List(Of PointF)()
        ' Circles with the same center, including identical ones, give no points.
        Dim dX As Double = b.Center.X - a.Center.X : Dim dY As Double = b.Center.Y - a.Center.Y : Dim d = Math.Sqrt(dX * dX + dY * dY) : If d < 1.0E-09 Then Return result
        ' The first test rejects circles too far apart; the second rejects one circle lying inside
        ' the other.
        If d > a.Radius + b.Radius + 0.000001 Then Return result
        If d < Math.Abs(a.Radius - b.Radius) - 0.000001 Then Return result
        ' dist runs from a's center along the center line to the chord midpoint, and h is half the
        ' chord. Example: radius 5 at (0,0) and radius 5 at (8,0) give dist 4 and h 3, so the
        ' points are (4,±3). h2 is clamped to zero to absorb rounding near tangency.
        Dim dist = (a.Radius * a.Radius - b.Radius * b.Radius + d * d) / (2 * d) : Dim h2 = a.Radius * a.Radius - dist * dist : If h2 < 0 Then h2 = 0
        Dim h = Math.Sqrt(h2)
        Dim mx = a.Center.X + dist * dX / d : Dim my = a.Center.Y + dist * dY / d : Dim pDx = -dY / d * h : Dim pDy = dX / d * h : Dim cands = {New PointF(CSng(mx + pDx), CSng(my + pDy)), New PointF(CSng(mx - pDx), CSng(my - pDy))}
        ' When h is about zero the two candidates coincide. The second one is then skipped, so a
        ' tangent contact is reported once.
        Dim added As Boolean = False : Dim lastPt As PointF = Nothing : For Each pt In cands
            If added AndAlso Math.Abs(pt.X - lastPt.X) < 0.0001 AndAlso Math.Abs(pt.Y - lastPt.Y) < 0.0001 Then Continue For
            added = True : lastPt = pt
            ' A point counts only if it lies within both sweeps.
            Dim aA = Math.Atan2(pt.Y - a.Center.Y, pt.X - a.Center.X) * 180 / Math.PI : Dim aB = Math.Atan2(pt.Y - b.Center.Y, pt.X - b.Center.X) * 180 / Math.PI : If a.AngleInRange(aA) AndAlso b.AngleInRange(aB) Then result.Add(pt)
        Next : Return result
    End Function
    Public Function PerpendicularPoints(curve As OsnapCurve, refPt As PointF) As List(Of PointF)
        Dim result As New List(Of PointF)()
        If Not curve.IsArc Then
            ' For a segment, t is the projection of refPt onto the line. A projection outside the
            ' segment gives nothing, and the clamp only absorbs the tolerance.
            Dim dX As Double = curve.P2.X - curve.P1.X : Dim dY As Double = curve.P2.Y - curve.P1.Y : Dim len2 = dX * dX + dY * dY : If len2 < 1.0E-12 Then Return result
            Dim t = ((refPt.X - curve.P1.X) * dX + (refPt.Y - curve.P1.Y) * dY) / len2 : If t < -0.000001 OrElse t > 1.000001 Then Return result
            t = Math.Max(0, Math.Min(1, t)) : result.Add(New PointF(CSng(curve.P1.X + t * dX), CSng(curve.P1.Y + t * dY))) : Return result
        End If
        ' For an arc, the candidates are the near and far points where the line from the center
        ' through refPt meets the circle. A refPt at the center has no direction, so nothing is
        ' returned.
        Dim rDx As Double = refPt.X - curve.Center.X : Dim rDy As Double = refPt.Y - curve.Center.Y : Dim d = Math.Sqrt(rDx * rDx + rDy * rDy) : If d < 1.0E-09 Then Return result
        For Each s In {1, -1}
            Dim pX = curve.Center.X + s * curve.Radius * rDx / d : Dim pY = curve.Center.Y + s * curve.Radius * rDy / d : Dim ang = Math.Atan2(pY - curve.Center.Y, pX - curve.Center.X) * 180 / Math.PI : If curve.AngleInRange(ang) Then result.Add(New PointF(CSng(pX), CSng(pY)))
        Next : Return result
    End Function
    Public Function TangentPoints(curve As OsnapCurve, refPt As PointF) As List(Of PointF)
        Dim result As New List(Of PointF)()
        If Not curve.IsArc Then Return result
        ' Tangents exist only for arcs and circles, and only when refPt lies strictly outside the
        ' circle.
        Dim dX As Double = refPt.X - curve.Center.X : Dim dY As Double = refPt.Y - curve.Center.Y : Dim d = Math.Sqrt(dX * dX + dY * dY) : If d <= curve.Radius + 0.000001 Then Return result
        ' angTan is the angle at the center between refPt and a tangent point. With radius 5 and d
        ' = 10 it is 60°, so the points lie at angRef ± 60°.
        Dim angRef = Math.Atan2(dY, dX) : Dim angTan = Math.Acos(curve.Radius / d)
        For Each s In {1, -1}
            Dim angPt = angRef + s * angTan : Dim px = curve.Center.X + curve.Radius * Math.Cos(angPt) : Dim py = curve.Center.Y + curve.Radius * Math.Sin(angPt) : Dim angD = angPt * 180 / Math.PI : If curve.AngleInRange(angD) Then result.Add(New PointF(CSng(px), CSng(py)))
        Next : Return result
    End Function
    Public Function CurveBounds(c As OsnapCurve) As RectangleF
        If c.IsArc Then
            Dim r = CSng(c.Radius) : Return New RectangleF(c.Center.X - r, c.Center.Y - r, r * 2, r * 2)
        End If
        ' A horizontal or vertical segment gives a box of zero height or width, which the edge
        ' comparisons in FindSnapPoint still handle.
        Dim l = Math.Min(c.P1.X, c.P2.X) : Dim t = Math.Min(c.P1.Y, c.P2.Y) : Dim right = Math.Max(c.P1.X, c.P2.X) : Dim btm = Math.Max(c.P1.Y, c.P2.Y) : Return New RectangleF(l, t, right - l, btm - t)
    End Function
End Module
End Namespace
