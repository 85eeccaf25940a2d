' Holds a 3D wire object as a list of world-space edges plus an optional list of polygon face
' loops, and keeps the two in step under every edit. The edges drive line drawing, hit testing,
' object snaps, the bounding box and the Z range. The faces reach only the filled solid renderer,
' through CollectFaces. Move, Rotate, Scale, ShiftZ, NegateZ, TransformEdges and StretchPoints
' each rewrite both lists, and all but StretchPoints also update the stored center. Edge3D and
' FaceLoop are structures, so every change writes a new element back into its list, and face
' coordinate arrays are replaced, never written into.
Imports MiniCAD.Drawing

Namespace MiniCAD.Entities

    Public Class Wire3DEntity
        Inherits Entity3DBase

        ''' <summary>Ακμή σε παγκόσμιο 3D χώρο.</summary>
        Public Structure Edge3D
            ''' <summary>
            ''' Start point of the edge in world coordinates. Every XY-only operation below keeps Z1
            ''' and Z2 unchanged.
            ''' </summary>
            Public X1, Y1, Z1 As Double
            Public X2, Y2, Z2 As Double
            Public Sub New(x1 As Double, y1 As Double, z1 As Double,
                           x2 As Double, y2 As Double, z2 As Double)
                Me.X1 = x1 : Me.Y1 = y1 : Me.Z1 = z1
                Me.X2 = x2 : Me.Y2 = y2 : Me.Z2 = z2
            End Sub
        End Structure

        ''' <summary>Μια έδρα = ανοιχτή ή κλειστή πολυγωνική αλυσίδα ακμών.</summary>
        Public Structure FaceLoop
            ''' <summary>
            ''' The three arrays are parallel: index j in each one gives vertex j. The loops below
            ''' size their output from one array and then read the others at the same index, so all
            ''' three must have the same length.
            ''' </summary>
            Public Xs() As Double   ' κορυφές X (παγκόσμιες)
            Public Ys() As Double
            Public Zs() As Double
            Public Sub New(xs() As Double, ys() As Double, zs() As Double)
                Me.Xs = xs : Me.Ys = ys : Me.Zs = zs
            End Sub
        End Structure

        ''' <summary>
        ''' The XY edit methods, hit testing, snapping and bounds read only this list, so an entity
        ''' that has faces but no edges is invisible to them.
        ''' </summary>
        Public Property Edges As New List(Of Edge3D)
        Sub AddEdge(x1 As Double, y1 As Double, z1 As Double,
                    x2 As Double, y2 As Double, z2 As Double)
            Edges.Add(New Edge3D(x1, y1, z1, x2, y2, z2))
        End Sub

        ''' <summary>
        ''' Household Theme (φάση H-2): οι έδρες του solid. Καθεμία είναι μια πολυγωνική
        ''' αλυσίδα που περνά στον 3D renderer μέσω του <see cref="CollectFaces"/>.
        ''' Κενή για τα legacy 3D objects (box/cylinder/…).
        ''' </summary>
        Public Property Faces As New List(Of FaceLoop)
        ''' <summary>
        ''' Stores the caller's arrays by reference without copying them, so the caller should not
        ''' change those arrays afterwards.
        ''' </summary>
        Sub AddFace(xs() As Double, ys() As Double, zs() As Double)
            Faces.Add(New FaceLoop(xs, ys, zs))
        End Sub

        ''' <summary>
        ''' Household Theme (φάση H-2): filled έδρες για τον 3D solid renderer
        ''' (<c>Renderer3D.AddFaceFromWorld</c>), με το χρώμα υλικού (ή της οντότητας).
        ''' Τα επίπεδα loops στο Z = 0 (πατώματα) παραλείπονται. Τα legacy 3D objects
        ''' (Wire3D χωρίς Faces) δεν δίνουν έδρες εδώ.
        ''' </summary>
        Friend Overrides Sub CollectFaces(outFaces As List(Of FaceInfo),
                                          vp As Viewport, vp3D As Viewport3D)
            ' Entities with edges but no faces produce nothing for the solid renderer, although
            ' Draw still shows their edges.
            If Faces.Count = 0 Then Return
            ' The fill uses the material color unless it is Color.Empty, in which case it falls
            ' back to the entity color. The outline always uses the entity color.
            Dim fill = If(MaterialColor <> Color.Empty, MaterialColor, EntityColor)
            Dim stroke = EntityColor
            For Each f In Faces
                ' Τα loops που είναι επίπεδα με όλα τα Z ~0 (πατώματα) παραβλέπονται.
                Dim flat = True
                ' A loop counts as flat when every Z is within 0.01 of its first Z. A loop with a
                ' single vertex never enters this loop, so it stays flat.
                For i As Integer = 1 To f.Zs.Length - 1
                    If Math.Abs(f.Zs(i) - f.Zs(0)) > 0.01 Then
                        flat = False : Exit For
                    End If
                Next
                ' Only loops that are flat and sit near Z = 0 are skipped. For example, Zs {0,
                ' 0.005, 0} is skipped as a floor, while {3, 3, 3} is flat but drawn, and {0, 2,
                ' 2} is not flat and is drawn.
                If flat AndAlso Math.Abs(f.Zs(0)) < 0.01 Then Continue For  ' παραβλέπουμε τα flat εδάφη
                Renderer3D.AddFaceFromWorld(outFaces, f.Xs, f.Ys, f.Zs,
                    fill, stroke, vp, vp3D, Nothing, MaterialSpecular, MaterialShininess)
            Next
        End Sub

        ' -----------------------------------------------------------------
        '  Ιδιότητες
        ' -----------------------------------------------------------------
        Public Overrides Function EntityType() As String
            Return "WIRE3D"
        End Function

        ' -----------------------------------------------------------------
        '  Σχεδίαση
        ' -----------------------------------------------------------------
        Public Overrides Sub Draw(g As Graphics, vp As Viewport)
            ' Only the edges are drawn here, and faces do not affect this method.
            If Not IsVisible OrElse Edges.Count = 0 Then Return
            Using pen = MakePen()
                Dim vp3D = Viewport3DContext.Current
                ' Uses the 3D projection only when a 3D context exists and its 3D view is active.
                ' Otherwise Z is ignored and X, Y map straight to the plan view.
                Dim use3D = vp3D IsNot Nothing AndAlso vp3D.Is3DViewActive
                For Each e In Edges
                    Dim p1, p2 As PointF
                    If use3D Then
                        p1 = vp3D.Project(e.X1, e.Y1, e.Z1, vp)
                        p2 = vp3D.Project(e.X2, e.Y2, e.Z2, vp)
                    Else
                        ' World coordinates are narrowed to Single for the 2D viewport transform.
                        p1 = vp.WorldToScreen(CSng(e.X1), CSng(e.Y1))
                        p2 = vp.WorldToScreen(CSng(e.X2), CSng(e.Y2))
                    End If
                    g.DrawLine(pen, p1, p2)
                Next
            End Using
        End Sub

        ' -----------------------------------------------------------------
        '  Μεταφορά (μόνο XY — το Z μένει ίδιο)
        ' -----------------------------------------------------------------
        Public Overrides Sub Move(dx As Double, dy As Double)
            ' Each Edge3D is a value copy, so a new structure must be written back at index i for
            ' the list to change.
            For i As Integer = 0 To Edges.Count - 1
                Dim e = Edges(i)
                Edges(i) = New Edge3D(e.X1 + dx, e.Y1 + dy, e.Z1,
                                      e.X2 + dx, e.Y2 + dy, e.Z2)
            Next
            For i As Integer = 0 To Faces.Count - 1      ' Household Theme: μετακίνηση όγκου
                Dim f = Faces(i)
                Dim n = f.Xs.Length
                ' New arrays are built instead of writing into f.Xs and f.Ys, because a clone may
                ' share those arrays. The Z array is passed on as it is, since it does not change.
                Dim nx(n - 1) As Double, ny(n - 1) As Double
                For j As Integer = 0 To n - 1
                    nx(j) = f.Xs(j) + dx : ny(j) = f.Ys(j) + dy
                Next
                Faces(i) = New FaceLoop(nx, ny, f.Zs)
            Next
            ' Keeps the stored center moving with the geometry.
            CenterX += dx : CenterY += dy
        End Sub

        ''' <summary>
        ''' Stretch: moves by dx/dy (XY only) every edge end and face vertex for which
        ''' <paramref name="isInside"/> holds, leaving the others. True when any point moved.
        ''' </summary>
        Public Function StretchPoints(isInside As Func(Of Double, Double, Boolean), dx As Double, dy As Double) As Boolean
            ' Becomes True only if at least one edge end or face vertex passed the test, so the
            ' caller can tell whether anything changed.
            Dim changed As Boolean = False
            For i As Integer = 0 To Edges.Count - 1
                Dim e = Edges(i)
                Dim in1 = isInside(e.X1, e.Y1), in2 = isInside(e.X2, e.Y2)
                If in1 OrElse in2 Then
                    ' The two ends of an edge are tested separately. If only end 1 is inside, with
                    ' dx = 5, then (0,0)-(10,0) becomes (5,0)-(10,0). Z never changes.
                    Edges(i) = New Edge3D(If(in1, e.X1 + dx, e.X1), If(in1, e.Y1 + dy, e.Y1), e.Z1,
                                          If(in2, e.X2 + dx, e.X2), If(in2, e.Y2 + dy, e.Y2), e.Z2)
                    changed = True
                End If
            Next
            For i As Integer = 0 To Faces.Count - 1
                ' New arrays, as in Move: the loop's arrays may be shared with a clone.
                Dim f = Faces(i)
                ' Cloning first lets the loop move vertices in place without touching the original
                ' arrays. The copies are stored only if some vertex moved.
                Dim nx = CType(f.Xs.Clone(), Double()), ny = CType(f.Ys.Clone(), Double())
                Dim moved As Boolean = False
                For j As Integer = 0 To nx.Length - 1
                    If isInside(nx(j), ny(j)) Then nx(j) += dx : ny(j) += dy : moved = True
                Next
                ' The center is not updated here, unlike in Move.
                If moved Then Faces(i) = New FaceLoop(nx, ny, f.Zs) : changed = True
            Next
            Return changed
        End Function

        ' -----------------------------------------------------------------
        '  Περιστροφή (μόνο X,Y)
        ' -----------------------------------------------------------------
        Public Overrides Sub Rotate(pivot As PointF, angleDeg As Double)
            ' Points pass through PointF, so rotated X and Y are narrowed to Single precision. The
            ' Z values are carried over unchanged.
            For i As Integer = 0 To Edges.Count - 1
                Dim e = Edges(i)
                Dim p1 = RotatePoint(New PointF(e.X1, e.Y1), pivot, angleDeg)
                Dim p2 = RotatePoint(New PointF(e.X2, e.Y2), pivot, angleDeg)
                Edges(i) = New Edge3D(p1.X, p1.Y, e.Z1, p2.X, p2.Y, e.Z2)
            Next
            For i As Integer = 0 To Faces.Count - 1      ' Household Theme: περιστροφή όγκου
                Dim f = Faces(i)
                Dim n = f.Xs.Length
                Dim nx(n - 1) As Double, ny(n - 1) As Double
                For j As Integer = 0 To n - 1
                    ' Face vertices are rotated with the same pivot and angle as the edges, so the
                    ' faces stay aligned with the wireframe.
                    Dim p = RotatePoint(New PointF(f.Xs(j), f.Ys(j)), pivot, angleDeg)
                    nx(j) = p.X : ny(j) = p.Y
                Next
                Faces(i) = New FaceLoop(nx, ny, f.Zs)
            Next
            ' The center is rotated about the same pivot so that it stays consistent with the
            ' geometry.
            Dim cp = RotatePoint(New PointF(CenterX, CenterY), pivot, angleDeg)
            CenterX = cp.X : CenterY = cp.Y
        End Sub

        ' -----------------------------------------------------------------
        '  Κλίμακα (σε X,Y, Z διατηρείται)
        ' -----------------------------------------------------------------
        Public Overrides Sub Scale(pivot As PointF, factor As Double)
            ' Only X and Y are scaled about the pivot, so heights stay the same. Each point still
            ' passes through PointF, which narrows it to Single.
            For i As Integer = 0 To Edges.Count - 1
                Dim e = Edges(i)
                Dim p1 = ScalePoint(New PointF(e.X1, e.Y1), pivot, factor)
                Dim p2 = ScalePoint(New PointF(e.X2, e.Y2), pivot, factor)
                Edges(i) = New Edge3D(p1.X, p1.Y, e.Z1, p2.X, p2.Y, e.Z2)
            Next
            For i As Integer = 0 To Faces.Count - 1      ' Household Theme: κλίμακα όγκου
                Dim f = Faces(i)
                Dim n = f.Xs.Length
                Dim nx(n - 1) As Double, ny(n - 1) As Double
                For j As Integer = 0 To n - 1
                    Dim p = ScalePoint(New PointF(f.Xs(j), f.Ys(j)), pivot, factor)
                    nx(j) = p.X : ny(j) = p.Y
                Next
                Faces(i) = New FaceLoop(nx, ny, f.Zs)
            Next
            ' The center is scaled about the same pivot as the geometry.
            Dim cp = ScalePoint(New PointF(CenterX, CenterY), pivot, factor)
            CenterX = cp.X : CenterY = cp.Y
        End Sub

        ' -----------------------------------------------------------------
        '  Μετακίνηση κατά Z
        ' -----------------------------------------------------------------
        Public Sub ShiftZ(dz As Double)
            For i As Integer = 0 To Edges.Count - 1
                Dim e = Edges(i)
                ' Raises or lowers the whole object by dz while leaving the XY geometry unchanged.
                Edges(i) = New Edge3D(e.X1, e.Y1, e.Z1 + dz,
                                      e.X2, e.Y2, e.Z2 + dz)
            Next
            For i As Integer = 0 To Faces.Count - 1      ' Household Theme: μετακίνηση όγκου κατά Z
                Dim f = Faces(i)
                Dim n = f.Zs.Length
                Dim nz(n - 1) As Double
                For j As Integer = 0 To n - 1 : nz(j) = f.Zs(j) + dz : Next
                ' The X and Y arrays are reused because ShiftZ never writes into them, and only a
                ' new Z array is built.
                Faces(i) = New FaceLoop(f.Xs, f.Ys, nz)
            Next
            ' CenterZ follows the shift so that it stays consistent with the geometry.
            CenterZ += dz
        End Sub

        ''' <summary>
        ''' Αναστρέφει το πρόσημο του Z για όλες τις ακμές και έδρες
        ''' (κατοπτρισμός ως προς το επίπεδο Z=0).
        ''' </summary>
        Public Sub NegateZ()
            For i As Integer = 0 To Edges.Count - 1
                Dim e = Edges(i)
                ' Mirrors each edge across Z = 0 by negating Z. X and Y are unchanged.
                Edges(i) = New Edge3D(e.X1, e.Y1, -e.Z1,
                                      e.X2, e.Y2, -e.Z2)
            Next
            For i As Integer = 0 To Faces.Count - 1      ' Household Theme: αντιστροφή Z όγκου
                Dim f = Faces(i)
                Dim n = f.Zs.Length
                Dim nz(n - 1) As Double
                For j As Integer = 0 To n - 1 : nz(j) = -f.Zs(j) : Next
                Faces(i) = New FaceLoop(f.Xs, f.Ys, nz)
            Next
            ' Negating twice restores the original Z values exactly, since negation loses no
            ' precision.
            CenterZ = -CenterZ
        End Sub

        ' -----------------------------------------------------------------
        '  Μετασχηματισμός ακμών και εδρών σε world space
        '  (insert + scale + rotation + base). Το Z κλιμακώνεται με √|sx·sy|.
        ' -----------------------------------------------------------------
        Public Sub TransformEdges(insert As PointF, sx As Double, sy As Double,
                                  cosR As Double, sinR As Double, basePoint As PointF)
            ' Z cannot follow two XY scale factors, so it uses their geometric mean. For example,
            ' sx = 2 and sy = 8 give zScale 4, and a mirror with sx = -1 and sy = 1 gives 1. The
            ' absolute value keeps heights from flipping under a mirror.
            Dim zScale As Double = Math.Sqrt(Math.Abs(sx * sy))
            For i As Integer = 0 To Edges.Count - 1
                Dim e = Edges(i)
                Dim p1 = XfPt(e.X1, e.Y1, insert, sx, sy, cosR, sinR, basePoint)
                Dim p2 = XfPt(e.X2, e.Y2, insert, sx, sy, cosR, sinR, basePoint)
                ' Unlike the other XY operations, this one scales Z as well.
                Edges(i) = New Edge3D(p1.X, p1.Y, e.Z1 * zScale,
                                      p2.X, p2.Y, e.Z2 * zScale)
            Next
            For i As Integer = 0 To Faces.Count - 1      ' Household Theme: ίδιος μετασχηματισμός έδρας
                Dim f = Faces(i)
                Dim n = f.Xs.Length
                Dim nx(n - 1) As Double, ny(n - 1) As Double, nz(n - 1) As Double
                For j As Integer = 0 To n - 1
                    Dim p = XfPt(f.Xs(j), f.Ys(j), insert, sx, sy, cosR, sinR, basePoint)
                    ' Face vertices get exactly the same XY mapping and Z scale as the edge ends.
                    nx(j) = p.X : ny(j) = p.Y : nz(j) = f.Zs(j) * zScale
                Next
                Faces(i) = New FaceLoop(nx, ny, nz)
            Next
            ' The center goes through the same mapping, and CenterZ takes the same Z scale.
            Dim cp = XfPt(CenterX, CenterY, insert, sx, sy, cosR, sinR, basePoint)
            CenterX = cp.X : CenterY = cp.Y
            CenterZ *= zScale
        End Sub
        Private Shared Function XfPt(px As Double, py As Double,
                                     insert As PointF, sx As Double, sy As Double,
                                     cos As Double, sin As Double, base As PointF) As PointF
            ' The steps run in this order: offset from base, then scale, then rotate, then add
            ' insert. For example, point (2,1) with base (1,1), sx = sy = 2, a 90° rotation (cos
            ' 0, sin 1) and insert (10,0) gives ox 2, oy 0, then rx 0, ry 2, and so the result is
            ' (10,2).
            Dim ox = (px - base.X) * sx, oy = (py - base.Y) * sy
            Dim rx = ox * cos - oy * sin, ry = ox * sin + oy * cos
            Return New PointF(CSng(insert.X + rx), CSng(insert.Y + ry))
        End Function

        ' -----------------------------------------------------------------
        '  Hit test
        ' -----------------------------------------------------------------
        Public Overrides Function HitTest(worldPt As PointF, tolerance As Double) As Boolean
            ' The test is done in plan view only: Z is ignored and so are the faces. The first
            ' edge within the tolerance ends the search.
            For Each e In Edges
                If DistanceToSegment(worldPt,
                        New PointF(e.X1, e.Y1), New PointF(e.X2, e.Y2)) <= tolerance Then Return True
            Next
            Return False
        End Function

        ' -----------------------------------------------------------------
        '  Osnap
        ' -----------------------------------------------------------------
        Public Overrides Function GetOsnapPoints() As List(Of OsnapPoint)
            ' Each edge adds its two endpoints and its XY midpoint, so edges that share an end
            ' repeat the same snap point.
            Dim pts As New List(Of OsnapPoint)
            For Each e In Edges
                Dim p1 As New PointF(e.X1, e.Y1)
                Dim p2 As New PointF(e.X2, e.Y2)
                pts.Add(New OsnapPoint(OsnapType.EndPoint, p1, Nothing))
                pts.Add(New OsnapPoint(OsnapType.EndPoint, p2, Nothing))
                pts.Add(New OsnapPoint(OsnapType.MidPoint,
                    New PointF((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2), Nothing))
            Next
            Return pts
        End Function

        Public Overrides Function GetOsnapCurves() As List(Of OsnapCurve)
            Dim crvs As New List(Of OsnapCurve)
            For Each e In Edges
                ' One snap segment per edge, built from its XY projection.
                crvs.Add(OsnapCurve.Segment(
                    New PointF(e.X1, e.Y1), New PointF(e.X2, e.Y2)))
            Next
            Return crvs
        End Function

        Public Overrides Function GetNearestPoint(worldPt As PointF) As PointF?
            ' Returns no point when there are no edges, even if there are faces.
            If Edges.Count = 0 Then Return Nothing
            Dim best As PointF? = Nothing
            Dim bestD = Double.MaxValue
            For Each e In Edges
                Dim np = NearestPointOnSegment(worldPt,
                    New PointF(e.X1, e.Y1), New PointF(e.X2, e.Y2))
                ' Squared distance is enough for comparing distances. With strict <, a tie keeps
                ' the earlier edge.
                Dim d = (worldPt.X - np.X) ^ 2 + (worldPt.Y - np.Y) ^ 2
                If d < bestD Then bestD = d : best = np
            Next
            Return best
        End Function

        ' -----------------------------------------------------------------
        '  Bounding Box
        ' -----------------------------------------------------------------
        Public Overrides Function GetBoundingBox() As RectangleF?
            ' The box covers the edges' XY extent only. Face vertices outside the edges are not
            ' included.
            If Edges.Count = 0 Then Return Nothing
            Dim mnX As Double = Double.MaxValue, mnY As Double = Double.MaxValue
            Dim mxX As Double = Double.MinValue, mxY As Double = Double.MinValue
            For Each e In Edges
                mnX = Math.Min(mnX, Math.Min(e.X1, e.X2))
                mnY = Math.Min(mnY, Math.Min(e.Y1, e.Y2))
                mxX = Math.Max(mxX, Math.Max(e.X1, e.X2))
                mxY = Math.Max(mxY, Math.Max(e.Y1, e.Y2))
            Next
            ' Width and height are computed in Double and then narrowed to Single. A single point
            ' gives a box of zero size.
            Return New RectangleF(CSng(mnX), CSng(mnY),
                                  CSng(mxX - mnX), CSng(mxY - mnY))
        End Function

        ''' <summary>
        ''' Επιστρέφει το (min Z, max Z) από όλες τις ακμές. Null αν δεν υπάρχουν ακμές.
        ''' </summary>
        Public Overrides Function GetZRange() As (Double, Double)?
            ' The range is taken from the edges only, so it ignores the face Z values and returns
            ' Nothing when there are no edges.
            If Edges.Count = 0 Then Return Nothing
            Dim minZ As Double = Double.MaxValue
            Dim maxZ As Double = Double.MinValue
            For Each e In Edges
                minZ = Math.Min(minZ, Math.Min(e.Z1, e.Z2))
                maxZ = Math.Max(maxZ, Math.Max(e.Z1, e.Z2))
            Next
            Return (minZ, maxZ)
        End Function

        ' -----------------------------------------------------------------
        '  Κλωνοποίηση
        ' -----------------------------------------------------------------
        Public Overrides Function Clone() As EntityBase
            ' The Handle is copied as well, so the clone carries the same handle as the source.
            Dim c As New Wire3DEntity() With {
                .Handle = Handle, .Layer = Layer,
                .EntityColor = EntityColor, .LineType = LineType,
                .LineWeight = LineWeight,
                .MaterialColor = MaterialColor,
                .MaterialSpecular = MaterialSpecular,
                .MaterialShininess = MaterialShininess,
                .CenterX = CenterX, .CenterY = CenterY, .CenterZ = CenterZ
            }
            ' Edge3D values are copied into the new list, so later edits on either entity do not
            ' affect the other.
            c.Edges.AddRange(Edges)
            ' The FaceLoop values are copied, but their arrays are shared with the source. This is
            ' why every editing method builds new arrays instead of writing into existing ones.
            c.Faces.AddRange(Faces)             ' Household Theme: αντιγραφή εδρών-όγκου
            Return c
        End Function

    End Class

End Namespace
