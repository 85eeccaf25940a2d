' Models a circular arc by its center, radius, a Z height for the 3D view, and start and end
' angles in degrees, with the arc running counter-clockwise from start to end. Draw chooses its
' path from the shared Viewport3DContext.Current. In an active 3D view the arc is sampled into
' points and projected. Otherwise it is drawn with GDI+ through the Viewport's world-to-screen
' mapping. Hit testing, snapping, nearest-point and grip queries all rebuild points from center,
' radius and angle, so these four values are the only geometric state they share. Move, Rotate,
' Scale and Mirror change them in place, and Clone copies them together with the style and
' material values.
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities
    ''' <summary>
    ''' Represents a circular arc entity drawn counter-clockwise from <see cref="StartAngleDeg"/>
    ''' to <see cref="EndAngleDeg"/>, where angles are measured in degrees (standard math convention).
    ''' </summary>
    Public Class ArcEntity
        Inherits EntityBase

        Public Property Center As PointF
        Public Property Radius As Double
        ''' <summary>
        ''' Z height used only when the arc is projected in the 3D view; 2D drawing, picking and
        ''' snapping ignore it.
        ''' </summary>
        Public Property CenterZ As Double = 0

        ''' <summary>Start angle of the arc in degrees (math convention, CCW from +X axis).</summary>
        Public Property StartAngleDeg As Double

        ''' <summary>End angle of the arc in degrees (math convention, CCW from +X axis).</summary>
        Public Property EndAngleDeg As Double

        ''' <summary>
        ''' Values are stored as given, without normalizing, so a start of 370 stays 370 until
        ''' Rotate, Scale, Mirror or a grip edit normalizes it.
        ''' </summary>
        Public Sub New(center As PointF, radius As Double, startDeg As Double, endDeg As Double)
            Me.Center = center
            Me.Radius = radius
            Me.StartAngleDeg = startDeg
            Me.EndAngleDeg = endDeg
        End Sub

        Public Overrides Function EntityType() As String
            Return "ARC"
        End Function

        ' GDI+ DrawArc uses clockwise-positive-downward screen angles,
        ' which are the *negative* of our math convention.
        ' We negate both start and sweep to keep in world space.
        Private ReadOnly Property GdiStartAngle As Single
            Get
                Return CSng(-StartAngleDeg)
            End Get
        End Property

        Private ReadOnly Property GdiSweep As Single
            Get
                Dim sweep As Double = EndAngleDeg - StartAngleDeg
                ' A sweep of zero or less is wrapped by 360. For example, start 350 and end 10
                ' give -340 + 360 = 20 degrees, and equal angles give a full 360-degree circle.
                If sweep <= 0 Then sweep += 360
                Return CSng(-sweep)
            End Get
        End Property

        Public Overrides Sub Draw(g As Graphics, vp As Viewport)
            If Not IsVisible Then Return

            ' If the context is absent or its 3D view is off, the 2D GDI+ branch below runs
            ' instead.
            Dim ctx3d = Viewport3DContext.Current
            If ctx3d IsNot Nothing AndAlso ctx3d.Is3DViewActive Then
                ' Tessellate into polyline segments and project to 2D
                Dim sweep As Double = EndAngleDeg - StartAngleDeg
                ' This is the same wrap as in GdiSweep, so the tessellated arc covers the same
                ' span as the 2D arc.
                If sweep <= 0 Then sweep += 360
                Dim segments = 24
                ' An array declared with upper bound 24 holds 25 entries, so point 0 sits at the
                ' start angle and point 24 at start + sweep, closing the last of the 24 segments.
                Dim pts(segments) As PointF
                For i As Integer = 0 To segments
                    Dim a As Double = (StartAngleDeg + sweep * i / segments) * Math.PI / 180.0
                    Dim wx As Double = Center.X + Radius * Math.Cos(a)
                    Dim wy As Double = Center.Y + Radius * Math.Sin(a)
                    ' Every sample is projected at the single CenterZ, so the arc stays flat in a
                    ' plane parallel to XY.
                    pts(i) = ctx3d.Project(wx, wy, CenterZ, vp)
                Next
                Using pen As Pen = MakePen()
                    g.DrawLines(pen, pts)
                End Using
            Else
                Dim sc = vp.WorldToScreen(Center)
                ' DrawArc takes the bounding square of the full circle in screen units, so the
                ' screen center is offset by the screen radius on both axes.
                Dim r As Single = CSng(vp.WorldLenToScreen(Radius))
                Using pen As Pen = MakePen()
                    g.DrawArc(pen, sc.X - r, sc.Y - r, 2 * r, 2 * r, GdiStartAngle, GdiSweep)
                End Using
                ' Grips are drawn only in this 2D branch; a selected arc in the 3D view shows
                ' none.
                If IsSelected Then DrawGrips(g, vp)
            End If
        End Sub

        Private Sub DrawGrips(g As Graphics, vp As Viewport)
            ' Endpoints are rebuilt in world space from the raw angles and then mapped to screen,
            ' so they line up with the 2D arc drawn above.
            Dim startRad As Double = StartAngleDeg * Math.PI / 180.0
            Dim endRad As Double = EndAngleDeg * Math.PI / 180.0
            Dim sp As New PointF(CSng(Center.X + Radius * Math.Cos(startRad)),
                                 CSng(Center.Y + Radius * Math.Sin(startRad)))
            Dim ep As New PointF(CSng(Center.X + Radius * Math.Cos(endRad)),
                                 CSng(Center.Y + Radius * Math.Sin(endRad)))
            DrawGrip(g, vp.WorldToScreen(sp))
            DrawGrip(g, vp.WorldToScreen(ep))
        End Sub

        Private Shared Sub DrawGrip(g As Graphics, screenPt As PointF)
            Dim sz As Single = 6
            ' Fills a 6-pixel square centered on the screen point.
            g.FillRectangle(Brushes.Blue, screenPt.X - sz / 2, screenPt.Y - sz / 2, sz, sz)
        End Sub

        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            Dim dist As Double =
                Math.Sqrt((worldPt.X - Center.X) ^ 2 + (worldPt.Y - Center.Y) ^ 2)
            ' The radial test accepts a ring of width 2 * tolerance around the circle; points
            ' outside it fail before any angle work.
            If Math.Abs(dist - Radius) > tolerance Then Return False

            Dim angDeg As Double =
                Math.Atan2(worldPt.Y - Center.Y, worldPt.X - Center.X) * 180.0 / Math.PI
            angDeg = NormalizeAngle(angDeg)

            Dim sa As Double = NormalizeAngle(StartAngleDeg)
            Dim ea As Double = NormalizeAngle(EndAngleDeg)

            ' The 1-degree slack widens the span at both ends. When the normalized start exceeds
            ' the normalized end, the arc crosses the wrap point, so either side passes. For
            ' example, start 350 and end 10 accept 355 and 5.
            If sa <= ea Then
                Return angDeg >= sa - 1.0 AndAlso angDeg <= ea + 1.0
            Else
                Return angDeg >= sa - 1.0 OrElse angDeg <= ea + 1.0
            End If
        End Function

        Public Overrides Function GetBoundingBox() As RectangleF?
            Dim r As Single = CSng(Radius)
            ' The box bounds the whole circle rather than the arc, so it can be larger than the
            ' visible arc.
            Return New RectangleF(Center.X - r, Center.Y - r, 2 * r, 2 * r)
        End Function

        ''' <summary>
        ''' Osnap points for an arc: Center, two endpoints, and mid-point of the arc.
        ''' </summary>
        Public Overrides Function GetOsnapPoints() As List(Of OsnapPoint)
            Dim pts As New List(Of OsnapPoint) From {
                New OsnapPoint(OsnapType.Center, Center, Nothing)
            }

            Dim r As Single = CSng(Radius)
            Dim startRad As Double = StartAngleDeg * Math.PI / 180.0
            Dim endRad As Double = EndAngleDeg * Math.PI / 180.0

            Dim sp As New PointF(CSng(Center.X + r * Math.Cos(startRad)),
                                 CSng(Center.Y + r * Math.Sin(startRad)))
            Dim ep As New PointF(CSng(Center.X + r * Math.Cos(endRad)),
                                 CSng(Center.Y + r * Math.Sin(endRad)))
            pts.Add(New OsnapPoint(OsnapType.EndPoint, sp, Nothing))
            pts.Add(New OsnapPoint(OsnapType.EndPoint, ep, Nothing))

            Dim midAngle As Double = StartAngleDeg + (EndAngleDeg - StartAngleDeg) / 2.0
            ' The sweep wraps only when end is less than start. For example, start 350 and end 10
            ' give 350 + 20 / 2 = 360, the direction of 0 degrees. Equal angles give a midpoint at
            ' the start.
            If EndAngleDeg < StartAngleDeg Then
                midAngle = StartAngleDeg + (EndAngleDeg - StartAngleDeg + 360.0) / 2.0
            End If
            Dim midRad As Double = midAngle * Math.PI / 180.0
            Dim mp As New PointF(CSng(Center.X + r * Math.Cos(midRad)),
                                 CSng(Center.Y + r * Math.Sin(midRad)))
            pts.Add(New OsnapPoint(OsnapType.MidPoint, mp, Nothing))

            Return pts
        End Function

        Public Overrides Function GetNearestPoint(worldPt As PointF) As PointF?
            Dim dx As Double = worldPt.X - Center.X
            Dim dy As Double = worldPt.Y - Center.Y
            Dim d As Double = Math.Sqrt(dx * dx + dy * dy)
            Dim curve = OsnapCurve.CircularArc(Center, Radius, StartAngleDeg, EndAngleDeg)
            Dim ptAngle As Double =
                (If(d > 1.0E-9, Math.Atan2(dy, dx) * 180.0 / Math.PI, StartAngleDeg))
            ' Outside the arc's angular range, the nearest arc point is whichever endpoint is
            ' closer, compared by squared distance.
            If Not curve.AngleInRange(ptAngle) Then
                Dim sa As Double = StartAngleDeg * Math.PI / 180.0
                Dim ea As Double = EndAngleDeg * Math.PI / 180.0
                Dim sp As New PointF(CSng(Center.X + Radius * Math.Cos(sa)),
                                     CSng(Center.Y + Radius * Math.Sin(sa)))
                Dim ep2 As New PointF(CSng(Center.X + Radius * Math.Cos(ea)),
                                      CSng(Center.Y + Radius * Math.Sin(ea)))
                Dim sd As Double = (worldPt.X - sp.X) ^ 2 + (worldPt.Y - sp.Y) ^ 2
                Dim ed As Double = (worldPt.X - ep2.X) ^ 2 + (worldPt.Y - ep2.Y) ^ 2
                Return (If(sd <= ed, sp, ep2))
            End If
            ' The center has no unique nearest point on the circle, so no snap is returned.
            If d < 1.0E-9 Then Return Nothing
            ' Scaling the unit direction from the center to the point by the radius gives the
            ' closest point on the circle.
            Return New PointF(CSng(Center.X + Radius * dx / d),
                              CSng(Center.Y + Radius * dy / d))
        End Function

        Public Overrides Function GetOsnapCurves() As List(Of OsnapCurve)
            Return New List(Of OsnapCurve) From {
                OsnapCurve.CircularArc(Center, Radius, StartAngleDeg, EndAngleDeg)
            }
        End Function

        Public Overrides Sub Move(dx As Double, dy As Double)
            Center = New PointF(CSng(Center.X + dx), CSng(Center.Y + dy))
        End Sub

        Public Overrides Sub Rotate(pivot As PointF, angleDeg As Double)
            Center = RotatePoint(Center, pivot, angleDeg)
            ' Rotating an arc shifts both its start and end angles by the same amount.
            ' Positive angleDeg = CCW in world (Y-up) coords.
            StartAngleDeg = NormalizeAngle(StartAngleDeg + angleDeg)
            ' For example, a 0–90 arc rotated by 90 becomes 90–180, with the radius unchanged.
            EndAngleDeg = NormalizeAngle(EndAngleDeg + angleDeg)
        End Sub

        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            Center = ScalePoint(Center, pivot, factor)
            Radius *= Math.Abs(factor)
            ' A negative factor is a point reflection through the pivot, the same as a 180-degree
            ' turn. So the radius takes the absolute factor and both angles shift by 180.
            If factor < 0 Then
                StartAngleDeg = NormalizeAngle(StartAngleDeg + 180.0)
                EndAngleDeg = NormalizeAngle(EndAngleDeg + 180.0)
            End If
        End Sub

        Public Overrides Sub Mirror(lineA As PointF, lineB As PointF)
            Center = MirrorPoint(Center, lineA, lineB)
            Dim axisAngle As Double =
                Math.Atan2(lineB.Y - lineA.Y, lineB.X - lineA.X) * 180.0 / Math.PI
            ' Reflecting across an axis at angle θ maps direction a to 2θ − a and reverses the
            ' turning sense. Start and end are swapped to keep the arc counter-clockwise. For
            ' example, with the X axis as the mirror line, a 0–90 arc becomes start −90 and end 0
            ' before normalizing.
            Dim newEnd As Double = NormalizeAngle(2.0 * axisAngle - EndAngleDeg)
            Dim newStart As Double = NormalizeAngle(2.0 * axisAngle - StartAngleDeg)
            StartAngleDeg = newEnd
            EndAngleDeg = newStart
        End Sub

        Private Function GripEndpoint(angleDeg As Double) As PointF
            Dim rad As Double = angleDeg * Math.PI / 180.0
            Return New PointF(CSng(Center.X + Radius * Math.Cos(rad)),
                              CSng(Center.Y + Radius * Math.Sin(rad)))
        End Function

        ''' <summary>
        ''' Index 0 is the start grip and index 1 the end grip; ApplyGripEdit relies on this
        ''' numbering.
        ''' </summary>
        Public Overrides Function GetGripPoints() As List(Of GripPoint)
            Return New List(Of GripPoint) From {
                New GripPoint(GripEndpoint(StartAngleDeg), GripKind.Vertex, 0),
                New GripPoint(GripEndpoint(EndAngleDeg), GripKind.Vertex, 1)
            }
        End Function

        Public Overrides Sub ApplyGripEdit(grip As GripPoint, newPt As PointF)
            ' Only the direction from the center to the dragged point is used, so the radius never
            ' changes and the endpoint slides along the circle.
            Dim newAngle As Double =
                NormalizeAngle(
                    Math.Atan2(newPt.Y - Center.Y, newPt.X - Center.X) * 180.0 / Math.PI)
            If grip.Index = 0 Then StartAngleDeg = newAngle Else EndAngleDeg = newAngle
        End Sub

        Public Overrides Function Clone() As EntityBase
            ' Selection and visibility flags are not in this list, so the copy does not carry them
            ' over.
            Return New ArcEntity(Center, Radius, StartAngleDeg, EndAngleDeg) With {
                .Handle = Handle, .Layer = Layer,
                .EntityColor = EntityColor, .LineType = LineType,
                .LineWeight = LineWeight, .CenterZ = CenterZ,
                .MaterialColor = MaterialColor,
                .MaterialSpecular = MaterialSpecular,
                .MaterialShininess = MaterialShininess
            }
        End Function
    End Class
End Namespace
