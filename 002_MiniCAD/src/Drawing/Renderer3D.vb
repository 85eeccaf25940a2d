Imports MiniCAD.Entities
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Namespace MiniCAD.Drawing
''' <summary>
''' Renders mesh geometry from Entity3DBase entities into a Graphics surface.
''' Reconstructs transient face data from the mesh's reusable topology layer
''' (vertices + VertexIndices + FaceVertexCounts) and applies painter's
''' algorithm (farthest faces first) for correct depth ordering.
''' </summary>
Friend NotInheritable Class Renderer3D

    ''' <summary>
    ''' Face brightness is Ambient + 0.75 * |N·L|, which ranges from 0.25 to 1.0. A face turned 90°
    ''' from the light keeps 25% of its base colour.
    ''' </summary>
    Private Const Ambient As Double = 0.25
    ''' <summary>
    ''' The edge depth tolerance is the larger of this floor and the face's depth gradient times
    ''' EdgeVisibilityMarginPixels. For example, a gradient of 8 per pixel gives a tolerance of 20.
    ''' </summary>
    Private Const EdgeVisibilityTolerance As Double = 12.0
    Private Const EdgeVisibilityMarginPixels As Double = 2.5
    ''' <summary>
    ''' Hidden runs of up to this many samples (about one sample per pixel) between two visible
    ''' samples are still drawn.
    ''' </summary>
    Private Const MaxBridgedGapSamples As Integer = 10
    ''' <summary>
    ''' Block references nested deeper than this contribute no faces.
    ''' </summary>
    Private Const MaxBlockDepth As Integer = 8

    ' Fixed directional light direction (normalized, slightly from above-front-right)
    Private Shared ReadOnly _lightDir() As Double = {0.408, 0.408, 0.816}

    Public Shared Sub DrawScene(
        g As Graphics, targetBmp As Bitmap,
        vp As Viewport, vp3D As Viewport3D,
        bgColor As Color,
        entities As IEnumerable(Of EntityBase),
        layers As Dictionary(Of String, LayerInfo))

        ' FindWallOpenings enumerates the whole entity sequence once per wall, so the sequence
        ' must allow repeated enumeration.
        Dim allFaces As New List(Of FaceInfo)
        For Each ent In entities
            If IsLayerVisible(ent.Layer, layers) Then
                CollectEntityFaces(allFaces, ent, Color.Empty, 0.0, 24.0, vp, vp3D, layers, 0, entities)
            End If
        Next

        ' With no faces the bitmap is left untouched; this method does not paint the background.
        If allFaces.Count = 0 Then Return

        ' Write per-pixel depth buffer over fill pixels.
        ' Fill uses the face color in rendered mode, otherwise the background so
        ' no face interior appears.
        Dim mode = vp3D.RenderMode
        ' Rasterizing stores each face's DepthGradientPerPixel, which the edge pass reads, so it
        ' must run before the edges are drawn.
        Dim zbuf = RasterizeFillWithZBuffer(targetBmp, allFaces, mode, bgColor)

        ' Sort back-to-front (painter's algorithm) so edges of nearer faces
        ' are drawn last.
        allFaces.Sort(Function(a, b) b.Depth.CompareTo(a.Depth))

        ' Draw edges using per-pixel z-buffer occlusion so that back-face lines
        ' do not bleed through front-facing walls, while front-face back-portions
        ' beyond a neighbouring face remain visible.
        Using edgePen As New Pen(Color.Black, 0.0F)
            ' Other render modes get the background-coloured fill but no edges.
            If mode = RenderMode3D.HiddenLine Then
                For Each f In allFaces
                    edgePen.Color = f.EdgeColor
                    DrawVisibleEdges(g, f, zbuf, targetBmp.Width, targetBmp.Height, edgePen)
                Next
            ElseIf mode = RenderMode3D.Rendered Then
                ' Rendered mode: dimmed edge lines with the same depth test.
                For Each f In allFaces
                    ' Each channel is scaled by 0.45, so (200,100,50) becomes (90,45,22).
                    edgePen.Color = DimColor(f.EdgeColor, 0.45)
                    DrawVisibleEdges(g, f, zbuf, targetBmp.Width, targetBmp.Height, edgePen)
                Next
            End If
        End Using

    End Sub

#Region "Per-pixel occlusion"

    ''' <summary>
    ''' Edge i runs from vertex i to vertex i+1, and the last edge wraps to vertex 0. EdgeSkip(i)
    ''' suppresses that edge, so EdgeSkip needs at least one entry per vertex.
    ''' </summary>
    Private Shared Sub DrawVisibleEdges(g As Graphics, face As FaceInfo, zbuf() As Double, w As Integer, h As Integer, pen As Pen)
        ' Pixels are kept only if their interpolated edge depth is in front of or
        ' slightly behind the closest filled face. The margin derives from the
        ' polygon's own depth gradient to absorb the spread between a face pixel
        ' and its projected boundary pixels.
        Dim tol As Double = Math.Max(EdgeVisibilityTolerance, face.DepthGradientPerPixel * EdgeVisibilityMarginPixels)
        Dim n As Integer = face.ScreenPts.Length

        For i = 0 To n - 1
            If face.EdgeSkip IsNot Nothing AndAlso face.EdgeSkip(i) Then Continue For
            Dim j As Integer = (i + 1) Mod n
            DrawVisibleSegment(g, face.ScreenPts(i), face.ScreenPts(j), face.VertexDepths(i), face.VertexDepths(j), zbuf, w, h, pen, tol)
        Next
    End Sub

    Private Shared Sub DrawVisibleSegment(g As Graphics, p0 As PointF, p1 As PointF, d0 As Double, d1 As Double, zbuf() As Double, w As Integer, h As Integer, pen As Pen, tol As Double)
        Dim dx As Double = p1.X - p0.X
        Dim dy As Double = p1.Y - p0.Y
        Dim len As Double = Math.Sqrt(dx * dx + dy * dy)
        ' There is about one sample per pixel of length. A 35.2-pixel segment gets 36 steps and 37
        ' samples, and a zero-length segment still gets one step.
        Dim steps As Integer = Math.Max(1, CInt(Math.Ceiling(len)))

        ' Sample the segment against the filled-face depth buffer. Integer pixel
        ' quantization can miss thin/borderline visible spans near face corners,
        ' so short hidden gaps inside a visible run are still drawn.
        Dim pts(steps) As PointF
        Dim vis(steps) As Boolean
        For i = 0 To steps
            Dim t As Double = i / steps
            Dim px = p0.X + dx * t
            Dim py = p0.Y + dy * t
            Dim depth = d0 + (d1 - d0) * t
            pts(i) = New PointF(CSng(px), CSng(py))
            ' Math.Floor picks the pixel containing the sample, matching the fill's pixel-centre test at +0.5.
            vis(i) = IsPixelVisible(CInt(Math.Floor(px)), CInt(Math.Floor(py)), depth, zbuf, w, h, tol)
        Next

        ' Only gaps that end in a visible sample are bridged, so a hidden stretch at either end of
        ' the segment is never filled in.
        Dim gapStart As Integer = -1
        For i = 0 To steps
            If Not vis(i) Then
                If gapStart < 0 AndAlso i > 0 AndAlso vis(i - 1) Then gapStart = i
            Else
                If gapStart >= 0 Then
                    If i - gapStart <= MaxBridgedGapSamples Then
                        For j = gapStart To i - 1
                            vis(j) = True
                        Next
                    End If
                    gapStart = -1
                End If
            End If
        Next

        ' A run is drawn up to the first hidden sample, so it reaches one sample into the hidden
        ' part.
        Dim runStart As PointF? = Nothing
        For i = 0 To steps
            If vis(i) Then
                If Not runStart.HasValue Then runStart = pts(i)
            ElseIf runStart.HasValue Then
                g.DrawLine(pen, runStart.Value, pts(i))
                runStart = Nothing
            End If
        Next
        If runStart.HasValue Then g.DrawLine(pen, runStart.Value, p1)
    End Sub

    Private Shared Function IsPixelVisible(x As Integer, y As Integer, depth As Double, zbuf() As Double, w As Integer, h As Integer, tol As Double) As Boolean
        ' Samples outside the bitmap count as visible; drawing there is clipped by the Graphics
        ' surface.
        If x < 0 OrElse x >= w OrElse y < 0 OrElse y >= h Then Return True
        ' Smaller depth is nearer, because the buffer keeps the minimum depth per pixel.
        Return depth <= zbuf(y * w + x) + tol
    End Function

    ' Rasterize every face into the locked bitmap bits and write the depth of
    ' every covered pixel into a returned z-buffer. The z-buffer and the color
    ' data come from the same arithmetic in the bitmap's own pixel frame, so
    ' every filled pixel is depth-registered for the edge visibility test.
    Private Shared Function RasterizeFillWithZBuffer(
        bmp As Bitmap, faces As List(Of FaceInfo),
        mode As RenderMode3D, bgColor As Color) As Double()

        Dim w As Integer = bmp.Width
        Dim h As Integer = bmp.Height
        ' Math.Max keeps the array at length 1 for an empty bitmap.
        Dim zbuf(System.Math.Max(0, w * h - 1)) As Double

        If w <= 0 OrElse h <= 0 Then Return zbuf
        ' Only 32-bit formats are filled, written as B,G,R,A bytes. Any other format leaves the
        ' bitmap unchanged and returns an all-zero buffer.
        If Not Image.GetPixelFormatSize(bmp.PixelFormat) = 32 Then Return zbuf

        ' MaxValue marks an empty pixel, so the first face covering it always wins.
        For i = 0 To zbuf.Length - 1 : zbuf(i) = Double.MaxValue : Next

        Dim rect As New Rectangle(0, 0, w, h)
        Dim bits = bmp.LockBits(rect, ImageLockMode.ReadWrite, bmp.PixelFormat)
        Try
            Dim stride As Integer = bits.Stride
            Dim bytes(stride * h - 1) As Byte
            Runtime.InteropServices.Marshal.Copy(bits.Scan0, bytes, 0, bytes.Length)

            For fi = 0 To faces.Count - 1
                Dim face = faces(fi)
                Dim fillColor As Color = If(mode = RenderMode3D.Rendered, face.FillColor, bgColor)
                ' DepthGradientPerPixel is set only here.
                face.DepthGradientPerPixel = RasterizeFace(face, w, h, zbuf, bytes, stride, fillColor)
                ' Value types: write the updated face back into the list.
                faces(fi) = face
            Next

            ' The bytes must be copied back before UnlockBits, or the fill is lost.
            Runtime.InteropServices.Marshal.Copy(bytes, 0, bits.Scan0, bytes.Length)
        Finally
            bmp.UnlockBits(bits)
        End Try

        Return zbuf
    End Function

    ' Scanline rasterize a single face. Each pixel center (x+0.5,y+0.5) inside
    ' the polygon that is nearer than the stored depth is written to the
    ' z-buffer and filled with the given color.
    ' Returns the face's depth gradient per pixel.
    Private Shared Function RasterizeFace(face As FaceInfo, w As Integer, h As Integer, zbuf As Double(), bytes As Byte(), stride As Integer, fillColor As Color) As Double
        Dim pts = face.ScreenPts
        Dim n = pts.Length
        ' With fewer than three points nothing is filled, and a gradient of 0 leaves the edge
        ' tolerance at its floor.
        If n < 3 Then Return 0

        ' Plane coefficients: depth = A*x + B*y + C (device-pixel coords)
        Dim x0 As Double = pts(0).X, y0 As Double = pts(0).Y, d0 As Double = face.VertexDepths(0)
        ' The depth plane comes from the first three vertices only, which assumes the polygon is
        ' planar.
        Dim x1 As Double = pts(1).X, y1 As Double = pts(1).Y, d1 As Double = face.VertexDepths(1)
        Dim x2 As Double = pts(2).X, y2 As Double = pts(2).Y, d2 As Double = face.VertexDepths(2)

        ' Cross product of edge vectors — determinant of two sides gives plane normal
        Dim det = (x1 - x0) * (y2 - y0) - (x2 - x0) * (y1 - y0)
        Dim A As Double, B As Double, C As Double
        Dim horizontalSpread As Double
        ' When the first three points are collinear on screen, the whole face gets the constant
        ' depth face.Depth.
        If Math.Abs(det) < 0.000000001 Then
            A = 0 : B = 0 : C = face.Depth
            ' Degenerate plane → use vertex depth spread as fallback.
            Dim dMin = face.VertexDepths(0), dMax = face.VertexDepths(0)
            For v = 1 To face.VertexDepths.Length - 1
                dMin = Math.Min(dMin, face.VertexDepths(v))
                dMax = Math.Max(dMax, face.VertexDepths(v))
            Next
            horizontalSpread = dMax - dMin
        Else
            ' This solves d = A*x + B*y + C through the three points by Cramer's rule. For points
            ' (0,0,0), (10,0,20), (0,10,0): det=100, A=2, B=0, gradient 2.
            A = ((d1 - d0) * (y2 - y0) - (d2 - d0) * (y1 - y0)) / det
            B = ((x1 - x0) * (d2 - d0) - (x2 - x0) * (d1 - d0)) / det
            C = d0 - A * x0 - B * y0
            ' Gradient magnitude = max depth change per screen-pixel step in any direction.
            horizontalSpread = Math.Sqrt(A * A + B * B)
        End If

        ' Pixel-center span. Edge crossings use half-open [top,bot) tests so a
        ' vertex lying on a scanline is counted once.
        Dim yMin As Double = pts(0).Y, yMax As Double = pts(0).Y
        For i = 1 To n - 1
            yMin = Math.Min(yMin, CDbl(pts(i).Y))
            yMax = Math.Max(yMax, CDbl(pts(i).Y))
        Next
        Dim r0 = Math.Max(0, CInt(Math.Floor(yMin)))
        ' Rows are clamped to the bitmap.
        Dim r1 = Math.Min(h - 1, CInt(Math.Ceiling(yMax)))

        Dim xc = New List(Of Double)
        For y = r0 To r1
            Dim ypc = y + 0.5
            xc.Clear()
            For i = 0 To n - 1
                Dim j = (i + 1) Mod n
                Dim piy As Double = pts(i).Y, pjy As Double = pts(j).Y
                ' Horizontal edges add no crossing; the neighbouring edges cover their endpoints.
                If piy = pjy Then Continue For
                If (ypc >= piy AndAlso ypc < pjy) OrElse (ypc >= pjy AndAlso ypc < piy) Then
                    Dim t = (ypc - piy) / (pjy - piy)
                    xc.Add(pts(i).X + t * (pts(j).X - pts(i).X))
                End If
            Next
            ' Crossings are paired in sorted order (even-odd rule), and an odd leftover crossing
            ' is ignored.
            If xc.Count < 2 Then Continue For
            xc.Sort()
            Dim k = 0
            Do While k + 1 < xc.Count
                ' Inclusive pixel span whose center lies in [xl, xr].
                Dim xs = Math.Max(0, CInt(Math.Ceiling(xc(k) - 0.5)))
                Dim xe = Math.Min(w - 1, CInt(Math.Floor(xc(k + 1) - 0.5)))
                For x = xs To xe
                    Dim d = A * (x + 0.5) + B * ypc + C
                    Dim idx = y * w + x
                    ' The strict comparison means that on equal depth the earlier face in the list
                    ' keeps the pixel.
                    If d < zbuf(idx) Then
                        zbuf(idx) = d
                        ' Four bytes per pixel; alpha is always written as opaque.
                        Dim bStart = y * stride + x * 4
                        bytes(bStart) = fillColor.B : bytes(bStart + 1) = fillColor.G
                        bytes(bStart + 2) = fillColor.R : bytes(bStart + 3) = 255
                    End If
                Next
                k += 2
            Loop
        Next

        Return horizontalSpread
    End Function

#End Region

#Region "Entity face collection"

    ' Recursive face collector — expands block references into their component faces,
    ' resolving layer filtering and recursively handling nested blocks.
    <ThreadStatic>
    Private Shared _faceStack As HashSet(Of String)

    ''' <summary>
    ''' _faceStack holds the block names currently being expanded on this thread, compared
    ''' case-insensitively. A block that contains itself, directly or indirectly, is skipped instead
    ''' of recursing forever. Entity types not matched below produce no faces.
    ''' </summary>
    Private Shared Sub CollectEntityFaces(
            faces As List(Of FaceInfo), ent As EntityBase,
            inheritMaterial As Color, inheritSpecular As Double, inheritShininess As Double, vp As Viewport, vp3D As Viewport3D,
            layers As Dictionary(Of String, LayerInfo), depth As Integer,
            allEntities As IEnumerable(Of EntityBase))

        ' Inheritance: an inherited material is applied to entities whose own
        ' material color is unset.
        Dim ownsMaterial As Boolean = ent.MaterialColor <> Color.Empty
        ' Color.Empty means "no material". Specular and shininess are taken only together with a
        ' set colour.
        Dim myMat = If(ownsMaterial, ent.MaterialColor, inheritMaterial)
        Dim mySpec = If(ownsMaterial, ent.MaterialSpecular, inheritSpecular)
        Dim myShine = If(ownsMaterial, ent.MaterialShininess, inheritShininess)

        If TypeOf ent Is PolylineEntity Then
            Dim poly = DirectCast(ent, PolylineEntity)
            ' The inherited material is written into the entity itself; after that it counts as
            ' owning the material.
            If myMat <> Color.Empty AndAlso poly.MaterialColor = Color.Empty Then
                poly.MaterialColor = myMat : poly.MaterialSpecular = mySpec : poly.MaterialShininess = myShine
            End If
            AddFaces(faces, poly, vp, vp3D)
        ElseIf TypeOf ent Is WallEntity Then
            Dim wall = DirectCast(ent, WallEntity)
            If myMat <> Color.Empty AndAlso wall.MaterialColor = Color.Empty Then
                wall.MaterialColor = myMat : wall.MaterialSpecular = mySpec : wall.MaterialShininess = myShine
            End If
            ' Openings are searched among the passed entity sequence, not among exploded block
            ' children.
            Dim openings = FindWallOpenings(wall, allEntities)
            wall.CollectFacesWithOpenings(faces, vp, vp3D, openings)
        ElseIf TypeOf ent Is Entity3DBase Then
            Dim ent3d = DirectCast(ent, Entity3DBase)
            If myMat <> Color.Empty AndAlso ent3d.MaterialColor = Color.Empty Then
                ent3d.MaterialColor = myMat : ent3d.MaterialSpecular = mySpec : ent3d.MaterialShininess = myShine
            End If
            ent3d.CollectFaces(faces, vp, vp3D)
        ElseIf TypeOf ent Is BlockReference AndAlso depth < MaxBlockDepth Then
            Dim blk = DirectCast(ent, BlockReference)
            If blk.Definition IsNot Nothing Then
                If _faceStack Is Nothing Then _faceStack = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                ' Add returns False when the name is already being expanded, and that nested
                ' insert is then skipped.
                If _faceStack.Add(blk.Definition.Name) Then
                    Try
                        ' BlockReference with material overrides its children; those
                        ' without inherit from this reference. Exploded children can
                        ' be further nested block references re-entering this method.
                        Dim subMat = If(blk.MaterialColor <> Color.Empty, blk.MaterialColor, inheritMaterial)
                        Dim subSpec = If(blk.MaterialColor <> Color.Empty, blk.MaterialSpecular, inheritSpecular)
                        Dim subShine = If(blk.MaterialColor <> Color.Empty, blk.MaterialShininess, inheritShininess)
                        Dim subEnts = blk.Definition.Explode(
                            blk.InsertionPoint, blk.ScaleX, blk.ScaleY, blk.RotationDeg,
                            blk.Layer, blk.InsertionZ, blk.MirrorZ)
                        For Each subEnt In subEnts
                            ' Visibility is checked on each exploded child's own layer.
                            If IsLayerVisible(subEnt.Layer, layers) Then
                                CollectEntityFaces(faces, subEnt, subMat, subSpec, subShine, vp, vp3D, layers, depth + 1, allEntities)
                            End If
                        Next
                    Finally
                        ' The name is removed afterwards, so sibling inserts of the same block
                        ' still expand; only ancestors block it.
                        _faceStack.Remove(blk.Definition.Name)
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A door or window opens a wall when it has a Z range, its wall width is within 1.0 of the
    ''' wall's, and it lies within 25 units of a segment. A 90-wide door at t=0.5 on a 300-long
    ''' segment gives T0=0.35 and T1=0.65. T0 and T1 are not clamped to 0..1.
    ''' </summary>
    Private Shared Function FindWallOpenings(wall As WallEntity, allEntities As IEnumerable(Of EntityBase)) As List(Of WallEntity.WallOpening)
        Dim openings As New List(Of WallEntity.WallOpening)()
        For Each ent In allEntities
            Dim center As PointF
            Dim halfW As Double
            Dim wW As Double
            If TypeOf ent Is DoorEntity Then
                Dim d = DirectCast(ent, DoorEntity)
                center = d.InsertionPoint : halfW = d.DoorWidth / 2 : wW = d.WallWidth
            ElseIf TypeOf ent Is WindowEntity Then
                Dim win = DirectCast(ent, WindowEntity)
                center = win.InsertionPoint : halfW = win.WindowWidth / 2 : wW = win.WallWidth
            Else
                Continue For
            End If

            Dim zRange = ent.GetZRange()
            If Not zRange.HasValue Then Continue For
            If Math.Abs(wW - wall.Width) > 1.0 Then Continue For

            Dim si As Integer
            Dim nt As Double
            Dim nd As Double
            wall.NearestSegmentAndT(center, si, nt, nd)
            ' si < 0 means no segment was found.
            If si < 0 OrElse nd > 25.0 Then Continue For
            Dim segLen = wall.SegmentLength(si)
            ' This avoids dividing by a near-zero segment length.
            If segLen < 0.001 Then Continue For
            Dim td = halfW / segLen
            openings.Add(New WallEntity.WallOpening With {
                .SegIndex = si,
                .T0 = nt - td, .T1 = nt + td,
                .Z0 = zRange.Value.Item1, .Z1 = zRange.Value.Item2})
        Next
        Return openings
    End Function

    ''' <summary>
    ''' The normal comes from the first three vertices. |N·L| lights both sides equally, regardless
    ''' of winding, and a degenerate normal leaves the base colour unshaded. The centroid depth is
    ''' used for back-to-front sorting.
    ''' </summary>
    Friend Shared Sub AddFaceFromWorld(
        faces As List(Of FaceInfo),
        wx() As Double, wy() As Double, wz() As Double,
        baseColor As Color, edgeColor As Color,
        vp As Viewport, vp3D As Viewport3D,
        Optional edgeSkip As List(Of Boolean) = Nothing,
        Optional materialSpecular As Double = 0.0,
        Optional materialShininess As Double = 24.0)

        Dim n = wx.Length
        If n < 3 Then Return

        Dim sp(n - 1) As PointF, dv(n - 1) As Double
        For i = 0 To n - 1
            sp(i) = vp3D.Project(wx(i), wy(i), wz(i), vp)
            dv(i) = vp3D.ProjectDepth(wx(i), wy(i), wz(i))
        Next

        ' Centroid for view-direction used in specular calculations
        Dim cx As Double = 0, cy As Double = 0, cz As Double = 0
        For i = 0 To n - 1
            cx += wx(i) : cy += wy(i) : cz += wz(i)
        Next
        cx /= n : cy /= n : cz /= n
        Dim fd As Double = vp3D.ProjectDepth(cx, cy, cz)

        ' Flat face normal: cross((v1-v0) x (v2-v0))
        Dim fx1 = wx(1) - wx(0), fy1 = wy(1) - wy(0), fz1 = wz(1) - wz(0)
        Dim fx2 = wx(2) - wx(0), fy2 = wy(2) - wy(0), fz2 = wz(2) - wz(0)
        Dim fnx = fy1 * fz2 - fz1 * fy2
        Dim fny = fz1 * fx2 - fx1 * fz2
        Dim fnz = fx1 * fy2 - fy1 * fx2
        Dim fNLen = Math.Sqrt(fnx * fnx + fny * fny + fnz * fnz)
        Dim pc As Color = baseColor
        If fNLen >= 1.0E-10 Then
            fnx /= fNLen : fny /= fNLen : fnz /= fNLen
            Dim fdot As Double = Math.Abs(fnx * _lightDir(0) + fny * _lightDir(1) + fnz * _lightDir(2))
            ' For example, fdot 0.5 gives 0.625, so a channel of 200 becomes 125.
            Dim fi As Double = Ambient + 0.75 * fdot
            pc = Color.FromArgb(
                Math.Min(255, CInt(baseColor.R * fi)),
                Math.Min(255, CInt(baseColor.G * fi)),
                Math.Min(255, CInt(baseColor.B * fi)))
            pc = ApplySpecular(pc, fnx, fny, fnz, cx, cy, cz, vp3D, materialSpecular, materialShininess)
        End If

        Dim face As New FaceInfo With {
            .ScreenPts = sp, .VertexDepths = dv,
            .Depth = fd, .FillColor = pc, .EdgeColor = edgeColor}
        If edgeSkip IsNot Nothing Then
            face.EdgeSkip = edgeSkip.ToArray()
        End If
        faces.Add(face)

    End Sub

    ' Adds a Phong-style specular highlight (N·H)^shininess to a diffusely
    ' shaded colour, using the half vector between light and view direction.
    ' The same brightness bump is added to every channel.
    Private Shared Function ApplySpecular(diffuseColor As Color, nx As Double, ny As Double, nz As Double,
                                          cx As Double, cy As Double, cz As Double,
                                          vp3D As Viewport3D,
                                          specular As Double, shininess As Double) As Color
        If specular <= 0 Then Return diffuseColor
        Dim viewDir = vp3D.ViewDirectionTo(cx, cy, cz)
        ' Half vector between the light and the eye directions.
        Dim hx = -_lightDir(0) + (-viewDir.Item1)
        Dim hy = -_lightDir(1) + (-viewDir.Item2)
        Dim hz = -_lightDir(2) + (-viewDir.Item3)
        Dim hLen = Math.Sqrt(hx * hx + hy * hy + hz * hz)
        ' The vector collapses when the light and view directions cancel.
        If hLen < 0.000000001 Then Return diffuseColor
        hx /= hLen : hy /= hLen : hz /= hLen
        ' Abs gives the highlight on both sides of the face.
        Dim halfAngle = Math.Abs(nx * hx + ny * hy + nz * hz)
        Dim gain = specular * Math.Pow(Math.Max(0.0, halfAngle), shininess)
        If gain <= 0.0001 Then Return diffuseColor
        ' A gain of 0.2 gives a bump of 51 on every channel, capped at 255, which moves the colour
        ' toward white.
        Dim bump As Integer = CInt(255 * gain)
        Return Color.FromArgb(
            Math.Min(255, diffuseColor.R + bump),
            Math.Min(255, diffuseColor.G + bump),
            Math.Min(255, diffuseColor.B + bump))
    End Function

    ''' <summary>
    ''' Only closed polylines produce a face, and unfilled circles produce none. VertexZList must be
    ''' empty (all Z = 0) or hold exactly one Z per vertex; otherwise no face is added. Polyline
    ''' faces have no EdgeSkip, so every edge is drawn.
    ''' </summary>
    Private Shared Sub AddFaces(faces As List(Of FaceInfo), poly As PolylineEntity, vp As Viewport, vp3D As Viewport3D)
        If Not poly.IsClosed Then Return
        If poly.CircleCenter.HasValue AndAlso Not poly.IsFilled Then Return  ' unfilled circle = wireframe only

        Dim n = poly.Vertices.Count
        If n < 3 Then Return
        If poly.VertexZList.Count > 0 AndAlso poly.VertexZList.Count <> n Then Return

        Dim zList(n - 1) As Double
        If poly.VertexZList.Count = n Then
            For i = 0 To n - 1 : zList(i) = poly.VertexZList(i) : Next
        End If

        Dim cx As Double = 0, cy As Double = 0, cz As Double = 0
        For i = 0 To n - 1
            cx += poly.Vertices(i).X : cy += poly.Vertices(i).Y : cz += zList(i)
        Next
        cx /= n : cy /= n : cz /= n
        Dim falseC = vp3D.ProjectDepth(cx, cy, cz)

        Dim sp(n - 1) As PointF, dv(n - 1) As Double
        For i = 0 To n - 1
            sp(i) = vp3D.Project(poly.Vertices(i).X, poly.Vertices(i).Y, zList(i), vp)
            dv(i) = vp3D.ProjectDepth(poly.Vertices(i).X, poly.Vertices(i).Y, zList(i))
        Next

        ' Material colour overrides the fill, but the edge colour is always the entity colour.
        Dim fillColor = ComputeFlatShading(poly.Vertices, zList, If(poly.MaterialColor <> Color.Empty, poly.MaterialColor, poly.EntityColor), vp3D, cx, cy, cz, poly.MaterialSpecular, poly.MaterialShininess)

        faces.Add(New FaceInfo With {
            .ScreenPts = sp, .VertexDepths = dv,
            .Depth = falseC, .FillColor = fillColor,
            .EdgeColor = poly.EntityColor})
    End Sub

    ' Compute simple flat shading color from face normal and centroid view-direction specular
    Private Shared Function ComputeFlatShading(verts As List(Of PointF), zList As Double(), baseColor As Color, vp3D As Viewport3D, cx As Double, cy As Double, cz As Double, Optional materialSpecular As Double = 0.0, Optional materialShininess As Double = 24.0) As Color
        Dim n = verts.Count
        ' Uses the first three vertices for a representative normal — correct for planar faces.
        Dim x0 As Double = verts(0).X, y0 As Double = verts(0).Y, z0 As Double = zList(0)
        Dim x1 As Double = verts(1).X, y1 As Double = verts(1).Y, z1 As Double = zList(1)
        ' The only caller guarantees n >= 3, so index 2 is always used.
        Dim x2 As Double = verts(Math.Min(2, n - 1)).X, y2 As Double = verts(Math.Min(2, n - 1)).Y, z2 As Double = zList(Math.Min(2, n - 1))
        Dim ax = x1 - x0, ay = y1 - y0, az = z1 - z0
        Dim bx = x2 - x0, by = y2 - y0, bz = z2 - z0
        Dim nx = ay * bz - az * by
        Dim ny = az * bx - ax * bz
        Dim nz = ax * by - ay * bx
        Dim nLen = Math.Sqrt(nx * nx + ny * ny + nz * nz)
        If nLen < 1.0E-10 Then Return baseColor
        nx /= nLen : ny /= nLen : nz /= nLen
        Dim dot = Math.Abs(nx * _lightDir(0) + ny * _lightDir(1) + nz * _lightDir(2))
        Dim i = Ambient + 0.75 * dot
        Dim c = Color.FromArgb(
            Math.Min(255, CInt(baseColor.R * i)),
            Math.Min(255, CInt(baseColor.G * i)),
            Math.Min(255, CInt(baseColor.B * i)))
        Return ApplySpecular(c, nx, ny, nz, cx, cy, cz, vp3D, materialSpecular, materialShininess)
    End Function

#End Region

#Region "Helpers"

    Private Shared Function IsLayerVisible(layerName As String, layers As Dictionary(Of String, LayerInfo)) As Boolean
        Dim li As LayerInfo = Nothing
        ' Layers not in the dictionary are drawn.
        If layers.TryGetValue(layerName, li) Then Return li.IsVisible
        Return True
    End Function

    ''' <summary>
    ''' The result is always opaque, and Math.Max only matters for a negative factor.
    ''' </summary>
    Private Shared Function DimColor(c As Color, factor As Double) As Color
        Return Color.FromArgb(
                Math.Max(0, CInt(c.R * factor)),
                Math.Max(0, CInt(c.G * factor)),
                Math.Max(0, CInt(c.B * factor)))
    End Function

#End Region

End Class

End Namespace
