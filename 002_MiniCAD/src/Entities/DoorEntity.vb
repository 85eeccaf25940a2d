' Models a door set into a wall: a rectangular footprint centred on InsertionPoint, with its
' length running along the wall direction (WallDirX, WallDirY). Every point is first built in a
' local frame, where x runs along the wall and y runs across it, and LocalToWorld then maps it to
' world space. ComputePlanCorners supplies the four footprint corners that drawing, hit testing,
' the bounding box and snapping all share. Move, Rotate and Scale change only the insertion point,
' the direction and the sizes, so all geometry is rebuilt on each call.
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities

    Public Class DoorEntity
        Inherits EntityBase

        ''' <summary>
        ''' VB array bounds are inclusive, so ArcPoints returns ARC_SEGS + 1 = 17 points, which make
        ''' 16 drawn segments.
        ''' </summary>
        Private Const ARC_SEGS As Integer = 16

        Public Property InsertionPoint As PointF
        ''' <summary>
        ''' LocalToWorld treats this pair as the local x axis. Local coordinates are only rotated
        ''' when the pair has length 1; any other length also scales them.
        ''' </summary>
        Public Property WallDirX As Single = 1.0F
        Public Property WallDirY As Single = 0.0F
        ''' <summary>
        ''' WallWidth sets the footprint depth across the wall, and DoorWidth sets its length along
        ''' the wall.
        ''' </summary>
        Public Property WallWidth As Double = 300
        Public Property DoorHeight As Double = 2100
        Public Property DoorWidth As Double = 900
        Public Property Type As DoorType = DoorType.SingleLeaf
        Public Property HingeOnLeft As Boolean = True

        Public Sub New()
            EntityColor = Color.Yellow
        End Sub

        Public Sub New(insertionPoint As PointF, wallDirX As Single, wallDirY As Single,
                       wallWidth As Double, doorHeight As Double, doorWidth As Double,
                       type As DoorType, hingeOnLeft As Boolean)
            Me.InsertionPoint = insertionPoint
            Me.WallDirX = wallDirX : Me.WallDirY = wallDirY
            Me.WallWidth = wallWidth : Me.DoorHeight = doorHeight : Me.DoorWidth = doorWidth
            Me.Type = type : Me.HingeOnLeft = hingeOnLeft
            EntityColor = Color.Yellow
        End Sub

        Public Overrides Function EntityType() As String
            ' Any type other than SingleLeaf is reported as "PORTA2".
            Return If(Type = DoorType.SingleLeaf, "PORTA1", "PORTA2")
        End Function

        Public Overrides Function GetZRange() As (Double, Double)?
            ' The door spans from the floor at z = 0 up to DoorHeight.
            Return (0.0, DoorHeight)
        End Function

        ''' <summary>
        ''' Local x maps onto (WallDirX, WallDirY) and local y onto the perpendicular (-WallDirY,
        ''' WallDirX). For example, with direction (0,1), local (10,0) adds (0,10) and local (0,10)
        ''' adds (-10,0).
        ''' </summary>
        Public Function LocalToWorld(localX As Single, localY As Single) As PointF
            Return New PointF(InsertionPoint.X + localX * WallDirX + localY * -WallDirY,
                              InsertionPoint.Y + localX * WallDirY + localY * WallDirX)
        End Function

        ''' <summary>
        ''' The l corners sit at -hw and the r corners at +hw; suffix 1 is the +hd face and suffix 2
        ''' is the -hd face. With the defaults, direction (1,0) and origin (0,0), this gives l1
        ''' (-450,150), l2 (-450,-150), r1 (450,150) and r2 (450,-150).
        ''' </summary>
        Public Sub ComputePlanCorners(ByRef l1 As PointF, ByRef l2 As PointF,
                                       ByRef r1 As PointF, ByRef r2 As PointF)
            Dim hw As Single = CSng(DoorWidth / 2), hd As Single = CSng(WallWidth / 2)
            l1 = LocalToWorld(-hw, hd) : l2 = LocalToWorld(-hw, -hd)
            r1 = LocalToWorld(hw, hd) : r2 = LocalToWorld(hw, -hd)
        End Sub

        ''' <summary>
        ''' The centre and radius are in local coordinates, and angles are measured from local x.
        ''' The angle is interpolated linearly from startDeg to endDeg, so an endDeg below startDeg
        ''' runs clockwise. Points are returned already in world space.
        ''' </summary>
        Public Function ArcPoints(cx As Single, cy As Single, r As Single,
                                   startDeg As Double, endDeg As Double) As PointF()
            Dim pts(ARC_SEGS) As PointF
            For i As Integer = 0 To ARC_SEGS
                Dim rad As Double = (startDeg + (endDeg - startDeg) * i / ARC_SEGS) * Math.PI / 180
                pts(i) = LocalToWorld(cx + CSng(r * Math.Cos(rad)), cy + CSng(r * Math.Sin(rad)))
            Next
            Return pts
        End Function

        Public Overrides Sub Draw(g As Graphics, vp As Viewport)
            If Not IsVisible Then Return
            ' hw and hd are passed on to the leaf helpers so they use the same half sizes as the
            ' corners.
            Dim hw As Single = CSng(DoorWidth / 2), hd As Single = CSng(WallWidth / 2)
            Dim l1, l2, r1, r2 As PointF
            ComputePlanCorners(l1, l2, r1, r2)

            ' The current 3D context may be Nothing, in which case the plan drawing below is used.
            Dim vp3 As Viewport3D = Viewport3DContext.Current
            Using pen As Pen = MakePen()
                ' Projects the corners at z = 0 and at z = DoorHeight and draws 12 edges: the
                ' bottom and top rectangles plus four verticals. It returns early, so no leaf or
                ' swing arc appears in 3D.
                If vp3 IsNot Nothing AndAlso vp3.Is3DViewActive Then
                    ' Despite the name, hd3 holds the door height, not a half depth.
                    Dim hd3 As Single = CSng(DoorHeight)
                    Dim s1 = vp3.Project(l1.X, l1.Y, 0, vp), s2 = vp3.Project(l2.X, l2.Y, 0, vp)
                    Dim s3 = vp3.Project(r1.X, r1.Y, 0, vp), s4 = vp3.Project(r2.X, r2.Y, 0, vp)
                    Dim s1t = vp3.Project(l1.X, l1.Y, hd3, vp), s2t = vp3.Project(l2.X, l2.Y, hd3, vp)
                    Dim s3t = vp3.Project(r1.X, r1.Y, hd3, vp), s4t = vp3.Project(r2.X, r2.Y, hd3, vp)
                    g.DrawLine(pen, s1, s2) : g.DrawLine(pen, s2, s4)
                    g.DrawLine(pen, s4, s3) : g.DrawLine(pen, s3, s1)
                    g.DrawLine(pen, s1t, s2t) : g.DrawLine(pen, s2t, s4t)
                    g.DrawLine(pen, s4t, s3t) : g.DrawLine(pen, s3t, s1t)
                    g.DrawLine(pen, s1, s1t) : g.DrawLine(pen, s2, s2t)
                    g.DrawLine(pen, s3, s3t) : g.DrawLine(pen, s4, s4t)
                    Return
                End If

                Dim l1s = vp.WorldToScreen(l1), l2s = vp.WorldToScreen(l2)
                Dim r1s = vp.WorldToScreen(r1), r2s = vp.WorldToScreen(r2)
                g.DrawLine(pen, l1s, l2s) : g.DrawLine(pen, l2s, r2s)
                g.DrawLine(pen, r2s, r1s) : g.DrawLine(pen, r1s, l1s)

                If Type = DoorType.SingleLeaf Then
                    Draw1Anta(g, pen, vp, hw, hd)
                Else
                    Draw2Ante(g, pen, vp, hw, hd)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' One leaf of full DoorWidth is hinged at the +hd corner on the hinge side. With defaults
        ''' and a left hinge, the hinge is at local (-450,150) and the leaf drawn open at 45° ends
        ''' near (186.4,786.4). The arc closes from 45° to 0° and ends at r1 (450,150). With a right
        ''' hinge, the leaf opens at 135° and the arc closes to 180°, ending at l1.
        ''' </summary>
        Private Sub Draw1Anta(g As Graphics, pen As Pen, vp As Viewport,
                             hw As Single, hd As Single)
            Dim leaf As Single = CSng(DoorWidth)
            Dim hp As Single = If(HingeOnLeft, -hw, hw)
            Dim maxA As Double = If(HingeOnLeft, 45.0, 135.0)
            Dim sweep As Double = If(HingeOnLeft, 0.0, 180.0)
            Dim ap = LocalToWorld(hp, hd)
            Dim ep = LocalToWorld(hp + CSng(leaf * Math.Cos(maxA * Math.PI / 180)),
                                   hd + CSng(leaf * Math.Sin(maxA * Math.PI / 180)))
            g.DrawLine(pen, vp.WorldToScreen(ap), vp.WorldToScreen(ep))
            Dim pts = ArcPoints(hp, hd, leaf, maxA, sweep)
            For i As Integer = 0 To pts.Length - 2
                g.DrawLine(pen, vp.WorldToScreen(pts(i)), vp.WorldToScreen(pts(i + 1)))
            Next
        End Sub

        ''' <summary>
        ''' Two leaves, each half of DoorWidth, are hinged at both +hd corners: the left one opens
        ''' at 45° and the right one at 135°. With lh = 450, both arcs close to local (0,150), the
        ''' middle of the face. HingeOnLeft does not affect this layout.
        ''' </summary>
        Private Sub Draw2Ante(g As Graphics, pen As Pen, vp As Viewport,
                             hw As Single, hd As Single)
            Dim lh As Single = CSng(DoorWidth / 2)
            Dim hLeft = LocalToWorld(-hw, hd)
            Dim mid = LocalToWorld(-hw + CSng(lh * Math.Cos(Math.PI / 4)), hd + CSng(lh * Math.Sin(Math.PI / 4)))
            g.DrawLine(pen, vp.WorldToScreen(hLeft), vp.WorldToScreen(mid))
            Dim pts1 = ArcPoints(-hw, hd, lh, 45.0, 0.0)
            For i As Integer = 0 To pts1.Length - 2
                g.DrawLine(pen, vp.WorldToScreen(pts1(i)), vp.WorldToScreen(pts1(i + 1)))
            Next
            Dim hRight = LocalToWorld(hw, hd)
            Dim mid3 = LocalToWorld(hw + CSng(lh * Math.Cos(3 * Math.PI / 4)), hd + CSng(lh * Math.Sin(3 * Math.PI / 4)))
            g.DrawLine(pen, vp.WorldToScreen(hRight), vp.WorldToScreen(mid3))
            Dim pts3 = ArcPoints(hw, hd, lh, 135.0, 180.0)
            For i As Integer = 0 To pts3.Length - 2
                g.DrawLine(pen, vp.WorldToScreen(pts3(i)), vp.WorldToScreen(pts3(i + 1)))
            Next
        End Sub

        ''' <summary>
        ''' The tolerance is never below 2.0. Only the four footprint edges and the straight leaf
        ''' lines are tested, not the swing arcs.
        ''' </summary>
        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            Dim l1, l2, r1, r2 As PointF
            ComputePlanCorners(l1, l2, r1, r2)
            Dim tol = Math.Max(tolerance, 2.0)
            Return DistanceToSegment(worldPt, l1, l2) <= tol OrElse DistanceToSegment(worldPt, l2, r2) <= tol OrElse
                   DistanceToSegment(worldPt, r2, r1) <= tol OrElse DistanceToSegment(worldPt, r1, l1) <= tol OrElse
                   HitTestPanel(worldPt, tol)
        End Function

        ''' <summary>
        ''' Rebuilds the same leaf segments that Draw1Anta and Draw2Ante draw, so a change to the
        ''' leaf geometry there must be repeated here.
        ''' </summary>
        Private Function HitTestPanel(worldPt As PointF, tol As Double) As Boolean
            Dim hw As Single = CSng(DoorWidth / 2), hd As Single = CSng(WallWidth / 2)
            If Type = DoorType.SingleLeaf Then
                Dim hp As Single = If(HingeOnLeft, -hw, hw)
                Dim maxA As Double = If(HingeOnLeft, 45.0, 135.0)
                Dim leaf As Single = CSng(DoorWidth)
                Dim ap = LocalToWorld(hp, hd)
                Dim ep = LocalToWorld(hp + CSng(leaf * Math.Cos(maxA * Math.PI / 180)),
                                       hd + CSng(leaf * Math.Sin(maxA * Math.PI / 180)))
                Return DistanceToSegment(worldPt, ap, ep) <= tol
            End If
            Dim lh As Single = CSng(DoorWidth / 2)
            Dim hL = LocalToWorld(-hw, hd)
            Dim mL = LocalToWorld(-hw + CSng(lh * Math.Cos(Math.PI / 4)), hd + CSng(lh * Math.Sin(Math.PI / 4)))
            Dim hRi = LocalToWorld(hw, hd)
            Dim mR = LocalToWorld(hw + CSng(lh * Math.Cos(3 * Math.PI / 4)), hd + CSng(lh * Math.Sin(3 * Math.PI / 4)))
            Return DistanceToSegment(worldPt, hL, mL) <= tol OrElse DistanceToSegment(worldPt, hRi, mR) <= tol
        End Function

        ''' <summary>
        ''' Only the footprint corners are used, so the leaves and arcs drawn beyond the +hd face
        ''' fall outside this box.
        ''' </summary>
        Public Overrides Function GetBoundingBox() As RectangleF?
            Dim l1, l2, r1, r2 As PointF
            ComputePlanCorners(l1, l2, r1, r2)
            Dim minX As Single = Math.Min(Math.Min(l1.X, l2.X), Math.Min(r1.X, r2.X))
            Dim minY As Single = Math.Min(Math.Min(l1.Y, l2.Y), Math.Min(r1.Y, r2.Y))
            Dim maxX As Single = Math.Max(Math.Max(l1.X, l2.X), Math.Max(r1.X, r2.X))
            Dim maxY As Single = Math.Max(Math.Max(l1.Y, l2.Y), Math.Max(r1.Y, r2.Y))
            Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
        End Function

        Public Overrides Sub Move(dx As Double, dy As Double)
            ' Translating the insertion point is enough, because every other point is derived from
            ' it.
            InsertionPoint = New PointF(CSng(InsertionPoint.X + dx), CSng(InsertionPoint.Y + dy))
        End Sub

        Public Overrides Sub Rotate(pivot As PointF, angleDeg As Double)
            ' The direction is turned by the same angle as the position, so the door keeps its
            ' alignment with the wall.
            InsertionPoint = RotatePoint(InsertionPoint, pivot, angleDeg)
            Dim r = RotateVector(WallDirX, WallDirY, angleDeg)
            WallDirX = CSng(r.X) : WallDirY = CSng(r.Y)
        End Sub

        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            InsertionPoint = ScalePoint(InsertionPoint, pivot, factor)
            ' Sizes are multiplied by the absolute factor, so a negative factor never makes them
            ' negative. The wall direction is left unchanged.
            WallWidth *= Math.Abs(factor) : DoorHeight *= Math.Abs(factor) : DoorWidth *= Math.Abs(factor)
        End Sub

        Public Overrides Function Clone() As EntityBase
            ' Geometry goes through the constructor, and shared attributes are copied afterwards,
            ' including Handle, so the copy carries the same handle.
            Return New DoorEntity(InsertionPoint, WallDirX, WallDirY, WallWidth, DoorHeight, DoorWidth, Type, HingeOnLeft) With {
                .Handle = Handle, .Layer = Layer, .EntityColor = EntityColor, .LineType = LineType,
                .LineWeight = LineWeight, .MaterialColor = MaterialColor, .MaterialSpecular = MaterialSpecular,
                .MaterialShininess = MaterialShininess}
        End Function

        Public Overrides Function GetOsnapPoints() As List(Of OsnapPoint)
            Dim pts As New List(Of OsnapPoint)
            Dim l1, l2, r1, r2 As PointF
            ComputePlanCorners(l1, l2, r1, r2)
            ' Offers the four footprint corners as end points and the insertion point as the
            ' centre. Leaf tips are not offered as snap points.
            pts.Add(New OsnapPoint(OsnapType.EndPoint, l1, Nothing))
            pts.Add(New OsnapPoint(OsnapType.EndPoint, l2, Nothing))
            pts.Add(New OsnapPoint(OsnapType.EndPoint, r1, Nothing))
            pts.Add(New OsnapPoint(OsnapType.EndPoint, r2, Nothing))
            pts.Add(New OsnapPoint(OsnapType.Center, InsertionPoint, Nothing))
            Return pts
        End Function
    End Class
End Namespace
