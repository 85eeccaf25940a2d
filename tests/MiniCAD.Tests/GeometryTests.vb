Imports MiniCAD.Entities

''' <summary>The stretch and vertex rules behind stretch, trim/extend, grips and dynamic blocks.</summary>
Public Class GeometryTests

    <Fact>
    Public Sub StretchPoints_moves_only_the_points_inside_in_XY()
        Dim wire As New Wire3DEntity()
        wire.AddEdge(0, 0, 0, 10, 0, 5)
        wire.AddFace({0.0, 10.0, 10.0}, {0.0, 0.0, 10.0}, {0.0, 0.0, 0.0})
        ' Only the x coordinate decides: points with x greater than 5 are stretched, and y is
        ' ignored.
        Dim rightHalf As Func(Of Double, Double, Boolean) = Function(x, y) x > 5

        ' The displacement is (2, 3) in XY only, so the edge end (10,0,5) becomes (12,3,5) with Z
        ' kept, and the start at x = 0 stays.
        Assert.True(wire.StretchPoints(rightHalf, 2, 3))

        Dim e = wire.Edges(0)
        Assert.Equal({0.0, 0.0, 0.0, 12.0, 3.0, 5.0}, {e.X1, e.Y1, e.Z1, e.X2, e.Y2, e.Z2})
        ' Face vertices (10,0) and (10,10) move to (12,3) and (12,13); the vertex at the origin
        ' fails the predicate.
        Assert.Equal({0.0, 12.0, 12.0}, wire.Faces(0).Xs)
        Assert.Equal({0.0, 3.0, 13.0}, wire.Faces(0).Ys)
        ' With no point matched, StretchPoints reports False.
        Assert.False(wire.StretchPoints(Function(x, y) x > 100, 2, 3))
    End Sub

    <Fact>
    Public Sub Fence_stretch_moves_the_enclosed_polyline_vertices_only()
        Dim pl As New PolylineEntity({New PointF(0, 0), New PointF(10, 0), New PointF(10, 10)}, False)
        ' The fence spans 8 to 12 on both axes, so only the vertex (10,10) is inside; it moves by
        ' (5,0) to (15,10).
        Dim fence = StretchFence.FromRect(New RectangleF(8, 8, 4, 4), 5, 0)

        Assert.True(fence.StretchEntity(pl))

        Assert.Equal({New PointF(0, 0), New PointF(10, 0), New PointF(15, 10)}, pl.Vertices)
    End Sub

    <Fact>
    Public Sub Fence_stretch_of_a_block_works_in_the_blocks_own_coordinates()
        Dim def As New BlockDefinition("TAVOLO") With {.BasePoint = New PointF(0, 0)}
        def.AddEntity(New LineEntity(New PointF(0, 0), New PointF(10, 0)))
        ' Rotated 90 degrees and scaled 2: the line runs from (100,100) to (100,120) in the drawing.
        Dim br As New BlockReference("TAVOLO", New PointF(100, 100)) With {.Definition = def, .RotationDeg = 90, .ScaleX = 2, .ScaleY = 2}

        ' Only the far end is inside the fence, so the block is stretched, not moved.
        Assert.True(StretchFence.FromRect(New RectangleF(95, 115, 10, 10), 5, 0).StretchEntity(br))

        ' The drawing displacement (5,0) is turned back by -90 degrees to (0,-5) and divided by
        ' the scale 2, giving (0,-2.5) in block coordinates, so the end (10,0) becomes (10,-2.5).
        Dim line = DirectCast(def.Entities(0), LineEntity)
        Assert.Equal(New PointF(0, 0), line.StartPoint)
        Assert.Equal(10.0F, line.EndPoint.X, 3)
        Assert.Equal(-2.5F, line.EndPoint.Y, 3)
        ' The definition changed; the reference stays at its insertion point.
        Assert.Equal(New PointF(100, 100), br.InsertionPoint)
    End Sub

    <Fact>
    Public Sub Fence_stretch_moves_a_block_that_is_fully_inside()
        Dim def As New BlockDefinition("SEDIA")
        def.AddEntity(New LineEntity(New PointF(0, 0), New PointF(10, 0)))
        Dim br As New BlockReference("SEDIA", New PointF(0, 0)) With {.Definition = def}

        ' With every point inside the fence, the reference moves by (4,6) and its definition is
        ' left as it was.
        Assert.True(StretchFence.FromRect(New RectangleF(-50, -50, 100, 100), 4, 6).StretchEntity(br))

        Assert.Equal(New PointF(4, 6), br.InsertionPoint)
        Assert.Equal(New PointF(10, 0), DirectCast(def.Entities(0), LineEntity).EndPoint)
    End Sub
End Class
