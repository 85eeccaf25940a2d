' Holds a named set of entities with a base point and draws, explodes, bounds and snaps them as a
' block placed at an insertion point. Draw and Explode clone each member entity and send the clone
' through TransformEntity and TransformPoint (scale about the base point, rotate, translate), then
' an optional Z mirror and Z offset, so the definition's own entities stay unchanged.
' GetBoundingBox and GetRawOsnapPoints cache their results against EntityListVersion, which
' AddEntity bumps; editing Entities directly leaves both caches stale. A per-thread set of block
' names stops Draw from recursing through blocks that contain themselves.
Imports MiniCAD.Drawing
Imports MiniCAD.Entities

Namespace MiniCAD.Entities

Public Class BlockDefinition
    Public Property Name As String = ""
    Public Property BasePoint As PointF = New PointF(0, 0)
    Public Property Entities As New List(Of EntityBase)
    Public Property Description As String = ""
    ''' <summary>
    ''' With no layer table set, or a layer name missing from it, the entity counts as visible; only
    ''' a matching entry marked hidden suppresses it.
    ''' </summary>
    Private Shared Function IsLayerVisible(layerName As String) As Boolean
        If ActiveLayers Is Nothing Then Return True
        Dim li As LayerInfo = Nothing
        If ActiveLayers.TryGetValue(layerName, li) Then Return li.IsVisible
        Return True
    End Function

    Sub New(name As String)
        Me.Name = name
    End Sub

    ''' <summary>
    ''' Both caches compare their stored version with this counter; it starts at 0 while the cache
    ''' versions start at -1, so the first lookup always computes.
    ''' </summary>
    Property EntityListVersion As Integer = 0

    Sub AddEntity(e As EntityBase)
        Entities.Add(e)
        EntityListVersion += 1
    End Sub

    ''' <summary>
    ''' Shared by every block definition; Nothing means every layer is drawn.
    ''' </summary>
    Friend Shared ActiveLayers As Dictionary(Of String, LayerInfo) = Nothing

    ''' <summary>
    ''' Returns the cached list itself, so a caller that modifies it also changes the cache. The
    ''' points are in definition coordinates, with no insertion transform applied.
    ''' </summary>
    Public Function GetRawOsnapPoints() As List(Of OsnapPoint)
        If _osnapCacheVer = EntityListVersion AndAlso _osnapCache IsNot Nothing Then Return _osnapCache
        Dim result As New List(Of OsnapPoint)
        For Each e As EntityBase In Entities
            result.AddRange(e.GetOsnapPoints())
        Next
        _osnapCache = result
        _osnapCacheVer = EntityListVersion
        Return result
    End Function

    ''' <summary>
    ''' Each thread gets its own set, which starts as Nothing there, hence the lazy creation inside
    ''' Draw.
    ''' </summary>
    <System.ThreadStatic()>
    Private Shared _drawStack As HashSet(Of String)

    Public Sub Draw(g As Graphics, vp As Viewport, insertPt As PointF,
                    scaleX As Double, scaleY As Double, rotDeg As Double,
                    isSelected As Boolean, Optional iz As Double = 0.0, Optional mirrorZ As Boolean = False, Optional isHovered As Boolean = False)
        If _drawStack Is Nothing Then _drawStack = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' A name already in the set means this block is being drawn inside itself, directly or
        ' through nested inserts, so the call returns before the Try and never removes the outer
        ' entry. Names compare case-insensitively.
        If Not _drawStack.Add(Name) Then Exit Sub ' circular ref -> skip
        Try
        ' Fast path for pure translation: base (10,5) with insert (110,5) gives offset (100,0).
        If scaleX = 1.0 AndAlso scaleY = 1.0 AndAlso rotDeg = 0.0 AndAlso Not mirrorZ Then
            Dim ox As Double = insertPt.X - BasePoint.X
            Dim oy As Double = insertPt.Y - BasePoint.Y

            Dim vpCtx3D = Viewport3DContext.Current
            Dim is3D As Boolean = vpCtx3D IsNot Nothing AndAlso vpCtx3D.Is3DViewActive
            ' When no flags, Z offset or 3D view need per-entity changes, the originals are drawn
            ' through an offset viewport without cloning.
            If Not isSelected AndAlso Not isHovered AndAlso Math.Abs(iz) <= 0.0001 AndAlso Not is3D Then
                Dim dvp = vp.WithOffset(ox, oy)
                For Each ent As EntityBase In Entities
                    If Not IsLayerVisible(ent.Layer) Then Continue For
                    ent.Draw(g, dvp)
                Next
                ' Exiting inside the Try still runs the Finally, so the name leaves the draw
                ' stack.
                Exit Sub
            End If

            ' Clones carry the selection and hover flags and the move, keeping the shared
            ' definition entities untouched.
            For Each ent As EntityBase In Entities
                If Not IsLayerVisible(ent.Layer) Then Continue For
                Dim cl As EntityBase = ent.Clone()
                cl.IsSelected = isSelected
                cl.IsHovered = isHovered
                If Math.Abs(ox) > 0.0001 OrElse Math.Abs(oy) > 0.0001 Then cl.Move(ox, oy)
                If Math.Abs(iz) > 0.0001 Then ApplyZOffset(cl, iz)
                cl.Draw(g, vp)
            Next
            Exit Sub
        End If

        ' Sine and cosine are computed once and reused for every entity in the general path.
        Dim cos As Double = Math.Cos(rotDeg * Math.PI / 180.0)
        Dim sin As Double = Math.Sin(rotDeg * Math.PI / 180.0)

        For Each ent As EntityBase In Entities
            If Not IsLayerVisible(ent.Layer) Then Continue For
            Dim cl As EntityBase = ent.Clone()
            cl.IsSelected = isSelected
            cl.IsHovered = isHovered
            ' Order matters: the XY transform runs first, then the Z mirror, then the Z offset, so
            ' the offset is never mirrored.
            TransformEntity(cl, insertPt, scaleX, scaleY, cos, sin, BasePoint)
            If mirrorZ Then MirrorEntityZ(cl)
            If Math.Abs(iz) > 0.0001 Then ApplyZOffset(cl, iz)
            cl.Draw(g, vp)
        Next
        Finally
            _drawStack.Remove(Name)
        End Try
    End Sub

    ''' <summary>
    ''' Negates Z for the listed kinds; a nested insert also flips its MirrorZ flag, so its own
    ''' contents mirror when it draws. Any other kind is left as is.
    ''' </summary>
    Private Shared Sub MirrorEntityZ(ent As EntityBase)
        Select Case ent.EntityType()
            Case "LINE"
                Dim lin = DirectCast(ent, LineEntity)
                lin.StartZ = -lin.StartZ
                lin.EndZ = -lin.EndZ
            Case "CIRCLE"
                CType(ent, CircleEntity).CenterZ = -CType(ent, CircleEntity).CenterZ
            Case "ARC"
                CType(ent, ArcEntity).CenterZ = -CType(ent, ArcEntity).CenterZ
            Case "LWPOLYLINE"
                Dim poly = CType(ent, PolylineEntity)
                For i = 0 To poly.VertexZList.Count - 1 : poly.VertexZList(i) = -poly.VertexZList(i) : Next
            Case "INSERT"
                Dim ins = CType(ent, BlockReference)
                ins.InsertionZ = -ins.InsertionZ
                ins.MirrorZ = Not ins.MirrorZ
            Case "WIRE3D"
                CType(ent, Wire3DEntity).NegateZ()
        End Select
    End Sub

    ''' <summary>
    ''' Adds dz to every Z value the kind stores; kinds not listed keep their elevation.
    ''' </summary>
    Private Shared Sub ApplyZOffset(ent As EntityBase, dz As Double)
        Select Case ent.EntityType()
            Case "LINE"
                Dim lin = CType(ent, LineEntity)
                lin.StartZ += dz : lin.EndZ += dz
            Case "CIRCLE"
                With CType(ent, CircleEntity) : .CenterZ += dz : End With
            Case "ARC"
                With CType(ent, ArcEntity) : .CenterZ += dz : End With
            Case "LWPOLYLINE"
                Dim poly = CType(ent, PolylineEntity)
                If poly.VertexZList.Count = 0 Then
                    ' Empty VertexZList: materialise it with the offset for every vertex.
                    For v = 0 To poly.Vertices.Count - 1
                        poly.VertexZList.Add(dz)
                    Next
                Else
                    For i = 0 To poly.VertexZList.Count - 1 : poly.VertexZList(i) += dz : Next
                End If
            Case "INSERT"
                With CType(ent, BlockReference) : .InsertionZ += dz : End With
            Case "WIRE3D"
                CType(ent, Wire3DEntity).ShiftZ(dz)
        End Select
    End Sub

    ''' <summary>
    ''' Sizes scale by the geometric mean sqrt(|sx*sy|), so sx=2, sy=8 gives a radius factor of 4,
    ''' while text height uses |sy| only. Unlisted kinds pass through unchanged.
    ''' </summary>
    Private Shared Sub TransformEntity(ent As EntityBase, insert As PointF,
                                        sx As Double, sy As Double,
                                        cos As Double, sin As Double, base As PointF)
        Select Case ent.EntityType()

            Case "LINE"
                Dim lin = CType(ent, LineEntity)
                lin.StartPoint = TransformPoint(lin.StartPoint, insert, sx, sy, cos, sin, base)
                lin.EndPoint = TransformPoint(lin.EndPoint, insert, sx, sy, cos, sin, base)

            Case "CIRCLE"
                Dim cir = CType(ent, CircleEntity)
                cir.Center = TransformPoint(cir.Center, insert, sx, sy, cos, sin, base)
                cir.Radius *= Math.Sqrt(Math.Abs(sx * sy))

            Case "ARC"
                Dim arc = CType(ent, ArcEntity)
                arc.Center = TransformPoint(arc.Center, insert, sx, sy, cos, sin, base)
                arc.Radius *= Math.Sqrt(Math.Abs(sx * sy))
                ' Atan2(sin, cos) turns the rotation back into degrees in (-180, 180], so a
                ' rotation of 270 adds -90.
                arc.StartAngleDeg += Math.Atan2(sin, cos) * 180.0 / Math.PI
                arc.EndAngleDeg += Math.Atan2(sin, cos) * 180.0 / Math.PI

            Case "LWPOLYLINE"
                Dim poly = CType(ent, PolylineEntity)
                Dim avgScale As Double = Math.Sqrt(Math.Abs(sx * sy))
                For i = 0 To poly.Vertices.Count - 1
                    poly.Vertices(i) = TransformPoint(poly.Vertices(i), insert, sx, sy, cos, sin, base)
                Next
                ' Polyline Z values are scaled by the same mean factor as the radius, not by an
                ' axis factor.
                For i = 0 To poly.VertexZList.Count - 1
                    poly.VertexZList(i) = poly.VertexZList(i) * avgScale
                Next
                If poly.CircleCenter IsNot Nothing Then
                    poly.CircleCenter = TransformPoint(poly.CircleCenter.Value, insert, sx, sy, cos, sin, base)
                    poly.CircleRadius = poly.CircleRadius * avgScale
                End If

            Case "TEXT"
                Dim txt = CType(ent, TextEntity)
                txt.InsertionPoint = TransformPoint(txt.InsertionPoint, insert, sx, sy, cos, sin, base)
                txt.Height *= Math.Abs(sy)
                txt.RotationDeg += Math.Atan2(sin, cos) * 180.0 / Math.PI

            Case "INSERT"
                Dim ins = CType(ent, BlockReference)
                ins.InsertionPoint = TransformPoint(ins.InsertionPoint, insert, sx, sy, cos, sin, base)
                ' Scale and rotation accumulate onto the nested insert, so its own Draw composes
                ' them with its transform.
                ins.ScaleX *= sx
                ins.ScaleY *= sy
                ins.RotationDeg += Math.Atan2(sin, cos) * 180.0 / Math.PI

            ' Solids move only their XY centre; a box also scales width and depth, and heights and
            ' radii keep their size.
            Case "BOX3D", "SPHERE3D", "CYLINDER3D", "CONE3D"
                Dim e3 = CType(ent, Entity3DBase)
                Dim p = TransformPoint(New PointF(CSng(e3.CenterX), CSng(e3.CenterY)), insert, sx, sy, cos, sin, base)
                e3.CenterX = p.X
                e3.CenterY = p.Y
                If TypeOf e3 Is BoxEntity3D Then
                    Dim box = CType(e3, BoxEntity3D)
                    box.Width *= Math.Abs(sx)
                    box.Depth *= Math.Abs(sy)
                End If

            Case "DIMENSION"
                Dim dim_ = CType(ent, DimensionEntity)
                dim_.Point1 = TransformPoint(dim_.Point1, insert, sx, sy, cos, sin, base)
                dim_.Point2 = TransformPoint(dim_.Point2, insert, sx, sy, cos, sin, base)
                dim_.Offset *= Math.Sqrt(Math.Abs(sx * sy))
                dim_.ArrowSize *= Math.Sqrt(Math.Abs(sx * sy))
                dim_.TextHeight *= Math.Abs(sy)
            Case "WIRE3D"
                CType(ent, Wire3DEntity).TransformEdges(insert, sx, sy, cos, sin, base)
        End Select
    End Sub

    ''' <summary>
    ''' Scales about base, rotates, then translates: p=(12,5), base=(10,5), sx=2, sy=1, rotation 90
    ''' (cos 0, sin 1), insert (100,100) gives rx=4, ry=0 and the result (100,104). The result is
    ''' rounded to Single.
    ''' </summary>
    Private Shared Function TransformPoint(p As PointF, insert As PointF,
                                             sx As Double, sy As Double,
                                             cos As Double, sin As Double, base As PointF) As PointF
        Dim rx As Double = (p.X - base.X) * sx
        Dim ry As Double = (p.Y - base.Y) * sy
        Return New PointF(CSng(insert.X + (rx * cos - ry * sin)),
                          CSng(insert.Y + (rx * sin + ry * cos)))
    End Function

    ''' <summary>
    ''' Unlike Draw, this keeps entities on hidden layers, sets no selection flags and always takes
    ''' the full transform, even for identity scale and rotation.
    ''' </summary>
    Public Function Explode(insertPt As PointF, scaleX As Double, scaleY As Double,
                             rotDeg As Double, inheritLayer As String,
                             Optional insertZ As Double = 0.0, Optional mirrorZ As Boolean = False) As List(Of EntityBase)
        Dim result As New List(Of EntityBase)
        Dim cos As Double = Math.Cos(rotDeg * Math.PI / 180.0)
        Dim sin As Double = Math.Sin(rotDeg * Math.PI / 180.0)
        For Each ent As EntityBase In Entities
            Dim c As EntityBase = ent.Clone()
            ' Inherit insertion layer when the definition entity stays on "0"
            If c.Layer = "0" OrElse String.IsNullOrEmpty(c.Layer) Then c.Layer = inheritLayer
            TransformEntity(c, insertPt, scaleX, scaleY, cos, sin, BasePoint)
            If mirrorZ Then MirrorEntityZ(c)
            ' Apply elevation offset to all entity types
            If Math.Abs(insertZ) > 0.0001 Then ApplyZOffset(c, insertZ)
            result.Add(c)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Starts at -1 so the first call computes even though EntityListVersion begins at 0.
    ''' </summary>
    Private _bbCacheVer As Integer = -1
    Private _bbCache As RectangleF? = Nothing

    Public Function GetBoundingBox() As RectangleF?
        ' A cached Nothing, for a block with no bounded entities, is also returned without
        ' recomputing. The box is relative to BasePoint and ignores insertion scale and rotation:
        ' an entity box at X=15 with base X=10 lands at X=5.
        If _bbCacheVer = EntityListVersion Then Return _bbCache
        Dim result As RectangleF? = Nothing
        For Each ent As EntityBase In Entities
            Dim bb = ent.GetBoundingBox()
            If bb.HasValue Then
                Dim r = New RectangleF(bb.Value.X - BasePoint.X, bb.Value.Y - BasePoint.Y,
                                       bb.Value.Width, bb.Value.Height)
                result = EntityBase.UnionBounds(result, r)
            End If
        Next
        _bbCache = result
        _bbCacheVer = EntityListVersion
        Return result
    End Function

    ''' <summary>
    ''' Snap cache version, paired with the list below; a null list forces a rebuild even if the
    ''' versions match.
    ''' </summary>
    Private _osnapCacheVer As Integer = -1
    Private _osnapCache As List(Of OsnapPoint) = Nothing
End Class

End Namespace
